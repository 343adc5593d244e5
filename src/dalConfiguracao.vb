' Stores and reads application settings as name/value rows in SQL Server through stored
' procedures, with one shared instance handed out by GetInstance. The bulk write takes a typed
' clsParametros, turns each field it handles into a string under a fixed name, and replaces those
' rows inside one transaction. Parametros() does the reverse: it loads the rows into a table keyed
' on the first column and converts the matching values back into typed fields. List-valued
' settings travel as one string joined with ';', and the SMTP and Ochoa passwords pass through
' Seguranca on the way in and out. The remaining methods insert, update or delete one row, or read
' one or all rows, each as its own command outside any transaction.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes
Imports vb = Microsoft.VisualBasic


''' <summary>
''' Apart from the shared instance this class holds no state, and every method here opens its own
''' connection or command, so the methods can be called in any order.
''' </summary>
Public Class dalConfiguracao
Inherits dalBase

	''' <summary>
	''' Holds the object returned by GetInstance; it stays Nothing until the first call.
	''' </summary>
	Private Shared MinhaInstancia As dalConfiguracao = Nothing

	''' <summary>
	''' Creates the instance on the first call and returns that same object on every later call.
	''' </summary>
	Public Shared Function GetInstance() As dalConfiguracao
		If MinhaInstancia Is Nothing Then MinhaInstancia = New dalConfiguracao
		Return MinhaInstancia
	End Function

	''' <summary>
	''' Replaces the setting Propriedade with Valor: Eliminar_Configuracao, then Inserir_Configuracao. Every
	''' call shares the caller's connection and transaction, so all of them commit or
	''' roll back together.
	''' </summary>
	Private Sub InserirParametro(ByVal cnn As SqlConnection, ByVal trans As SqlTransaction, ByVal Propriedade As String, ByVal Valor As String)
		Using cmd As New SqlCommand("Eliminar_Configuracao", cnn, trans)
			cmd.CommandType = CommandType.StoredProcedure
			cmd.Parameters.AddWithValue("@Propriedade", Propriedade)
			cmd.ExecuteNonQuery()
		End Using
		Using cmd As New SqlCommand("Inserir_Configuracao", cnn, trans)
			cmd.CommandType = CommandType.StoredProcedure
			cmd.Parameters.AddWithValue("@Propriedade", Propriedade)
			cmd.Parameters.AddWithValue("@Valor", Valor)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Replaces the settings of the values in Parametros as a single transaction; every other
	''' setting stays.
	''' </summary>
	Public Sub Inserir(ByVal Parametros As clsParametros)

		' Each call opens a fresh connection from DALConn.StringCnn. If any InserirParametro call
		' throws before Commit, the transaction is disposed uncommitted and rolls back, so the
		' stored settings stay exactly as they were.
		Using cnn As New SqlConnection(DALConn.StringCnn)
			cnn.Open()
			Using trans As SqlTransaction = cnn.BeginTransaction
				Dim Contas As String = ""

				' Each key string written here must match the one Parametros() looks up. A renamed
				' key writes a new row, while the reader keeps finding the old row or none.
				InserirParametro(cnn, trans, "SMTP_Server", Parametros.SMTP_Server)
				InserirParametro(cnn, trans, "SMTP_User", Parametros.SMTP_User)
				' The password is encrypted before it is stored. Parametros() runs the stored
				' value through Seguranca.Desencriptar to get it back.
				InserirParametro(cnn, trans, "SMTP_Password", Seguranca.Encriptar(Parametros.SMTP_Password))
				' The Boolean is stored as "1" or "0". On reading, only "0" maps back to False.
				InserirParametro(cnn, trans, "SMTP_SSL", CStr(IIf(Parametros.SMTP_SSL, 1, 0)))
				InserirParametro(cnn, trans, "SMTP_Port", CStr(Parametros.SMTP_Port))

				InserirParametro(cnn, trans, "Filial", Parametros.Filial)
				InserirParametro(cnn, trans, "Serie", Parametros.Serie)
				InserirParametro(cnn, trans, "TipoDoc", Parametros.TipoDoc)
				InserirParametro(cnn, trans, "Pasta_Upload_PODs", Parametros.Pasta_Upload_PODs)

				'UPS
				InserirParametro(cnn, trans, "UPS_Empresa", Parametros.UPS_Empresa)
				InserirParametro(cnn, trans, "UPS_Contacto", Parametros.UPS_Contacto)
				InserirParametro(cnn, trans, "UPS_Morada1", Parametros.UPS_Morada1)
				InserirParametro(cnn, trans, "UPS_Morada2", Parametros.UPS_Morada2)
				InserirParametro(cnn, trans, "UPS_Pais", Parametros.UPS_Pais)
				InserirParametro(cnn, trans, "UPS_Localidade", Parametros.UPS_Localidade)
				InserirParametro(cnn, trans, "UPS_Telefone", Parametros.UPS_Telefone)
				InserirParametro(cnn, trans, "UPS_FAX", Parametros.UPS_FAX)
				InserirParametro(cnn, trans, "UPS_NIF", Parametros.UPS_NIF)

				InserirParametro(cnn, trans, "UPS_Conta_UPS", Parametros.UPS_Conta_UPS)
				InserirParametro(cnn, trans, "UPS_PastaXML", Parametros.UPS_PastaXML)

				' Joins the list with a trailing ';' and then strips the last one. For example,
				' {"A1","B2"} becomes "A1;B2;" and then "A1;B2". An empty list gives "", which has
				' nothing to strip. Envialia_Contas and Chronopost_Contas get the same format from
				' String.Join. An entry that itself contains ';' is read back as two entries.
				Contas = ""
				For Each text As String In Parametros.UPS_Contas
					Contas = Contas & text & ";"
				Next
				If Contas.EndsWith(";") = True Then Contas = Contas.Substring(0, Contas.Length - 1)
				InserirParametro(cnn, trans, "UPS_Contas", Contas)

				InserirParametro(cnn, trans, "UPS_User", Parametros.UPS_User)
				InserirParametro(cnn, trans, "UPS_Password", Parametros.UPS_Password)

				' Envialia
				InserirParametro(cnn, trans, "Envialia_Contas", String.Join(";", Parametros.Envialia_Contas.ToArray()))

				' Chronopost
				InserirParametro(cnn, trans, "Chronopost_Contas", String.Join(";", Parametros.Chronopost_Contas.ToArray()))
				InserirParametro(cnn, trans, "ChronopostFolder", Parametros.ChronopostFolder)

				' Ochoa
				Contas = ""
				' The Ochoa names are crossed: the account list is stored under "Ochoa_Conta" and
				' the single Ochoa_Conta field under "Ochoa_Conta_". Parametros() reads them with
				' the same pairing, so both sides must change together.
				For Each text As String In Parametros.Ochoa_Contas
					Contas = Contas & text & ";"
				Next
				If Contas.EndsWith(";") = True Then Contas = Contas.Substring(0, Contas.Length - 1)
				InserirParametro(cnn, trans, "Ochoa_Conta", Contas)
				InserirParametro(cnn, trans, "Ochoa_Conta_", Parametros.Ochoa_Conta)
				InserirParametro(cnn, trans, "Ochoa_Password", Seguranca.Encriptar(Parametros.Ochoa_Password))

				' Medur
				InserirParametro(cnn, trans, "Medur_Conta", Parametros.Medur_Conta)
				InserirParametro(cnn, trans, "Medur_Praca", Parametros.Medur_Praca)

				' Transporta
				Contas = ""
				' Same join-and-trim as for UPS_Contas. For example, {"T1"} becomes "T1;" and then
				' "T1".
				For Each item As String In Parametros.Transporta_Contas
					Contas = Contas & item & ";"
				Next
				If Contas.EndsWith(";") = True Then Contas = Contas.Substring(0, Contas.Length - 1)
				InserirParametro(cnn, trans, "Transporta_Contas", Contas)
				InserirParametro(cnn, trans, "TransportaContaDAC", Parametros.TransportaContaDAC)
				InserirParametro(cnn, trans, "TransportaFolder", Parametros.TransportaFolder)

				' Redur
				Contas = ""
				For Each item As String In Parametros.Redur_Contas
					Contas = Contas & item & ";"
				Next
				If Contas.EndsWith(";") = True Then Contas = Contas.Substring(0, Contas.Length - 1)
				InserirParametro(cnn, trans, "Redur_Contas", Contas)
				InserirParametro(cnn, trans, "Redur_Prefixo_Cliente", Parametros.Redur_Prefixo_Cliente)
				InserirParametro(cnn, trans, "Redur_Codigo_Cliente", Parametros.Redur_Codigo_Cliente)
				InserirParametro(cnn, trans, "Redur_Codigo_Remetente", Parametros.Redur_Codigo_Remetente)
				InserirParametro(cnn, trans, "Redur_Codigo_Produto", Parametros.Redur_Codigo_Produto)
				InserirParametro(cnn, trans, "Redur_Codigo_Documentacao", Parametros.Redur_Codigo_Documentacao)
				InserirParametro(cnn, trans, "Redur_TipodeMercancia", Parametros.Redur_TipodeMercancia)
				InserirParametro(cnn, trans, "RedurFolder", Parametros.RedurFolder)

				' GLS
				Contas = ""
				For Each item As String In Parametros.GLS_Contas
					Contas = Contas & item & ";"
				Next
				If Contas.EndsWith(";") = True Then Contas = Contas.Substring(0, Contas.Length - 1)
				InserirParametro(cnn, trans, "GLS_Contas", Contas)
				InserirParametro(cnn, trans, "GLSFile", Parametros.GLSFile)
				InserirParametro(cnn, trans, "GLSFolder", Parametros.GLSFolder)

				' Outros parâmetros
				InserirParametro(cnn, trans, "Caixa_Irregular_Valor", CStr(Parametros.Caixa_Irregular_Valor))
				' Decimals are written with CStr and read back with CDec, and both follow the
				' current culture. A value such as 12.5 is therefore stored with that culture's
				' decimal separator, and it converts back correctly only while the culture is the
				' same.
				InserirParametro(cnn, trans, "Contra_Reembolso_Internacional", CStr(Parametros.Contra_Reembolso_Internacional))
				InserirParametro(cnn, trans, "Contra_Reembolso_Nacional", CStr(Parametros.Contra_Reembolso_Nacional))

				InserirParametro(cnn, trans, "Seguro_Internacional_Percentagem", CStr(Parametros.Seguro_Internacional_Percentagem))
				InserirParametro(cnn, trans, "Seguro_Internacional_Valor_Minimo", CStr(Parametros.Seguro_Internacional_Valor_Minimo))

				InserirParametro(cnn, trans, "Seguro_Nacional_Percentagem", CStr(Parametros.Seguro_Nacional_Percentagem))
				InserirParametro(cnn, trans, "Seguro_Nacional_Valor_Minimo", CStr(Parametros.Seguro_Nacional_Valor_Minimo))

				InserirParametro(cnn, trans, "SMSTexto", Parametros.SMSTexto)

				' Dados Empresa
				InserirParametro(cnn, trans, "EmpresaNome", Parametros.EmpresaNome)
				InserirParametro(cnn, trans, "EmpresaContacto", Parametros.EmpresaContacto)
				InserirParametro(cnn, trans, "EmpresaTelefone", Parametros.EmpresaTelefone)
				InserirParametro(cnn, trans, "EmpresaMorada1", Parametros.EmpresaMorada1)
				InserirParametro(cnn, trans, "EmpresaMorada2", Parametros.EmpresaMorada2)
				InserirParametro(cnn, trans, "EmpresaCodigoPostal", Parametros.EmpresaCodigoPostal)
				InserirParametro(cnn, trans, "EmpresaLocalidade", Parametros.EmpresaLocalidade)
				InserirParametro(cnn, trans, "EmpresaPais", Parametros.EmpresaPais)

				' Commit is reached only after every setting above has been written, so a partial
				' save is never kept.
				trans.Commit()
				cnn.Close()
			End Using
		End Using

	End Sub

	''' <summary>
	''' Inserts one row without deleting an existing one first, unlike InserirParametro. An empty or
	''' Nothing Propriedade or Valor is sent as DBNull. The command runs alone through
	''' DALConn.defaultDB, outside any transaction.
	''' </summary>
	Public Sub Inserir(ByVal umConfiguracao As clsConfiguracao)
		Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Configuracao")
			DALConn.defaultDB.AddInParameter(cmd, "Propriedade", DbType.String, If(String.IsNullOrEmpty(umConfiguracao.Propriedade), DBNull.Value, CType(umConfiguracao.Propriedade, Object)))
			DALConn.defaultDB.AddInParameter(cmd, "Valor", DbType.String, If(String.IsNullOrEmpty(umConfiguracao.Valor), DBNull.Value, CType(umConfiguracao.Valor, Object)))
			DALConn.defaultDB.ExecuteNonQuery(cmd)
		End Using
	End Sub

	''' <summary>
	''' Propriedade is passed through unchanged; there is no empty-to-DBNull mapping here, unlike
	''' Inserir and Alterar.
	''' </summary>
	Public Sub Eliminar(ByVal Propriedade As String)
		Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Configuracao")
			DALConn.defaultDB.AddInParameter(cmd, "Propriedade", DbType.String, Propriedade)
			DALConn.defaultDB.ExecuteNonQuery(cmd)
		End Using
	End Sub

	''' <summary>
	''' Sends both values to Alterar_Configuracao, with the same mapping as Inserir: an empty or
	''' Nothing string becomes DBNull.
	''' </summary>
	Public Sub Alterar(ByVal umConfiguracao As clsConfiguracao)
		Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Configuracao")
			DALConn.defaultDB.AddInParameter(cmd, "Propriedade", DbType.String, If(String.IsNullOrEmpty(umConfiguracao.Propriedade), DBNull.Value, CType(umConfiguracao.Propriedade, Object)))
			DALConn.defaultDB.AddInParameter(cmd, "Valor", DbType.String, If(String.IsNullOrEmpty(umConfiguracao.Valor), DBNull.Value, CType(umConfiguracao.Valor, Object)))
			DALConn.defaultDB.ExecuteNonQuery(cmd)
		End Using
	End Sub

	''' <summary>
	''' Reads every row returned by ver_Configuracao, called without a parameter. The result is an
	''' empty list when there are no rows or no reader.
	''' </summary>
	Public Function Lista() As List(Of clsConfiguracao)
		Dim resultados As New List(Of clsConfiguracao)()
		Using reader As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Configuracao")
			If reader IsNot Nothing Then
				While reader.Read()
					' A DBNull column becomes Nothing before CStr, so a stored NULL comes back as
					' Nothing rather than throwing.
					Dim umConfiguracao As New clsConfiguracao With {
					   .Propriedade = CStr(IIf(reader("Propriedade") Is DBNull.Value, Nothing, reader("Propriedade"))),
					   .Valor = CStr(IIf(reader("Valor") Is DBNull.Value, Nothing, reader("Valor"))) }
					resultados.Add(umConfiguracao)
				End While
			End If
		End Using
		Return resultados
	End Function

	''' <summary>
	''' Starts from a new clsParametros, so a setting with no row keeps the default of that class.
	''' Every list field except AprovacaoFreteClienteContas is always given a list, even when its
	''' row is missing.
	''' </summary>
	Public Function Parametros() As clsParametros
		Dim output As New clsParametros

		Using dt As New DataTable
			Using cnn As New SqlConnection(DALConn.StringCnn)
				cnn.Open()
				' Reads through ver_Configuracoes, which is a different procedure from the
				' ver_Configuracao used by Lista and Ficha.
				Using dap As New SqlDataAdapter("ver_Configuracoes", cnn)
					dap.SelectCommand.CommandType = CommandType.StoredProcedure
					dap.Fill(dt)
				End Using

				If dt IsNot Nothing Then
					' Making column 0 the primary key lets Rows.Find look a setting up by name,
					' and its value is then read from column 1. A duplicate name in column 0 makes
					' the PrimaryKey assignment throw.
					Dim keys(0) As DataColumn
					keys(0) = dt.Columns(0)
					dt.PrimaryKey = keys

					' Each setting is fetched by name. A missing row leaves the field untouched,
					' but a row whose value is DBNull makes the CStr, CInt or CDec conversion
					' throw.
					If dt.Rows.Find("SMTP_Server") IsNot Nothing Then output.SMTP_Server = CStr(dt.Rows.Find("SMTP_Server")(1))
					If dt.Rows.Find("SMTP_User") IsNot Nothing Then output.SMTP_User = CStr(dt.Rows.Find("SMTP_User")(1))
					' Reverses the Seguranca.Encriptar applied by Inserir.
					If dt.Rows.Find("SMTP_Password") IsNot Nothing Then output.SMTP_Password = Seguranca.Desencriptar(CStr(dt.Rows.Find("SMTP_Password")(1)))
					' Any value other than "0" gives True; "1", "yes" and "" all do.
					If dt.Rows.Find("SMTP_SSL") IsNot Nothing Then output.SMTP_SSL = CBool(IIf(dt.Rows.Find("SMTP_SSL")(1) = "0", False, True))
					' CInt throws if the stored text is not a whole number, for example "25a".
					If dt.Rows.Find("SMTP_Port") IsNot Nothing Then output.SMTP_Port = CInt(dt.Rows.Find("SMTP_Port")(1))
					If dt.Rows.Find("Filial") IsNot Nothing Then output.Filial = CStr(dt.Rows.Find("Filial")(1))
					If dt.Rows.Find("Serie") IsNot Nothing Then output.Serie = CStr(dt.Rows.Find("Serie")(1))
					If dt.Rows.Find("TipoDoc") IsNot Nothing Then output.TipoDoc = CStr(dt.Rows.Find("TipoDoc")(1))
					If dt.Rows.Find("Pasta_Upload_PODs") IsNot Nothing Then output.Pasta_Upload_PODs = CStr(dt.Rows.Find("Pasta_Upload_PODs")(1))

					If dt.Rows.Find("UPS_Empresa") IsNot Nothing Then output.UPS_Empresa = CStr(dt.Rows.Find("UPS_Empresa")(1))
					If dt.Rows.Find("UPS_Contacto") IsNot Nothing Then output.UPS_Contacto = CStr(dt.Rows.Find("UPS_Contacto")(1))
					If dt.Rows.Find("UPS_Morada1") IsNot Nothing Then output.UPS_Morada1 = CStr(dt.Rows.Find("UPS_Morada1")(1))
					If dt.Rows.Find("UPS_Morada2") IsNot Nothing Then output.UPS_Morada2 = CStr(dt.Rows.Find("UPS_Morada2")(1))
					If dt.Rows.Find("UPS_Pais") IsNot Nothing Then output.UPS_Pais = CStr(dt.Rows.Find("UPS_Pais")(1))
					If dt.Rows.Find("UPS_Localidade") IsNot Nothing Then output.UPS_Localidade = CStr(dt.Rows.Find("UPS_Localidade")(1))
					If dt.Rows.Find("UPS_Telefone") IsNot Nothing Then output.UPS_Telefone = CStr(dt.Rows.Find("UPS_Telefone")(1))
					If dt.Rows.Find("UPS_FAX") IsNot Nothing Then output.UPS_FAX = CStr(dt.Rows.Find("UPS_FAX")(1))
					If dt.Rows.Find("UPS_NIF") IsNot Nothing Then output.UPS_NIF = CStr(dt.Rows.Find("UPS_NIF")(1))
					If dt.Rows.Find("UPS_Conta_UPS") IsNot Nothing Then output.UPS_Conta_UPS = CStr(dt.Rows.Find("UPS_Conta_UPS")(1))
					If dt.Rows.Find("UPS_PastaXML") IsNot Nothing Then output.UPS_PastaXML = CStr(dt.Rows.Find("UPS_PastaXML")(1))

					' The list is created first, so the field is never Nothing. Split on ';' turns
					' "A1;B2" into {"A1","B2"}, but a stored "" turns into {""}. An empty list
					' saved by Inserir therefore comes back holding one empty entry.
					output.UPS_Contas = New List(Of String)
					If dt.Rows.Find("UPS_Contas") IsNot Nothing Then
						For Each s As String In dt.Rows.Find("UPS_Contas")(1).ToString.Split(";")
							output.UPS_Contas.Add(s)
						Next
					End If
					If dt.Rows.Find("UPS_User") IsNot Nothing Then output.UPS_User = CStr(dt.Rows.Find("UPS_User")(1))
					If dt.Rows.Find("UPS_Password") IsNot Nothing Then output.UPS_Password = CStr(dt.Rows.Find("UPS_Password")(1))

					If dt.Rows.Find("Medur_Conta") IsNot Nothing Then output.Medur_Conta = CStr(dt.Rows.Find("Medur_Conta")(1))
					If dt.Rows.Find("Medur_Praca") IsNot Nothing Then output.Medur_Praca = CStr(dt.Rows.Find("Medur_Praca")(1))

					output.Transporta_Contas = New List(Of String)
					If dt.Rows.Find("Transporta_Contas") IsNot Nothing Then
						For Each s As String In dt.Rows.Find("Transporta_Contas")(1).ToString.Split(";")
							output.Transporta_Contas.Add(s)
						Next
					End If
					If dt.Rows.Find("TransportaContaDAC") IsNot Nothing Then output.TransportaContaDAC = CStr(dt.Rows.Find("TransportaContaDAC")(1))
					If dt.Rows.Find("TransportaFolder") IsNot Nothing Then output.TransportaFolder = CStr(dt.Rows.Find("TransportaFolder")(1))

					output.Ochoa_Contas = New List(Of String)
					' Reads the Ochoa account list from "Ochoa_Conta", matching the crossed names
					' used by Inserir.
					If dt.Rows.Find("Ochoa_Conta") IsNot Nothing Then
						For Each s As String In dt.Rows.Find("Ochoa_Conta")(1).ToString.Split(";")
							output.Ochoa_Contas.Add(s)
						Next
					End If
					' The single Ochoa account comes from "Ochoa_Conta_", the key Inserir writes
					' Parametros.Ochoa_Conta under.
					If dt.Rows.Find("Ochoa_Conta_") IsNot Nothing Then output.Ochoa_Conta = CStr(dt.Rows.Find("Ochoa_Conta_")(1))
					If dt.Rows.Find("Ochoa_Password") IsNot Nothing Then output.Ochoa_Password = Seguranca.Desencriptar(CStr(dt.Rows.Find("Ochoa_Password")(1)))

					' CDec parses with the current culture, mirroring the CStr used on write.
					If dt.Rows.Find("Caixa_Irregular_Valor") IsNot Nothing Then output.Caixa_Irregular_Valor = CDec(dt.Rows.Find("Caixa_Irregular_Valor")(1))

					If dt.Rows.Find("Contra_Reembolso_Internacional") IsNot Nothing Then output.Contra_Reembolso_Internacional = CDec(dt.Rows.Find("Contra_Reembolso_Internacional")(1))
					If dt.Rows.Find("Contra_Reembolso_Nacional") IsNot Nothing Then output.Contra_Reembolso_Nacional = CDec(dt.Rows.Find("Contra_Reembolso_Nacional")(1))

					If dt.Rows.Find("Seguro_Internacional_Percentagem") IsNot Nothing Then output.Seguro_Internacional_Percentagem = CDec(dt.Rows.Find("Seguro_Internacional_Percentagem")(1))
					If dt.Rows.Find("Seguro_Internacional_Valor_Minimo") IsNot Nothing Then output.Seguro_Internacional_Valor_Minimo = CDec(dt.Rows.Find("Seguro_Internacional_Valor_Minimo")(1))
					If dt.Rows.Find("Seguro_Nacional_Percentagem") IsNot Nothing Then output.Seguro_Nacional_Percentagem = CDec(dt.Rows.Find("Seguro_Nacional_Percentagem")(1))
					If dt.Rows.Find("Seguro_Nacional_Valor_Minimo") IsNot Nothing Then output.Seguro_Nacional_Valor_Minimo = CDec(dt.Rows.Find("Seguro_Nacional_Valor_Minimo")(1))

					output.Chronopost_Contas = New List(Of String)
					If dt.Rows.Find("Chronopost_Contas") IsNot Nothing Then
						For Each s As String In dt.Rows.Find("Chronopost_Contas")(1).ToString.Split(";")
							output.Chronopost_Contas.Add(s)
						Next
					End If
					If dt.Rows.Find("ChronopostFolder") IsNot Nothing Then output.ChronopostFolder = CStr(dt.Rows.Find("ChronopostFolder")(1))

					output.Redur_Contas = New List(Of String)
					If dt.Rows.Find("Redur_Contas") IsNot Nothing Then
						For Each s As String In dt.Rows.Find("Redur_Contas")(1).ToString.Split(";")
							output.Redur_Contas.Add(s)
						Next
					End If
					If dt.Rows.Find("Redur_Prefixo_Cliente") IsNot Nothing Then output.Redur_Prefixo_Cliente = CStr(dt.Rows.Find("Redur_Prefixo_Cliente")(1))
					If dt.Rows.Find("Redur_Codigo_Cliente") IsNot Nothing Then output.Redur_Codigo_Cliente = CStr(dt.Rows.Find("Redur_Codigo_Cliente")(1))
					If dt.Rows.Find("Redur_Codigo_Remetente") IsNot Nothing Then output.Redur_Codigo_Remetente = CStr(dt.Rows.Find("Redur_Codigo_Remetente")(1))
					If dt.Rows.Find("Redur_Codigo_Produto") IsNot Nothing Then output.Redur_Codigo_Produto = CStr(dt.Rows.Find("Redur_Codigo_Produto")(1))
					If dt.Rows.Find("Redur_Codigo_Documentacao") IsNot Nothing Then output.Redur_Codigo_Documentacao = CStr(dt.Rows.Find("Redur_Codigo_Documentacao")(1))
					If dt.Rows.Find("Redur_TipodeMercancia") IsNot Nothing Then output.Redur_TipodeMercancia = CStr(dt.Rows.Find("Redur_TipodeMercancia")(1))
					If dt.Rows.Find("RedurFolder") IsNot Nothing Then output.RedurFolder = CStr(dt.Rows.Find("RedurFolder")(1))

					output.GLS_Contas = New List(Of String)
					If dt.Rows.Find("GLS_Contas") IsNot Nothing Then
						For Each s As String In dt.Rows.Find("GLS_Contas")(1).ToString.Split(";")
							output.GLS_Contas.Add(s)
						Next
					End If
					If dt.Rows.Find("GLSFile") IsNot Nothing Then output.GLSFile = CStr(dt.Rows.Find("GLSFile")(1))
					If dt.Rows.Find("GLSFolder") IsNot Nothing Then output.GLSFolder = CStr(dt.Rows.Find("GLSFolder")(1))

					' Envialia
					output.Envialia_Contas = New List(Of String)
					' When the row exists, it replaces the empty list created just above with the
					' split values.
					If dt.Rows.Find("Envialia_Contas") IsNot Nothing Then
						output.Envialia_Contas = dt.Rows.Find("Envialia_Contas")(1).ToString.Split(";").ToList
					End If

					If dt.Rows.Find("SMSTexto") IsNot Nothing Then output.SMSTexto = CStr(dt.Rows.Find("SMSTexto")(1))

					' Dados Empresa
					If dt.Rows.Find("EmpresaNome") IsNot Nothing Then output.EmpresaNome = CStr(dt.Rows.Find("EmpresaNome")(1))
					If dt.Rows.Find("EmpresaContacto") IsNot Nothing Then output.EmpresaContacto = CStr(dt.Rows.Find("EmpresaContacto")(1))
					If dt.Rows.Find("EmpresaTelefone") IsNot Nothing Then output.EmpresaTelefone = CStr(dt.Rows.Find("EmpresaTelefone")(1))
					If dt.Rows.Find("EmpresaMorada1") IsNot Nothing Then output.EmpresaMorada1 = CStr(dt.Rows.Find("EmpresaMorada1")(1))
					If dt.Rows.Find("EmpresaMorada2") IsNot Nothing Then output.EmpresaMorada2 = CStr(dt.Rows.Find("EmpresaMorada2")(1))
					If dt.Rows.Find("EmpresaCodigoPostal") IsNot Nothing Then output.EmpresaCodigoPostal = CStr(dt.Rows.Find("EmpresaCodigoPostal")(1))
					If dt.Rows.Find("EmpresaLocalidade") IsNot Nothing Then output.EmpresaLocalidade = CStr(dt.Rows.Find("EmpresaLocalidade")(1))
					If dt.Rows.Find("EmpresaPais") IsNot Nothing Then output.EmpresaPais = CStr(dt.Rows.Find("EmpresaPais")(1))

					output.ImpressaoEspLevDireto = New List(Of String)
					If dt.Rows.Find("ImpressaoEspLevDireto") IsNot Nothing Then
						' The value is lowercased before splitting, so "ABC;Def" becomes
						' {"abc","def"}. Inserir(clsParametros) does not write this key, so it
						' keeps whatever is already stored.
						output.ImpressaoEspLevDireto = dt.Rows.Find("ImpressaoEspLevDireto")(1).ToString.ToLower().Split(";").ToList
					End If

					' PastaTabelas and PastaAnexos are only read here. The bulk write leaves their
					' rows as they are.
					If dt.Rows.Find("PastaTabelas") IsNot Nothing Then output.PastaTabelas = CStr(dt.Rows.Find("PastaTabelas")(1))
					If dt.Rows.Find("PastaAnexos") IsNot Nothing Then output.PastaAnexos = CStr(dt.Rows.Find("PastaAnexos")(1))

					' This is the only list field not pre-initialised, so without a row it keeps
					' the value set by clsParametros. Like ImpressaoEspLevDireto, its text is
					' lowercased before being split on ';'.
					If dt.Rows.Find("AprovacaoFreteClienteContas") IsNot Nothing Then
						output.AprovacaoFreteClienteContas = dt.Rows.Find("AprovacaoFreteClienteContas")(1).ToString.ToLower().Split(";").ToList
					End If

				End If
			End Using
		End Using

		Return output
	End Function


	''' <summary>
	''' Passes Propriedade to ver_Configuracao and maps only the first row returned, turning DBNull
	''' columns into Nothing. It returns Nothing when no row comes back.
	''' </summary>
	Public Function Ficha(ByVal Propriedade As String) As clsConfiguracao
		Dim resultado As clsConfiguracao = Nothing
		Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Configuracao")
			DALConn.defaultDB.AddInParameter(cmd, "Propriedade", DbType.String, Propriedade)
			Using reader As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
				If reader IsNot Nothing AndAlso reader.Read() Then
					resultado = New clsConfiguracao With {
					   .Propriedade = CStr(IIf(reader("Propriedade") Is DBNull.Value, Nothing, reader("Propriedade"))),
					   .Valor = CStr(IIf(reader("Valor") Is DBNull.Value, Nothing, reader("Valor"))) }
				End If
			End Using
		End Using
		Return resultado
	End Function

End Class
