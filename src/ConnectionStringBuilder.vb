Imports System.Data.SqlClient

Public Class ConnectionStringBuilder
  ''' <summary>
  ''' Placeholders are filled by plain text substitution, and values go in as given, without quoting
  ''' or escaping.
  ''' </summary>
  Private Const SQL_TRUSTED As String = "Data Source=<SERVER>;Initial Catalog=<DATABASE>;Integrated Security=SSPI;"
  Private Const SQL_STANDARD As String = "Data Source=<SERVER>;Initial Catalog=<DATABASE>;User Id=<USER>;Password=<PASS>;"
  Private _Server, _Database As String
  Public Sub New(ByVal server As String, ByVal database As String)
    _Server = server
    _Database = database
  End Sub
  Public Function GetTrustedConnectionString() As String
    Return SQL_TRUSTED.Replace("<SERVER>", _Server).Replace("<DATABASE>", _Database)
  End Function
  Public Function GetStandardConnectionString(ByVal user As String, ByVal password As String) As String
    Return SQL_STANDARD.Replace("<SERVER>", _Server).Replace("<DATABASE>", _Database).Replace("<USER>", user).Replace("<PASS>", password)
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
