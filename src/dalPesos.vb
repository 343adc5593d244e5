' Reads and writes weight entries identified by service, package and weight value, all through
' stored procedures on the inherited defaultDB. GetInstance hands out one shared instance, which
' keeps no cached data, so every read goes to the database. Inserir, Alterar and Eliminar send
' empty service or package text as DBNull, while Ficha passes those values exactly as given. Lista
' reads every row; Ficha reads at most one.
Imports Classes
Imports System.Data
Imports System.Data.Common
Imports VistaDB.Provider
Imports Microsoft.Practices

Public Class dalPesos
    Inherits dalBase

    ''' <summary>
    ''' Shared per process. It only carries the inherited database access and no data of its own.
    ''' </summary>
    Private Shared MinhaInstancia As dalPesos

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards.
    ''' </summary>
    Public Shared Function GetInstance() As dalPesos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPesos
        End If
        Return MinhaInstancia
    End Function
    Public Sub Inserir(ByVal umPeso As clsPesos)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Peso")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umPeso.Servico) = True, umPeso.Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(umPeso.Pacote) = True, umPeso.Pacote, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, umPeso.Peso)
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
    ''' <summary>
    ''' The three values together identify the row to delete. The weight is always sent as a
    ''' decimal, so a zero weight still goes through as 0.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Pacote As String, ByVal Peso As Decimal)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Peso")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico) = True, Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(Pacote) = True, Pacote, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the same three fields as Inserir; which row is changed is decided inside Alterar_Peso.
    ''' </summary>
    Public Sub Alterar(ByVal umPeso As clsPesos)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Peso")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umPeso.Servico) = True, umPeso.Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(umPeso.Pacote) = True, umPeso.Pacote, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, umPeso.Peso)

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Function Lista() As List(Of clsPesos)
        Dim ListaPesos As New List(Of clsPesos)
        ' Runs ver_Pesos by name with no parameters. A new list is built on each call, so it is
        ' empty rather than Nothing when no rows come back.
        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Pesos")
            If Not dr Is Nothing Then
                Do While dr.Read()
                    Dim umPeso As New clsPesos
                    umPeso.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    umPeso.Pacote = IIf(dr("Pacote") Is DBNull.Value, Nothing, dr("Pacote"))
                    umPeso.Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                    ListaPesos.Add(umPeso)
                Loop
            End If
        End Using
        Return ListaPesos
    End Function

    ''' <summary>
    ''' Unlike Eliminar, service and package skip the empty-to-DBNull rule, so an empty string is
    ''' sent as is. Returns Nothing when no row matches.
    ''' </summary>
    Public Function Ficha(ByVal Servico As String, ByVal Pacote As String, ByVal Peso As Decimal) As clsPesos
        Dim umPeso As clsPesos = Nothing
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Peso")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, Pacote)
            defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)

            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing Then
                    ' Only the first row is used, even if the procedure returns more.
                    If dr.Read() Then
                        umPeso = New clsPesos()
                        umPeso.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        umPeso.Pacote = IIf(dr("Pacote") Is DBNull.Value, Nothing, dr("Pacote"))
                        umPeso.Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                    End If
                End If
            End Using
        End Using
        Return umPeso
    End Function

End Class
