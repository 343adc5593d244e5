' Reads and maintains per-kilogram price entries through stored procedures run on the defaultDB
' object inherited from dalBase. Each entry is keyed by Servico, Zona, Cliente and Pacote and
' carries the prices Preco_E and Preco_R. Inserir, Alterar and Eliminar turn a null or empty key
' string into DBNull before sending it, while Lista and Ficha turn DBNull columns back into
' Nothing. Lista and Ficha both call ver_Zona_Preco_KG: Lista without parameters, Ficha with the
' four keys. A single shared instance is handed out by GetInstance.
Imports System.Data.Common

Imports System.Collections.Generic
Imports Classes
Imports System.Data.SqlClient
Imports System.Data

Public Class dalZona_Preco_KG
    Inherits dalBase

    Private Shared MinhaInstancia As dalZona_Preco_KG

    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As dalZona_Preco_KG
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZona_Preco_KG
        End If

        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Adds one price entry. A Cliente of "" or Nothing reaches the procedure as DBNull. Preco_E
    ''' and Preco_R get no such conversion and are passed exactly as they are, so a price of 0 is
    ''' sent as 0.
    ''' </summary>
    Public Sub Inserir(ByVal umZona_Preco_KG As Classes.clsZona_Preco_KG)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Zona_Preco_KG")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Servico), DBNull.Value, umZona_Preco_KG.Servico))
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Zona), DBNull.Value, umZona_Preco_KG.Zona))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Cliente), DBNull.Value, umZona_Preco_KG.Cliente))
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Pacote), DBNull.Value, umZona_Preco_KG.Pacote))
            defaultDB.AddInParameter(cmd, "Preco_E", DbType.Decimal, umZona_Preco_KG.Preco_E)
            defaultDB.AddInParameter(cmd, "Preco_R", DbType.Decimal, umZona_Preco_KG.Preco_R)
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by the four key values, using the same empty-to-DBNull rule as Inserir. An empty
    ''' argument is therefore sent as DBNull rather than as an empty string.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Zona_Preco_KG")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(Zona), DBNull.Value, Zona))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(Cliente), DBNull.Value, Cliente))
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(Pacote), DBNull.Value, Pacote))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the same four keys and two prices as Inserir, with the same null handling, but to
    ''' Alterar_Zona_Preco_KG.
    ''' </summary>
    Public Sub Alterar(ByVal umZona_Preco_KG As Classes.clsZona_Preco_KG)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Zona_Preco_KG")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Servico), DBNull.Value, umZona_Preco_KG.Servico))
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Zona), DBNull.Value, umZona_Preco_KG.Zona))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Cliente), DBNull.Value, umZona_Preco_KG.Cliente))
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco_KG.Pacote), DBNull.Value, umZona_Preco_KG.Pacote))
            defaultDB.AddInParameter(cmd, "Preco_E", DbType.Decimal, umZona_Preco_KG.Preco_E)
            defaultDB.AddInParameter(cmd, "Preco_R", DbType.Decimal, umZona_Preco_KG.Preco_R)
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub

    ''' <summary>
    ''' Runs ver_Zona_Preco_KG with no parameters and maps every returned row. When the procedure
    ''' returns no rows, the result is an empty list.
    ''' </summary>
    Public Function Lista() As List(Of clsZona_Preco_KG)
        Dim res As New List(Of clsZona_Preco_KG)
        Using rdr As IDataReader = defaultDB.ExecuteReader("ver_Zona_Preco_KG")
            If Not rdr Is Nothing Then
                While rdr.Read
                    Dim UmZona_Preco_KG As New clsZona_Preco_KG
                    ' Each column is checked for DBNull first, so a database null becomes Nothing
                    ' on the object instead of a DBNull value.
                    UmZona_Preco_KG.Servico = IIf(rdr("Servico") Is DBNull.Value, Nothing, rdr("Servico"))
                    UmZona_Preco_KG.Zona = IIf(rdr("Zona") Is DBNull.Value, Nothing, rdr("Zona"))
                    UmZona_Preco_KG.Cliente = IIf(rdr("Cliente") Is DBNull.Value, Nothing, rdr("Cliente"))
                    UmZona_Preco_KG.Pacote = IIf(rdr("Pacote") Is DBNull.Value, Nothing, rdr("Pacote"))
                    UmZona_Preco_KG.Preco_E = IIf(rdr("Preco_E") Is DBNull.Value, Nothing, rdr("Preco_E"))
                    UmZona_Preco_KG.Preco_R = IIf(rdr("Preco_R") Is DBNull.Value, Nothing, rdr("Preco_R"))
                    res.Add(UmZona_Preco_KG)
                End While
            End If
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Unlike Inserir, Alterar and Eliminar, this passes the four arguments unchanged. An empty
    ''' string is therefore sent as an empty string, not as DBNull.
    ''' </summary>
    Public Function Ficha(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String) As Classes.clsZona_Preco_KG
        Dim res As Classes.clsZona_Preco_KG = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona_Preco_KG")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, Zona)
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, Cliente)
            defaultDB.AddInParameter(cmd, "Pacote", DbType.String, Pacote)
            Using rdr As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not rdr Is Nothing Then
                    ' Only the first row is mapped and any further rows are ignored. If the
                    ' procedure returns no row, the function returns Nothing.
                    If rdr.Read Then
                        res = New clsZona_Preco_KG
                        res.Servico = IIf(rdr("Servico") Is DBNull.Value, Nothing, rdr("Servico"))
                        res.Zona = IIf(rdr("Zona") Is DBNull.Value, Nothing, rdr("Zona"))
                        res.Cliente = IIf(rdr("Cliente") Is DBNull.Value, Nothing, rdr("Cliente"))
                        res.Pacote = IIf(rdr("Pacote") Is DBNull.Value, Nothing, rdr("Pacote"))
                        res.Preco_E = IIf(rdr("Preco_E") Is DBNull.Value, Nothing, rdr("Preco_E"))
                        res.Preco_R = IIf(rdr("Preco_R") Is DBNull.Value, Nothing, rdr("Preco_R"))
                    End If
                End If
            End Using
        End Using
        Return res
    End Function
End Class
