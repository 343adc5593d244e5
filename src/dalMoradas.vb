' Data access for address records (clsMorada), carried out through stored procedures on SQL
' Server. Inserir, Gravar and Alterar run on a connection and transaction that the caller passes
' in. Eliminar, Lista, Ficha and TiposMorada open their own short-lived connection from StringCnn
' and ignore any conn and trans arguments. Each write turns empty or missing text fields into
' database NULL. The reads fill a DataTable and hand it to mapping helpers inherited from dalBase.
Imports System.Data.SqlClient
Imports Classes

Public Class dalMoradas
    Inherits DAL.dalBase
    ''' <summary>
    ''' Holds the single instance that GetInstance hands out.
    ''' </summary>
    Private Shared MinhaInstancia As dalMoradas
    ''' <summary>
    ''' Builds the instance lazily on the first call, so later calls all get back that same object.
    ''' </summary>
    Public Shared Function GetInstance() As dalMoradas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalMoradas
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Runs Inserir_Morada on the supplied conn and trans. The caller must pass a connection that
    ''' is already open, and the caller commits or rolls back the transaction.
    ''' </summary>
    Public Sub Inserir(umMorada As clsMorada, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using comm As New SqlCommand("Inserir_Morada", conn, trans)
            comm.CommandType = CommandType.StoredProcedure
            ' When Morada has no value a new Guid is given to umMorada and sent.
            If umMorada.Morada Is Nothing Then umMorada.Morada = Guid.NewGuid
            ' The key has already been filled in above, so the object the caller holds keeps the
            ' same Guid that the row was inserted with.
            comm.Parameters.AddWithValue("@Morada", If(umMorada.Morada, Guid.NewGuid))
            ' IIf treats Nothing and "" the same way, so a blank field is stored as NULL, not as
            ' an empty string. For example, Nome = "" sends @Nome = DBNull.Value.
            comm.Parameters.AddWithValue("@Nome", IIf(String.IsNullOrEmpty(umMorada.Nome), DBNull.Value, umMorada.Nome))
            comm.Parameters.AddWithValue("@Contacto", IIf(String.IsNullOrEmpty(umMorada.Contacto), DBNull.Value, umMorada.Contacto))
            comm.Parameters.AddWithValue("@Telefone", IIf(String.IsNullOrEmpty(umMorada.Telefone), DBNull.Value, umMorada.Telefone))
            comm.Parameters.AddWithValue("@Telemovel", IIf(String.IsNullOrEmpty(umMorada.Telemovel), DBNull.Value, umMorada.Telemovel))
            comm.Parameters.AddWithValue("@Morada1", IIf(String.IsNullOrEmpty(umMorada.Morada1), DBNull.Value, umMorada.Morada1))
            comm.Parameters.AddWithValue("@Morada2", IIf(String.IsNullOrEmpty(umMorada.Morada2), DBNull.Value, umMorada.Morada2))
            comm.Parameters.AddWithValue("@CodigoPostal", IIf(String.IsNullOrEmpty(umMorada.CodigoPostal), DBNull.Value, umMorada.CodigoPostal))
            comm.Parameters.AddWithValue("@Cidade", IIf(String.IsNullOrEmpty(umMorada.Cidade), DBNull.Value, umMorada.Cidade))
            comm.Parameters.AddWithValue("@Pais", IIf(String.IsNullOrEmpty(umMorada.Pais), DBNull.Value, umMorada.Pais))
            comm.Parameters.AddWithValue("@Estado", IIf(String.IsNullOrEmpty(umMorada.Estado), DBNull.Value, umMorada.Estado))
            comm.Parameters.AddWithValue("@Email", IIf(String.IsNullOrEmpty(umMorada.Email), DBNull.Value, umMorada.Email))

            comm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Works like Inserir, with the same key generation and NULL mapping, but calls GravarMorada on
    ''' the caller's connection and transaction.
    ''' </summary>
    Public Sub Gravar(umMorada As clsMorada, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using comm As New SqlCommand("GravarMorada", conn, trans)
            comm.CommandType = CommandType.StoredProcedure
            ' If Morada is missing, it gets a fresh Guid here, and the caller can read that key
            ' from umMorada once the call returns.
            If umMorada.Morada Is Nothing Then umMorada.Morada = Guid.NewGuid
            comm.Parameters.AddWithValue("@Morada", If(umMorada.Morada, Guid.NewGuid))
            comm.Parameters.AddWithValue("@Nome", IIf(String.IsNullOrEmpty(umMorada.Nome), DBNull.Value, umMorada.Nome))
            comm.Parameters.AddWithValue("@Contacto", IIf(String.IsNullOrEmpty(umMorada.Contacto), DBNull.Value, umMorada.Contacto))
            comm.Parameters.AddWithValue("@Telefone", IIf(String.IsNullOrEmpty(umMorada.Telefone), DBNull.Value, umMorada.Telefone))
            comm.Parameters.AddWithValue("@Telemovel", IIf(String.IsNullOrEmpty(umMorada.Telemovel), DBNull.Value, umMorada.Telemovel))
            comm.Parameters.AddWithValue("@Morada1", IIf(String.IsNullOrEmpty(umMorada.Morada1), DBNull.Value, umMorada.Morada1))
            comm.Parameters.AddWithValue("@Morada2", IIf(String.IsNullOrEmpty(umMorada.Morada2), DBNull.Value, umMorada.Morada2))
            comm.Parameters.AddWithValue("@CodigoPostal", IIf(String.IsNullOrEmpty(umMorada.CodigoPostal), DBNull.Value, umMorada.CodigoPostal))
            comm.Parameters.AddWithValue("@Cidade", IIf(String.IsNullOrEmpty(umMorada.Cidade), DBNull.Value, umMorada.Cidade))
            comm.Parameters.AddWithValue("@Pais", IIf(String.IsNullOrEmpty(umMorada.Pais), DBNull.Value, umMorada.Pais))
            comm.Parameters.AddWithValue("@Estado", IIf(String.IsNullOrEmpty(umMorada.Estado), DBNull.Value, umMorada.Estado))
            comm.Parameters.AddWithValue("@Email", IIf(String.IsNullOrEmpty(umMorada.Email), DBNull.Value, umMorada.Email))
            comm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Opens a new connection from StringCnn and never uses conn or trans. The delete therefore
    ''' runs apart from any transaction the caller has open, and a later rollback by the caller does
    ''' not undo it.
    ''' </summary>
    Public Sub Eliminar(Morada As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using comm As New SqlCommand("Eliminar_Morada", cnn)
                comm.CommandType = CommandType.StoredProcedure
                comm.Parameters.AddWithValue("@Morada", Morada)
                comm.ExecuteNonQuery()
                ' The Using blocks would close and dispose the connection anyway, so this explicit
                ' Close only ends it a little earlier.
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Unlike Inserir and Gravar, this does not create a key. umMorada.Morada must already identify
    ''' the row that Alterar_Morada updates.
    ''' </summary>
    Public Sub Alterar(umMorada As clsMorada, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using comm As New SqlCommand("Alterar_Morada", conn, trans)
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.AddWithValue("@Morada", umMorada.Morada)
            ' Text fields follow the same rule as in Inserir: an empty string or Nothing becomes
            ' NULL, so an update can clear a column by blanking the field.
            comm.Parameters.AddWithValue("@Nome", IIf(String.IsNullOrEmpty(umMorada.Nome), DBNull.Value, umMorada.Nome))
            comm.Parameters.AddWithValue("@Contacto", IIf(String.IsNullOrEmpty(umMorada.Contacto), DBNull.Value, umMorada.Contacto))
            comm.Parameters.AddWithValue("@Telefone", IIf(String.IsNullOrEmpty(umMorada.Telefone), DBNull.Value, umMorada.Telefone))
            comm.Parameters.AddWithValue("@Telemovel", IIf(String.IsNullOrEmpty(umMorada.Telemovel), DBNull.Value, umMorada.Telemovel))
            comm.Parameters.AddWithValue("@Morada1", IIf(String.IsNullOrEmpty(umMorada.Morada1), DBNull.Value, umMorada.Morada1))
            comm.Parameters.AddWithValue("@Morada2", IIf(String.IsNullOrEmpty(umMorada.Morada2), DBNull.Value, umMorada.Morada2))
            comm.Parameters.AddWithValue("@CodigoPostal", IIf(String.IsNullOrEmpty(umMorada.CodigoPostal), DBNull.Value, umMorada.CodigoPostal))
            comm.Parameters.AddWithValue("@Cidade", IIf(String.IsNullOrEmpty(umMorada.Cidade), DBNull.Value, umMorada.Cidade))
            comm.Parameters.AddWithValue("@Pais", IIf(String.IsNullOrEmpty(umMorada.Pais), DBNull.Value, umMorada.Pais))
            comm.Parameters.AddWithValue("@Estado", IIf(String.IsNullOrEmpty(umMorada.Estado), DBNull.Value, umMorada.Estado))
            comm.Parameters.AddWithValue("@Email", IIf(String.IsNullOrEmpty(umMorada.Email), DBNull.Value, umMorada.Email))
            comm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads every row that ver_Moradas returns, using its own connection; conn and trans play no
    ''' part. If the procedure returns no rows, the result is an empty list rather than Nothing.
    ''' </summary>
    Public Function Lista(Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsMorada)
        Dim lstMorada As New List(Of clsMorada)
        Using dt As New DataTable
            Using myCnn As New SqlConnection(StringCnn)
                myCnn.Open()
                Using da As New SqlDataAdapter("ver_Moradas", myCnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Fill loads all rows into memory before the connection closes, so the mapping
                    ' below runs with no connection open.
                    da.Fill(dt)
                    myCnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    ' ToType from dalBase builds one clsMorada from each row. An empty string is
                    ' passed as its second argument.
                    Dim umMorada As clsMorada = ToType(Of clsMorada)(dr, "")
                    lstMorada.Add(umMorada)
                Next
            End If
        End Using
        Return lstMorada
    End Function

    ''' <summary>
    ''' Loads a single address by its Guid through ver_Morada, again on its own connection and not
    ''' on conn or trans.
    ''' </summary>
    Public Function Ficha(Morada As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As clsMorada
        Dim umMorada As clsMorada = Nothing
        Using dt As New DataTable
            Using myCnn As New SqlConnection(StringCnn)
                myCnn.Open()
                Using da As New SqlDataAdapter("ver_Morada", myCnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Morada", Morada)
                    da.Fill(dt)
                    myCnn.Close()
                End Using
            End Using
            ' getFicha from dalBase turns the filled table into one clsMorada. What it returns
            ' when no row matches is decided there, and Ficha passes that result on unchanged.
            umMorada = getFicha(Of clsMorada)(dt, "")
        End Using
        Return umMorada
    End Function

    ''' <summary>
    ''' Reads the list of address types from getTiposMorada. This method takes no connection
    ''' parameters and always uses StringCnn.
    ''' </summary>
    Public Function TiposMorada() As List(Of TipoMorada)
        Dim lst As List(Of TipoMorada)
        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTiposMorada", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            ' getLista from dalBase maps every row of the table to a TipoMorada. The empty string
            ' is passed as its second argument, the same as in the other reads.
            lst = getLista(Of TipoMorada)(dt, "")
        End Using
        Return lst
    End Function
End Class
