' Maps Pacote/Descricao/Codigo_UPS records between clsTipos_Pacote objects and stored procedures
' run through the inherited defaultDB. GetInstance returns a shared instance. Inserir and Alterar
' bind all three fields, while Eliminar and Ficha work on a single Pacote string key. Lista and
' Lista_2 both read the ver_Tipos_Pacotes procedure: Lista returns typed objects, and Lista_2
' returns the first result table as a DataTable. Each command, reader and DataSet is disposed by
' its Using block, even when execution throws.
Imports Classes
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat

Public Class dalTipos_Pacote
    Inherits dalBase

    Private Shared MinhaInstancia As dalTipos_Pacote

    Public Shared Function GetInstance() As dalTipos_Pacote
        ' Created on the first call; every later call returns the same instance.
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalTipos_Pacote
        Return MinhaInstancia
    End Function
#Region "Metodos"
    Public Sub Inserir(ByVal umTipo_Pacote As clsTipos_Pacote)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Tipos_Pacote")

            ' Each field is checked separately. For example, Pacote "X" with an empty Codigo_UPS
            ' sends "X" and NULL.
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Pacote), DBNull.Value, umTipo_Pacote.Pacote))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Descricao), DBNull.Value, umTipo_Pacote.Descricao))
            defaultDB.AddInParameter(cmd, "Codigo_UPS", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Codigo_UPS), DBNull.Value, umTipo_Pacote.Codigo_UPS))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Eliminar(ByVal Pacote As String)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Tipos_Pacote")

            ' Pacote is bound exactly as passed. Unlike Inserir, Nothing or "" is not converted to
            ' DBNull here.
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, Pacote)

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Alterar(ByVal umTipo_Pacote As clsTipos_Pacote)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Tipos_Pacote")

            ' Same NULL mapping as Inserir, and it covers Pacote too, so an empty key reaches the
            ' procedure as NULL.
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Pacote), DBNull.Value, umTipo_Pacote.Pacote))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Descricao), DBNull.Value, umTipo_Pacote.Descricao))
            defaultDB.AddInParameter(cmd, "Codigo_UPS", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Codigo_UPS), DBNull.Value, umTipo_Pacote.Codigo_UPS))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Function Lista() As List(Of clsTipos_Pacote)

        Dim ListaTipos_Pacotes As New List(Of clsTipos_Pacote)

        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Tipos_Pacotes")

            If Not dr Is Nothing Then

                While dr.Read()

                    Dim umTipo_Pacote As New clsTipos_Pacote

                    ' Each of the three columns maps NULL to Nothing. Other values are converted
                    ' from Object on assignment.
                    umTipo_Pacote.Pacote = IIf(dr("Pacote") Is DBNull.Value, Nothing, dr("Pacote"))
                    umTipo_Pacote.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                    umTipo_Pacote.Codigo_UPS = IIf(dr("Codigo_UPS") Is DBNull.Value, Nothing, dr("Codigo_UPS"))

                    ListaTipos_Pacotes.Add(umTipo_Pacote)

                End While

            End If

        End Using

        ' Empty, never Nothing, when there are no rows or the reader is Nothing.
        Return ListaTipos_Pacotes

    End Function

    Public Function Lista_2() As DataTable

        Dim dtTipos_Pacotes As DataTable = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipos_Pacotes")

            Using ds As DataSet = defaultDB.ExecuteDataSet(cmd)

                If Not ds Is Nothing Then
                    ' Nothing is returned for a missing DataSet or one with zero tables. Any
                    ' tables beyond the first are not returned.
                    If ds.Tables.Count > 0 Then
                        dtTipos_Pacotes = ds.Tables(0)
                    End If
                End If

            End Using

        End Using

        Return dtTipos_Pacotes

    End Function

    Public Function Ficha(ByVal Pacote As String) As clsTipos_Pacote

        Dim umTipo_Pacote As clsTipos_Pacote = Nothing

        ' The single-row read uses ver_Tipo_Pacote, a different procedure from the list's
        ' ver_Tipos_Pacotes.
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipo_Pacote")

            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, Pacote)

            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)

                If (Not dr Is Nothing) Then
                    ' Only the first row is used; the result stays Nothing when no row matches.
                    If dr.Read Then

                        umTipo_Pacote = New clsTipos_Pacote

                        umTipo_Pacote.Pacote = IIf(dr("Pacote") Is DBNull.Value, Nothing, dr("Pacote"))
                        umTipo_Pacote.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                        umTipo_Pacote.Codigo_UPS = IIf(dr("Codigo_UPS") Is DBNull.Value, Nothing, dr("Codigo_UPS"))

                    End If
                End If

            End Using

        End Using

        ' Callers must check for Nothing before reading Descricao or Codigo_UPS.
        Return umTipo_Pacote

    End Function
#End Region
End Class
