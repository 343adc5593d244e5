' Maintains the link between a service, country and client and a zone through stored procedures,
' turning rows into clsZonas_Paises objects. Servico, Pais and Cliente together select a record:
' Eliminar and Ficha take only those three, while Inserir and Alterar also send Zona. The write
' methods send empty strings as DBNull, but Ficha passes its arguments unchanged. GetInstance
' hands out one shared instance.
Imports System.Data.Common
Imports Classes

Public Class dalZonas_Paises
    Inherits dalBase

#Region "Singleton"
    ''' <summary>
    ''' Created on the first GetInstance call and reused afterwards. The public constructor still
    ''' allows separate instances.
    ''' </summary>
    Private Shared MinhaInstancia As dalZonas_Paises
    Public Sub New()
    End Sub
    Public Shared Function GetInstance() As dalZonas_Paises
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalZonas_Paises
        End If
        Return MinhaInstancia
    End Function
#End Region


    ''' <summary>
    ''' Each of the four fields maps Nothing or "" to DBNull, so an insert with Cliente "" stores
    ''' NULL for the client rather than an empty string.
    ''' </summary>
    Public Sub Inserir(ByVal umZona_Pais As clsZonas_Paises)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Zona_Pais")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Servico), umZona_Pais.Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Zona), umZona_Pais.Zona, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Pais), umZona_Pais.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Cliente), umZona_Pais.Cliente, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub


    ''' <summary>
    ''' Empty arguments become DBNull here. For example, Eliminar("S1", "", "C1") sends Pais as
    ''' NULL. Ficha does not convert its arguments, so the same values reach ver_Zona_Pais with an
    ''' empty Pais.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Pais As String, ByVal Cliente As String)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Zona_Pais")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico), Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais), Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub

    ''' <summary>
    ''' Sends the same four parameters as Inserir, with Zona alongside the three key fields that
    ''' Eliminar and Ficha use.
    ''' </summary>
    Public Sub Alterar(ByVal umZona_Pais As clsZonas_Paises)

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Zona_Pais")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Servico), umZona_Pais.Servico, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Zona), umZona_Pais.Zona, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Pais), umZona_Pais.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Cliente), umZona_Pais.Cliente, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub


    ''' <summary>
    ''' Builds one clsZonas_Paises per row of ver_Zonas_Paises, with DBNull columns set to Nothing.
    ''' A missing reader or an empty result gives an empty list.
    ''' </summary>
    Public Function Lista() As List(Of clsZonas_Paises)

        Dim dados As New List(Of clsZonas_Paises)

        Using reader As IDataReader = defaultDB.ExecuteReader("ver_Zonas_Paises")
            If Not reader Is Nothing Then
                While (reader.Read())
                    Dim dadosSingle As New clsZonas_Paises
                    dadosSingle.Servico = IIf(reader("Servico") Is System.DBNull.Value, Nothing, reader("Servico"))
                    dadosSingle.Zona = IIf(reader("Zona") Is System.DBNull.Value, Nothing, reader("Zona"))
                    dadosSingle.Pais = IIf(reader("Pais") Is System.DBNull.Value, Nothing, reader("Pais"))
                    dadosSingle.Cliente = IIf(reader("Cliente") Is System.DBNull.Value, Nothing, reader("Cliente"))
                    dados.Add(dadosSingle)
                End While
            End If
        End Using

        Return dados

    End Function

    ''' <summary>
    ''' Passes the three keys as given, including Nothing or "", reads at most one row, and returns
    ''' Nothing when ver_Zona_Pais finds none.
    ''' </summary>
    Public Function Ficha(ByVal Servico As String, ByVal Pais As String, ByVal Cliente As String) As clsZonas_Paises

        Dim dados As clsZonas_Paises = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona_Pais")
            defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, Pais)
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, Cliente)

            Using reader As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not reader Is Nothing Then
                    ' Only the first row is used. Any further rows the procedure returns are
                    ' ignored.
                    If (reader.Read()) Then
                        dados = New clsZonas_Paises
                        dados.Servico = IIf(reader.Item("Servico") Is System.DBNull.Value, Nothing, reader.Item("Servico"))
                        dados.Zona = IIf(reader.Item("Zona") Is System.DBNull.Value, Nothing, reader.Item("Zona"))
                        dados.Pais = IIf(reader.Item("Pais") Is System.DBNull.Value, Nothing, reader.Item("Pais"))
                        dados.Cliente = IIf(reader.Item("Cliente") Is System.DBNull.Value, Nothing, reader.Item("Cliente"))

                    End If
                End If
            End Using

        End Using

        Return dados

    End Function

End Class
