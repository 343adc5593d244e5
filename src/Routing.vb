''' <summary>
''' Moves routing and object-tracking records between in-memory lists and SQL Server stored
''' procedures, and reads update lists and POD rows back out. Each public Inserir copies its list
''' into a DataTable whose column order matches a table-valued parameter. It then hands rows in
''' batches to a private helper, which opens its own connection and transaction, calls the procedure
''' and commits. The read methods each open a connection, fill a DataTable from a procedure and pass
''' it to DALConn.getLista for conversion into typed objects. GetInstance creates one instance on
''' first use and reuses it.
''' </summary>
Public Class Routing
    Inherits dalBase

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; it stays Nothing until the first call.
    ''' </summary>
    Private Shared MinhaInstancia As Routing
    Public Shared Function GetInstance() As Routing
        ' The object is created only on the first call, so every later call returns that same
        ' object.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Routing()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Sends tracking events to InserirTransportaObjectTracking after filtering and cleaning them.
    ''' Each accepted event is written by its own helper call, and a failing call is caught so that
    ''' the remaining events are still sent.
    ''' </summary>
    Public Sub Inserir(ByVal Lista As List(Of Classes.TransportaObjectTracking))
        ' Columns are added in the order the table-valued parameter expects, because SQL Server
        ' matches DataTable columns to the table type by position, not by name. Reordering or
        ' inserting a column here shifts every value after it.
        Dim Linhas As New Data.DataTable("Linhas")
        Linhas.Columns.Add("Id", System.Type.GetType("System.Int32"))
        Linhas.Columns.Add("ObjectIdentifier", System.Type.GetType("System.String"))
        Linhas.Columns.Add("BookingNumber", System.Type.GetType("System.String"))
        Linhas.Columns.Add("Observations", System.Type.GetType("System.String"))
        Linhas.Columns.Add("EventOn", System.Type.GetType("System.DateTime"))
        Linhas.Columns.Add("ScanCode", System.Type.GetType("System.String"))
        Linhas.Columns.Add("PODLink", System.Type.GetType("System.String"))
        Linhas.Columns.Add("DNLink", System.Type.GetType("System.String"))
        Linhas.Columns.Add("RowVersion", System.Type.GetType("System.String")) : Linhas.Columns.Add("IsDeleted", System.Type.GetType("System.Boolean"))


        Dim i As Integer = 0
        Lista.ForEach(Sub(Estado)
                          ' Keeps an event only when its identifier does not start with "702", is
                          ' shorter than 16 characters, and its booking number differs from the
                          ' one literal excluded here. For example, "ABC123" is kept, while
                          ' "7021234" or any 16-character identifier is skipped. ObjectIdentifier
                          ' must not be Nothing, since StartsWith is called on it.
                          If (Not Estado.ObjectIdentifier.StartsWith("702") AndAlso Estado.ObjectIdentifier.Length < 16) And Estado.BookingNumber <> "5600073388000011961" Then
                              ' The regex strips every character other than an ASCII letter, digit
                              ' or space from the identifier, so "AB-12/3" is written as "AB123".
                              Linhas.Rows.Add(i,
                                              System.Text.RegularExpressions.Regex.Replace(Estado.ObjectIdentifier, "[^a-zA-Z0-9 ]", ""),
                                              Estado.BookingNumber, Estado.Observations, Estado.EventOn,
                                              Estado.ScanCode, Estado.PODLink, Estado.DNLink,
                                              Estado.RowVersion, Estado.IsDeleted)

                              i += 1
                              ' i was incremented just above, so this test passes for every
                              ' accepted row. The table therefore holds one row when the helper
                              ' runs, and the Finally resets i and empties the table whether or
                              ' not the call threw.
                              If i > 0 Then
                                  ' Any exception from the helper is caught and discarded here, so
                                  ' one failing event does not stop the ForEach. By this point the
                                  ' helper has already rolled that event's transaction back.
                                  Try
                                      InserirObjectTrackingTable(Linhas)
                                  Catch ex As Exception
                                  Finally
                                      i = 0
                                      Linhas.Rows.Clear()
                                  End Try
                              End If
                          End If
                      End Sub)

        If Linhas.Rows.Count > 0 Then
            InserirObjectTrackingTable(Linhas)
        End If
    End Sub

    ''' <summary>
    ''' Writes one batch inside its own connection and transaction. The commit happens only after
    ''' ExecuteNonQuery returns; if the procedure throws, the uncommitted transaction is rolled back
    ''' as it is disposed and the exception goes to the caller.
    ''' </summary>
    Private Sub InserirObjectTrackingTable(ByVal Dados As Data.DataTable)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using transaction As Data.SqlClient.SqlTransaction = cnn.BeginTransaction
                Try
                    Using cmd As New Data.SqlClient.SqlCommand("InserirTransportaObjectTracking", cnn, transaction)
                        cmd.CommandType = CommandType.StoredProcedure
                        ' CommandTimeout is in seconds, so this procedure may run for up to 2600
                        ' seconds instead of the 30-second default used by InserirRoutingTable.
                        cmd.CommandTimeout = 2600
                        ' The DataTable is sent as a table-valued parameter, so every row in the
                        ' batch reaches the procedure in one round trip.
                        cmd.Parameters.Add("@Linhas", SqlDbType.Structured).Value = Dados
                        cmd.ExecuteNonQuery()
                    End Using
                    transaction.Commit()
                    cnn.Close()
                Catch ex As Exception
                    Throw ex
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends routing rows to InserirTransportaRouting in batches. Each batch commits on its own, so
    ''' an exception from a later batch leaves this method mid-loop while earlier batches stay
    ''' saved.
    ''' </summary>
    Public Sub Inserir(ByVal Lista As List(Of Classes.TransportaRouting))
        Dim Linhas As New Data.DataTable("Linhas")
        Linhas.Columns.Add("ID", System.Type.GetType("System.Int32"))
        Linhas.Columns.Add("Pais", System.Type.GetType("System.String"))
        Linhas.Columns.Add("CodigoPostal", System.Type.GetType("System.String"))
        Linhas.Columns.Add("Localizacao", System.Type.GetType("System.String"))
        Linhas.Columns.Add("Servico", System.Type.GetType("System.String"))
        Linhas.Columns.Add("DeliveryOfficeCode", System.Type.GetType("System.String"))
        Linhas.Columns.Add("RouteCode", System.Type.GetType("System.String"))
        ' The three pickup columns are TimeSpan and hold only a time of day, filled from the
        ' TimeOfDay values below.
        Linhas.Columns.Add("PickupCutOff", System.Type.GetType("System.TimeSpan"))
        Linhas.Columns.Add("PickupWindowsStart", System.Type.GetType("System.TimeSpan"))
        Linhas.Columns.Add("PickupWindowsEnd", System.Type.GetType("System.TimeSpan"))
        Linhas.Columns.Add("RowVersion", System.Type.GetType("System.String")) : Linhas.Columns.Add("IsDeleted", System.Type.GetType("System.Boolean"))

        Dim i As Integer = 0
        Lista.ForEach(Sub(rota)
                          ' ID is the row's position within the current batch and restarts at 0
                          ' after each flush. The pickup values are reduced to TimeOfDay, which
                          ' drops their date, so a cut-off at 14:30 on any day is stored as
                          ' 14:30:00.
                          Linhas.Rows.Add(i,
                                          rota.Pais,
                                          rota.CodigoPostal,
                                          rota.Localizacao,
                                          rota.Servico,
                                          rota.DeliveryOfficeCode,
                                          rota.RouteCode,
                                          rota.PickupCutOff.TimeOfDay,
                                          rota.PickupWindowsStart.TimeOfDay,
                                          rota.PickupWindowsEnd.TimeOfDay,
                                          rota.RowVersion, rota.IsDeleted
                                          )

                          i += 1
                          ' The flush happens once i exceeds 2000, so full batches hold 2001 rows.
                          ' For example, 4500 routes are sent as 2001 and 2001 rows, and the last
                          ' 498 go in the call after the loop.
                          If i > 2000 Then
                              InserirRoutingTable(Linhas)
                              i = 0
                              Linhas.Rows.Clear()
                          End If
                      End Sub)

        ' Sends the rows left after the last full batch; an empty input list makes no database
        ' call at all.
        If Linhas.Rows.Count > 0 Then
            InserirRoutingTable(Linhas)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same transaction pattern as InserirObjectTrackingTable, but sets no
    ''' CommandTimeout, so the 30-second default applies. It has no Catch either: a failure
    ''' propagates straight out after the uncommitted transaction is rolled back on disposal.
    ''' </summary>
    Private Sub InserirRoutingTable(ByVal Dados As Data.DataTable)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using transaction As Data.SqlClient.SqlTransaction = cnn.BeginTransaction
                Using cmd As New Data.SqlClient.SqlCommand("InserirTransportaRouting", cnn, transaction)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@Linhas", SqlDbType.Structured).Value = Dados
                    cmd.ExecuteNonQuery()
                End Using
                transaction.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub

    Public Function ListaAtualizacaoRouting(ByVal Data As DateTime) As List(Of Classes.TransportaRouting)
        Dim lista As List(Of Classes.TransportaRouting) = Nothing

        Using ds As New System.Data.DataTable
            Using cnn As New System.Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New System.Data.SqlClient.SqlDataAdapter("getListaAtualizacaoRouting", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                lista = DALConn.getLista(Of Classes.TransportaRouting)(ds, "")
            End If
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Uses the same read pattern as ListaAtualizacaoRouting, against its own procedure and row
    ''' type.
    ''' </summary>
    Public Function ListaAtualizacaoEnvialiaAgencias(ByVal Data As DateTime) As List(Of Classes.EnvialiaAgencia)
        Dim lista As List(Of Classes.EnvialiaAgencia) = Nothing

        Using ds As New System.Data.DataTable
            Using cnn As New System.Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New System.Data.SqlClient.SqlDataAdapter("getListaAtualizacaoEnvialiaAgencias", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                lista = DALConn.getLista(Of Classes.EnvialiaAgencia)(ds, "")
            End If
        End Using

        Return lista
    End Function

    Public Function ListaAtualizacaoEnvialiaCodigosPostaisAgencias(ByVal Data As DateTime) As List(Of Classes.EnvialiaCodigoPostalAgencia)
        Dim lista As List(Of Classes.EnvialiaCodigoPostalAgencia) = Nothing

        Using ds As New System.Data.DataTable
            Using cnn As New System.Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New System.Data.SqlClient.SqlDataAdapter("getListaAtualizacaoEnvialiaCodigosPostaisAgencias", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                lista = DALConn.getLista(Of Classes.EnvialiaCodigoPostalAgencia)(ds, "")
            End If
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Reads POD rows from a procedure that takes no parameters and converts them with
    ''' DALConn.getLista.
    ''' </summary>
    Public Function getPODs() As List(Of Classes.GoExpressPOD)
        Dim lista As List(Of Classes.GoExpressPOD)
        Using ds As New Data.DataTable
            Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New Data.SqlClient.SqlDataAdapter("getGoExpressPODs", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            lista = DALConn.getLista(Of Classes.GoExpressPOD)(ds, "")
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Deletes the given PODs in one transaction, passing all their IDs to the procedure as a
    ''' single XML string.
    ''' </summary>
    Public Sub deletePods(ByVal IDs As List(Of Guid))
        Using ds As New Data.DataTable
            Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using transaction As Data.SqlClient.SqlTransaction = cnn.BeginTransaction
                    Using cmd As New Data.SqlClient.SqlCommand("deleteGoExpressPODs", cnn, transaction)
                        cmd.CommandType = Data.CommandType.StoredProcedure
                        ' Builds the XML by placing each GUID's default string form between ID
                        ' tags, so IDs g1 and g2 become <PODS><ID>g1</ID><ID>g2</ID></PODS>. An
                        ' empty list still yields one empty ID element. IDs must not be Nothing,
                        ' since ToArray is called on it.
                        cmd.Parameters.AddWithValue("@PODs", "<PODS><ID>" & String.Join("</ID><ID>", IDs.ToArray) & "</ID></PODS>")
                        cmd.ExecuteNonQuery()
                    End Using
                    transaction.Commit()
                    cnn.Close()
                End Using
            End Using
        End Using
    End Sub

End Class
