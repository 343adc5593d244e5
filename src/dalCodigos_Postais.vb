' Reads and writes postal code records, each made of a country, a postal code and a locality,
' along with several lists of internal postal codes, all through stored procedures. The insert,
' update, delete, list and single-record calls go through the inherited defaultDB object. The bulk
' save, the internal lists and the locality lookup open their own SqlClient connection from
' StringCnn, and the inherited getLista maps the rows. GetInstance hands out one shared instance,
' and every call creates and disposes its own command or connection, so no call order is required.
Imports System.Data.Common
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data

Public Class dalCodigos_Postais
    Inherits dalBase

    ''' <summary>
    ''' Shared cache for GetInstance. It stays Nothing until the first call and then holds the same
    ''' object for the life of the process.
    ''' </summary>
    Private Shared MinhaInstancia As dalCodigos_Postais

    ''' <summary>
    ''' Builds the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalCodigos_Postais
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalCodigos_Postais
        End If

        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Each property that is Nothing or "" is sent as DBNull, so the procedure receives SQL NULL
    ''' rather than an empty string. For example, Localidade = "" arrives as NULL.
    ''' </summary>
    Public Sub Inserir(umCodigo_Postal As clsCodigos_Postais)

        Using comando As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Codigo_Postal")
            defaultDB.AddInParameter(comando, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umCodigo_Postal.Pais), umCodigo_Postal.Pais, DBNull.Value))
            defaultDB.AddInParameter(comando, "Codigo_Postal", DbType.String, If(Not String.IsNullOrEmpty(umCodigo_Postal.Codigo_Postal), umCodigo_Postal.Codigo_Postal, DBNull.Value))
            defaultDB.AddInParameter(comando, "Localidade", DbType.String, If(Not String.IsNullOrEmpty(umCodigo_Postal.Localidade), umCodigo_Postal.Localidade, DBNull.Value))
            defaultDB.ExecuteNonQuery(comando)
        End Using
    End Sub

    ''' <summary>
    ''' Takes the three key parts as plain strings and applies the same rule, so "" for Localidade
    ''' is sent as NULL. How a NULL key matches rows is up to the procedure.
    ''' </summary>
    Public Sub Eliminar(Pais As String, Codigo_Postal As String, Localidade As String)

        Using comando As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Codigo_Postal")
            defaultDB.AddInParameter(comando, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais), Pais, DBNull.Value))
            defaultDB.AddInParameter(comando, "Codigo_Postal", DbType.String, If(Not String.IsNullOrEmpty(Codigo_Postal), Codigo_Postal, DBNull.Value))
            defaultDB.AddInParameter(comando, "Localidade", DbType.String, If(Not String.IsNullOrEmpty(Localidade), Localidade, DBNull.Value))
            defaultDB.ExecuteNonQuery(comando)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the same three values as Inserir and no separate old key. Which row the procedure
    ''' changes therefore depends only on these new values.
    ''' </summary>
    Public Sub Alterar(umCodigo_Postal As clsCodigos_Postais)

        Using comando As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Codigo_Postal")
            defaultDB.AddInParameter(comando, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umCodigo_Postal.Pais), umCodigo_Postal.Pais, DBNull.Value))
            defaultDB.AddInParameter(comando, "Codigo_Postal", DbType.String, If(Not String.IsNullOrEmpty(umCodigo_Postal.Codigo_Postal), umCodigo_Postal.Codigo_Postal, DBNull.Value))
            defaultDB.AddInParameter(comando, "Localidade", DbType.String, If(Not String.IsNullOrEmpty(umCodigo_Postal.Localidade), umCodigo_Postal.Localidade, DBNull.Value))
            defaultDB.ExecuteNonQuery(comando)
        End Using
    End Sub


    ''' <summary>
    ''' Runs the procedure with no parameters and turns each row into one object. When no rows come
    ''' back, the result is an empty list, not Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsCodigos_Postais)
        Dim listaCodigos As New List(Of clsCodigos_Postais)

        Using reader As IDataReader = defaultDB.ExecuteReader("ver_Codigos_Postais")
            If reader IsNot Nothing Then
                Do While reader.Read

                    Dim umCodigo_Postal As New clsCodigos_Postais
                    ' IIf evaluates both branches, so the column is read twice. A DBNull column
                    ' becomes Nothing, and CStr(Nothing) stays Nothing.
                    umCodigo_Postal.Pais = CStr(IIf(reader("Pais") Is DBNull.Value, Nothing, reader("Pais")))
                    umCodigo_Postal.Codigo_Postal = CStr(IIf(reader("Codigo_Postal") Is DBNull.Value, Nothing, reader("Codigo_Postal")))
                    umCodigo_Postal.Localidade = CStr(IIf(reader("Localidade") Is DBNull.Value, Nothing, reader("Localidade")))
                    listaCodigos.Add(umCodigo_Postal)


                Loop
            End If
        End Using
        Return listaCodigos

    End Function


    ''' <summary>
    ''' The values are passed positionally, so Enterprise Library matches them to the procedure's
    ''' parameters by order. Unlike the other methods, "" is passed as is rather than turned into
    ''' DBNull. The result is the first table, or Nothing when the DataSet has no tables.
    ''' </summary>
    Public Function Ver_Codigos_Postais(Pais As String, Codigo_Postal As String) As DataTable
        Dim CodigosPostais As DataTable = Nothing

        Using ds As DataSet = defaultDB.ExecuteDataSet("Pesquisa_codigos_postais", Pais, Codigo_Postal)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' This keeps a reference to the table itself, which is still returned after the
                ' Using block disposes the DataSet.
                CodigosPostais = ds.Tables.Item(0)
            End If
        End Using

        Return CodigosPostais
    End Function


    ''' <summary>
    ''' Uses the same empty-to-DBNull rule for all three keys. It maps only the first row returned,
    ''' and the result stays Nothing when there is no row.
    ''' </summary>
    Public Function Ficha(Pais As String, Codigo_Postal As String, Localidade As String) As clsCodigos_Postais
        Dim umCodigo_Postal As clsCodigos_Postais = Nothing

        Using comando As DbCommand = defaultDB.GetStoredProcCommand("ver_Codigo_Postal")
            defaultDB.AddInParameter(comando, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais), Pais, DBNull.Value))
            defaultDB.AddInParameter(comando, "Codigo_Postal", DbType.String, If(Not String.IsNullOrEmpty(Codigo_Postal), Codigo_Postal, DBNull.Value))
            defaultDB.AddInParameter(comando, "Localidade", DbType.String, If(Not String.IsNullOrEmpty(Localidade), Localidade, DBNull.Value))
            Using reader As IDataReader = defaultDB.ExecuteReader(comando)
                If reader IsNot Nothing Then
                    If reader.Read Then
                        umCodigo_Postal = New clsCodigos_Postais
                        umCodigo_Postal.Pais = CStr(IIf(reader("Pais") Is DBNull.Value, Nothing, reader("Pais")))
                        umCodigo_Postal.Codigo_Postal = CStr(IIf(reader("Codigo_Postal") Is DBNull.Value, Nothing, reader("Codigo_Postal")))
                        umCodigo_Postal.Localidade = CStr(IIf(reader("Localidade") Is DBNull.Value, Nothing, reader("Localidade")))
                    End If
                End If
            End Using
        End Using

        Return umCodigo_Postal
    End Function

    ''' <summary>
    ''' Serializes the whole list into one text parameter, so the procedure handles every item in a
    ''' single call. The transaction is committed only after ExecuteNonQuery returns. If the call
    ''' throws, the transaction is disposed without being committed.
    ''' </summary>
    Public Sub GravarInternos(CodigosPostais As List(Of CodigoPostalInterno))
        Using conn As New SqlClient.SqlConnection(StringCnn)
            conn.Open()
            Using tran As SqlClient.SqlTransaction = conn.BeginTransaction
                Using cm As New SqlClient.SqlCommand("gravarCodigosPostaisInternos", conn, tran)
                    ' Allows the procedure 60 seconds instead of the default command timeout.
                    cm.CommandTimeout = 60
                    cm.CommandType = System.Data.CommandType.StoredProcedure
                    ' The procedure has to parse whatever format TextFormatHelper produces for
                    ' this list type. Changing that format on either side breaks the save.
                    Dim txt As String = Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of List(Of CodigoPostalInterno))(CodigosPostais)
                    cm.Parameters.AddWithValue("@CodigosPostaisInternos", txt)
                    cm.ExecuteNonQuery()
                End Using
                tran.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fills a DataTable through a data adapter, closes the connection, and then lets getLista map
    ''' the columns to CodigoPostalInterno, with "" as its second argument.
    ''' </summary>
    Public Function ListaInternos() As List(Of CodigoPostalInterno)
        Using DtTable As New DataTable
            Using conn As New SqlClient.SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getCodigosPostaisInternos", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(DtTable)
                End Using
            End Using
            If DtTable IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(DtTable, "")
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Follows the same fill-then-map pattern as ListaInternos, with a different procedure.
    ''' </summary>
    Public Function ListaInternosSemRotaES() As List(Of CodigoPostalInterno)
        Using DtTable As New DataTable
            Using conn As New SqlClient.SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getCodigosPostaisInternosSemRotaES", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(DtTable)
                End Using
            End Using
            If DtTable IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(DtTable, "")
            Else
                Return Nothing
            End If
        End Using
    End Function



    ''' <summary>
    ''' Follows the same pattern as ListaInternos. Only the procedure name differs.
    ''' </summary>
    Public Function ListaInternosRotaES() As List(Of CodigoPostalInterno)
        Using DtTable As New DataTable
            Using conn As New SqlClient.SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getCodigosPostaisInternosES", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(DtTable)
                End Using
            End Using
            If DtTable IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(DtTable, "")
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Follows the same pattern as ListaInternos. The rows come from the procedure named below.
    ''' </summary>
    Public Function ListaInternosGeralSede() As List(Of CodigoPostalInterno)
        Using DtTable As New DataTable
            Using conn As New SqlClient.SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getCodigosPostaisGeralSede", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(DtTable)
                End Using
            End Using
            If DtTable IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(DtTable, "")
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Follows the same pattern as ListaInternos, reading from the procedure named below.
    ''' </summary>
    Public Function ListaInternosTodos() As List(Of CodigoPostalInterno)
        Using DtTable As New DataTable
            Using conn As New SqlClient.SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getCodigosPostaisInternosTodos", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(DtTable)
                End Using
            End Using
            If DtTable IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(DtTable, "")
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Passes the country and postal code through the inherited NullValueDB before adding them as
    ''' parameters. The rows are mapped to Localidade objects instead of CodigoPostalInterno.
    ''' </summary>
    Public Function ListaLocalidade(Pais As String, CodigoPostal As String) As List(Of Localidade)
        Using DtTable As New DataTable
            Using conn As New SqlClient.SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getPaisCodigoPostalLocalidades", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The parameter names must match the procedure's own names, because they are
                    ' bound by name here and not by position.
                    da.SelectCommand.Parameters.AddWithValue("@Pais", NullValueDB(Pais))
                    da.SelectCommand.Parameters.AddWithValue("@Codigo_Postal", NullValueDB(CodigoPostal))
                    da.Fill(DtTable)
                End Using
            End Using
            If DtTable IsNot Nothing Then
                Return getLista(Of Localidade)(DtTable, "")
            Else
                Return Nothing
            End If
        End Using
    End Function

End Class
