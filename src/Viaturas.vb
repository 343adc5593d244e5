' Reads and writes vehicles, routes and fuel rates through SQL Server stored procedures. Each
' class hands out one lazily created shared instance. Every method opens its own SqlConnection
' from StringCnn, runs one named procedure and disposes the connection, so no connection or
' command outlives a call. Reads fill a DataTable, or a DataSet with several result sets for the
' fuel reference queries, and getLista or getFicha turn it into typed objects. Writes either bind
' each property as its own parameter or send the whole object serialized to text by
' TextFormatHelper. Batch writes of refuelling and usage records run inside one transaction.
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient

''' <summary>
''' The class declares no constructor, so it gets a public default one and New Viaturas can still
''' create instances apart from the one GetInstance returns.
''' </summary>
Public Class Viaturas
    Inherits dalBase
    ''' <summary>
    ''' Stays Nothing until the first GetInstance call, then holds the object every later call
    ''' returns.
    ''' </summary>
    Private Shared MinhaInstancia As Viaturas

    Public Shared Function GetInstance() As Viaturas
        ' Creates the instance on the first call only; every later call returns that same object.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Viaturas
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' The whole vehicle travels as one serialized text parameter, so which fields are stored and
    ''' how an existing plate is handled are decided inside GravarViatura. A property added to
    ''' Viatura reaches the database only if SerializeObject emits it and the procedure reads it.
    ''' </summary>
    Public Sub Gravar(ByRef registo As Classes.Viatura)
        Using sqlConn As New SqlClient.SqlConnection(StringCnn)
            sqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("GravarViatura", sqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@umaViatura", TextFormatHelper.SerializeObject(registo))
                sqlCmd.ExecuteNonQuery()
                ' Dispose at End Using would close the connection anyway. This Close only releases
                ' it a step earlier and is skipped if ExecuteNonQuery throws, a case the Using
                ' still covers.
                sqlConn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The row count from ExecuteNonQuery is discarded, so a plate that matches nothing completes
    ''' without error unless the procedure raises one.
    ''' </summary>
    Public Sub Eliminar(ByVal Matricula As String)
        Using SqlConn As New SqlConnection(StringCnn)
            SqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("EliminarViatura", SqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@Matricula", Matricula)
                sqlCmd.ExecuteNonQuery()
                SqlConn.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Filial goes through NullValueDB before binding, unlike the plain string keys elsewhere in
    ''' this class. That call decides how an empty or missing filial reaches getViaturasFilial.
    ''' </summary>
    Public Function Lista(ByVal Filial As String) As List(Of Viatura)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getViaturasFilial", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Filial", NullValueDB(Filial))
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            ' getLista maps the rows while dt is still inside its Using block, so the list is
            ' complete before the table is disposed.
            Return getLista(Of Viatura)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Overload choice: Lista() with no arguments binds here with SoOperacionais = True,
    ''' Lista(False) sends False, and Lista("x") goes to the Filial overload because a String
    ''' argument matches that one exactly.
    ''' </summary>
    Public Function Lista(Optional ByVal SoOperacionais As Boolean = True) As List(Of Viatura)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getViaturas", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@SoOperacionais", SoOperacionais)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of Viatura)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Fetches by plate and lets getFicha turn the table into one Viatura. What comes back when no
    ''' row matches depends on getFicha.
    ''' </summary>
    Public Function Ficha(ByVal Matricula As String) As Viatura
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getViatura", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Matricula", Matricula)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getFicha(Of Viatura)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Binds each Abastecimento property as its own parameter. AddWithValue infers each SQL type
    ''' from the .NET value, so changing a property's type changes what is sent. Keep these nine
    ''' parameters in step with RegistarAbastecimentos, which binds the same set.
    ''' </summary>
    Public Sub RegistarAbastecimento(ByVal registo As Abastecimento)
        Using sqlConn As New SqlClient.SqlConnection(StringCnn)
            sqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("RegistarAbastecimento", sqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@Viatura", registo.Viatura)
                sqlCmd.Parameters.AddWithValue("@Operador", registo.Operador)
                sqlCmd.Parameters.AddWithValue("@Data", registo.Data)
                sqlCmd.Parameters.AddWithValue("@KMs", registo.KMs)
                sqlCmd.Parameters.AddWithValue("@Valor", registo.Valor)
                sqlCmd.Parameters.AddWithValue("@Litros", registo.Litros)
                sqlCmd.Parameters.AddWithValue("@ValorAdBlue", registo.ValorAdBlue)
                sqlCmd.Parameters.AddWithValue("@LitrosAdBlue", registo.LitrosAdBlue)
                sqlCmd.Parameters.AddWithValue("@Posto", registo.Posto)
                sqlCmd.ExecuteNonQuery()
                sqlConn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Batch form of RegistarAbastecimento on one connection and one transaction. If any row's call
    ''' throws, Commit is never reached, and disposing the uncommitted transaction rolls back the
    ''' rows already sent, so the batch is stored whole or not at all. An empty list just commits an
    ''' empty transaction.
    ''' </summary>
    Public Sub RegistarAbastecimentos(ByVal lista As List(Of Abastecimento))
        Using sqlConn As New SqlClient.SqlConnection(StringCnn)
            sqlConn.Open()
            Using transaction As SqlClient.SqlTransaction = sqlConn.BeginTransaction()
                lista.ForEach(Sub(registo)
                                  ' The command must carry the transaction. SqlClient refuses to
                                  ' run a command on a connection with a pending local transaction
                                  ' unless its Transaction is set.
                                  Using sqlCmd As New SqlClient.SqlCommand("RegistarAbastecimento", sqlConn, transaction)
                                      sqlCmd.CommandType = CommandType.StoredProcedure
                                      sqlCmd.Parameters.AddWithValue("@Viatura", registo.Viatura)
                                      sqlCmd.Parameters.AddWithValue("@Operador", registo.Operador)
                                      sqlCmd.Parameters.AddWithValue("@Data", registo.Data)
                                      sqlCmd.Parameters.AddWithValue("@KMs", registo.KMs)
                                      sqlCmd.Parameters.AddWithValue("@Valor", registo.Valor)
                                      sqlCmd.Parameters.AddWithValue("@Litros", registo.Litros)
                                      sqlCmd.Parameters.AddWithValue("@ValorAdBlue", registo.ValorAdBlue)
                                      sqlCmd.Parameters.AddWithValue("@LitrosAdBlue", registo.LitrosAdBlue)
                                      sqlCmd.Parameters.AddWithValue("@Posto", registo.Posto)
                                      sqlCmd.ExecuteNonQuery()
                                  End Using
                              End Sub)
                ' Reached only after every ForEach iteration succeeded. An exception inside the
                ' lambda propagates out of ForEach and skips the commit.
                transaction.Commit()
                sqlConn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Takes no filter, so the list holds whatever getPostosAbastecimento returns.
    ''' </summary>
    Public Function ListaPostosAbastecimento() As List(Of PostoAbastecimento)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getPostosAbastecimento", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of PostoAbastecimento)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Same all-or-nothing transaction pattern as RegistarAbastecimentos. It makes one
    ''' RegistarUsoViaturas call per record, binding Viatura, Operador, Data, KMs and Inicio.
    ''' </summary>
    Public Sub RegistarUsoViaturas(ByVal lista As List(Of RegistoUsoViatura))
        Using SqlConn As New SqlConnection(StringCnn)
            SqlConn.Open()
            Using transaction As SqlClient.SqlTransaction = SqlConn.BeginTransaction()
                lista.ForEach(Sub(registo)
                                  Using sqlCmd As New SqlClient.SqlCommand("RegistarUsoViaturas", SqlConn, transaction)
                                      sqlCmd.CommandType = CommandType.StoredProcedure
                                      sqlCmd.Parameters.AddWithValue("@Viatura", registo.Viatura)
                                      sqlCmd.Parameters.AddWithValue("@Operador", registo.Operador)
                                      sqlCmd.Parameters.AddWithValue("@Data", registo.Data)
                                      sqlCmd.Parameters.AddWithValue("@KMs", registo.KMs)
                                      sqlCmd.Parameters.AddWithValue("@Inicio", registo.Inicio)
                                      sqlCmd.ExecuteNonQuery()
                                  End Using
                              End Sub)
                transaction.Commit()
                SqlConn.Close()
            End Using
        End Using
    End Sub

    Public Function ListaAbastecimentosViatura(ByVal Viatura As String, ByVal DataIncial As DateTime, ByVal DataFinal As DateTime) As List(Of Abastecimento)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getViaturaAbastecimentos", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Viatura", Viatura)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    da.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of Abastecimento)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Same date-range shape as ListaAbastecimentosViatura, but keyed by Estafeta instead of by
    ''' vehicle.
    ''' </summary>
    Public Function ListaAbastecimentosViaturasEstafeta(ByVal Estafeta As String, ByVal DataIncial As DateTime, ByVal DataFinal As DateTime) As List(Of Abastecimento)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getViaturasAbastecimentosEstafeta", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    da.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of Abastecimento)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Usage records for one vehicle over a date range, mapped to RegistoUsoViatura by getLista.
    ''' </summary>
    Public Function ListaRegistarUsoViatura(ByVal Viatura As String, ByVal DataIncial As DateTime, ByVal DataFinal As DateTime) As List(Of RegistoUsoViatura)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getViaturaRegistosUso", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Viatura", Viatura)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    da.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of RegistoUsoViatura)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Mirrors ListaRegistarUsoViatura with Estafeta as the key in place of the vehicle.
    ''' </summary>
    Public Function ListaUsoViaturasEstafeta(ByVal Estafeta As String, ByVal DataIncial As DateTime, ByVal DataFinal As DateTime) As List(Of RegistoUsoViatura)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getUsoViaturasEstafeta", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    da.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of RegistoUsoViatura)(dt)
        End Using
    End Function


    ''' <summary>
    ''' Returns plain strings, so it skips getLista and reads the Tipo column itself. The connection
    ''' is closed only by End Using.
    ''' </summary>
    Public Function getTiposManutencao() As List(Of String)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getTiposManutencaoViaturas", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            ' Rows are handled as Object, so x.item is late-bound and compiles only with Option
            ' Strict Off. Each Tipo value is converted to Char() and rebuilt as a String. For
            ' example, a cell holding "ABC" becomes {"A"c, "B"c, "C"c} and then "ABC". The list
            ' keeps the row order the procedure returns.
            Return dt.Rows.Cast(Of Object).Select(Function(x) New String(CType(x.item("Tipo"), Char()))).ToList()
        End Using
    End Function

End Class
''' <summary>
''' Route data access with the same shared-instance pattern and per-call connections as Viaturas.
''' Its three Lista overloads differ only in the procedure called and the filters bound.
''' </summary>
Public Class Rotas
    Inherits dalBase
    Private Shared MinhaInstancia As Rotas

    ''' <summary>
    ''' Creates the Rotas instance on the first call and returns that same object afterwards.
    ''' </summary>
    Public Shared Function GetInstance() As Rotas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Rotas
        End If
        Return MinhaInstancia
    End Function


    Public Sub Gravar(ByRef registo As Classes.Rota)
        Using sqlConn As New SqlClient.SqlConnection(StringCnn)
            sqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("GravarRota", sqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@umaRota", TextFormatHelper.SerializeObject(registo))
                sqlCmd.ExecuteNonQuery()
                sqlConn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by route key; the affected row count is not read.
    ''' </summary>
    Public Sub Eliminar(ByVal Rota As String)
        Using SqlConn As New SqlConnection(StringCnn)
            SqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("EliminarRota", SqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@Rota", Rota)
                sqlCmd.ExecuteNonQuery()
                SqlConn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Tipo is a RotaTipos enum, and AddWithValue sends its underlying numeric value. Renumbering
    ''' the enum's members therefore changes what getRotasTipo receives.
    ''' </summary>
    Public Function Lista(ByVal Tipo As RotaTipos) As List(Of Rota)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getRotasTipo", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of Rota)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Adds the filial filter. As in Viaturas.Lista(Filial), Filial goes through NullValueDB while
    ''' Tipo is bound as it is.
    ''' </summary>
    Public Function Lista(ByVal Tipo As RotaTipos, ByVal Filial As String) As List(Of Rota)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getRotasTipoFilial", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    da.SelectCommand.Parameters.AddWithValue("@Filial", NullValueDB(Filial))
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of Rota)(dt)
        End Using
    End Function

    ''' <summary>
    ''' The unfiltered list. A call with no arguments resolves here because it is the only
    ''' Rotas.Lista overload without parameters.
    ''' </summary>
    Public Function Lista() As List(Of Rota)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getRotas", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of Rota)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Single route by key, built from the table by getFicha.
    ''' </summary>
    Public Function Ficha(ByVal Rota As String) As Rota
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getRota", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Rota", Rota)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getFicha(Of Rota)(dt)
        End Using
    End Function
End Class
''' <summary>
''' Keeps fuel rates as sets tied to a date, each saved and read together with a
''' ValorGasoleoReferencia. Instance handling matches Viaturas.
''' </summary>
Public Class TaxasCombustivel
    Private Shared MinhaInstancia As TaxasCombustivel

    Public Shared Function GetInstance() As TaxasCombustivel
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New TaxasCombustivel
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Every rate getTaxasCombustivel returns, with no date filter.
    ''' </summary>
    Public Function Lista() As List(Of TaxaCombustivel)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getTaxasCombustivel", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of TaxaCombustivel)(dt)
        End Using
    End Function

    ''' <summary>
    ''' No date is passed; the procedure alone picks which date's rates come back.
    ''' </summary>
    Public Function getUltimasTaxasCombustivelData() As List(Of TaxaCombustivel)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getUltimasTaxasCombustivelData", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of TaxaCombustivel)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Data is a Date (DateTime), so any time part it carries is sent to the procedure as well.
    ''' </summary>
    Public Function getTaxasCombustivelData(ByVal Data As Date) As List(Of TaxaCombustivel)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getTaxasCombustivelData", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of TaxaCombustivel)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Maps rows to TaxaCombustivelData rather than to TaxaCombustivel.
    ''' </summary>
    Public Function getTaxasCombustivelDatas() As List(Of TaxaCombustivelData)
        Using dt As New DataTable
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getTaxasCombustivelDatas", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    SqlConn.Close()
                End Using
            End Using
            Return getLista(Of TaxaCombustivelData)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Operador is sent along with the date; how it is used is up to EliminarTaxasData.
    ''' </summary>
    Public Sub Eliminar(ByVal Data As Date, ByVal Operador As String)
        Using SqlConn As New SqlConnection(StringCnn)
            SqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("EliminarTaxasData", SqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@Data", Data)
                sqlCmd.Parameters.AddWithValue("@Operador", Operador)
                sqlCmd.ExecuteNonQuery()
                SqlConn.Close()
            End Using
        End Using
    End Sub


    Public Sub Inserir(ByVal Data As Date, ByVal Taxas As List(Of TaxaCombustivel), ByVal Operador As String, ValorGasoleoReferencia As Decimal)
        Using SqlConn As New SqlConnection(StringCnn)
            SqlConn.Open()
            Using sqlCmd As New SqlClient.SqlCommand("InserirTaxasCombustivel", SqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@Data", Data)
                sqlCmd.Parameters.AddWithValue("@Taxas", TextFormatHelper.SerializeObject(Taxas))
                sqlCmd.Parameters.AddWithValue("@Operador", Operador)
                sqlCmd.Parameters.AddWithValue("@ValorGasoleoReferencia", ValorGasoleoReferencia)
                sqlCmd.ExecuteNonQuery()
                SqlConn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' res.Data is copied from the argument, not read back from the database. Only the rates and
    ''' the reference value come from the result sets.
    ''' </summary>
    Public Function getTaxasCombustiveleReferenciaGasoleoData(ByVal Data As Date) As TaxasCombustivelGasoleoReferencia
        Dim res As New TaxasCombustivelGasoleoReferencia
        Using ds As New DataSet
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getTaxasCombustiveleReferenciaGasoleoData", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    ' Filling a DataSet keeps every result set the procedure returns, each as its
                    ' own table in order, so a single round trip brings both the rates and the
                    ' reference value.
                    da.Fill(ds)
                    SqlConn.Close()
                End Using
            End Using
            res.Data = Data
            ' Table 0 must hold the rate rows in the shape getLista expects for TaxaCombustivel.
            res.Taxas = getLista(Of TaxaCombustivel)(ds.Tables(0), "")
            ' Table 1 is reached by index, so the procedure must return at least two result sets.
            ' When that table has no rows, ValorGasoleoReferencia keeps its default value.
            If ds.Tables(1) IsNot Nothing AndAlso ds.Tables(1).Rows.Count > 0 Then
                ' The first cell is converted to String implicitly and parsed back with
                ' Decimal.TryParse using the current culture. If parsing fails, TryParse writes 0,
                ' so an unreadable value ends up as 0 rather than an error.
                Dim Valor As String = ds.Tables(1).Rows(0)(0)
                Decimal.TryParse(Valor, res.ValorGasoleoReferencia)
            End If
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Works like getTaxasCombustiveleReferenciaGasoleoData, but takes no date. The date comes from
    ''' a third result set, so the procedure must return rates, reference value and date in that
    ''' order.
    ''' </summary>
    Public Function getUltimasTaxasCombustiveleReferenciaGasoleoData() As TaxasCombustivelGasoleoReferencia
        Dim res As New TaxasCombustivelGasoleoReferencia
        Using ds As New DataSet
            Using SqlConn As New SqlConnection(StringCnn)
                SqlConn.Open()
                Using da As New SqlDataAdapter("getUltimasTaxasCombustiveleReferenciaGasoleoData", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(ds)
                    SqlConn.Close()
                End Using
            End Using
            ' Rates come from table 0, mapped the same way as in the dated variant.
            res.Taxas = getLista(Of TaxaCombustivel)(ds.Tables(0), "")
            If ds.Tables(1) IsNot Nothing AndAlso ds.Tables(1).Rows.Count > 0 Then
                Dim Valor As String = ds.Tables(1).Rows(0)(0)
                Decimal.TryParse(Valor, res.ValorGasoleoReferencia)
            End If
            ' Table 2 is also reached by index, so three result sets are required. res.Data stays
            ' at its default when that table is empty.
            If ds.Tables(2) IsNot Nothing AndAlso ds.Tables(2).Rows.Count > 0 Then
                Dim Data As String = ds.Tables(2).Rows(0)(0)
                ' Date.TryParse reads the text with the current culture. On failure it sets
                ' res.Data to Date.MinValue, which is also what an empty table 2 leaves.
                Date.TryParse(Data, res.Data)
            End If
        End Using
        Return res
    End Function

End Class
