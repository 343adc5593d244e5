' Reads and writes Mencad records through SQL Server stored procedures, each record being a
' clsMencad identified by the pair Pais and Codigo_Postal and carrying Procedencia, Zona and
' Terminal. Callers take the shared object from GetInstance, then insert, update, delete, list or
' fetch one record, with every call going through the inherited defaultDB. Empty text goes to the
' database as null, and null columns come back as Nothing.
Imports Classes

Public Class dalMencad
    Inherits dalBase

    ''' <summary>
    ''' Holds the single shared instance, which stays Nothing until GetInstance first runs.
    ''' </summary>
    Private Shared MinhaInstancia As dalMencad

    Public Shared Function GetInstance() As dalMencad
        ' Para evitar o uso de várias instâncias
        If (MinhaInstancia Is Nothing) Then
            ' Created on the first call only; later calls get this same object back.
            MinhaInstancia = New dalMencad()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' All five fields are sent to Inserir_Mencad, and each empty or Nothing value goes as DBNull.
    ''' For example, a record with Zona = "" stores a null Zona.
    ''' </summary>
    Public Sub Inserir(ByVal umMencad As clsMencad)
        ' cria o Comando a partir de uma Stored Procedure no SqlServer
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Inserir_Mencad")

            ' Acrescenta os parâmetros necessários
            defaultDB.AddInParameter(cmd, "Pais", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Pais), umMencad.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Codigo_Postal", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Codigo_Postal), umMencad.Codigo_Postal, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Procedencia", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Procedencia), umMencad.Procedencia, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Zona", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Zona), umMencad.Zona, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Terminal", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Terminal), umMencad.Terminal, DBNull.Value))

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by the composite key. Both parts are passed as given, so an empty string stays an
    ''' empty string rather than becoming DBNull.
    ''' </summary>
    Public Sub Eliminar(ByVal Pais As String, ByVal Codigo_Postal As String)
        ' cria o Comando a partir de uma Stored Procedure no SqlServer
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Mencad")

            ' Acrescenta os parâmetros necessários
            defaultDB.AddInParameter(cmd, "Pais", System.Data.DbType.String, Pais)
            defaultDB.AddInParameter(cmd, "Codigo_Postal", System.Data.DbType.String, Codigo_Postal)

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the key fields and the three data fields to Alterar_Mencad with the same
    ''' empty-to-DBNull rule as Inserir. The row to change is identified only through these
    ''' parameters.
    ''' </summary>
    Public Sub Alterar(ByVal umMencad As clsMencad)
        ' cria o Comando a partir de uma Stored Procedure no SqlServer
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_Mencad")

            ' Acrescenta os parâmetros necessários
            defaultDB.AddInParameter(cmd, "Pais", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Pais), umMencad.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Codigo_Postal", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Codigo_Postal), umMencad.Codigo_Postal, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Procedencia", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Procedencia), umMencad.Procedencia, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Zona", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Zona), umMencad.Zona, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Terminal", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umMencad.Terminal), umMencad.Terminal, DBNull.Value))

            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Runs ver_Mencad without parameters and maps each row to a new clsMencad. The result is an
    ''' empty list, never Nothing, when nothing comes back.
    ''' </summary>
    Public Function Lista() As List(Of clsMencad)
        Dim umaLista As New List(Of clsMencad)
        Using dr As IDataReader = defaultDB.ExecuteReader("ver_Mencad")
            If dr IsNot Nothing Then
                While dr.Read()
                    Dim umRegisto As New clsMencad()

                    ' Each column is checked for DBNull separately, so a null column sets only its
                    ' own property to Nothing.
                    umRegisto.Pais = IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))
                    umRegisto.Codigo_Postal = IIf(dr("Codigo_Postal") Is DBNull.Value, Nothing, dr("Codigo_Postal"))
                    umRegisto.Procedencia = IIf(dr("Procedencia") Is DBNull.Value, Nothing, dr("Procedencia"))
                    umRegisto.Zona = IIf(dr("Zona") Is DBNull.Value, Nothing, dr("Zona"))
                    umRegisto.Terminal = IIf(dr("Terminal") Is DBNull.Value, Nothing, dr("Terminal"))

                    umaLista.Add(umRegisto)
                End While
            End If
        End Using
        Return umaLista
    End Function

    ''' <summary>
    ''' Calls the same ver_Mencad procedure as Lista, this time with Pais and Codigo_Postal
    ''' parameters, and keeps only the first row.
    ''' </summary>
    Public Function Ficha(ByVal Pais As String, ByVal Codigo_Postal As String) As clsMencad
        Dim umRegisto As clsMencad = Nothing
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Mencad")
            defaultDB.AddInParameter(cmd, "Pais", System.Data.DbType.String, Pais)
            defaultDB.AddInParameter(cmd, "Codigo_Postal", System.Data.DbType.String, Codigo_Postal)
            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing Then
                    If dr.Read() Then
                        umRegisto = New clsMencad()

                        umRegisto.Pais = IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))
                        umRegisto.Codigo_Postal = IIf(dr("Codigo_Postal") Is DBNull.Value, Nothing, dr("Codigo_Postal"))
                        umRegisto.Procedencia = IIf(dr("Procedencia") Is DBNull.Value, Nothing, dr("Procedencia"))
                        umRegisto.Zona = IIf(dr("Zona") Is DBNull.Value, Nothing, dr("Zona"))
                        umRegisto.Terminal = IIf(dr("Terminal") Is DBNull.Value, Nothing, dr("Terminal"))

                    End If
                End If
            End Using
        End Using
        ' Returns Nothing when no row matched, so callers must check the result before using it.
        Return umRegisto
    End Function

End Class
