' Provides data access for transport services and their per-client pricing: it reads service
' lists, paged grids, full service records and price structures from SQL Server stored procedures,
' and writes changes back through others. Callers get the shared instance from GetInstance. Each
' method opens its own connection from StringCnn or goes through the defaultDB helper, so calls
' share no connection or transaction. Whole objects are written by serializing them with
' TextFormatHelper.SerializeObject into one text parameter. Rows are read either column by column
' or through the generic getLista and getFicha helpers, and several readers take multiple result
' sets by position.
Imports Classes
Imports Transportes.Global.Common.TextFormat
''' <summary>
''' Every public method makes its own database round trip, and the only field is the shared
''' instance, so the object carries no per-call state between calls.
''' </summary>
Public Class dalServicos : Inherits dalBase

    ''' <summary>
    ''' Holds the one instance handed out by GetInstance; it is created on the first call and kept
    ''' for the life of the process.
    ''' </summary>
    Private Shared MinhaInstancia As dalServicos

    ''' <summary>
    ''' Returns the shared instance, creating it on first use; every later call gets the same object
    ''' back.
    ''' </summary>
    Public Shared Function GetInstance() As dalServicos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalServicos()
        End If
        Return MinhaInstancia
    End Function

    Sub Gravar(umServico As Classes.clsServicos)

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans = cnn.BeginTransaction
                Using cmd As New SqlClient.SqlCommand("gravarServico", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umServico", TextFormatHelper.SerializeObject(umServico))
                    cmd.ExecuteNonQuery()
                End Using
                ' Commit is reached only if ExecuteNonQuery returned normally; if it throws, the
                ' transaction is disposed uncommitted and SqlClient rolls it back.
                trans.Commit()
            End Using
        End Using

    End Sub

    Public Sub Inserir(umServico As clsServicos)
        ' Novo is set before Gravar serializes the object, so the flag is part of the payload sent
        ' to gravarServico; the caller's object keeps Novo = True afterwards.
        umServico.Novo = True
        Gravar(umServico)

    End Sub

    ''' <summary>
    ''' Deletes by service code through defaultDB rather than an explicit SqlConnection, and opens
    ''' no transaction of its own.
    ''' </summary>
    Public Sub Eliminar(Servico As String)

        Using cmd = defaultDB.GetStoredProcCommand("Eliminar_Servico")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub

    Public Sub Alterar(umServico As clsServicos)

        ' Clears Novo before taking the same Gravar path as Inserir; this flag is the only
        ' difference between the two.
        umServico.Novo = False
        Gravar(umServico)

    End Sub

    ''' <summary>
    ''' Reads every row of ver_Servicos column by column. Each IIf maps DBNull to a default: Nothing
    ''' for text and numeric limits, False for most flag columns and 0 for the three perimeter
    ''' columns. Non-null values are assigned as Object and converted to the property type at run
    ''' time.
    ''' </summary>
    Public Function Lista() As List(Of clsServicos)

        Dim umaLista As New List(Of Classes.clsServicos)

        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Servicos")
            ' A reader that comes back as Nothing yields an empty list, not Nothing.
            If Not dr Is Nothing Then
                While dr.Read
                    Dim umItem As New Classes.clsServicos
                    umItem.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    umItem.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    umItem.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                    umItem.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    umItem.Conversao = IIf(dr("Conversao") Is DBNull.Value, Nothing, dr("Conversao"))
                    umItem.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                    umItem.Peso_Max = IIf(dr("Peso_Max") Is DBNull.Value, Nothing, dr("Peso_Max"))
                    umItem.Largura_MAX = IIf(dr("Largura_MAX") Is DBNull.Value, Nothing, dr("Largura_MAX"))
                    umItem.Altura_MAX = IIf(dr("Altura_MAX") Is DBNull.Value, Nothing, dr("Altura_MAX"))
                    umItem.Comprimento_MAX = IIf(dr("Comprimento_MAX") Is DBNull.Value, Nothing, dr("Comprimento_MAX"))
                    umItem.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    umItem.Empresa_Servico = IIf(dr("Empresa_Servico") Is DBNull.Value, Nothing, dr("Empresa_Servico"))
                    umItem.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                    umItem.N_Volumes_MAX = IIf(dr("N_Volumes_MAX") Is DBNull.Value, Nothing, dr("N_Volumes_MAX"))
                    umItem.Volumetria_MAX = IIf(dr("Volumetria_MAX") Is DBNull.Value, Nothing, dr("Volumetria_MAX"))
                    umItem.Peso_Max_CP = IIf(dr("Peso_Max_CP") Is DBNull.Value, Nothing, dr("Peso_Max_CP"))
                    umItem.Volumetria_Max_CP = IIf(dr("Volumetria_Max_CP") Is DBNull.Value, Nothing, dr("Volumetria_Max_CP"))
                    umItem.Entrega_Sabado = IIf(dr("Entrega_Sabado") Is DBNull.Value, Nothing, dr("Entrega_Sabado"))
                    ' ModoFaturacao is copied as read, with no DBNull substitution, so this column
                    ' is expected to be non-null.
                    umItem.ModoFaturacao = dr("ModoFaturacao")
                    umItem.AgendamentoEntrega = If(dr("AgendamentoEntrega") Is DBNull.Value, False, dr("AgendamentoEntrega"))
                    umItem.Ativo = If(dr("Ativo") Is DBNull.Value, False, dr("Ativo"))
                    umItem.DAC = IIf(dr("DAC") Is DBNull.Value, False, dr("DAC"))
                    umItem.AgendamentoRecolha = IIf(dr("AgendamentoRecolha") Is DBNull.Value, False, dr("AgendamentoRecolha"))
                    umItem.ForcaMedidas = IIf(dr("ForcaMedidas") Is DBNull.Value, False, dr("ForcaMedidas"))
                    umItem.Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                    umItem.ServicoTaxa = IIf(dr("ServicoTaxa") Is DBNull.Value, Nothing, dr("ServicoTaxa"))
                    ' Perimeter columns fall back to 0 rather than Nothing, so a missing limit
                    ' reads as zero.
                    umItem.PerimetroMAX = If(dr("PerimetroMAX") Is DBNull.Value, 0, dr("PerimetroMAX"))
                    umItem.PerimetroFormulaCalculo = If(dr("PerimetroFormulaCalculo") Is DBNull.Value, 0, dr("PerimetroFormulaCalculo"))
                    umItem.Perimetro = If(dr("Perimetro") Is DBNull.Value, 0, dr("Perimetro"))
                    umaLista.Add(umItem)
                End While
            End If
        End Using

        Return umaLista

    End Function

    ''' <summary>
    ''' Fills a DataTable from verServicosEmpresa for one company and converts it with getLista, so
    ''' that helper decides which columns become properties, unlike the explicit mapping of the
    ''' parameterless overload.
    ''' </summary>
    Public Function Lista(Empresa As String) As List(Of clsServicos)

        Dim umaLista As List(Of clsServicos)

        Using Tabela As New DataTable

            Using Link As New SqlClient.SqlConnection(StringCnn)
                Link.Open()

                Using Dados As New SqlClient.SqlDataAdapter("verServicosEmpresa", Link)
                    Dados.SelectCommand.CommandType = CommandType.StoredProcedure

                    Dados.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)

                    Dados.Fill(Tabela)
                End Using
            End Using

            ' The connection's Using block has already ended here, so conversion runs on the
            ' detached table.
            umaLista = getLista(Of Classes.clsServicos)(Tabela, "")

        End Using

        Return umaLista

    End Function

    ''' <summary>
    ''' Serves a paged grid through the generic Lista_Jq procedure, fixing the table to Servicos and
    ''' the key to Servico. Paging, ordering and one search field, text and condition come from the
    ''' caller unchanged.
    ''' </summary>
    Public Function Lista(Pagina As Int16, Tamanho As Int16, Campo_Ordenacao As String, Ordem As Boolean, Pesquisa_Campo As String, Pesquisa_Texto As String, Pesquisa_Condicao As String) As clsJQLista

        Dim umJQLista As clsJQLista = Nothing

        Using cmd = defaultDB.GetStoredProcCommand("Lista_Jq")
            defaultDB.AddInParameter(cmd, "Tabela", DbType.String, "Servicos")
            defaultDB.AddInParameter(cmd, "Chave", DbType.String, "Servico")
            defaultDB.AddInParameter(cmd, "Pagina", DbType.Int16, Pagina)
            defaultDB.AddInParameter(cmd, "Tamanho", DbType.Int16, Tamanho)
            defaultDB.AddInParameter(cmd, "Campo_Ordenacao", DbType.String, Campo_Ordenacao)
            ' Ordem becomes 1 or 0 before it is bound as DbType.Boolean; True gives 1.
            defaultDB.AddInParameter(cmd, "Ordem", DbType.Boolean, If(Ordem, 1, 0))
            defaultDB.AddInParameter(cmd, "Pesquisa_Campo", DbType.String, Pesquisa_Campo)
            defaultDB.AddInParameter(cmd, "Pesquisa_Texto", DbType.String, Pesquisa_Texto)
            defaultDB.AddInParameter(cmd, "Pesquisa_Condicao", DbType.String, Pesquisa_Condicao)
            Using ds As DataSet = defaultDB.ExecuteDataSet(cmd)
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ' The first column of the first row is read as the total record count across
                    ' all pages, not as the count of rows returned.
                    umJQLista = New Classes.clsJQLista With {.page = Pagina, .records = CType(ds.Tables(0).Rows(0)(0), Integer)}
                    ' Pages are rounded up: with records = 45 and Tamanho = 20, 45 / 20 = 2.25 and
                    ' Math.Ceiling gives total = 3.
                    umJQLista.total = Math.Ceiling(umJQLista.records / Tamanho)
                    Dim umaLista As New List(Of Classes.clsServicos)

                    ' Each returned row becomes an item with no paging applied here, since the
                    ' page slice comes from Lista_Jq. Defaults mirror the parameterless Lista,
                    ' except that Cobranca is read here and ModoFaturacao is not.
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim umRegisto As New clsServicos
                        umRegisto.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        umRegisto.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                        umRegisto.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                        umRegisto.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                        umRegisto.Conversao = IIf(dr("Conversao") Is DBNull.Value, Nothing, dr("Conversao"))
                        umRegisto.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                        umRegisto.Peso_Max = IIf(dr("Peso_Max") Is DBNull.Value, Nothing, dr("Peso_Max"))
                        umRegisto.Largura_MAX = IIf(dr("Largura_MAX") Is DBNull.Value, Nothing, dr("Largura_MAX"))
                        umRegisto.Altura_MAX = IIf(dr("Altura_MAX") Is DBNull.Value, Nothing, dr("Altura_MAX"))
                        umRegisto.Comprimento_MAX = IIf(dr("Comprimento_MAX") Is DBNull.Value, Nothing, dr("Comprimento_MAX"))
                        umRegisto.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                        umRegisto.Empresa_Servico = IIf(dr("Empresa_Servico") Is DBNull.Value, Nothing, dr("Empresa_Servico"))
                        umRegisto.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                        umRegisto.N_Volumes_MAX = IIf(dr("N_Volumes_MAX") Is DBNull.Value, Nothing, dr("N_Volumes_MAX"))
                        umRegisto.Volumetria_MAX = IIf(dr("Volumetria_MAX") Is DBNull.Value, Nothing, dr("Volumetria_MAX"))
                        umRegisto.Peso_Max_CP = IIf(dr("Peso_Max_CP") Is DBNull.Value, Nothing, dr("Peso_Max_CP"))
                        umRegisto.Volumetria_Max_CP = IIf(dr("Volumetria_Max_CP") Is DBNull.Value, Nothing, dr("Volumetria_Max_CP"))
                        umRegisto.Entrega_Sabado = IIf(dr("Entrega_Sabado") Is DBNull.Value, False, dr("Entrega_Sabado"))
                        umRegisto.Cobranca = IIf(dr("Cobranca") Is DBNull.Value, False, dr("Cobranca"))
                        umRegisto.AgendamentoEntrega = If(dr("AgendamentoEntrega") Is DBNull.Value, False, dr("AgendamentoEntrega"))
                        umRegisto.Ativo = If(dr("Ativo") Is DBNull.Value, False, dr("Ativo"))
                        umRegisto.DAC = IIf(dr("DAC") Is DBNull.Value, False, dr("DAC"))
                        umRegisto.AgendamentoRecolha = IIf(dr("AgendamentoRecolha") Is DBNull.Value, False, dr("AgendamentoRecolha"))
                        umRegisto.ForcaMedidas = IIf(dr("ForcaMedidas") Is DBNull.Value, False, dr("ForcaMedidas"))
                        umRegisto.Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                        umRegisto.ServicoTaxa = IIf(dr("ServicoTaxa") Is DBNull.Value, Nothing, dr("ServicoTaxa"))
                        umRegisto.PerimetroMAX = If(dr("PerimetroMAX") Is DBNull.Value, 0, dr("PerimetroMAX"))
                        umRegisto.PerimetroFormulaCalculo = If(dr("PerimetroFormulaCalculo") Is DBNull.Value, 0, dr("PerimetroFormulaCalculo"))
                        umRegisto.Perimetro = If(dr("Perimetro") Is DBNull.Value, 0, dr("Perimetro"))
                        umaLista.Add(umRegisto)
                    Next

                    umJQLista.rows = umaLista

                Else
                    ' With no data set, no table or no rows, the result is page 1 with zero
                    ' records and zero pages, and rows is left unassigned.
                    umJQLista = New Classes.clsJQLista With {.page = 1, .records = 0, .total = 0}
                End If
            End Using
        End Using

        Return umJQLista

    End Function

    ''' <summary>
    ''' Reads the same ver_Servicos rows as the parameterless Lista, but it also fills Cobranca. For
    ''' Cobranca, DAC, AgendamentoRecolha, ForcaMedidas and Seguro it maps DBNull to Nothing instead
    ''' of False; for a plain Boolean property, Nothing still converts to False.
    ''' </summary>
    Public Function Lista_2() As List(Of clsServicos)

        Dim Lista As New List(Of Classes.clsServicos)

        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Servicos")
            If Not dr Is Nothing Then
                While dr.Read
                    Dim umItem As New Classes.clsServicos
                    umItem.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    umItem.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    umItem.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                    umItem.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    umItem.Conversao = IIf(dr("Conversao") Is DBNull.Value, Nothing, dr("Conversao"))
                    umItem.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                    umItem.Peso_Max = IIf(dr("Peso_Max") Is DBNull.Value, Nothing, dr("Peso_Max"))
                    umItem.Largura_MAX = IIf(dr("Largura_MAX") Is DBNull.Value, Nothing, dr("Largura_MAX"))
                    umItem.Altura_MAX = IIf(dr("Altura_MAX") Is DBNull.Value, Nothing, dr("Altura_MAX"))
                    umItem.Comprimento_MAX = IIf(dr("Comprimento_MAX") Is DBNull.Value, Nothing, dr("Comprimento_MAX"))
                    umItem.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    umItem.Empresa_Servico = IIf(dr("Empresa_Servico") Is DBNull.Value, Nothing, dr("Empresa_Servico"))
                    umItem.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                    umItem.N_Volumes_MAX = IIf(dr("N_Volumes_MAX") Is DBNull.Value, Nothing, dr("N_Volumes_MAX"))
                    umItem.Volumetria_MAX = IIf(dr("Volumetria_MAX") Is DBNull.Value, Nothing, dr("Volumetria_MAX"))
                    umItem.Peso_Max_CP = IIf(dr("Peso_Max_CP") Is DBNull.Value, Nothing, dr("Peso_Max_CP"))
                    umItem.Volumetria_Max_CP = IIf(dr("Volumetria_Max_CP") Is DBNull.Value, Nothing, dr("Volumetria_Max_CP"))
                    umItem.Entrega_Sabado = IIf(dr("Entrega_Sabado") Is DBNull.Value, Nothing, dr("Entrega_Sabado"))
                    umItem.Cobranca = IIf(dr("Cobranca") Is DBNull.Value, Nothing, dr("Cobranca"))
                    ' As in Lista, ModoFaturacao has no DBNull substitution and is expected to be
                    ' non-null.
                    umItem.ModoFaturacao = dr("ModoFaturacao")
                    umItem.AgendamentoEntrega = If(dr("AgendamentoEntrega") Is DBNull.Value, False, dr("AgendamentoEntrega"))
                    umItem.Ativo = If(dr("Ativo") Is DBNull.Value, False, dr("Ativo"))
                    umItem.DAC = IIf(dr("DAC") Is DBNull.Value, Nothing, dr("DAC"))
                    umItem.AgendamentoRecolha = IIf(dr("AgendamentoRecolha") Is DBNull.Value, Nothing, dr("AgendamentoRecolha"))
                    umItem.ForcaMedidas = IIf(dr("ForcaMedidas") Is DBNull.Value, Nothing, dr("ForcaMedidas"))
                    umItem.Seguro = IIf(dr("Seguro") Is DBNull.Value, Nothing, dr("Seguro"))
                    umItem.ServicoTaxa = IIf(dr("ServicoTaxa") Is DBNull.Value, Nothing, dr("ServicoTaxa"))
                    umItem.PerimetroMAX = If(dr("PerimetroMAX") Is DBNull.Value, 0, dr("PerimetroMAX"))
                    umItem.PerimetroFormulaCalculo = If(dr("PerimetroFormulaCalculo") Is DBNull.Value, 0, dr("PerimetroFormulaCalculo"))
                    umItem.Perimetro = If(dr("Perimetro") Is DBNull.Value, 0, dr("Perimetro"))

                    Lista.Add(umItem)
                End While
            End If
        End Using

        Return Lista

    End Function

    ''' <summary>
    ''' Same pattern as Lista(Empresa) without a filter: verServicosAtivos is read into a table and
    ''' converted by getLista.
    ''' </summary>
    Public Function ListaAtivos() As List(Of clsServicos)

        Dim Lista As List(Of clsServicos)

        Using Tabela As New DataTable

            Using Link As New SqlClient.SqlConnection(StringCnn)
                Link.Open()

                Using Dados As New SqlClient.SqlDataAdapter("verServicosAtivos", Link)
                    Dados.SelectCommand.CommandType = CommandType.StoredProcedure

                    Dados.Fill(Tabela)
                End Using
            End Using

            Lista = getLista(Of Classes.clsServicos)(Tabela, "")

        End Using

        Return Lista

    End Function

    ''' <summary>
    ''' One call returns two result sets. Table 0 holds services and table 1 holds extra volume
    ''' types keyed by service code. Each service then gets a TiposVolumesDisponiveis list built
    ''' from the extras whose Servico equals its own when both are lowered, so "ABC" and "abc"
    ''' match.
    ''' </summary>
    Public Function ListaAtivosETiposDeVolumes() As List(Of clsServicos)

        Dim listaTiposDeVolumesExtras As List(Of ServicoTipoVolumeExtra)

        Dim lista As List(Of clsServicos) = Nothing

        'ir buscar os Servicos
        Using ds As New DataSet()
            Using Link As New SqlClient.SqlConnection(StringCnn)
                Link.Open()
                Using Dados As New SqlClient.SqlDataAdapter("verServicosAtivosETiposDeVolumes", Link)
                    Dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    Dados.Fill(ds)
                End Using
            End Using
            ' Tables are taken by index, so the procedure must return services first and extras
            ' second.
            lista = getLista(Of clsServicos)(ds.Tables(0), "")

            listaTiposDeVolumesExtras = getLista(Of ServicoTipoVolumeExtra)(ds.Tables(1), "")

            ' The attach step runs only when both lists exist and are non-empty; otherwise
            ' TiposVolumesDisponiveis keeps whatever getLista left in it.
            If Not lista Is Nothing AndAlso
                Not listaTiposDeVolumesExtras Is Nothing AndAlso
                listaTiposDeVolumesExtras.Count > 0 AndAlso
                lista.Count > 0 Then
                lista.ForEach(Sub(Servico)
                                  ' The query is deferred, but ToList on the next statement runs
                                  ' it at once for this service; a service with no matching extras
                                  ' gets an empty list.
                                  Dim extras = (From x In listaTiposDeVolumesExtras Where x.Servico.ToLower = Servico.Servico.ToLower)

                                  ' Only TipoVolume and TipoVolumeNome are carried over, becoming
                                  ' Pacote and Descricao of each clsTipos_Pacote.
                                  Servico.TiposVolumesDisponiveis = (From x In extras Select New clsTipos_Pacote With {.Pacote = x.TipoVolume, .Descricao = x.TipoVolumeNome}).ToList
                              End Sub)
            End If
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Returns the first table of Ver_pais_servico, or Nothing when no data set or no table comes
    ''' back.
    ''' </summary>
    Public Function Servico_Pais(Pais As String, Cliente As String) As DataTable

        Dim Tabela As DataTable = Nothing

        Using cmd = defaultDB.GetStoredProcCommand("Ver_pais_servico")
            ' Country and client that are Nothing or empty are both sent as DBNull, so the
            ' procedure sees the two cases alike.
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais), Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
            Using ds As DataSet = defaultDB.ExecuteDataSet(cmd)
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                    Tabela = ds.Tables(0)
                End If
            End Using
        End Using

        Return Tabela

    End Function

    ''' <summary>
    ''' Looks up the display name of one service from the first row of verServicoNome. The returned
    ''' clsSimples is never Nothing: with no rows it stays empty, and Codigo is filled from the
    ''' argument only when a row was found.
    ''' </summary>
    Public Function Pesquisa_Nome(Servico As String) As Classes.clsSimples

        Dim umNome As New Classes.clsSimples

        Using Tabela As New DataTable

            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using Dados As New SqlClient.SqlDataAdapter("verServicoNome", cnn)
                    Dados.SelectCommand.CommandType = CommandType.StoredProcedure

                    Dados.SelectCommand.Parameters.AddWithValue("@Servico", Servico)

                    Dados.Fill(Tabela)
                End Using
            End Using

            If Not Tabela Is Nothing AndAlso Tabela.Rows.Count > 0 Then
                umNome.Codigo = Servico
                umNome.Nome = IIf(Tabela.Rows(0)("Nome") Is DBNull.Value, Nothing, Tabela.Rows(0)("Nome"))
            End If

        End Using

        Return umNome

    End Function

    ''' <summary>
    ''' Builds the full record of one service from ver_Servico's result sets, read by position: 0
    ''' the service, 1 its weight packages, 2 their weights, 3 its zones, 4 zone countries, 5 zone
    ''' postal codes, 6 additional costs and 7 extra volume types. Nothing is returned unless more
    ''' than six tables arrive and table 0 yields a service.
    ''' </summary>
    Public Function Ficha(Servico As String) As Classes.clsServicos
        Dim ficha1 As Classes.clsServicos = Nothing

        Using ds = New DataSet()
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As New SqlClient.SqlDataAdapter("ver_Servico", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    dados.Fill(ds)
                End Using
            End Using

            If ds.Tables.Count > 6 Then
                ficha1 = getFicha(Of Classes.clsServicos)(ds.Tables(0), "")
                If Not ficha1 Is Nothing Then
                    ficha1.Pacotes = getLista(Of Classes.ServicoPacotesPesos)(ds.Tables(1), "")
                    For Each servicoPacote As ServicoPacotesPesos In ficha1.Pacotes
                        ' A package's weights are the Peso values of table 2 rows whose
                        ' ServicoPacote equals this package's, converted to Decimal, in table
                        ' order; the comparison is late-bound because the column value is an
                        ' Object.
                        servicoPacote.Pesos = (From x In ds.Tables(2) Where x("ServicoPacote") = servicoPacote.ServicoPacote Select Convert.ToDecimal(x("Peso"))).ToList()
                    Next

                    ficha1.Zonas = getLista(Of Classes.ServicoZona)(ds.Tables(3), "")

                    For Each servicoZona As ServicoZona In ficha1.Zonas
                        ' A zone's countries come from table 4 rows with a matching ServicoZona,
                        ' with Pais and Nome converted by CStr.
                        servicoZona.Paises = (From x In ds.Tables(4) Where x("ServicoZona") = servicoZona.ServicoZona Select New clsPaises With {
                        .Pais = CStr(x("Pais")),
                        .Nome = CStr(x("Nome"))}).ToList

                        ' Postal codes come from table 5 rows of the same zone; CodigoPostal is
                        ' converted to a Char array with CType and wrapped in a new String.
                        servicoZona.CodigosPostais = (From x In ds.Tables(5) Where x("ServicoZona") = servicoZona.ServicoZona Select New String(CType(x("CodigoPostal"), Char()))).ToList

                    Next

                    ficha1.CustosAdicionais = getLista(Of Classes.ServicoCustoAdicional)(ds.Tables(6), "")

                    ficha1.TipoVolumesExtras = getLista(Of Classes.ServicoTipoVolumeExtra)(ds.Tables(7), "")
                End If
            End If
        End Using

        Return ficha1
    End Function

    ''' <summary>
    ''' Returns one price from ver_Servico_Preco for client, service, destination country, package,
    ''' weight and type; the destination country is bound under the name Pais.
    ''' </summary>
    Public Function Ver_Preco(Cliente As String, Servico As String, PaisDetinatario As String, Tipo_Pacote As String, Peso As Decimal, Tipo As String) As Decimal
        Dim Preco As Decimal

        Using cmd = defaultDB.GetStoredProcCommand("ver_Servico_Preco")
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, Cliente)
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, PaisDetinatario)
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, Tipo_Pacote)
            defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)
            defaultDB.AddInParameter(cmd, "Tipo", DbType.String, Tipo)

            Dim o As Object = defaultDB.ExecuteScalar(cmd)

            If Not o Is Nothing Then

                Preco = CDec(o)

            Else

                ' Assigning Nothing to a Decimal stores 0, so when ExecuteScalar returns no value
                ' the caller receives 0.
                Preco = Nothing

            End If

        End Using

        Return Preco
    End Function

    ''' <summary>
    ''' Returns the client and zone rows of one service from getServicoClientesZonas, converted by
    ''' getLista; the Return inside the Using blocks still disposes the table and connection.
    ''' </summary>
    Public Function getServicoClientesZonas(servico As String) As List(Of clsZona_Clientes)

        Using Tabela = New DataTable

            Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getServicoClientesZonas", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.SelectCommand.Parameters.AddWithValue("@Servico", servico)

                    dados.Fill(Tabela)
                End Using
            End Using
            Return getLista(Of clsZona_Clientes)(Tabela, "")

        End Using

    End Function

    ''' <summary>
    ''' Saves one package with its weights as a serialized payload inside a transaction. The scalar
    ''' the procedure returns is written back into umRegisto.ServicoPacote, so the caller's object
    ''' carries the identifier afterwards.
    ''' </summary>
    Public Sub GravarServicoPacotePesos(umRegisto As Classes.ServicoPacotesPesos)

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans = cnn.BeginTransaction
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GravarServicoPacotePesos", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umRegisto", TextFormatHelper.SerializeObject(umRegisto))
                    ' The identifier is stored before Commit runs; if Commit then throws, the
                    ' object already holds the value from the rolled-back call.
                    umRegisto.ServicoPacote = cmd.ExecuteScalar()
                End Using
                trans.Commit()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Deletes one package by its identifier inside its own transaction; ExecuteScalar is called,
    ''' but its result is not used.
    ''' </summary>
    Public Sub deleteServicoPacote(ServicoPacote As Long)


        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans = cnn.BeginTransaction
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("deleteServicoPacote", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ServicoPacote", ServicoPacote)
                    cmd.ExecuteScalar()
                End Using
                trans.Commit()
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' Same pattern as GravarServicoPacotePesos for a zone: a serialized payload goes in, and the
    ''' identifier the procedure returns is stored in umRegisto.ServicoZona.
    ''' </summary>
    Public Sub GravarServicoZona(umRegisto As Classes.ServicoZona)

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans = cnn.BeginTransaction
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GravarServicoZona", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umRegisto", TextFormatHelper.SerializeObject(umRegisto))
                    umRegisto.ServicoZona = cmd.ExecuteScalar()
                End Using
                trans.Commit()
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' Deletes one zone by its identifier in its own transaction, committed only after the
    ''' procedure returns.
    ''' </summary>
    Public Sub deleteServicoZona(ServicoZona As Long)

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using trans = cnn.BeginTransaction
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("deleteServicoZona", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ServicoZona", ServicoZona)
                    cmd.ExecuteScalar()
                End Using
                trans.Commit()
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' Returns the billing modes from getModosFaturacao as converted by getLista.
    ''' </summary>
    Public Function getModosFaturacao() As List(Of ModoFaturacao)

        Using Tabela = New DataTable

            Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getModosFaturacao", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.Fill(Tabela)
                End Using
            End Using
            Return getLista(Of ModoFaturacao)(Tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Returns the list of additional costs from getCustosAdicionais, converted by getLista, with
    ''' no service or client filter.
    ''' </summary>
    Public Function getCustosAdicionais() As List(Of ServicoCustoAdicional)

        Using Tabela = New DataTable

            Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getCustosAdicionais", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.Fill(Tabela)
                End Using
            End Using
            Return getLista(Of ServicoCustoAdicional)(Tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Finds the services available to a client between an origin and a destination country and
    ''' postal code, also passing ServicoAtual. Each argument is run through DALConn.NullValueDB
    ''' before binding.
    ''' </summary>
    Public Function ServicosPaisCodigoPostal(PaisOrigem As String, PaisDestino As String, Cliente As String, CodigoPostalOrigem As String, CodigoPostalDestino As String, ServicoAtual As String) As List(Of clsServicos)

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using ds = New DataSet()

                Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getServicosDisponiveisClienteOrigemDestino", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    dados.SelectCommand.Parameters.AddWithValue("@PaisOrigem", DALConn.NullValueDB(PaisOrigem))
                    dados.SelectCommand.Parameters.AddWithValue("@CodigoPostalOrigem", DALConn.NullValueDB(CodigoPostalOrigem))
                    dados.SelectCommand.Parameters.AddWithValue("@PaisDestino", DALConn.NullValueDB(PaisDestino))
                    dados.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", DALConn.NullValueDB(CodigoPostalDestino))
                    dados.SelectCommand.Parameters.AddWithValue("@ServicoAtual", DALConn.NullValueDB(ServicoAtual))

                    dados.Fill(ds)
                End Using

                Dim listaServicos As List(Of clsServicos) = DALConn.getLista(Of clsServicos)(ds.Tables(0), "")


                ' As in ListaAtivosETiposDeVolumes, table 0 holds services and table 1 holds extra
                ' volume types, matched to services by lower-cased service code.
                Dim listaTiposDeVolumesExtras As List(Of ServicoTipoVolumeExtra) = DALConn.getLista(Of ServicoTipoVolumeExtra)(ds.Tables(1), "")

                ' Unlike ListaAtivosETiposDeVolumes, the attach step runs whenever both lists are
                ' not Nothing, even if empty, so a service without extras always ends with an
                ' empty TiposVolumesDisponiveis.
                If Not listaServicos Is Nothing AndAlso
                Not listaTiposDeVolumesExtras Is Nothing Then

                    listaServicos.ForEach(Sub(servico)
                                              Dim extras = (From x In listaTiposDeVolumesExtras Where x.Servico.ToLower = servico.Servico.ToLower)
                                              servico.TiposVolumesDisponiveis = (From x In extras Select New clsTipos_Pacote With {.Pacote = x.TipoVolume, .Descricao = x.TipoVolumeNome}).ToList
                                          End Sub)
                End If

                Return listaServicos
            End Using
        End Using

    End Function


    ''' <summary>
    ''' Reshapes the flat price rows of one service for one client into a tree of type, then zone,
    ''' then package, then weight and value pairs. Rows are grouped in arrival order. The first row
    ''' seen for a type, zone or package supplies its names and identifiers, and later rows only add
    ''' PesoPreco entries.
    ''' </summary>
    Public Function getServicoPesosECustosAdicionais(Servico As String, Cliente As String) As ClienteServicoPrecos

        Dim precos As ClienteServicoPrecos

        Using ds = New DataSet()

            Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getServicoPesosECustosAdicionais", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    dados.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)

                    dados.Fill(ds)
                End Using
            End Using
            ' precos starts with an empty Tipos list, so a client with no price rows still gets a
            ' non-Nothing tree.
            precos = New ClienteServicoPrecos With {.Tipos = New List(Of TipoZona)}
            Dim Pesos = getLista(Of ServicoZonaPacotePesos)(ds.Tables(0), "")
            For Each peso As ServicoZonaPacotePesos In Pesos
                ' Types are looked up by Tipo, and a new TipoZona is created only when none exists
                ' yet, so repeated types share one node.
                Dim ZonasTipos As TipoZona = (From x In precos.Tipos Where x.Tipo = peso.Tipo).FirstOrDefault
                If ZonasTipos Is Nothing Then
                    ZonasTipos = New TipoZona With {.Tipo = peso.Tipo, .Descricao = peso.TipoNome}
                    ZonasTipos.Zonas = New List(Of ZonaPacotes)
                    precos.Tipos.Add(ZonasTipos)
                End If

                ' Zones are searched only inside the current type, so the same zone under two
                ' types becomes two separate nodes.
                Dim zonapacote As ZonaPacotes = (From x In ZonasTipos.Zonas Where x.Zona = peso.Zona).FirstOrDefault

                If zonapacote Is Nothing Then
                    zonapacote = New ZonaPacotes With {.Zona = peso.Zona, .Nome = peso.ZonaNome}
                    zonapacote.ServicoZona = peso.ServicoZona
                    zonapacote.Pacotes = New List(Of PacotePesos)
                    ZonasTipos.Zonas.Add(zonapacote)
                End If

                ' Example: rows (A, zone 1, P, 1 kg), (A, zone 1, P, 2 kg) and (A, zone 2, P, 1
                ' kg) give one type A with two zones; zone 1 holds package P with two weights, and
                ' zone 2 holds P with one.
                Dim pacotespesos As PacotePesos = (From x In zonapacote.Pacotes Where x.Pacote = peso.Pacote).FirstOrDefault

                If pacotespesos Is Nothing Then
                    pacotespesos = New PacotePesos With {.Pacote = peso.Pacote, .Nome = peso.PacoteNome}
                    pacotespesos.ServicoPacote = peso.ServicoPacote
                    ' PrecoAdicional and ValorMinimoVolume are taken from the first row of each
                    ' package; these columns on later rows of the same package are not read.
                    pacotespesos.PrecoAdicional = peso.PrecoAdicional
                    pacotespesos.ValorMinimoVolume = peso.ValorMinimoVolume
                    pacotespesos.Pesos = New List(Of PesoPreco)
                    zonapacote.Pacotes.Add(pacotespesos)
                End If

                pacotespesos.Pesos.Add(New PesoPreco With {.Peso = peso.Peso, .Valor = peso.Valor})

            Next
            precos.CustosAdicionais = getLista(Of CustoAdicionalPreco)(ds.Tables(1), "")
            ' Only the Valor of the first row in table 2 is used; an empty table gives Nothing.
            precos.Volumetria = If(ds.Tables(2).Rows.Count > 0, ds.Tables(2).Rows(0)("Valor"), Nothing)
            'get tipos de volumes completos para carregar os tipos de volumes extras da tabela ServicoTiposVolumesExtras(4º ds)
            precos.TipoVolumesExtras = getLista(Of ServicoTipoVolumeExtra)(ds.Tables(3), "")

        End Using

        Return precos
    End Function

    Public Sub gravarServicoClientePesosECustosAdicionaisPrecos(umRegisto As ClienteServicoPrecos, Operador As String)

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gravarServicoClientePesosECustosAdicionaisPrecos", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Precos", TextFormatHelper.SerializeObject(umRegisto))
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub


    Public Function getEmpresaClienteTabelaPrecos(Cliente As String, Servicos As List(Of String), Tipo As String) As DataSet
        Dim ds As New DataSet()
        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using da As New SqlClient.SqlDataAdapter("getEmpresaClienteTabelaPrecos", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)

                da.SelectCommand.Parameters.AddWithValue("@Servicos", TextFormatHelper.SerializeObject(Servicos))
                da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                da.Fill(ds)
            End Using

        End Using
        Return ds
    End Function
    ''' <summary>
    ''' Projects each row of getServicosTaxas into a clsSimples with Servico as Codigo and Nome as
    ''' Nome. Rows are cast to Object, so the columns are read late-bound.
    ''' </summary>
    Public Function getServicosTaxas() As List(Of clsSimples)
        Dim lista As List(Of clsSimples) = Nothing
        Using dtServicos As New DataTable
            Using cnn As New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As New SqlClient.SqlDataAdapter("getServicosTaxas", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.Fill(dtServicos)
                End Using
            End Using
            If Not dtServicos Is Nothing Then
                lista = (From x In dtServicos.Rows.Cast(Of Object) Select New clsSimples With {.Codigo = CStr(x.item("Servico")), .Nome = CStr(x.item("Nome"))}).ToList()
            Else
                lista = Nothing
            End If

        End Using
        Return lista
    End Function


    ''' <summary>
    ''' Returns the price table from getPaisPrecoCliente for a client, country, package, weight,
    ''' three dimensions and a volume count. Parameters are added in a different order from the
    ''' signature; for a stored procedure, SqlClient binds them by name, so that order does not
    ''' matter.
    ''' </summary>
    Public Function ver_Precos(Cliente As String, Pais As String, Tipo_Pacote As String, Peso As Decimal, comprimento As Decimal, largura As Decimal, altura As Decimal, Volumes As Integer) As DataTable
        Dim tabela = New DataTable

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getPaisPrecoCliente", cnn)
                dados.SelectCommand.CommandType = CommandType.StoredProcedure
                dados.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                dados.SelectCommand.Parameters.AddWithValue("@Pacote", Tipo_Pacote)
                dados.SelectCommand.Parameters.AddWithValue("@Pais", Pais)
                dados.SelectCommand.Parameters.AddWithValue("@Peso", Peso)
                dados.SelectCommand.Parameters.AddWithValue("@comprimento", comprimento)
                dados.SelectCommand.Parameters.AddWithValue("@largura", largura)
                dados.SelectCommand.Parameters.AddWithValue("@altura", altura)
                dados.SelectCommand.Parameters.AddWithValue("@Volumes", Volumes)
                dados.Fill(tabela)
            End Using
        End Using
        Return tabela
    End Function
    ''' <summary>
    ''' Returns the volumetric rows for a code and a service from getVolumetriaServico, converted by
    ''' getLista.
    ''' </summary>
    Public Function getVolumetriaServico(Codigo As String, Servico As String) As List(Of clsVolumetriaServico)

        Using tabela = New DataTable

            Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
                cnn.Open()
                Using dados As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getVolumetriaServico", cnn)
                    dados.SelectCommand.CommandType = CommandType.StoredProcedure
                    dados.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    dados.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    dados.Fill(tabela)
                End Using
            End Using

            Return getLista(Of clsVolumetriaServico)(tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Writes a volumetric value and a weight for the given carta_porte through
    ''' SetVolumetriaServico as one call with no explicit transaction.
    ''' </summary>
    Public Sub UpdateValorVolumetria(volumetria As Decimal, carta_porte As String, peso As Decimal)

        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SetVolumetriaServico", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", carta_porte)
                cmd.Parameters.AddWithValue("@ValorVolumetria", volumetria)
                cmd.Parameters.AddWithValue("@Peso", peso)
                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Passes serie, carta_porte and peso as separate parameters to setVolumetriaServicoCpPacotes
    ''' in one call with no explicit transaction.
    ''' </summary>
    Public Sub UpdateValorPesoCPPacotes(serie As String, carta_porte As String, peso As Decimal)
        Using cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("setVolumetriaServicoCpPacotes", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", carta_porte)
                cmd.Parameters.AddWithValue("@Serie", serie)
                cmd.Parameters.AddWithValue("@Peso", peso)
                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Unlike the other save methods, fields are bound one by one instead of as a serialized
    ''' payload. Novo travels as its own parameter, and nothing is read back into umRegisto.
    ''' </summary>
    Public Sub GravarServicoTipoVolumeExtra(umRegisto As Classes.ServicoTipoVolumeExtra)

        Using cnn As SqlClient.SqlConnection =
            New SqlClient.SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As SqlClient.SqlCommand =
                New SqlClient.SqlCommand("GravarServicoTipoVolumesExtras", cnn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@Novo", umRegisto.Novo)
                cmd.Parameters.AddWithValue("@Servico", umRegisto.Servico)
                cmd.Parameters.AddWithValue("@TipoVolume", umRegisto.TipoVolume)
                cmd.Parameters.AddWithValue("@TipoVolumeBase", umRegisto.TipoVolumeBase)
                cmd.Parameters.AddWithValue("@Valor", umRegisto.Valor)
                cmd.ExecuteNonQuery()
            End Using

            cnn.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Identifies the extra volume type by Servico and TipoVolume together; the other fields of
    ''' umRegisto are not sent.
    ''' </summary>
    Public Sub EliminarServicoTipoVolumeExtra(umRegisto As Classes.ServicoTipoVolumeExtra)

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using cmd As New SqlClient.SqlCommand("EliminarServicoTipoVolumesExtras", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Servico", umRegisto.Servico)
                cmd.Parameters.AddWithValue("@TipoVolume", umRegisto.TipoVolume)
                cmd.ExecuteNonQuery()
            End Using

            cnn.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Passes a service, an additional cost, a value and the operator to
    ''' AlterarCustoAdicionalValorTodosClientes in a single call; that procedure decides which rows
    ''' change.
    ''' </summary>
    Public Sub AlterarCustoAdicionalValorTodosClientes(Servico As String, CustoAdicional As String, Valor As Decimal, Operador As String)

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using cmd As New SqlClient.SqlCommand("AlterarCustoAdicionalValorTodosClientes", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@CustoAdicional", CustoAdicional)
                cmd.Parameters.AddWithValue("@Valor", Valor)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using

            cnn.Close()
        End Using

    End Sub

    Public Sub CopiarTabelas(ClienteOrigem As String, ClienteDestino As String, Servicos As List(Of String), EliminarTabelas As Boolean, PercentagemImportacao As Decimal, PercentagemExportacao As Decimal, TiposVolumesExtras As Boolean, CustosAdicionais As Boolean, Pesos As Boolean, PesosAdicionais As Boolean, Desconto As Boolean)

        Using cnn As New SqlClient.SqlConnection(StringCnn)
            cnn.Open()

            Using cmd As New SqlClient.SqlCommand("CopiarTabelas", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ClienteOrigem", ClienteOrigem)
                cmd.Parameters.AddWithValue("@ClienteDestino", ClienteDestino)
                cmd.Parameters.AddWithValue("@Servicos", TextFormatHelper.SerializeObject(Servicos))
                cmd.Parameters.AddWithValue("@EliminarTabelas", EliminarTabelas)
                cmd.Parameters.AddWithValue("@PercentagemImportacao", PercentagemImportacao)
                cmd.Parameters.AddWithValue("@PercentagemExportacao", PercentagemExportacao)
                cmd.Parameters.AddWithValue("@TiposVolumesExtras", TiposVolumesExtras)
                cmd.Parameters.AddWithValue("@CustosAdicionais", CustosAdicionais)
                cmd.Parameters.AddWithValue("@Pesos", Pesos)
                cmd.Parameters.AddWithValue("@PesosAdicionais", PesosAdicionais)
                cmd.Parameters.AddWithValue("@Desconto", Desconto)

                cmd.ExecuteNonQuery()
            End Using

            cnn.Close()
        End Using

    End Sub

End Class
