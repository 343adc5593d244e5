Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Transportes.Global.Common.sqlClient
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
''' <summary>
''' VAT rules are keyed by Codigo and reached only through stored procedures.
''' </summary>
Public Class dalRegras_Iva
    Inherits dalBase

    Private Shared MinhaInstancia As dalRegras_Iva
    Public Shared Function GetInstance() As dalRegras_Iva

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalRegras_Iva
        End If
        Return MinhaInstancia
    End Function
    ''' <summary>
    ''' Inserts one VAT rule. Codigo is sent as given, without the empty-to-NULL mapping applied to
    ''' Descricao and IVA.
    ''' </summary>
    Public Sub Inserir(ByVal umRegra_Iva As clsRegras_Iva)

        ' A execução da Stored Procedure faz-se utilizando um Command
        Using Command As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Regra_Iva")

            ' Definir os parâmetros de entrada
            defaultDB.AddInParameter(Command, "Codigo", DbType.String, umRegra_Iva.Codigo)
            defaultDB.AddInParameter(Command, "Descricao", DbType.String, If(Not String.IsNullOrEmpty(umRegra_Iva.Descricao), umRegra_Iva.Descricao, DBNull.Value))
            ' The rate is sent as text (DbType.String). An empty value is stored as NULL.
            defaultDB.AddInParameter(Command, "IVA", DbType.String, If(Not String.IsNullOrEmpty(umRegra_Iva.IVA), umRegra_Iva.IVA, DBNull.Value))

            defaultDB.ExecuteNonQuery(Command)

        End Using

    End Sub
    ''' <summary>
    ''' The parameter is a single Char, so this method can only delete rules whose code is one
    ''' character long. The character is sent as a string.
    ''' </summary>
    Public Sub Eliminar(ByVal Codigo As Char)

        Using Command As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Regra_Iva")

            defaultDB.AddInParameter(Command, "Codigo", DbType.String, Codigo)

            defaultDB.ExecuteNonQuery(Command)

        End Using

    End Sub
    ''' <summary>
    ''' Uses the same parameters and mapping as Inserir. Codigo is again passed unchanged, while an
    ''' empty Descricao or IVA becomes NULL.
    ''' </summary>
    Public Sub Alterar(ByVal umRegra_Iva As clsRegras_Iva)

        Using Command As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Regra_Iva")
            defaultDB.AddInParameter(Command, "Codigo", DbType.String, umRegra_Iva.Codigo)
            defaultDB.AddInParameter(Command, "Descricao", DbType.String, If(Not String.IsNullOrEmpty(umRegra_Iva.Descricao), umRegra_Iva.Descricao, DBNull.Value))
            defaultDB.AddInParameter(Command, "IVA", DbType.String, If(Not String.IsNullOrEmpty(umRegra_Iva.IVA), umRegra_Iva.IVA, DBNull.Value))

            defaultDB.ExecuteNonQuery(Command)

        End Using

    End Sub
    ''' <summary>
    ''' Returns every VAT rule from ver_Regras_Iva. With no rows the result is an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsRegras_Iva)

        ' Declarar o objeto ListaRegras_Iva do Tipo Lista (List)
        Dim ListaRegras_Iva = New List(Of clsRegras_Iva)

        ' Declarar um objeto MeuDataReader do tiPO IDataReader
        ' A execução da Stored Procedure é feita usando uma Function do tipo Reader
        Using MeuDataReader = defaultDB.ExecuteReader("ver_Regras_Iva")

            ' Verificar se o objeto MeuDataReader está Vazio ou (Nothing)
            If MeuDataReader IsNot Nothing Then

                ' Enquanto houver registos para ler
                While MeuDataReader.Read

                    ' Declarar e Instanciar um objeto RegistoRegras_Iva do Tipo clsRegras_Iva
                    Dim RegistoRegras_Iva = New clsRegras_Iva

                    ' Mapear os Atributos da Classe (Propriedades) com os Campos de cada registo retornado pela StoredProcedure
                    RegistoRegras_Iva.Codigo = IIf(MeuDataReader("Codigo") Is DBNull.Value, Nothing, MeuDataReader("Codigo"))
                    ' DBNull columns become Nothing. IIf evaluates both branches, so each column
                    ' is read twice.
                    RegistoRegras_Iva.Descricao = IIf(MeuDataReader("Descricao") Is DBNull.Value, Nothing, MeuDataReader("Descricao"))
                    RegistoRegras_Iva.IVA = IIf(MeuDataReader("IVA") Is DBNull.Value, Nothing, MeuDataReader("IVA"))


                    ' Adicionar o registo à lista de Regras_Iva
                    ListaRegras_Iva.Add(RegistoRegras_Iva)

                End While


            End If

        End Using

        ' Retornar a lista de Regras_Iva
        Return ListaRegras_Iva

    End Function
    ''' <summary>
    ''' Fetches one rule by a one-character code, sent as a string. Returns Nothing when no row
    ''' matches. If more rows come back, only the first is used.
    ''' </summary>
    Public Function Ficha(ByVal Codigo As Char) As clsRegras_Iva

        ' Declarar o objeto Regra_Iva (Objeto a Retornar)
        Dim Regra_Iva As clsRegras_Iva = Nothing


        ' A execução da Stored Procedure faz-se utilizando um Command
        Using Command As DbCommand = defaultDB.GetStoredProcCommand("ver_Regra_Iva")

            ' Definir os parâmetros (no caso do SELECT, só parâmetros de Entrada)
            defaultDB.AddInParameter(Command, "Codigo", DbType.String, Codigo)

            ' A execução da Stored Procedure faz-se utilizando um DataReader (para registos)
            Using MeuDataReader As IDataReader = defaultDB.ExecuteReader(Command)

                If MeuDataReader IsNot Nothing Then

                    If MeuDataReader.Read Then

                        ' Inicializar o objeto Regra_Iva
                        Regra_Iva = New clsRegras_Iva
                        Regra_Iva.Codigo = IIf(MeuDataReader("Codigo") Is DBNull.Value, Nothing, MeuDataReader("Codigo"))
                        Regra_Iva.Descricao = IIf(MeuDataReader("Descricao") Is DBNull.Value, Nothing, MeuDataReader("Descricao"))
                        Regra_Iva.IVA = IIf(MeuDataReader("IVA") Is DBNull.Value, Nothing, MeuDataReader("IVA"))


                    End If

                End If

            End Using

        End Using


        Return Regra_Iva

    End Function
End Class
