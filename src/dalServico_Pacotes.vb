' Maps Servico/Pacotes pairs between clsServico_Pacotes objects and stored procedures run through
' the defaultDB inherited from dalBase. Callers get the shared instance from GetInstance, then
' write with Inserir, Alterar or Eliminar and read with Lista or Ficha. Each command and reader
' sits in a Using block, so it is disposed even when execution throws. Readers copy each row into
' a new object and turn database NULL into Nothing.
Imports Classes
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat

Public Class dalServico_Pacotes
    Inherits dalBase

    ''' <summary>
    ''' Stays Nothing until the first GetInstance call creates the instance.
    ''' </summary>
    Private Shared MinhaInstancia As dalServico_Pacotes

    Public Shared Function GetInstance() As dalServico_Pacotes
        ' Created on the first call; every later call returns the same object.
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalServico_Pacotes
        Return MinhaInstancia
    End Function
#Region "Metodos"
    Public Sub Inserir(ByVal umServico_Pacote As clsServico_Pacotes)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Servico_Pacote")

            ' An empty or Nothing string is bound as DBNull.Value. For example, Servico = ""
            ' reaches the procedure as NULL, not as an empty string.
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Servico), DBNull.Value, umServico_Pacote.Servico))
            defaultDB.AddInParameter(cmd, "Pacotes", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Pacotes), DBNull.Value, umServico_Pacote.Pacotes))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Eliminar(ByVal Servico As String, ByVal Pacotes As String)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Servico_Pacote")

            ' Unlike Inserir and Alterar, both values are bound exactly as given, with no
            ' empty-to-NULL conversion.
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(cmd, "Pacotes", DbType.String, Pacotes)

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Alterar(ByVal umServico_Pacote As clsServico_Pacotes)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Servico_Pacote")

            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Servico), DBNull.Value, umServico_Pacote.Servico))
            defaultDB.AddInParameter(cmd, "Pacotes", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Pacotes), DBNull.Value, umServico_Pacote.Pacotes))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Function Lista() As List(Of clsServico_Pacotes)

        Dim ListaServico_Pacotes As New List(Of clsServico_Pacotes)

        ' This overload runs the procedure by name and sends no parameters.
        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Servico_Pacotes")

            If Not dr Is Nothing Then

                While dr.Read()

                    Dim umServico_Pacote As New clsServico_Pacotes

                    ' IIf evaluates both branches and returns Object. A NULL column yields
                    ' Nothing; any other value is converted to the property's type on assignment.
                    umServico_Pacote.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    umServico_Pacote.Pacotes = IIf(dr("Pacotes") Is DBNull.Value, Nothing, dr("Pacotes"))

                    ListaServico_Pacotes.Add(umServico_Pacote)

                End While

            End If

        End Using

        ' Never Nothing: with no rows, or a Nothing reader, the list comes back empty.
        Return ListaServico_Pacotes

    End Function

    Public Function Ficha(ByVal Servico As String, ByVal Pacotes As String) As clsServico_Pacotes

        Dim umServico_Pacote As clsServico_Pacotes = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Servico_Pacote")

            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(cmd, "Pacotes", DbType.String, Pacotes)

            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)

                If (Not dr Is Nothing) Then
                    ' Only the first row is mapped; any further rows are ignored.
                    If dr.Read Then

                        umServico_Pacote = New clsServico_Pacotes

                        umServico_Pacote.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        umServico_Pacote.Pacotes = IIf(dr("Pacotes") Is DBNull.Value, Nothing, dr("Pacotes"))

                    End If
                End If

            End Using

        End Using

        ' Nothing when the procedure returned no row for the given pair.
        Return umServico_Pacote

    End Function
#End Region

End Class
