Public Class MultiPageExporterTests
  Private Shared Function Export(ByVal connectionString As String, ByVal output As String) As MultiPageExporter.ExportResults
    Return New MultiPageExporter(connectionString).ExportMultiPageImage(1, output, False, False)
  End Function

  <Fact>
  Public Sub WithoutAResourcePathTheExportFailsGenerally()
    Using db As New TestDatabase
      Dim result = Export(db.Builder.GetStandardConnectionString("scanner", "s3cret"), Path.Combine(db.Folder, "out.tif"))
      Assert.Equal(MultiPageExporter.ExportStatus.GeneralFailure, result.status)
      Assert.NotEmpty(result.exceptionMessage)
    End Using
  End Sub

  <Fact>
  Public Sub WhenNothingListensTheExportFailsGenerally()
    Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    probe.Start()
    Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
    probe.Stop()
    Dim result = Export(New ConnectionStringBuilder("127.0.0.1," & port, "Docs").GetStandardConnectionString("scanner", "s3cret") & "Connect Timeout=2;", Path.Combine(Path.GetTempPath(), "unused.tif"))
    Assert.Equal(MultiPageExporter.ExportStatus.GeneralFailure, result.status)
    Assert.NotEmpty(result.exceptionMessage)
  End Sub
End Class
