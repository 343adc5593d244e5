' Reads contact records from a VistaDB table, UserData1, into DataBaseFicha objects and returns
' them either as a whole list or one record at a time. A single shared instance, handed out by
' GetInstance, keeps the full list in memory and reloads it from the database at most about once
' an hour. The single-record lookup always goes to the database and then calls the private Links
' query to attach the file links stored for that record in LinkItems. Every query opens its own
' connection with the current connection string and closes it before the rows are mapped.
Imports System.Collections.Generic
Imports System.Data
Imports VistaDB.Provider
Imports Classes

Public Class DataBaseFichas

#Region "Vars"

    Private _cnnStr As String


    ''' <summary>
    ''' Can be changed after construction; each later query opens a connection with the new value,
    ''' but a list already cached by Lista is kept until it expires.
    ''' </summary>
    Property cnnStr As String
        Get
            Return _cnnStr
        End Get
        Set(value As String)
            _cnnStr = value
        End Set
    End Property

    ''' <summary>
    ''' Usado para Listas de Metodos de Dal, para diminuir acessos a DB
    ''' </summary>
    Private ListaCache As List(Of DataBaseFicha)
    ''' <summary>
    ''' Time of the last load that filled the cache; together with ListaCache it decides whether
    ''' Lista must query again.
    ''' </summary>
    Private DataUpdate As Date
    ''' <summary>
    ''' Holds the one instance that GetInstance creates, so every caller of GetInstance shares the
    ''' same cache.
    ''' </summary>
    Shared MinhaInstancia As DataBaseFichas

#End Region

#Region "Construtores"

    ''' <summary>
    ''' Sets a fixed connection string whose open mode is read-only; nothing in this class writes to
    ''' the database.
    ''' </summary>
    Public Sub New()
        cnnStr = "Data Source=\\192.168.1.4\Empresa\DBOData\2dbmkSystem.vdb3;Password=YOUR_PASSWORD;Open Mode=ExclusiveReadOnly;"
    End Sub

    ''' <summary>
    ''' Creates the instance lazily on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As DataBaseFichas
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New DataBaseFichas
        End If

        Return MinhaInstancia
    End Function

#End Region

#Region "Métodos Públicos"

    Public Function Lista() As List(Of DataBaseFicha)

        ' The table is reloaded when there is no cache, when the cache is empty, or when the last
        ' load is more than 60 minutes old. Example: loaded at 10:00, a call at 10:59 returns the
        ' cached list and a call at 11:01 queries again. If every row has an empty Nome the cache
        ' stays empty and each call queries again.
        If ListaCache Is Nothing OrElse ListaCache.Count = 0 OrElse DataUpdate.AddMinutes(60) < Now Then
            ' A new list replaces the old one, so a list returned earlier to a caller is not
            ' changed by the reload.
            ListaCache = New List(Of DataBaseFicha)

            Using cnn As New VistaDBConnection(cnnStr)
                cnn.Open()
                Using cmd As New VistaDBCommand
                    cmd.Connection = cnn

                    Using adp As New VistaDBDataAdapter
                        Dim ds As New DataSet
                        adp.SelectCommand = cmd
                        ' Columns are read by position below, so the mapping relies on the column
                        ' order that select * returns; positions 9 and 17 are not read.
                        cmd.CommandText = "select * from UserData1"

                        adp.Fill(ds)

                        cnn.Close()

                        If (ds IsNot Nothing) Then
                            For Each row As DataRow In ds.Tables(0).AsEnumerable()
                                Dim item As New DataBaseFicha

                                item.ID = DALConn.NullValue(row(0))
                                item.Nome = DALConn.NullValue(row(1))
                                item.Morada2 = DALConn.NullValue(row(2))
                                item.ECliente = DALConn.NullValue(row(3))
                                item.Contacto = DALConn.NullValue(row(4))
                                item.CodigoPostal = DALConn.NullValue(row(5))
                                item.Telefone = DALConn.NullValue(row(6))
                                item.EFornecedor = DALConn.NullValue(row(7))
                                item.Notas = DALConn.NullValue(row(8))
                                item.WEB = DALConn.NullValue(row(10))
                                item.Morada1 = DALConn.NullValue(row(11))
                                item.TelefoneContacto = DALConn.NullValue(row(12))
                                item.Localidade = DALConn.NullValue(row(13))
                                item.EmailContacto = DALConn.NullValue(row(14))
                                item.Pais = DALConn.NullValue(row(15))
                                item.Fax = DALConn.NullValue(row(16))
                                item.Email = DALConn.NullValue(row(18))
                                item.Mercado = DALConn.NullValue(row(19))
                                item.Servicos = DALConn.NullValue(row(20))
                                item.Tabelas = DALConn.NullValue(row(21))
                                item.NIF = DALConn.NullValue(row(22))
                                item.Numero = DALConn.NullValue(row(23))
                                item.ZonaNota1 = DALConn.NullValue(row(24))
                                item.ZonaNota2 = DALConn.NullValue(row(25))
                                item.ZonaCentro = DALConn.NullValue(row(26))
                                item.ZonaOutros = DALConn.NullValue(row(27))

                                ' Only these four text fields are trimmed, and only when they hold
                                ' text, so Trim is never called on Nothing.
                                If Not String.IsNullOrEmpty(item.Notas) Then item.Notas = item.Notas.Trim()
                                If Not String.IsNullOrEmpty(item.Tabelas) Then item.Tabelas = item.Tabelas.Trim()
                                If Not String.IsNullOrEmpty(item.Mercado) Then item.Mercado = item.Mercado.Trim()
                                If Not String.IsNullOrEmpty(item.Servicos) Then item.Servicos = item.Servicos.Trim()

                                ' Rows without a Nome are left out of the list.
                                If Not String.IsNullOrEmpty(item.Nome) Then ListaCache.Add(item)

                            Next
                            ' Marks the time of this load; the 60-minute check in the condition
                            ' above is measured from here.
                            DataUpdate = Now
                        End If

                    End Using
                End Using


            End Using

        End If

        ' On a cache hit the same list object is returned each time, so changes a caller makes to
        ' it are seen by later callers until the next reload.
        Return ListaCache
    End Function

    ''' <summary>
    ''' Always queries the database, bypassing the Lista cache. The empty DataBaseFicha created
    ''' first is returned unchanged if no row has the given ID.
    ''' </summary>
    Public Function Ficha(ID As Integer) As DataBaseFicha

        Dim item As New DataBaseFicha


        Using cnn As New VistaDBConnection(cnnStr)
            cnn.Open()
            Using cmd As New VistaDBCommand
                cmd.Connection = cnn

                Using adp As New VistaDBDataAdapter
                    Dim ds As New DataSet
                    adp.SelectCommand = cmd
                    cmd.CommandText = "select * from UserData1 where ID = @ID"
                    ' The ID is sent as a parameter rather than written into the SQL text.
                    adp.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    adp.Fill(ds)

                    cnn.Close()

                    If (ds IsNot Nothing) Then
                        For Each row As DataRow In ds.Tables(0).AsEnumerable()
                            item = New DataBaseFicha

                            item.ID = DALConn.NullValue(row(0))
                            item.Nome = DALConn.NullValue(row(1))
                            item.Morada2 = DALConn.NullValue(row(2))
                            item.ECliente = DALConn.NullValue(row(3))
                            item.Contacto = DALConn.NullValue(row(4))
                            item.CodigoPostal = DALConn.NullValue(row(5))
                            item.Telefone = DALConn.NullValue(row(6))
                            item.EFornecedor = DALConn.NullValue(row(7))
                            item.Notas = DALConn.NullValue(row(8))
                            item.WEB = DALConn.NullValue(row(10))
                            item.Morada1 = DALConn.NullValue(row(11))
                            item.TelefoneContacto = DALConn.NullValue(row(12))
                            item.Localidade = DALConn.NullValue(row(13))
                            item.EmailContacto = DALConn.NullValue(row(14))
                            item.Pais = DALConn.NullValue(row(15))
                            item.Fax = DALConn.NullValue(row(16))
                            item.Email = DALConn.NullValue(row(18))
                            item.Mercado = DALConn.NullValue(row(19))
                            item.Servicos = DALConn.NullValue(row(20))
                            item.Tabelas = DALConn.NullValue(row(21))
                            item.NIF = DALConn.NullValue(row(22))
                            item.Numero = DALConn.NullValue(row(23))
                            item.ZonaNota1 = DALConn.NullValue(row(24))
                            item.ZonaNota2 = DALConn.NullValue(row(25))
                            item.ZonaCentro = DALConn.NullValue(row(26))
                            item.ZonaOutros = DALConn.NullValue(row(27))

                            ' Only the first returned row is used.
                            Exit For
                        Next

                        ' item is never Nothing at this point, so Links runs even when no row
                        ' matched, using the ID of the empty default item.
                        If item IsNot Nothing Then
                            item.Links = Links(item.ID)
                        End If
                    End If

                End Using
            End Using

        End Using

        Return item

    End Function

    ''' <summary>
    ''' Returns the Link values of LinkItems rows of type LinkedFile whose LinkedRecordID equals ID,
    ''' skipping empty ones; an ID with no links gives an empty list, not Nothing.
    ''' </summary>
    Private Function Links(ID As Integer) As List(Of String)
        Dim ret As New List(Of String)

        Using cnn As New VistaDBConnection(cnnStr)
            cnn.Open()
            Using cmd As New VistaDBCommand
                cmd.Connection = cnn

                Using adp As New VistaDBDataAdapter
                    Dim ds As New DataSet
                    adp.SelectCommand = cmd
                    cmd.CommandText = "select Link from LinkItems where LinkType = 'LinkedFile' and  LinkedRecordID = @ID"
                    adp.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    adp.Fill(ds)

                    cnn.Close()

                    If (ds IsNot Nothing) Then
                        For Each row As DataRow In ds.Tables(0).AsEnumerable()
                            Dim item As String
                            item = DALConn.NullValue(row(0))

                            If Not String.IsNullOrEmpty(item) Then ret.Add(item)

                        Next
                    End If

                End Using
            End Using

        End Using

        Return ret

    End Function

#End Region

End Class
