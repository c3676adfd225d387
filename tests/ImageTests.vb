' Checks PSImage, which turns a picture file or a bitmap into hex-encoded RGB data. On the page,
' each image is defined as a named data array and then drawn with translate, scale and an image
' dictionary whose ImageMatrix flips the rows. The static and instance hex helpers return or write
' one lowercase hex row per pixel row. Missing files, unsupported kinds, missing output folders
' and null images are refused.
Imports System.Drawing

Public Class ImageTests

    ''' <summary>Saves a two-pixel picture, red then blue, in the given format and returns its path.</summary>
    Private Shared Function SaveRedBluePicture(ByVal extension As String, ByVal format As Imaging.ImageFormat) As String
        ' A fresh temporary name for each call keeps the tests from sharing files.
        Dim picture As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & extension)
        Using b As New Bitmap(2, 1)
            b.SetPixel(0, 0, Color.FromArgb(255, 0, 0))
            b.SetPixel(1, 0, Color.FromArgb(0, 0, 255))
            b.Save(picture, format)
        End Using
        Return picture
    End Function

    <Fact, CommaDecimals>
    Sub ImagesFromAFileAndFromABitmapArePlacedWithTheirData()
        Dim fromFile As New PSImage(SaveRedBluePicture(".png", Imaging.ImageFormat.Png), "pic")
        Dim b As New Bitmap(1, 2)
        b.SetPixel(0, 0, Color.FromArgb(0, 255, 0))
        b.SetPixel(0, 1, Color.FromArgb(255, 255, 255))
        Dim fromBitmap As New PSImage(b, "bmp")
        ' ScaleImage sets the scale line to 1.5 by 2 in place of the pixel size.
        fromBitmap.ScaleImage(1.5, 2)
        Dim body As String = PageBody(WriteOnePage(
            Sub(d)
                d.WriteImage(fromFile, New PointS(50, 233))
                d.WriteImage(fromBitmap, New PointS(10, 20))
            End Sub))

        ' The picture is one pixel high, so red then blue give a single row: ff0000 followed by
        ' 0000ff.
        Assert.Contains("/picImageData" & vbLf & "currentfile /ASCIIHexDecode filter CreateDataArray" & vbLf & "ff00000000ff" & vbLf & ">" & vbLf & "def", body)
        Assert.Contains("       50 233 translate" & vbLf, body)
        ' Without ScaleImage the scale equals the pixel size, 2 by 1.
        Assert.Contains("        2 1 scale" & vbLf & "        << /ImageType 1" & vbLf & "            /Width 2" & vbLf & "            /Height 1" & vbLf & "            /Interpolate true", body)
        ' The matrix has the form [w 0 0 -h 0 h], so 2 wide and 1 high give [2 0 0 -1 0 1],
        ' reading rows from the top down.
        Assert.Contains("/ImageMatrix [2 0 0 -1 0 1]", body)
        Assert.Contains("picImageData i get", body)
        Assert.Contains("/Decode [0 1 0 1 0 1]" & vbLf & "       >> image", body)
        ' The 1-by-2 bitmap writes one line per pixel row: green, then white.
        Assert.Contains("/bmpImageData" & vbLf & "currentfile /ASCIIHexDecode filter CreateDataArray" & vbLf & "00ff00" & vbLf & "ffffff" & vbLf & ">", body)
        Assert.Contains("       10 20 translate" & vbLf, body)
        Assert.Contains("        1.5 2 scale" & vbLf, body)
        ' The matrix still follows the pixel size, 1 by 2, and ignores the 1.5 by 2 scale.
        Assert.Contains("/ImageMatrix [1 0 0 -2 0 2]", body)
    End Sub

    <Fact>
    Sub HexHelpersWriteOneLowerCaseRowPerLine()
        Dim picture As String = SaveRedBluePicture(".bmp", Imaging.ImageFormat.Bmp)
        Dim hexFile As String = Path.ChangeExtension(picture, ".hex")
        ' One pixel row gives one hex line, ended with CRLF.
        Dim expected As String = "ff00000000ff" & vbCrLf

        Assert.Equal(expected, PSImage.GetHexAsciiData(picture))
        PSImage.CreateHexAsciiImageFile(picture, hexFile)
        Assert.Equal(expected, File.ReadAllText(hexFile))

        Dim image As New PSImage()
        Assert.Equal(expected, image.GetHexAsciiDataC(picture))
        File.Delete(hexFile)
        image.CreateHexAsciiImageFileC(picture, hexFile)
        Assert.Equal(expected, File.ReadAllText(hexFile))
    End Sub

    <Fact>
    Sub MissingFilesAndUnsupportedKindsAreRefused()
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".png")
        Dim tiff As String = Path.ChangeExtension(SaveRedBluePicture(".png", Imaging.ImageFormat.Png), ".tif")
        ' The file holds PNG data; only its .tif name sets it apart from the accepted PNG.
        File.Move(Path.ChangeExtension(tiff, ".png"), tiff)
        Dim picture As String = SaveRedBluePicture(".gif", Imaging.ImageFormat.Gif)
        Dim noFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"), "out.hex")

        Assert.Throws(Of FileNotFoundException)(Function() New PSImage(missing, "n"))
        Assert.Throws(Of NotSupportedException)(Function() New PSImage(tiff, "n"))
        Assert.Throws(Of FileNotFoundException)(Function() PSImage.GetHexAsciiData(missing))
        ' The static helper reports the same .tif file as ArgumentException instead of
        ' NotSupportedException.
        Assert.Throws(Of ArgumentException)(Function() PSImage.GetHexAsciiData(tiff))
        ' The .tif file is refused with ArgumentException even though the output folder is also
        ' missing.
        Assert.Throws(Of ArgumentException)(Sub() PSImage.CreateHexAsciiImageFile(tiff, noFolder))
        ' With a GIF source, the missing output folder is what fails.
        Assert.Throws(Of DirectoryNotFoundException)(Sub() PSImage.CreateHexAsciiImageFile(picture, noFolder))
        Assert.Throws(Of DirectoryNotFoundException)(Sub() Call New PSImage().CreateHexAsciiImageFileC(picture, noFolder))

        Dim doc As PSDocument = NewDocument()
        ' A null image gives ArgumentNullException even before StartDoc.
        Assert.Throws(Of ArgumentNullException)(Sub() doc.WriteImage(Nothing, New PointS(0, 0)))
        Assert.Throws(Of NotSupportedException)(Sub() doc.WriteImage(New PSImage(picture, "gif"), New PointS(0, 0)))
    End Sub

End Class
