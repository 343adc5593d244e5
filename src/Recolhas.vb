' Provides the rest of the program with one shared data-access object for recolhas. Each data
' method opens its own SqlConnection from DALConn.StringCnn and calls one named stored procedure,
' either executing it or filling a DataTable or DataSet. Reads turn rows into Recolha objects
' through DALConn.getLista and getFicha, then attach the two addresses held in prefixed columns of
' the same row and, where a second result set exists, the volumes matched on the recolha ID.
' Writes either bind individual fields or pass a whole object or list, serialized by
' TextFormatHelper.SerializeObject, as one parameter. Only Gravar and the expedition-request
' Alterar run their commands inside a transaction.
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.Common.TextFormat

''' <summary>
''' Data-access class built on dalBase; callers reach it through GetInstance rather than
''' constructing it, so all callers share one instance that holds no per-call state.
''' </summary>
Public Class Recolhas
    Inherits dalBase

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; it stays Nothing until the first call
    ''' and is then reused for the life of the process.
    ''' </summary>
    Private Shared MinhaInstancia As Recolhas

    ''' <summary>
    ''' Lazily creates the shared instance on first use and returns the same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As Recolhas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Recolhas
        End If
        Return MinhaInstancia
    End Function

#Region "Inserir Recolha"

    ''' <summary>
    ''' Grava uma recolha
    ''' </summary>
    Private Sub Gravar(umaRecolha As Classes.Recolha)

        ' Opens a dedicated connection so the transaction below is bound to it; the connection is
        ' disposed when the Using block ends, even on error.
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            ' If ExecuteScalar throws, Commit is never reached and disposing the uncommitted
            ' SqlTransaction rolls it back, so a failed save leaves no partial write.
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using q As SqlCommand = New SqlCommand("GravarRecolha", cnn, trans)
                    q.CommandType = Data.CommandType.StoredProcedure
                    ' The whole Recolha, including the Novo flag and ID set by Inserir or Alterar,
                    ' is serialized into one text parameter, so the procedure receives every field
                    ' at once and any property added to Recolha travels without changing this
                    ' call.
                    q.Parameters.AddWithValue("@umaRecolha", Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of Classes.Recolha)(umaRecolha))
                    ' The first column of the first row the procedure returns is written back into
                    ' the object's Recolha property, so after Inserir or Alterar the caller's
                    ' instance carries the value the database assigned.
                    umaRecolha.Recolha = q.ExecuteScalar()

                End Using
                trans.Commit()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Inserir uma recolha
    ''' </summary>
    Public Sub Inserir(umaRecolha As Classes.Recolha)

        ' Novo must be set before Gravar because it is serialized along with the rest of the
        ' object; the procedure sees this flag as part of the payload.
        umaRecolha.Novo = True
        ' A fresh Guid is assigned here, so any ID the caller set beforehand is replaced and each
        ' insert gets a new identity.
        umaRecolha.ID = Guid.NewGuid
        Gravar(umaRecolha)

    End Sub


#End Region
#Region "Alterar Recolha"

    ''' <summary>
    ''' Altera uma recolha
    ''' </summary>
    Public Sub Alterar(umaRecolha As Classes.Recolha)

        ' Marks the payload as an existing record; the ID already on the object is kept and
        ' serialized as is, so it must belong to a saved recolha.
        umaRecolha.Novo = False
        Gravar(umaRecolha)

    End Sub

    ''' <summary>
    ''' Eliminar uma recolha
    ''' </summary>
    Public Sub Eliminar(ID As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        ' Opens its own connection and runs the delete on its own, outside any transaction.
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("EliminarRecolha", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@ID", ID)
                q.ExecuteNonQuery()
                ' Closing here is redundant with the Using blocks, which also close the connection
                ' on the error path.
                cnn.Close()
            End Using
        End Using
    End Sub

#End Region
#Region "Ficha / Lista"

    ''' <summary>
    ''' Retorna uma recolha
    ''' </summary>
    Public Function Ficha(ID As Guid) As Recolha
        ' Stays Nothing when the procedure returns no matching row, so callers must test the
        ' result before use.
        Ficha = Nothing
        ' The DataSet receives several result sets from one procedure call: table 0 holds the
        ' recolha row, table 1 its volumes and table 2 its states.
        Using ds As New Data.DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolha", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    ' Fill creates one DataTable per result set; the indexing below needs at least
                    ' three, and the Tables indexer throws if fewer come back.
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            ' The recolha is built from table 0; the lines below reuse that same table because the
            ' addresses sit on the recolha row as columns with their own prefixes.
            Ficha = DALConn.getFicha(Of Classes.Recolha)(ds.Tables(0))
            If Ficha IsNot Nothing Then
                'Moradas
                Ficha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(ds.Tables(0), "MoradaEntrega_")
                Ficha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(ds.Tables(0), "MoradaRecolha_")
                ' Volumes and states are separate result sets, so they are mapped as whole lists
                ' rather than filtered per recolha, because only one recolha is loaded.
                Ficha.Volumes = DALConn.getLista(Of Classes.RecolhaVolume)(ds.Tables(1))
                Ficha.Estados = DALConn.getLista(Of Classes.ObjectoEstado)(ds.Tables(2))
            End If

        End Using
    End Function
    ''' <summary>
    ''' Retorna uma recolha
    ''' </summary>
    Public Function Ficha(Numero As string) As Recolha
        ' Same loading path as the Guid overload, but the lookup key is the recolha number sent to
        ' verRecolhaNumero; the result is Nothing when no row matches.
        Ficha = Nothing
        Using ds As New Data.DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhaNumero", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Numero", Numero)
                    ' Needs the same three result sets as the Guid overload: recolha with address
                    ' columns, volumes, then states.
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            Ficha = DALConn.getFicha(Of Classes.Recolha)(ds.Tables(0))
            If Ficha IsNot Nothing Then
                'Moradas
                Ficha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(ds.Tables(0), "MoradaEntrega_")
                Ficha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(ds.Tables(0), "MoradaRecolha_")
                Ficha.Volumes = DALConn.getLista(Of Classes.RecolhaVolume)(ds.Tables(1))
                Ficha.Estados = DALConn.getLista(Of Classes.ObjectoEstado)(ds.Tables(2))
            End If

        End Using
    End Function
    ''' <summary>
    ''' Retorna uma lista de recolhas
    ''' </summary>
    Public Function Lista(Filial As String, Tipo As Classes.RecolhaTipos, Optional Empresa As String = "", Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of Classes.Recolha)
        ' Starts as an empty list; it is replaced by the mapped list below, so an empty result set
        ' gives an empty list, not Nothing.
        Dim ListaRecolhas As New List(Of Classes.Recolha)
        Using dtr As New Data.DataTable
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhasEstadoEmpresa", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    ' An empty or Nothing Empresa is sent as SQL NULL rather than an empty string;
                    ' the procedure decides how NULL filters.
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(dtr)
                    cnn.Close()
                End Using
            End Using
            ' Every row becomes one Recolha; the loop below then finds each recolha's own row
            ' again by ID to read its two addresses.
            ListaRecolhas = DALConn.getLista(Of Classes.Recolha)(dtr)
            For Each umaRecolha In ListaRecolhas
                ' Re-selects the source rows whose ID equals this recolha's ID. Example: rows with
                ' IDs A, B and C; for B the query yields only B's row, and the addresses come from
                ' that row.
                Dim dtMoradas = From x As Data.DataRow In dtr Where x("ID") = umaRecolha.ID
                ' CopyToDataTable throws on an empty sequence, so a recolha with no matching row
                ' simply keeps its addresses unset.
                If dtMoradas.Count > 0 Then
                    ' The matching rows are copied into a temporary table because getFicha takes a
                    ' DataTable; the copy is disposed once the two addresses are read.
                    Using dtTemp As Data.DataTable = dtMoradas.CopyToDataTable
                        umaRecolha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaEntrega_")
                        umaRecolha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaRecolha_")
                    End Using
                End If
            Next
        End Using
        Return ListaRecolhas

    End Function

    ''' <summary>
    ''' Same mapping as the overload above, but with a date range; all five filters are sent to
    ''' verRecolhasEstadoEmpresaData, and an empty Empresa again becomes SQL NULL.
    ''' </summary>
    Public Function Lista(Filial As String, Tipo As Classes.RecolhaTipos, Empresa As String, DataInicio As Date, DataFim As Date) As List(Of Classes.Recolha)
        Dim ListaRecolhas As New List(Of Classes.Recolha)
        Using dtr As New Data.DataTable
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhasEstadoEmpresaData", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                    da.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(dtr)
                    cnn.Close()
                End Using
            End Using
            ' Rows are mapped once, then each recolha's addresses are read from its own row
            ' through the ID filter below, as in the overload above.
            ListaRecolhas = DALConn.getLista(Of Classes.Recolha)(dtr)
            For Each umaRecolha In ListaRecolhas
                Dim dtMoradas = From x As Data.DataRow In dtr Where x("ID") = umaRecolha.ID
                If dtMoradas.Count > 0 Then
                    Using dtTemp As Data.DataTable = dtMoradas.CopyToDataTable
                        umaRecolha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaEntrega_")
                        umaRecolha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaRecolha_")
                    End Using
                End If
            Next
        End Using
        Return ListaRecolhas

    End Function

    ''' <summary>
    ''' Retorna uma lista de recolhas
    ''' </summary>
    Public Function Lista(Filial As String, Tipo As Classes.RecolhaTipos, Dia As Date) As List(Of Classes.Recolha)
        ' Unlike the filtered lists above, this procedure returns two result sets, so a DataSet is
        ' used and each recolha also gets its volumes.
        Dim ListaRecolhas As New List(Of Classes.Recolha)
        Using ds As New Data.DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhasDia", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            ' Table 0 holds one row per recolha with address columns; table 1 holds the volumes of
            ' all returned recolhas at once.
            ListaRecolhas = DALConn.getLista(Of Classes.Recolha)(ds.Tables(0))
            ' Volumes are mapped once for the whole day, then split per recolha in the loop, so
            ' there is one query in total rather than one per recolha.
            Dim ListaVolumes = DALConn.getLista(Of Classes.RecolhaVolume)(ds.Tables(1))
            For Each umaRecolha In ListaRecolhas
                Dim dtMoradas = From x As Data.DataRow In ds.Tables(0) Where x("ID") = umaRecolha.ID
                If dtMoradas.Count > 0 Then
                    Using dtTemp As Data.DataTable = dtMoradas.CopyToDataTable
                        umaRecolha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaEntrega_")
                        umaRecolha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaRecolha_")
                    End Using
                End If
                ' Picks the volumes whose Recolha field equals this recolha's ID. Example: volumes
                ' tagged A, A and B give recolha A two volumes and B one; a recolha with none gets
                ' an empty list, not Nothing.
                umaRecolha.Volumes = (From x As RecolhaVolume In ListaVolumes Where x.Recolha = umaRecolha.ID Select x).ToList()
            Next
        End Using
        Return ListaRecolhas

    End Function
    ''' <summary>
    ''' Retorna uma lista de recolhas
    ''' </summary>
    Public Function Lista(Cliente As string, DataInicial as datetime, DataFinal as datetime) As List(Of Classes.Recolha)
        ' Lists one client's recolhas between the two dates; as in the other single-table lists,
        ' only addresses are attached, not volumes.
        Dim ListaRecolhas As New List(Of Classes.Recolha)
        Using dtr As New Data.DataTable
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhasCliente", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicial", DataInicial)
                    da.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    da.Fill(dtr)
                    cnn.Close()
                End Using
            End Using
            ListaRecolhas = DALConn.getLista(Of Classes.Recolha)(dtr)
            For Each umaRecolha In ListaRecolhas
                ' Finds this recolha's own row so the two address prefixes are read from it and
                ' not from another recolha's row.
                Dim dtMoradas = From x As Data.DataRow In dtr Where x("ID") = umaRecolha.ID
                If dtMoradas.Count > 0 Then
                    Using dtTemp As Data.DataTable = dtMoradas.CopyToDataTable
                        umaRecolha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaEntrega_")
                        umaRecolha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaRecolha_")
                    End Using
                End If
            Next
        End Using
        Return ListaRecolhas
    End Function


#End Region

    ''' <summary>
    ''' Saves the pickup data entered for an existing recolha, sending each of the six fields as its
    ''' own parameter after passing it through DALConn.NullValueDB.
    ''' </summary>
    Public Sub RegistarRecolha(umaRecolha As Classes.Recolha)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("RegistarRecolha", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Id", DALConn.NullValueDB(umaRecolha.ID))
                q.Parameters.AddWithValue("@ServicoMarcado", DALConn.NullValueDB(umaRecolha.ServicoMarcado))
                q.Parameters.AddWithValue("@CartaPorteExt", DALConn.NullValueDB(umaRecolha.CartaPorteExt))
                q.Parameters.AddWithValue("@RecolhaExt", DALConn.NullValueDB(umaRecolha.RecolhaExt))
                q.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(umaRecolha.Operador))
                q.Parameters.AddWithValue("@NCaixasMarcadas", DALConn.NullValueDB(umaRecolha.NCaixasMarcadas))
                q.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    Public Sub AlterarEstado(Recolha As Guid, Operador As String, Motivo As String, Estado As RecolhaEstados)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("AlterarRecolhaEstado", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Id", DALConn.NullValueDB(Recolha))
                q.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))
                q.Parameters.AddWithValue("@Estado", DALConn.NullValueDB(Estado))
                q.Parameters.AddWithValue("@Motivo", DALConn.NullValueDB(Motivo))
                q.ExecuteNonQuery()
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Retorna o numero de recolhas pendentes
    ''' </summary>
    Public Function NumeroRecolhasPendentes() As integer
        ' Set to 0 first, so the function returns 0 whenever the scalar cannot be parsed.
        NumeroRecolhasPendentes = 0
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("NumeroRecolhasPendentes", cnn)
                q.CommandType = Data.CommandType.storedprocedure
                ' ExecuteScalar returns an Object; TryParse writes the parsed value straight into
                ' the function result and leaves 0 when the value does not parse as an integer.
                integer.TryParse(q.ExecuteScalar(), NumeroRecolhasPendentes)
                cnn.Close()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Builds transport documents (clsCartas_Porte) with their packages from a procedure returning
    ''' two result sets, mapping each column by hand, with explicit defaults for missing values.
    ''' </summary>
    Public Function getRecolhasTransportaPorExportar() As List(Of clsCartas_Porte)
        ' The result starts empty and stays empty unless exactly two result sets come back.
        getRecolhasTransportaPorExportar = New List(Of clsCartas_Porte)
        Using ds As DataSet = New DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getRecolhasTransportaPorExportar", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                ' Needs exactly two tables: table 0 holds one row per document, table 1 holds the
                ' package rows of all documents.
                If ds.Tables.Count = 2 Then

                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim oCP = New clsCartas_Porte
                        With oCP
                            ' The ID is turned into text; a NULL column leaves it Nothing.
                            .ID = IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString())
                            .Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                            .Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                            .Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                            .Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                            .Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                            .De = IIf(dr("De") Is DBNull.Value, Nothing, dr("De"))
                            .NomeRemetente = IIf(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
                            .TelefoneRemetente = IIf(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
                            .Morada1Remetente = IIf(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
                            .Morada2Remetente = IIf(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
                            .CodigoPostalRemetente = IIf(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
                            .CidadeRemetente = IIf(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
                            .PaisRemetente = IIf(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
                            .Para = IIf(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
                            .NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                            .TelefoneDestinatario = IIf(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
                            .Morada1Destinatario = IIf(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
                            .Morada2Destinatario = IIf(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
                            .CodigoPostalDestinatario = IIf(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
                            .CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                            .PaisDestinatario = IIf(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
                            .Tipo_Destinatario = IIf(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
                            .Contra_Reembolso = IIf(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
                            .Valor = IIf(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
                            ' The percentage defaults to 0 rather than Nothing when the column is
                            ' NULL; the other 0 and False defaults below follow the same pattern
                            ' for numeric and flag columns.
                            .Contra_Reembolso_Percentagem = IIf(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, dr("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = IIf(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
                            .Empresa_Externa = IIf(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = IIf(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
                            .Servico_Ext = IIf(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
                            .Total_Pacotes = IIf(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
                            .Total_Kgs = IIf(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
                            .Relacao = IIf(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
                            .Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = IIf(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, dr("Taxa_Combustivel_Desconto"))
                            .Total = IIf(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
                            .Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
                            .Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                            .Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                            .validacao = IIf(dr("Validacao") Is DBNull.Value, Nothing, dr("Validacao"))
                            .Pri_NumDoc = IIf(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
                            .Pri_TipoDoc = IIf(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
                            .Pri_Serie = IIf(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
                            .Pri_Filial = IIf(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
                            .Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                            .Pedido_Documento = IIf(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = IIf(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
                            ' NULL flags become False, so callers see a plain Boolean even when
                            ' the row holds no value.
                            .Forma_Irregular = IIf(dr("Forma_Irregular") Is DBNull.Value, False, dr("Forma_Irregular"))
                            .Valor_Forma_Irregular = IIf(dr("Valor_Forma_Irregular") Is DBNull.Value, 0, dr("Valor_Forma_Irregular"))
                            .Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                            .Valor_Mercadoria = IIf(dr("Valor_Mercadoria") Is DBNull.Value, 0, dr("Valor_Mercadoria"))
                            .Seguro_Valor = IIf(dr("Seguro_Valor") Is DBNull.Value, 0, dr("Seguro_Valor"))
                            .Seguro_Desconto = IIf(dr("Seguro_Desconto") Is DBNull.Value, 0, dr("Seguro_Desconto"))
                            .USA_EstadoRemetente = IIf(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
                            .USA_EstadoDestinatario = IIf(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
                            .Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, False, dr("Recolha_Entrega"))
                            .Recolha_Pacotes = IIf(dr("Recolha_Pacotes") Is DBNull.Value, 0, dr("Recolha_Pacotes"))
                            .EntregaRecolhaMorada = IIf(dr("EntregaRecolhaMorada") Is DBNull.Value, 0, dr("EntregaRecolhaMorada"))
                            ' Add pacotes
                            For Each drp As DataRow In ds.Tables(1).Rows.Cast(Of Object)().Where(Function(x) x("Carta_Porte") = .Carta_Porte AndAlso x("Serie").ToString().ToLower() = .Serie.ToLower()).ToList()
                                Dim oPacote = New clsCP_Pacotes()
                                ' A NULL column passes Nothing to CShort, CStr or CDec; CShort and
                                ' CDec turn Nothing into 0, and CStr leaves it Nothing.
                                oPacote.Id_Pacote = CShort(If(drp("Id_Pacote") Is DBNull.Value, Nothing, drp("Id_Pacote")))
                                oPacote.Tipo_Pacote = CStr(If(drp("Tipo_Pacote") Is DBNull.Value, Nothing, drp("Tipo_Pacote")))
                                oPacote.Descricao = CStr(If(drp("Descricao") Is DBNull.Value, Nothing, drp("Descricao")))
                                oPacote.Peso = CDec(If(drp("Peso") Is DBNull.Value, Nothing, drp("Peso")))
                                oPacote.Comprimento = CDec(If(drp("Comprimento") Is DBNull.Value, Nothing, drp("Comprimento")))
                                oPacote.Largura = CDec(If(drp("Largura") Is DBNull.Value, Nothing, drp("Largura")))
                                oPacote.Altura = CDec(If(drp("Altura") Is DBNull.Value, Nothing, drp("Altura")))
                                oPacote.Preco = CDec(If(drp("Preco") Is DBNull.Value, Nothing, drp("Preco")))
                                oPacote.PesoV = CDec(If(drp("PesoV") Is DBNull.Value, Nothing, drp("PesoV")))
                                ' Packages are added to the document's own Pacotes collection
                                ' before the document joins the result list.
                                .Pacotes.Add(oPacote)
                            Next
                            ' Each document is added once, after all of its packages are attached.
                            getRecolhasTransportaPorExportar.Add(oCP)
                        End With
                    Next
                End If
            End If
        End Using
    End Function
    ''' <summary>
    ''' Stores the external pickup number and date on one transport document identified by
    ''' Carta_Porte and Serie.
    ''' </summary>
    Public Sub RegistarRecolhaExterna(CartaPorte As Classes.clsCartas_Porte)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("Alterar_CP_Recolha_Dados", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Carta_Porte", CartaPorte.Carta_Porte)
                q.Parameters.AddWithValue("@Serie", CartaPorte.Serie)
                q.Parameters.AddWithValue("@N_Recolha", CartaPorte.N_Recolha)
                q.Parameters.AddWithValue("@Data_Recolha", CartaPorte.Data_Recolha)
                ' These two parameters are always sent as SQL NULL by this method, whatever the
                ' document object holds.
                q.Parameters.AddWithValue("@N_Carta_Porte_Recolha", DBNull.Value)
                q.Parameters.AddWithValue("@Data_Chegada_Recolha", DBNull.Value)
                q.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the volume types available for a recolha, each row mapped to a RecolhaVolume.
    ''' </summary>
    Public Function getTiposVolume() As List(Of RecolhaVolume)
        Using dt As Data.DataTable = New Data.DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getTiposVolumeRecolha", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of RecolhaVolume)(dt)
        End Using
    End Function
    Public Sub AtribuirEstafeta(registo As Classes.AtribuirRecolhaEstafeta)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("RegistarRecolhaEstafeta", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Recolha", registo.Recolha)
                q.Parameters.AddWithValue("@Estafeta", registo.Estafeta)
                q.Parameters.AddWithValue("@Rota", registo.Rota)
                q.Parameters.AddWithValue("@PorDefeito", registo.PorDefeito)
                q.Parameters.AddWithValue("@EstafetaLeitura", registo.Lido)
                q.Parameters.AddWithValue("@Operador", registo.Operador)
                q.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Lists one courier's recolhas for a date; MarcarLido and Operador are passed to the procedure
    ''' along with the filters, so this read may also change data on the server side.
    ''' </summary>
    Public Function Lista(Estafeta As String, Data As Date, MarcarLido As Boolean, Operador As String) As List(Of Classes.Recolha)
        Dim ListaRecolhas As New List(Of Classes.Recolha)
        Using ds As New DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhasEstafeta", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.SelectCommand.Parameters.AddWithValue("@MarcarLido", MarcarLido)
                    da.SelectCommand.Parameters.AddWithValue("@Operador", Operador)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            ' Table 0 holds recolhas with their address columns, table 1 the volumes of all of
            ' them; both are mapped once and then joined per recolha by ID.
            ListaRecolhas = DALConn.getLista(Of Classes.Recolha)(ds.Tables(0))
            Dim ListaVolumes = DALConn.getLista(Of Classes.RecolhaVolume)(ds.Tables(1))

            For Each umaRecolha In ListaRecolhas
                Dim dtMoradas = From x As DataRow In ds.Tables(0) Where x("ID") = umaRecolha.ID
                If dtMoradas.Count > 0 Then
                    Using dtTemp As DataTable = dtMoradas.CopyToDataTable
                        umaRecolha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaEntrega_")
                        umaRecolha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaRecolha_")
                    End Using
                End If
                ' Same per-recolha split as the day listing: only volumes whose Recolha equals
                ' this ID are kept.
                umaRecolha.Volumes = (From x As RecolhaVolume In ListaVolumes Where x.Recolha = umaRecolha.ID Select x).ToList()
            Next
        End Using
        Return ListaRecolhas
    End Function
    Public Function Lista(Recolhas As List(Of String), Operador As String) As List(Of Classes.Recolha)
        Dim ListaRecolhas As New List(Of Classes.Recolha)
        Using ds As New Data.DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verRecolhasDados", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Of List(Of String))(Recolhas))
                    da.SelectCommand.Parameters.AddWithValue("@Operador", Operador)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            ' Expects two result sets, recolhas then volumes, and joins them per ID like the
            ' courier listing.
            ListaRecolhas = DALConn.getLista(Of Classes.Recolha)(ds.Tables(0))
            Dim ListaVolumes = DALConn.getLista(Of Classes.RecolhaVolume)(ds.Tables(1))

            For Each umaRecolha In ListaRecolhas
                Dim dtMoradas = From x As Data.DataRow In ds.Tables(0) Where x("ID") = umaRecolha.ID
                If dtMoradas.Count > 0 Then
                    Using dtTemp As Data.DataTable = dtMoradas.CopyToDataTable
                        umaRecolha.MoradaEntrega = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaEntrega_")
                        umaRecolha.MoradaRecolha = DALConn.getFicha(Of Classes.clsMorada)(dtTemp, "MoradaRecolha_")
                    End Using
                End If
                umaRecolha.Volumes = (From x As RecolhaVolume In ListaVolumes Where x.Recolha = umaRecolha.ID Select x).ToList()
            Next
        End Using
        Return ListaRecolhas
    End Function

    ''' <summary>
    ''' Report variant of the courier listing: it returns the raw DataTable from
    ''' verRecolhasEstafetaReport without mapping it to objects, and sends the same four parameters.
    ''' </summary>
    Public Function ListaReport(Estafeta As String, Data As Date, MarcarLido As Boolean, Operador As String) As DataTable
        Dim dt As New DataTable
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("verRecolhasEstafetaReport", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                da.SelectCommand.Parameters.AddWithValue("@MarcarLido", MarcarLido)
                da.SelectCommand.Parameters.AddWithValue("@Operador", Operador)
                da.Fill(dt)
                cnn.Close()
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Records a change of courier on one recolha together with the operator who made it.
    ''' </summary>
    Public Sub RegistarRecolhaAlteracaoEstafeta(Recolha As Guid, Estafeta As String, Operador As String)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("RegistarRecolhaAlteracaoEstafeta", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Recolha", Recolha)
                q.Parameters.AddWithValue("@Estafeta", Estafeta)
                q.Parameters.AddWithValue("@Operador", Operador)
                q.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Marks several recolhas as read in one call by sending the Guid list serialized into a single
    ''' parameter.
    ''' </summary>
    Public Sub MarcarComoLida(Recolhas As List(Of Guid))
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("MarcarRecolhasComoLidas", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Of List(Of Guid))(Recolhas))
                q.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Lists the recolhas of one courier with no date filter; rows are mapped directly, so
    ''' addresses and volumes are not attached.
    ''' </summary>
    Public Function getEstafetaRecolhas(Estafeta As String) As List(Of Classes.Recolha)
        Using dt As Data.DataTable = New Data.DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getEstafetaRecolhas", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.Fill(dt)
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Recolha)(dt)
        End Using
    End Function
    ''' <summary>
    ''' Sends a batch of RegistoRecolha entries in one procedure call, serialized into one
    ''' parameter; there is no transaction on this side.
    ''' </summary>
    Public Sub RegistarRecolhas(Recolhas As List(Of RegistoRecolha))
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("RegistarRecolhas", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Of List(Of RegistoRecolha))(Recolhas))
                q.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    Public Sub TransferirRecolhas(Transferencias As List(Of RecolhaTransferencia))
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("RegistarTransferenciaRecolhas", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Of List(Of RecolhaTransferencia))(Transferencias))
                q.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Lista de recolhas que precisam ser marcadas como lidas.
    ''' </summary>
    ''' <param name="recolhas"></param>
    Public Sub RegistarLeitura(recolhas As List(Of String))
        ' Runs one procedure call for the whole list, which is serialized into a single text
        ' parameter.
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using q As SqlCommand = New SqlCommand("RegistarRecolhasLeitura", cnn)
                q.CommandType = Data.CommandType.StoredProcedure
                q.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Of List(Of String))(recolhas))
                q.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Updates an expedition request and its address, then adds its locator box counts, all in one
    ''' transaction, so either every write commits or, on any exception, none does.
    ''' </summary>
    Public Sub Alterar(umPedido_Expedicao As Classes.Logistica.clsPedido_Expedicao)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)

            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                ' The address is saved first through dalMoradas using this connection and
                ' transaction, so it commits or rolls back together with the request rows.
                DAL.dalMoradas.GetInstance.Alterar(umPedido_Expedicao.Morada, cnn, trans)
                Using q As SqlCommand = New SqlCommand("Alterar_Pedido_Expedicao", cnn, trans)
                    q.CommandType = Data.CommandType.StoredProcedure
                    q.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                    ' Requires a non-null Cliente and Morada on the request, because Username and
                    ' Morada are read from them here and below.
                    q.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                    q.Parameters.AddWithValue("@Cliente_Final", DALConn.NullValueDB(umPedido_Expedicao.Cliente_Final))
                    q.Parameters.AddWithValue("@Morada", DALConn.NullValueDB(umPedido_Expedicao.Morada.Morada))
                    q.Parameters.AddWithValue("@Referencia", DALConn.NullValueDB(umPedido_Expedicao.Referencia))
                    q.ExecuteNonQuery()
                End Using

                ' Each entry of LocalizadorNCaixas inserts one locator row inside the same
                ' transaction; an empty collection inserts nothing.
                For Each umlocalizador In umPedido_Expedicao.LocalizadorNCaixas
                    Using q As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", cnn, trans)
                        q.CommandType = Data.CommandType.StoredProcedure
                        q.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                        q.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                        q.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(umlocalizador.Localizador))
                        q.Parameters.AddWithValue("@NCaixas", DALConn.NullValueDB(umlocalizador.NCaixas))
                        ' A PedidoCliente that is Nothing, or empty since VB treats an empty
                        ' string as equal to Nothing, is sent as an empty string, never as NULL.
                        q.Parameters.AddWithValue("@PedidoCliente", If(umlocalizador.PedidoCliente = Nothing, "", umlocalizador.PedidoCliente))
                        q.ExecuteNonQuery()
                    End Using
                Next

                ' Commit happens only after the address, the request and every locator insert
                ' succeed; an exception before this point leaves the transaction to roll back when
                ' it is disposed.
                trans.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub

End Class
