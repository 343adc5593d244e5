Imports Classes
Imports System.Data.SqlClient
Imports Transportes.Global.Common

''' <summary>
''' Data access for customer users. Each method opens and closes its own connection. Most calls use
''' SqlClient directly; a few go through the Enterprise Library defaultDB.
''' </summary>
Public Class dalUtilizadores
    Inherits DAL.dalBase
    Private TotalUtilizadores As Integer
    ''' <summary>
    ''' Cache kept by Lista on the single shared instance. Every caller of Lista receives this same
    ''' list object.
    ''' </summary>
    Private ListaUtilizadores As List(Of clsUtilizadores)
    ''' <summary>
    ''' Time of the last reload in Lista, compared with Now. It starts at Date.MinValue, so the
    ''' first call to Lista always reloads.
    ''' </summary>
    Private DataUpdate As Date

    ''' <summary>
    ''' Lazily created single instance. The cache fields above belong to it, so all callers share
    ''' one cache.
    ''' </summary>
    Private Shared MinhaInstancia As DAL.dalUtilizadores
    ''' <summary>
    ''' Returns the shared instance and creates it on the first call. Every later call returns that
    ''' same object, so ListaUtilizadores and DataUpdate carry over from one call of Lista to the
    ''' next.
    ''' </summary>
    Public Shared Function GetInstance() As DAL.dalUtilizadores
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New DAL.dalUtilizadores
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Runs getCarregarAvisoExtendAreaUtilizador with postal code, origin country and locality. It
    ''' returns the Extra column of each row as a string, in the order the rows arrive. An address
    ''' that matches no rows gives an empty list.
    ''' </summary>
    Public Function getCarregarAvisoExtendAreaUtilizador(Codigo_Postal As String, PaisOrigem As String, Localidade As String) As List(Of String)
        ' The DataTable is declared outside the connection block, so its rows can still be read
        ' after the connection is closed and disposed.
        Using dtAvisos As New DataTable
            Using SQLconnection As New SqlConnection(DAL.DALConn.StringCnn)
                ' The connection is already open when Fill runs, so Fill leaves it open, and the
                ' explicit Close further down ends it.
                SQLconnection.Open()
                ' The adapter's command text is only the procedure name. It runs as a procedure
                ' because the CommandType is set on the next line.
                Using ad As New SqlDataAdapter("getCarregarAvisoExtendAreaUtilizador", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Nothing or empty inputs are sent as "" rather than left unset, because a
                    ' Nothing value would count as a missing parameter.
                    ad.SelectCommand.Parameters.AddWithValue("@Codigo_Postal", If(String.IsNullOrEmpty(Codigo_Postal), "", Codigo_Postal))
                    ad.SelectCommand.Parameters.AddWithValue("@PaisOrigem", If(String.IsNullOrEmpty(PaisOrigem), "", PaisOrigem))
                    ad.SelectCommand.Parameters.AddWithValue("@Localidade", If(String.IsNullOrEmpty(Localidade), "", Localidade))
                    ' Fill copies the first result set into dtAvisos and buffers every row, so
                    ' nothing after this needs the connection.
                    ad.Fill(dtAvisos)
                End Using
                ' Closes the connection before the Using ends. The Dispose that follows on an
                ' already closed connection does nothing more.
                SQLconnection.Close()
            End Using
            ' The table always exists here, so no rows means an empty list, not Nothing.
            If (dtAvisos IsNot Nothing) Then
                ' Each "Extra" value is converted through Char() into a new string. A DBNull value
                ' throws InvalidCastException at the cast.
                Return (From x In dtAvisos.Rows Select New String(CType(x("Extra"), Char()))).ToList
            End If
        End Using
        Return Nothing
    End Function


    ''' <summary>
    ''' Maps one user row to clsUtilizadores. Every column named below must be present, or Item
    ''' throws ArgumentException. In the initializer, null strings become Nothing; in the
    ''' assignments after it, nulls become "" or the given default.
    ''' </summary>
    Private Function carregar_Ficha(ByRef dados As DataRow) As clsUtilizadores
        ' Each IIf evaluates both of its branches, so every column is read even when it holds
        ' null. The chosen Object is converted to the property's type at assignment. A null
        ' discount column gives Nothing, which becomes the default of the property's type, for
        ' example 0 for a numeric property. A column value that cannot convert to the property
        ' type throws InvalidCastException.
        Dim umU As New clsUtilizadores With
                      {
                        .Username = IIf(dados.Item("Username") Is DBNull.Value, vbNullString, dados.Item("Username")),
                        .Nome = IIf(dados.Item("Nome") Is DBNull.Value, vbNullString, dados.Item("Nome")),
                        .Cargo = IIf(dados.Item("Cargo") Is DBNull.Value, vbNullString, dados.Item("Cargo")),
                        .Email = IIf(dados.Item("Email") Is DBNull.Value, vbNullString, dados.Item("Email")),
                        .Contacto = IIf(dados.Item("Contacto") Is DBNull.Value, vbNullString, dados.Item("Contacto")),
                        .Telefone = IIf(dados.Item("Telefone") Is DBNull.Value, vbNullString, dados.Item("Telefone")),
                        .Morada = IIf(dados.Item("Morada") Is DBNull.Value, vbNullString, dados.Item("Morada")),
                        .Codigo_Postal = IIf(dados.Item("Codigo_Postal") Is DBNull.Value, vbNullString, dados.Item("Codigo_Postal")),
                        .Localidade = IIf(dados.Item("Localidade") Is DBNull.Value, vbNullString, dados.Item("Localidade")),
                        .Pais = IIf(dados.Item("Pais") Is DBNull.Value, vbNullString, dados.Item("Pais")),
                        .Desconto_Taxa_Combustivel = IIf(dados.Item("Desconto_Taxa_Combustivel") Is DBNull.Value, Nothing, dados.Item("Desconto_Taxa_Combustivel")),
                        .Desconto_Contra_Reembolso_Nacional = IIf(dados.Item("Desconto_Contra_Reembolso_Nacional") Is DBNull.Value, Nothing, dados.Item("Desconto_Contra_Reembolso_Nacional")),
                        .Desconto_Contra_Reembolso_Internacional = IIf(dados.Item("Desconto_Contra_Reembolso_Internacional") Is DBNull.Value, Nothing, dados.Item("Desconto_Contra_Reembolso_Internacional")),
                        .Desconto_Seguro_Nacional = IIf(dados.Item("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, dados.Item("Desconto_Seguro_Nacional")),
                        .Desconto_Seguro_Internacional = IIf(dados.Item("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, dados.Item("Desconto_Seguro_Internacional")),
                        .NIF = IIf(dados.Item("NIF") Is DBNull.Value, vbNullString, dados.Item("NIF")),
                        .Conta_Faturacao = IIf(dados.Item("Conta_Faturacao") Is DBNull.Value, vbNullString, dados.Item("Conta_Faturacao")),
                        .UPS_Conta = IIf(dados.Item("UPS_Conta") Is DBNull.Value, vbNullString, dados.Item("UPS_Conta")),
                        .UPS_User = IIf(dados.Item("UPS_User") Is DBNull.Value, vbNullString, dados.Item("UPS_User")),
                        .UPS_Pass = IIf(dados.Item("UPS_Pass") Is DBNull.Value, vbNullString, dados.Item("UPS_Pass")),
                        .Filial = IIf(dados.Item("Filial") Is DBNull.Value, vbNullString, dados.Item("Filial")),
                        .EmailsValidacaoPackingList = IIf(dados.Item("EmailsValidacaoPackingList") Is DBNull.Value, vbNullString, dados.Item("EmailsValidacaoPackingList")),
                        .AgenciaEnvialia = IIf(dados.Item("AgenciaEnvialia") Is DBNull.Value, vbNullString, dados.Item("AgenciaEnvialia")),
                        .ExportacaoAutomatica = IIf(dados.Item("ExportacaoAutomatica") Is DBNull.Value, Nothing, dados.Item("ExportacaoAutomatica")),
                        .ContaSuspensa = IIf(dados.Item("ContaSuspensa") Is DBNull.Value, Nothing, dados.Item("ContaSuspensa"))
                    }

        ' Nulls here become "" or fixed defaults rather than Nothing.
        umU.ContaTerceiros = If(dados.Item("ContaTerceiros") Is DBNull.Value, "", dados.Item("ContaTerceiros"))
        ' Null PagamentoPortes becomes 1 and null PagamentoDespesasAlfandegarias becomes 2, the
        ' same defaults Login applies. Keep the two in step.
        umU.PagamentoPortes = If(dados.Item("PagamentoPortes") Is DBNull.Value, 1, dados.Item("PagamentoPortes"))
        ' A null customs-charges payer becomes 2 under the rule above. A stored 3 stays 3, because
        ' any non-null value passes through unchanged.
        umU.PagamentoDespesasAlfandegarias = If(dados.Item("PagamentoDespesasAlfandegarias") Is DBNull.Value, 2, dados.Item("PagamentoDespesasAlfandegarias"))
        ' The account for customs charges becomes "" when null, as in Login.
        umU.PagamentoDespesasAlfandegariasConta = If(dados.Item("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, "", dados.Item("PagamentoDespesasAlfandegariasConta"))
        ' Filial is mapped a second time, so a null Filial ends as "" instead of the Nothing set
        ' in the initializer.
        umU.Filial = If(dados.Item("Filial") Is DBNull.Value, "", dados.Item("Filial"))
        ' From here on, null flag columns become False. A non-null value is converted to the
        ' property type at assignment, so a bit column holding 1 gives True.
        umU.AtualizarDados = If(dados.Item("AtualizarDados") Is DBNull.Value, False, dados.Item("AtualizarDados"))
        umU.AgendamentoEntrega = If(dados.Item("AgendamentoEntrega") Is DBNull.Value, False, dados.Item("AgendamentoEntrega"))
        ' A null centre code becomes "", while the route and date fields below become Nothing.
        umU.CTTExpressoCentro = If(dados.Item("CTTExpressoCentro") Is DBNull.Value, "", dados.Item("CTTExpressoCentro"))
        umU.FaturacaoConsolidada = If(dados.Item("FaturacaoConsolidada") Is DBNull.Value, False, dados.Item("FaturacaoConsolidada"))
        ' Nothing is assigned here as the default of the property's type. A reference-type
        ' property stays Nothing, and a numeric one becomes 0.
        umU.RotaRecolha = If(dados.Item("RotaRecolha") Is DBNull.Value, Nothing, dados.Item("RotaRecolha"))
        umU.RotaEntrega = If(dados.Item("RotaEntrega") Is DBNull.Value, Nothing, dados.Item("RotaEntrega"))
        ' If DataEntrega is a Date property, a null column ends as Date.MinValue, since that is
        ' what Nothing converts to.
        umU.DataEntrega = If(dados.Item("DataEntrega") Is DBNull.Value, Nothing, dados.Item("DataEntrega"))
        umU.RecolhaFema = If(dados.Item("RecolhaFema") Is DBNull.Value, False, dados.Item("RecolhaFema"))
        umU.AgendamentoRecolha = If(dados.Item("AgendamentoRecolha") Is DBNull.Value, False, dados.Item("AgendamentoRecolha"))
        ' HoraLimiteRecolha follows the same null rule: Nothing, which gives Date.MinValue for a
        ' Date property.
        umU.HoraLimiteRecolha = If(dados.Item("HoraLimiteRecolha") Is DBNull.Value, Nothing, dados.Item("HoraLimiteRecolha"))
        ' PagamentoAto and every flag after it default to False on null.
        umU.PagamentoAto = If(dados.Item("PagamentoAto") Is DBNull.Value, False, dados.Item("PagamentoAto"))
        umU.Particular = If(dados.Item("Particular") Is DBNull.Value, False, dados.Item("Particular"))
        umU.NotificacaoEmail = If(dados.Item("NotificacaoEmail") Is DBNull.Value, False, dados.Item("NotificacaoEmail"))
        umU.NotificacaoSMS = If(dados.Item("NotificacaoSMS") Is DBNull.Value, False, dados.Item("NotificacaoSMS"))
        umU.NotificacaoTelefone = If(dados.Item("NotificacaoTelefone") Is DBNull.Value, False, dados.Item("NotificacaoTelefone"))
        umU.DeFerias = If(dados.Item("DeFerias") Is DBNull.Value, False, dados.Item("DeFerias"))
        umU.Cotacao = If(dados.Item("Cotacao") Is DBNull.Value, False, dados.Item("Cotacao"))
        ' Properties not assigned here keep whatever a new clsUtilizadores starts with. These
        ' include Password, Servicos, Contactos, Opcoes and Permissoes. So the users cached by
        ' Lista carry none of the child lists that FichaCompleta fills.
        Return umU
    End Function

    ''' <summary>
    ''' Creates a user with one procedure call inside a local transaction. Child lists are sent as
    ''' XML strings in single parameters.
    ''' </summary>
    Public Sub Inserir(ByVal umUtilizador As clsUtilizadores)
        ' The connection, transaction and command belong to this call alone. A new user appears in
        ' Lista's cache only once getTotalUtilizadores reports a count different from the cached
        ' list size, or once the hour has passed.
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            ' The transaction spans just the single procedure call below, making that call
            ' all-or-nothing on this connection.
            Using transaction As SqlTransaction = SQLconnection.BeginTransaction
                ' The command must carry the transaction. SqlClient rejects a command on a
                ' connection that has a pending local transaction but no transaction set on the
                ' command.
                Using SQLcommand As New SqlCommand("Inserir_Utilizadores", SQLconnection, transaction)
                    ' Every parameter name below must exist in Inserir_Utilizadores. SQL Server
                    ' rejects a call that names a parameter the procedure does not declare.
                    SQLcommand.CommandType = CommandType.StoredProcedure


                    ' Scalar properties go through DALConn.NullValueDB before they are added.
                    ' DiasRecolha further down is the one value that skips it.
                    SQLcommand.Parameters.AddWithValue("@Username", DALConn.NullValueDB(umUtilizador.Username))
                    ' Inserir is the only method in this class that sends @Password together with
                    ' the rest of the user. The procedure receives Password in whatever form the
                    ' caller put it on the object.
                    SQLcommand.Parameters.AddWithValue("@Password", DALConn.NullValueDB(umUtilizador.Password))
                    SQLcommand.Parameters.AddWithValue("@Nome", DALConn.NullValueDB(umUtilizador.Nome))
                    SQLcommand.Parameters.AddWithValue("@Cargo", DALConn.NullValueDB(umUtilizador.Cargo))
                    SQLcommand.Parameters.AddWithValue("@Email", DALConn.NullValueDB(umUtilizador.Email))
                    SQLcommand.Parameters.AddWithValue("@Contacto", DALConn.NullValueDB(umUtilizador.Contacto))
                    SQLcommand.Parameters.AddWithValue("@Telefone", DALConn.NullValueDB(umUtilizador.Telefone))
                    SQLcommand.Parameters.AddWithValue("@Morada", DALConn.NullValueDB(umUtilizador.Morada))
                    SQLcommand.Parameters.AddWithValue("@Codigo_Postal", DALConn.NullValueDB(umUtilizador.Codigo_Postal))
                    SQLcommand.Parameters.AddWithValue("@Localidade", DALConn.NullValueDB(umUtilizador.Localidade))
                    SQLcommand.Parameters.AddWithValue("@Pais", DALConn.NullValueDB(umUtilizador.Pais))
                    ' AddWithValue infers each parameter's SQL type from the .NET type of the
                    ' value, so the discount parameters follow the types of the properties.
                    SQLcommand.Parameters.AddWithValue("@Desconto_Taxa_Combustivel", DALConn.NullValueDB(umUtilizador.Desconto_Taxa_Combustivel))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Nacional", DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Nacional))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Internacional", DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Internacional))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Seguro_Nacional", DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Nacional))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Seguro_Internacional", DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Internacional))
                    SQLcommand.Parameters.AddWithValue("@NIF", DALConn.NullValueDB(umUtilizador.NIF))
                    SQLcommand.Parameters.AddWithValue("@Conta_Faturacao", DALConn.NullValueDB(umUtilizador.Conta_Faturacao))
                    SQLcommand.Parameters.AddWithValue("@UPS_Conta", DALConn.NullValueDB(umUtilizador.UPS_Conta))
                    SQLcommand.Parameters.AddWithValue("@UPS_User", DALConn.NullValueDB(umUtilizador.UPS_User))
                    SQLcommand.Parameters.AddWithValue("@UPS_Pass", DALConn.NullValueDB(umUtilizador.UPS_Pass))
                    ' The insurance dates are sent here and in Alterar, but carregar_Ficha does
                    ' not read them back, so users from Lista never carry them.
                    SQLcommand.Parameters.AddWithValue("@SeguroNacionalData", DALConn.NullValueDB(umUtilizador.SeguroNacionalData))
                    SQLcommand.Parameters.AddWithValue("@SeguroInternacionalData", DALConn.NullValueDB(umUtilizador.SeguroInternacionalData))
                    ' PagamentoPortes and ContaTerceiros are read back by carregar_Ficha and
                    ' Login, with 1 and "" as their null defaults.
                    SQLcommand.Parameters.AddWithValue("@PagamentoPortes", DALConn.NullValueDB(umUtilizador.PagamentoPortes))
                    SQLcommand.Parameters.AddWithValue("@ContaTerceiros", DALConn.NullValueDB(umUtilizador.ContaTerceiros))

                    ' Stays "" when Servicos is Nothing or has no items. The If uses AndAlso, so
                    ' Count is never read on a Nothing list.
                    Dim servicos As String = ""
                    If umUtilizador.Servicos IsNot Nothing AndAlso umUtilizador.Servicos.Count > 0 Then
                        ' Child lists travel as one XML string built by concatenation. Servicos
                        ' "A" and "B" give "<Servico>A</Servico><Servico>B</Servico>" inside
                        ' <Servicos>. A Nothing or empty list sends "". Item text is not escaped,
                        ' so it must not contain markup characters.
                        servicos = "<Servicos><Servico>" & String.Join("</Servico><Servico>", (From x In umUtilizador.Servicos Select New String(x.Servico)).ToArray()) & "</Servico></Servicos>"
                    End If
                    ' The XML is passed as a plain string value, so AddWithValue gives the
                    ' parameter a string type.
                    SQLcommand.Parameters.AddWithValue("@Servicos", DALConn.NullValueDB(servicos))

                    ' Same empty-list rule as Servicos: no entries sends "".
                    Dim emails As String = ""
                    If umUtilizador.EmailQuantumView IsNot Nothing AndAlso umUtilizador.EmailQuantumView.Count > 0 Then
                        ' One <Email> element per Quantum View entry holding Endereco (escaped),
                        ' Entregue, Envio and Erro, with values interpolated through their ToString.
                        emails = "<Emails><Email>" & String.Join("</Email><Email>", (From x In umUtilizador.EmailQuantumView Select New String($"<Endereco>{System.Security.SecurityElement.Escape(x.Email)}</Endereco><Entregue>{x.Entregue}</Entregue><Envio>{x.Envio}</Envio><Erro>{x.Erro}</Erro>")).ToArray()) & "</Email></Emails>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@EmailsQW", DALConn.NullValueDB(emails))

                    ' Third-party accounts use upper-case element names, unlike Servicos and
                    ' Emails. XML names are case-sensitive, so the procedure must read them with
                    ' exactly this casing.
                    Dim contasTerceiros As String = ""
                    If umUtilizador.ContasTerceiros IsNot Nothing AndAlso umUtilizador.ContasTerceiros.Count > 0 Then
                        ' Conta, CodigoPostal and Pais are inserted without escaping. Account
                        ' "A1", postal code "1000-001" and country "PT" give
                        ' "<CONTASTERCEIROS><CONTATERCEIROS><CONTA>A1</CONTA><CODIGOPOSTAL>1000-001</CODIGOPOSTAL><PAIS>PT</PAIS></CONTATERCEIROS></CONTASTERCEIROS>".
                        contasTerceiros = "<CONTASTERCEIROS><CONTATERCEIROS>" & String.Join("</CONTATERCEIROS><CONTATERCEIROS>", (From x In umUtilizador.ContasTerceiros Select New String($"<CONTA>{x.Conta}</CONTA><CODIGOPOSTAL>{x.CodigoPostal}</CODIGOPOSTAL><PAIS>{x.Pais}</PAIS>")).ToArray()) & "</CONTATERCEIROS></CONTASTERCEIROS>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@ContasTerceiros", DALConn.NullValueDB(contasTerceiros))

                    ' carregar_Ficha reads Filial and EmailsValidacaoPackingList back, but it does
                    ' not read Notas.
                    SQLcommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(umUtilizador.Filial))
                    SQLcommand.Parameters.AddWithValue("@EmailsValidacaoPackingList", DALConn.NullValueDB(umUtilizador.EmailsValidacaoPackingList))
                    SQLcommand.Parameters.AddWithValue("@AgenciaEnvialia", DALConn.NullValueDB(umUtilizador.AgenciaEnvialia))
                    SQLcommand.Parameters.AddWithValue("@ExportacaoAutomatica", DALConn.NullValueDB(umUtilizador.ExportacaoAutomatica))
                    ' Notas can also be written on its own through GravarNotas, which sends an
                    ' Operador with it.
                    SQLcommand.Parameters.AddWithValue("@Notas", DALConn.NullValueDB(umUtilizador.Notas))

                    ' Stays "" when there are no contacts.
                    Dim contactos As String = ""
                    If umUtilizador.Contactos IsNot Nothing AndAlso umUtilizador.Contactos.Count > 0 Then
                        ' Funcao, Nome and Email go through SecurityElement.Escape, which turns &,
                        ' <, >, quote and apostrophe into entities, so the name "A & B" is sent as
                        ' "A &amp; B". Telefone and Ativo are interpolated through ToString, so a
                        ' Boolean Ativo appears as True or False.
                        contactos = "<CONTACTOS><CONTACTO>" & String.Join("</CONTACTO><CONTACTO>", (From x In umUtilizador.Contactos Select New String($"<FUNCAO>{System.Security.SecurityElement.Escape(x.Funcao)}</FUNCAO><NOME>{System.Security.SecurityElement.Escape(x.Nome)}</NOME><EMAIL>{System.Security.SecurityElement.Escape(x.Email)}</EMAIL><TELEFONE>{x.Telefone}</TELEFONE><ATIVO>{x.Ativo}</ATIVO>")).ToArray()) & "</CONTACTO></CONTACTOS>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@Contactos", DALConn.NullValueDB(contactos))

                    ' Both Inserir and Alterar send the customs-charges payer and its account.
                    ' carregar_Ficha and Login read the payer back with 2 as the null default.
                    SQLcommand.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegarias))
                    SQLcommand.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegariasConta))

                    ' Stays "" when Opcoes is Nothing or empty.
                    Dim opcoes As String = ""
                    If umUtilizador.Opcoes IsNot Nothing AndAlso umUtilizador.Opcoes.Count > 0 Then
                        ' Decimal commas become dots, so a culture such as pt-PT sends 12,5 as
                        ' "12.5". Default ToString adds no group separators, so only the decimal
                        ' mark changes.
                        opcoes = "<OPCOES><OPCAO>" & String.Join("</OPCAO><OPCAO>", (From x In umUtilizador.Opcoes Select New String($"<OP>{x.Opcao}</OP><VALOR>{x.Valor.ToString.Replace(",", ".")}</VALOR>")).ToArray()) & "</OPCAO></OPCOES>"
                    End If
                    ' Only Valor is reformatted. Opcao is inserted as its ToString value without
                    ' escaping.
                    SQLcommand.Parameters.AddWithValue("@Opcoes", DALConn.NullValueDB(opcoes))
                    ' Entidade is sent only when a user is created. Alterar passes no @Entidade,
                    ' so an update through this class leaves it as it was.
                    SQLcommand.Parameters.AddWithValue("@Entidade", DALConn.NullValueDB(umUtilizador.Entidade))
                    ' Both Inserir and Alterar send the account fields that follow.
                    SQLcommand.Parameters.AddWithValue("@GoExpressConta", DALConn.NullValueDB(umUtilizador.GoExpressConta))
                    SQLcommand.Parameters.AddWithValue("@RedurConta", DALConn.NullValueDB(umUtilizador.RedurConta))
                    SQLcommand.Parameters.AddWithValue("@CTTExpressoConta", DALConn.NullValueDB(umUtilizador.CTTExpressoConta))
                    SQLcommand.Parameters.AddWithValue("@ModeloEntradaCaixas", DALConn.NullValueDB(umUtilizador.ModeloEntradaCaixas))
                    SQLcommand.Parameters.AddWithValue("@CTTExpressoCentro", DALConn.NullValueDB(umUtilizador.CTTExpressoCentro))
                    ' carregar_Ficha reads FaturacaoConsolidada back with False as the null
                    ' default.
                    SQLcommand.Parameters.AddWithValue("@FaturacaoConsolidada", DALConn.NullValueDB(umUtilizador.FaturacaoConsolidada))
                    ' carregar_Ficha and Login read the route and delivery-date values back as
                    ' Nothing when their columns are null.
                    SQLcommand.Parameters.AddWithValue("@RotaRecolha", DALConn.NullValueDB(umUtilizador.RotaRecolha))
                    SQLcommand.Parameters.AddWithValue("@RotaEntrega", DALConn.NullValueDB(umUtilizador.RotaEntrega))
                    SQLcommand.Parameters.AddWithValue("@DataEntrega", DALConn.NullValueDB(umUtilizador.DataEntrega))
                    ' AgendamentoRecolha and DiasRecolha travel together. Ficha and FichaCompleta
                    ' read the pickup days back from a separate result set, not from the user row.
                    SQLcommand.Parameters.AddWithValue("@AgendamentoRecolha", DALConn.NullValueDB(umUtilizador.AgendamentoRecolha))
                    ' DiasRecolha does not go through NullValueDB. Whatever SerializeObject
                    ' returns, including for a Nothing list, is sent as it is.
                    SQLcommand.Parameters.AddWithValue("@DiasRecolha", TextFormat.TextFormatHelper.SerializeObject(umUtilizador.DiasRecolha))
                    ' EnvioDACsEmails and DeFerias are the last scalars. carregar_Ficha reads
                    ' DeFerias back as False when null.
                    SQLcommand.Parameters.AddWithValue("@EnvioDACsEmails", DALConn.NullValueDB(umUtilizador.EnvioDACsEmails))

                    SQLcommand.Parameters.AddWithValue("@DeFerias", DALConn.NullValueDB(umUtilizador.DeFerias))

                    ' Nothing in this method catches a failure here. It skips Commit and reaches
                    ' the caller unchanged.
                    SQLcommand.ExecuteNonQuery()
                End Using
                ' Commit follows ExecuteNonQuery. If the procedure throws, disposing the
                ' uncommitted transaction rolls back what it did.
                transaction.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deletes by username through the Enterprise Library defaultDB, which opens and closes its own
    ''' connection for ExecuteNonQuery. Nothing is returned, so a name that does not exist raises
    ''' nothing here unless the procedure itself raises an error.
    ''' </summary>
    Public Sub Eliminar(ByVal Username As String)
        Using myComm As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Utilizador")
            ' The parameter name has no @ prefix, as in every defaultDB call in this class.
            DALConn.defaultDB.AddInParameter(myComm, "Username", DbType.String, Username)
            ' The affected-row count returned by ExecuteNonQuery is discarded.
            DALConn.defaultDB.ExecuteNonQuery(myComm)
        End Using
    End Sub
    ''' <summary>
    ''' Updates a user without touching the password, which changes only through Alterar_Password
    ''' and Reset_Password. Operador goes to the procedure with the changes.
    ''' </summary>
    Public Sub Alterar(ByVal umUtilizador As clsUtilizadores, ByVal Operador As String)
        ' Uses the same connection, transaction and commit pattern as Inserir, around a different
        ' procedure.
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using transaction As SqlTransaction = SQLconnection.BeginTransaction
                ' Inserir and Alterar call different procedures with parameter sets that overlap
                ' but differ. A field added to the user must be added to each call that should
                ' carry it.
                Using SQLcommand As New SqlCommand("Alterar_utilizador", SQLconnection, transaction)
                    ' Stored procedure parameters bind by name, so the order of the Add calls does
                    ' not matter, but each name must match the procedure.
                    SQLcommand.CommandType = CommandType.StoredProcedure

                    ' Username is the only value that names the user. No separate ID is sent, and
                    ' no @Password is added anywhere in this call.
                    SQLcommand.Parameters.AddWithValue("@Username", DALConn.NullValueDB(umUtilizador.Username))
                    SQLcommand.Parameters.AddWithValue("@Nome", DALConn.NullValueDB(umUtilizador.Nome))
                    SQLcommand.Parameters.AddWithValue("@Cargo", DALConn.NullValueDB(umUtilizador.Cargo))
                    SQLcommand.Parameters.AddWithValue("@Email", DALConn.NullValueDB(umUtilizador.Email))
                    SQLcommand.Parameters.AddWithValue("@Contacto", DALConn.NullValueDB(umUtilizador.Contacto))
                    SQLcommand.Parameters.AddWithValue("@Telefone", DALConn.NullValueDB(umUtilizador.Telefone))
                    SQLcommand.Parameters.AddWithValue("@Morada", DALConn.NullValueDB(umUtilizador.Morada))
                    SQLcommand.Parameters.AddWithValue("@Codigo_Postal", DALConn.NullValueDB(umUtilizador.Codigo_Postal))
                    SQLcommand.Parameters.AddWithValue("@Localidade", DALConn.NullValueDB(umUtilizador.Localidade))
                    SQLcommand.Parameters.AddWithValue("@Pais", DALConn.NullValueDB(umUtilizador.Pais))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Taxa_Combustivel", DALConn.NullValueDB(umUtilizador.Desconto_Taxa_Combustivel))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Nacional", DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Nacional))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Internacional", DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Internacional))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Seguro_Nacional", DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Nacional))
                    SQLcommand.Parameters.AddWithValue("@Desconto_Seguro_Internacional", DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Internacional))
                    SQLcommand.Parameters.AddWithValue("@NIF", DALConn.NullValueDB(umUtilizador.NIF))
                    SQLcommand.Parameters.AddWithValue("@Conta_Faturacao", DALConn.NullValueDB(umUtilizador.Conta_Faturacao))
                    SQLcommand.Parameters.AddWithValue("@UPS_Conta", DALConn.NullValueDB(umUtilizador.UPS_Conta))
                    SQLcommand.Parameters.AddWithValue("@UPS_User", DALConn.NullValueDB(umUtilizador.UPS_User))
                    SQLcommand.Parameters.AddWithValue("@UPS_Pass", DALConn.NullValueDB(umUtilizador.UPS_Pass))
                    ' Insurance dates, as in Inserir.
                    SQLcommand.Parameters.AddWithValue("@SeguroNacionalData", DALConn.NullValueDB(umUtilizador.SeguroNacionalData))
                    SQLcommand.Parameters.AddWithValue("@SeguroInternacionalData", DALConn.NullValueDB(umUtilizador.SeguroInternacionalData))

                    ' The five XML lists below are built with the same code as in Inserir. A
                    ' format change in one method must be made in the other.
                    Dim servicos As String = ""
                    If umUtilizador.Servicos IsNot Nothing AndAlso umUtilizador.Servicos.Count > 0 Then
                        servicos = "<Servicos><Servico>" & String.Join("</Servico><Servico>", (From x In umUtilizador.Servicos Select New String(x.Servico)).ToArray()) & "</Servico></Servicos>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@Servicos", DALConn.NullValueDB(servicos))

                    Dim emails As String = ""
                    If umUtilizador.EmailQuantumView IsNot Nothing AndAlso umUtilizador.EmailQuantumView.Count > 0 Then
                        emails = "<Emails><Email>" & String.Join("</Email><Email>", (From x In umUtilizador.EmailQuantumView Select New String($"<Endereco>{System.Security.SecurityElement.Escape(x.Email)}</Endereco><Entregue>{x.Entregue}</Entregue><Envio>{x.Envio}</Envio><Erro>{x.Erro}</Erro>")).ToArray()) & "</Email></Emails>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@EmailsQW", DALConn.NullValueDB(emails))

                    SQLcommand.Parameters.AddWithValue("@PagamentoPortes", DALConn.NullValueDB(umUtilizador.PagamentoPortes))
                    SQLcommand.Parameters.AddWithValue("@ContaTerceiros", DALConn.NullValueDB(umUtilizador.ContaTerceiros))

                    Dim contasTerceiros As String = ""
                    If umUtilizador.ContasTerceiros IsNot Nothing AndAlso umUtilizador.ContasTerceiros.Count > 0 Then
                        contasTerceiros = "<CONTASTERCEIROS><CONTATERCEIROS>" & String.Join("</CONTATERCEIROS><CONTATERCEIROS>", (From x In umUtilizador.ContasTerceiros Select New String($"<CONTA>{x.Conta}</CONTA><CODIGOPOSTAL>{x.CodigoPostal}</CODIGOPOSTAL><PAIS>{x.Pais}</PAIS>")).ToArray()) & "</CONTATERCEIROS></CONTASTERCEIROS>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@ContasTerceiros", DALConn.NullValueDB(contasTerceiros))

                    ' Only Alterar writes ContaSuspensa and MotivoSuspensao. carregar_Ficha reads
                    ' ContaSuspensa back, with Nothing for null, and does not read
                    ' MotivoSuspensao.
                    SQLcommand.Parameters.AddWithValue("@ContaSuspensa", DALConn.NullValueDB(umUtilizador.ContaSuspensa))
                    SQLcommand.Parameters.AddWithValue("@MotivoSuspensao", DALConn.NullValueDB(umUtilizador.MotivoSuspensao))
                    ' EntregaRecolhaMorada is sent only here, and no method in this class reads it
                    ' back.
                    SQLcommand.Parameters.AddWithValue("@EntregaRecolhaMorada", DALConn.NullValueDB(umUtilizador.EntregaRecolhaMorada))
                    SQLcommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(umUtilizador.Filial))
                    SQLcommand.Parameters.AddWithValue("@EmailsValidacaoPackingList", DALConn.NullValueDB(umUtilizador.EmailsValidacaoPackingList))
                    SQLcommand.Parameters.AddWithValue("@AgenciaEnvialia", DALConn.NullValueDB(umUtilizador.AgenciaEnvialia))
                    SQLcommand.Parameters.AddWithValue("@ExportacaoAutomatica", DALConn.NullValueDB(umUtilizador.ExportacaoAutomatica))
                    SQLcommand.Parameters.AddWithValue("@Notas", DALConn.NullValueDB(umUtilizador.Notas))

                    Dim contactos As String = ""
                    If umUtilizador.Contactos IsNot Nothing AndAlso umUtilizador.Contactos.Count > 0 Then
                        contactos = "<CONTACTOS><CONTACTO>" & String.Join("</CONTACTO><CONTACTO>", (From x In umUtilizador.Contactos Select New String($"<FUNCAO>{System.Security.SecurityElement.Escape(x.Funcao)}</FUNCAO><NOME>{System.Security.SecurityElement.Escape(x.Nome)}</NOME><EMAIL>{System.Security.SecurityElement.Escape(x.Email)}</EMAIL><TELEFONE>{x.Telefone}</TELEFONE><ATIVO>{x.Ativo}</ATIVO>")).ToArray()) & "</CONTACTO></CONTACTOS>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@Contactos", DALConn.NullValueDB(contactos))
                    ' Only Alterar sends the visit fields Visitado, DataVisita and
                    ' ComercialVisita.
                    SQLcommand.Parameters.AddWithValue("@Visitado", DALConn.NullValueDB(umUtilizador.Visitado))
                    SQLcommand.Parameters.AddWithValue("@DataVisita", DALConn.NullValueDB(umUtilizador.DataVisita))
                    SQLcommand.Parameters.AddWithValue("@ComercialVisita", DALConn.NullValueDB(umUtilizador.ComercialVisita))
                    SQLcommand.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegarias))
                    SQLcommand.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegariasConta))

                    Dim opcoes As String = ""
                    If umUtilizador.Opcoes IsNot Nothing AndAlso umUtilizador.Opcoes.Count > 0 Then
                        opcoes = "<OPCOES><OPCAO>" & String.Join("</OPCAO><OPCAO>", (From x In umUtilizador.Opcoes Select New String($"<OP>{x.Opcao}</OP><VALOR>{x.Valor.ToString.Replace(",", ".")}</VALOR>")).ToArray()) & "</OPCAO></OPCOES>"
                    End If
                    SQLcommand.Parameters.AddWithValue("@Opcoes", DALConn.NullValueDB(opcoes))
                    ' Operador is the only value that does not come from umUtilizador. A Nothing
                    ' Operador goes through NullValueDB like the user fields.
                    SQLcommand.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))
                    ' Only Alterar sends GravacaoAutomaticaMoradas and the customer code on the
                    ' next line. Inserir does not.
                    SQLcommand.Parameters.AddWithValue("@GravacaoAutomaticaMoradas", DALConn.NullValueDB(umUtilizador.GravacaoAutomaticaMoradas))
                    SQLcommand.Parameters.AddWithValue("@CodigoClienteEnvialia", DALConn.NullValueDB(umUtilizador.CodigoClienteEnvialia))
                    ' AgendamentoEntrega and RecolhaFema are update-only too. Inserir does not
                    ' send them, although carregar_Ficha and Login read both back.
                    SQLcommand.Parameters.AddWithValue("@AgendamentoEntrega", DALConn.NullValueDB(umUtilizador.AgendamentoEntrega))
                    SQLcommand.Parameters.AddWithValue("@RecolhaFema", DALConn.NullValueDB(umUtilizador.RecolhaFema))

                    SQLcommand.Parameters.AddWithValue("@GoExpressConta", DALConn.NullValueDB(umUtilizador.GoExpressConta))
                    SQLcommand.Parameters.AddWithValue("@RedurConta", DALConn.NullValueDB(umUtilizador.RedurConta))
                    SQLcommand.Parameters.AddWithValue("@CTTExpressoConta", DALConn.NullValueDB(umUtilizador.CTTExpressoConta))
                    SQLcommand.Parameters.AddWithValue("@ModeloEntradaCaixas", DALConn.NullValueDB(umUtilizador.ModeloEntradaCaixas))
                    SQLcommand.Parameters.AddWithValue("@CTTExpressoCentro", DALConn.NullValueDB(umUtilizador.CTTExpressoCentro))
                    SQLcommand.Parameters.AddWithValue("@FaturacaoConsolidada", DALConn.NullValueDB(umUtilizador.FaturacaoConsolidada))
                    SQLcommand.Parameters.AddWithValue("@RotaRecolha", DALConn.NullValueDB(umUtilizador.RotaRecolha))
                    SQLcommand.Parameters.AddWithValue("@RotaEntrega", DALConn.NullValueDB(umUtilizador.RotaEntrega))
                    SQLcommand.Parameters.AddWithValue("@DataEntrega", DALConn.NullValueDB(umUtilizador.DataEntrega))
                    SQLcommand.Parameters.AddWithValue("@AgendamentoRecolha", DALConn.NullValueDB(umUtilizador.AgendamentoRecolha))
                    ' DiasRecolha skips NullValueDB here as well, exactly as in Inserir.
                    SQLcommand.Parameters.AddWithValue("@DiasRecolha", TextFormat.TextFormatHelper.SerializeObject(umUtilizador.DiasRecolha))

                    SQLcommand.Parameters.AddWithValue("@EnvioDACsEmails", DALConn.NullValueDB(umUtilizador.EnvioDACsEmails))

                    ' Only Alterar sends ConverterInterno, HoraLimiteRecolha and PagamentoAto.
                    ' HoraLimiteRecolha can also be changed alone through
                    ' AlterarUtilizadorHoraLimiteRecolha.
                    SQLcommand.Parameters.AddWithValue("@ConverterInterno", DALConn.NullValueDB(umUtilizador.ConverterInterno))
                    SQLcommand.Parameters.AddWithValue("@HoraLimiteRecolha", DALConn.NullValueDB(umUtilizador.HoraLimiteRecolha))
                    SQLcommand.Parameters.AddWithValue("@PagamentoAto", DALConn.NullValueDB(umUtilizador.PagamentoAto))

                    ' Both Inserir and Alterar send DeFerias.
                    SQLcommand.Parameters.AddWithValue("@DeFerias", DALConn.NullValueDB(umUtilizador.DeFerias))
                    ' The Logistica settings and EmailsNotificacaoCOD are sent only on update.
                    ' Neither carregar_Ficha nor Login reads any of them.
                    SQLcommand.Parameters.AddWithValue("@LogisticaModeloEmailValidacaoPackingList", DALConn.NullValueDB(umUtilizador.LogisticaModeloEmailValidacaoPackingList))
                    SQLcommand.Parameters.AddWithValue("@LogisticaModeloExportacaoStock", DALConn.NullValueDB(umUtilizador.LogisticaModeloExportacaoStock))
                    SQLcommand.Parameters.AddWithValue("@LogisticaModeloCriacaoPedidoExpedicao", DALConn.NullValueDB(umUtilizador.LogisticaModeloCriacaoPedidoExpedicao))
                    SQLcommand.Parameters.AddWithValue("@LogisticaMetodoCriacaoPedidoExpedicao", DALConn.NullValueDB(umUtilizador.LogisticaMetodoCriacaoPedidoExpedicao))
                    SQLcommand.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas", DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas))
                    SQLcommand.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoSemExpedicao", DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoSemExpedicao))
                    SQLcommand.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoCodigoNomeCliente", DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoCodigoNomeCliente))
                    SQLcommand.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente", DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente))
                    SQLcommand.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoEncomendaComCOD", DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoEncomendaComCOD))
                    SQLcommand.Parameters.AddWithValue("@EmailsNotificacaoCOD", DALConn.NullValueDB(umUtilizador.EmailsNotificacaoCOD))

                    ' Cotacao is sent only on update and reads back as False when null.
                    SQLcommand.Parameters.AddWithValue("@Cotacao", DALConn.NullValueDB(umUtilizador.Cotacao))

                    Dim permissoes As String = ""
                    If umUtilizador.Permissoes IsNot Nothing AndAlso umUtilizador.Permissoes.Count > 0 Then
                        ' Permissions serialize as their ToString values: 1 and 4 give
                        ' "<Permissoes><Permissao>1</Permissao><Permissao>4</Permissao></Permissoes>".
                        ' An empty list sends "".
                        permissoes = "<Permissoes><Permissao>" & String.Join("</Permissao><Permissao>", (From x In umUtilizador.Permissoes Select (x.Permissao.ToString))) & "</Permissao></Permissoes>"
                    End If
                    ' Permissoes is the one list that Inserir does not send. FichaCompleta reads a
                    ' user's permissions from its ninth result set, and getPermissoesSistema lists
                    ' every permission.
                    SQLcommand.Parameters.AddWithValue("@Permissoes", DALConn.NullValueDB(permissoes))

                    ' The affected-row count is discarded, so success means only that no exception
                    ' was raised.
                    SQLcommand.ExecuteNonQuery()
                End Using
                ' Commits after the single call. Until then the changes are visible only inside
                ' this transaction.
                transaction.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the cached user list, reloading it from ver_Utilizadores when it looks stale.
    ''' </summary>
    Public Function Lista() As List(Of clsUtilizadores)
        ' The list is created once and never replaced. Later reloads clear and refill this same
        ' object.
        If (ListaUtilizadores Is Nothing) Then
            ListaUtilizadores = New List(Of clsUtilizadores)
        End If
        ' A connection is opened on every call, even when the cache turns out to be fresh, because
        ' the count query runs before the staleness test.
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            ' Holds the database count that is compared with the size of the cached list.
            Dim NumeroUtilizadores As Integer
            ' No CommandType is set, so the name runs as a text batch. That executes the procedure
            ' by name, and only works because it takes no parameters.
            Using SQLcommand As New SqlCommand("getTotalUtilizadores", SQLconnection)
                ' The scalar result converts implicitly to Integer. An empty result gives Nothing,
                ' which converts to 0.
                NumeroUtilizadores = SQLcommand.ExecuteScalar
            End Using
            ' The list reloads only when the row count from getTotalUtilizadores differs from the
            ' cached count, or when the last load is more than 60 minutes old. Loaded at 10:00, it
            ' reloads on the first call after 11:00. An edit that leaves the count unchanged is
            ' not seen until then.
            ' One call at a time checks and refills the shared list.
            SyncLock Me
                ' With 0 users in the database and an empty cache the counts match, so only the
                ' 60-minute test can force a reload. With 120 users cached and 121 in the
                ' database, the next call reloads at once.
                If (ListaUtilizadores.Count <> NumeroUtilizadores OrElse DataUpdate.AddMinutes(60) < Now) Then
                    ' Clear and refill act on the same list instance that earlier calls returned, so
                    ' callers still holding it see its contents change.
                    ListaUtilizadores.Clear()
                    Using dtUtilizadores As New DataTable
                        ' Also runs as a text batch by name, like the count query above, so no
                        ' parameters can be added to it.
                        Using ad As New SqlDataAdapter("ver_Utilizadores", SQLconnection)
                            ' Fill buffers every row of ver_Utilizadores before any mapping
                            ' starts.
                            ad.Fill(dtUtilizadores)
                        End Using
                        ' The connection closes before mapping, because the rows are already in
                        ' dtUtilizadores. The outer Using later disposes a connection that is
                        ' already closed.
                        SQLconnection.Close()
                        If Not dtUtilizadores Is Nothing Then
                            ' DataUpdate is stamped only after Fill succeeds. If Fill throws, the
                            ' list has already been cleared and DataUpdate keeps its old time, so
                            ' the next call attempts the reload again.
                            DataUpdate = Now
                            For Each dr As DataRow In dtUtilizadores.Rows
                                ' carregar_Ficha maps each row. A row that lacks one of its
                                ' columns throws ArgumentException and leaves the list holding
                                ' only the rows mapped before it.
                                ListaUtilizadores.Add(carregar_Ficha(dr))
                            Next
                        End If
                    End Using
                End If
            End SyncLock
        End Using
        ' Every call returns the same list instance, whether or not it was reloaded.
        Return ListaUtilizadores
    End Function

    ''' <summary>
    ''' Cargo is sent as given, while Filial goes through NullValueDB.
    ''' </summary>
    Public Function ListaSimplesCargo(Cargo As String, Filial As String) As List(Of clsSimples)
        ' The DataTable outlives the connection, so DALConn.getLista maps rows that are already in
        ' memory.
        Using dtUtilizadores As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getUtilizadoresSimplesCargo", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Cargo is passed as given, so a Nothing Cargo counts as a parameter not
                    ' supplied.
                    ad.SelectCommand.Parameters.AddWithValue("@Cargo", Cargo)
                    ad.SelectCommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(Filial))
                    ad.Fill(dtUtilizadores)
                    ' Close runs inside the adapter block, right after Fill.
                    SQLconnection.Close()
                End Using
            End Using
            Return DALConn.getLista(Of clsSimples)(dtUtilizadores, "")
        End Using
    End Function

    ''' <summary>
    ''' Loads one user with the third-party accounts and pickup days from the extra result sets.
    ''' Returns Nothing when the first set has no row.
    ''' </summary>
    Public Function Ficha(ByVal Username As String) As clsUtilizadores
        ' Stays Nothing unless the first result set has a row.
        Dim u As clsUtilizadores = Nothing
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using myData As New DataSet
                Using ad As New SqlDataAdapter("ver_Utilizador", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The parameter name has no @ prefix here, while FichaCompleta passes the same
                    ' name with it.
                    ad.SelectCommand.Parameters.AddWithValue("Username", Username)
                    ' Filling a DataSet creates one DataTable per result set, in the order the
                    ' procedure returns them. Tables(0), (1) and (2) are therefore the first,
                    ' second and third sets.
                    ad.Fill(myData)
                End Using
                SQLconnection.Close()

                ' Only two result sets are checked for here, but Tables(2) is read further down.
                ' ver_Utilizador must return a third set whenever the first has a row.
                If (Not myData Is Nothing AndAlso myData.Tables.Count > 1 AndAlso myData.Tables(0).Rows.Count > 0) Then
                    ' Only the first row is mapped. Any further rows in the first set are ignored.
                    u = carregar_Ficha(myData.Tables(0).Rows(0))

                    ' When the second set is empty, ContasTerceiros keeps the value the new object
                    ' started with. This mapping fills only Conta, CodigoPostal and Pais. Login
                    ' also fills PaisNome.
                    If (myData.Tables(1).Rows.Count > 0) Then
                        ' A fresh list replaces whatever ContasTerceiros held, so only the
                        ' accounts from this result set remain.
                        u.ContasTerceiros = New List(Of clsContaTerceiros)
                        For Each dr As DataRow In myData.Tables(1).Rows
                            Dim umaContaTerceiros As New clsContaTerceiros
                            ' Null account fields become "", not Nothing.
                            umaContaTerceiros.Conta = If(dr.Item("Conta") Is DBNull.Value, "", dr.Item("Conta"))
                            umaContaTerceiros.CodigoPostal = If(dr.Item("CodigoPostal") Is DBNull.Value, "", dr.Item("CodigoPostal"))
                            umaContaTerceiros.Pais = If(dr.Item("Pais") Is DBNull.Value, "", dr.Item("Pais"))
                            u.ContasTerceiros.Add(umaContaTerceiros)
                        Next
                    End If

                    ' Third result set: the pickup days.
                    u.DiasRecolha = DALConn.getLista(Of UtilizadorDiaRecolha)(myData.Tables(2), "")

                End If
            End Using
        End Using
        ' Nothing when the user row is absent or fewer than two result sets came back.
        Return u
    End Function

    ''' <summary>
    ''' No comparison happens here. The old password goes to the procedure with the new one, and the
    ''' result is the affected-row count it reports, or -1 if it sets NOCOUNT ON.
    ''' </summary>
    Public Function Alterar_Password(ByVal Utilizador As String, ByVal Password_Antiga As String, ByVal Password_Nova As String) As Integer
        ' The parameter names are Username, password and oldpassword, and each must match the
        ' procedure. They bind by name, not by the order of the AddInParameter calls.
        Using myComm As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_utilizador_password")
            DALConn.defaultDB.AddInParameter(myComm, "Username", DbType.String, Utilizador)
            ' Password_Nova and Password_Antiga reach the procedure exactly as passed. Unlike
            ' RegistarPedidoCliente, this method hashes nothing.
            DALConn.defaultDB.AddInParameter(myComm, "password", DbType.String, Password_Nova)
            DALConn.defaultDB.AddInParameter(myComm, "oldpassword", DbType.String, Password_Antiga)
            Return DALConn.defaultDB.ExecuteNonQuery(myComm)
        End Using
    End Function

    ''' <summary>
    ''' Same as Alterar_Password without the old password, so the new one is set unconditionally by
    ''' this call.
    ''' </summary>
    Public Function Reset_Password(ByVal Utilizador As String, ByVal Password_Nova As String) As Integer
        ' Sends only the username and the new password. No hashing happens here either, so the
        ' caller decides what form Password_Nova takes.
        Using myComm As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Reset_utilizador_password")
            DALConn.defaultDB.AddInParameter(myComm, "Username", DbType.String, Utilizador)
            DALConn.defaultDB.AddInParameter(myComm, "password", DbType.String, Password_Nova)
            ' Returns the affected-row count the procedure reports, with the same -1 case as
            ' Alterar_Password.
            Return DALConn.defaultDB.ExecuteNonQuery(myComm)
        End Using
    End Function

    ''' <summary>
    ''' Signs in through Login2 and builds the user from the first result set. Application name and
    ''' version go with the credentials.
    ''' </summary>
    Public Function Login(ByVal Utilizador As String, ByVal Password As String, ByVal Aplicacao As String, ByVal Versao As String) As clsUtilizadores
        ' Stays Nothing when Login2 returns no user row.
        Dim umUtilizador As clsUtilizadores = Nothing
        Using ds As DataSet = New DataSet
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                ' Login2 receives the credentials along with the calling application's name and
                ' version.
                Using ad As New SqlDataAdapter("Login2", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The values go in without NullValueDB, so a Nothing argument counts as a
                    ' parameter not supplied.
                    ad.SelectCommand.Parameters.AddWithValue("@UserName", Utilizador)
                    ad.SelectCommand.Parameters.AddWithValue("@Password", Password)
                    ad.SelectCommand.Parameters.AddWithValue("@Aplicacao", Aplicacao)
                    ad.SelectCommand.Parameters.AddWithValue("@Versao", Versao)
                    ' Fill buffers every result set before the connection is disposed at the end
                    ' of the enclosing block.
                    ad.Fill(ds)
                End Using
            End Using

            ' Tables(0) is read directly, so Login2 must always return at least one result set. No
            ' row means failed sign-in, and Nothing is returned.
            If (ds IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0) Then
                ' Only the fields assigned below are filled. Discounts, NIF and the account fields
                ' keep their initial values, unlike users mapped by carregar_Ficha.
                umUtilizador = New clsUtilizadores
                ' DataRow column lookup ignores case when names are unique, so "username" and
                ' "UserName" resolve to the same column.
                umUtilizador.Username = IIf(ds.Tables(0).Rows(0).Item("username") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("UserName"))
                ' Null text columns become "" here, while carregar_Ficha gives Nothing for the
                ' same columns. A null Nome therefore reads differently depending on which method
                ' built the user.
                umUtilizador.Nome = IIf(ds.Tables(0).Rows(0).Item("Nome") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Nome"))
                umUtilizador.Cargo = IIf(ds.Tables(0).Rows(0).Item("cargo") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Cargo"))
                umUtilizador.Email = IIf(ds.Tables(0).Rows(0).Item("Email") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Email"))
                umUtilizador.Contacto = IIf(ds.Tables(0).Rows(0).Item("Contacto") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Contacto"))
                umUtilizador.Telefone = IIf(ds.Tables(0).Rows(0).Item("Telefone") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Telefone"))
                umUtilizador.Morada = IIf(ds.Tables(0).Rows(0).Item("Morada") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Morada"))
                umUtilizador.Codigo_Postal = IIf(ds.Tables(0).Rows(0).Item("Codigo_Postal") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Codigo_Postal"))
                umUtilizador.Localidade = IIf(ds.Tables(0).Rows(0).Item("Localidade") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Localidade"))
                umUtilizador.Pais = IIf(ds.Tables(0).Rows(0).Item("Pais") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Pais"))
                ' ContaTerceiros and the payment columns use the same defaults as carregar_Ficha:
                ' "", 1, 2 and "".
                umUtilizador.ContaTerceiros = If(ds.Tables(0).Rows(0).Item("ContaTerceiros") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("ContaTerceiros"))
                umUtilizador.PagamentoPortes = If(ds.Tables(0).Rows(0).Item("PagamentoPortes") Is DBNull.Value, 1, ds.Tables(0).Rows(0).Item("PagamentoPortes"))
                umUtilizador.PagamentoDespesasAlfandegarias = If(ds.Tables(0).Rows(0).Item("PagamentoDespesasAlfandegarias") Is DBNull.Value, 2, ds.Tables(0).Rows(0).Item("PagamentoDespesasAlfandegarias"))
                umUtilizador.PagamentoDespesasAlfandegariasConta = If(ds.Tables(0).Rows(0).Item("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("PagamentoDespesasAlfandegariasConta"))
                ' Filial becomes "", matching carregar_Ficha after its second assignment of
                ' Filial.
                umUtilizador.Filial = If(ds.Tables(0).Rows(0).Item("Filial") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("Filial"))

                umUtilizador.AgendamentoEntrega = If(ds.Tables(0).Rows(0).Item("AgendamentoEntrega") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("AgendamentoEntrega"))
                umUtilizador.CTTExpressoCentro = If(ds.Tables(0).Rows(0).Item("CTTExpressoCentro") Is DBNull.Value, "", ds.Tables(0).Rows(0).Item("CTTExpressoCentro"))
                ' The route, delivery-date and pickup-time columns become Nothing when null, the
                ' same rule carregar_Ficha uses.
                umUtilizador.RotaRecolha = If(ds.Tables(0).Rows(0).Item("RotaRecolha") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0).Item("RotaRecolha"))
                umUtilizador.RotaEntrega = If(ds.Tables(0).Rows(0).Item("RotaEntrega") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0).Item("RotaEntrega"))
                umUtilizador.DataEntrega = If(ds.Tables(0).Rows(0).Item("DataEntrega") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0).Item("DataEntrega"))
                umUtilizador.HoraLimiteRecolha = If(ds.Tables(0).Rows(0).Item("HoraLimiteRecolha") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0).Item("HoraLimiteRecolha"))
                umUtilizador.RecolhaFema = If(ds.Tables(0).Rows(0).Item("RecolhaFema") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("RecolhaFema"))
                umUtilizador.AgendamentoRecolha = If(ds.Tables(0).Rows(0).Item("AgendamentoRecolha") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("AgendamentoRecolha"))
                umUtilizador.PagamentoAto = If(ds.Tables(0).Rows(0).Item("PagamentoAto") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("PagamentoAto"))
                ' FilialExterna is read only at sign-in. carregar_Ficha does not map it.
                umUtilizador.FilialExterna = If(ds.Tables(0).Rows(0).Item("FilialExterna") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("FilialExterna"))
                umUtilizador.AtualizarDados = If(ds.Tables(0).Rows(0).Item("AtualizarDados") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("AtualizarDados"))
                ' Particular, the three Notificacao columns and DeFerias are assigned with no
                ' DBNull check. Login2 must never return null in them.
                umUtilizador.Particular = ds.Tables(0).Rows(0).Item("Particular")

                umUtilizador.NotificacaoEmail = ds.Tables(0).Rows(0).Item("NotificacaoEmail")
                umUtilizador.NotificacaoSMS = ds.Tables(0).Rows(0).Item("NotificacaoSMS")
                umUtilizador.NotificacaoTelefone = ds.Tables(0).Rows(0).Item("NotificacaoTelefone")

                ' This second assignment repeats the null-safe one a few lines up.
                umUtilizador.AgendamentoEntrega = If(ds.Tables(0).Rows(0).Item("AgendamentoEntrega") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("AgendamentoEntrega"))

                umUtilizador.DeFerias = ds.Tables(0).Rows(0).Item("DeFerias")
                ' Unlike the notification flags above, Cotacao is null-checked and defaults to
                ' False.
                umUtilizador.Cotacao = If(ds.Tables(0).Rows(0).Item("Cotacao") Is DBNull.Value, False, ds.Tables(0).Rows(0).Item("Cotacao"))

                ' ds.Tables(1) is read without a count check, so Login2 must also return a second
                ' result set whenever the user row exists.
                If (ds.Tables(1).Rows.Count > 0) Then
                    ' A new list is built only when the second set has rows. Otherwise
                    ' ContasTerceiros keeps its initial value.
                    umUtilizador.ContasTerceiros = New List(Of clsContaTerceiros)
                    For Each dr As DataRow In ds.Tables(1).Rows
                        Dim umaContaTerceiros As New clsContaTerceiros
                        umaContaTerceiros.Conta = If(dr.Item("Conta") Is DBNull.Value, "", dr.Item("Conta"))
                        umaContaTerceiros.CodigoPostal = If(dr.Item("CodigoPostal") Is DBNull.Value, "", dr.Item("CodigoPostal"))
                        umaContaTerceiros.Pais = If(dr.Item("Pais") Is DBNull.Value, "", dr.Item("Pais"))

                        ' In this result set the country name comes in the Nome column.
                        umaContaTerceiros.PaisNome = If(dr.Item("Nome") Is DBNull.Value, "", dr.Item("Nome"))

                        umUtilizador.ContasTerceiros.Add(umaContaTerceiros)
                    Next
                End If

                ' The third result set gives one Cargo per row. Tables(2) is read whenever a user
                ' row exists, and a DBNull Cargo fails the Char() conversion.
                umUtilizador.Cargos = ( _
                    From dr As Object In ds.Tables(2).Rows _
                    Select New String(CType(dr("Cargo"), Char())) _
                ).ToList()

            End If
        End Using
        ' Returns the user filled from the three result sets, or Nothing when sign-in found no
        ' row.
        Return umUtilizador
    End Function

    ''' <summary>
    ''' Reuses ver_Utilizador but reads only the Nome of the first row. Codigo echoes the argument,
    ''' and Nothing is returned when no row comes back.
    ''' </summary>
    Public Function Pesquisa_Nome(ByVal Username As String) As clsSimples
        ' Stays Nothing when ver_Utilizador returns no row.
        Dim u As clsSimples = Nothing
        ' Calls the same procedure as Ficha but through a data reader, so only the first row of
        ' the first result set is ever read.
        Using myComm As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Utilizador")
            DALConn.defaultDB.AddInParameter(myComm, "Username", DbType.String, Username)
            ' Disposing the reader also releases the connection defaultDB opened for it.
            Using myData As IDataReader = DALConn.defaultDB.ExecuteReader(myComm)
                If Not myData Is Nothing AndAlso myData.Read Then
                    u = New clsSimples
                    ' Codigo echoes the argument exactly as passed, so its letter case may differ
                    ' from the stored username.
                    u.Codigo = Username
                    ' A null Nome gives Nothing, not "".
                    u.Nome = IIf(myData.Item("Nome") Is DBNull.Value, Nothing, myData.Item("Nome"))
                End If
            End Using
        End Using
        Return u
    End Function

    ''' <summary>
    ''' Same shape as Pesquisa_Nome, looked up by billing account. Codigo echoes the account passed
    ''' in.
    ''' </summary>
    Public Function Pesquisa_Nome_Conta_Faturacao(ByVal Conta_Faturacao As String) As clsSimples
        Dim u As clsSimples = Nothing
        ' Only the first row is read. If several users share the billing account, the first row
        ' the procedure returns decides the name.
        Using myComm As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Utilizador_Faturacao")
            DALConn.defaultDB.AddInParameter(myComm, "Conta_Faturacao", DbType.String, Conta_Faturacao)
            Using myData As IDataReader = DALConn.defaultDB.ExecuteReader(myComm)
                If Not myData Is Nothing AndAlso myData.Read Then
                    u = New clsSimples
                    ' Codigo holds the billing account here, not a username.
                    u.Codigo = Conta_Faturacao
                    u.Nome = IIf(myData.Item("Nome") Is DBNull.Value, Nothing, myData.Item("Nome"))
                End If
            End Using
        End Using
        Return u
    End Function

    ''' <summary>
    ''' ver_Utilizador_Completo must return nine result sets in this fixed order: user, services,
    ''' Quantum View e-mails, third-party accounts, contacts, options, pickup days, terms and
    ''' alerts, permissions. Reordering them in the procedure shifts every mapping below.
    ''' </summary>
    Public Function FichaCompleta(ByVal Username As String) As clsUtilizadores
        ' Stays Nothing when getFicha returns no user.
        Dim c As clsUtilizadores = Nothing
        Dim myData As New DataSet
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using ad As New SqlDataAdapter("ver_Utilizador_Completo", SQLconnection)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The parameter keeps its @ prefix here, while Ficha passes the same name without
                ' it.
                ad.SelectCommand.Parameters.AddWithValue("@Username", Username)
                ' Fill creates Tables(0) to Tables(8) from the nine result sets, in the order the
                ' procedure returns them.
                ad.Fill(myData)
            End Using
        End Using
        If (myData IsNot Nothing) Then
            c = DALConn.getFicha(Of clsUtilizadores)(myData.Tables(0), "")
            ' The child lists are filled only when getFicha returns an object.
            If (c IsNot Nothing) Then
                ' Indexing Tables(1) to Tables(8) throws IndexOutOfRangeException when the
                ' procedure returns fewer than nine sets.
                c.Servicos = DALConn.getLista(Of clsClienteServico)(myData.Tables(1), "")
                c.EmailQuantumView = DALConn.getLista(Of clsEmailQuantumView)(myData.Tables(2), "")
                c.ContasTerceiros = DALConn.getLista(Of clsContaTerceiros)(myData.Tables(3), "")
                c.Contactos = DALConn.getLista(Of UtilizadorContacto)(myData.Tables(4), "")
                c.Opcoes = DALConn.getLista(Of UtilizadorOpcao)(myData.Tables(5), "")
                ' Pickup days come from the seventh set here, but from the third set in Ficha,
                ' because the two procedures return different layouts.
                c.DiasRecolha = DALConn.getLista(Of UtilizadorDiaRecolha)(myData.Tables(6), "")
                c.TermosEAlertas = DALConn.getLista(Of UtilizadorTermoEAlerta)(myData.Tables(7), "")
                ' Permissions use the same PermissaoSistema type that getPermissoesSistema
                ' returns. Alterar sends their Permissao values back as XML.
                c.Permissoes = DALConn.getLista(Of PermissaoSistema)(myData.Tables(8), "")
            End If
        End If
        Return c
    End Function

    ''' <summary>
    ''' Generates a random password, stores only its SHA hash through Seguranca.Hash, and returns
    ''' the plain text to the caller. If the procedure throws, nothing is returned.
    ''' </summary>
    Public Function RegistarPedidoCliente(ByVal IDRegisto As String, codigo As String, Filial As String) As String
        ' Starts as Nothing and is set only once the command object exists.
        Dim res As String = vbNullString
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("Alterar_Registo_Cliente", SQLconnection)
                ' The password is generated before any parameter is added and kept in res, so the
                ' caller receives the plain text.
                res = RandomPassword.Generate()
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@ID", IDRegisto)
                SQLcommand.Parameters.AddWithValue("@Codigo_Primavera", codigo)
                ' Only the hash reaches the database. The plain text in res is never written here
                ' and is returned unchanged.
                SQLcommand.Parameters.AddWithValue("@Password", Seguranca.Hash(res, "SHA"))
                SQLcommand.Parameters.AddWithValue("@Filial", Filial)
                ' If the procedure throws, the exception propagates and the generated password is
                ' lost with it.
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Returns the first column of each row, in the order the procedure gives.
    ''' </summary>
    Public Function ListaClientesFilia(Filial As String) As List(Of String)
        ' Starts empty, so no rows gives an empty list rather than Nothing.
        Dim output As New List(Of String)
        Using dt As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getUsernameByFilial", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Filial is passed as given, without NullValueDB.
                    ad.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    ad.Fill(dt)
                End Using
            End Using
            If (dt IsNot Nothing) Then
                For Each dr As DataRow In dt.Rows
                    ' dr.Item(0) converts implicitly to String, so a DBNull in that column throws
                    ' InvalidCastException.
                    output.Add(dr.Item(0))
                Next
            End If
        End Using
        Return output
    End Function


    ''' <summary>
    ''' Raw table from Ver_CP_Historico_Cliente. getHistoricoCartasPorte2 calls the same procedure
    ''' with the same parameters and maps the result instead. Keep both in step.
    ''' </summary>
    Public Function getHistoricoCartasPorte(ByVal Cliente As String, ByVal DataInicial As Date, ByVal DataFinal As Date) As DataTable
        ' Takes the same three parameters as getHistoricoCartasPorte2 and getHistoricoRecolhas.
        ' The dates are sent as full Date values, including any time part.
        Dim myData As New DataTable
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using ad As New SqlDataAdapter("Ver_CP_Historico_Cliente", SQLconnection)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.Parameters.AddWithValue("@Inicio", DataInicial)
                ad.SelectCommand.Parameters.AddWithValue("@Fim", DataFinal)
                ad.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                ad.Fill(myData)
            End Using
        End Using
        ' The table is handed to the caller, who owns it from here.
        Return myData
    End Function

    Public Function getHistoricoCartasPorte2(ByVal Cliente As String, ByVal DataInicial As Date, ByVal DataFinal As Date) As List(Of Classes.CartaPorteHistorico)
        Dim myData As New DataTable
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using ad As New SqlDataAdapter("Ver_CP_Historico_Cliente", SQLconnection)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.Parameters.AddWithValue("@Inicio", DataInicial)
                ad.SelectCommand.Parameters.AddWithValue("@Fim", DataFinal)
                ad.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                ad.Fill(myData)
            End Using
        End Using
        ' The DataTable is used only for mapping and is not returned. The caller keeps only the
        ' list.
        Return DALConn.getLista(Of Classes.CartaPorteHistorico)(myData, "")
    End Function

    ''' <summary>
    ''' The scalar result converts implicitly to Boolean. No row gives Nothing, which becomes False,
    ''' while a DBNull value throws InvalidCastException.
    ''' </summary>
    Public Function verSeAcessoNegadoCE(Utilizador As String) As Boolean
        ' Starts False, and the ExecuteScalar result replaces it.
        Dim res As Boolean
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("verSeAcessoNegadoCE", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Username", Utilizador)
                res = SQLcommand.ExecuteScalar()
            End Using
        End Using
        Return res
    End Function


    ''' <summary>
    ''' DALConn.getFicha maps the first result set to a single Termo.
    ''' </summary>
    Public Function getTermosAtivos(Cliente As String) As Classes.Termo
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getClienteTermosCondicoesAtivos", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    ad.Fill(myData)
                End Using
            End Using
            If (myData IsNot Nothing) Then
                Return DALConn.getFicha(Of Termo)(myData, "")
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Records acceptance of the customer's current terms. No version is passed, unlike
    ''' AceitarTermoEAlerta.
    ''' </summary>
    Public Sub AceitarTermos(ByVal Cliente As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("RegistarTermosCondicoesClienteAtuais", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente", Cliente)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Values go in without NullValueDB. ADO.NET treats a parameter whose value is Nothing as not
    ''' supplied, so each field must be set unless the procedure gives a default.
    ''' </summary>
    Public Sub ValidarFicha(Ficha As Classes.clsUtilizadores)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            ' Sends a subset of the user: contact details, address, e-mail, Particular and the
            ' three notification flags. No other user field is passed.
            Using SQLcommand As New SqlCommand("AtualizarFichaCliente", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Username", Ficha.Username)
                SQLcommand.Parameters.AddWithValue("@Nome", Ficha.Nome)
                SQLcommand.Parameters.AddWithValue("@Contacto", Ficha.Contacto)
                SQLcommand.Parameters.AddWithValue("@Telefone", Ficha.Telefone)
                SQLcommand.Parameters.AddWithValue("@Morada", Ficha.Morada)
                SQLcommand.Parameters.AddWithValue("@Pais", Ficha.Pais)
                SQLcommand.Parameters.AddWithValue("@Codigo_Postal", Ficha.Codigo_Postal)
                SQLcommand.Parameters.AddWithValue("@Localidade", Ficha.Localidade)
                SQLcommand.Parameters.AddWithValue("@Email", Ficha.Email)
                SQLcommand.Parameters.AddWithValue("@Particular", Ficha.Particular)
                SQLcommand.Parameters.AddWithValue("@NotificacaoSMS", Ficha.NotificacaoSMS)
                SQLcommand.Parameters.AddWithValue("@NotificacaoEmail", Ficha.NotificacaoEmail)
                SQLcommand.Parameters.AddWithValue("@NotificacaoTelefone", Ficha.NotificacaoTelefone)

                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists the first column of each row from getFaturacaoConsolidadeUsers, in the order the
    ''' procedure returns them.
    ''' </summary>
    Public Function getFaturacaoConsolidadeUsers() As List(Of String)
        ' Starts empty and is replaced by the mapped list when the table exists.
        Dim output As New List(Of String)
        Using dt As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getFaturacaoConsolidadeUsers", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.Fill(dt)
                End Using
            End Using
            If (dt IsNot Nothing) Then
                ' First column of each row, converted through Char() into a string.
                output = (From x In dt.Rows Select New String(CType(x(0), Char()))).ToList()
            End If
        End Using
        Return output
    End Function

#Region "UTILIZADORES TABELAS"
    ''' <summary>
    ''' Builds per-service price tables for a customer from three result sets.
    ''' </summary>
    Public Function getTabelas(Codigo As String) As List(Of ClienteServicoPrecos)
        Dim myData As New DataSet
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using ad As New SqlDataAdapter("getUtilizadorTabelas", SQLconnection)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                ad.Fill(myData)
            End Using
        End Using
        ' Holds one entry per distinct service code found in the first result set.
        Dim output As New List(Of ClienteServicoPrecos)
        'CONSTRUIR TABELAS
        Dim tabelas As List(Of ServicoZonaPacotePesos) = DALConn.getLista(Of ServicoZonaPacotePesos)(myData.Tables(0), "")
        Dim custoAdicional As List(Of CustoAdicionalPreco) = DALConn.getLista(Of CustoAdicionalPreco)(myData.Tables(1), "")
        Dim volumesExtras As List(Of ServicoTipoVolumeExtra) = DALConn.getLista(Of ServicoTipoVolumeExtra)(myData.Tables(2), "")
        ' Distinct here is case-sensitive but the filters below compare lower-cased codes. Two
        ' codes that differ only in case would each give an entry holding the rows of both.
        For Each servico As String In (From x As ServicoZonaPacotePesos In tabelas Select codServico = x.Servico).Distinct.ToList()
            Dim novo As New Classes.ClienteServicoPrecos
            ' Tipos starts empty and grows as rows for this service arrive.
            novo.Tipos = New List(Of TipoZona)
            ' Flat rows become Servico, then Tipo, then Zona, then Pacote, then a list of
            ' Peso/Valor. Example: rows (S1,T1,Z1,P1,Peso 1,Valor 5) and (S1,T1,Z1,P1,Peso 2,Valor
            ' 7) give one Pacote with two PesoPreco entries.
            For Each tabela In (From x As ServicoZonaPacotePesos In tabelas Where x.Servico.ToLower = servico.ToLower).ToList()
                ' ServicoNome is reassigned on every row, so the last row of the service sets it.
                novo.Servico = servico
                novo.ServicoNome = tabela.ServicoNome
                ' Types are matched by Tipo within this service, and the first row of each type
                ' supplies its Descricao.
                Dim tipo = (From x As TipoZona In novo.Tipos Where x.Tipo = tabela.Tipo).FirstOrDefault()
                If (tipo Is Nothing) Then
                    tipo = New TipoZona With {.Tipo = tabela.Tipo, .Descricao = tabela.TipoNome}
                    tipo.Zonas = New List(Of ZonaPacotes)
                    novo.Tipos.Add(tipo)
                End If
                ' Zones are looked up only within the current type, so one zone code under two
                ' types gives two separate ZonaPacotes.
                Dim zona = (From x As ZonaPacotes In tipo.Zonas Where x.Zona = tabela.Zona).FirstOrDefault()
                If (zona Is Nothing) Then
                    zona = New ZonaPacotes With {.Zona = tabela.Zona, .Nome = tabela.ZonaNome}
                    ' The first row of the zone supplies ServicoZona.
                    zona.ServicoZona = tabela.ServicoZona
                    zona.Pacotes = New List(Of PacotePesos)
                    tipo.Zonas.Add(zona)
                End If
                ' The first row of each Pacote sets ServicoPacote, PrecoAdicional and
                ' ValorMinimoVolume. Later rows only add weights, in the order the procedure
                ' returns them, with no sorting here.
                Dim pacotes = (From x As PacotePesos In zona.Pacotes Where x.Pacote = tabela.Pacote).FirstOrDefault()
                If (pacotes Is Nothing) Then
                    pacotes = New PacotePesos With {.Pacote = tabela.Pacote, .Nome = tabela.PacoteNome}
                    pacotes.ServicoPacote = tabela.ServicoPacote
                    pacotes.PrecoAdicional = tabela.PrecoAdicional
                    pacotes.ValorMinimoVolume = tabela.ValorMinimoVolume
                    pacotes.Pesos = New List(Of PesoPreco)
                    zona.Pacotes.Add(pacotes)
                End If
                ' Every row adds exactly one PesoPreco, so a duplicated row gives two entries with
                ' the same weight.
                pacotes.Pesos.Add(New PesoPreco With {.Peso = tabela.Peso, .Valor = tabela.Valor})
            Next
            ' Servico is lower-cased in all three sets, so a null Servico in any row throws
            ' NullReferenceException.
            novo.CustosAdicionais = (From x As CustoAdicionalPreco In custoAdicional Where x.Servico.ToLower = servico.ToLower).ToList()
            ' Extra volume types are filtered with the same lower-case comparison as the
            ' additional costs.
            novo.TipoVolumesExtras = (From x As ServicoTipoVolumeExtra In volumesExtras Where x.Servico.ToLower = servico.ToLower).ToList()
            ' The entry is added even when it has no additional costs or extra volumes, in which
            ' case those lists are empty.
            output.Add(novo)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Sends the customer code, the service and Operador to EliminarUtilizadorTabelas. What is
    ''' removed is decided by that procedure.
    ''' </summary>
    Public Sub EliminarTabelas(Codigo As String, Servico As String, Operador As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("EliminarUtilizadorTabelas", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente", Codigo)
                SQLcommand.Parameters.AddWithValue("@Servico", Servico)
                SQLcommand.Parameters.AddWithValue("@Operador", Operador)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region


    ''' <summary>
    ''' Same shape as getTermosAtivos, but for the customer's active alert, mapped through
    ''' DALConn.getFicha.
    ''' </summary>
    Public Function getAlertaAtivo(Cliente As String) As Classes.Alerta
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getClienteAlertaAtivo", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    ad.Fill(myData)
                End Using
            End Using
            If (myData IsNot Nothing) Then
                Return DALConn.getFicha(Of Alerta)(myData, "")
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Like AceitarTermos, records acceptance of the current alert without passing a version.
    ''' </summary>
    Public Sub AceitarAlerta(ByVal Cliente As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("RegistarAlertaAtualCliente", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente", Cliente)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Notas is passed as given, so a Nothing value counts as not supplied. Operador goes with it.
    ''' </summary>
    Public Sub GravarNotas(Codigo As String, Notas As String, Operador As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("GravarUtilizadorNotas", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente", Codigo)
                SQLcommand.Parameters.AddWithValue("@Notas", Notas)
                SQLcommand.Parameters.AddWithValue("@Operador", Operador)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub AlterarUtilizadorHoraLimiteRecolha(Utilizador As String, HoraLimiteRecolha As Date, Operador As String)
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using SQLcommand As New SqlCommand("AlterarUtilizadorHoraLimiteRecolha", SQLconnection)
                    SQLcommand.CommandType = CommandType.StoredProcedure
                    SQLcommand.Parameters.AddWithValue("@Utilizador", Utilizador)
                    ' The whole Date value is sent, date and time together.
                    SQLcommand.Parameters.AddWithValue("@HoraLimiteRecolha", HoraLimiteRecolha)
                    SQLcommand.Parameters.AddWithValue("@Operador", Operador)
                    SQLcommand.ExecuteNonQuery()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns one clsSimples per row, with Username as Codigo and Nome as Nome. No rows gives an
    ''' empty list.
    ''' </summary>
    Public Function PesquisaClientesNome(nome As String) As List(Of clsSimples)
        Dim retorno As New List(Of clsSimples)
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("pesquisaClientesPorNome", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.SelectCommand.Parameters.AddWithValue("@Nome", nome)
                    ad.Fill(myData)
                End Using
            End Using
            If (myData IsNot Nothing) Then
                For Each row As DataRow In myData.Rows
                    ' Both columns go through DALConn.NullValue before assignment.
                    retorno.Add(New clsSimples With {
                                .Codigo = DALConn.NullValue((row.Item("Username"))),
                                .Nome = DALConn.NullValue((row.Item("Nome")))})
                Next
            End If

        End Using
        Return retorno
    End Function

    ''' <summary>
    ''' Uses the same row mapping as PesquisaClientesNome but takes no filter argument. The column
    ''' is named "UserName" here and "Username" there. DataRow lookup ignores case, so either
    ''' spelling finds the column.
    ''' </summary>
    Public Function listaClientesSimples() As List(Of clsSimples)
        Dim retorno As New List(Of clsSimples)
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getListaClientesSimples", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.Fill(myData)
                End Using
            End Using

            If (myData IsNot Nothing) Then
                For Each row As DataRow In myData.Rows
                    retorno.Add(New clsSimples With {
                                .Codigo = DALConn.NullValue((row.Item("UserName"))),
                                .Nome = DALConn.NullValue((row.Item("Nome")))})
                Next
            End If

        End Using
        Return retorno
    End Function

    ''' <summary>
    ''' Sends the whole request as one serialized parameter and returns one CotacaoValor per row of
    ''' the first result set. Each value gets its matching extras and volumes attached.
    ''' </summary>
    Public Function PedirCotacao(umPedido As PedidoCotacao) As List(Of Classes.CotacaoValor)
        ' Stays Nothing unless the result sets are mapped.
        Dim tabelaValores As List(Of Classes.CotacaoValor) = Nothing
        Dim tabelaExtras As List(Of Classes.CotacaoValorCustoExtra) = Nothing
        Dim tabelaVolumes As List(Of Classes.CotacaoValorVolumes) = Nothing
        Using myData As New DataSet
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("PedirCotacaoDev", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The request is serialized with TextFormatHelper.SerializeObject, the helper
                    ' Inserir and Alterar use for DiasRecolha. The procedure must accept that
                    ' format.
                    ad.SelectCommand.Parameters.AddWithValue("@Pedido", TextFormat.TextFormatHelper.SerializeObject(umPedido))
                    ad.Fill(myData)
                End Using
            End Using
            If (myData IsNot Nothing) Then
                ' The result sets come in a fixed order: values, extra costs, volumes.
                tabelaValores = DALConn.getLista(Of Classes.CotacaoValor)(myData.Tables(0), "")
                tabelaExtras = DALConn.getLista(Of Classes.CotacaoValorCustoExtra)(myData.Tables(1), "")
                tabelaVolumes = DALConn.getLista(Of Classes.CotacaoValorVolumes)(myData.Tables(2), "")
            End If
            If (tabelaValores IsNot Nothing) Then
                ' Each service gets only the extras with an equal Servico. No match gives an empty
                ' list.
                If (tabelaExtras IsNot Nothing) Then tabelaValores.ForEach(Sub(Servico As Classes.CotacaoValor)
                                                                               ' Example: values for S1 and S2 with extras (S1, E1)
                                                                               ' and (S1, E2) give S1 two extras and S2 an empty
                                                                               ' list.
                                                                               Servico.Extras = (From x In tabelaExtras Where x.Servico = Servico.Servico Select x).ToList()
                                                                           End Sub)
                If (tabelaVolumes IsNot Nothing) Then tabelaValores.ForEach(Sub(Servico As Classes.CotacaoValor)
                                                                                ' Volumes are attached by the same Servico match as
                                                                                ' the extras.
                                                                                Servico.Volumes = (From x In tabelaVolumes Where x.Servico = Servico.Servico Select x).ToList()
                                                                            End Sub)

            End If
        End Using
        ' Returns the value list with Extras and Volumes set, or Nothing when no value list was
        ' built.
        Return tabelaValores
    End Function

    ''' <summary>
    ''' Argument order matters: Origem is the source customer and Destino the target.
    ''' </summary>
    Public Sub CopiarAgenda(Origem As String, Destino As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("Copiar_Agenda_Contactos", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente_Origem", Origem)
                SQLcommand.Parameters.AddWithValue("@Cliente_Destino", Destino)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every active term and alert for the customer as one list. getTermosAtivos and
    ''' getAlertaAtivo each return a single object.
    ''' </summary>
    Public Function getTermosEAlertaAtivos(Cliente As String) As List(Of TermoEAlerta)
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getClienteTermosEAlertasAtivos", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    ad.Fill(myData)
                End Using
            End Using
            Return DALConn.getLista(Of TermoEAlerta)(myData, "")
        End Using
    End Function

    ''' <summary>
    ''' Records acceptance of the given Versao, not simply the current one.
    ''' </summary>
    Public Sub AceitarTermoEAlerta(ByVal Cliente As String, ByVal Versao As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("RegistarAceitacaoTermoEAlerta", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente", Cliente)
                ' Versao is passed as a string exactly as given.
                SQLcommand.Parameters.AddWithValue("@Versao", Versao)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Stores the customer's answer as given. GetSeClienteResposta reads the answers back.
    ''' </summary>
    Public Sub RegistoResposta(ByVal Cliente As String, Resposta As String)
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using SQLcommand As New SqlCommand("RegistarResposta", SQLconnection)
                SQLcommand.CommandType = CommandType.StoredProcedure
                SQLcommand.Parameters.AddWithValue("@Cliente", Cliente)
                SQLcommand.Parameters.AddWithValue("@Resposta", Resposta)
                SQLcommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the customer's recorded answers, mapped to RespostaInquerito.
    ''' </summary>
    Public Function GetSeClienteResposta(ByVal Cliente As String) As List(Of RespostaInquerito)
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("GetSeClienteResposta", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The procedure's parameter is named @Username even though a customer code is
                    ' passed.
                    ad.SelectCommand.Parameters.AddWithValue("@Username", Cliente)
                    ad.Fill(myData)
                End Using
            End Using
            Return DALConn.getLista(Of RespostaInquerito)(myData, "")
        End Using
    End Function

    ''' <summary>
    ''' Follows the same date-range pattern as getHistoricoCartasPorte but over
    ''' getClienteRecolhasHistorico, and returns the raw table without mapping.
    ''' </summary>
    Public Function getHistoricoRecolhas(ByVal Cliente As String, ByVal DataInicial As Date, ByVal DataFinal As Date) As DataTable
        Dim myData As New DataTable
        Using SQLconnection As New SqlConnection(DALConn.StringCnn)
            SQLconnection.Open()
            Using ad As New SqlDataAdapter("getClienteRecolhasHistorico", SQLconnection)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.Parameters.AddWithValue("@Inicio", DataInicial)
                ad.SelectCommand.Parameters.AddWithValue("@Fim", DataFinal)
                ad.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                ad.Fill(myData)
            End Using
        End Using
        Return myData
    End Function

    ''' <summary>
    ''' Full permission catalogue, not one user's grants. Those come from the ninth result set of
    ''' FichaCompleta.
    ''' </summary>
    Public Function getPermissoesSistema() As List(Of Classes.PermissaoSistema)
        Using myData As New DataTable
            Using SQLconnection As New SqlConnection(DALConn.StringCnn)
                SQLconnection.Open()
                Using ad As New SqlDataAdapter("getPermissoesSistema", SQLconnection)
                    ad.SelectCommand.CommandType = CommandType.StoredProcedure
                    ad.Fill(myData)
                End Using
            End Using
            ' Mapped from the single result set of getPermissoesSistema.
            Return DALConn.getLista(Of Classes.PermissaoSistema)(myData, "")
        End Using
    End Function

End Class
