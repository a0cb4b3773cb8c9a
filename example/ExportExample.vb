''' <summary>
''' Does a caller's part: builds the connection string (standard when a user and password are given,
''' else trusted), exports one document and prints the status and the message. Exits 0 on Success.
''' </summary>
Module ExportExample
  Function Main(ByVal args() As String) As Integer
    If args.Length <> 6 AndAlso args.Length <> 8 Then
      Console.Error.WriteLine("usage: ExportExample <server> <database> <docID> <output.tif> <includePrivate> <burnRedaction> [<user> <password>]")
      Return 2
    End If
    Dim builder As New ConnectionStringBuilder(args(0), args(1))
    Dim connectionString As String = If(args.Length = 8, builder.GetStandardConnectionString(args(6), args(7)), builder.GetTrustedConnectionString())
    Dim result = New MultiPageExporter(connectionString).ExportMultiPageImage(CInt(args(2)), args(3), CBool(args(4)), CBool(args(5)))
    Console.WriteLine(result.status.ToString() & ": " & result.exceptionMessage)
    Return If(result.status = MultiPageExporter.ExportStatus.Success, 0, 1)
  End Function
End Module
