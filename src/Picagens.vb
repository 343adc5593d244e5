' Passes scan records and barcodes to SQL Server stored procedures and maps the returned rows back
' to lists. Each public method serializes its list into a single text parameter, fills a DataTable
' over a connection opened and closed within the call, then converts the rows. The class keeps one
' shared instance, created on the first GetInstance call.
Imports Classes
Imports System.Data.SqlClient
Imports Transportes.[Global].Common.TextFormat
Public Class Picagens
    Inherits dalBase
    Shared MinhaInstancia As Picagens

    ''' <summary>
    ''' Later calls return the instance stored in the shared field.
    ''' </summary>
    Public Shared Function GetInstance() As Picagens
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Picagens()
        End If

        Return MinhaInstancia
    End Function


    Public Function Inserir(Lista As List(Of Picagem)) As List(Of ErroPicagem)
        If Not Lista Is Nothing Then
            ' Records whose barcode starts with "[)>" are dropped before sending; a Nothing list
            ' is passed on unfiltered.
            Lista = (From x In Lista Where Not x.Barcode.StartsWith("[)>")).ToList
        End If
        Using dtTbl As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.open()
                Using adt As New SqlDataAdapter("RegistarPicagensPDA", cnn)
                    adt.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The whole list travels as one serialized parameter, so the procedure
                    ' receives every record in a single call.
                    adt.SelectCommand.Parameters.AddWithValue("@Picagens", TextFormatHelper.SerializeObject(Of List(Of Picagem))(Lista))
                    adt.Fill(dtTbl)
                End Using
                cnn.Close()
            End Using
            Return getLista(Of ErroPicagem)(dtTbl, "")
        End Using
    End Function

    Public Function VerificarBarCodePicagem(Lista As List(Of String), DataInicio As DateTime, DataFim As DateTime) As List(Of String)
        Using dtTbl As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.open()
                Using adt As New SqlDataAdapter("VerificarBarCodePicagem", cnn)
                    adt.SelectCommand.CommandType = CommandType.StoredProcedure
                    adt.SelectCommand.Parameters.AddWithValue("@BarCodes", TextFormatHelper.SerializeObject(Of List(Of String))(Lista))
                    adt.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                    adt.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
                    adt.Fill(dtTbl)
                End Using
                cnn.Close()
            End Using
            ' Each row's first column must convert to a Char array, which becomes one returned
            ' string.
            Return dtTbl?.Rows.Cast(Of Object).[Select](Function(x) New String(CType(x(0), Char()))).ToList()
        End Using
    End Function

End Class
