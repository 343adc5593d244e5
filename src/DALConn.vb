''' <summary>
''' Holds a shared connection string and the Enterprise Library SqlDatabase built from it, together
''' with helpers that convert between DBNull and Nothing and copy DataRow cells onto object
''' properties by name. StringCnn and defaultDB are kept in step: the first read of StringCnn loads
''' PackGestConnection from configuration and builds defaultDB, and assigning StringCnn rebuilds
''' defaultDB. ToType maps a single row, and getFicha and getLista apply it to one row or to every
''' row of a table.
''' </summary>
Public Class DALConn
Shared _StringCnn As String
    Public Shared defaultDB As Global.Microsoft.Practices.EnterpriseLibrary.Data.Database
    ''' <summary>
    ''' Builds defaultDB from PackGestConnection, when the .config file holds it, before any DAL
    ''' class or shared method reads defaultDB.
    ''' </summary>
    Shared Sub New()
        ' The ToString call only forces the StringCnn getter to run; its result is discarded.
        If System.Configuration.ConfigurationManager.ConnectionStrings("PackGestConnection") IsNot Nothing Then StringCnn.ToString()
    End Sub
    Public Shared Property StringCnn() As String
        Get
            ' Once _StringCnn holds text, later reads never rebuild defaultDB. If
            ' PackGestConnection is absent from configuration, ConnectionStrings returns Nothing
            ' and reading ConnectionString throws a NullReferenceException.
            If String.IsNullOrEmpty(_StringCnn) Then
                _StringCnn = System.Configuration.ConfigurationManager.ConnectionStrings("PackGestConnection").ConnectionString
                defaultDB = New Global.Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(_StringCnn)
            End If
            Return _StringCnn
        End Get
        Set(ByVal Value As String)
            _StringCnn = Value
            ' Assigning a string replaces defaultDB at once, so every later defaultDB call goes to
            ' the new database.
            defaultDB = New Global.Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Value)
        End Set
    End Property

    Public Shared PastaXML As String

    ''' <summary>
    ''' Turns a DBNull cell into Nothing and passes any other value through unchanged.
    ''' </summary>
    Public Shared Function NullValue(ByVal Valor As Object) As Object
        If Not Valor Is DBNull.Value Then
            Return Valor
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Works like NullValue but returns the text form of a non-null value, so a cell holding 12
    ''' comes back as "12".
    ''' </summary>
    Public Shared Function NullValueString(ByVal Valor As Object) As Object
        If Not Valor Is DBNull.Value Then
            Return Valor.ToString
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Converts in the parameter direction: Nothing becomes DBNull, and any other value passes
    ''' through, including an empty string passed as Object.
    ''' </summary>
    Public Shared Function NullValueDB(ByVal Valor As Object) As Object
        If Valor IsNot Nothing Then
            Return Valor
        Else
            Return DBNull.Value
        End If
    End Function
    ''' <summary>
    ''' This overload is chosen over the Object one for String arguments, and it treats "" like
    ''' Nothing, so both are sent as DBNull.
    ''' </summary>
    Public Shared Function NullValueDB(ByVal Valor As String) As Object

        If Not String.IsNullOrEmpty(Valor) Then
            Return Valor
        Else
            Return DBNull.Value
        End If
    End Function


	''' <summary>
	''' Função que passa as colunas da BD para as propriedades da Classe, numa conversão linear, ignorando o que não esta na classe, e ignorando o que não esta na BD.
	''' </summary>
	''' <typeparam name="T">Classe</typeparam>
	''' <param name="row"></param>
	''' <param name="Prefixo">Tabela da BD será o prefixo</param>
	''' <returns></returns>
	Public Shared Function ToType(Of T As New)(ByVal row As DataRow, Optional Prefixo As String = "") As T
		' T needs a parameterless constructor, and any property with no matching column keeps the
		' value that constructor gives it.
		Dim item As New T()
		Dim properties = System.ComponentModel.TypeDescriptor.GetProperties(item)
		For Each info As System.ComponentModel.PropertyDescriptor In properties
			' The column name is Prefixo followed by the property name, so with Prefixo "CP_" the
			' property Estado reads column "CP_Estado". Properties with no such column are
			' skipped.
			If row.Table.Columns.IndexOf(Prefixo & info.Name) >= 0 Then
				' A value is copied only when the cell's runtime type exactly equals the property
				' type, or its underlying type for a Nullable property, or when the property is an
				' enum and the cell is not DBNull. So an Int32 cell fills an Integer or Integer?
				' property, while an Int64 cell or a DBNull cell leaves an Integer property
				' unchanged.
				If row(Prefixo & info.Name).GetType Is If(Nullable.GetUnderlyingType(info.PropertyType), info.PropertyType) OrElse (info.PropertyType.IsEnum AndAlso row(Prefixo & info.Name) IsNot DBNull.Value) Then
					info.SetValue(item, row.Item(Prefixo & info.Name))
				End If
			End If
		Next
		Return item
	End Function

	Public Shared Function getFicha(Of T As New)(dados As DataTable, Optional Prefix As String = "") As T
		' Only the first row is mapped. The result is Nothing when dados is Nothing or has no
		' rows.
		getFicha = Nothing
		If dados IsNot Nothing Then
			For Each row As DataRow In dados.Rows
				getFicha = ToType(Of T)(row, Prefix)
				Exit For
			Next
		End If
	End Function
	Public Shared Function getFicha(Of T As New)(dados As DataRow, Optional Prefix As String = "") As T
		' Maps the given row, or returns Nothing when dados is Nothing.
		getFicha = Nothing
		If dados IsNot Nothing Then
			getFicha = ToType(Of T)(dados, Prefix)
		End If
	End Function

	Public Shared Function getLista(Of T As New)(dados As DataTable, Optional Prefix As String = "") As List(Of T)
		' Produces one mapped item per row, in table order, and an empty list rather than Nothing
		' when dados is Nothing.
		getLista = New List(Of T)
		If dados IsNot Nothing Then
			For Each row As DataRow In dados.Rows
				getLista.Add(ToType(Of T)(row, Prefix))
			Next
		End If
	End Function

	Public Shared Sub EscreverXML(ByVal Ficheiro As String, ByVal Texto As String)
        ' The True argument opens the file for appending, creating it if it does not exist, so
        ' each call adds Texto and a line break to the end.
        Using sw As New System.IO.StreamWriter(Ficheiro, True)
            sw.WriteLine(Texto)
        End Using
    End Sub
End Class
