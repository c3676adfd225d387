Imports System
Imports System.Drawing
Imports System.Text

''' <summary>
''' Stores the Color to be used in drawing
''' </summary>
<Serializable()> _
    Public NotInheritable Class PSColor

    ''' <summary>
    ''' Holds one drawing colour in exactly one of three models (gray, RGB or CMYK) as 0–255
    ''' components, and turns it into a line of PostScript operators. Every component field starts
    ''' at -1, meaning unset. The constructors fill only one model's fields, and the Set methods
    ''' first reset all fields so that only the newly chosen model is active. GetPostScriptCode then
    ''' picks the active model by testing for values of zero or more: gray first, then RGB, then
    ''' CMYK.
    ''' </summary>
    Private mGray As Int16 = -1
    Private mRed As Int16 = -1
    Private mGreen As Int16 = -1
    Private mBlue As Int16 = -1

    Private mCyan As Int16 = -1
    Private mYellow As Int16 = -1
    Private mMagenta As Int16 = -1
    Private mBlack As Int16 = -1

    Private mDoc As PSDocument = Nothing

#Region " Constructor"

    ''' <summary>
    ''' Set Color of current object in Grayscale
    ''' </summary>
    ''' <param name="gray">Grayscale value</param>
    Public Sub New(ByVal gray As Byte)
        ' The other seven fields keep their -1 sentinel, so this colour is always written as gray.
        mGray = gray
    End Sub

    ''' <summary>
    ''' Set Color of current object in RGB
    ''' </summary>
    ''' <param name="red">Red color</param>
    ''' <param name="green">Green color</param>
    ''' <param name="blue">Blue color</param>
    Public Sub New(ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte)

        With Me
            .mRed = red
            .mGreen = green
            .mBlue = blue
        End With

    End Sub

    ''' <summary>
    ''' Creates a new instance and initializes a CMYK color
    ''' </summary>
    ''' <param name="cyan">Cyan value</param>
    ''' <param name="magenta">Magenta value</param>
    ''' <param name="yellow">Yellow value</param>
    ''' <param name="black">Black value</param>
    Public Sub New(ByVal cyan As Byte, ByVal magenta As Byte, ByVal yellow As Byte, ByVal black As Byte)

        With Me
            .mCyan = cyan
            .mMagenta = magenta
            .mYellow = yellow
            .mBlack = black
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Gets the gray value of the color
    ''' </summary>
    Public ReadOnly Property Gray() As Byte
        Get
            ' Returns the stored field, or 0 when another model is active and the field holds -1
            ' rather than a 0–255 component.
            Return Math.Max(mGray, 0)
        End Get
    End Property

    ''' <summary>
    ''' Red portion of color
    ''' </summary>
    Public ReadOnly Property Red() As Byte
        Get
            Return Math.Max(mRed, 0)
        End Get
    End Property

    ''' <summary>
    ''' Green portion of color
    ''' </summary>
    Public ReadOnly Property Green() As Byte
        Get
            Return Math.Max(mGreen, 0)
        End Get
    End Property

    ''' <summary>
    ''' Blue portion of color
    ''' </summary>
    Public ReadOnly Property Blue() As Byte
        Get
            Return Math.Max(mBlue, 0)
        End Get
    End Property

    ''' <summary>
    ''' Cyan portion of color
    ''' </summary>
    Public ReadOnly Property Cyan() As Byte
        Get
            Return Math.Max(mCyan, 0)
        End Get
    End Property

    ''' <summary>
    ''' Magenta portion of color
    ''' </summary>
    Public ReadOnly Property Magenta() As Byte
        Get
            Return Math.Max(mMagenta, 0)
        End Get
    End Property

    ''' <summary>
    ''' Yellow portion of color
    ''' </summary>
    Public ReadOnly Property Yellow() As Byte
        Get
            Return Math.Max(mYellow, 0)
        End Get
    End Property

    ''' <summary>
    ''' Black portion of color
    ''' </summary>
    Public ReadOnly Property Black() As Byte
        Get
            Return Math.Max(mBlack, 0)
        End Get
    End Property

    ''' <summary>
    ''' Sets the color value as a CMYK color
    ''' </summary>
    Public Function SetCMYKColor(ByVal cyan As Byte, _
                                 ByVal magenta As Byte, _
                                 ByVal yellow As Byte, _
                                 ByVal black As Byte) As Boolean
        With Me

            ' Clearing first matters because GetPostScriptCode tests gray before RGB before CMYK,
            ' so a gray or RGB value left from earlier would win over the new CMYK one.
            .ResetValues()
            .mCyan = cyan
            .mMagenta = magenta
            .mYellow = yellow
            .mBlack = black
        End With

        ' Always True, since every Byte is an acceptable component and nothing is rejected.
        Return True

    End Function

    ''' <summary>
    ''' Sets the color value as a RGB color
    ''' </summary>
    Public Function SetRGBColor(ByVal red As Byte, _
                                ByVal green As Byte, _
                                ByVal blue As Byte) As Boolean
        With Me
            ' Call function to reset all members
            .ResetValues()

            .mRed = red
            .mGreen = green
            .mBlue = blue
        End With

        Return True


    End Function

    ''' <summary>
    ''' Sets the color value as a gray
    ''' </summary>
    Public Function SetGrayColor(ByVal gray As Byte) As Boolean
        With Me
            ' Call function to reset all members
            .ResetValues()

            ' Set the gray scale value
            .mGray = gray
        End With

        Return True
    End Function

    ''' <summary>
    ''' Builds one line. The components are scaled from 0–255 to 0–1, rounded to four decimals, and
    ''' followed by the operator GR for gray, CL for RGB or CM for CMYK, then a CRLF. For example,
    ''' gray 128 gives 128 / 255 = 0.50196..., written as "0.502 GR"; RGB 255, 0, 51 gives "1 0 0.2
    ''' CL".
    ''' </summary>
    Protected Friend Function GetPostScriptCode() As String

        ' Declare floats which are used repeatedly
        Dim sb As New StringBuilder
        Dim tmpRed, tmpGreen, tmpBlue, _
            tmpCyan, tmpMagenta, tmpYellow, tmpBlack, tmpGray As Single

        ' Construct string which describes the color
        With Me
            ' The branch order decides which model wins; because every constructor and setter
            ' leaves exactly one model set, exactly one branch runs.
            If .mGray >= 0 Then
                ' A zero component skips the division and leaves the Single at its default of 0,
                ' which prints as "0".
                If .mGray > 0 Then tmpGray = CSng(Math.Round(mGray / 255, 4))
                sb.Append(tmpGray.ToString(CultureInfo.InvariantCulture) & " GR" & vbCrLf)
            ElseIf .mRed >= 0 Or .mGreen >= 0 Or .mBlue >= 0 Then
                If .mRed > 0 Then tmpRed = CSng(Math.Round(mRed / 255, 4))
                If .mGreen > 0 Then tmpGreen = CSng(Math.Round(mGreen / 255, 4))
                If .mBlue > 0 Then tmpBlue = CSng(Math.Round(mBlue / 255, 4))
                sb.Append(tmpRed.ToString(CultureInfo.InvariantCulture) & " " & tmpGreen.ToString(CultureInfo.InvariantCulture) & " " & tmpBlue.ToString(CultureInfo.InvariantCulture) & " CL" & vbCrLf)
            ' Reached only when gray and all three RGB fields are still -1.
            ElseIf .mCyan >= 0 Or .mMagenta >= 0 Or .mYellow >= 0 Or .mBlack >= 0 Then
                If .mCyan > 0 Then tmpCyan = CSng(Math.Round(mCyan / 255, 4))
                If .mMagenta > 0 Then tmpMagenta = CSng(Math.Round(mMagenta / 255, 4))
                If .mYellow > 0 Then tmpYellow = CSng(Math.Round(mYellow / 255, 4))
                If .mBlack > 0 Then tmpBlack = CSng(Math.Round(mBlack / 255, 4))
                sb.Append(tmpCyan.ToString(CultureInfo.InvariantCulture) & " " & tmpMagenta.ToString(CultureInfo.InvariantCulture) & " " & tmpYellow.ToString(CultureInfo.InvariantCulture) & " " & tmpBlack.ToString(CultureInfo.InvariantCulture) & " CM" & vbCrLf)
            End If
        End With


        ' Return generated code
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Returns every component to -1, the value GetPostScriptCode reads as unset, so the following
    ''' assignments in a Set method leave only their own model active.
    ''' </summary>
    Private Sub ResetValues()
        ' Set all the color values to less than zero so as they have not been created, a good check
        With Me
            .mGray = -1
            .mRed = -1
            .mGreen = -1
            .mBlue = -1

            .mCyan = -1
            .mYellow = -1
            .mMagenta = -1
            .mBlack = -1
        End With
    End Sub

End Class
