''' <summary>
''' Checks handheld scans and the scanning sessions built on them, starting each test from emptied
''' scan and session tables. Picagens.Inserir stores a batch and hands back the entries it refused,
''' and VerificarBarCodePicagem reports which of the given barcodes were scanned inside a time
''' window. SessoesPicagem.Inserir fills in each new session's code on the object, and boxes, errors
''' and readings are then added under that code. The session card groups boxes by waybill. Deleting
''' a waybill drops its boxes, and once Fechar closes a session, it leaves Lista and new boxes for
''' it are refused.
''' </summary>
Public Class SessoesTests

    Public Sub New()
        Sql("DELETE FROM Picagens", "DELETE FROM Sessoes_Picagem", "DELETE FROM Sessoes_Picagem_Caixas", "DELETE FROM Sessoes_Picagem_Erros",
            "DELETE FROM Sessoes_Picagem_Eliminacoes")
    End Sub

    <Fact>
    Public Sub HandheldScansAndBarcodeCheck()
        Dim dal = Picagens.GetInstance()
        Dim dia As New Date(2026, 4, 1, 10, 0, 0)
        Dim erros = dal.Inserir(New List(Of Picagem) From {
            New Picagem With {.Barcode = "CP0001", .Operador = "joao", .Data = dia},
            New Picagem With {.Barcode = "CP0002", .Operador = "joao", .Data = dia.AddHours(1), .Estado = "ENT"},
            New Picagem With {.Barcode = "", .Operador = "joao", .Data = dia}})

        ' The scan with no barcode comes back refused.
        Assert.Equal({""}, erros.Select(Function(e) e.BarCode))
        Dim codigos As New List(Of String) From {"CP0001", "CP0002", "CP9999"}
        ' CP0001 was scanned at 10:00 and CP0002 at 11:00, so the 10:30–12:00 window holds only
        ' CP0002 and the whole day holds both. CP9999 was never scanned.
        Assert.Equal({"CP0002"}, dal.VerificarBarCodePicagem(codigos, dia.AddMinutes(30), dia.AddHours(2)))
        Assert.Equal({"CP0001", "CP0002"}, dal.VerificarBarCodePicagem(codigos, dia.Date, dia.Date.AddDays(1)))
    End Sub

    <Fact>
    Public Sub ScanningSessions()
        Dim dal = SessoesPicagem.GetInstance()
        Dim lisboa As New SessaoPicagem With {.Operador = "joao", .Empresa = "TRP", .Filial = "LIS"}
        dal.Inserir(lisboa)
        dal.Inserir(New SessaoPicagem With {.Operador = "maria", .Empresa = "TRP", .Filial = "POR"})
        Dim s = lisboa.Sessao
        dal.InserirCaixa(New SessaoPicagemCaixa With {.Sessao = s, .Serie = "A", .Carta_Porte = 123, .Pacote = 1})
        dal.InserirCaixa(New SessaoPicagemCaixa With {.Sessao = s, .Serie = "A", .Carta_Porte = 123, .Pacote = 2})
        dal.InserirCaixa(New SessaoPicagemCaixa With {.Sessao = s, .Serie = "B", .Carta_Porte = 7, .Pacote = 1})
        dal.InserirErro(New SessaoPicagemErro With {.Sessao = s, .Tipo = "Leitura", .Erro = "Código ilegível"})
        dal.InserirLeitura(New Picagem With {.Barcode = "A123-1", .Operador = "joao", .Data = Now, .SessaoPicagem = s})
        Dim razoes = dal.InserirLeituras(New List(Of Picagem) From {
            New Picagem With {.Barcode = "A123-2", .Operador = "joao", .Data = Now, .SessaoPicagem = s},
            New Picagem With {.Barcode = "B7-1", .Operador = "joao", .Data = Now, .SessaoPicagem = "sem sessão"}})

        ' A reading for an unknown session is refused, with the reason.
        Assert.Contains("desconhecida", razoes(1).Erro)
        Assert.Equal({"A123-1", "A123-2"}, Picagens.GetInstance().VerificarBarCodePicagem(New List(Of String) From {"A123-1", "A123-2", "B7-1"}, Today, Today.AddDays(1)))
        Dim ficha = dal.Ficha(s)
        Assert.Equal("LIS", ficha.Filial)
        ' Boxes are grouped by series and waybill number: A 123 has two boxes, B 7 has one.
        Assert.Equal({2, 1}, ficha.CartasPorte.Select(Function(c) c.Caixas.Count))
        Assert.Equal("Código ilegível", ficha.Erros.Single().Erro)
        Assert.Equal({s}, dal.Lista("TRP", "LIS").Select(Function(x) x.Sessao))
        ' Filtering by filial finds only Lisbon's session, while filtering by today's date finds
        ' both.
        Assert.Equal(2, dal.Lista("TRP", Today, Nothing).Count)

        ' The waybill is named by series followed by number, so A123 removes both of series A's
        ' boxes.
        dal.EliminarCartaPorte(s, "A123", "joao")
        Assert.Equal({"B"}, dal.Ficha(s).CartasPorte.Select(Function(c) c.Serie))
        dal.Fechar(s)
        Assert.Empty(dal.Lista("TRP", "LIS"))
        Assert.ThrowsAny(Of Exception)(Sub() dal.InserirCaixa(New SessaoPicagemCaixa With {.Sessao = s, .Serie = "A", .Carta_Porte = 9, .Pacote = 1}))
    End Sub
End Class
