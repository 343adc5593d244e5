' Reads and writes country records. Single-row changes and lookups run as stored procedures
' through the inherited defaultDB, while list queries open their own SqlConnection from StringCnn
' and fill a DataTable. GetInstance hands out one shared instance that holds two in-memory lists:
' all countries and the UE list. Each list is reloaded from the database at most once per 30
' minutes and otherwise returned as is. Services per country, countries available for a service,
' and states are read fresh on every call; the last two are turned into typed lists by
' DALConn.getLista.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports VistaDB.Provider
Public Class dalPaises
    Inherits dalBase

    ''' <summary>
    ''' Cached results of Lista and ListaUE. Each list has its own timestamp, so refreshing one
    ''' leaves the other untouched.
    ''' </summary>
    Dim ListaPaises As List(Of clsPaises)
    Dim ListaPaisesUE As List(Of clsPaises)
    ''' <summary>
    ''' Time of the last successful fill. It stays at the Date default until the first load, so the
    ''' 30-minute check is true on the very first call.
    ''' </summary>
    Dim DataUpdate As Date
    Dim DataUpdateUE As Date

    ''' <summary>
    ''' Shared per process, so every GetInstance caller works with this object and therefore with
    ''' the same cached lists.
    ''' </summary>
    Private Shared MinhaInstancia As dalPaises

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards. New is still
    ''' public, so an instance built directly gets its own empty caches.
    ''' </summary>
    Public Shared Function GetInstance() As dalPaises
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPaises()
        End If
        Return MinhaInstancia
    End Function
    Public Sub Inserir(ByVal umPais As clsPaises)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Pais")
            ' An empty or missing code or name is sent as DBNull rather than an empty string. The
            ' flags and Regra_Iva are passed through unchanged.
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umPais.Pais) = True, umPais.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umPais.Nome) = True, umPais.Nome, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Factura", DbType.Boolean, umPais.Factura)
            defaultDB.AddInParameter(cmd, "Guia", DbType.Boolean, umPais.Guia)
            defaultDB.AddInParameter(cmd, "Regra_Iva", DbType.String, umPais.Regra_Iva)
            defaultDB.AddInParameter(cmd, "UE", DbType.Boolean, umPais.UE)
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub
    Public Sub Eliminar(ByVal Pais As String)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Pais")
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, Pais)
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the same parameter set as Inserir, with the same empty-to-DBNull rule for Pais and
    ''' Nome.
    ''' </summary>
    Public Sub Alterar(ByVal umPais As clsPaises)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Pais")

            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umPais.Pais) = True, umPais.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umPais.Nome) = True, umPais.Nome, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Factura", DbType.Boolean, umPais.Factura)
            defaultDB.AddInParameter(cmd, "Guia", DbType.Boolean, umPais.Guia)
            defaultDB.AddInParameter(cmd, "Regra_Iva", DbType.String, umPais.Regra_Iva)
            defaultDB.AddInParameter(cmd, "UE", DbType.Boolean, umPais.UE)

            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub
    Public Function Lista() As List(Of clsPaises)
        If ListaPaises Is Nothing Then
            ListaPaises = New List(Of clsPaises)
        End If

        ' For example, if the list was filled at 10:00, calls until 10:30 return the cached list,
        ' and the first call after 10:30 clears and reloads it. Callers hold this same list
        ' object, so a refresh also changes lists they already received.
        If DataUpdate.AddMinutes(30) < Now Then
            ' The list is cleared before the query runs. If the query throws, the list stays empty
            ' and DataUpdate keeps its old value, so the next call tries again.
            ListaPaises.Clear()

            Using t As New DataTable
                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()

                    Using da As New SqlDataAdapter("ver_paises", cnn)
                        da.Fill(t)
                    End Using
                End Using
                If Not t Is Nothing Then
                    ' The timestamp is set only after Fill has returned, so a failed load never
                    ' counts as fresh.
                    DataUpdate = Now
                    For Each r As DataRow In t.Rows
                        ' A database null becomes Nothing for each field, except UE, which falls
                        ' back to False.
                        Dim um As New clsPaises With {
                            .Pais = If(r("Pais") Is DBNull.Value, Nothing, r("Pais")),
                            .Nome = If(r("Nome") Is DBNull.Value, Nothing, r("Nome")),
                            .Factura = If(r("Factura") Is DBNull.Value, Nothing, r("Factura")),
                            .Guia = If(r("Guia") Is DBNull.Value, Nothing, r("Guia")),
                            .Regra_Iva = If(r("Regra_Iva") Is DBNull.Value, Nothing, r("Regra_Iva")),
                            .UE = If(r("UE") Is DBNull.Value, False, r("UE"))
                        }

                        ListaPaises.Add(um)
                    Next
                End If
            End Using
        End If
        Return ListaPaises
    End Function

    Public Function ListaUE() As List(Of clsPaises)

        If ListaPaisesUE Is Nothing Then
            ListaPaisesUE = New List(Of clsPaises)
        End If

        ' Uses the same 30-minute rule as Lista but keeps its own timestamp, so the two lists
        ' refresh independently.
        If DataUpdateUE.AddMinutes(30) < Now Then
            ListaPaisesUE.Clear()

            Using t As New DataTable
                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()

                    Using da As New SqlDataAdapter("getPaisesUE", cnn)
                        da.Fill(t)
                    End Using
                End Using
                If Not t Is Nothing Then
                    DataUpdateUE = Now
                    For Each r As DataRow In t.Rows
                        ' Fields are mapped as in Lista, including the False fallback for a null
                        ' UE.
                        Dim um As New clsPaises
                        um.Pais = If(r("Pais") Is DBNull.Value, Nothing, r("Pais"))
                        um.Nome = If(r("Nome") Is DBNull.Value, Nothing, r("Nome"))
                        um.Factura = If(r("Factura") Is DBNull.Value, Nothing, r("Factura"))
                        um.Guia = If(r("Guia") Is DBNull.Value, Nothing, r("Guia"))
                        um.Regra_Iva = If(r("Regra_Iva") Is DBNull.Value, Nothing, r("Regra_Iva"))
                        um.UE = If(r("UE") Is DBNull.Value, False, r("UE"))


                        ListaPaisesUE.Add(um)
                    Next

                End If
            End Using
        End If
        Return ListaPaisesUE
    End Function

    ''' <summary>
    ''' Returns Nothing when ver_Pais yields no row, and reads only the first row if several come
    ''' back. Unlike the cached lists, a null UE is assigned as Nothing here.
    ''' </summary>
    Public Function Ficha(ByVal Pais As String) As clsPaises

        Dim umPais As clsPaises = Nothing
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Pais")
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, Pais)

            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing Then
                    If dr.Read() Then
                        umPais = New clsPaises()
                        umPais.Pais = IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))
                        umPais.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                        umPais.Factura = IIf(dr("Factura") Is DBNull.Value, Nothing, dr("Factura"))
                        umPais.Guia = IIf(dr("Guia") Is DBNull.Value, Nothing, dr("Guia"))
                        umPais.Regra_Iva = IIf(dr("Regra_Iva") Is DBNull.Value, Nothing, dr("Regra_Iva"))
                        umPais.UE = IIf(dr("UE") Is DBNull.Value, Nothing, dr("UE"))
                    End If
                End If
            End Using
        End Using
        Return umPais

    End Function

    ''' <summary>
    ''' Returns the first table of the result, or Nothing when the procedure returns no tables. An
    ''' empty Pais is sent as DBNull.
    ''' </summary>
    Public Function Servicos(ByVal Pais As String) As DataTable
        Dim t As DataTable = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_pais_servicos")
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais) = True, Pais, DBNull.Value))
            Using ds As DataSet = defaultDB.ExecuteDataSet(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        t = ds.Tables(0)
                    End If
                End If
            End Using
        End Using

        Return t

    End Function

    ''' <summary>
    ''' Not cached: it queries getPaisServicoDisponiveis with the service and type on every call,
    ''' and DALConn.getLista maps the rows to clsPaises.
    ''' </summary>
    Public Function DisponiveisServico(ByVal Servico As String, ByVal Tipo As String) As List(Of clsPaises)

        Using t As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()

                Using da As New SqlDataAdapter("getPaisServicoDisponiveis", cnn)
                    ' The command type is set so that the added @ parameters are passed to the
                    ' procedure by name.
                    da.SelectCommand().CommandType = CommandType.StoredProcedure
                    da.SelectCommand().Parameters.AddWithValue("@Servico", Servico)
                    da.SelectCommand().Parameters.AddWithValue("@Tipo", Tipo)
                    da.Fill(t)
                End Using
            End Using
            Return DALConn.getLista(Of clsPaises)(t, "")
        End Using

    End Function

    ''' <summary>
    ''' Returns the states for one country. The parameterless overload below calls getPaisesEstados
    ''' without any country filter.
    ''' </summary>
    Public Function Estados(ByVal Pais As String) As List(Of PaisEstado)
        Using t As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()

                Using da As New SqlDataAdapter("getPaisEstados", cnn)
                    da.SelectCommand().CommandType = CommandType.StoredProcedure
                    da.SelectCommand().Parameters.AddWithValue("@Pais", Pais)
                    da.Fill(t)
                End Using
            End Using
            Return DALConn.getLista(Of PaisEstado)(t, "")
        End Using
    End Function

    Public Function Estados() As List(Of PaisEstado)
        Using t As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()

                Using da As New SqlDataAdapter("getPaisesEstados", cnn)
                    da.SelectCommand().CommandType = CommandType.StoredProcedure
                    da.Fill(t)
                End Using
            End Using
            Return DALConn.getLista(Of PaisEstado)(t, "")
        End Using
    End Function
End Class
