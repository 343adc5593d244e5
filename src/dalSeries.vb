#Region "Imports"
Imports Classes
Imports Microsoft.VisualBasic
Imports System.Data.Common
#End Region

''' <summary>
''' Data access for numbering series. Every call goes through DALConn.defaultDB and a named stored
''' procedure.
''' </summary>
Public Class dalSeries
Inherits dalBase

#Region "Instance"
  ''' <summary>
  ''' Shared by all callers through GetInstance. The public constructor still lets callers create
  ''' separate instances.
  ''' </summary>
  Private Shared MinhaInstancia As dalSeries

  Public Shared Function GetInstance() As dalSeries
    ' Created on the first call and returned unchanged on every later call.
    If (MinhaInstancia Is Nothing) Then
        MinhaInstancia = New dalSeries()
    End If
    Return (MinhaInstancia)
  End Function

  Public Sub New()
  End Sub
#End Region

#Region "Metodos Private"
#End Region

#Region "Metodos Heranca"
#End Region

#Region "Metodos Public"
  ''' <summary>
  ''' Inserir
  ''' </summary>
  ''' <param name="umSerie">Objecto do tipo Classes.clsSeries</param>
  ''' <remarks>
  ''' Cria e executa o comando stored procedure Inserir_Serie para inserir
  ''' um novo registo na BD com base na instrução SQL:
  '''        Inserir_Serie
  ''' </remarks>
  Public Sub Inserir(ByVal umSerie As Classes.clsSeries)
    Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Serie")
        ' Both Nothing and an empty string are sent as DBNull, so the database cannot tell them
        ' apart.
        DALConn.defaultDB.AddInParameter(cmd, "Serie", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umSerie.Serie), CType(umSerie.Serie, Object), DBNull.Value))
        DALConn.defaultDB.AddInParameter(cmd, "Descricao", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umSerie.Descricao), CType(umSerie.Descricao, Object), DBNull.Value))
        ' Always sent as a boolean value, never as DBNull.
        DALConn.defaultDB.AddInParameter(cmd, "Por_Defeito", System.Data.DbType.Boolean, umSerie.Por_Defeito)
        DALConn.defaultDB.ExecuteNonQuery(cmd)
    End Using
  End Sub

  ''' <summary>
  ''' Eliminar
  ''' </summary>
  ''' <param name="Serie"></param>
  ''' <remarks>
  ''' Cria e executa o comando stored procedure Eliminar_Serie para eliminar
  ''' um registo na BD com base na instrução SQL:
  '''        Eliminar_Serie 
  ''' </remarks>
  Public Sub Eliminar(ByVal Serie As String)
    Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Serie")
        ' An empty or Nothing code is sent as DBNull, as in Inserir.
        DALConn.defaultDB.AddInParameter(cmd, "Serie", System.Data.DbType.String, If(Not String.IsNullOrEmpty(Serie), CType(Serie, Object), DBNull.Value))
        DALConn.defaultDB.ExecuteNonQuery(cmd)
    End Using
  End Sub

  ''' <summary>
  ''' Alterar
  ''' </summary>
  ''' <param name="umSerie">Objecto do tipo Classes.clsSeries</param>
  ''' <remarks>
  ''' Cria e executa o comando stored procedure Alterar_Serie para alterar
  ''' um registo na BD com base na instrução SQL:
  '''        Alterar_Serie
  ''' </remarks>
  Public Sub Alterar(ByVal umSerie As Classes.clsSeries)
    Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Serie")
        DALConn.defaultDB.AddInParameter(cmd, "Serie", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umSerie.Serie), CType(umSerie.Serie, Object), DBNull.Value))
        DALConn.defaultDB.AddInParameter(cmd, "Descricao", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umSerie.Descricao), CType(umSerie.Descricao, Object), DBNull.Value))
        DALConn.defaultDB.AddInParameter(cmd, "Por_Defeito", System.Data.DbType.Boolean, umSerie.Por_Defeito)
        DALConn.defaultDB.ExecuteNonQuery(cmd)
    End Using
  End Sub

  ''' <summary>
  ''' Lista 
  ''' </summary>
  ''' <returns>
  ''' Uma lista do tipo List(Of Classes.clsSeries)
  ''' </returns>
  ''' <remarks>
  ''' Cria e executa o comando stored procedure ver_Series para pesquisar na BD
  ''' um conjunto de registos com base na instrução SQL:
  '''        ver_Series 
  ''' O valor devolvido é carregado para dentro da coleção.
  ''' </remarks>
  Public Function Lista() As List(Of Classes.clsSeries)
    ' Callers get an empty list, never Nothing, when no rows come back.
    Dim lst_Series As New List(Of Classes.clsSeries)
    Using dtr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Series")
      If (Not dtr Is Nothing) Then
        While (dtr.Read())
          Dim umSerie As New Classes.clsSeries
          ' IIf evaluates both branches, so the column is read even when it holds DBNull. A
          ' DBNull column becomes Nothing on the object.
          umSerie.Serie = IIf(dtr("Serie") Is DBNull.Value, Nothing, dtr("Serie"))
          umSerie.Descricao = IIf(dtr("Descricao") Is DBNull.Value, Nothing, dtr("Descricao"))
          umSerie.Por_Defeito = IIf(dtr("Por_Defeito") Is DBNull.Value, Nothing, dtr("Por_Defeito"))
          lst_Series.Add(umSerie)
        End While
      End If
    End Using
    Return lst_Series
  End Function

  ''' <summary>
  ''' Ficha
  ''' </summary>
  ''' <returns>
  ''' Um objecto do tipo Classes.clsSeries
  ''' </returns>
  ''' <remarks>
  ''' Cria e executa o comando stored procedure ver_Serie para pesquisar um registo na BD
  ''' com base na instrução SQL:
  '''        ver_Serie 
  ''' O valor devolvido é carregado para dentro do objecto.
  ''' Se não existir devolve Nothing
  ''' </remarks>
  Public Function Ficha(ByVal Serie As String) As Classes.clsSeries
    Dim umSerie As Classes.clsSeries = Nothing
    Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Serie")
        ' Unlike the other methods, this passes the code as given, so an empty string is sent as
        ' an empty string and not as DBNull.
        DALConn.defaultDB.AddInParameter(cmd, "Serie", System.Data.DbType.String, Serie)
        Using dtr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
            If Not (dtr Is Nothing) Then
                ' Only the first row is used. Any further rows are ignored, and if no row comes
                ' back the method returns Nothing.
                If (dtr.Read()) Then
            umSerie = New Classes.clsSeries
                    umSerie.Serie = IIf(dtr("Serie") Is DBNull.Value, Nothing, dtr("Serie"))
                    umSerie.Descricao = IIf(dtr("Descricao") Is DBNull.Value, Nothing, dtr("Descricao"))
                    umSerie.Por_Defeito = IIf(dtr("Por_Defeito") Is DBNull.Value, Nothing, dtr("Por_Defeito"))
                End If
            End If
    End Using
    End Using
    Return umSerie
  End Function

#End Region

End Class
