' Reads and writes address records through stored procedures, using either the inherited defaultDB
' or a direct SqlConnection built from StringCnn. Writes send empty or Nothing strings as DBNull,
' and reads turn DBNull back into Nothing, so an empty string does not survive a save and reload.
' Inserir_Lista runs Eliminar_Todos and then Inserir once per item on one transaction, so
' replacing a user's addresses either completes fully or leaves the old set in place. Shared Load
' and the Guid overload of Ficha build objects from DataRow or DataTable input rather than from a
' reader.
Imports Classes
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Public Class dalEnderecos
    Inherits dalBase
    ''' <summary>
    ''' Holds the single instance. It is created on the first GetInstance call, and every later call
    ''' reuses it.
    ''' </summary>
    Private Shared MinhaInstancia As dalEnderecos

    ''' <summary>
    ''' Lazily creates the shared instance without any locking. Callers all end up sharing one
    ''' object, whose only state is what dalBase provides.
    ''' </summary>
    Public Shared Function GetInstance() As dalEnderecos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalEnderecos
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' The list itself is not changed, even though it is passed ByRef. Username's addresses are
    ''' replaced by the list's, each item's Cliente set to Username.
    ''' </summary>
    Public Sub Inserir_Lista(ByRef lista As List(Of clsEnderecos), ByVal Username As String)
        ' The connection is opened explicitly because BeginTransaction needs an open connection.
        ' Every command in the loop must use this same connection through t.
        Using cn As Common.DbConnection = defaultDB.CreateConnection
            cn.Open()
            Using t As Common.DbTransaction = cn.BeginTransaction
                ' The deletion runs first, on the same transaction. If any later Inserir throws,
                ' Commit is never reached. Disposing t then rolls back the deletion as well, so
                ' the user keeps their old addresses.
                Me.Eliminar_Todos(Username, t)
                For Each item As clsEnderecos In lista
                    ' This assigns Cliente on the caller's own objects, so those items still carry
                    ' Username after the call returns.
                    item.Cliente = Username
                    Me.Inserir(item, t)
                Next
                ' An empty lista still commits the deletion, which leaves Username with no
                ' addresses at all.
                t.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Picks the stored procedure based on whether the object already carries an ID. When trans is
    ''' supplied, the insert joins that transaction.
    ''' </summary>
    Public Sub Inserir(ByVal umEndereco As clsEnderecos, Optional ByVal trans As Common.DbTransaction = Nothing)
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Inserir_Endereco")
            ' With ID_Endereco empty, the call goes to Inserir_Endereco with no ID parameter. With
            ' a value, it goes to Inserir_Endereco_2 with that value passed as a Guid. New Guid
            ' throws FormatException if the text is not a valid GUID.
            If Not String.IsNullOrEmpty(umEndereco.ID_Endereco) Then
                cmd.CommandText = "Inserir_Endereco_2"
                defaultDB.AddInParameter(cmd, "ID_Endereco", DbType.Guid, New System.Guid(umEndereco.ID_Endereco))
            End If
            ' Each text field is sent as DBNull when it is Nothing or "". For example, Morada2 =
            ' "" is stored as NULL and comes back from Lista or Ficha as Nothing.
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Cliente), umEndereco.Cliente, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Codigo", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Codigo), umEndereco.Codigo, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Nome), umEndereco.Nome, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Contacto", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Contacto), umEndereco.Contacto, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Telefone", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Telefone), umEndereco.Telefone, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Morada1", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Morada1), umEndereco.Morada1, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Morada2", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Morada2), umEndereco.Morada2, DBNull.Value))
            defaultDB.AddInParameter(cmd, "CodigoPostal", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.CodigoPostal), umEndereco.CodigoPostal, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Cidade", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Cidade), umEndereco.Cidade, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Pais), umEndereco.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Email", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Email), umEndereco.Email, DBNull.Value))
            defaultDB.AddInParameter(cmd, "USA_Estado", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.USA_Estado), umEndereco.USA_Estado, DBNull.Value))

            ' With no transaction, defaultDB runs the command on a connection of its own. With
            ' one, the command runs on the transaction's connection, which Inserir_Lista needs so
            ' it can see its own deletion.
            If trans Is Nothing Then
                defaultDB.ExecuteNonQuery(cmd)
            Else
                defaultDB.ExecuteNonQuery(cmd, trans)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by ID alone and does not check whether any row was affected. ID_Endereco must be a
    ''' valid GUID string, or New Guid throws before the command runs.
    ''' </summary>
    Public Sub Eliminar(ByVal ID_Endereco As String)
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Endereco")
            defaultDB.AddInParameter(cmd, "ID_Endereco", DbType.Guid, New System.Guid(ID_Endereco))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' This overload limits the delete to the given Cliente and reports a miss. An ID that belongs
    ''' to another client, or one that does not exist, makes it throw.
    ''' </summary>
    Public Sub Eliminar(ByVal ID_Endereco As String, ByVal Cliente As String)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using oCmd As New SqlCommand("EliminarClienteEndereco", cn)
                oCmd.CommandType = CommandType.StoredProcedure
                oCmd.Parameters.AddWithValue("ID_Endereco", New Guid(ID_Endereco))
                oCmd.Parameters.AddWithValue("Cliente", Cliente)
                ' The check relies on the procedure reporting its row count. With NOCOUNT on,
                ' ExecuteNonQuery returns -1, and this line would throw even after a successful
                ' delete.
                If oCmd.ExecuteNonQuery <= 0 Then Throw New Exception("O endereço não foi encontrado!")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes every address for Username. The optional trans lets Inserir_Lista run this deletion
    ''' inside its own transaction.
    ''' </summary>
    Public Sub Eliminar_Todos(ByVal Username As String, Optional ByVal trans As Common.DbTransaction = Nothing)
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Endereco_Utilizador")
            defaultDB.AddInParameter(cmd, "Username", DbType.String, Username)
            If trans Is Nothing Then
                defaultDB.ExecuteNonQuery(cmd)
            Else
                defaultDB.ExecuteNonQuery(cmd, trans)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Updates by ID_Endereco, which must be a valid GUID string. Cliente is not sent, so this
    ''' method cannot move an address to another client. An empty property is sent as DBNull rather
    ''' than left out.
    ''' </summary>
    Public Sub Alterar(ByVal umEndereco As clsEnderecos)
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_Endereco")
            defaultDB.AddInParameter(cmd, "ID_Endereco", DbType.Guid, New System.Guid(umEndereco.ID_Endereco))
            defaultDB.AddInParameter(cmd, "Codigo", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Codigo), umEndereco.Codigo, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Nome), umEndereco.Nome, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Contacto", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Contacto), umEndereco.Contacto, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Telefone", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Telefone), umEndereco.Telefone, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Morada1", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Morada1), umEndereco.Morada1, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Morada2", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Morada2), umEndereco.Morada2, DBNull.Value))
            defaultDB.AddInParameter(cmd, "CodigoPostal", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.CodigoPostal), umEndereco.CodigoPostal, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Cidade", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Cidade), umEndereco.Cidade, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Pais), umEndereco.Pais, DBNull.Value))
            defaultDB.AddInParameter(cmd, "Email", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.Email), umEndereco.Email, DBNull.Value))
            defaultDB.AddInParameter(cmd, "USA_Estado", DbType.String, If(Not String.IsNullOrEmpty(umEndereco.USA_Estado), umEndereco.USA_Estado, DBNull.Value))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a DataTable first, and the connection is closed before any rows are mapped. When the
    ''' client has no rows, the result is an empty list, never Nothing.
    ''' </summary>
    Public Function Lista(ByVal Cliente As String) As List(Of clsEnderecos)
        Dim aLista As New List(Of clsEnderecos)
        Using dt As New DataTable
            Using cn As SqlConnection = New SqlConnection(StringCnn)
                cn.Open()
                Using da = New SqlDataAdapter("ver_Enderecos", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The SqlClient paths name parameters with "@", while the defaultDB paths pass
                    ' bare names. Keep each style with its own access path.
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each Registo As DataRow In dt.Rows
                    Dim Endereco As New clsEnderecos
                    ' IIf evaluates both branches. The ToString call therefore runs even for
                    ' DBNull, where it yields "" and is then discarded. A Guid column becomes its
                    ' hyphenated text form, which Ficha and Eliminar can parse back with New Guid.
                    Endereco.ID_Endereco = IIf(Registo("ID_Endereco") Is DBNull.Value, Nothing, Registo("ID_Endereco").ToString)
                    Endereco.Cliente = IIf(Registo("Cliente") Is DBNull.Value, Nothing, Registo("Cliente"))
                    Endereco.Codigo = IIf(Registo("Codigo") Is DBNull.Value, Nothing, Registo("Codigo"))
                    Endereco.Nome = IIf(Registo("Nome") Is DBNull.Value, Nothing, Registo("Nome"))
                    Endereco.Contacto = IIf(Registo("Contacto") Is DBNull.Value, Nothing, Registo("Contacto"))
                    Endereco.Telefone = IIf(Registo("Telefone") Is DBNull.Value, Nothing, Registo("Telefone"))
                    Endereco.Morada1 = IIf(Registo("Morada1") Is DBNull.Value, Nothing, Registo("Morada1"))
                    Endereco.Morada2 = IIf(Registo("Morada2") Is DBNull.Value, Nothing, Registo("Morada2"))
                    Endereco.CodigoPostal = IIf(Registo("CodigoPostal") Is DBNull.Value, Nothing, Registo("CodigoPostal"))
                    Endereco.Cidade = IIf(Registo("Cidade") Is DBNull.Value, Nothing, Registo("Cidade"))
                    Endereco.Pais = IIf(Registo("Pais") Is DBNull.Value, Nothing, Registo("Pais"))
                    Endereco.Email = IIf(Registo("Email") Is DBNull.Value, Nothing, Registo("Email"))
                    Endereco.USA_Estado = IIf(Registo("USA_Estado") Is DBNull.Value, Nothing, Registo("USA_Estado"))
                    ' PaisNome and EstadoNome are filled only here. The ver_Enderecos result must
                    ' include both columns, or the DataRow indexer throws ArgumentException.
                    Endereco.PaisNome = IIf(Registo("PaisNome") Is DBNull.Value, Nothing, Registo("PaisNome"))
                    Endereco.EstadoNome = IIf(Registo("EstadoNome") Is DBNull.Value, Nothing, Registo("EstadoNome"))
                    aLista.Add(Endereco)
                Next
            End If
        End Using
        Return aLista
    End Function

    ''' <summary>
    ''' Returns Nothing when the procedure yields no row. When it yields several, only the first is
    ''' read. PaisNome and EstadoNome stay unset on this path.
    ''' </summary>
    Public Function Ficha(ByVal ID_Endereco As String) As clsEnderecos
        Dim umEndereco As clsEnderecos = Nothing
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Endereco")
            defaultDB.AddInParameter(cmd, "ID_Endereco", DbType.Guid, New System.Guid(ID_Endereco))
            ' Disposing the reader ends the read before the command is disposed, so the outer
            ' Using must stay around this one.
            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing AndAlso dr.Read Then
                    umEndereco = New clsEnderecos
                    umEndereco.ID_Endereco = IIf(dr("ID_Endereco") Is DBNull.Value, Nothing, dr("ID_Endereco").ToString)
                    umEndereco.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                    umEndereco.Codigo = IIf(dr("Codigo") Is DBNull.Value, Nothing, dr("Codigo"))
                    umEndereco.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    umEndereco.Contacto = IIf(dr("Contacto") Is DBNull.Value, Nothing, dr("Contacto"))
                    umEndereco.Telefone = IIf(dr("Telefone") Is DBNull.Value, Nothing, dr("Telefone"))
                    umEndereco.Morada1 = IIf(dr("Morada1") Is DBNull.Value, Nothing, dr("Morada1"))
                    umEndereco.Morada2 = IIf(dr("Morada2") Is DBNull.Value, Nothing, dr("Morada2"))
                    umEndereco.CodigoPostal = IIf(dr("CodigoPostal") Is DBNull.Value, Nothing, dr("CodigoPostal"))
                    umEndereco.Cidade = IIf(dr("Cidade") Is DBNull.Value, Nothing, dr("Cidade"))
                    umEndereco.Pais = IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))
                    umEndereco.Email = IIf(dr("Email") Is DBNull.Value, Nothing, dr("Email"))
                    umEndereco.USA_Estado = IIf(dr("USA_Estado") Is DBNull.Value, Nothing, dr("USA_Estado"))
                End If
            End Using
        End Using
        Return umEndereco
    End Function

    ''' <summary>
    ''' Looks up an address by client and code instead of by ID. As with the ID overload, the result
    ''' is Nothing when no row matches, and only the first row is used.
    ''' </summary>
    Public Function Ficha(ByVal Cliente As String, ByVal Codigo As String) As clsEnderecos
        Dim umEndereco As clsEnderecos = Nothing
        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Endereco_Codigo")
            defaultDB.AddInParameter(cmd, "Cliente", DbType.String, Cliente)
            defaultDB.AddInParameter(cmd, "Codigo", DbType.String, Codigo)
            Using dr As IDataReader = defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing AndAlso dr.Read Then
                    umEndereco = New clsEnderecos
                    umEndereco.ID_Endereco = IIf(dr("ID_Endereco") Is DBNull.Value, Nothing, dr("ID_Endereco").ToString)
                    umEndereco.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                    umEndereco.Codigo = IIf(dr("Codigo") Is DBNull.Value, Nothing, dr("Codigo"))
                    umEndereco.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    umEndereco.Contacto = IIf(dr("Contacto") Is DBNull.Value, Nothing, dr("Contacto"))
                    umEndereco.Telefone = IIf(dr("Telefone") Is DBNull.Value, Nothing, dr("Telefone"))
                    umEndereco.Morada1 = IIf(dr("Morada1") Is DBNull.Value, Nothing, dr("Morada1"))
                    umEndereco.Morada2 = IIf(dr("Morada2") Is DBNull.Value, Nothing, dr("Morada2"))
                    umEndereco.CodigoPostal = IIf(dr("CodigoPostal") Is DBNull.Value, Nothing, dr("CodigoPostal"))
                    umEndereco.Cidade = IIf(dr("Cidade") Is DBNull.Value, Nothing, dr("Cidade"))
                    umEndereco.Pais = IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))
                    umEndereco.Email = IIf(dr("Email") Is DBNull.Value, Nothing, dr("Email"))
                    umEndereco.USA_Estado = IIf(dr("USA_Estado") Is DBNull.Value, Nothing, dr("USA_Estado"))
                End If
            End Using
        End Using
        Return umEndereco
    End Function
    ''' <summary>
    ''' Builds an address from any DataRow, so a row from a wider result that has only some of these
    ''' columns still works. A missing column leaves its property at the default. A Nothing row
    ''' returns Nothing, and Cliente is never set here.
    ''' </summary>
    Public Shared Function Load(ByVal Registo As DataRow, ByVal Prefixo As String) As clsEnderecos
        Dim ficha As clsEnderecos = Nothing
        If Registo IsNot Nothing Then
            ficha = New clsEnderecos
            With ficha
                ' If() short-circuits, unlike the IIf calls above, so ToString runs only when the
                ' value is not DBNull.
                If Registo.Table.Columns.Contains("ID_Endereco") Then .ID_Endereco = If(Registo("ID_Endereco") Is DBNull.Value, Nothing, Registo("ID_Endereco").ToString)
                ' The Cliente_Final column fills Codigo.
                If Registo.Table.Columns.Contains("Cliente_Final") Then .Codigo = If(Registo("Cliente_Final") Is DBNull.Value, Nothing, Registo("Cliente_Final"))
                If Registo.Table.Columns.Contains("Nome") Then .Nome = If(Registo("Nome") Is DBNull.Value, Nothing, Registo("Nome"))
                If Registo.Table.Columns.Contains("Contacto") Then .Contacto = If(Registo("Contacto") Is DBNull.Value, Nothing, Registo("Contacto"))
                If Registo.Table.Columns.Contains("Telefone") Then .Telefone = If(Registo("Telefone") Is DBNull.Value, Nothing, Registo("Telefone"))
                If Registo.Table.Columns.Contains("Morada1") Then .Morada1 = If(Registo("Morada1") Is DBNull.Value, Nothing, Registo("Morada1"))
                If Registo.Table.Columns.Contains("Morada2") Then .Morada2 = If(Registo("Morada2") Is DBNull.Value, Nothing, Registo("Morada2"))
                If Registo.Table.Columns.Contains("CodigoPostal") Then .CodigoPostal = If(Registo("CodigoPostal") Is DBNull.Value, Nothing, Registo("CodigoPostal"))
                If Registo.Table.Columns.Contains("Cidade") Then .Cidade = If(Registo("Cidade") Is DBNull.Value, Nothing, Registo("Cidade"))
                If Registo.Table.Columns.Contains("Pais") Then .Pais = If(Registo("Pais") Is DBNull.Value, Nothing, Registo("Pais"))
                If Registo.Table.Columns.Contains("Email") Then .Email = If(Registo("Email") Is DBNull.Value, Nothing, Registo("Email"))
                If Registo.Table.Columns.Contains("USA_Estado") Then .USA_Estado = If(Registo("USA_Estado") Is DBNull.Value, Nothing, Registo("USA_Estado"))
            End With
        End If
        Return ficha
    End Function

    ''' <summary>
    ''' The table is filled over SqlClient and then handed to getFicha. Afterwards ID_Endereco is
    ''' taken directly from the first row's text form, so that field does not depend on what
    ''' getFicha assigns.
    ''' </summary>
    Public Function Ficha(Cliente As String, IDEndereco As Guid) As clsEnderecos
        Using dt As New DataTable
            Dim umEndereco As clsEnderecos = Nothing
            Using cn As SqlConnection = New SqlConnection(StringCnn)
                cn.Open()
                Using da = New SqlDataAdapter("getEnderecoCliente", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@ID_Endereco", IDEndereco)
                    da.Fill(dt)
                End Using
            End Using
            umEndereco = getFicha(Of clsEnderecos)(dt, "")
            ' Skips the ID assignment when getFicha returned Nothing or no row came back. In that
            ' case the method returns Nothing.
            If umEndereco IsNot Nothing AndAlso dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                umEndereco.ID_Endereco = IIf(dt.Rows(0)("ID_Endereco") Is DBNull.Value, Nothing, dt.Rows(0)("ID_Endereco").ToString)
            End If
            Return umEndereco
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text. If no row matches Codigo and Utilizador,
    ''' the result is "".
    ''' </summary>
    Public Function VerEnderecoID(ByVal Codigo As String, ByVal Utilizador As String) As String
        Dim output As [Object] = Nothing
        Using cn As SqlConnection = New SqlConnection(StringCnn)
            cn.Open()
            Using cmd = New SqlCommand("Ver_Endereco_ID", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Codigo", Codigo)
                cmd.Parameters.AddWithValue("@Cliente", Utilizador)
                output = cmd.ExecuteScalar()
            End Using
        End Using
        ' ExecuteScalar returns Nothing when the procedure yields no rows. A NULL value instead
        ' arrives as DBNull, whose ToString also gives "". Either way, callers must test for ""
        ' rather than Nothing.
        If output Is Nothing Then
            Return ""
        Else
            Return output.ToString()
        End If
    End Function


End Class
