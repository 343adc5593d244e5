' Runs three stored procedures against the database. The first uses the base class's defaultDB to
' list identifiers for a date. The second opens its own SqlClient connection to update one
' record's notes and flags. The third sends a list of identifiers as one XML string and returns
' the identifiers the procedure gives back. Each method opens and disposes its own command and
' connection, so they can be called in any order.
Imports System.Data.SqlClient
Imports DAL.DALConn
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common


Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "Funções Públicas"


    Public Function Cartas_Porte_Faturar(ByVal Dia As Date) As List(Of String)

        Dim lista As New List(Of String)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Ver_Cartas_Porte_Por_Faturar")
            defaultDB.AddInParameter(cmd, "Dia", DbType.Date, Dia)
            ' Only the first column of the first result table is read, and each value becomes one
            ' list entry.
            For Each row As DataRow In defaultDB.ExecuteDataSet(cmd).Tables(0).Rows
                lista.Add(row(0))
            Next
        End Using

        Return lista

    End Function
    Public Sub AlterarObservacoes(ByVal CartaPorte As String, ByVal Observacoes As String, ByVal ErroFaturacao As Boolean, ByVal AcompanhamentoManual As Boolean, ByVal ServicoFaturacao As String, ByVal Operador As String)
        Using connection As New SqlClient.SqlConnection(DALConn.StringCnn)
            connection.Open()
            Using command As SqlClient.SqlCommand = New SqlClient.SqlCommand("AlterarCartaPorteObservacoes", connection)
                command.CommandType = CommandType.StoredProcedure
                ' CartaPorte must be GUID text; otherwise the Guid constructor throws
                ' FormatException and the procedure never runs.
                command.Parameters.AddWithValue("@CartaPorte", New System.Guid(CartaPorte))
                command.Parameters.AddWithValue("@Observacoes", Observacoes)
                command.Parameters.AddWithValue("@ErroFaturacao", ErroFaturacao)
                command.Parameters.AddWithValue("@AcompanhamentoManual", AcompanhamentoManual)
                command.Parameters.AddWithValue("@ServicoFaturacao", NullValueDB(ServicoFaturacao))
                command.Parameters.AddWithValue("@Operador", Operador)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function verCartasPorteAnulasFaturacao(ByVal CartasPorte As List(Of String)) As List(Of String)

        Dim lista As New List(Of String)
        Using dt As New DataTable
            Using connection As New SqlClient.SqlConnection(DALConn.StringCnn)
                connection.Open()
                Using command As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("verCartasPorteAnulasFaturacao", connection)
                    command.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Wraps each identifier in CARTAPORTE tags: {"a","b"} gives
                    ' <CARTASPORTE><CARTAPORTE>a</CARTAPORTE><CARTAPORTE>b</CARTAPORTE></CARTASPORTE>,
                    ' while an empty list gives one empty CARTAPORTE element.
                    command.SelectCommand.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" & String.Join("</CARTAPORTE><CARTAPORTE>", CartasPorte.ToArray) & "</CARTAPORTE></CARTASPORTE>")
                    command.Fill(dt)
                End Using
                connection.Close()
            End Using

            If dt IsNot Nothing Then
                ' Each row's CartaPorte value is cast to a Char array and rebuilt as a String,
                ' keeping the row order.
                lista = (From x In dt.Rows Select New String(CType(x("CartaPorte"), Char()))).ToList
            End If

        End Using


        Return lista
    End Function

#End Region


End Class
