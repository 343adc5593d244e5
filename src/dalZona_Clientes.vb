' Maps zone-client pairs to and from the database through stored procedures, using one lazily
' created shared instance of the class. Writes turn the Zona and Cliente strings of a
' clsZona_Clientes into procedure parameters. Reads copy each result row into a new
' clsZona_Clientes, with database NULL and empty text both standing for no value.
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Public Class dalZona_Clientes
    Inherits dalBase

    ''' <summary>
    ''' Holds the shared instance and stays Nothing until GetInstance is first called.
    ''' </summary>
    Private Shared MinhaInstancia As dalZona_Clientes

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalZona_Clientes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZona_Clientes
        End If

        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umZona_Cliente As clsZona_Clientes)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Zona_Cliente")
            ' Nothing and "" are both sent as DBNull, so the procedure cannot tell them apart;
            ' Zona "" and Zona Nothing store the same value.
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(umZona_Cliente.Zona), DBNull.Value, umZona_Cliente.Zona))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(umZona_Cliente.Cliente), DBNull.Value, umZona_Cliente.Cliente))

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Takes no arguments and adds no parameters, so which rows are removed is left wholly to the
    ''' procedure.
    ''' </summary>
    Public Sub Eliminar()
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Zona_Cliente")

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Sub Alterar(ByVal umZona_Cliente As clsZona_Clientes)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Zona_Cliente")
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, IIf(String.IsNullOrEmpty(umZona_Cliente.Zona), DBNull.Value, umZona_Cliente.Zona))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, IIf(String.IsNullOrEmpty(umZona_Cliente.Cliente), DBNull.Value, umZona_Cliente.Cliente))

            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Function Lista() As List(Of clsZona_Clientes)
        Dim resultado As New List(Of clsZona_Clientes)

        ' Calls the procedure by name with no parameters; the reader is closed when the Using
        ' block ends, after every row has been copied.
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Zona_Clientes")
            If Not dr Is Nothing Then
                While dr.Read()
                    Dim Zona_Clientes As New clsZona_Clientes

                    ' A NULL column becomes Nothing; otherwise the raw field value is assigned.
                    Zona_Clientes.Zona = IIf(dr("Zona") Is DBNull.Value, Nothing, dr("Zona"))
                    Zona_Clientes.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))

                    resultado.Add(Zona_Clientes)
                End While
            End If
        End Using

        ' When the procedure returns no rows, this is an empty list, not Nothing.
        Return resultado
    End Function

    Public Function Ficha() As clsZona_Clientes
        Dim resultado As clsZona_Clientes = Nothing

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Zona_Cliente")

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing Then
                    ' Only the first row is read; with no rows the method returns Nothing.
                    If dr.Read() Then
                        resultado = New clsZona_Clientes()

                        resultado.Zona = IIf(dr("Zona") Is DBNull.Value, Nothing, dr("Zona"))
                        resultado.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                    End If
                End If
            End Using
        End Using

        Return resultado
    End Function

End Class
