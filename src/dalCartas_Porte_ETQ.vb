' Data-access methods for waybills, mostly through stored procedures and SQL Server connections.
' getNextNumber and getFilial run inside their own transaction and write the procedure's output
' parameters back onto the passed waybill object. Validar and the Alterar methods only send values
' and read nothing back. Serie_Defeito and NextCod can join a caller's transaction when one is
' passed. Calcular_Precos fills package and total prices from weights through dalServicos.
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class dalCartas_Porte
    Inherits dalBase
    ''' <summary>
    ''' Shared across all callers once GetInstance has created it.
    ''' </summary>
    Private Shared MinhaInstancia As dalCartas_Porte

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalCartas_Porte

        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalCartas_Porte
        Return MinhaInstancia

    End Function

    ''' <summary>
    ''' Asks the database for the next waybill number and writes the series, numeric number and text
    ''' number back onto the object.
    ''' </summary>
    Public Sub getNextNumber(ByRef umaCarta_Porte As Classes.clsCartas_Porte)
        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            ' The commit comes only after the outputs are copied, so an exception from the
            ' procedure disposes the transaction uncommitted and no number is kept.
            Using trans = conn.BeginTransaction()
                Using mySQLCommand As New SqlClient.SqlCommand("getCartaPorteNextNumber", conn, trans)

                    mySQLCommand.CommandType = CommandType.StoredProcedure

                    Dim paramCarta_Porte As New SqlClient.SqlParameter("@CartaPorte", SqlDbType.NVarChar, 20)
                    paramCarta_Porte.Value = umaCarta_Porte.CartaPorte
                    ' Output-only, so the value assigned just above is not sent to the procedure
                    ' and only the returned value is used.
                    paramCarta_Porte.Direction = ParameterDirection.Output

                    Dim paramNumCarta_Porte As New SqlClient.SqlParameter("@Carta_Porte", SqlDbType.Int)
                    paramNumCarta_Porte.Value = umaCarta_Porte.Carta_Porte
                    paramNumCarta_Porte.Direction = ParameterDirection.Output

                    Dim paramSerie As New SqlClient.SqlParameter("@Serie", SqlDbType.NVarChar, 5)
                    paramSerie.Value = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, umaCarta_Porte.Serie)
                    ' With no series on the object, a NULL output-only parameter lets the
                    ' procedure pick the series. With a series, InputOutput sends it in and reads
                    ' back whatever the procedure leaves there.
                    paramSerie.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), ParameterDirection.Output, ParameterDirection.InputOutput)

                    mySQLCommand.Parameters.Add(paramNumCarta_Porte)
                    mySQLCommand.Parameters.Add(paramSerie)
                    mySQLCommand.Parameters.Add(paramCarta_Porte)
                    mySQLCommand.ExecuteNonQuery()

                    ' Raw output values are assigned straight to the properties, so a NULL
                    ' returned here reaches the object as DBNull.
                    umaCarta_Porte.Serie = paramSerie.Value
                    umaCarta_Porte.Carta_Porte = paramNumCarta_Porte.Value
                    umaCarta_Porte.CartaPorte = paramCarta_Porte.Value
                    trans.Commit()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Looks up the branch for the external waybill number and stores it on the object.
    ''' </summary>
    Public Sub getFilial(ByRef umaCarta_Porte As Classes.clsCartas_Porte)
        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using trans = conn.BeginTransaction()

                Using mySQLCommand As New SqlClient.SqlCommand("getCartaPorteFilial", conn, trans)

                    mySQLCommand.CommandType = CommandType.StoredProcedure

                    Dim param1 As New SqlClient.SqlParameter("@CartaPorte", SqlDbType.NVarChar, 50)
                    param1.Value = umaCarta_Porte.Num_Carta_Porte_Ext
                    mySQLCommand.Parameters.Add(param1)
                    Dim param2 As New SqlClient.SqlParameter("@Filial", SqlDbType.NVarChar, 10)
                    param2.Direction = ParameterDirection.Output
                    mySQLCommand.Parameters.Add(param2)

                    mySQLCommand.ExecuteNonQuery()

                    ' A NULL branch becomes Nothing on the object instead of DBNull.
                    umaCarta_Porte.Filial = If(param2.Value Is DBNull.Value, Nothing, param2.Value)
                    trans.Commit()
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sends the waybill's addressing and billing fields to the validation procedure. No result is
    ''' read, so any outcome reaches the caller only as an exception the call raises.
    ''' </summary>
    Public Sub Validar(ByVal umaCarta_Porte As Classes.clsCartas_Porte)
        Using Conn As New SqlClient.SqlConnection(DAL.DALConn.StringCnn)
            Conn.Open()

            Using SqlComm As New SqlClient.SqlCommand("ValidarCartaPorte", Conn)

                SqlComm.CommandType = CommandType.StoredProcedure
                SqlComm.Parameters.AddWithValue("@Carta_Porte", umaCarta_Porte.Carta_Porte)
                ' Empty strings and Nothing are both sent as NULL for these text fields. The last
                ' three go through NullValueDB instead.
                SqlComm.Parameters.AddWithValue("@Serie", If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, umaCarta_Porte.Serie))
                SqlComm.Parameters.AddWithValue("@Cliente", If(String.IsNullOrEmpty(umaCarta_Porte.Cliente), DBNull.Value, umaCarta_Porte.Cliente))
                SqlComm.Parameters.AddWithValue("@CodigoPostalRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente), DBNull.Value, umaCarta_Porte.CodigoPostalRemetente))
                SqlComm.Parameters.AddWithValue("@PaisRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente), DBNull.Value, umaCarta_Porte.PaisRemetente))
                SqlComm.Parameters.AddWithValue("@CodigoPostalDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario), DBNull.Value, umaCarta_Porte.CodigoPostalDestinatario))
                SqlComm.Parameters.AddWithValue("@PaisDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario), DBNull.Value, umaCarta_Porte.PaisDestinatario))
                SqlComm.Parameters.AddWithValue("@ReferenciaCliente", NullValueDB(umaCarta_Porte.ReferenciaCliente))
                SqlComm.Parameters.AddWithValue("@PagamentoPortes", NullValueDB(umaCarta_Porte.PagamentoPortes))
                SqlComm.Parameters.AddWithValue("@ContaTerceiros", NullValueDB(umaCarta_Porte.ContaTerceiros))

                SqlComm.ExecuteNonQuery()

            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Records the external company, its waybill number and its service against a series and
    ''' number. Each empty text argument is stored as NULL.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_Empresa_Ext(Serie As String, Carta_Porte As Integer, Empresa_Externa As String, Num_Carta_Porte_Ext As String, Servico_Ext As String)
        Using Conn As Common.DbConnection = defaultDB.CreateConnection
            Conn.Open()

            Using SqlComm As Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_Carta_Porte_Empresa_Externa")

                defaultDB.AddInParameter(SqlComm, "Serie", DbType.String, If(String.IsNullOrEmpty(Serie), DBNull.Value, Serie))
                defaultDB.AddInParameter(SqlComm, "Carta_Porte", DbType.Int32, Carta_Porte)
                defaultDB.AddInParameter(SqlComm, "Empresa_Externa", DbType.String, If(String.IsNullOrEmpty(Empresa_Externa), DBNull.Value, Empresa_Externa))
                defaultDB.AddInParameter(SqlComm, "Num_Carta_Porte_Ext", DbType.String, If(String.IsNullOrEmpty(Num_Carta_Porte_Ext), DBNull.Value, Num_Carta_Porte_Ext))
                defaultDB.AddInParameter(SqlComm, "Servico_Ext", DbType.String, If(String.IsNullOrEmpty(Servico_Ext), DBNull.Value, Servico_Ext))

                defaultDB.ExecuteNonQuery(SqlComm)

            End Using

        End Using
    End Sub
    ''' <summary>
    ''' Passes the external number as the barcode for one package of the waybill. Values go in as
    ''' given, with no empty-to-NULL mapping.
    ''' </summary>
    Public Sub Alterar_Correos(Serie As String, Carta_Porte As String, Num_Carta_Porte_Ext As String, Id_pacote As Integer)
        Using Conn As Common.DbConnection = defaultDB.CreateConnection
            Conn.Open()

            Using SqlComm As New SqlClient.SqlCommand("UpdateCPExternaCorreos", Conn)

                SqlComm.CommandType = CommandType.StoredProcedure

                SqlComm.Parameters.AddWithValue("@Serie", Serie)
                SqlComm.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                SqlComm.Parameters.AddWithValue("@Barcode", Num_Carta_Porte_Ext)
                SqlComm.Parameters.AddWithValue("@Id_Pacote", Id_pacote)

                SqlComm.ExecuteNonQuery()

            End Using

        End Using
    End Sub
    ''' <summary>
    ''' Same shape as Alterar_Correos, but without a barcode.
    ''' </summary>
    Public Sub Alterar_Ontime(Serie As String, Carta_Porte As String, Id_pacote As Integer)
        Using Conn As Common.DbConnection = defaultDB.CreateConnection
            Conn.Open()

            Using SqlComm As New SqlClient.SqlCommand("UpdateCPExternaOntime", Conn)

                SqlComm.CommandType = CommandType.StoredProcedure

                SqlComm.Parameters.AddWithValue("@Serie", Serie)
                SqlComm.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                SqlComm.Parameters.AddWithValue("@Id_Pacote", Id_pacote)

                SqlComm.ExecuteNonQuery()

            End Using

        End Using
    End Sub
    ''' <summary>
    ''' Returns the default series, or "" when the procedure yields no row.
    ''' </summary>
    Public Function Serie_Defeito(Optional ByVal trans As Common.DbTransaction = Nothing) As String
        Dim result As String
        Using SqlComm As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_serie_Por_Defeito")
            ' Runs on the caller's transaction when one is passed, so the read sees that
            ' transaction's uncommitted work. Otherwise it runs on its own.
            Dim myObject = If(trans Is Nothing, DALConn.defaultDB.ExecuteScalar(SqlComm), DALConn.defaultDB.ExecuteScalar(SqlComm, trans))
            If myObject IsNot Nothing Then
                result = CStr(myObject)
            Else
                result = ""
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the next code for the series, or 0 when the procedure yields no row. It takes an
    ''' optional transaction in the same way as Serie_Defeito.
    ''' </summary>
    Public Function NextCod(ByVal Serie As String, Optional ByVal trans As Common.DbTransaction = Nothing) As Integer
        Dim result As Integer
        Using SqlComm As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_Cp_Next_Cod")
            DALConn.defaultDB.AddInParameter(SqlComm, "Serie", DbType.String, Serie)
            Dim myObject = If(trans Is Nothing, DALConn.defaultDB.ExecuteScalar(SqlComm), DALConn.defaultDB.ExecuteScalar(SqlComm, trans))
            If myObject IsNot Nothing Then
                result = CInt(myObject)
            Else
                result = 0
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Computes each package's volumetric weight and price, then the waybill's chargeable kilograms
    ''' and total price.
    ''' </summary>
    Private Sub Calcular_Precos(ByVal umaCarta_Porte As Classes.clsCartas_Porte)
        Dim servicos As New dalServicos()

        ' Reset before accumulating, so calling this again does not add to an old total.
        umaCarta_Porte.Total_Kgs = 0
        Dim PesoTotal As Double = 0, PesoVolumetricoTotal As Double = 0

        For Each pac In umaCarta_Porte.Pacotes
            ' Volumetric weight is the product of the three dimensions times the waybill's ratio.
            ' For example, 0.5 × 0.4 × 0.3 with a ratio of 250 gives 15.
            pac.PesoV = pac.Altura * pac.Largura * pac.Comprimento * umaCarta_Porte.Relacao
            PesoTotal += pac.Peso
            PesoVolumetricoTotal += pac.PesoV

            ' Each package is priced on the larger of its real and volumetric weight. With a real
            ' weight of 10 and a volumetric weight of 15, the price is looked up for 15.
            pac.Preco = servicos.Ver_Preco(umaCarta_Porte.Cliente, umaCarta_Porte.Servico, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.Tipo_Pacote, IIf(pac.Peso < pac.PesoV, pac.PesoV, pac.Peso), umaCarta_Porte.Tipo)

        Next

        ' The larger sum is compared as a whole, not the per-package maxima. For example, packages
        ' of 10 real / 15 volumetric and 20 real / 5 volumetric give 30 real against 20
        ' volumetric, so 30 kg, not 35.
        umaCarta_Porte.Total_Kgs += IIf(PesoTotal < PesoVolumetricoTotal, PesoVolumetricoTotal, PesoTotal)
        umaCarta_Porte.Total = servicos.Ver_Preco(umaCarta_Porte.Cliente, umaCarta_Porte.Servico, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.Tipo_Pacote, umaCarta_Porte.Total_Kgs, umaCarta_Porte.Tipo)
        ' Checked only after the prices and total have been set, so the object is already changed
        ' when this throws.
        If umaCarta_Porte.Total_Kgs > 9999999 Then
            Throw New Exception("Excedeu o peso permitido pelo sistema. Confira o valor do peso inserido ou as medidas do pacote.")
        End If
    End Sub

End Class
