''' <summary>
''' Runs MultiPageExporter end to end against a TestDatabase. Documents seeds the resource path, the
''' image types and the page rows; Export asks for document 1, and each test checks the status and
''' message that come back. Page selection is observed through Trace lines captured by Recorder, and
''' page writing through the output TIFF. The tests expect FileFailure for an unreadable page, and
''' GeneralFailure for a missing resource path or an unreachable server.
''' </summary>
Public Class MultiPageExporterTests
  ''' <summary>Exports document 1 to Folder/out.tif through a standard connection to db.</summary>
  Private Shared Function Export(ByVal db As TestDatabase, Optional ByVal includePrivate As Boolean = False) As MultiPageExporter.ExportResults
    ' Burning redactions is always off here, so only page selection and TIFF writing are
    ' exercised.
    Return New MultiPageExporter(db.Builder.GetStandardConnectionString("scanner", "s3cret")).ExportMultiPageImage(1, Path.Combine(db.Folder, "out.tif"), includePrivate, False)
  End Function

  ''' <summary>A database whose resource folder is Folder/res, with document 1 listing the given pages
  ''' (RelativePath doc1) as public pages. The exporter joins with "\": on Linux a part of the file name.</summary>
  Private Shared Function Documents(ParamArray files() As String) As TestDatabase
    Dim db As New TestDatabase
    ' The page paths are built under this folder; the test that leaves this row out expects
    ' GeneralFailure.
    db.Execute("INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', @p0)", Path.Combine(db.Folder, "res"))
    ' Type 1 is public and type 2 is private; the pages added below all use type 1.
    db.Execute("INSERT INTO ImageTypes (ImageTypeID, Private) VALUES (1, 0), (2, 1)")
    For i As Integer = 0 To files.Length - 1
      ' PageNumber counts from 1 in the order of files.
      db.Execute("INSERT INTO Images (DocID, PageNumber, ImageTypeID, RelativePath, Filename) VALUES (1, @p0, 1, 'doc1', @p1)", i + 1, files(i))
    Next
    Return db
  End Function

  Private Class Recorder
    Inherits TraceListener
    Friend ReadOnly Lines As New List(Of String)
    Public Overrides Sub Write(ByVal message As String)
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
      ' Only the "Processing " lines are kept, so the list shows which pages the exporter visits
      ' and in what order, unaffected by other trace output.
      If message.StartsWith("Processing ") Then Lines.Add(message)
    End Sub
  End Class

  <Fact>
  Public Sub PrivatePagesAndPagesWithoutATypeAreChosenOnlyWithIncludePrivateInPageOrder()
    Using db = Documents()
      ' Pages are inserted out of order and mixed with a document 2 row, so the expected lists
      ' prove both ordering by PageNumber and filtering by DocID; type 9 has no ImageTypes row.
      db.Execute("INSERT INTO Images (DocID, PageNumber, ImageTypeID, RelativePath, Filename) VALUES (1, 3, 9, 'doc1', 'untyped.tif'), (1, 2, 2, 'doc1', 'private.tif'), (1, 1, 1, 'doc1', 'public.tif'), (2, 1, 1, 'doc2', 'other.tif')")
      Dim output As String = Path.Combine(db.Folder, "out.tif")
      ' For example, page("public.tif") is "Processing " & Folder & "/res\Images\doc1\public.tif".
      Dim page = Function(name As String) "Processing " & db.Folder & "/res\Images\doc1\" & name
      Dim recorder As New Recorder
      Trace.Listeners.Add(recorder)
      Try
        Dim result = Export(db)
        ' Without includePrivate, only the type-1 page is processed; the private and untyped pages
        ' are left out.
        Assert.Equal({page("public.tif")}, recorder.Lines)
        Assert.Equal(MultiPageExporter.ExportStatus.Success, result.status)
        recorder.Lines.Clear()
        result = Export(db, True)
        Assert.Equal({page("public.tif"), page("private.tif"), page("untyped.tif")}, recorder.Lines)
        Assert.Equal(MultiPageExporter.ExportStatus.Success, result.status)
      Finally
        ' Trace.Listeners is shared by the whole process, so the recorder is removed even when an
        ' assertion fails.
        Trace.Listeners.Remove(recorder)
      End Try
      ' None of the listed page files exist, yet both runs report Success and no output file
      ' appears.
      Assert.False(File.Exists(output))
    End Using
  End Sub

  <Fact>
  Public Sub ThePagesAreWrittenToTheOutputTiff()
    Using db = Documents("page1.jpg")
      WritePage(db.Folder & "/res\Images\doc1\page1.jpg")
      Dim output As String = Path.Combine(db.Folder, "out.tif")
      Dim result = Export(db)
      ' libgdiplus (Mono) has no Image.SaveAdd: the first page is written, then the final Flush fails.
      If Type.GetType("Mono.Runtime") Is Nothing Then
        Assert.Equal(MultiPageExporter.ExportStatus.Success, result.status)
      Else
        Assert.Equal(MultiPageExporter.ExportStatus.FileFailure, result.status)
        Assert.Contains("[GDI+ status: NotImplemented]", result.exceptionMessage)
      End If
      ' On both runtimes the first page reaches the file, so its 100x50 size is checked either
      ' way.
      Using tiff = Image.FromFile(output)
        Assert.Equal(New Size(100, 50), tiff.Size)
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub APageFileThatIsNotAnImageIsAFileFailure()
    Using db = Documents("page1.jpg")
      ' The page file exists but holds text, so the failure comes from loading the image, not from
      ' finding the file.
      File.WriteAllText(db.Folder & "/res\Images\doc1\page1.jpg", "not an image")
      Dim result = Export(db)
      Assert.Equal(MultiPageExporter.ExportStatus.FileFailure, result.status)
    End Using
  End Sub

  <Fact>
  Public Sub WithoutAResourcePathTheExportFailsGenerally()
    Using db As New TestDatabase
      Dim result = Export(db)
      Assert.Equal(MultiPageExporter.ExportStatus.GeneralFailure, result.status)
      Assert.NotEmpty(result.exceptionMessage)
    End Using
  End Sub

  <Fact>
  Public Sub WhenNothingListensTheExportFailsGenerally()
    ' Binding to port 0 and stopping at once yields a loopback port on which nothing listens.
    Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    probe.Start()
    Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
    probe.Stop()
    ' "Connect Timeout=2;" follows the builder's trailing ';' and keeps the failed attempt short.
    Dim connectionString As String = New ConnectionStringBuilder("127.0.0.1," & port, "Docs").GetStandardConnectionString("scanner", "s3cret") & "Connect Timeout=2;"
    Dim result = New MultiPageExporter(connectionString).ExportMultiPageImage(1, Path.Combine(Path.GetTempPath(), "unused.tif"), False, False)
    Assert.Equal(MultiPageExporter.ExportStatus.GeneralFailure, result.status)
    Assert.NotEmpty(result.exceptionMessage)
  End Sub
End Class
