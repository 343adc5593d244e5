' Returns the client in a shared list whose username matches, or builds one from a data row's
' columns and adds it, so repeated rows for one client share a single entry.
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "Funções Privadas"

    Private Function Pesquisa_Cliente_Lista(ByRef Lista As List(Of Classes.clsCliente_Cartas_Porte), ByVal username As String, ByRef Linha As DataRow) As Classes.clsCliente_Cartas_Porte
        ' Linear scan that returns the first entry whose Username equals the given value, so
        ' duplicates added elsewhere are never reached.
        For Each o In Lista
            If o.Username = username Then
                Return o
            End If
        Next

        Dim x As New Classes.clsCliente_Cartas_Porte

        Lista.Add(x)

        ' Each DBNull column becomes Nothing in the new client.
        x.Username = IIf(Linha.Item("Username") Is DBNull.Value, Nothing, Linha.Item("Username"))
        x.Nome = IIf(Linha.Item("Nome") Is DBNull.Value, Nothing, Linha.Item("Nome"))
        x.Morada = IIf(Linha.Item("Morada") Is DBNull.Value, Nothing, Linha.Item("Morada"))
        x.CP = IIf(Linha.Item("Codigo_Postal") Is DBNull.Value, Nothing, Linha.Item("Codigo_Postal"))
        x.Cidade = IIf(Linha.Item("Localidade") Is DBNull.Value, Nothing, Linha.Item("Localidade"))
        x.Pais = IIf(Linha.Item("Pais") Is DBNull.Value, Nothing, Linha.Item("Pais"))
        x.Telefone = IIf(Linha.Item("Telefone") Is DBNull.Value, Nothing, Linha.Item("Telefone"))
        x.Email = IIf(Linha.Item("Email") Is DBNull.Value, Nothing, Linha.Item("Email"))
        x.Contacto = IIf(Linha.Item("Contacto") Is DBNull.Value, Nothing, Linha.Item("Contacto"))
        ' Unlike the other columns, a missing Filial becomes an empty string rather than Nothing.
        x.Filial = IIf(Linha.Item("Filial") Is DBNull.Value, "", Linha.Item("Filial"))

        Return x

    End Function

#End Region

End Class
