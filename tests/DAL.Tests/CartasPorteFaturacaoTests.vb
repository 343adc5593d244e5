''' <summary>Waybills' billing and after-sale (database/06_faturacao.sql), one test a job.</summary>
Public Class CartasPorteFaturacaoTests

    Private ReadOnly dal As dalCartas_Porte

    Public Sub New()
        ' xUnit builds a fresh instance for each test, so this reset runs before every test. It
        ' empties each table the tests touch and reseeds two series (CPA is the default, CPB is
        ' not) and two customers, of whom only ana has a UPS account (U1). It also seeds two
        ' services (24H carried by UPS, 48H by CTT) and two countries (PT in the EU, US outside
        ' it). Numbers expected later, such as CPA00001, depend on these tables starting empty.
        Sql("DELETE FROM Cartas_Porte", "DELETE FROM Cartas_Porte_Pacotes", "DELETE FROM Cartas_Porte_Estados", "DELETE FROM Cartas_Porte_CODs",
            "DELETE FROM Cartas_Porte_DACs", "DELETE FROM Cartas_Porte_Extras", "DELETE FROM Cartas_Porte_Logs", "DELETE FROM Cartas_Porte_Alertas",
            "DELETE FROM AlertasFaturacao", "DELETE FROM Cartas_Porte_Auditorias", "DELETE FROM PODsDigitais", "DELETE FROM CodigosPostais_Avisos",
            "DELETE FROM Picagens", "DELETE FROM CustosAdicionais", "DELETE FROM Servicos_CustosAdicionais", "DELETE FROM Utilizadores", "DELETE FROM Servicos",
            "DELETE FROM Series", "DELETE FROM Paises", "DELETE FROM Servicos_Zonas", "DELETE FROM Servicos_Zonas_Paises", "DELETE FROM Zonas_Paises",
            "INSERT INTO Series (Serie, Por_Defeito) VALUES ('CPA', 1), ('CPB', 0)",
            "INSERT INTO Utilizadores (Username, Nome, Filial, Pais, Codigo_Postal, UPS_Conta) VALUES ('ana', 'Ana Lda', 'LIS', 'PT', '1000', 'U1'), ('rui', 'Rui SA', 'POR', 'PT', '4000', NULL)",
            "INSERT INTO Servicos (Servico, Nome, Empresa) VALUES ('24H', 'Expresso 24h', 'UPS'), ('48H', 'Normal', 'CTT')",
            "INSERT INTO Paises (Pais, Nome, UE) VALUES ('PT', 'Portugal', 1), ('US', 'EUA', 0)")
        dal = dalCartas_Porte.GetInstance()
    End Sub

    ''' <summary>
    ''' Inserts a waybill for the given customer, who is also its user. The recipient is Joana at
    ''' 1000-001 PT, the reference is "R-" plus the customer, and the branch is LIS. It returns the
    ''' same object, which the tests then read for the number, series, CartaPorte and ID it carries
    ''' after Inserir.
    ''' </summary>
    Private Shared Function Carta(cliente As String, Optional servico As String = "24H", Optional pacotes As Integer = 1) As clsCartas_Porte
        Dim c As New clsCartas_Porte With {.Cliente = cliente, .Utilizador = cliente, .Servico = servico, .NomeDestinatario = "Joana", .CodigoPostalDestinatario = "1000-001",
            .PaisDestinatario = "PT", .ReferenciaCliente = "R-" & cliente, .Tipo_Pacote = "PK", .Filial = "LIS"}
        ' Package Ids run from 1 to pacotes. The scanning test relies on volumes 1 and 2 matching
        ' the barcode suffixes 001 and 002.
        For i = 1 To pacotes
            c.Pacotes.Add(New clsCP_Pacotes With {.Id_Pacote = CShort(i), .Tipo_Pacote = "PK", .Peso = 2})
        Next
        dalCartas_Porte.GetInstance().Inserir(c)
        Return c
    End Function

    ''' <summary>
    ''' Covers the billing cycle. The list of waybills to invoice up to today leaves out a cancelled
    ''' one, and the cancellation check returns only the cancelled numbers from the list it is
    ''' given. RegistarFaturacao takes a waybill off the invoice list.
    ''' </summary>
    <Fact>
    Public Sub InvoiceWaybills()
        Dim a = Carta("ana"), b = Carta("ana"), c = Carta("rui")
        ' Cancelling c before the query keeps it out, so ana's two waybills come back in insertion
        ' order.
        dal.Anular(c.Carta_Porte, c.Serie, Nothing, "op1")
        Assert.Equal({a.CartaPorte, b.CartaPorte}, dal.Cartas_Porte_Faturar(Date.Today))
        ' Of a and c only c is returned, because only c was cancelled.
        Assert.Equal({c.CartaPorte}, dal.verCartasPorteAnulasFaturacao(New List(Of String) From {a.CartaPorte, c.CartaPorte}))
        dal.RegistarFaturacao(New List(Of clsCartas_Porte) From {a})
        Assert.Equal({b.CartaPorte}, dal.Cartas_Porte_Faturar(Date.Today))

        ' This overload takes the waybill's Guid ID as text. With the first flag true,
        ' Erro_Faturacao reads back true, and 48H becomes the billing service, as FichaNumero
        ' shows.
        dal.AlterarObservacoes(b.ID, "sem fatura", True, False, "48H", "op1")
        Dim f = dal.FichaNumero(b.CartaPorte)
        Assert.Equal("sem fatura", f.Seguimento_Observacoes)
        Assert.True(f.Erro_Faturacao)
        Assert.Equal("48H", f.ServicoFaturacao)
        ' Passing the number (e.g. CPA00002) where the Guid ID is expected must raise
        ' FormatException.
        Assert.Throws(Of FormatException)(Sub() dal.AlterarObservacoes(b.CartaPorte, "x", False, False, Nothing, "op1"))
    End Sub

    ''' <summary>
    ''' Extras are listed by code (PORT, SAB). After two are added and SAB is removed, only the toll
    ''' of 3 remains, and the manual and supplier prices are read back on the Ficha.
    ''' </summary>
    <Fact>
    Public Sub ExtrasAndManualPrice()
        Sql("INSERT INTO CustosAdicionais (CustoAdicional, Descricao) VALUES ('PORT', 'Portagem'), ('SAB', 'Sábado')")
        Dim a = Carta("ana")
        Dim id = Guid.Parse(a.ID)
        Assert.Equal({"PORT", "SAB"}, dal.getExtras().Select(Function(x) x.Extra))
        dal.InserirCartaorteCustoExtra(New CartaPorteExtra With {.CartaPorte = id, .Extra = "PORT", .Descricao = "Portagem", .Valor = 3, .ValorFornecedor = 2}, "op1")
        dal.InserirCartaorteCustoExtra(New CartaPorteExtra With {.CartaPorte = id, .Extra = "SAB", .Descricao = "Sábado", .Valor = 5}, "op1")
        ' The removal carries no Valor. The waybill Guid and the code SAB pick the row, and PORT
        ' survives, as Single below proves.
        dal.EliminarCartaPorteCustoExtra(New CartaPorteExtra With {.CartaPorte = id, .Extra = "SAB", .Descricao = "Sábado"}, "op1")
        ' Arguments: 20 is the manual price and 12 the supplier price, both asserted below; the
        ' trailing 1 is not read back here.
        dal.RegistarPrecoManual(id, 20, 12, 1, "op1")

        Dim f = dal.Ficha(a.Carta_Porte, a.Serie)
        Assert.Equal(3D, f.Extras.Single().Valor)
        Assert.Equal(20D, f.PrecoManual)
        Assert.Equal(12D, f.PrecoManualFornecedor)
    End Sub

    ''' <summary>
    ''' An alert passes through two queues. It stays pending treatment for its alert type until
    ''' marked treated, then waits for administration approval until approved.
    ''' </summary>
    <Fact>
    Public Sub BillingAlerts()
        Sql("INSERT INTO AlertasFaturacao (Alerta, Descricao) VALUES (1, 'Peso'), (2, 'Preço')")
        Dim a = Guid.Parse(Carta("ana").ID), b = Guid.Parse(Carta("rui").ID)
        Assert.Equal({"Peso", "Preço"}, dal.getAlertasFaturacao().Select(Function(x) x.Descricao))
        dal.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = a, .Alerta = 1, .Operador = "op1", .Observacoes = "pesado"})
        dal.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = b, .Alerta = 1, .Operador = "op1"})
        dal.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = a, .Alerta = 2, .Operador = "op1"})
        ' Removing a's type-2 alert leaves type 2 with nothing pending, while type 1 still holds a
        ' and b.
        dal.EliminarCartaPorteAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = a, .Alerta = 2}, "op1")
        Assert.Equal(2, dal.getAlertaPorTratar(1).Count)
        Assert.Empty(dal.getAlertaPorTratar(2))

        ' Treating a's type-1 alert moves it from the treatment queue to the administration queue,
        ' leaving only b pending treatment.
        dal.RegistarAlertaTratado(New PedidoAprovacaoAlerta With {.CartaPorte = a, .Alerta = 1, .OperadorAprovacao = "op2"})
        Assert.Equal(b, dal.getAlertaPorTratar(1).Single().CartaPorte)
        Assert.Equal(a, dal.getAlertaPorAprovarAdministracao().Single().CartaPorte)
        ' Approving with Aprovado True empties the administration queue.
        dal.RegistarAlertaAprovarAdministracao(New PedidoAprovacaoAlerta With {.CartaPorte = a, .Alerta = 1, .Aprovado = True, .OperadorAprovacao = "adm"})
        Assert.Empty(dal.getAlertaPorAprovarAdministracao())
    End Sub

    ''' <summary>
    ''' The export list groups waybills by customer in username order and carries the country name
    ''' and service name. It can be narrowed by a list of services or by the carrier company: ana's
    ''' 24H is UPS and rui's 48H is CTT.
    ''' </summary>
    <Fact>
    Public Sub ExportToTheErp()
        Dim a = Carta("ana"), b = Carta("rui", "48H")
        Dim lista = dal.Ver_Cartas_Porte_Exportar(Nothing, Nothing)
        Assert.Equal({"ana", "rui"}, lista.Select(Function(x) x.Username))
        Assert.Equal("Portugal", lista(0).Pais)
        Assert.Equal(a.CartaPorte, lista(0).CartasPorte.Single().CartaPorte)
        Assert.Equal("Normal", lista(1).CartasPorte.Single().NomeServico)
        Assert.Equal({"rui"}, dal.Ver_Cartas_Porte_Exportar(Nothing, New List(Of String) From {"48H"}).Select(Function(x) x.Username))
        ' "UPS" matches the Empresa of service 24H, so only ana is kept.
        Assert.Equal({"ana"}, dal.Ver_Cartas_Porte_Exportar("UPS", Nothing).Select(Function(x) x.Username))

        ' Registering the export takes a off the list. Registering only the pickup export for b
        ' sets Recolha_Exportada but keeps rui listed, as the next assertion requires.
        dal.RegistarExportacao(New List(Of String) From {a.ID})
        dal.RegistarRecolhaExportacao(New List(Of String) From {b.ID})
        Assert.Equal({"rui"}, dal.Ver_Cartas_Porte_Exportar(Nothing, Nothing).Select(Function(x) x.Username))
        Assert.True(dal.FichaNumero(b.CartaPorte).Recolha_Exportada)
        ' Undoing a's export puts it back, so both customers are listed again.
        dal.AnularExportacao(a.Serie, a.Carta_Porte, "op1")
        Assert.Equal(2, dal.Ver_Cartas_Porte_Exportar(Nothing, Nothing).Count)
    End Sub

    ''' <summary>
    ''' Each new waybill has one Registada state. AWB lookups return the full history, and lookups
    ''' scoped to a customer return nothing when the waybill belongs to someone else.
    ''' </summary>
    <Fact>
    Public Sub TrackingLookups()
        Dim a = Carta("ana"), b = Carta("rui")
        dal.AlterarEstado(a.Carta_Porte, a.Serie, "Entregue", "ok", "est1")
        Assert.Equal({"Registada", "Entregue"}, dal.TrackingAWB(a.CartaPorte).Select(Function(e) e.Estado))
        Assert.Equal(2, dal.TrackingClienteAWB("ana", a.CartaPorte).Count)
        Assert.Empty(dal.TrackingClienteAWB("rui", a.CartaPorte))
        Assert.Equal(2, dal.TrackingClienteReferencia("ana", "R-ana").Count)
        ' b has only its creation state, so looking it up with its postcode or its reference
        ' yields one entry.
        Assert.Single(dal.TrackingAWBCodigoPostal(b.CartaPorte, "1000-001"))
        Assert.Single(dal.TrackingAWBReferencia(b.CartaPorte, "R-rui"))
        ' With a username, this overload returns one object holding the latest state and every
        ' state entry. It returns Nothing for a customer who does not own the waybill.
        Dim t = dal.TrackingAWB(a.CartaPorte, Nothing, Nothing, "ana")
        Assert.Equal("Entregue", t.Estado)
        Assert.Equal(2, t.Estados.Count)
        Assert.Null(dal.TrackingAWB(a.CartaPorte, Nothing, Nothing, "rui"))

        ' Only references that exist come back: R-x matches nothing, so a single waybill is
        ' returned.
        Assert.Equal(a.CartaPorte, dal.getClienteReferenciaCartasPorte("ana", New List(Of String) From {"R-ana", "R-x"}).Single().CartaPorte)
        ' Each waybill's latest state is returned in the order the numbers were given: a is now
        ' Entregue and b still Registada.
        Assert.Equal({"Entregue", "Registada"}, dal.verificaCartasPorteEstado(New List(Of String) From {a.CartaPorte, b.CartaPorte}).Select(Function(x) x.Estado))
        ' The ID is returned only to the owning customer. Its casing may differ from the stored
        ' Guid text, hence ignoreCase.
        Assert.Equal(b.ID, dal.getCartaPorteID("rui", b.CartaPorte), ignoreCase:=True)
        Assert.Null(dal.getCartaPorteID("ana", b.CartaPorte))
        ' LIS is the branch the Carta helper sets.
        Assert.Equal("LIS", CStr(dal.Ver_Filial_AWB(a.CartaPorte)))
    End Sub

    ''' <summary>
    ''' desde is a minute back, so every change made in this test falls after it. Waybills wait to
    ''' be notified until RegistarNotificacao marks them, and a later state makes a waybill pending
    ''' again.
    ''' </summary>
    <Fact>
    Public Sub CustomerFeedAndNotifications()
        Dim desde = Date.Now.AddMinutes(-1)
        Dim a = Carta("ana"), b = Carta("ana")
        Dim porNotificar = dal.ListaPorNotificar("ana")
        Assert.Equal(2, porNotificar.Count)
        dal.RegistarNotificacao(porNotificar.Select(Function(n) n.ID).ToList())
        Assert.Empty(dal.ListaPorNotificar("ana"))
        ' The state is dated a minute ahead, so it is newer than the recorded notification and
        ' brings a back alone.
        dal.Alterar_Estado(a.Carta_Porte, a.Serie, "Entregue", "ok", "est1", Date.Now.AddMinutes(1))
        Assert.Equal(a.CartaPorte, dal.ListaPorNotificar("ana").Single().CartaPorte)
        ' Three state entries fall after desde: the two Registada entries from creation and a's
        ' Entregue.
        Assert.Equal(3, dal.ListaAtualizacaoEstados("ana", desde).Count)

        dal.Registar_Provas_Entrega_Int(a.Serie, a.Carta_Porte.ToString(), "Joana", "http://pod/a")
        Assert.Equal("http://pod/a", dal.ListaAtualizacaoPODs("ana", desde).Single().URL)
        dal.AdicionarCartaPorteDAC(a.Serie, a.Carta_Porte, "op1")
        ' The DAC feed only lists marks that have a date of delivery to the customer, set here
        ' directly in SQL.
        Sql("UPDATE Cartas_Porte_DACs SET Data_Entrega_Cliente = NOW()")
        Assert.Equal(a.CartaPorte, dal.ListaAtualizacaoDACs("ana", desde).Single().CartaPorte)
    End Sub

    ''' <summary>
    ''' A barcode is the waybill number followed by a three-digit volume. Unknown text is listed as
    ''' invalid, an empty scan is ignored, and a waybill with an unscanned volume gets an error
    ''' naming that volume.
    ''' </summary>
    <Fact>
    Public Sub DepotScanningAndVolumeAudit()
        Dim a = Carta("ana", pacotes:=2), b = Carta("rui")
        dal.RegistarPicagem(a.CartaPorte & "001", "op1")
        dal.RegistarPicagem(b.CartaPorte & "001", "op1")
        dal.RegistarPicagem("LIXO", "op1")
        ' The empty scan shows up nowhere: Invalidas holds only LIXO.
        dal.RegistarPicagem("", "op1")
        Dim r = dal.getCartasPorteRecolhidas(Date.Today)
        Assert.Equal(2, r.CartasPorte.Count)
        Dim ra = r.CartasPorte.Single(Function(x) x.CartaPorte = a.CartaPorte)
        Assert.Equal(1S, ra.Pacotes.Single().Id_Pacote)
        ' a has two volumes but only 001 was scanned, so volume 2 is reported.
        Assert.Equal("Volume 2 não picado", ra.Erros.Single().Erro)
        Assert.Equal("LIXO", r.Invalidas.Single().Barcode)

        ' Lista accepts either a volume barcode (number plus 002) or a plain number, and returns
        ' the whole waybill with all its packages.
        Dim cartas = dal.Lista(New List(Of String) From {a.CartaPorte & "002", b.CartaPorte})
        Assert.Equal(2, cartas.Single(Function(x) x.CartaPorte = a.CartaPorte).Pacotes.Count)
        Assert.Single(cartas.Single(Function(x) x.CartaPorte = b.CartaPorte).Pacotes)

        dal.AuditarVolume(New AuditoriaVolume With {.Operador = "op1", .Barcode = a.CartaPorte & "001", .Peso = 3, .Comprimento = 40})
        dal.AuditarVolumes(New List(Of AuditoriaVolume) From {
            New AuditoriaVolume With {.Operador = "op1", .Barcode = a.CartaPorte & "002", .Peso = 4.5D},
            New AuditoriaVolume With {.Operador = "op1", .Barcode = b.CartaPorte & "001", .Peso = 1}})
        ' The audited weight adds up a waybill's volumes: a gets 3 + 4.5 = 7.5 from its two
        ' barcodes, and b gets 1.
        Assert.Equal(7.5D, dal.FichaNumero(a.CartaPorte).PesoAuditado.Value)
        Assert.Equal(1D, dal.FichaNumero(b.CartaPorte).PesoAuditado.Value)
    End Sub

    <Fact>
    Public Sub DeliveriesPodsAndGuides()
        Dim a = Carta("ana"), b = Carta("rui")
        ' Gives b an external number, so the carrier proof below can find it by 1Z9.
        Sql($"UPDATE Cartas_Porte SET Num_Carta_Porte_Ext = '1Z9' WHERE CartaPorte = '{b.CartaPorte}'")
        ' Dates a minute ahead make these the latest states. The ampersand checks that the
        ' observation text is stored as given.
        dal.RegistarEntregas(New List(Of RegistoEntrega) From {
            New RegistoEntrega With {.CartaPorte = a.CartaPorte, .Estado = "Entregue", .Data = Date.Now.AddMinutes(1), .Observacoes = "porteiro & cia"},
            New RegistoEntrega With {.CartaPorte = b.CartaPorte, .Estado = "Ausente", .Data = Date.Now.AddMinutes(1)}})
        Assert.Equal("porteiro & cia", dal.TrackingAWB(a.CartaPorte).Last().Observacoes)
        Assert.Equal("Ausente", dal.Ficha(b.ID).Estado)

        ' This proof is matched by carrier and external number; the Int variant below is matched
        ' by series and number and also takes the signer.
        dal.Registar_Provas_Entrega("UPS", "1Z9", "http://pod/b")
        dal.Registar_Provas_Entrega_Int(a.Serie, a.Carta_Porte.ToString(), "Joana", "http://pod/a")
        Assert.Equal("http://pod/a", dal.Ficha(a.ID).Prova_Entrega)
        Dim pods = dal.getPODsDigitais()
        Assert.Equal({"http://pod/a", "http://pod/b"}, pods.Select(Function(p) p.URL).OrderBy(Function(u) u))
        ' Deleting by ID removes only a's proof, leaving b's.
        dal.EliminarPODsDigitais(pods.Where(Function(p) p.CartaPorte = a.CartaPorte).Select(Function(p) p.ID).ToList())
        Assert.Equal(b.CartaPorte, dal.getPODsDigitais().Single().CartaPorte)

        ' Once courier est1 delivers b, it counts one delivery both in total and for today.
        dal.AlterarEstado(b.Carta_Porte, b.Serie, "Entregue", Nothing, "est1")
        Assert.Equal(1, dal.getEstafetaEntregas("est1").Rows.Count)
        Assert.Equal(1, dal.getEstafetaEntregasTodasDia("est1", Date.Today).Rows.Count)
        Assert.Equal(2, dal.Ver_Cartas_Porte_Guia(New List(Of String) From {a.ID, b.ID}).Rows.Count)
        ' An empty ID list yields Nothing rather than an empty table.
        Assert.Null(dal.Ver_Cartas_Porte_Guia(New List(Of String)))
    End Sub

    <Fact>
    Public Sub CodAndDacMarks()
        Dim a = Carta("ana"), b = Carta("rui")
        dal.AdicionarCartaPorteCOD(a.Serie, a.Carta_Porte, 25.5D, "op1")
        dal.AdicionarCartaPorteCOD(b.Serie, b.Carta_Porte, 10, "op1")
        dal.AnularCartaPorteCOD(b.Serie, b.Carta_Porte, "op1")
        ' With an empty series a's COD is not cancelled, as the count of one below shows.
        dal.AnularCartaPorteCOD("", a.Carta_Porte, "op1")
        Assert.Equal(a.CartaPorte, CStr(dal.getCartasPorteCOD().Rows(0)("CartaPorte")))
        Assert.Equal(1, dal.getCartasPorteCOD().Rows.Count)
        Assert.Equal(25.5D, dal.Ficha(a.ID).Contra_Reembolso_Valor)

        dal.AdicionarCartaPorteDAC(a.Serie, a.Carta_Porte, "op1")
        dal.AdicionarCartaPorteDAC(b.Serie, b.Carta_Porte, "op1")
        dal.AnularCartaPorteDAC(b.Serie, b.Carta_Porte, "op1")
        Assert.True(dal.Ficha(a.ID).DAC)
        Assert.False(dal.Ficha(b.ID).DAC)
    End Sub

    ''' <summary>
    ''' The import numbers new waybills from the default series in order, so the first becomes
    ''' CPA00001 and the second CPA00002. Afterwards both waybill and package external numbers are
    ''' known, and the unknown 1ZX is left out.
    ''' </summary>
    <Fact>
    Public Sub UpsImport()
        Dim novas As New List(Of clsCartas_Porte) From {
            New clsCartas_Porte With {.Cliente = "ana", .Servico = "24H", .Num_Carta_Porte_Ext = "1ZA", .NomeDestinatario = "Joe & Co", .PaisDestinatario = "US", .Total_Kgs = 2.5D},
            New clsCartas_Porte With {.Cliente = "rui", .Servico = "24H", .Num_Carta_Porte_Ext = "1ZB"}}
        novas(0).Pacotes.Add(New clsCP_Pacotes With {.Id_Pacote = 1, .Peso = 2.5D, .Carta_Porte_Ext = "1ZA1"})
        dal.InserirCartasPorteUPS(novas)
        Assert.Equal({"1ZA", "1ZA1"}, dal.ExistTrackingNumbers(New List(Of String) From {"1ZA", "1ZA1", "1ZX"}).OrderBy(Function(x) x))
        Dim lida = dal.FichaNumero("CPA00001")
        Assert.Equal("Joe & Co", lida.NomeDestinatario)
        Assert.Equal("UPS", lida.Empresa_Externa)
        ' One package was added to the first waybill, so Total_Pacotes is 1.
        Assert.Equal(1, lida.Total_Pacotes)
        Assert.Equal("1ZB", dal.FichaNumero("CPA00002").Num_Carta_Porte_Ext)
        ' Only customers with a UPS account are listed: ana's U1 appears, while rui's account is
        ' NULL.
        Assert.Equal({"U1"}, dal.getContasUPS().Select(Function(x) x.Conta))
    End Sub

    ''' <summary>
    ''' ProximoNumero shows the next number in the default series, padded to five digits. Two
    ''' inserts move it from 1 to 3.
    ''' </summary>
    <Fact>
    Public Sub NextNumber()
        Assert.Equal("CPA00001", dal.ProximoNumero())
        Carta("ana")
        Carta("rui")
        Assert.Equal("CPA00003", dal.ProximoNumero())
    End Sub

    <Fact>
    Public Sub SearchLogsAndAmendments()
        Dim a = Carta("ana"), b = Carta("ana"), c = Carta("rui")
        Dim p As New PesquisaCartasPorte With {.Cliente = "ana"}
        ' With page size 1, page 2 of ana's two waybills returns one row, and Pesquisa writes the
        ' total of 2 back into Paginacao.
        p.Paginacao.PageSize = 1
        p.Paginacao.PageNumber = 2
        Dim r = dal.Pesquisa(p)
        Assert.Equal("Ana Lda", r.Single().NomeCliente)
        Assert.Equal(2, p.Paginacao.TotalItems)
        Assert.Equal(2, p.Paginacao.PageNumber)

        dal.AlterarServico(a.Carta_Porte, a.Serie, "48H", "op1")
        ' Moving b to rui gives rui two waybills in the search below.
        dal.AlterarCartaPorteCliente(Guid.Parse(b.ID), "rui", "op2")
        Assert.Equal(2, dal.Pesquisa(New PesquisaCartasPorte With {.Cliente = "rui"}).Count)
        Assert.Equal("48H", dal.Ficha(a.ID).Servico)
        dal.PedidoAnulacaoCartaPorteCliente(Guid.Parse(c.ID), "rui")
        ' Only the owner may ask to cancel, so ana's request for rui's waybill c must throw.
        Assert.ThrowsAny(Of Exception)(Sub() dal.PedidoAnulacaoCartaPorteCliente(Guid.Parse(c.ID), "ana"))
        Assert.Equal("Serviço alterado para 48H", dal.getCartaPorteLogs(a.Serie, a.Carta_Porte).Single().Descricao)
        Assert.Equal("op2", dal.getCartaPorteLogs(Guid.Parse(b.ID)).Single().Operador)
        ' The customer's own cancellation request is logged with the customer as operator.
        Assert.Equal("rui", dal.getCartaPorteLogs(Guid.Parse(c.ID)).Single().Operador)
    End Sub

    <Fact>
    Public Sub PreShipmentWarnings()
        Sql("INSERT INTO CustosAdicionais (CustoAdicional, Descricao) VALUES ('PORT', 'Portagem')",
            "INSERT INTO Servicos_CustosAdicionais (Servico, CustoAdicional, Valor) VALUES ('24H', 'PORT', 2)",
            "INSERT INTO CodigosPostais_Avisos (Tipo, Pais, CodigoPostal, Localidade, Extra) VALUES ('EXTRA', 'PT', '9', 'Funchal', 'Ilhas'), ('REDUR', 'PT', '9', NULL, 'Zona remota'), ('UPS', 'US', '99', NULL, NULL)",
            "INSERT INTO Servicos_Zonas (ServicoZona, Servico, Tipo, Zona) VALUES (1, '24H', 'N', 'Z1')",
            "INSERT INTO Servicos_Zonas_Paises (ServicoZona, Pais) VALUES (1, 'PT')")
        ' Service 24H adds the PORT extra. Destination 9000 Funchal matches the EXTRA row for PT
        ' postcode 9 and Funchal, giving Ilhas after it.
        Assert.Equal({"Portagem", "Ilhas"}, dal.getCartasPorteAvisosExtras("ana", "24H", "1000", "Lisboa", "PT", "9000", "Funchal", "PT", "PK"))
        ' Machico fails the locality of the EXTRA row, so only the service extra is left, even
        ' with no package type.
        Assert.Equal({"Portagem"}, dal.getCartasPorteAvisosExtras("ana", "24H", "1000", "Lisboa", "PT", "9000", "Machico", "PT", Nothing))
        ' The REDUR row has no locality, so 9100 matches it on postcode 9 alone; 1000 matches
        ' nothing.
        Assert.Equal({"Zona remota"}, dal.getCartasPorteAvisosRedur("9100", "PT"))
        Assert.Empty(dal.getCartasPorteAvisosRedur("1000", "PT"))
        ' 99501 in the US matches the UPS row for 99, while 10001 does not.
        Assert.True(dal.getSeZonaExtentidaUPS("99501", "Anchorage", "US"))
        Assert.False(dal.getSeZonaExtentidaUPS("10001", "New York", "US"))
        Assert.True(dal.getSePaisUE("PT"))
        Assert.False(dal.getSePaisUE("US"))
        ' Service 24H's zone lists PT only, so US is refused.
        Assert.True(dal.getSeServicoZona("24H", "PT"))
        Assert.False(dal.getSeServicoZona("24H", "US"))
    End Sub
End Class
