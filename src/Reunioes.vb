' Handles data access for meetings: saving and deleting a meeting, loading one by its Guid,
' listing entities by optional type, the lists of meeting types and methods, and calendar data per
' Comercial. Saving and deleting run in a transaction on a connection opened for that call. Every
' read fills a DataTable and maps it after the connection block has ended. Several list methods
' return Nothing instead of an empty list when the procedure returns no rows, so callers must
' check for Nothing.
Imports System.Data.SqlClient
Imports Classes

Public Class Reunioes
    Inherits dalBase

    Private Shared MinhaInstancia As Reunioes

#Region " Instance & Dispose "

    ''' <summary>
    ''' Creates the shared instance lazily and returns the same one each time.
    ''' </summary>
    Public Shared Function GetInstance() As Reunioes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Reunioes()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub


#End Region

    ''' <summary>
    ''' The meeting is serialized into one parameter, and the scalar the procedure returns is
    ''' assigned to umaReuniao.Reuniao before Commit. An exception leaves the transaction
    ''' uncommitted, so its disposal rolls it back.
    ''' </summary>
    Public Sub Gravar(ByVal umaReuniao As Classes.Reuniao)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("GravarReuniao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umaReuniao", Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of Classes.Reuniao)(umaReuniao))
                    umaReuniao.Reuniao = cmd.ExecuteScalar
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by Guid inside a transaction that is committed only after the command succeeds.
    ''' </summary>
    Public Sub Eliminar(Reuniao As Guid)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("eliminarReuniao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Reuniao", Reuniao)
                    cmd.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Loads one meeting through getReuniao. When DALConn.getFicha produces an object, it is marked
    ''' with Novo = False as an existing record; Nothing is returned as is.
    ''' </summary>
    Public Function Ficha(ByVal Reuniao As Guid) As Classes.Reuniao
        Ficha = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getReuniao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Reuniao", Reuniao)
                    da.Fill(dt)
                End Using
            End Using

            Ficha = DALConn.getFicha(Of Classes.Reuniao)(dt)
            If Ficha IsNot Nothing Then Ficha.Novo = False
        End Using
    End Function

    ''' <summary>
    ''' Tipo may be Nothing, since its type is nullable, and it is passed through
    ''' DALConn.NullValueDB. The list DALConn.getLista builds from getEntidades is returned
    ''' unchanged.
    ''' </summary>
    Public Function Lista(ByVal Tipo As Nullable(Of Classes.TiposEntidade)) As List(Of Classes.Entidade)
        Dim Result As List(Of Classes.Entidade) = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getEntidades", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", DALConn.NullValueDB(Tipo))
                    da.Fill(dt)
                End Using
            End Using

            Result = DALConn.getLista(Of Classes.Entidade)(dt)
        End Using

        Return Result

    End Function

#Region "Configurações Reuniões/ Tipos e Metodos"



    Public Function TiposReuniao() As List(Of String)
        Dim Result As List(Of String) = Nothing

        Using dt = New DataTable

            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTiposReuniao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Each Tipo value is converted to a Char array and turned into a new String. With
                ' no rows, Result stays Nothing rather than becoming an empty list.
                Result = (From x In dt.Rows Select New String(CType(x("Tipo"), Char()))).ToList
            End If
        End Using

        Return Result
    End Function

    Public Function MetodosReuniao() As List(Of String)
        Dim Result As List(Of String) = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getMetodosReuniao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Uses the same mapping as TiposReuniao, applied to the Metodo column, and also
                ' returns Nothing when there are no rows.
                Result = (From x In dt.Rows Select New String(CType(x("Metodo"), Char()))).ToList
            End If
        End Using

        Return Result
    End Function


#End Region

#Region "Calendario"

    ''' <summary>
    ''' Returns one DiaReunioes per row, built from its Dia and Reunioes columns, for the given
    ''' Comercial. Returns Nothing when the procedure gives no rows.
    ''' </summary>
    Public Function getComercialDiasReuniao(Comercial As Guid) As List(Of DiaReunioes)
        Dim Result As List(Of DiaReunioes) = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getComercialDiasReuniao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Comercial", Comercial)
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Rows are late-bound Objects here, so the column values are converted to the
                ' property types at run time.
                Result = (From x In dt.Rows Select New DiaReunioes With {.Dia = x.Item("Dia"), .Reunioes = x.Item("Reunioes")}).ToList
            End If
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Lists the Reuniao records for one Comercial on the given Dia. The result is whatever
    ''' DALConn.getLista returns, without the row-count check used by getComercialDiasReuniao.
    ''' </summary>
    Public Function getComercialDiaReunioes(Comercial As Guid, Dia As Date) As List(Of Reuniao)
        Dim Result As List(Of Reuniao)
        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getComercialDiaReunioes", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Comercial", Comercial)
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.Fill(dt)
                End Using
            End Using

            Result = DALConn.getLista(Of Reuniao)(dt)
        End Using

        Return Result
    End Function


#End Region

End Class
