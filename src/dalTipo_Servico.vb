' Moves Tipo/Descricao records between clsTipo_Servico objects and stored procedures through the
' inherited defaultDB. It uses a shared instance with separate write and read methods. Lista and
' Lista_2 both call the ver_Tipos_Servico procedure. Lista maps each row into an object, while
' Lista_2 returns the raw first result table for callers that work with a DataTable. Ficha and
' Eliminar take the key as a single Char.
Imports Classes
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat

Public Class dalTipo_Servico
    Inherits dalBase

    Private Shared MinhaInstancia As dalTipo_Servico

    Public Shared Function GetInstance() As dalTipo_Servico
        ' The first call creates the instance; every later call returns it.
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalTipo_Servico
        Return MinhaInstancia
    End Function
#Region "Metodos"
    Public Sub Inserir(ByVal umTipo_Servico As clsTipo_Servico)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Tipo_Servico")

            ' Empty or Nothing values go to the procedure as NULL. For example, a Descricao of ""
            ' is stored as NULL rather than as an empty string.
            defaultDB.AddInParameter(cmd, "Tipo", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Tipo), DBNull.Value, umTipo_Servico.Tipo))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Descricao), DBNull.Value, umTipo_Servico.Descricao))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Eliminar(ByVal Tipo As Char)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Tipo_Servico")

            ' The Char key is bound with DbType.String, so Tipo "A" arrives as a one-character
            ' string. No NULL mapping applies here.
            defaultDB.AddInParameter(cmd, "Tipo", DbType.String, Tipo)

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Alterar(ByVal umTipo_Servico As clsTipo_Servico)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Tipo_Servico")

            ' Same NULL mapping as Inserir, including the key Tipo.
            defaultDB.AddInParameter(cmd, "Tipo", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Tipo), DBNull.Value, umTipo_Servico.Tipo))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Descricao), DBNull.Value, umTipo_Servico.Descricao))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Function Lista() As List(Of clsTipo_Servico)

        Dim ListaTipo_Servicos As New List(Of clsTipo_Servico)

        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Tipos_Servico")

            If Not dr Is Nothing Then

                While dr.Read()

                    Dim umTipo_Servico As New clsTipo_Servico

                    ' A NULL column becomes Nothing. Any other value is converted from the Object
                    ' returned by IIf to the property's type on assignment.
                    umTipo_Servico.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    umTipo_Servico.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))

                    ListaTipo_Servicos.Add(umTipo_Servico)

                End While

            End If

        End Using

        ' Returns an empty list, never Nothing, when there are no rows.
        Return ListaTipo_Servicos

    End Function

    Public Function Lista_2() As DataTable

        Dim dtTipo_Servicos As DataTable = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipos_Servico")

            Using ds As DataSet = defaultDB.ExecuteDataSet(cmd)

                If Not ds Is Nothing Then
                    ' Returns Nothing when the call yields no DataSet or a DataSet with zero
                    ' tables. Otherwise only the first table is kept.
                    If ds.Tables.Count > 0 Then
                        dtTipo_Servicos = ds.Tables(0)
                    End If
                End If

            End Using

        End Using

        Return dtTipo_Servicos

    End Function

    Public Function Ficha(ByVal Tipo As Char) As clsTipo_Servico

        Dim umTipo_Servico As clsTipo_Servico = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipo_Servico")

            defaultDB.AddInParameter(cmd, "Tipo", DbType.String, Tipo)

            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)

                If (Not dr Is Nothing) Then
                    ' Only the first matching row is mapped; Nothing is returned when no row
                    ' exists.
                    If dr.Read Then

                        umTipo_Servico = New clsTipo_Servico

                        umTipo_Servico.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                        umTipo_Servico.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))

                    End If
                End If

            End Using

        End Using

        Return umTipo_Servico

    End Function
#End Region

End Class
