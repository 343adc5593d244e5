' Data access for state rows keyed by Carta_Porte and Serie. Each method runs one stored procedure
' and maps its result into clsCP_Estados or NotificacaoEstado objects. Writes, and the reads that
' return clsCP_Estados by key, go through defaultDB. The notification, client tracking and ID
' lookups open their own SqlConnection from StringCnn and fill a DataTable. GetInstance hands out
' one shared instance created on first use, and the class keeps no other state, so its calls need
' no particular order.
Imports Classes

Public Class dalCP_Estados
    Inherits dalBase
    Private Shared MinhaInstancia As dalCP_Estados
    Public Sub New()
        ' SINGLETON
    End Sub
    Public Shared Function GetInstance() As dalCP_Estados
        ' The instance is created lazily on the first call, and every later call returns that same
        ' object.
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalCP_Estados()
        Return MinhaInstancia
    End Function

	Public Sub Inserir(ByVal umCP_Estado As clsCP_Estados)
		Using CmdInsert As Common.DbCommand = defaultDB.GetStoredProcCommand("Inserir_CP_Estado")
			defaultDB.AddInParameter(CmdInsert, "Carta_Porte", DbType.Int32, umCP_Estado.Carta_Porte)
			' An empty or Nothing Serie, Estado or Observacoes is replaced by DBNull, so both ""
			' and Nothing reach the procedure as NULL. Carta_Porte and Data are sent as they are.
			defaultDB.AddInParameter(CmdInsert, "Serie", DbType.String, If(Not String.IsNullOrEmpty(umCP_Estado.Serie), umCP_Estado.Serie, DBNull.Value))
			defaultDB.AddInParameter(CmdInsert, "Estado", DbType.String, If(Not String.IsNullOrEmpty(umCP_Estado.Estado), umCP_Estado.Estado, DBNull.Value))
			defaultDB.AddInParameter(CmdInsert, "observacoes", DbType.String, If(Not String.IsNullOrEmpty(umCP_Estado.Observacoes), umCP_Estado.Observacoes, DBNull.Value))
			defaultDB.AddInParameter(CmdInsert, "data", DbType.DateTime, umCP_Estado.Data)
            defaultDB.ExecuteNonQuery(CmdInsert)
        End Using
    End Sub

    ''' <summary>
    ''' Every key value is passed unchanged, unlike in Inserir, so an empty Serie or Estado is sent
    ''' as an empty string rather than as NULL.
    ''' </summary>
    Public Sub Eliminar(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal data As Date, ByVal Operador As String)
        Using CmdEliminar As Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_CP_Estado")
            defaultDB.AddInParameter(CmdEliminar, "Carta_Porte", DbType.Int32, Carta_Porte)
            defaultDB.AddInParameter(CmdEliminar, "Serie", DbType.String, Serie)
            defaultDB.AddInParameter(CmdEliminar, "Estado", DbType.String, Estado)
            defaultDB.AddInParameter(CmdEliminar, "data", DbType.DateTime, data)
            defaultDB.AddInParameter(CmdEliminar, "Operador", DbType.String, Operador)
            defaultDB.ExecuteNonQuery(CmdEliminar)
        End Using
    End Sub

    ''' <summary>
    ''' Fetches the state rows that getEstadosPorNotificarCliente returns for one client and hands
    ''' the filled table to getLista, which builds one NotificacaoEstado per row by matching column
    ''' names to property names.
    ''' </summary>
    Public Function ListaPorNotificar(ByVal cliente As String) As List(Of NotificacaoEstado)
        Dim lista As List(Of NotificacaoEstado) = Nothing
        Using dt As New DataTable
            Using sqlConnection1 As New SqlClient.SqlConnection(StringCnn)
                sqlConnection1.Open()
                Using sqlcomm As New SqlClient.SqlDataAdapter("getEstadosPorNotificarCliente", sqlConnection1)
                    sqlcomm.SelectCommand.CommandType = CommandType.StoredProcedure
                    sqlcomm.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    sqlcomm.Fill(dt)

                    ' Fill leaves open a connection that was already open when it started, so it
                    ' is closed here once the rows are loaded.
                    sqlConnection1.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                lista = getLista(Of NotificacaoEstado)(dt)
            End If
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Uses the same parameter mapping as Inserir, including the empty-to-NULL rule for the three
    ''' text fields, but runs Alterar_CP_Estado.
    ''' </summary>
    Public Sub Alterar(ByVal umCP_Estado As clsCP_Estados)
		Using CmdUpdate As Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_CP_Estado")
			defaultDB.AddInParameter(CmdUpdate, "Carta_Porte", DbType.Int32, umCP_Estado.Carta_Porte)
			defaultDB.AddInParameter(CmdUpdate, "Serie", DbType.String, If(Not String.IsNullOrEmpty(umCP_Estado.Serie), umCP_Estado.Serie, DBNull.Value))
			defaultDB.AddInParameter(CmdUpdate, "Estado", DbType.String, If(Not String.IsNullOrEmpty(umCP_Estado.Estado), umCP_Estado.Estado, DBNull.Value))
			defaultDB.AddInParameter(CmdUpdate, "observacoes", DbType.String, If(Not String.IsNullOrEmpty(umCP_Estado.Observacoes), umCP_Estado.Observacoes, DBNull.Value))
			defaultDB.AddInParameter(CmdUpdate, "data", DbType.DateTime, umCP_Estado.Data)
            defaultDB.ExecuteNonQuery(CmdUpdate)
        End Using
    End Sub

    Public Function Lista(ByVal Carta_Porte As Integer, ByVal Serie As String) As List(Of clsCP_Estados)
        ' Assigning to the function name makes Lista the return variable. Because it starts as an
        ' empty list, a caller gets an empty list rather than Nothing when no rows match.
        Lista = New List(Of clsCP_Estados)
        Using cmdSelect As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Carta_Porte_Estados")
            defaultDB.AddInParameter(cmdSelect, "Carta_Porte", DbType.Int32, Carta_Porte)
            defaultDB.AddInParameter(cmdSelect, "Serie", DbType.String, Serie)
            Using Reader As IDataReader = defaultDB.ExecuteReader(cmdSelect)
                If Reader IsNot Nothing Then
                    While Reader.Read
                        Dim umCP_Estado As New clsCP_Estados
                        ' IIf evaluates both of its branches, so each column is read twice. A NULL
                        ' cell becomes Nothing, which for a value-type property turns into that
                        ' type's default, such as 0.
                        umCP_Estado.Carta_Porte = IIf(Reader.Item("Carta_Porte") Is DBNull.Value, Nothing, Reader.Item("Carta_Porte"))
                        umCP_Estado.Serie = IIf(Reader.Item("Serie") Is DBNull.Value, Nothing, Reader.Item("Serie"))
                        umCP_Estado.Estado = IIf(Reader.Item("Estado") Is DBNull.Value, Nothing, Reader.Item("Estado"))
                        umCP_Estado.Observacoes = IIf(Reader.Item("observacoes") Is DBNull.Value, Nothing, Reader.Item("observacoes"))
                        umCP_Estado.Data = IIf(Reader.Item("data") Is DBNull.Value, Nothing, Reader.Item("data"))
                        ' Only this method reads Operador; Tracking and Ficha leave it unset.
                        umCP_Estado.Operador = IIf(Reader.Item("Operador") Is DBNull.Value, Nothing, Reader.Item("Operador"))
                        Lista.Add(umCP_Estado)
                    End While
                End If
            End Using
        End Using
        Return Lista
    End Function

    ''' <summary>
    ''' Uses the same row mapping as Lista, but adds a Validacao filter through
    ''' ver_Carta_Porte_Estados_Validacao and does not read Operador.
    ''' </summary>
    Public Function Tracking(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Validacao As String) As List(Of clsCP_Estados)
        Dim Lista As New List(Of clsCP_Estados)
        Using cmdSelect As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Carta_Porte_Estados_Validacao")
            defaultDB.AddInParameter(cmdSelect, "Carta_Porte", DbType.Int32, Carta_Porte)
            defaultDB.AddInParameter(cmdSelect, "Serie", DbType.String, Serie)
            defaultDB.AddInParameter(cmdSelect, "Validacao", DbType.String, Validacao)
            Using Reader As IDataReader = defaultDB.ExecuteReader(cmdSelect)
                If Reader IsNot Nothing Then
                    While Reader.Read
                        Dim umCP_Estado As New clsCP_Estados
                        umCP_Estado.Carta_Porte = IIf(Reader.Item("Carta_Porte") Is DBNull.Value, Nothing, Reader.Item("Carta_Porte"))
                        umCP_Estado.Serie = IIf(Reader.Item("Serie") Is DBNull.Value, Nothing, Reader.Item("Serie"))
                        umCP_Estado.Estado = IIf(Reader.Item("Estado") Is DBNull.Value, Nothing, Reader.Item("Estado"))
                        umCP_Estado.Observacoes = IIf(Reader.Item("observacoes") Is DBNull.Value, Nothing, Reader.Item("observacoes"))
                        umCP_Estado.Data = IIf(Reader.Item("data") Is DBNull.Value, Nothing, Reader.Item("data"))
                        Lista.Add(umCP_Estado)
                    End While
                End If
            End Using
        End Using
        Return Lista
    End Function

    Public Function Tracking(ByVal Carta_Porte As String, ByVal Cliente As String) As List(Of clsCP_Estados)
		Dim Lista As New List(Of clsCP_Estados)
		Using dt As New DataTable
			Using sqlConnection1 As New SqlClient.SqlConnection(StringCnn)
				sqlConnection1.Open()
				Using sqlcomm As New SqlClient.SqlDataAdapter("ver_Carta_Porte_Estados_Cliente", sqlConnection1)
					sqlcomm.SelectCommand.CommandType = CommandType.StoredProcedure
					sqlcomm.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
					sqlcomm.SelectCommand.Parameters.AddWithValue("@CartaPOrte", Carta_Porte)
					sqlcomm.Fill(dt)
				End Using
			End Using
			If dt IsNot Nothing Then
				For Each row As DataRow In dt.Rows
					Dim umCP_Estado As New clsCP_Estados
					' CInt(Nothing) gives 0, so a NULL Carta_Porte is stored as 0. Likewise
					' CDate(Nothing) below gives Date.MinValue for a NULL data.
					umCP_Estado.Carta_Porte = CInt(IIf(row.Item("Carta_Porte") Is DBNull.Value, Nothing, row.Item("Carta_Porte")))
					umCP_Estado.Serie = CStr(IIf(row.Item("Serie") Is DBNull.Value, Nothing, row.Item("Serie")))
					umCP_Estado.Estado = CStr(IIf(row.Item("Estado") Is DBNull.Value, Nothing, row.Item("Estado")))
					umCP_Estado.Observacoes = CStr(IIf(row.Item("observacoes") Is DBNull.Value, Nothing, row.Item("observacoes")))
					umCP_Estado.Data = CDate(IIf(row.Item("data") Is DBNull.Value, Nothing, row.Item("data")))
					Lista.Add(umCP_Estado)
				Next
			End If
		End Using
		Return Lista
	End Function

    ''' <summary>
    ''' Returns the first row that matches all four key values, or Nothing when the procedure
    ''' returns no row. Any further rows are ignored.
    ''' </summary>
    Public Function Ficha(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal data As Date) As clsCP_Estados
        Ficha = Nothing
        Using cmdSelect As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_CP_Estado")
            defaultDB.AddInParameter(cmdSelect, "Carta_Porte", DbType.Int32, Carta_Porte)
            defaultDB.AddInParameter(cmdSelect, "Serie", DbType.String, Serie)
            defaultDB.AddInParameter(cmdSelect, "Estado", DbType.String, Estado)
            defaultDB.AddInParameter(cmdSelect, "data", DbType.DateTime, data)
            Using Reader As IDataReader = defaultDB.ExecuteReader(cmdSelect)
                If Reader IsNot Nothing Then
                    If Reader.Read Then
                        Ficha = New clsCP_Estados
                        Ficha.Carta_Porte = IIf(Reader.Item("Carta_Porte") Is DBNull.Value, Nothing, Reader.Item("Carta_Porte"))
                        Ficha.Serie = IIf(Reader.Item("Serie") Is DBNull.Value, Nothing, Reader.Item("Serie"))
                        Ficha.Estado = IIf(Reader.Item("Estado") Is DBNull.Value, Nothing, Reader.Item("Estado"))
                        Ficha.Observacoes = IIf(Reader.Item("observacoes") Is DBNull.Value, Nothing, Reader.Item("observacoes"))
                        Ficha.Data = IIf(Reader.Item("data") Is DBNull.Value, Nothing, Reader.Item("data"))
                    End If
                End If
            End Using
        End Using
        Return Ficha
    End Function

    Public Sub RegistarNotificacao(ByVal Estados As List(Of Long))
        ' A Nothing or empty list returns without touching the database. Otherwise all ids are
        ' sent together in a single call.
        If Estados IsNot Nothing AndAlso Estados.Count > 0 Then
            Using dt As New DataTable

                Using conn As New SqlClient.SqlConnection(StringCnn)
                    conn.Open()

                    Using comm As New SqlClient.SqlCommand("RegistarNotificacaoEstado", conn)
                        comm.CommandType = CommandType.StoredProcedure

                        ' For ids 5 and 9 the parameter value is
                        ' <Estados><Estado>5</Estado><Estado>9</Estado></Estados>.
                        comm.Parameters.AddWithValue("@Estados", ("<Estados><Estado>" & String.Join("</Estado><Estado>", Estados.ToArray) & "</Estado></Estados>"))

                        comm.ExecuteNonQuery()

                        conn.Close()
                    End Using
                End Using
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Returns the raw DataTable from ver_Carta_Porte_Estados_ID, which is empty when nothing
    ''' matches.
    ''' </summary>
    Public Function Ver_Estados_ID(ByVal ID As String) As DataTable
        Dim Ficheiro As New DataTable

        Using conn As New SqlClient.SqlConnection(StringCnn)
            conn.Open()

            Using comm As New SqlClient.SqlDataAdapter("ver_Carta_Porte_Estados_ID", conn)
                comm.SelectCommand.CommandType = CommandType.StoredProcedure

                ' New Guid throws a FormatException before the query runs when ID is not valid
                ' GUID text, and an ArgumentNullException when ID is Nothing.
                comm.SelectCommand.Parameters.AddWithValue("@ID", New Guid(ID))

                comm.Fill(Ficheiro)

                conn.Close()
            End Using
        End Using

        Return Ficheiro
    End Function

End Class
