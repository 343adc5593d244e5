' Reads waybill data through stored procedures on the shared default database connection and turns
' each result row into an object from the Classes project. Lista_Em_Falta_Verificar lists a
' company's waybills within a date range. ver_Cartas_Porte_Erro_Faturacao lists waybills with a
' billing error. Registar_Cartas_Porte_Erro_Faturacao_Verificado writes one of those error records
' back, using only its waybill number and series. None of the methods share state beyond
' DALConn.DefaultDB, so they can be called in any order.
Imports System.Data.SqlClient
Imports System.Data
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class dalCartas_Porte
    Inherits dalBase
    ''' <summary>
    ''' Returns one clsCartas_Porte per row that Ver_Cartas_Porte_Verificar_Empresa yields for the
    ''' given dates and company, in the order the procedure returns them. The range is not checked
    ''' here. If Data_Inicio falls after Data_Fim, the outcome depends entirely on the procedure.
    ''' </summary>
    Public Function Lista_Em_Falta_Verificar(ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String) As List(Of Classes.clsCartas_Porte)

        ' The function name serves as the result variable. A query with no rows, or a reader that
        ' comes back as Nothing, still returns an empty list rather than Nothing.
        Lista_Em_Falta_Verificar = New List(Of Classes.clsCartas_Porte)

        ' The Using blocks dispose the reader before the command. Any database exception passes
        ' straight to the caller, and any rows read before the failure are lost with the list.
        Using dbcmd As System.Data.Common.DbCommand = DALConn.DefaultDB.GetStoredProcCommand("Ver_Cartas_Porte_Verificar_Empresa")

            ' Parameter names must match the procedure's parameters. Both dates are sent as
            ' DateTime, so any time part of the Date values reaches the server unchanged.
            DALConn.DefaultDB.AddInParameter(dbcmd, "Data_Inicio", DbType.DateTime, Data_Inicio)
            DALConn.DefaultDB.AddInParameter(dbcmd, "Data_Fim", DbType.DateTime, Data_Fim)
            DALConn.DefaultDB.AddInParameter(dbcmd, "Empresa", DbType.String, Empresa)

            Using dr As IDataReader = DALConn.DefaultDB.ExecuteReader(dbcmd)

                If Not dr Is Nothing Then

                    ' Each Read moves to the next row. Every column named below must be in the
                    ' procedure's result set, or the reader's indexer throws as soon as that row
                    ' is mapped.
                    While dr.Read
                        Dim umaCarta_Porte As New Classes.clsCartas_Porte

                        ' ID is the only column turned into a string. Every other column is
                        ' assigned as the raw Object the reader returns, and VB converts it to the
                        ' property's type. IIf evaluates both branches, so the column is always
                        ' read, even when it is null.
                        umaCarta_Porte.ID = IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString)
                        ' A DBNull column becomes Nothing. When the target property is a value
                        ' type, Nothing turns into that type's default, for example 0 for a
                        ' number, so a null cannot be told apart from a real zero afterwards.
                        umaCarta_Porte.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umaCarta_Porte.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umaCarta_Porte.Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                        umaCarta_Porte.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                        umaCarta_Porte.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        umaCarta_Porte.De = IIf(dr("De") Is DBNull.Value, Nothing, dr("De"))
                        umaCarta_Porte.NomeRemetente = IIf(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
                        umaCarta_Porte.TelefoneRemetente = IIf(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
                        umaCarta_Porte.Morada1Remetente = IIf(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
                        umaCarta_Porte.Morada2Remetente = IIf(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
                        umaCarta_Porte.CodigoPostalRemetente = IIf(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
                        umaCarta_Porte.CidadeRemetente = IIf(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
                        umaCarta_Porte.PaisRemetente = IIf(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
                        umaCarta_Porte.USA_EstadoRemetente = IIf(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
                        umaCarta_Porte.Para = IIf(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
                        umaCarta_Porte.NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                        umaCarta_Porte.TelefoneDestinatario = IIf(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
                        umaCarta_Porte.Morada1Destinatario = IIf(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
                        umaCarta_Porte.Morada2Destinatario = IIf(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
                        umaCarta_Porte.CodigoPostalDestinatario = IIf(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
                        umaCarta_Porte.CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                        umaCarta_Porte.PaisDestinatario = IIf(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
                        umaCarta_Porte.USA_EstadoDestinatario = IIf(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
                        umaCarta_Porte.Tipo_Destinatario = IIf(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
                        ' The cash-on-delivery flag, its amount and its percentage are copied as
                        ' three independent columns. No total is calculated here, so any
                        ' consistency among them comes from the stored data.
                        umaCarta_Porte.Contra_Reembolso = IIf(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
                        umaCarta_Porte.Valor = IIf(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
                        umaCarta_Porte.Contra_Reembolso_Valor = IIf(dr("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Valor"))
                        umaCarta_Porte.Contra_Reembolso_Percentagem = IIf(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Percentagem"))
                        umaCarta_Porte.paga_observacoes = IIf(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
                        umaCarta_Porte.Empresa_Externa = IIf(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
                        umaCarta_Porte.Num_Carta_Porte_Ext = IIf(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
                        umaCarta_Porte.Servico_Ext = IIf(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
                        umaCarta_Porte.Total_Pacotes = IIf(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
                        ' Numeric columns such as weight, fuel surcharge and total convert
                        ' implicitly from the reader's type. A value that does not fit the
                        ' property's type throws at this assignment and aborts the whole list.
                        umaCarta_Porte.Total_Kgs = IIf(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
                        umaCarta_Porte.Relacao = IIf(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
                        umaCarta_Porte.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                        umaCarta_Porte.Taxa_Combustivel_Desconto = IIf(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr("Taxa_Combustivel_Desconto"))
                        umaCarta_Porte.Total = IIf(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
                        umaCarta_Porte.Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
                        umaCarta_Porte.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                        umaCarta_Porte.Hora_Fecho = IIf(dr("Hora_Fecho") Is DBNull.Value, Nothing, dr("Hora_Fecho"))
                        umaCarta_Porte.validacao = IIf(dr("validacao") Is DBNull.Value, Nothing, dr("validacao"))
                        umaCarta_Porte.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                        umaCarta_Porte.Pri_NumDoc = IIf(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
                        umaCarta_Porte.Pri_TipoDoc = IIf(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
                        umaCarta_Porte.Pri_Serie = IIf(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
                        umaCarta_Porte.Pri_Filial = IIf(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
                        umaCarta_Porte.Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                        umaCarta_Porte.Pedido_Documento = IIf(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
                        umaCarta_Porte.Pedido_Documento_Observacoes = IIf(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
                        umaCarta_Porte.Forma_Irregular = IIf(dr("Forma_Irregular") Is DBNull.Value, Nothing, dr("Forma_Irregular"))
                        umaCarta_Porte.Valor_Forma_Irregular = IIf(dr("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr("Valor_Forma_Irregular"))
                        umaCarta_Porte.Seguro = IIf(dr("Seguro") Is DBNull.Value, Nothing, dr("Seguro"))
                        umaCarta_Porte.Valor_Mercadoria = IIf(dr("Valor_Mercadoria") Is DBNull.Value, Nothing, dr("Valor_Mercadoria"))
                        umaCarta_Porte.Seguro_Valor = IIf(dr("Seguro_Valor") Is DBNull.Value, Nothing, dr("Seguro_Valor"))
                        umaCarta_Porte.Seguro_Desconto = IIf(dr("Seguro_Desconto") Is DBNull.Value, Nothing, dr("Seguro_Desconto"))
                        umaCarta_Porte.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                        umaCarta_Porte.Recolha_Pacotes = IIf(dr("Recolha_Pacotes") Is DBNull.Value, Nothing, dr("Recolha_Pacotes"))

                        ' The object is added only after every column has mapped successfully, so
                        ' the list never holds a half-filled entry.
                        Lista_Em_Falta_Verificar.Add(umaCarta_Porte)
                    End While

                End If

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Takes no filter and returns every row of the procedure as a clsCarta_Porte_Erro_Faturacao.
    ''' It uses the same null-to-Nothing mapping as the method above, but reads only ten columns,
    ''' including customer name and follow-up notes.
    ''' </summary>
    Public Function ver_Cartas_Porte_Erro_Faturacao() As List(Of Classes.clsCarta_Porte_Erro_Faturacao)

        ver_Cartas_Porte_Erro_Faturacao = New List(Of Classes.clsCarta_Porte_Erro_Faturacao)

        ' There are no parameters, so the procedure alone decides which waybills count as billing
        ' errors and how they are ordered.
        Using dbcmd As System.Data.Common.DbCommand = DALConn.DefaultDB.GetStoredProcCommand("ver_Cartas_Porte_Erro_Faturacao")

            Using dr As IDataReader = DALConn.DefaultDB.ExecuteReader(dbcmd)

                If Not dr Is Nothing Then

                    While dr.Read
                        Dim umaCarta_Porte_Erro_Faturacao As New Classes.clsCarta_Porte_Erro_Faturacao

                        ' Carta_Porte and Serie are the values
                        ' Registar_Cartas_Porte_Erro_Faturacao_Verificado sends back later. If
                        ' either comes back null here, Nothing is what gets passed to that method.
                        umaCarta_Porte_Erro_Faturacao.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umaCarta_Porte_Erro_Faturacao.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umaCarta_Porte_Erro_Faturacao.Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                        umaCarta_Porte_Erro_Faturacao.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                        umaCarta_Porte_Erro_Faturacao.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                        umaCarta_Porte_Erro_Faturacao.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        umaCarta_Porte_Erro_Faturacao.NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                        umaCarta_Porte_Erro_Faturacao.CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                        ' The follow-up notes are read only in this listing, and
                        ' Registar_Cartas_Porte_Erro_Faturacao_Verificado does not send them back.
                        umaCarta_Porte_Erro_Faturacao.Seguimento_Observacoes = IIf(dr("Seguimento_Observacoes") Is DBNull.Value, Nothing, dr("Seguimento_Observacoes"))
                        umaCarta_Porte_Erro_Faturacao.Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))

                        ver_Cartas_Porte_Erro_Faturacao.Add(umaCarta_Porte_Erro_Faturacao)
                    End While

                End If

            End Using

        End Using

    End Function
    ''' <summary>
    ''' Marks one billing-error waybill as checked by passing its number and series to the
    ''' procedure; every other field of the object is ignored. For example, an object with
    ''' Carta_Porte 1234 and Serie "A" sends exactly those two values, and what it matches is up to
    ''' the procedure.
    ''' </summary>
    Public Sub Registar_Cartas_Porte_Erro_Faturacao_Verificado(ByVal umaCarta_Porte As Classes.clsCarta_Porte_Erro_Faturacao)

        Using dbcmd As System.Data.Common.DbCommand = DALConn.DefaultDB.GetStoredProcCommand("Registar_Cartas_Porte_Erro_Faturacao_Verificado")

            ' The number is typed as Int32, so Carta_Porte must hold a value that fits a 32-bit
            ' integer when the command runs.
            DALConn.DefaultDB.AddInParameter(dbcmd, "Carta_Porte", DbType.Int32, umaCarta_Porte.Carta_Porte)
            DALConn.DefaultDB.AddInParameter(dbcmd, "Serie", DbType.String, umaCarta_Porte.Serie)

            ' ExecuteScalar runs the procedure and its result is thrown away, so the caller gets
            ' no count of affected rows. No transaction is opened here, and errors surface as
            ' exceptions.
            DALConn.DefaultDB.ExecuteScalar(dbcmd)

        End Using

    End Sub

End Class
