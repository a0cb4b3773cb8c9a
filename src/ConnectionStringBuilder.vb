Imports System.Data.SqlClient

Public Class ConnectionStringBuilder
  ''' <summary>
  ''' Placeholders are filled by plain text substitution; a value that holds a quote, "=", ";" or white
  ''' space goes in quoted (see Quote), so it can't end its property or add another.
  ''' </summary>
  Private Const SQL_TRUSTED As String = "Data Source=<SERVER>;Initial Catalog=<DATABASE>;Integrated Security=SSPI;"
  Private Const SQL_STANDARD As String = "Data Source=<SERVER>;Initial Catalog=<DATABASE>;User Id=<USER>;Password=<PASS>;"
  Private _Server, _Database As String
  Public Sub New(ByVal server As String, ByVal database As String)
    _Server = server
    _Database = database
  End Sub
  Public Function GetTrustedConnectionString() As String
    Return SQL_TRUSTED.Replace("<SERVER>", Quote(_Server)).Replace("<DATABASE>", Quote(_Database))
  End Function
  Public Function GetStandardConnectionString(ByVal user As String, ByVal password As String) As String
    Return SQL_STANDARD.Replace("<SERVER>", Quote(_Server)).Replace("<DATABASE>", Quote(_Database)).Replace("<USER>", Quote(user)).Replace("<PASS>", Quote(password))
  End Function
  Private Shared Function Quote(ByVal value As String) As String
    Dim sb As New System.Text.StringBuilder
    Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(sb, "k", value)
    Return sb.ToString.Substring(2)
  End Function
  ''' <summary>
  ''' The connection is returned unopened; the caller owns it and must open and dispose it.
  ''' </summary>
  Public Function GetTrustedConnection() As SqlConnection
    Return New SqlConnection(GetTrustedConnectionString)
  End Function
  Public Function GetStandardConnection(ByVal user As String, ByVal password As String) As SqlConnection
    Return New SqlConnection(GetStandardConnectionString(user, password))
  End Function
End Class
