' Stand-in for Microsoft.Practices.EnterpriseLibrary.Data (no registry serves it): a Database that
' runs stored procedures through the SqlClient stand-in, opening a connection per call. Only the
' members the DAL calls.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Microsoft.Practices.EnterpriseLibrary.Data

    Public MustInherit Class Database

        Protected Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property ConnectionString As String

        Public Function CreateConnection() As DbConnection
            Return New SqlConnection(ConnectionString)
        End Function

        Public Function GetStoredProcCommand(storedProcedureName As String) As DbCommand
            Return New SqlCommand(storedProcedureName) With {.CommandType = CommandType.StoredProcedure}
        End Function

        ''' <summary>The values go to the procedure's parameters in their order.</summary>
        Private Function GetStoredProcCommand(storedProcedureName As String, parameterValues() As Object) As DbCommand
            Dim command = GetStoredProcCommand(storedProcedureName)
            ' Values are matched to the procedure's parameters by position only, with no check on
            ' their count. Fewer values leave the later parameters unsent, and more values raise
            ' ArgumentOutOfRangeException. Enterprise Library instead throws
            ' InvalidOperationException when the counts differ.
            If parameterValues.Length > 0 Then
                Using connection As SqlConnection = CreateConnection()
                    connection.Open()
                    Dim names = SqlCommand.ProcedureParameters(connection.Inner, storedProcedureName)
                    For i = 0 To parameterValues.Length - 1
                        command.Parameters.Add(New SqlParameter("@" & names(i), parameterValues(i)))
                    Next
                End Using
            End If
            Return command
        End Function

        Public Sub AddInParameter(command As DbCommand, name As String, dbType As DbType, value As Object)
            command.Parameters.Add(New SqlParameter("@" & name, value) With {.DbType = dbType})
        End Sub

        Public Function ExecuteNonQuery(command As DbCommand) As Integer
            Using connection = OpenConnection(command)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery(command As DbCommand, transaction As DbTransaction) As Integer
            command.Connection = transaction.Connection
            command.Transaction = transaction
            Return command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar(command As DbCommand) As Object
            Using connection = OpenConnection(command)
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteScalar(command As DbCommand, transaction As DbTransaction) As Object
            command.Connection = transaction.Connection
            command.Transaction = transaction
            Return command.ExecuteScalar()
        End Function

        ''' <summary>The connection closes with the reader.</summary>
        Public Function ExecuteReader(command As DbCommand) As IDataReader
            Dim connection = OpenConnection(command)
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                connection.Dispose()
                Throw
            End Try
        End Function

        Public Function ExecuteReader(storedProcedureName As String, ParamArray parameterValues() As Object) As IDataReader
            Return ExecuteReader(GetStoredProcCommand(storedProcedureName, parameterValues))
        End Function

        Public Function ExecuteDataSet(command As DbCommand) As DataSet
            Using connection = OpenConnection(command), adapter As New SqlDataAdapter(CType(command, SqlCommand))
                Dim ds As New DataSet
                adapter.Fill(ds)
                Return ds
            End Using
        End Function

        Public Function ExecuteDataSet(storedProcedureName As String, ParamArray parameterValues() As Object) As DataSet
            Using command = GetStoredProcCommand(storedProcedureName, parameterValues)
                Return ExecuteDataSet(command)
            End Using
        End Function

        Private Function OpenConnection(command As DbCommand) As DbConnection
            command.Connection = CreateConnection()
            command.Connection.Open()
            Return command.Connection
        End Function
    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql

    Public Class SqlDatabase
        Inherits Database

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

End Namespace
