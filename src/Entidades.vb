Imports Transportes.Global.Common.TextFormat

Imports System.Data

''' <summary>
''' Data access for entities, their addresses, attachments and the entity-to-client conversion. Each
''' method opens its own connection from the inherited StringCnn and runs one stored procedure.
''' Writes run inside a transaction that is committed only after the command returns, so if the
''' command throws, the Using block disposes the transaction uncommitted and its work is rolled
''' back.
''' </summary>
Public Class Entidades
    Inherits dalBase

    ''' <summary>
    ''' Shared slot behind GetInstance; once it is set, every caller of GetInstance receives this
    ''' same object.
    ''' </summary>
    Private Shared MinhaInstancia As Entidades

    ''' <summary>
    ''' Creates the instance on the first call and returns the stored one on every later call. The
    ''' methods shown keep no per-call state in fields, so callers share nothing but the connection
    ''' string.
    ''' </summary>
    Public Shared Function GetInstance() As Entidades
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Entidades
        End If
        Return MinhaInstancia
    End Function

#Region "Entidade"


    ''' <summary>
    ''' Sends the whole entity as one value: TextFormatHelper.SerializeObject turns the object graph
    ''' into a single parameter, and GravarEntidade must read every field, child list included, out
    ''' of that one value.
    ''' </summary>
    Public Sub Gravar(ByVal umaEntidade As Classes.Entidade)

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("GravarEntidade", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@umaEntidade", TextFormatHelper.SerializeObject(umaEntidade))
                    Command.ExecuteNonQuery()
                End Using
                ' Commit is reached only if ExecuteNonQuery did not throw. On an exception,
                ' disposing the uncommitted transaction rolls the save back.
                trans.Commit()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Deletes by entity key. The operator name travels with it so the procedure can record who
    ''' performed the delete.
    ''' </summary>
    Public Sub Eliminar(ByVal Entidade As Guid, ByVal Operador As String)
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("eliminarEntidade", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@Entidade", Entidade)
                    Command.Parameters.AddWithValue("@Operador", Operador)

                    Command.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a full entity from a multi-result DataSet whose tables come in a fixed order. It
    ''' returns Nothing when Dados is Nothing, when the set has 11 or fewer tables, or when table 0
    ''' has no rows. For example, a set of 11 tables yields Nothing even if table 0 holds the entity
    ''' row, because the check needs at least 12 tables (indexes 0 to 11).
    ''' </summary>
    Public Function CarregarDadosEntidade(Dados As DataSet) As Classes.Entidade
        Dim umaEntidade As Classes.Entidade = Nothing
        If (Dados IsNot Nothing) Then
            If (Dados.Tables.Count > 11) Then
                If (Dados.Tables(0).Rows.Count > 0) Then
                    ' Table 0 holds the entity's own columns; getFicha maps it to one object. If
                    ' that gives Nothing, none of the child collections below are filled.
                    umaEntidade = DAL.DALConn.getFicha(Of Classes.Entidade)(Dados.Tables(0))
                    If (umaEntidade IsNot Nothing) Then
                        ' Table 1 lists business areas. Each Area value is cast to Char() and
                        ' rebuilt as a String, so the column must hold something that converts to
                        ' a character array.
                        umaEntidade.AreasNegocio = (From x As DataRow In Dados.Tables(1)
                                Select New String(CType(x("Area"), Char()))).ToList()

                        ' Table 2 holds the main address with every contact field. Only the first
                        ' row is used, and an empty table leaves Morada as Nothing.
                        umaEntidade.Morada = (From x As DataRow In Dados.Tables(2)
                            Select New Classes.EntidadeMorada With {.Entidade = NullValue(x("Entidade")), .Tipo = NullValue(x("Tipo")), .Descricao = NullValue(x("Descricao")),
                                        .Morada = New Classes.clsMorada With {.Morada = NullValue(x("Morada")), .Nome = NullValue(x("Nome")), .Contacto = NullValue(x("Contacto")), .Telefone = NullValue(x("Telefone")), .Telemovel = NullValue(x("Telemovel")), .Morada1 = NullValue(x("Morada1")), .Morada2 = NullValue(x("Morada2")), .CodigoPostal = NullValue(x("CodigoPostal")), .Cidade = NullValue(x("Cidade")), .Pais = NullValue(x("Pais")), .Estado = NullValue(x("Estado")), .Email = NullValue(x("Email"))}}).FirstOrDefault()

                        ' Table 3 lists all addresses, but only the key columns (Entidade, Tipo,
                        ' Descricao and the address id) are read. Contact details stay empty until
                        ' getMorada is called for one of them.
                        umaEntidade.Moradas = (From x As DataRow In Dados.Tables(3)
                            Select New Classes.EntidadeMorada With {.Entidade = NullValue(x("Entidade")), .Tipo = NullValue(x("Tipo")), .Descricao = NullValue(x("Descricao")), .Morada = New Classes.clsMorada With {.Morada = NullValue(x("Morada"))}}).ToList()

                        ' Table 4 supplies meetings, mapping only the id and date of each one.
                        umaEntidade.Reunioes = (From x As DataRow In Dados.Tables(4)
                                             Select New Classes.Reuniao With {.Reuniao = NullValue(x("Reuniao")), .DataReuniao = NullValue(x("DataReuniao"))}).ToList()

                        ' Tables 5 to 9 map by position. Tables 7 (external accounts) and 9
                        ' (database record) become single objects; the others become lists.
                        umaEntidade.Tabelas = DALConn.getLista(Of Classes.EntidadeAnexo)(Dados.Tables(5))
                        umaEntidade.Servicos = DALConn.getLista(Of Classes.clsClienteServico)(Dados.Tables(6))
                        umaEntidade.ContasExternas = DALConn.getFicha(Of Classes.EntidadeContaExterna)(Dados.Tables(7))
                        umaEntidade.Utilizadores = DALConn.getLista(Of Classes.clsUtilizadores)(Dados.Tables(8))
                        umaEntidade.FichaDataBase = DALConn.getFicha(Of Classes.DataBaseFicha)(Dados.Tables(9))
                        ' Table 10 lists file names from the Ficheiro column, converted the same
                        ' way as the Area values.
                        umaEntidade.LinksDataBase = (From x In Dados.Tables(10).Rows
                                             Select New String(CType(x("Ficheiro"), Char()))).ToList()

                        ' Table 11 gives the collection days. It is the reason the count check
                        ' above requires more than 11 tables.
                        umaEntidade.DiasRecolha = DALConn.getLista(Of Classes.UtilizadorDiaRecolha)(Dados.Tables(11))

                    End If
                End If
            End If
        End If
        Return umaEntidade
    End Function

    ''' <summary>
    ''' Loads an entity by key. Fill turns every result set from getEntidade into a table of ds, in
    ''' order, and the connection is already closed when CarregarDadosEntidade parses them.
    ''' </summary>
    Public Function Ficha(ByVal Entidade As Guid) As Classes.Entidade
        Dim umaEntidade As Classes.Entidade

        Using ds As New DataSet
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getEntidade", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Entidade", Entidade)
                    da.Fill(ds)
                End Using
            End Using
            umaEntidade = CarregarDadosEntidade(ds)
        End Using
        Return umaEntidade
    End Function

    ''' <summary>
    ''' Same as the Guid overload, but the lookup is by code. getEntidadeCodigo must therefore
    ''' return the same twelve result sets, in the same order, as getEntidade, or the positional
    ''' parsing reads the wrong tables.
    ''' </summary>
    Public Function Ficha(ByVal Codigo As String) As Classes.Entidade
        Dim umaEntidade As Classes.Entidade

        Using ds As New DataSet
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getEntidadeCodigo", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    da.Fill(ds)
                End Using
            End Using
            umaEntidade = CarregarDadosEntidade(ds)
        End Using

        Return umaEntidade
    End Function

    ''' <summary>
    ''' Lists the entities for client support. The bracketed procedure name is accepted by SQL
    ''' Server as a quoted identifier.
    ''' </summary>
    Public Function ListaEntidadesApoioCliente() As List(Of Classes.EntidadeLista)
        Dim Devolver As List(Of Classes.EntidadeLista)

        Using dt As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("[getEntidadesApoioCliente]", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            Devolver = DALConn.getLista(Of Classes.EntidadeLista)(dt)
        End Using
        Return Devolver
    End Function

    ''' <summary>
    ''' Calls the same procedure with the same filter as Lista, but maps each row to the lighter
    ''' EntidadeLista type.
    ''' </summary>
    Public Function ListaExtra(ByVal Tipo As Classes.TiposEntidade?) As List(Of Classes.EntidadeLista)
        Dim Devolver As List(Of Classes.EntidadeLista)

        Using dt As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getEntidades", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The optional type goes through NullValueDB because a parameter added with a
                    ' value of Nothing is not sent to the procedure at all.
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", NullValueDB(Tipo))
                    da.Fill(dt)
                End Using
            End Using

            Devolver = DALConn.getLista(Of Classes.EntidadeLista)(dt)
        End Using
        Return Devolver
    End Function

    ''' <summary>
    ''' Returns full Entidade objects, but only the columns getEntidades returns are filled. Child
    ''' collections such as addresses and meetings are filled only by Ficha.
    ''' </summary>
    Public Function Lista(ByVal Tipo As Classes.TiposEntidade?) As List(Of Classes.Entidade)
        Dim Devolver As List(Of Classes.Entidade)

        Using dt As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getEntidades", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", NullValueDB(Tipo))
                    da.Fill(dt)
                End Using
            End Using

            Devolver = DALConn.getLista(Of Classes.Entidade)(dt)
        End Using
        Return Devolver

    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the procedure yields no rows, so callers must test
    ''' for Nothing.
    ''' </summary>
    Public Function AreasNegocio() As List(Of String)
        Dim Devolver As List(Of String) = Nothing

        Using dt As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getAreasNegocio", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using

            If (dt IsNot Nothing) Then
                If (dt.Rows.Count > 0) Then
                    ' Rows is enumerated as Object, so x("Area") is resolved at run time. Each
                    ' value is cast to Char() and turned into a String.
                    Devolver = (From x In dt.Rows Select New String(CType(x("Area"), Char()))).ToList()
                End If
            End If
        End Using
        Return Devolver
    End Function

    ''' <summary>
    ''' Fills in the full details of an address the caller already identified by entity, type and
    ''' address id. The same object is changed and returned. umaMorada.Morada must not be Nothing,
    ''' because its id is read for the lookup.
    ''' </summary>
    Public Function getMorada(ByVal umaMorada As Classes.EntidadeMorada) As Classes.EntidadeMorada
        Using Dados As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getEntidadeMorada", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Entidade", umaMorada.Entidade)
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", umaMorada.Tipo)
                    da.SelectCommand.Parameters.AddWithValue("@Morada", umaMorada.Morada.Morada)
                    da.Fill(Dados)
                End Using
            End Using

            With umaMorada
                ' Replaces the inner address with the first matching row. When no row matches,
                ' FirstOrDefault leaves Morada as Nothing.
                .Morada = (From x As DataRow In Dados Select New Classes.clsMorada With {.Morada = NullValue(x("Morada")), .Nome = NullValue(x("Nome")), .Contacto = NullValue(x("Contacto")), .Telefone = NullValue(x("Telefone")), .Telemovel = NullValue(x("Telemovel")), .Morada1 = NullValue(x("Morada1")), .Morada2 = NullValue(x("Morada2")), .CodigoPostal = NullValue(x("CodigoPostal")), .Cidade = NullValue(x("Cidade")), .Pais = NullValue(x("Pais")), .Estado = NullValue(x("Estado")), .Email = NullValue(x("Email"))}).FirstOrDefault()
            End With
        End Using

        Return umaMorada
    End Function

    ''' <summary>
    ''' Inserts or updates one entity address and writes the id returned by the procedure back into
    ''' the object. umaMorada.Morada must be set.
    ''' </summary>
    Public Sub GravarMorada(ByVal umaMorada As Classes.EntidadeMorada)

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("GravarEntidadeMorada", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@Entidade", NullValueDB(umaMorada.Entidade))
                    Command.Parameters.AddWithValue("@Descricao", NullValueDB(umaMorada.Descricao))
                    Command.Parameters.AddWithValue("@Tipo", NullValueDB(umaMorada.Tipo))
                    Command.Parameters.AddWithValue("@Morada", NullValueDB(umaMorada.Morada.Morada))
                    ' Nome, Morada1, CodigoPostal and Cidade skip NullValueDB. When any of them is
                    ' Nothing, that parameter is not sent, and the procedure gets no value for it.
                    Command.Parameters.AddWithValue("@Nome", umaMorada.Morada.Nome)
                    Command.Parameters.AddWithValue("@Contacto", NullValueDB(umaMorada.Morada.Contacto))
                    Command.Parameters.AddWithValue("@Telefone", NullValueDB(umaMorada.Morada.Telefone))
                    Command.Parameters.AddWithValue("@Telemovel", NullValueDB(umaMorada.Morada.Telemovel))
                    Command.Parameters.AddWithValue("@Morada1", umaMorada.Morada.Morada1)
                    Command.Parameters.AddWithValue("@Morada2", NullValueDB(umaMorada.Morada.Morada2))
                    Command.Parameters.AddWithValue("@CodigoPostal", umaMorada.Morada.CodigoPostal)
                    Command.Parameters.AddWithValue("@Cidade", umaMorada.Morada.Cidade)
                    Command.Parameters.AddWithValue("@Pais", NullValueDB(umaMorada.Morada.Pais))
                    Command.Parameters.AddWithValue("@Estado", NullValueDB(umaMorada.Morada.Estado))
                    Command.Parameters.AddWithValue("@Email", NullValueDB(umaMorada.Morada.Email))

                    ' The procedure's first returned value becomes the address id, so a new
                    ' address takes on its database key. Clearing Novo then marks the object as
                    ' saved. Both changes happen before Commit.
                    umaMorada.Morada.Morada = Command.ExecuteScalar()
                    umaMorada.Novo = False
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one address by entity, type and address id. The scalar the procedure returns is
    ''' written back into the id field.
    ''' </summary>
    Public Sub EliminarMorada(ByVal umaMorada As Classes.EntidadeMorada)
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("eliminarEntidadeMorada", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@Entidade", umaMorada.Entidade)
                    Command.Parameters.AddWithValue("@Tipo", umaMorada.Tipo)
                    Command.Parameters.AddWithValue("@Morada", umaMorada.Morada.Morada)

                    umaMorada.Morada.Morada = Command.ExecuteScalar
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Loads the list of entry methods and maps each row to a MetodoEntrada.
    ''' </summary>
    Public Function getMetodosEntrada() As List(Of Classes.MetodoEntrada)
        Dim Devolver As List(Of Classes.MetodoEntrada)

        Using dt As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getMetodosEntrada", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            Devolver = DALConn.getLista(Of Classes.MetodoEntrada)(dt)
        End Using
        Return Devolver
    End Function

#Region "Conversão de Entidade em Cliente"
    ''' <summary>
    ''' Only records a request to convert the entity into a client. ConverterCliente below performs
    ''' the conversion.
    ''' </summary>
    Public Sub PedidoConversaoCliente(ByVal Entidade As Guid, ByVal Operador As String)
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("inserirPedidoConversaoEntidadeCliente", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@Entidade", Entidade)
                    Command.Parameters.AddWithValue("@Operador", Operador)
                    Command.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Converts an entity into a client under the given code and issues a new login password.
    ''' RandomPassword.Generate runs before the connection opens, so a failure there leaves the
    ''' database untouched.
    ''' </summary>
    Public Sub ConverterCliente(ByVal Entidade As Guid, CodigoCliente As String, Operador As String)
        Dim NewPass As String = RandomPassword.Generate

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("ConverterEntidadeCliente", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@Entidade", Entidade)
                    Command.Parameters.AddWithValue("@CodigoCliente", CodigoCliente)

                    ' The generated password is sent both as generated and as its Seguranca.Hash
                    ' digest with the "SHA" option. The procedure stores whichever it needs.
                    Command.Parameters.AddWithValue("@Password", NewPass)
                    Command.Parameters.AddWithValue("@EncriptPassword", Seguranca.Hash(NewPass, "SHA"))

                    Command.Parameters.AddWithValue("@Operador", Operador)
                    Command.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub
#End Region


    ''' <summary>
    ''' Turns a stored registration (by ID) into an entity with the given code and branch. It runs
    ''' in a transaction like the other writes.
    ''' </summary>
    Public Sub ConverterRegisto(ByVal ID As Guid, CodigoEntidade As String, Filial As String)
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlClient.SqlTransaction = cnn.BeginTransaction
                Using Command As New SqlClient.SqlCommand("ConverterRegistoEntidade", cnn, trans)
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.AddWithValue("@ID", ID)
                    Command.Parameters.AddWithValue("@Codigo", CodigoEntidade)
                    Command.Parameters.AddWithValue("@Filial", Filial)

                    Command.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reports whether any conversion request is pending. No transaction is opened because only a
    ''' read takes place.
    ''' </summary>
    Public Function ExistePedidoConversaoCliente() As Boolean
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using Command As New SqlClient.SqlCommand("ExistePedidoConversaoCliente", cnn)
                Command.CommandType = CommandType.StoredProcedure

                ' ExecuteScalar returns Object, so the comparison with 0 is resolved at run time.
                ' A first value of 3, for example, gives True, and 0 gives False.
                Return Command.ExecuteScalar() > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the raw table instead of mapped objects. The caller receives a live DataTable and
    ''' becomes responsible for disposing it.
    ''' </summary>
    Public Function ListaPedidoConversaoCliente() As DataTable
        Dim dt As New DataTable

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using da As New SqlClient.SqlDataAdapter("ListaPedidoConversaoCliente", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.Fill(dt)
            End Using
        End Using

        Return dt
    End Function

#Region "Anexos"
    ''' <summary>
    ''' Deletes an attachment by its id alone, with no transaction, since one procedure call does
    ''' the work.
    ''' </summary>
    Public Sub EliminarAnexo(ByVal umAnexo As Classes.EntidadeAnexo)
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using Command As New SqlClient.SqlCommand("EliminarAnexo", cnn)
                Command.CommandType = CommandType.StoredProcedure

                Command.Parameters.AddWithValue("@Anexo", umAnexo.Anexo)

                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Saves an attachment. Anexo may be empty for a new one, which NullValueDB handles, and the
    ''' scalar the procedure returns replaces Anexo so the object carries its database key
    ''' afterwards.
    ''' </summary>
    Public Sub InserirAnexo(ByVal umAnexo As Classes.EntidadeAnexo)
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using Command As New SqlClient.SqlCommand("gravarAnexo", cnn)
                Command.CommandType = CommandType.StoredProcedure

                Command.Parameters.AddWithValue("@Entidade", umAnexo.Entidade)
                Command.Parameters.AddWithValue("@Anexo", NullValueDB(umAnexo.Anexo))
                Command.Parameters.AddWithValue("@Tipo", umAnexo.Tipo)
                Command.Parameters.AddWithValue("@Nome", umAnexo.Nome)
                Command.Parameters.AddWithValue("@Caminho", umAnexo.Caminho)

                umAnexo.Anexo = Command.ExecuteScalar
            End Using
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Inserts a client registration from the entity's name, tax number, private flag and main
    ''' address. Registo.Morada and its inner Morada must both be set. ExecuteNonQuery reports
    ''' affected rows, so the result is True only when at least one row count comes back; a
    ''' procedure that suppresses counts returns -1, which gives False.
    ''' </summary>
    Public Function InserirRegisto(ByVal Registo As Classes.Entidade) As Boolean
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using com As New SqlClient.SqlCommand("Inserir_Registo_Clientes", cnn)
                com.CommandType = CommandType.StoredProcedure
                com.Parameters.AddWithValue("@Nome", Registo.Nome)
                com.Parameters.AddWithValue("@Morada", Registo.Morada.Morada.Morada1)
                com.Parameters.AddWithValue("@CodigoPostal", Registo.Morada.Morada.CodigoPostal)
                com.Parameters.AddWithValue("@Localidade", Registo.Morada.Morada.Cidade)
                com.Parameters.AddWithValue("@pais", Registo.Morada.Morada.Pais)
                com.Parameters.AddWithValue("@telefone", Registo.Morada.Morada.Telefone)
                com.Parameters.AddWithValue("@email", Registo.Morada.Morada.Email)
                com.Parameters.AddWithValue("@contacto", Registo.Morada.Morada.Contacto)
                com.Parameters.AddWithValue("@NIF", Registo.NIF)
                com.Parameters.AddWithValue("@Particular", Registo.Particular)
                Return com.ExecuteNonQuery() > 0
            End Using
        End Using
    End Function

    Public Function getListaSituacoes() As List(Of String)
        Dim Devolver As List(Of String)

        Using dt As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("getListaEntidadesSituacoes", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            ' Each Situacao value is read late-bound from an Object row and turned into a String
            ' through a Char() cast. An empty result gives an empty list, unlike AreasNegocio,
            ' which returns Nothing.
            Devolver = (From x In dt.Rows Select New String(CType(x.item("Situacao"), Char()))).ToList()
        End Using
        Return Devolver

    End Function

End Class
