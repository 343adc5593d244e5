' Maps TipoDestinatario/Descricao records between clsTiposDestinatario objects and stored
' procedures executed through the inherited defaultDB. GetInstance supplies the shared instance.
' Inserir and Alterar send both fields and turn empty strings into NULL. Eliminar and Ficha select
' one record by a Char key, and Lista returns every row. Lista and Ficha call the same
' ver_TiposDestinatario procedure: Lista with no parameters, Ficha with the key bound.
Imports Classes
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat

Public Class dalTiposDestinatario
    Inherits dalBase

    Private Shared MinhaInstancia As dalTiposDestinatario

    Public Shared Function GetInstance() As dalTiposDestinatario
        ' Creates the shared instance on the first call; later calls reuse it.
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalTiposDestinatario
        Return MinhaInstancia
    End Function
#Region "Metodos"
    Public Sub Inserir(ByVal umTiposDestinatario As clsTiposDestinatario)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_TiposDestinatario")

            ' String.IsNullOrEmpty sends both Nothing and "" as DBNull.Value, so neither field
            ' reaches the procedure as an empty string through this path.
            defaultDB.AddInParameter(cmd, "TipoDestinatario", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.TipoDestinatario), DBNull.Value, umTiposDestinatario.TipoDestinatario))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.Descricao), DBNull.Value, umTiposDestinatario.Descricao))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Eliminar(ByVal TipoDestinatario As Char)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_TiposDestinatario")

            ' The Char is bound as a one-character DbType.String, and no NULL mapping applies.
            defaultDB.AddInParameter(cmd, "TipoDestinatario", DbType.String, TipoDestinatario)

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Sub Alterar(ByVal umTiposDestinatario As clsTiposDestinatario)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_TiposDestinatario")

            defaultDB.AddInParameter(cmd, "TipoDestinatario", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.TipoDestinatario), DBNull.Value, umTiposDestinatario.TipoDestinatario))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.Descricao), DBNull.Value, umTiposDestinatario.Descricao))

            defaultDB.ExecuteNonQuery(cmd)

        End Using

    End Sub


    Public Function Lista() As List(Of clsTiposDestinatario)

        Dim ListaTiposDestinatario As New List(Of clsTiposDestinatario)

        ' This reader overload takes only the procedure name, so no parameters are sent.
        Using dr As IDataReader = defaultDB.ExecuteReader("ver_TiposDestinatario")

            If Not dr Is Nothing Then

                While dr.Read()

                    Dim umTiposDestinatario As New clsTiposDestinatario

                    ' Both columns pass through IIf. NULL becomes Nothing, and other values are
                    ' converted from Object to the property type.
                    umTiposDestinatario.TipoDestinatario = IIf(dr("TipoDestinatario") Is DBNull.Value, Nothing, dr("TipoDestinatario"))
                    umTiposDestinatario.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))

                    ListaTiposDestinatario.Add(umTiposDestinatario)

                End While

            End If

        End Using

        ' An empty list rather than Nothing when the procedure returns no rows.
        Return ListaTiposDestinatario

    End Function

    Public Function Ficha(ByVal TipoDestinatario As Char) As clsTiposDestinatario

        Dim umTiposDestinatario As clsTiposDestinatario = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_TiposDestinatario")

            ' Binding this parameter is what separates this call from Lista, which runs the same
            ' procedure without it.
            defaultDB.AddInParameter(cmd, "TipoDestinatario", DbType.String, TipoDestinatario)

            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)

                If (Not dr Is Nothing) Then
                    ' Only the first row is mapped. With no row, Nothing is returned to the
                    ' caller.
                    If dr.Read Then

                        umTiposDestinatario = New clsTiposDestinatario

                        umTiposDestinatario.TipoDestinatario = IIf(dr("TipoDestinatario") Is DBNull.Value, Nothing, dr("TipoDestinatario"))
                        umTiposDestinatario.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))

                    End If
                End If

            End Using

        End Using

        Return umTiposDestinatario

    End Function
#End Region

End Class
