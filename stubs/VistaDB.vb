' Stand-in for VistaDB.Provider (a commercial engine that no registry serves): the connection,
' command and data adapter that DataBaseFichas.vb calls, handing on to Microsoft.Data.Sqlite. The
' data file is an SQLite file named by the connection string's Data Source. Only the members the
' DAL calls.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace VistaDB.Provider

    Public NotInheritable Class VistaDBConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        ''' <summary>
        ''' Takes the VistaDB form (Data Source, Password, Open Mode). SQLite keeps no password, and
        ''' an Open Mode that names ReadOnly opens the file read-only.
        ''' </summary>
        Public Sub New(connectionString As String)
            Dim Dados As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim Sqlite As New SqliteConnectionStringBuilder With {.DataSource = CStr(Dados("Data Source")), .Mode = SqliteOpenMode.ReadWrite}
            Dim Modo As Object = Nothing
            If Dados.TryGetValue("Open Mode", Modo) AndAlso CStr(Modo).IndexOf("ReadOnly", StringComparison.OrdinalIgnoreCase) >= 0 Then Sqlite.Mode = SqliteOpenMode.ReadOnly
            Inner = New SqliteConnection(Sqlite.ConnectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public NotInheritable Class VistaDBCommand
        Implements IDisposable

        Friend ReadOnly Inner As New SqliteCommand()
        Private _Connection As VistaDBConnection

        Public Property Connection As VistaDBConnection
            Get
                Return _Connection
            End Get
            Set(value As VistaDBConnection)
                _Connection = value
                Inner.Connection = value?.Inner
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public NotInheritable Class VistaDBDataAdapter
        Implements IDisposable

        Public Property SelectCommand As VistaDBCommand

        ''' <summary>
        ''' Adds the result of SelectCommand to the DataSet as one table, as a data adapter does.
        ''' </summary>
        Public Function Fill(dataSet As DataSet) As Integer
            Dim Tabela As New DataTable("Table")
            Using Leitor As SqliteDataReader = SelectCommand.Inner.ExecuteReader()
                Tabela.Load(Leitor)
            End Using
            dataSet.Tables.Add(Tabela)
            Return Tabela.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
