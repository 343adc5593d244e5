Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The MariaDB that database/setup.sh starts, and plain SQL to seed and clean it.</summary>
Public Module Database
    ''' <summary>PACKGEST_DB names another database that setup.sh made.</summary>
    Public ReadOnly Cnn As String = $"Server=127.0.0.1;Database={If(Environment.GetEnvironmentVariable("PACKGEST_DB"), "packgest")};User ID=packgest;Password=packgest"

    ''' <summary>Points the DAL at the test database and runs the statements.</summary>
    Public Sub Sql(ParamArray statements() As String)
        DALConn.StringCnn = Cnn
        Using c As New MySqlConnection(Cnn)
            c.Open()
            For Each s In statements
                Using cmd As New MySqlCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Module
