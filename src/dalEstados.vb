' Reads and writes Estado records through SQL Server stored procedures, each record being a
' clsEstados with a single Estado text field. Callers get the shared object from GetInstance, then
' insert, delete, update, list or fetch one record. Most methods go through the inherited
' defaultDB, while the two DataTable-based lists open their own SqlConnection from StringCnn and
' hand the filled table to getLista. Empty text is written as database null, and null columns come
' back as Nothing.
Imports Classes

Public Class dalEstados
    Inherits dalBase

    Private Shared MinhaInstancia As dalEstados

    Public Shared Function GetInstance() As dalEstados
        ' Para evitar o uso de várias instâncias
        If (MinhaInstancia Is Nothing) Then
            ' Created only on the first call. Every later call returns this same object, so any
            ' state it holds is shared by all callers.
            MinhaInstancia = New dalEstados()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Nothing or an empty string is sent to Inserir_Estado as DBNull, so "" and Nothing both reach
    ''' the database as null.
    ''' </summary>
    Public Sub Inserir(ByVal umEstado As clsEstados)
        ' cria o Comando a partir de uma Stored Procedure no SqlServer
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Inserir_Estado")

            ' Acrescenta os parâmetros necessários
            defaultDB.AddInParameter(cmd, "Estado", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umEstado.Estado), umEstado.Estado, DBNull.Value))

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' The Estado value is passed as given. Unlike in Inserir and Alterar, an empty string is not
    ''' turned into DBNull.
    ''' </summary>
    Public Sub Eliminar(ByVal Estado As String)
        ' cria o Comando a partir de uma Stored Procedure no SqlServer
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Estado")

            ' Acrescenta os parâmetros necessários
            defaultDB.AddInParameter(cmd, "Estado", System.Data.DbType.String, Estado)

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Estado is the only parameter sent to Alterar_Estado, and it uses the same empty-to-DBNull
    ''' rule as Inserir.
    ''' </summary>
    Public Sub Alterar(ByVal umEstado As clsEstados)
        ' cria o Comando a partir de uma Stored Procedure no SqlServer
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_Estado")

            ' Acrescenta os parâmetros necessários
            defaultDB.AddInParameter(cmd, "Estado", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umEstado.Estado), umEstado.Estado, DBNull.Value))

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Maps every row from ver_Estados to a new clsEstados. The result is an empty list, never
    ''' Nothing, when there are no rows or the reader is Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsEstados)
        Dim umaLista As New List(Of clsEstados)
        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Estados")
            If dr IsNot Nothing Then
                While dr.Read()
                    Dim umRegisto As New clsEstados()

                    umRegisto.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))

                    umaLista.Add(umRegisto)
                End While
            End If
        End Using
        Return umaLista
    End Function

    ''' <summary>
    ''' Uses the same mapping as Lista, applied to the rows of ver_Estados_PDAs.
    ''' </summary>
    Public Function ListaPDAs() As List(Of clsEstados)
        Dim umaLista As New List(Of clsEstados)
        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Estados_PDAs")
            If dr IsNot Nothing Then
                While dr.Read()
                    Dim umRegisto As New clsEstados()

                    umRegisto.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))

                    umaLista.Add(umRegisto)
                End While
            End If
        End Using
        Return umaLista
    End Function

    ''' <summary>
    ''' Only the first returned row is read. Nothing is returned when the procedure yields no row.
    ''' </summary>
    Public Function Ficha(ByVal Estado As String) As clsEstados
        Dim umRegisto As clsEstados = Nothing
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Estado")
            defaultDB.AddInParameter(cmd, "Estado", System.Data.DbType.String, Estado)
            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing Then
                    If dr.Read() Then
                        umRegisto = New clsEstados()

                        umRegisto.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))

                    End If
                End If
            End Using
        End Using
        Return umRegisto
    End Function

    ''' <summary>
    ''' Uses its own SqlConnection instead of defaultDB. It fills a DataTable from verIncidencias
    ''' and passes it to getLista to build the result.
    ''' </summary>
    Public Function ListaIncidencias(ByVal Tipo As TiposIncidencia) As List(Of Incidencia)
        Dim Lista As List(Of Incidencia)
        Using Incidencias As New DataTable
            Using CNN As New SqlClient.SqlConnection(StringCnn)
                CNN.Open()
                Using dap As New SqlClient.SqlDataAdapter("verIncidencias", CNN)
                    dap.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' TiposIncidencia.Proc is sent as "P". Any other value of Tipo is sent as "R".
                    dap.SelectCommand.Parameters.AddWithValue("@Tipo", If(Tipo = TiposIncidencia.Proc, "P", "R"))
                    dap.Fill(Incidencias)
                    CNN.Close()
                End Using
            End Using
            Lista = getLista(Of Incidencia)(Incidencias)
        End Using
        Return Lista
    End Function

    Public Function ListaEstadosInternos() As List(Of clsEstados)
        Dim Lista As List(Of clsEstados)
        Using Estados As New DataTable
            Using CNN As New SqlClient.SqlConnection(StringCnn)
                ' There is no explicit Open here because SqlDataAdapter.Fill opens a closed
                ' connection for the call and closes it again afterwards.
                Using dap As New SqlClient.SqlDataAdapter("VerEstadosInternos", CNN)
                    dap.SelectCommand.CommandType = CommandType.StoredProcedure
                    dap.Fill(Estados)
                End Using
            End Using
            Lista = getLista(Of clsEstados)(Estados)
        End Using
        Return Lista
    End Function

End Class
