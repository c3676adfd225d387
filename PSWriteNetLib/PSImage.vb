Imports System.Text
Imports System.IO
Imports System.Drawing

<Serializable()> Public Class PSImage
    Private mImageName As String = ""
    Private mImgData As New StringBuilder
    Private mFilePath As String = ""
    Private mHeight, mWidth As Integer
    Private mScaleToCode As String = ""
    Private mImg As System.Drawing.Bitmap = Nothing
    Private mInterpolate As Boolean = True
    Private mDecodeMatrix As TMatrix = New TMatrix( _
        0.0, 1.0, 0.0, 1.0, 0.0, 1.0)
    Private mImageMatrix As TMatrix = Nothing

    Public Sub New()

    End Sub
    Public Sub New(ByVal b As Bitmap, ByVal name As String)
        If b Is Nothing Then Throw New ArgumentNullException("b")
        If name Is Nothing Then Throw New ArgumentNullException("name")
        If name = "" Then
            Throw New ArgumentOutOfRangeException("name")
        End If
        With Me
            .mImageName = name
            .mImg = b
            .mHeight = b.Height
            .mWidth = b.Width
            .mImageMatrix = New TMatrix(b.Width, 0, 0, -b.Height, 0.0, b.Height)
            .GetHexAsciiData()
            .ScaleImage(b.Width, b.Height)
        End With
    End Sub
    Public Sub New(ByVal filePathAndName As String, ByVal name As String)
        If name Is Nothing Then Throw New ArgumentNullException("name")
        If name = "" Then
            Throw New ArgumentOutOfRangeException("name")
        End If
        If Not System.IO.File.Exists(filePathAndName) Then
            Throw New FileNotFoundException(filePathAndName & " does not exist.")
        End If
        Dim ext As String = System.IO.Path.GetExtension(filePathAndName).ToLower
        If ext = ".bmp" OrElse _
            ext = ".jpg" OrElse _
            ext = ".jpeg" OrElse _
            ext = ".gif" OrElse _
            ext = ".png" Then

            With Me
                .mImageName = name
                .mFilePath = filePathAndName
                .mImg = New System.Drawing.Bitmap(filePathAndName)
                .mHeight = .mImg.Height
                .mWidth = .mImg.Width
                .mImageMatrix = New TMatrix( _
                    .mImg.Width, 0, 0, -.mImg.Height, 0.0, .mImg.Height)
                .ScaleImage(.mImg.Width, .mImg.Height)
                .GetHexAsciiData()
            End With
        Else
            Throw New NotSupportedException( _
                "Only bmp, jpg, gif or png are supported.")

        End If
    End Sub
    Public Property ImageMatrix() As TMatrix
        Get
            Return mImageMatrix
        End Get
        Set(ByVal value As TMatrix)
            mImageMatrix = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mImageName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then Throw New ArgumentNullException("value")
            If value = "" Then
                Throw New ArgumentOutOfRangeException("value")
            End If
            mImageName = value
        End Set
    End Property
    Public Property Interpolate() As Boolean
        Get
            Return mInterpolate
        End Get
        Set(ByVal value As Boolean)
            mInterpolate = value
        End Set
    End Property
    Public Property DecodeMatrix() As TMatrix
        Get
            Return mDecodeMatrix
        End Get
        Set(ByVal value As TMatrix)
            If value Is Nothing Then Throw New ArgumentNullException("value")
            mDecodeMatrix = value
        End Set
    End Property
    Public Property Height() As Integer
        Get
            Return Me.mHeight
        End Get
        Set(ByVal value As Integer)
            Me.mHeight = value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return Me.mWidth
        End Get
        Set(ByVal value As Integer)
            Me.mWidth = value
        End Set
    End Property
    Public Property Image() As Bitmap
        Get
            Return mImg
        End Get
        Set(ByVal value As Bitmap)
            If value Is Nothing Then Throw New ArgumentNullException("value")
            With Me
                .mImg = value
                .mHeight = value.Height
                .mWidth = value.Width
                .mImageMatrix = New TMatrix(value.Width, 0, 0, -value.Height, 0.0, value.Height)
                .ScaleImage(.mImg.Width, .mImg.Height)
                .GetHexAsciiData()
            End With
        End Set
    End Property
    Public Property ImageFilePath() As String
        Get
            Return Me.mFilePath
        End Get
        Set(ByVal value As String)
            If Not System.IO.File.Exists(value) Then
                Throw New FileNotFoundException(value & " does not exist.")
            End If
            Dim ext As String = System.IO.Path.GetExtension(value).ToLower
            If ext = ".bmp" OrElse _
                ext = ".jpg" OrElse _
                ext = ".jpeg" OrElse _
                ext = ".gif" OrElse _
                ext = ".png" Then
                With Me
                    .mFilePath = value
                    .mImg = New System.Drawing.Bitmap(value)
                    .mHeight = .mImg.Height
                    .mWidth = .mImg.Width
                    .mImageMatrix = New TMatrix( _
                        .mImg.Width, 0, 0, -.mImg.Height, 0.0, .mImg.Height)
                    .ScaleImage(.mImg.Width, .mImg.Height)
                    .GetHexAsciiData()
                End With
            Else
                Throw New NotSupportedException( _
                    "Only bmp, jpg, gif or png are supported.")

            End If
        End Set
    End Property
    Public Property ImageData() As String
        Get
            Return mImgData.ToString
        End Get
        Set(ByVal value As String)
            ' For the high level control you would never
            ' want the end user to directly set the hex-ascii
            ' data b/c they would not know what the height and
            ' width properties would need to be set to
            ' and the ScaleImage method would not know either
            ' so you have to make them do that first as shown
            ' below.
            If Me.mHeight <= 0 Then
                Throw New NotSupportedException( _
                    "You must set the image height prior to setting the hexascii string.")
            ElseIf Me.mWidth <= 0 Then
                Throw New NotSupportedException( _
                    "You must set the image width prior to setting the hexascii string.")
            Else
                With Me
                    .mImgData.Remove(0, mImgData.Length)
                    .mImgData.Append(value)
                    .mImageMatrix = New TMatrix(mWidth, 0, 0, -mHeight, 0.0, mHeight)
                    .ScaleImage(mWidth, mHeight)
                End With
            End If
        End Set
    End Property
    Protected Friend ReadOnly Property GetScaleCode() As String
        Get
            Return Me.mScaleToCode
        End Get
    End Property
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub CreateHexAsciiImageFile(ByVal picFile As String, ByVal outputPathAndFileName As String)
        If Not System.IO.File.Exists(picFile) Then
            Throw New FileNotFoundException("Cannot locate the image file.", picFile)
        End If
        ' check the extension of the image file
        If Not (System.IO.Path.GetExtension(picFile).ToLower = ".bmp" Or _
            System.IO.Path.GetExtension(picFile).ToLower = ".jpg" Or _
            System.IO.Path.GetExtension(picFile).ToLower = ".gif" Or _
            System.IO.Path.GetExtension(picFile).ToLower = ".png") Then

            Throw New ArgumentException( _
                "Only image files with an extension of .bmp, .gif, .png or .jpg are supported.")

        End If

        ' Check to see if the directory path exists for the output file
        If Not System.IO.Directory.Exists( _
            System.IO.Path.GetDirectoryName( _
                System.IO.Path.GetFullPath(outputPathAndFileName))) Then

            Throw New DirectoryNotFoundException( _
                "The output directory for the HexAscii file does not exist. The directory must exist prior to calling this method.")

        End If

        Dim ascii As String
        Using pic As System.Drawing.Bitmap = New System.Drawing.Bitmap(picFile)
            ascii = ScanBitmap(pic)
        End Using

        With New System.IO.StreamWriter(outputPathAndFileName, False)
            .Write(ascii)
            .Flush()
            .Close()
        End With
    End Sub
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Function GetHexAsciiData(ByVal imagePathAndFileName As String) As String
        If Not System.IO.File.Exists(imagePathAndFileName) Then
            Throw New FileNotFoundException( _
                "Cannot locate image file.", imagePathAndFileName)
        End If
        ' check the extension of the image file
        If Not (System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".bmp" Or _
            System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".jpg" Or _
            System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".gif" Or _
            System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".png") Then

            Throw New ArgumentException( _
                "Only image files with an extension of .bmp, .gif, .png or .jpg are supported.")

        End If

        Using pic As System.Drawing.Bitmap = New System.Drawing.Bitmap(imagePathAndFileName)
            Return ScanBitmap(pic)
        End Using

    End Function
    Public Sub CreateHexAsciiImageFileC(ByVal picFile As String, ByVal outputPathAndFileName As String)
        If Not System.IO.File.Exists(picFile) Then
            Throw New FileNotFoundException("Cannot locate the image file.", picFile)
        End If
        ' check the extension of the image file
        If Not (System.IO.Path.GetExtension(picFile).ToLower = ".bmp" Or _
            System.IO.Path.GetExtension(picFile).ToLower = ".jpg" Or _
            System.IO.Path.GetExtension(picFile).ToLower = ".gif" Or _
            System.IO.Path.GetExtension(picFile).ToLower = ".png") Then

            Throw New ArgumentException( _
                "Only image files with an extension of .bmp, .gif, .png or .jpg are supported.")

        End If

        ' Check to see if the directory path exists for the output file
        If Not System.IO.Directory.Exists( _
            System.IO.Path.GetDirectoryName( _
                System.IO.Path.GetFullPath(outputPathAndFileName))) Then

            Throw New DirectoryNotFoundException( _
                "The output directory for the HexAscii file does not exist. The directory must exist prior to calling this method.")

        End If

        Dim ascii As String
        Using pic As System.Drawing.Bitmap = New System.Drawing.Bitmap(picFile)
            ascii = ScanBitmap(pic)
        End Using

        With New System.IO.StreamWriter(outputPathAndFileName, False)
            .Write(ascii)
            .Flush()
            .Close()
        End With
    End Sub
    Public Function GetHexAsciiDataC(ByVal imagePathAndFileName As String) As String
        If Not System.IO.File.Exists(imagePathAndFileName) Then
            Throw New FileNotFoundException( _
                "Cannot locate image file.", imagePathAndFileName)
        End If
        ' check the extension of the image file
        If Not (System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".bmp" Or _
            System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".jpg" Or _
            System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".gif" Or _
            System.IO.Path.GetExtension(imagePathAndFileName).ToLower = ".png") Then

            Throw New ArgumentException( _
                "Only image files with an extension of .bmp, .gif, .png or .jpg are supported.")

        End If

        Using pic As System.Drawing.Bitmap = New System.Drawing.Bitmap(imagePathAndFileName)
            Return ScanBitmap(pic)
        End Using

    End Function
    Public Sub ScaleImage(ByVal width As Single, ByVal height As Single)
        Me.mScaleToCode = width.ToString(CultureInfo.InvariantCulture) & " " & height.ToString(CultureInfo.InvariantCulture) & " scale"
    End Sub
    Private Sub GetHexAsciiData()
        If Me.mImageName = "" Then
            Throw New NotSupportedException( _
                "You must first give this image a name by setting the 'Name' property. Image names are required and must be unique.")
        End If
        ' Get the hexascii string to be placed
        ' between the image and endimage codes
        If Me.mImg IsNot Nothing Then
            With Me
                .mImgData.Remove(0, .mImgData.Length)
                .mImgData.Append(ScanBitmap(Me.mImg))
            End With
        End If

    End Sub
    Private Shared Function ScanBitmap(ByVal pic As System.Drawing.Bitmap) As String
        ' Returns a PostScript Level I compliant hexascii-encoded
        ' string suitable for putting in the PostScript
        ' code with the image and endimage commands.

        Dim ascii As New System.Text.StringBuilder
        Dim c As System.Drawing.Color
        With pic
            ' Single rows
            Dim strRow As New System.Text.StringBuilder

            ' iteration variables
            Dim x As Integer, y As Integer

            ' colors
            Dim r As Short = 0
            Dim g As Short = 0
            Dim b As Short = 0

            ' start scanning pixels to create the bitmap image
            For y = 0 To .Height - 1
                For x = 0 To .Width - 1
                    c = .GetPixel(x, y)
                    ' create the red string
                    r = c.R
                    If Len(Hex(r)) = 1 Then
                        strRow.Append("0" & Hex(r))
                    Else
                        strRow.Append(Hex(r))
                    End If
                    ' create the green string
                    g = c.G
                    If Len(Hex(g)) = 1 Then
                        strRow.Append("0" & Hex(g))
                    Else
                        strRow.Append(Hex(g))
                    End If
                    ' create the blue string
                    b = c.B
                    If Len(Hex(b)) = 1 Then
                        strRow.Append("0" & Hex(b))
                    Else
                        strRow.Append(Hex(b))
                    End If
                Next x
                ascii.Append(strRow.ToString)
                ascii.Append(vbCrLf)
                strRow.Remove(0, strRow.Length)
            Next y
        End With
        ' Return the string
        Return ascii.ToString.ToLower
    End Function
End Class
