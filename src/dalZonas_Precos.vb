' Reads and writes price entries through stored procedures, using one lazily created shared
' instance of the class. Each entry holds a service, zone, client, package, weight and two prices,
' Preco_E and Preco_R. An entry is picked out by five values (Servico, Zona, Cliente, Pacote and
' Peso), which Eliminar and Ficha take as separate arguments, while Inserir and Alterar send all
' seven fields from a clsZonas_Precos. Text that is Nothing or empty goes to the database as
' DBNull, and on reading, NULL columns come back as Nothing.
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Public Class dalZonas_Precos
    Inherits dalBase

    ''' <summary>
    ''' Holds the shared instance and stays Nothing until GetInstance is first called.
    ''' </summary>
    Private Shared MinhaInstancia As dalZonas_Precos

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalZonas_Precos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZonas_Precos
        End If

        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umZona_Preco As clsZonas_Precos)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Zona_Preco")
            ' Empty and Nothing text both become DBNull; Pacote "" is stored as NULL, never as an
            ' empty string.
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Servico), DBNull.Value, umZona_Preco.Servico))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Zona), DBNull.Value, umZona_Preco.Zona))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Cliente), DBNull.Value, umZona_Preco.Cliente))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Pacote), DBNull.Value, umZona_Preco.Pacote))
            ' Peso and the two prices are passed as they stand, without the DBNull substitution
            ' used for the text fields.
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, umZona_Preco.Peso)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_E", DbType.Decimal, umZona_Preco.Preco_E)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_R", DbType.Decimal, umZona_Preco.Preco_R)

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Takes the five key values rather than an object; the text keys get the same DBNull mapping
    ''' as in Inserir, and Peso is sent unchanged.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String, ByVal Peso As Decimal)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Zona_Preco")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(Zona), DBNull.Value, Zona))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(Cliente), DBNull.Value, Cliente))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(Pacote), DBNull.Value, Pacote))
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Sends all seven fields; which stored row changes is decided by the procedure from those
    ''' values.
    ''' </summary>
    Public Sub Alterar(ByVal umZona_Preco As clsZonas_Precos)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Zona_Preco")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Servico), DBNull.Value, umZona_Preco.Servico))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Zona), DBNull.Value, umZona_Preco.Zona))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Cliente), DBNull.Value, umZona_Preco.Cliente))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(umZona_Preco.Pacote), DBNull.Value, umZona_Preco.Pacote))
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, umZona_Preco.Peso)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_E", DbType.Decimal, umZona_Preco.Preco_E)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_R", DbType.Decimal, umZona_Preco.Preco_R)

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Function Lista() As List(Of clsZonas_Precos)
        Dim resultado As New List(Of clsZonas_Precos)

        ' Runs the procedure by name with no parameters, and turns each returned row into a new
        ' object.
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Zonas_Precos")
            If Not dr Is Nothing Then
                While dr.Read()
                    Dim ZonasPrecos As New clsZonas_Precos

                    ZonasPrecos.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    ZonasPrecos.Zona = IIf(dr("Zona") Is DBNull.Value, Nothing, dr("Zona"))
                    ZonasPrecos.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                    ZonasPrecos.Pacote = IIf(dr("Pacote") Is DBNull.Value, Nothing, dr("Pacote"))
                    ' A NULL weight or price yields Nothing; if these properties are value types,
                    ' that stores their default, so a NULL Peso reads back as 0, the same as a
                    ' real zero.
                    ZonasPrecos.Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                    ZonasPrecos.Preco_E = IIf(dr("Preco_E") Is DBNull.Value, Nothing, dr("Preco_E"))
                    ZonasPrecos.Preco_R = IIf(dr("Preco_R") Is DBNull.Value, Nothing, dr("Preco_R"))

                    resultado.Add(ZonasPrecos)
                End While
            End If
        End Using

        Return resultado
    End Function

    ''' <summary>
    ''' Looks up one entry by its five key values, using the same procedure name as Lista but with
    ''' parameters added.
    ''' </summary>
    Public Function Ficha(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String, ByVal Peso As Decimal) As clsZonas_Precos
        Dim resultado As clsZonas_Precos = Nothing

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Zonas_Precos")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, IIf(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(Zona), DBNull.Value, Zona))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(Cliente), DBNull.Value, Cliente))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, IIf(String.IsNullOrEmpty(Pacote), DBNull.Value, Pacote))
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing Then
                    ' Only the first row is used; if none comes back, resultado stays Nothing and
                    ' Nothing is returned.
                    If dr.Read() Then
                        resultado = New clsZonas_Precos()

                        resultado.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        resultado.Zona = IIf(dr("Zona") Is DBNull.Value, Nothing, dr("Zona"))
                        resultado.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                        resultado.Pacote = IIf(dr("Pacote") Is DBNull.Value, Nothing, dr("Pacote"))
                        resultado.Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                        resultado.Preco_E = IIf(dr("Preco_E") Is DBNull.Value, Nothing, dr("Preco_E"))
                        resultado.Preco_R = IIf(dr("Preco_R") Is DBNull.Value, Nothing, dr("Preco_R"))
                    End If
                End If
            End Using
        End Using

        ' The reader and the command are both disposed by their Using blocks before this return.
        Return resultado
    End Function

End Class
