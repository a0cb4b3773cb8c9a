''' <summary>
''' Checks the connection strings and connections that ConnectionStringBuilder produces for server
''' srv01 and catalog Docs. It checks the exact trusted and standard strings, and that each
''' connection object carries the same string and is handed back closed. It also checks that a
''' password containing a separator survives parsing as one value, and that a standard connection
''' really opens against a TestDatabase.
''' </summary>
Public Class ConnectionStringBuilderTests
  Private ReadOnly _builder As New ConnectionStringBuilder("srv01", "Docs")

  <Fact>
  Public Sub TrustedConnectionUsesWindowsLoginAndIsUnopened()
    Const expected As String = "Data Source=srv01;Initial Catalog=Docs;Integrated Security=SSPI;"
    Assert.Equal(expected, _builder.GetTrustedConnectionString())
    Using con = _builder.GetTrustedConnection()
      Assert.Equal(expected, con.ConnectionString)
      Assert.Equal(ConnectionState.Closed, con.State)
    End Using
  End Sub

  <Fact>
  Public Sub StandardConnectionCarriesUserAndPasswordAndIsUnopened()
    Const expected As String = "Data Source=srv01;Initial Catalog=Docs;User Id=scanner;Password=s3cret;"
    Assert.Equal(expected, _builder.GetStandardConnectionString("scanner", "s3cret"))
    Using con = _builder.GetStandardConnection("scanner", "s3cret")
      Assert.Equal(expected, con.ConnectionString)
      Assert.Equal(ConnectionState.Closed, con.State)
    End Using
  End Sub

  <Fact>
  Public Sub AValueWithASeparatorStaysOneValue()
    ' Parsing the string back shows the separator did not split the value: the password keeps its
    ' ';' tail, and the catalog stays Docs instead of Other.
    Dim parsed As New SqlClient.SqlConnectionStringBuilder(_builder.GetStandardConnectionString("scanner", "s3;Initial Catalog=Other"))
    Assert.Equal("s3;Initial Catalog=Other", parsed.Password)
    Assert.Equal("Docs", parsed.InitialCatalog)
  End Sub

  <Fact>
  Public Sub StandardConnectionOpensAgainstTheServer()
    Using db As New TestDatabase, con = db.Builder.GetStandardConnection("scanner", "s3cret")
      con.Open()
      Assert.Equal(ConnectionState.Open, con.State)
    End Using
  End Sub
End Class
