' Writes the pages of one document into a single multi-page TIFF with CCITT Group 4 compression,
' and reports the outcome as an ExportResults value instead of throwing. The database supplies
' both the resource folder and the ordered page rows. Each page file is loaded through
' TIFFUtil.GetImage, which may burn in redactions, and is then appended as a frame. The first page
' bitmap owns the output file: it is saved first, later pages are added to it, and a final flush
' closes the file.
Imports System.Drawing
Imports System.IO
Imports System.Data.SqlClient

Public Class MultiPageExporter
  Private _conStr As String

  Public Structure ExportResults
    Public status As ExportStatus
    Public exceptionMessage As String
  End Structure
  Public Enum ExportStatus
    Success = 0
    GeneralFailure = 1
    FileFailure = 2
  End Enum

  Public Sub New(ByVal connectionString As String)
    _conStr = connectionString
  End Sub

  Public Function ExportMultiPageImage(ByVal docID As Integer, ByVal filename As String, ByVal includePrivate As Boolean, ByVal burnRedaction As Boolean) As ExportResults
    Dim er As New ExportResults
    er.status = ExportStatus.Success
    er.exceptionMessage = ""

    Try
      ' The SaveFlag parameter changes meaning per call: MultiFrame on the first save,
      ' FrameDimensionPage for each added page, and Flush at the end.
      Dim encoder As Imaging.Encoder = Imaging.Encoder.SaveFlag
      Dim codec As Imaging.ImageCodecInfo = Nothing
      For Each c As Imaging.ImageCodecInfo In Imaging.ImageCodecInfo.GetImageEncoders
        If c.MimeType = "image/tiff" Then
          codec = c
          Exit For
        End If
      Next

      Using con As New SqlConnection(_conStr)
        con.Open()
        Using com As New SqlCommand
          com.Connection = con
          com.CommandText = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
          ' If the option row is missing, ExecuteScalar returns Nothing, so ToString throws and
          ' the export ends as GeneralFailure.
          Dim resourceFolder As String = com.ExecuteScalar.ToString
          ' When private images are excluded, rows with no matching image type are dropped too,
          ' since comparing a null Private value with 1 is not true.
          com.CommandText = "SELECT Images.* FROM Images LEFT JOIN ImageTypes ON Images.ImageTypeID = ImageTypes.ImageTypeID WHERE DocID = " & docID & " " & IIf(Not includePrivate, "AND ImageTypes.Private <> 1 ", "") & "ORDER BY PageNumber"
          Using rs As SqlDataReader = com.ExecuteReader()

            Dim ep As New Imaging.EncoderParameters(2)
            Dim bmp As Bitmap = Nothing, b As Bitmap = Nothing
            ep.Param(0) = New System.Drawing.Imaging.EncoderParameter(Drawing.Imaging.Encoder.Compression, CInt(System.Drawing.Imaging.EncoderValue.CompressionCCITT4))
            ep.Param(1) = New Imaging.EncoderParameter(encoder, CInt(System.Drawing.Imaging.EncoderValue.MultiFrame))
            Try
              Dim t As New TIFFUtil

              Do While rs.Read
                Dim path As String = resourceFolder & "\Images\" & rs("RelativePath") & "\" & rs("Filename")
                Debug.WriteLine("Processing " & path)
                ' Page files that don't exist are skipped without error, so an export that finds
                ' none writes no file yet still reports Success.
                If File.Exists(path) Then
                  b = t.GetImage(path, burnRedaction)
                  If bmp Is Nothing Then
                    bmp = b
                    bmp.Save(filename, codec, ep)
                    ep.Param(1) = New Imaging.EncoderParameter(encoder, CInt(System.Drawing.Imaging.EncoderValue.FrameDimensionPage))
                  Else
                    bmp.SaveAdd(b, ep)
                    b.Dispose()
                  End If
                End If
              Loop

              If Not bmp Is Nothing Then
                ep.Param(1) = New Imaging.EncoderParameter(encoder, CInt(System.Drawing.Imaging.EncoderValue.Flush))
                bmp.SaveAdd(ep)
              End If
            Catch ex As Exception
              ' Errors while reading, burning or writing pages give FileFailure. Errors from the
              ' connection, the queries or the codec lookup reach the outer handler and give
              ' GeneralFailure.
              er.status = ExportStatus.FileFailure
              er.exceptionMessage = ex.Message
            Finally
              If Not bmp Is Nothing Then bmp.Dispose()
              If Not b Is Nothing Then b.Dispose()
              ep.Dispose()
            End Try
          End Using
        End Using
      End Using
    Catch ex As Exception
      er.status = ExportStatus.GeneralFailure
      er.exceptionMessage = ex.Message
    End Try

    Return er
  End Function

End Class
