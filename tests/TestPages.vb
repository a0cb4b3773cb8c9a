''' <summary>Makes the page files that the tests load: a white JPEG with a red mark.</summary>
Friend Module TestPages
  ''' <summary>Writes a 100x50 white JPEG with a red mark at x 60-80, y 10-40. With xmp, the file
  ''' carries it as EXIF IFD0 tag 700 (SetPropertyItem is not supported on Mono, so the APP1 segment
  ''' is written after the SOI by hand).</summary>
  Friend Sub WritePage(ByVal path As String, Optional ByVal xmp As String = Nothing)
    Dim jpeg() As Byte
    Using bmp As New Bitmap(100, 50), g = Graphics.FromImage(bmp), ms As New MemoryStream
      g.Clear(Color.White)
      g.FillRectangle(Brushes.Red, 60, 10, 20, 30)
      bmp.Save(ms, Imaging.ImageFormat.Jpeg)
      jpeg = ms.ToArray()
    End Using
    Using fs As New FileStream(path, FileMode.Create), w As New BinaryWriter(fs)
      w.Write(jpeg, 0, 2)
      If xmp IsNot Nothing Then
        Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(xmp)
        Dim length As Integer = 2 + 6 + 26 + data.Length
        w.Write(New Byte() {&HFF, &HE1, CByte(length >> 8), CByte(length And &HFF)})
        w.Write(System.Text.Encoding.ASCII.GetBytes("Exif" & vbNullChar & vbNullChar & "II*" & vbNullChar))
        w.Write(8) ' offset of IFD0
        w.Write(CShort(1)) ' one entry: tag 700, type 7 (undefined), count, value offset
        w.Write(CShort(700))
        w.Write(CShort(7))
        w.Write(data.Length)
        w.Write(26)
        w.Write(0) ' no next IFD
        w.Write(data)
      End If
      w.Write(jpeg, 2, jpeg.Length - 2)
    End Using
  End Sub
End Module
