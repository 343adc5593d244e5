' Reads and writes company–service records: inserts, updates and deletes call stored procedures
' through the inherited defaultDB, Lista opens its own SqlConnection from StringCnn and maps a
' filled DataTable through getLista, and Ficha reads a single row into a clsEmpresa_Servicos.
' GetInstance hands out one shared object, though the public constructor still allows separate
' instances. The write methods send empty or Nothing strings as DBNull, while the read methods
' pass their keys unchanged.
Imports Classes
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Public Class dalEmpresa_Servicos
    Inherits dalBase

    ''' <summary>
    ''' Once GetInstance creates it, this instance is kept and reused for the life of the process.
    ''' </summary>
    Private Shared MinhaInstancia As dalEmpresa_Servicos

    Public Sub New()
    End Sub

    Public Shared Function GetInstance() As dalEmpresa_Servicos
        ' Only the first call creates the object; every later call returns that same reference.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalEmpresa_Servicos()
        End If
        Return MinhaInstancia
    End Function
    Public Sub Inserir(umEmpresa_Servico As clsEmpresa_Servicos)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Empresa_Servico")
            ' An empty or Nothing string is sent as DBNull, so the procedure receives SQL NULL
            ' rather than ''; for example, Nome = "" arrives as NULL.
            defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa_Servico.Empresa), umEmpresa_Servico.Empresa, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa_Servico.Servico), umEmpresa_Servico.Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa_Servico.Nome), umEmpresa_Servico.Nome, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
    Public Sub Eliminar(ByVal Empresa As String, ByVal Servico As String)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Empresa_Servico")
            ' The keys use the same empty-to-DBNull rule as Inserir.
            defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(Not String.IsNullOrEmpty(Empresa), Empresa, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico), Servico, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
    Public Sub Alterar(umEmpresa_Servico As clsEmpresa_Servicos)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Empresa_Servico")
            ' Empresa and Servico are sent alongside Nome under the same DBNull rule.
            defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa_Servico.Empresa), umEmpresa_Servico.Empresa, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa_Servico.Servico), umEmpresa_Servico.Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa_Servico.Nome), umEmpresa_Servico.Nome, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
    Public Function Lista(Empresa As String) As List(Of clsEmpresa_Servicos)
        Dim vListaEmpresa_Servicos As List(Of clsEmpresa_Servicos)
        Using Tabela As New DataTable
            ' This uses a separate SqlClient connection built from StringCnn, not defaultDB, and
            ' it is closed before the rows are mapped.
            Using connection As New SqlClient.SqlConnection(StringCnn)
                connection.Open()
                Using da As New SqlClient.SqlDataAdapter("ver_Empresa_Servicos", connection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Empresa is passed as given; unlike the write methods, an empty string is not
                    ' converted to DBNull.
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    da.Fill(Tabela)
                End Using
            End Using
            ' Mapping runs inside the DataTable's Using block, so the rows are read before the
            ' table is disposed.
            vListaEmpresa_Servicos = getLista(Of clsEmpresa_Servicos)(Tabela)
        End Using
        Lista = vListaEmpresa_Servicos
    End Function
    Public Function Ficha(ByVal Empresa As String, ByVal Servico As String) As clsEmpresa_Servicos
        Dim vEmpresa_Servico As clsEmpresa_Servicos = Nothing
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Empresa_Servico")
            defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            Using Reader As IDataReader = defaultDB.ExecuteReader(cmd)
                If Reader IsNot Nothing Then
                    ' Only the first row is read; when the procedure returns no rows, Ficha
                    ' returns Nothing.
                    If Reader.Read Then
                        vEmpresa_Servico = New clsEmpresa_Servicos
                        ' A DBNull column becomes Nothing, and IIf reads the column twice because
                        ' it evaluates both branches.
                        vEmpresa_Servico.Empresa = IIf(Reader("Empresa") Is DBNull.Value, Nothing, Reader("Empresa"))
                        vEmpresa_Servico.Servico = IIf(Reader("Servico") Is DBNull.Value, Nothing, Reader("Servico"))
                        vEmpresa_Servico.Nome = IIf(Reader("Nome") Is DBNull.Value, Nothing, Reader("Nome"))
                    End If
                End If
            End Using
        End Using

        Ficha = vEmpresa_Servico
    End Function

End Class
