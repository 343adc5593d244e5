' Saves and reads the packages of a waybill, each identified by Carta_Porte, Serie and Id_Pacote,
' and every operation calls a stored procedure. The class uses two styles of data access. Inserir
' and the two-key Eliminar take an already open SqlConnection and SqlTransaction from the caller,
' so they join a larger unit of work that the caller commits or rolls back. The other methods
' build their commands through DALConn.defaultDB. Lista and Ficha copy reader columns onto
' clsCP_Pacotes objects and turn DBNull into Nothing. Callers share one instance through
' GetInstance.
Imports Classes
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class dalCP_Pacotes
    Inherits dalBase

    ''' <summary>
    ''' Holds the single shared instance. GetInstance creates it on the first call and returns the
    ''' same object on every later call.
    ''' </summary>
    Private Shared MinhaInstancia As dalCP_Pacotes

    Public Shared Function GetInstance() As dalCP_Pacotes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalCP_Pacotes
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction. The caller must open cnn and begin trans
    ''' first, and must commit or roll back afterwards; the insert becomes durable only with that
    ''' commit.
    ''' </summary>
    Public Sub Inserir(umCP_Pacote As clsCP_Pacotes, cnn As SqlConnection, trans As SqlTransaction)
        Using cmd As New SqlCommand("Inserir_CP_Pacotes", cnn, trans)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Carta_Porte", umCP_Pacote.Carta_Porte)
            ' Nothing and empty strings are sent as DBNull, so the procedure receives SQL NULL.
            ' For example, Serie "" becomes NULL. The numeric fields are passed unchanged, and
            ' AddWithValue infers their SQL type from the .NET type.
            cmd.Parameters.AddWithValue("@Serie", If(Not String.IsNullOrEmpty(umCP_Pacote.Serie), umCP_Pacote.Serie, DBNull.Value))
            cmd.Parameters.AddWithValue("@Id_Pacote", umCP_Pacote.Id_Pacote)
            cmd.Parameters.AddWithValue("@Tipo_Pacote", If(Not String.IsNullOrEmpty(umCP_Pacote.Tipo_Pacote), umCP_Pacote.Tipo_Pacote, DBNull.Value))
            cmd.Parameters.AddWithValue("@Descricao", If(Not String.IsNullOrEmpty(umCP_Pacote.Descricao), umCP_Pacote.Descricao, DBNull.Value))
            cmd.Parameters.AddWithValue("@Peso", umCP_Pacote.Peso)
            cmd.Parameters.AddWithValue("@Comprimento", umCP_Pacote.Comprimento)
            cmd.Parameters.AddWithValue("@Largura", umCP_Pacote.Largura)
            cmd.Parameters.AddWithValue("@Altura", umCP_Pacote.Altura)
            cmd.Parameters.AddWithValue("@Preco", umCP_Pacote.Preco)
            cmd.Parameters.AddWithValue("@Peso_V", umCP_Pacote.PesoV)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one package by all three keys. When trans is given, the delete runs inside it and is
    ''' undone if that transaction rolls back. Otherwise it runs on its own.
    ''' </summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, Id_Pacote As Int16, Optional trans As DbTransaction = Nothing)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_CP_Pacote")
            DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(cmd, "Id_Pacote", DbType.Int16, Id_Pacote)

            If trans Is Nothing Then
                DALConn.defaultDB.ExecuteNonQuery(cmd)
            Else
                DALConn.defaultDB.ExecuteNonQuery(cmd, trans)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends only Carta_Porte and Serie with no package id, so which rows go is decided by
    ''' Eliminar_CP_Pacotes. Like Inserir, it runs on the caller's open connection and transaction.
    ''' </summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, cnn As SqlConnection, trans As SqlTransaction)
        Using cmd As New SqlCommand("Eliminar_CP_Pacotes", cnn, trans)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
            cmd.Parameters.AddWithValue("@Serie", Serie)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Updates one package outside any transaction. It applies the same rule as Inserir: empty or
    ''' Nothing text becomes DBNull, and numeric values pass through as Decimal.
    ''' </summary>
    Public Sub Alterar(umCP_Pacote As clsCP_Pacotes)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_CP_Pacote")
            DALConn.defaultDB.AddInParameter(cmd, "@Carta_Porte", DbType.Int32, umCP_Pacote.Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "@Serie", DbType.String, IIf(String.IsNullOrEmpty(umCP_Pacote.Serie), DBNull.Value, umCP_Pacote.Serie))
            DALConn.defaultDB.AddInParameter(cmd, "@Id_Pacote", DbType.Int16, umCP_Pacote.Id_Pacote)
            DALConn.defaultDB.AddInParameter(cmd, "@Tipo_Pacote", DbType.String, IIf(String.IsNullOrEmpty(umCP_Pacote.Tipo_Pacote), DBNull.Value, umCP_Pacote.Tipo_Pacote))
            DALConn.defaultDB.AddInParameter(cmd, "@Descricao", DbType.String, IIf(String.IsNullOrEmpty(umCP_Pacote.Descricao), DBNull.Value, umCP_Pacote.Descricao))
            DALConn.defaultDB.AddInParameter(cmd, "@Peso", DbType.Decimal, umCP_Pacote.Peso)
            DALConn.defaultDB.AddInParameter(cmd, "@Comprimento", DbType.Decimal, umCP_Pacote.Comprimento)
            DALConn.defaultDB.AddInParameter(cmd, "@Largura", DbType.Decimal, umCP_Pacote.Largura)
            DALConn.defaultDB.AddInParameter(cmd, "@Altura", DbType.Decimal, umCP_Pacote.Altura)
            DALConn.defaultDB.AddInParameter(cmd, "@Preco", DbType.Decimal, umCP_Pacote.Preco)
            DALConn.defaultDB.AddInParameter(cmd, "@Peso_V", DbType.Decimal, umCP_Pacote.PesoV)

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Returns one object per row, or an empty list when no row matches. A DBNull column becomes
    ''' Nothing, which a value-type property turns into its default, so a NULL Peso reads back as 0.
    ''' </summary>
    Public Function Lista(Carta_Porte As Integer, Serie As String) As List(Of clsCP_Pacotes)
        Dim ListaCP_Pacotes As List(Of clsCP_Pacotes) = New List(Of clsCP_Pacotes)()

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_CP_Pacotes")
            DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                ' The loop runs only when a reader was actually returned, and in every case the
                ' method returns the list it started with.
                If Not dr Is Nothing Then
                    While dr.Read()
                        Dim umCP_Pacote As clsCP_Pacotes = New clsCP_Pacotes()
                        umCP_Pacote.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umCP_Pacote.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umCP_Pacote.Id_Pacote = IIf(dr("Id_Pacote") Is DBNull.Value, Nothing, dr("Id_Pacote"))
                        umCP_Pacote.Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                        umCP_Pacote.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                        umCP_Pacote.Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                        umCP_Pacote.Comprimento = IIf(dr("Comprimento") Is DBNull.Value, Nothing, dr("Comprimento"))
                        umCP_Pacote.Largura = IIf(dr("Largura") Is DBNull.Value, Nothing, dr("Largura"))
                        umCP_Pacote.Altura = IIf(dr("Altura") Is DBNull.Value, Nothing, dr("Altura"))
                        umCP_Pacote.Preco = IIf(dr("Preco") Is DBNull.Value, Nothing, dr("Preco"))
                        umCP_Pacote.PesoV = IIf(dr("PesoV") Is DBNull.Value, Nothing, dr("PesoV"))
                        ' Only Lista reads Carta_Porte_Ext, Estado and BarCode. The result set of
                        ' ver_CP_Pacotes must include these columns, because reading a column name
                        ' that is absent throws from the reader's indexer.
                        umCP_Pacote.Carta_Porte_Ext = IIf(dr("Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Carta_Porte_Ext"))
                        umCP_Pacote.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                        umCP_Pacote.BarCode = IIf(dr("BarCode") Is DBNull.Value, Nothing, dr("Barcode"))
                        ListaCP_Pacotes.Add(umCP_Pacote)
                    End While
                End If
            End Using
        End Using

        Return ListaCP_Pacotes
    End Function


    ''' <summary>
    ''' Returns Nothing when no row matches and reads only the first row. Objects built here leave
    ''' Carta_Porte_Ext, Estado and BarCode at their defaults, so code that needs those fields must
    ''' use Lista.
    ''' </summary>
    Public Function Ficha(Carta_Porte As Integer, Serie As String, Id_Pacote As Int16) As clsCP_Pacotes
        Dim umCP_Pacote As clsCP_Pacotes = Nothing

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_CP_Pacote")
            DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(cmd, "Id_Pacote", DbType.Int32, Id_Pacote)


            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing Then
                    If dr.Read() Then
                        umCP_Pacote = New clsCP_Pacotes()
                        umCP_Pacote.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umCP_Pacote.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umCP_Pacote.Id_Pacote = IIf(dr("Id_Pacote") Is DBNull.Value, Nothing, dr("Id_Pacote"))
                        umCP_Pacote.Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                        umCP_Pacote.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                        umCP_Pacote.Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                        umCP_Pacote.Comprimento = IIf(dr("Comprimento") Is DBNull.Value, Nothing, dr("Comprimento"))
                        umCP_Pacote.Largura = IIf(dr("Largura") Is DBNull.Value, Nothing, dr("Largura"))
                        umCP_Pacote.Altura = IIf(dr("Altura") Is DBNull.Value, Nothing, dr("Altura"))
                        umCP_Pacote.Preco = IIf(dr("Preco") Is DBNull.Value, Nothing, dr("Preco"))
                        umCP_Pacote.PesoV = IIf(dr("PesoV") Is DBNull.Value, Nothing, dr("PesoV"))
                    End If
                End If
            End Using
        End Using

        Return umCP_Pacote
    End Function

End Class
