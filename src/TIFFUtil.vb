' Loads one page image and, when asked, burns its rectangle annotations in before reducing the
' page to 1 bit per pixel. GetImage looks for annotation XML in the image's property item 700 and
' passes the page to BurnAnnotations. BurnAnnotations copies the page to a drawable 32bpp bitmap,
' fills each rectangle, and then hands it to ConvertToBitonal. Each step disposes the bitmap it
' was given, so only the returned bitmap is left for the caller to dispose.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Xml

Friend Class TIFFUtil
  Friend Function GetImage(ByVal Filename As String, ByVal BurnAnnotations As Boolean) As Bitmap
    Dim img As Image = Image.FromFile(Filename)

    If BurnAnnotations Then
      For Each p As Imaging.PropertyItem In img.PropertyItems
        If p.Id = 700 Then
          Dim xmp() As Byte = p.Value

          ' If the value is empty, or there is no id 700 item, or BurnAnnotations is off, the page
          ' comes back as loaded, in its own pixel format rather than 1bpp.
          If xmp.Length > 0 Then
            img = Me.BurnAnnotations(img, xmp)
          End If

          Exit For
        End If
      Next
    End If

    Return img
  End Function

  Private Function BurnAnnotations(ByVal bmp As Bitmap, ByVal xmp() As Byte) As Bitmap
    Dim doc As New XmlDocument
    ' With no resolver, the XML is parsed without fetching any external resource.
    doc.XmlResolver = Nothing
    Dim b As Bitmap
    Dim l, h, w As Decimal
    Dim t As Decimal
    Dim g As Drawing.Graphics
    Dim pair() As String
    Dim s As String
    Dim xmpData As String
    Dim nl As XmlNodeList
    Dim n As XmlNode

    ' Graphics cannot draw on indexed formats, so the page is first copied to 32bpp PArgb at the
    ' same resolution, and the loaded page is then disposed.
    b = New Bitmap(bmp.Width, bmp.Height, Drawing.Imaging.PixelFormat.Format32bppPArgb)
    b.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
    g = Drawing.Graphics.FromImage(b)
    g.DrawImageUnscaled(bmp, 0, 0)
    bmp.Dispose()

    ' The bytes are decoded with the system's default code page before parsing.
    xmpData = System.Text.Encoding.Default.GetString(xmp)
    doc.LoadXml(xmpData)
    nl = doc.SelectNodes("//RectangleAnnotation")

    For Each n In nl
      ' Location holds "left,top" and Size holds "width,height". For example, "10,20" and "100,40"
      ' fill a 100 by 40 rectangle at (10,20). A missing node or a number that can't be parsed
      ' throws, and the export then reports FileFailure.
      s = n.SelectSingleNode("Data/Location").InnerText
      pair = s.Split(",")
      l = CDec(pair(0))
      t = CDec(pair(1))
      s = n.SelectSingleNode("Data/Size").InnerText
      pair = s.Split(",")
      w = CDec(pair(0))
      h = CDec(pair(1))

      ' The green fill sums to 128 in the bitonal test, below 500, so redactions come out black.
      g.FillRectangle(Drawing.Brushes.Green, CType(l, Single), CType(t, Single), CType(w, Single), CType(h, Single))
    Next

    g.Dispose()

    b = ConvertToBitonal(b)

    Return b
  End Function

  ''' <summary>
  ''' Disposes src. A pixel turns white only if its red, green and blue (bytes 2, 1 and 0 of its 4
  ''' B, G, R, A bytes) sum above 500; white sums to 765.
  ''' </summary>
  Private Function ConvertToBitonal(ByVal src As Bitmap) As Bitmap
    Dim ret As Bitmap

    ' A source already in 32bpp PArgb is cloned so the original can be disposed. Any other format
    ' is redrawn into a new 32bpp PArgb bitmap.
    If src.PixelFormat <> Drawing.Imaging.PixelFormat.Format32bppPArgb Then
      ret = New Bitmap(src.Width, src.Height, Drawing.Imaging.PixelFormat.Format32bppPArgb)
      ret.SetResolution(src.HorizontalResolution, src.VerticalResolution)
      With Drawing.Graphics.FromImage(ret)
        .DrawImageUnscaled(src, 0, 0)
        .Dispose()
      End With
    Else
      ret = src.Clone
    End If
    src.Dispose()

    Dim srcBmData As Drawing.Imaging.BitmapData = ret.LockBits(New Rectangle(0, 0, ret.Width, ret.Height), Drawing.Imaging.ImageLockMode.ReadOnly, ret.PixelFormat)
    Dim srcLength As Integer = srcBmData.Stride * srcBmData.Height
    Dim srcValues(srcLength) As Byte
    Marshal.Copy(srcBmData.Scan0, srcValues, 0, srcLength)
    ret.UnlockBits(srcBmData)

    Dim dst As New Bitmap(ret.Width, ret.Height, Drawing.Imaging.PixelFormat.Format1bppIndexed)
    dst.SetResolution(ret.HorizontalResolution, ret.VerticalResolution)
    Dim dstBmData As Drawing.Imaging.BitmapData = dst.LockBits(New Rectangle(0, 0, dst.Width, dst.Height), Drawing.Imaging.ImageLockMode.WriteOnly, Drawing.Imaging.PixelFormat.Format1bppIndexed)
    Dim dstLength As Integer = dstBmData.Stride * dstBmData.Height
    Dim dstValues(dstLength) As Byte

    Dim iSrc As Integer = 0
    Dim iDst As Integer = 0
    Dim sum As Integer = 0
    Dim b As Byte = 0
    Dim k As Integer = 0
    Dim red As Integer
    Dim green As Integer
    Dim blue As Integer
    Dim cutOff As Integer = 500

    ' Each row starts at its own stride offset because rows are padded, in both the source and the
    ' target.
    For j As Integer = 0 To (ret.Height - 1)
      iSrc = j * srcBmData.Stride
      iDst = j * dstBmData.Stride
      b = 0
      ' k is the bit for the current pixel, running from 128 for the leftmost pixel of each byte
      ' down to 1. A set bit is white in the default 1bpp palette.
      k = 128

      For i As Integer = 0 To (ret.Width - 1)
        blue = srcValues(iSrc)
        green = srcValues(iSrc + 1)
        red = srcValues(iSrc + 2)
        sum = red + green + blue

        If sum > cutOff Then
          b = b + CByte(k)
        End If

        If k = 1 Then
          dstValues(iDst) = b
          iDst += 1
          b = 0
          k = 128
        Else
          k = k >> 1
        End If

        iSrc += 4
      Next

      ' A width that isn't a multiple of 8 leaves a partial byte. For width 10, pixels 9 and 10
      ' set bits 128 and 64, k stops at 32, and the byte is written here.
      If k <> 128 Then
        dstValues(iDst) = b
      End If

    Next

    Marshal.Copy(dstValues, 0, dstBmData.Scan0, dstLength)
    dst.UnlockBits(dstBmData)

    If Not ret Is src Then
      ret.Dispose()
    End If

    Return dst
  End Function
End Class
