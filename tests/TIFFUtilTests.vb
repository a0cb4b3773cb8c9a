''' <summary>
''' Checks TIFFUtil.GetImage on the 100x50 test page. With burning on, the rectangles described in
''' the page's tag 700 are filled, and the page comes back at 1 bit per pixel. With burning off, or
''' with no tag 700, the page keeps its loaded format.
''' </summary>
Public Class TIFFUtilTests
  Implements IDisposable

  ''' <summary>
  ''' Each test instance gets its own random temp folder, which Dispose deletes together with its
  ''' contents.
  ''' </summary>
  Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
  Private ReadOnly _util As New TIFFUtil
  ''' <summary>
  ''' One rectangle at 10,10 of size 20x20 covers x and y from 10 to 30, clear of the red mark at x
  ''' 60-80.
  ''' </summary>
  Private Const Redaction As String = "<x><RectangleAnnotation><Data><Location>10,10</Location><Size>20,20</Size></Data></RectangleAnnotation></x>"

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(_folder, True)
  End Sub

  Private Function Page(ByVal xmp As String) As String
    Dim file As String = Path.Combine(_folder, "page.jpg")
    WritePage(file, xmp)
    Return file
  End Function

  <Fact>
  Public Sub BurningFillsEachRectangleAndTurnsThePageBitonal()
    Using bmp = _util.GetImage(Page(Redaction), True)
      Assert.Equal(Imaging.PixelFormat.Format1bppIndexed, bmp.PixelFormat)
      Assert.Equal(New Size(100, 50), bmp.Size)
      Assert.Equal(Color.Black.ToArgb, bmp.GetPixel(20, 20).ToArgb) ' the rectangle
      Assert.Equal(Color.Black.ToArgb, bmp.GetPixel(70, 25).ToArgb) ' the red mark: R+G+B is 255
      ' (45,25) lies between the rectangle and the mark, and (20,40) lies below the rectangle, so
      ' both must stay white.
      Assert.Equal(Color.White.ToArgb, bmp.GetPixel(45, 25).ToArgb)
      Assert.Equal(Color.White.ToArgb, bmp.GetPixel(20, 40).ToArgb)
    End Using
  End Sub

  <Fact>
  Public Sub WithoutBurningThePageIsReturnedAsLoaded()
    Using bmp = _util.GetImage(Page(Redaction), False)
      Assert.NotEqual(Imaging.PixelFormat.Format1bppIndexed, bmp.PixelFormat)
      ' Unburned, the rectangle's area keeps the page's white background.
      Assert.Equal(Color.White.ToArgb, bmp.GetPixel(20, 20).ToArgb)
    End Using
  End Sub

  <Fact>
  Public Sub APageWithoutTag700IsReturnedAsLoadedWhenBurning()
    Using bmp = _util.GetImage(Page(Nothing), True)
      Assert.NotEqual(Imaging.PixelFormat.Format1bppIndexed, bmp.PixelFormat)
      Assert.Equal(New Size(100, 50), bmp.Size)
    End Using
  End Sub
End Class
