' Reads and maintains companies, each a code in Empresa with a Nome, by calling stored procedures.
' Inserir, Eliminar, Alterar, Lista, ListaEmpresasAtivas and Ficha run through DALConn.defaultDB
' and map reader columns by hand, turning DBNull into Nothing. ListaAtivas and
' getEmpresaServicosSeguimento instead open their own SqlConnection from StringCnn and fill a
' DataSet or DataTable with a SqlDataAdapter. Callers share one instance through GetInstance.
Imports Classes
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class dalEmpresas
    Inherits dalBase

    ''' <summary>
    ''' Holds the single shared instance. GetInstance creates it on the first call and returns that
    ''' same object afterwards.
    ''' </summary>
    Private Shared MinhaInstancia As dalEmpresas

    Public Shared Function GetInstance() As dalEmpresas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalEmpresas
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Nothing and empty strings for Empresa and Nome are sent as DBNull. Alterar applies the same
    ''' rule.
    ''' </summary>
    Public Sub Inserir(umEmpresa As clsEmpresas)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa.Empresa), umEmpresa.Empresa, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa.Nome), umEmpresa.Nome, DBNull.Value))

            DALConn.defaultDB.ExecuteNonQuery(cmd)

        End Using
    End Sub

    ''' <summary>
    ''' The code is passed unchanged, so what happens when it matches no company, or when Nothing is
    ''' passed, is decided by Eliminar_Empresa.
    ''' </summary>
    Public Sub Eliminar(Empresa As String)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)

            DALConn.defaultDB.ExecuteNonQuery(cmd)

        End Using
    End Sub

    Public Sub Alterar(umEmpresa As clsEmpresas)
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa.Empresa), umEmpresa.Empresa, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(Not String.IsNullOrEmpty(umEmpresa.Nome), umEmpresa.Nome, DBNull.Value))

            DALConn.defaultDB.ExecuteNonQuery(cmd)

        End Using
    End Sub

    ''' <summary>
    ''' Returns every row of ver_Empresas, including Ativo, or an empty list when there are no rows.
    ''' </summary>
    Public Function Lista() As List(Of clsEmpresas)
        Dim ListaEmpresas As List(Of clsEmpresas) = New List(Of clsEmpresas)()

        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Empresas")
            If Not dr Is Nothing Then
                While dr.Read()
                    Dim umEmpresa As clsEmpresas = New clsEmpresas()
                    umEmpresa.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    umEmpresa.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    umEmpresa.Ativo = IIf(dr("Ativo") Is DBNull.Value, Nothing, dr("Ativo"))
                    ListaEmpresas.Add(umEmpresa)
                End While
            End If
        End Using

        Return ListaEmpresas
    End Function

    ''' <summary>
    ''' Fills a DataSet from ver_Empresas_Seguimento and converts its first table into clsEmpresas
    ''' objects through getLista. The procedure must return at least one result set, otherwise
    ''' Tables(0) throws.
    ''' </summary>
    Public Function ListaAtivas() As List(Of clsEmpresas)
        Dim ListaEmpresas As List(Of clsEmpresas) = Nothing

        Using dataSet As DataSet = New DataSet()

            Using cnn As SqlConnection = New SqlConnection(StringCnn)
                cnn.Open()

                Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("ver_Empresas_Seguimento", cnn)
                    dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

                    dataAdapter.Fill(dataSet)
                End Using

                cnn.Close()
            End Using

            If dataSet IsNot Nothing Then
                ListaEmpresas = getLista(Of clsEmpresas)(dataSet.Tables(0))
            End If
        End Using

        Return ListaEmpresas
    End Function

    ''' <summary>
    ''' Uses the same column mapping as Lista but reads ver_Empresas_Ativas, so which rows count as
    ''' active is decided by that procedure.
    ''' </summary>
    Public Function ListaEmpresasAtivas() As List(Of clsEmpresas)
        Dim ListaEmpresas As List(Of clsEmpresas) = New List(Of clsEmpresas)()

        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Empresas_Ativas")
            If Not dr Is Nothing Then
                While dr.Read()
                    Dim umEmpresa As clsEmpresas = New clsEmpresas()
                    umEmpresa.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    umEmpresa.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    umEmpresa.Ativo = IIf(dr("Ativo") Is DBNull.Value, Nothing, dr("Ativo"))
                    ListaEmpresas.Add(umEmpresa)
                End While
            End If
        End Using

        Return ListaEmpresas
    End Function


    ''' <summary>
    ''' Returns Nothing when no company matches. Only Empresa and Nome are read, so Ativo keeps its
    ''' default value.
    ''' </summary>
    Public Function Ficha(Empresa As String) As clsEmpresas
        Dim umEmpresa As clsEmpresas = Nothing

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing Then
                    If dr.Read() Then
                        umEmpresa = New clsEmpresas()
                        umEmpresa.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                        umEmpresa.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    End If
                End If
            End Using
        End Using

        Return umEmpresa
    End Function

    Public Function getEmpresaServicosSeguimento(Empresa As String) As List(Of clsSimples)
        Dim ListaSimples As List(Of clsSimples) = New List(Of clsSimples)()

        Using dadosDataTable As New DataTable()

            Using cnn As SqlConnection = New SqlConnection(StringCnn)
                cnn.Open()

                Using dataAdapter As SqlDataAdapter = New SqlDataAdapter("ver_Empresa_Servicos_Seguimento", cnn)
                    dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' The company code goes through NullValueDB before it is bound to @Empresa.
                    dataAdapter.SelectCommand.Parameters.AddWithValue("@Empresa", NullValueDB(Empresa))

                    dataAdapter.Fill(dadosDataTable)
                End Using

                cnn.Close()
            End Using

            If dadosDataTable IsNot Nothing Then
                ' The first column of each row becomes the first clsSimples argument and the
                ' second column becomes the second, so the order of the procedure's columns
                ' matters.
                ListaSimples = (From x In dadosDataTable Select New clsSimples(x(0), x(1))).ToList()
            End If
        End Using

        ListaSimples.Insert(0, New clsSimples("", "Todos"))
        Return ListaSimples
    End Function


End Class
