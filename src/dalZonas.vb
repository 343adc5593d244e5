' Reads and writes zone records through stored procedures and turns each row into a clsZonas or
' clsSimples object. Inserir, Alterar and Eliminar write. The read methods return the full list,
' one record by zone code, or a code/name pair. Every call except getTiposZona goes through the
' inherited defaultDB helper. getTiposZona opens its own SqlConnection with StringCnn and passes
' the filled table to getLista.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes

Public Class dalZonas
    Inherits dalBase

#Region "Singleton"
    ''' <summary>
    ''' Holds the shared instance that GetInstance creates on first use. New stays public, so
    ''' callers can still create separate instances.
    ''' </summary>
    Private Shared MinhaInstancia As dalZonas
    Public Sub New()
    End Sub
    Public Shared Function GetInstance() As dalZonas
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalZonas
        End If
        Return MinhaInstancia
    End Function
#End Region


    ''' <summary>
    ''' Nothing and empty strings are both sent as DBNull, so a zone with Descricao "" is stored the
    ''' same way as one with no description.
    ''' </summary>
    Public Sub Inserir(ByVal umZona As clsZonas)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Zona")
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona.Zona), umZona.Zona, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(Not String.IsNullOrEmpty(umZona.Descricao), umZona.Descricao, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub


    ''' <summary>
    ''' Unlike Inserir and Alterar, the code is passed unchanged, so an empty string reaches
    ''' Eliminar_Zona as "" rather than as DBNull.
    ''' </summary>
    Public Sub Eliminar(ByVal Zona As String)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Zona")
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, Zona)
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub

    Public Sub Alterar(ByVal umZona As clsZonas)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Zona")
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona.Zona), umZona.Zona, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(Not String.IsNullOrEmpty(umZona.Descricao), umZona.Descricao, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub


    ''' <summary>
    ''' Returns an empty list, never Nothing, when ver_Zonas gives no rows or the reader is Nothing.
    ''' DBNull columns become Nothing on each clsZonas.
    ''' </summary>
    Public Function Lista() As List(Of clsZonas)

        Dim dados As New List(Of clsZonas)

        Using reader As IDataReader = defaultDB.ExecuteReader("ver_Zonas")
            If Not reader Is Nothing Then
                While (reader.Read())
                    Dim dadosSingle As New clsZonas
                    dadosSingle.Zona = IIf(reader("Zona") Is System.DBNull.Value, Nothing, reader("Zona"))
                    dadosSingle.Descricao = IIf(reader("Descricao") Is System.DBNull.Value, Nothing, reader("Descricao"))
                    dados.Add(dadosSingle)
                End While
            End If
        End Using

        Return dados

    End Function


    ''' <summary>
    ''' Reads only the first row of ver_Zona. When no row matches, dados is never assigned and
    ''' Nothing is returned, so callers must check for it.
    ''' </summary>
    Public Function Ficha(ByVal Zona As String) As clsZonas

        Dim dados As clsZonas = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona")
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, Zona)

            Using reader As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not reader Is Nothing Then
                    If (reader.Read()) Then
                        dados = New clsZonas
                        dados.Zona = IIf(reader.Item("Zona") Is System.DBNull.Value, Nothing, reader.Item("Zona"))
                        dados.Descricao = IIf(reader.Item("Descricao") Is System.DBNull.Value, Nothing, reader.Item("Descricao"))
                    End If
                End If
            End Using

        End Using

        Return dados

    End Function

    ''' <summary>
    ''' Runs the same ver_Zona procedure as Ficha but puts the row into a clsSimples, with Zona as
    ''' Codigo and Descricao as Nome.
    ''' </summary>
    Public Function Pesquisa(ByVal Zona As String) As clsSimples

        Dim dados As clsSimples = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona")
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, Zona)

            Using reader As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not reader Is Nothing Then
                    If (reader.Read()) Then
                        dados = New clsSimples
                        dados.Codigo = IIf(reader.Item("Zona") Is System.DBNull.Value, Nothing, reader.Item("Zona"))
                        dados.Nome = IIf(reader.Item("Descricao") Is System.DBNull.Value, Nothing, reader.Item("Descricao"))
                    End If
                End If
            End Using

        End Using

        Return dados

    End Function

    Public Function getTiposZona() As List(Of TipoZona)

        Dim resultado As List(Of TipoZona)

        ' The table is filled while the connection is open. The connection closes before getLista
        ' converts the rows, and the table is disposed only after resultado is built.
        Using dt As New DataTable
            Using conn As New SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("getTiposZona", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using

            resultado = getLista(Of TipoZona)(dt, "")

        End Using

        Return resultado

    End Function


End Class
