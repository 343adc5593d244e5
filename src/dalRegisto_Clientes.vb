' Maps client registration records between clsRegisto_Clientes objects and SQL Server stored
' procedures, using one procedure for each operation. Callers reach every method through the
' single shared instance that GetInstance returns. All methods except Existe_Registos use
' defaultDB from dalBase to build and run stored-procedure commands. Inserir and Alterar send
' empty text fields as database NULLs, and Lista and Ficha mostly turn NULL columns back into
' Nothing, so an empty string saved here comes back as Nothing. Existe_Registos opens its own
' SqlConnection with StringCnn and reruns the same listing procedure that Lista uses.
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Transportes.Global.Common.sqlClient
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Public Class dalRegisto_Clientes
    Inherits dalBase

    ''' <summary>
    ''' Holds the one instance handed out by GetInstance. It stays Nothing until the first call.
    ''' </summary>
    Private Shared MinhaInstancia As dalRegisto_Clientes
    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call, so
    ''' all callers share one data-access object.
    ''' </summary>
    Public Shared Function GetInstance() As dalRegisto_Clientes

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalRegisto_Clientes
        End If
        Return MinhaInstancia
    End Function
    ''' <summary>
    ''' Adds a new client record through Inserir_Registo_Cliente. An empty ID sends NULL. Any other
    ''' value must be GUID text, or New Guid throws a FormatException before the database is
    ''' reached.
    ''' </summary>
    Public Sub Inserir(ByVal umRegisto_Cliente As clsRegisto_Clientes)

        ' A execução da Stored Procedure faz-se utilizando um Command
        Using Command As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Registo_Cliente")

            ' Definir os parâmetros de entrada
            defaultDB.AddInParameter(Command, "ID", DbType.Guid, If(String.IsNullOrEmpty(umRegisto_Cliente.ID), DBNull.Value, New Guid(umRegisto_Cliente.ID)))
            ' Empty or Nothing text is sent as DBNull rather than as an empty string, and the same
            ' rule applies to each text parameter below.
            defaultDB.AddInParameter(Command, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Nome), umRegisto_Cliente.Nome, DBNull.Value))
            defaultDB.AddInParameter(Command, "Morada", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Morada), umRegisto_Cliente.Morada, DBNull.Value))
            defaultDB.AddInParameter(Command, "CodigoPostal", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.CodigoPostal), umRegisto_Cliente.CodigoPostal, DBNull.Value))
            defaultDB.AddInParameter(Command, "Localidade", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Localidade), umRegisto_Cliente.Localidade, DBNull.Value))
            defaultDB.AddInParameter(Command, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Pais), umRegisto_Cliente.Pais, DBNull.Value))
            defaultDB.AddInParameter(Command, "Telefone", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Telefone), umRegisto_Cliente.Telefone, DBNull.Value))
            defaultDB.AddInParameter(Command, "email", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.email), umRegisto_Cliente.email, DBNull.Value))
            defaultDB.AddInParameter(Command, "Contacto", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Contacto), umRegisto_Cliente.Contacto, DBNull.Value))
            ' Data is passed as it stands, without the empty-to-NULL mapping used for the text
            ' fields.
            defaultDB.AddInParameter(Command, "Data", DbType.Date, umRegisto_Cliente.Data)
            defaultDB.AddInParameter(Command, "NIF", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.NIF), umRegisto_Cliente.NIF, DBNull.Value))

            ' Runs the procedure without reading any results. The Using block disposes the command
            ' afterwards, even if the call throws.
            defaultDB.ExecuteNonQuery(Command)

        End Using

    End Sub
    ''' <summary>
    ''' Deletes the record whose GUID matches ID. Unlike Inserir, there is no empty check: Nothing
    ''' raises ArgumentNullException, and malformed text raises FormatException from New Guid.
    ''' </summary>
    Public Sub Eliminar(ByVal ID As String)

        Using Command As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Registo_Cliente")

            defaultDB.AddInParameter(Command, "ID", DbType.Guid, New Guid(ID))

            defaultDB.ExecuteNonQuery(Command)

        End Using

    End Sub
    ''' <summary>
    ''' Sends the record to Alterar_Registo_Cliente with the same parameter set and the same
    ''' conversions as Inserir. An empty ID becomes NULL here as well.
    ''' </summary>
    Public Sub Alterar(ByVal umRegisto_Cliente As clsRegisto_Clientes)

        Using Command As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Registo_Cliente")
            defaultDB.AddInParameter(Command, "ID", DbType.Guid, If(String.IsNullOrEmpty(umRegisto_Cliente.ID), DBNull.Value, New Guid(umRegisto_Cliente.ID)))
            defaultDB.AddInParameter(Command, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Nome), umRegisto_Cliente.Nome, DBNull.Value))
            defaultDB.AddInParameter(Command, "Morada", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Morada), umRegisto_Cliente.Morada, DBNull.Value))
            defaultDB.AddInParameter(Command, "CodigoPostal", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.CodigoPostal), umRegisto_Cliente.CodigoPostal, DBNull.Value))
            defaultDB.AddInParameter(Command, "Localidade", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Localidade), umRegisto_Cliente.Localidade, DBNull.Value))
            defaultDB.AddInParameter(Command, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Pais), umRegisto_Cliente.Pais, DBNull.Value))
            defaultDB.AddInParameter(Command, "Telefone", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Telefone), umRegisto_Cliente.Telefone, DBNull.Value))
            defaultDB.AddInParameter(Command, "email", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.email), umRegisto_Cliente.email, DBNull.Value))
            defaultDB.AddInParameter(Command, "Contacto", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.Contacto), umRegisto_Cliente.Contacto, DBNull.Value))
            defaultDB.AddInParameter(Command, "Data", DbType.Date, umRegisto_Cliente.Data)
            defaultDB.AddInParameter(Command, "NIF", DbType.String, If(Not String.IsNullOrEmpty(umRegisto_Cliente.NIF), umRegisto_Cliente.NIF, DBNull.Value))

            defaultDB.ExecuteNonQuery(Command)

        End Using

    End Sub
    ''' <summary>
    ''' Returns each row of ver_Registo_Clientes as a new clsRegisto_Clientes, in the order the
    ''' reader yields them. With no rows the result is an empty list, not Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsRegisto_Clientes)

        ' Declarar o objeto ListaRegisto_Clientes do Tipo Lista (List)
        Dim ListaRegisto_Clientes = New List(Of clsRegisto_Clientes)

        ' Declarar um objeto MeuDataReader do tiPO IDataReader
        ' A execução da Stored Procedure é feita usando uma Function do tipo Reader
        Using MeuDataReader = defaultDB.ExecuteReader("ver_Registo_Clientes")

            ' Verificar se o objeto MeuDataReader está Vazio ou (Nothing)
            If MeuDataReader IsNot Nothing Then

                ' Enquanto houver registos para ler
                While MeuDataReader.Read

                    ' Declarar e Instanciar um objeto RegistoRegisto_Clientes do Tipo clsRegisto_Clientes
                    Dim RegistoRegisto_Clientes = New clsRegisto_Clientes

                    ' Mapear os Atributos da Classe (Propriedades) com os Campos de cada registo retornado pela StoredProcedure
                    RegistoRegisto_Clientes.ID = IIf(MeuDataReader("ID") Is DBNull.Value, Nothing, MeuDataReader("ID"))
                    ' IIf evaluates both branches, so each column is read even when it is NULL. A
                    ' NULL becomes Nothing before the assignment converts it to the property's
                    ' type.
                    RegistoRegisto_Clientes.Nome = IIf(MeuDataReader("Nome") Is DBNull.Value, Nothing, MeuDataReader("Nome"))
                    RegistoRegisto_Clientes.Morada = IIf(MeuDataReader("Morada") Is DBNull.Value, Nothing, MeuDataReader("Morada"))
                    RegistoRegisto_Clientes.CodigoPostal = IIf(MeuDataReader("CodigoPostal") Is DBNull.Value, Nothing, MeuDataReader("CodigoPostal"))
                    RegistoRegisto_Clientes.Localidade = IIf(MeuDataReader("Localidade") Is DBNull.Value, Nothing, MeuDataReader("Localidade"))
                    RegistoRegisto_Clientes.Pais = IIf(MeuDataReader("Pais") Is DBNull.Value, Nothing, MeuDataReader("Pais"))
                    RegistoRegisto_Clientes.Telefone = IIf(MeuDataReader("Telefone") Is DBNull.Value, Nothing, MeuDataReader("Telefone"))
                    RegistoRegisto_Clientes.email = IIf(MeuDataReader("email") Is DBNull.Value, Nothing, MeuDataReader("email"))
                    RegistoRegisto_Clientes.Contacto = IIf(MeuDataReader("Contacto") Is DBNull.Value, Nothing, MeuDataReader("Contacto"))
                    RegistoRegisto_Clientes.Data = IIf(MeuDataReader("Data") Is DBNull.Value, Nothing, MeuDataReader("Data"))
                    RegistoRegisto_Clientes.NIF = IIf(MeuDataReader("NIF") Is DBNull.Value, Nothing, MeuDataReader("NIF"))
                    ' Here a NULL Particular becomes Nothing, whereas Ficha substitutes False for
                    ' the same column.
                    RegistoRegisto_Clientes.Particular = IIf(MeuDataReader("Particular") Is DBNull.Value, Nothing, MeuDataReader("Particular"))


                    ' Adicionar o registo à lista de Registo_Clientes
                    ListaRegisto_Clientes.Add(RegistoRegisto_Clientes)

                End While


            End If

        End Using

        ' Retornar a lista de Registo_Clientes
        Return ListaRegisto_Clientes

    End Function
    ''' <summary>
    ''' Loads one record by GUID through ver_Registo_Cliente. ID must be valid GUID text, as in
    ''' Eliminar.
    ''' </summary>
    Public Function Ficha(ByVal ID As String) As clsRegisto_Clientes

        ' Declarar o objeto Registo_Cliente (Objeto a Retornar)
        Dim Registo_Cliente As clsRegisto_Clientes = Nothing


        ' A execução da Stored Procedure faz-se utilizando um Command
        Using Command As DbCommand = defaultDB.GetStoredProcCommand("ver_Registo_Cliente")

            ' Definir os parâmetros (no caso do SELECT, só parâmetros de Entrada)
            defaultDB.AddInParameter(Command, "ID", DbType.Guid, New Guid(ID))

            ' A execução da Stored Procedure faz-se utilizando um DataReader (para registos)
            Using MeuDataReader As IDataReader = defaultDB.ExecuteReader(Command)

                If MeuDataReader IsNot Nothing Then

                    ' Only the first row is read. If the procedure returns none, Registo_Cliente
                    ' stays Nothing.
                    If MeuDataReader.Read Then

                        ' Inicializar o objeto Registo_Cliente
                        Registo_Cliente = New clsRegisto_Clientes
                        Registo_Cliente.ID = IIf(MeuDataReader("ID") Is DBNull.Value, Nothing, MeuDataReader("ID"))
                        Registo_Cliente.Nome = IIf(MeuDataReader("Nome") Is DBNull.Value, Nothing, MeuDataReader("Nome"))
                        Registo_Cliente.Morada = IIf(MeuDataReader("Morada") Is DBNull.Value, Nothing, MeuDataReader("Morada"))
                        Registo_Cliente.CodigoPostal = IIf(MeuDataReader("CodigoPostal") Is DBNull.Value, Nothing, MeuDataReader("CodigoPostal"))
                        Registo_Cliente.Localidade = IIf(MeuDataReader("Localidade") Is DBNull.Value, Nothing, MeuDataReader("Localidade"))
                        Registo_Cliente.Pais = IIf(MeuDataReader("Pais") Is DBNull.Value, Nothing, MeuDataReader("Pais"))
                        Registo_Cliente.Telefone = IIf(MeuDataReader("Telefone") Is DBNull.Value, Nothing, MeuDataReader("Telefone"))
                        Registo_Cliente.email = IIf(MeuDataReader("email") Is DBNull.Value, Nothing, MeuDataReader("email"))
                        Registo_Cliente.Contacto = IIf(MeuDataReader("Contacto") Is DBNull.Value, Nothing, MeuDataReader("Contacto"))
                        Registo_Cliente.Data = IIf(MeuDataReader("Data") Is DBNull.Value, Nothing, MeuDataReader("Data"))
                        Registo_Cliente.NIF = IIf(MeuDataReader("NIF") Is DBNull.Value, Nothing, MeuDataReader("NIF"))
                        ' A NULL Particular defaults to False here, unlike in Lista.
                        Registo_Cliente.Particular = IIf(MeuDataReader("Particular") Is DBNull.Value, False, MeuDataReader("Particular"))


                    End If

                End If

            End Using

        End Using


        ' Nothing means the procedure returned no row for this ID, so callers must check for it
        ' before using the result.
        Return Registo_Cliente

    End Function
    ''' <summary>
    ''' Reports whether ver_Registo_Clientes returns at least one row. It bypasses defaultDB,
    ''' connecting with StringCnn directly and loading the full result into a DataTable only to
    ''' count its rows.
    ''' </summary>
    Public Function Existe_Registos() As Boolean

        Using TabelaRegisto_Clientes As New DataTable

            Using MinhaConexao As New SqlConnection(StringCnn)

                ' Opening the connection first makes Fill use this open connection and leave it
                ' open. The enclosing Using closes it when the method returns.
                MinhaConexao.Open()
                Using Adaptador As New SqlDataAdapter("ver_Registo_Clientes", MinhaConexao)
                    ' Without this line, the adapter would send the name as SQL text rather than
                    ' calling the stored procedure.
                    Adaptador.SelectCommand.CommandType = CommandType.StoredProcedure
                    Adaptador.Fill(TabelaRegisto_Clientes)
                    ' Returning from inside the nested Using blocks still disposes the adapter,
                    ' the connection and the table. For example, two rows give a Count of 2 and so
                    ' return True, while no rows return False.
                    Return TabelaRegisto_Clientes IsNot Nothing AndAlso TabelaRegisto_Clientes.Rows.Count > 0
                End Using
            End Using
        End Using
    End Function
End Class
