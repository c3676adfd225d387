Imports System.Text
Imports System.IO

''' <summary>
''' Holds one form's PostScript drawing instructions as text in a buffer. Most write and draw
''' methods refuse to run once Initialized is True. Images, scaling and EPS data are kept apart
''' from that buffer, and the document reads them back through ImageList, GetFormScaling,
''' EPSDataString and GetBufferedPaintProcCode.
''' </summary>
<Serializable()> _
Public Class PSForm
    Inherits PSFormBase

    ''' <summary>
    ''' mDoc is never Nothing after either constructor, because both reject a null parent. Its
    ''' GetFontName turns a common font name into the name written into the selectfont and
    ''' string operators. mName is always a non-empty string.
    ''' </summary>
    Private mDoc As PSDocument = Nothing, mName As String = ""
    ''' <summary>
    ''' mImages keeps every PSImage passed to WriteImage, in call order and with duplicates,
    ''' because the paint code only refers to each image's data by name. mBBox is the caller's
    ''' own object, not a copy.
    ''' </summary>
    Private mImages As New ArrayList, mBBox As BoundingBox = Nothing
    ''' <summary>
    ''' Starts as the identity matrix [1 0 0 1 0 0], which leaves form coordinates unchanged
    ''' until a caller supplies another TMatrix.
    ''' </summary>
    Private mMatrix As New TMatrix(1.0!, 0, 0, 1.0!, 0, 0)
    ''' <summary>
    ''' Stays Nothing until the PaintProcCode setter assigns an array. It is separate from
    ''' mPaintProcCodeBuffer, which the write methods fill.
    ''' </summary>
    Private mPaintProcCode() As String
    ''' <summary>
    ''' Each write or draw call appends one instruction group, normally ending in CRLF.
    ''' ChangeInk appends without a line end.
    ''' </summary>
    Private mPaintProcCodeBuffer As New StringBuilder
    ''' <summary>
    ''' Grows with each assignment to EPSDataString, and nothing in this class clears it.
    ''' </summary>
    Private mEPSDataBuffer As New StringBuilder
    Private mEPSFileNameAndPath As String = ""
    ''' <summary>
    ''' Empty until ScaleForm runs, so GetFormScaling returns "" for an unscaled form.
    ''' </summary>
    Private mScaleToCode As String = ""

    'Form constructors.
    Public Sub New(ByVal parent As PSDocument, _
               ByVal formName As String, _
               ByVal bx As BoundingBox)

        'Etablishes the link to the parent document and setups 
        'important variables
        If parent Is Nothing Then Throw New ArgumentNullException("parent")
        ' Nothing and "" are tested separately, so the caller gets ArgumentNullException for
        ' Nothing and ArgumentException for an empty name.
        If formName Is Nothing Then Throw New ArgumentNullException( _
                "formName", "formName cannot be nothing.")
        If formName = "" Then Throw New ArgumentException( _
                "formName must be a valid string that " & _
                "names a PostScript form.")
        If bx Is Nothing Then Throw New ArgumentNullException("bx")
        With Me
            .mDoc = parent 'Set link to parent.
            .mName = formName
            ' The BoundingBox is stored by reference, so any coordinates the creator changes
            ' afterwards are the ones BBox reports.
            .mBBox = bx 'Document creator can get a reference to 
            'the bounding box's coorinates and manipulate them at 
            'will.
        End With
    End Sub

    ''' <summary>
    ''' Applies the same argument checks as the other constructor, plus an existence test for
    ''' the EPS path, which is then stored exactly as given.
    ''' </summary>
    Public Sub New(ByVal parent As PSDocument, _
                   ByVal formName As String, _
                   ByVal EPSFilePathAndName As String, _
                   ByVal bx As BoundingBox)

        'Etablishes the link to the parent document and setups 
        'important variables
        If parent Is Nothing Then Throw New ArgumentNullException("parent")
        If formName Is Nothing Then Throw New ArgumentNullException( _
                "formName", "formName cannot be nothing.")
        If formName = "" Then Throw New ArgumentException( _
                "formName must be a valid string that " & _
                "names a PostScript form.")
        ' In VB, comparing a string with Nothing treats Nothing as "", so a Nothing or empty
        ' path skips the File.Exists test and is stored unchanged. Only a non-empty path
        ' naming a missing file throws. The file is only checked here, never read.
        If EPSFilePathAndName <> Nothing AndAlso _
           EPSFilePathAndName <> "" AndAlso _
           File.Exists(EPSFilePathAndName) = False Then _
                Throw New IO.FileNotFoundException( _
                  "The EPS file cannot be located.", _
                  EPSFilePathAndName)
        If bx Is Nothing Then Throw New ArgumentNullException("bx")
        With Me
            .mDoc = parent 'Set link to parent.
            .mName = formName
            .mEPSFileNameAndPath = EPSFilePathAndName
            .mBBox = bx 'Document creator can get a reference to 
            'the bounding box's coorinates and manipulate them at 
            'will.
        End With
    End Sub


    'Properties.

    Protected Friend ReadOnly Property ImageList() As ArrayList
        Get
            ' Returns the live list, not a copy, so friends and subclasses see an image as
            ' soon as WriteImage adds it.
            Return Me.mImages
        End Get
    End Property

    Public Property TransformationMatrix() As TMatrix
        Get
            Return Me.mMatrix
        End Get
        Set(ByVal value As TMatrix)
            ' Rejecting Nothing keeps the getter from ever returning Nothing, since the field
            ' starts with a matrix.
            If value Is Nothing Then Throw New _
                    ArgumentNullException("TransformationMatrix")
            Me.mMatrix = value
        End Set
    End Property

    Public ReadOnly Property BBox() As BoundingBox
        Get
            Return Me.mBBox
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            ' mID comes from the base class, and its string form is produced on each call.
            Return Me.mID.ToString
        End Get
    End Property

    'This property returns the full path and file name for the EPS file
    'that will be embedded in this PostScript document.
    Public ReadOnly Property EmbeddedEPSFileName() As String
        Get
            Return Me.mEPSFileNameAndPath
        End Get
    End Property

    'This property returns the string value of the form file name.
    'The form file name is set by the consructor of this class when 
    'the form object is created.
    Public ReadOnly Property FormName() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public Property PaintProcCode() As String()
        Get
            Return Me.mPaintProcCode
        End Get
        Set(ByVal value As String())
            If value Is Nothing Then Throw New ArgumentNullException( _
               "value", "PaintProcCode() must be a string array " & _
               "that contains all the PostScript code needed to " & _
               "draw the form. One line per slot.")
            ' GetUpperBound(0) is the last index, so the array needs at least two slots. A
            ' one-element array has upper bound 0 and is rejected; a two-element array has 1
            ' and is accepted. The array is kept by reference, not copied.
            If value.GetUpperBound(0) < 1 Then Throw New _
               ArgumentException("PaintProcCode() must be a string array " & _
               "that contains all the PostScript code needed to " & _
               "draw the form. One line per slot.")
            mPaintProcCode = value
        End Set
    End Property

    'This property holds a reference to the EPS data that will define 
    'the contents of the embedded form.
    Public Property EPSDataString() As String
        Get
            ' Returns the whole accumulated text from every assignment, not just the most
            ' recent one.
            Return Me.mEPSDataBuffer.ToString
        End Get
        Set(ByVal value As String)
            ' Assignment appends instead of replacing: setting "A" and then "B" makes the
            ' getter return "AB". Nothing is ignored, so this property offers no way to clear
            ' the buffer.
            If Not value Is Nothing Then Me.mEPSDataBuffer.Append(value)
        End Set
    End Property

    Protected Friend ReadOnly Property GetFormScaling() As String
        Get
            Return Me.mScaleToCode
        End Get
    End Property

    'Methods.
    Friend Overloads Sub Initialize()
        ' Forwards to OnInitialize with no checks of its own, so each call reaches
        ' OnInitialize again.
        Me.OnInitialize()
    End Sub

    Protected Friend Function GetBufferedPaintProcCode() As String
        ' Returns the accumulated instructions as one string, in the order the write and draw
        ' methods were called.
        Return mPaintProcCodeBuffer.ToString
    End Function

    Public Sub ScaleForm(ByVal width As Single, ByVal height As Single)
        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Scaling a form can only be performed before " & _
              "calling StartDoc().")
        ' Each call replaces the previous scaling, so only the last width and height are kept.
        ' For example, ScaleForm(2, 0.5) stores "2 0.5 scale".
        Me.mScaleToCode = width.ToString(CultureInfo.InvariantCulture) & " " & _
                          height.ToString(CultureInfo.InvariantCulture) & " scale"
    End Sub

    Public Sub RemoveAllDrawingInstructions()
        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Removing instruction can only be carried out before " & _
              "calling StartDoc().")
        ' Empties only the paint-procedure buffer. Images already in ImageList, the scaling
        ' code and the EPS data stay as they are.
        Me.mPaintProcCodeBuffer.Remove(0, mPaintProcCodeBuffer.Length)
    End Sub

    ''' <summary>
    ''' Every text method passes its text through here so the text can sit between parentheses
    ''' as a PostScript string literal.
    ''' </summary>
    Private Function CleanString(ByVal str As String) As String

        'returns a ASCII encoded version of the string
        'with any unclean characters and escape sequences
        'properly handled.
        If str Is Nothing Then str = ""
        ' Backslashes must be doubled first. If the parentheses were escaped first, their
        ' added backslashes would be doubled here too, turning "a(b" into "a\\(b" instead of
        ' "a\(b" and leaving the parenthesis unescaped.
        If str.IndexOf("\") > -1 Then str = Replace(str, "\", "\\")
        ' Escaping both parentheses keeps an unbalanced one in the text from ending or nesting
        ' the literal.
        If str.IndexOf("(") > -1 Then str = Replace(str, "(", "\(")
        If str.IndexOf(")") > -1 Then str = Replace(str, ")", "\)")
        ' Line breaks, tabs and form feeds are dropped outright rather than turned into
        ' spaces, so "a", CR, LF, "b" becomes "ab".
        If str.IndexOf(vbCr) > -1 Then _
           str = Replace(str, vbCr, "")
        If str.IndexOf(vbLf) > -1 Then str = Replace(str, vbLf, "")
        If str.IndexOf(vbTab) > -1 Then str = Replace(str, vbTab, "")
        If str.IndexOf(vbFormFeed) > -1 Then _
           str = Replace(str, vbFormFeed, "")
        ' Percent signs are prefixed last, so their new backslash is not doubled by the first
        ' step.
        If str.IndexOf("%") > -1 Then str = Replace(str, "%", "\%")
        ' A Nothing input comes back as "", so text methods write an empty string instead of
        ' failing.
        Return str

    End Function

    ''' <summary>
    ''' Builds one gsave ... grestore group that selects the font, sets /yline to yPos, and
    ''' pushes the text, the line length and a drawing procedure for BreakIntoLines to consume.
    ''' </summary>
    Public Sub WriteParagraph(ByVal xPos As Single, ByVal yPos As Single, _
                       ByVal str As String, _
                       ByVal lineLen As Single, _
                       ByVal lineHeight As Single, _
                       ByVal commonFontName As String, _
                       ByVal fontSz As Single)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "form write operations can only be carried out " & _
              "before calling StartDoc().")
        Dim buffer As New StringBuilder, out As StringBuilder
        Dim count As Integer = 0
        ' The text is escaped before it is split, so every escape sequence stays attached to
        ' its word.
        buffer.Append(CleanString(str))
        ' Splitting on single spaces means two adjacent spaces produce an empty word. That
        ' empty word still counts toward the twenty-word grouping and is written back with its
        ' own trailing space.
        Dim words() As String = Split(buffer.ToString, " ", -1, CompareMethod.Text)
        buffer.Remove(0, buffer.Length)

        For pos As Integer = 0 To words.GetUpperBound(0)
            count += 1
            ' Every twentieth word is followed by a backslash and CRLF. Inside a PostScript
            ' string, a backslash before a newline is dropped along with the newline, so the
            ' source line breaks without changing the text. With 45 words, the breaks fall
            ' after words 20 and 40.
            If count = 20 Then
                buffer.Append(words(pos) & " \" & vbCrLf)
                count = 0
            Else
                buffer.Append(words(pos) & " ")
            End If
        Next pos

        ' The gsave opened here and the grestore after BreakIntoLines keep this font selection
        ' from reaching later instructions.
        out = New StringBuilder
        With out
            .Append("gsave ") 'Save the settings for later
            .Append(mDoc.GetFontName(commonFontName) & _
                         " " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
            .Append("/yline " & yPos.ToString(CultureInfo.InvariantCulture) & " def ")
            .Append("(" & buffer.ToString & ")" & vbCrLf)
            ' The procedure moves to xPos and the current yline, shows a line, then lowers
            ' yline by lineHeight. With yPos 700 and lineHeight 12, successive lines are shown
            ' at 700, 688, 676 and so on.
            .Append(lineLen.ToString(CultureInfo.InvariantCulture) & " { " & _
                          xPos.ToString(CultureInfo.InvariantCulture) & " yline moveto show " & _
                          "/yline yline " & lineHeight.ToString(CultureInfo.InvariantCulture) & _
                          " sub def}" & vbCrLf)
            .Append("BreakIntoLines grestore")
        End With

        mPaintProcCodeBuffer.Append(out.ToString & vbCrLf)

    End Sub

    'This write method writes text directly to the form's 
    'paint procedure.
    Public Overloads Sub WriteString(ByVal xPos As Single, ByVal yPos As Single, _
                           ByVal str As String)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")
        ' The command is assembled in a local builder and appended once, so a call rejected by
        ' the length test leaves the buffer unchanged.
        Dim paintProcCode As New StringBuilder

        With paintProcCode
            .Append("(")
            .Append(CleanString(str))
            .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & _
                    yPos.ToString(CultureInfo.InvariantCulture) & " S")
        End With

        ' The test covers the whole command, not just str. With xPos 10 and yPos 20, "(" plus
        ' ") 10 20 S" adds 10 characters, so the escaped text may be at most 65,522
        ' characters. Escaping can push a shorter input over the limit.
        If paintProcCode.ToString.Length < 65533 Then
            mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
        Else
            Throw New ArgumentOutOfRangeException("str", _
            "There is a maximum limit of 65,535 characters in a " & _
            "single string. Minus 2 for the carraige return and line " & _
            "feed leaves 65,533 characters in a single string.")
        End If

    End Sub

    Public Sub WriteStringCN(ByVal xPos As Single, ByVal yPos As Single, _
                             ByVal str As String, _
                             ByVal fontSz As Single, _
                             ByVal commonFontName As String)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")
        Dim paintProcCode As New StringBuilder

        With paintProcCode
            ' Selects the font before pushing the string and coordinates, so CS receives only
            ' the text and position on the stack.
            .Append(mDoc.GetFontName(commonFontName) & " " & _
                         fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
            .Append("(")
            .Append(CleanString(str))
            .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & _
                    yPos.ToString(CultureInfo.InvariantCulture) & "  CS")
        End With

        ' Here the font name and size also count toward the length limit.
        If paintProcCode.ToString.Length < 65533 Then
            mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
        Else
            Throw New ArgumentOutOfRangeException("str", _
            "There is a maximum limit of 65,535 characters in a " & _
            "single string. Minus 2 for the carraige return and line " & _
            "feed leaves 65,533 characters in a single string.")
        End If

    End Sub

    Public Sub WriteStringRJ(ByVal xPos As Single, ByVal yPos As Single, _
                             ByVal str As String, ByVal fontSz As Single, _
                             ByVal commonFontName As String)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")

        With mPaintProcCodeBuffer
            ' When commonFontName is empty, nothing is appended and no exception is raised.
            ' Unlike the other text methods, there is no length test, and the command goes
            ' straight into the buffer.
            If commonFontName <> "" Then
                .Append(mDoc.GetFontName(commonFontName) & _
                             " " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont (" & _
                             CleanString(str) & ") " & xPos.ToString(CultureInfo.InvariantCulture) & _
                             " " & yPos.ToString(CultureInfo.InvariantCulture) & " RS" & vbCrLf)
            End If
        End With 'PaintProcCodeBuffer.

    End Sub

    'This write method writes text directly to the form's 
    'paint procedure.
    Public Overloads Sub WriteString(ByVal xPos As Single, _
                                     ByVal yPos As Single, _
                                     ByVal str As String, _
                                     ByVal fontSz As Single, _
                                     ByVal commonFontName As String)
        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("(")
            .Append(CleanString(str))
            ' Operands are pushed as text, x, y, font name and size, then SF. The font is
            ' passed as operands rather than selected beforehand as in WriteStringCN.
            .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           yPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           mDoc.GetFontName(commonFontName) & _
                           " " & fontSz.ToString(CultureInfo.InvariantCulture) & " SF")
        End With
        ' Uses the same limit as the two-argument overload, now also counting the font name
        ' and size.
        If paintProcCode.ToString.Length < 65533 Then
            mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
        Else
            Throw New ArgumentOutOfRangeException("str", _
            "There is a maximum limit of 65,535 characters in a " & _
            "single string. Minus 2 for the carraige return and line " & _
            "feed leaves 65,533 characters in a single string.")
        End If
    End Sub

    Public Sub WriteStringUL(ByVal xPos As Single, ByVal yPos As Single, _
                             ByVal str As String, _
                             ByVal fontSz As Single, _
                             ByVal commonFontName As String)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")
        If mDoc Is Nothing Then Throw New NotSupportedException( _
              "Form write operations can only be performed after " & _
              "setting the parent document object.")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            ' Same layout as WriteStringCN, but the command ends in SU.
            .Append(mDoc.GetFontName(commonFontName) & " " & _
                         fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
            .Append("(")
            .Append(CleanString(str))
            .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           yPos.ToString(CultureInfo.InvariantCulture) & " SU")
        End With
        If paintProcCode.ToString.Length < 65533 Then
            mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
        Else
            Throw New ArgumentOutOfRangeException("str", _
                  "There is a maximum limit of 65,535 characters " & _
                  "in a single string. Minus 2 for the carraige " & _
                  "return and line feed leaves 65,533 characters " & _
                  "in a single string.")
        End If
    End Sub

    'This write method writes text directly to the form's 
    'paint procedure.
    Public Overloads Sub WriteString(ByVal xPos As Single, _
                                     ByVal yPos As Single, _
                                     ByVal str As String, _
                                     ByVal fontSz As Single, _
                                     ByVal commonFontName As String, _
                                     ByVal addXSpacing As Single, _
                                     ByVal addYSpacing As Single)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            ' The two spacing values are pushed before the text, giving x spacing, y spacing,
            ' text, x, y, font name and size, then SFAJ.
            .Append(addXSpacing.ToString(CultureInfo.InvariantCulture))
            .Append(" ")
            .Append(addYSpacing.ToString(CultureInfo.InvariantCulture))
            .Append(" (")
            .Append(CleanString(str))
            .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           yPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           mDoc.GetFontName(commonFontName) & _
                           " " & fontSz.ToString(CultureInfo.InvariantCulture) & " SFAJ")
        End With 'paintProcCode.
        ' The spacing values count toward the length limit as well.
        If paintProcCode.ToString.Length < 65533 Then
            mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
        Else
            Throw New ArgumentOutOfRangeException("str", _
             "There is a maximum limit of 65,535 characters in a " & _
             "single string. Minus 2 for the carraige " & _
             "return and line feed leaves 65,533 characters " & _
             "in a single string.")
        End If
    End Sub

    'This write method writes text that is rotated by any arbitrary 
    'angle defined by the TMatrix object. 
    Public Overloads Sub WriteString(ByVal xPos As Single, _
                                     ByVal yPos As Single, _
                                     ByVal str As String, _
                                     ByVal matrix As TMatrix, _
                                     ByVal commonFontName As String)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form write operations can only be carried out " & _
              "before calling StartDoc().")
        If mDoc Is Nothing Then Throw New NotSupportedException( _
              "Form write operations can only be performed after " & _
              "setting the parent document object.")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("(")
            .Append(CleanString(str))
            ' matrix.GetMatrix takes the place of the font size used by the other SF overload,
            ' so the same SF procedure receives a matrix operand for the font.
            .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           yPos.ToString(CultureInfo.InvariantCulture) & " " & _
                           mDoc.GetFontName(commonFontName) & _
                           " " & matrix.GetMatrix & " SF")
        End With
        ' The matrix text counts toward the length limit along with everything else in the
        ' command.
        If paintProcCode.ToString.Length < 65533 Then
            mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
        Else
            Throw New ArgumentOutOfRangeException("str", _
             "There is a maximum limit of 65,535 characters in a " & _
             "single string. Minus 2 for the carraige " & _
             "return and line feed leaves 65,533 characters " & _
             "in a single string.")
        End If
    End Sub

    'This method draws a rounded rectangle on the current PostScript drawing context
    'and fills the object with the desired ink color.
    Public Overloads Sub DrawRdRectangle(ByVal startPoint As PointS, _
                                         ByVal width As Single, _
                                         ByVal height As Single, _
                                         ByVal lineWidth As Single, _
                                         ByVal cornerRadius As Single, _
                                         ByVal lineInkColor As PSColor, _
                                         ByVal fillInkColor As PSColor)

        If Me.Initialized = True Then Throw New NotSupportedException( _
               "Form drawing operations can only be carried out " & _
               "before calling StartDoc().")
        If lineInkColor Is Nothing Then Throw New ArgumentNullException( _
              "lineInkColor")
        If fillInkColor Is Nothing Then Throw New ArgumentNullException( _
              "fillInkColor")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ") 'Set line width
            ' Line breaks in the color's code become spaces, so the whole group stays on one
            ' line of the buffer.
            .Append(lineInkColor.GetPostScriptCode.Replace( _
                                                       vbCrLf, " "))
            ' roundbox receives x, y, width, height and corner radius, in that order.
            .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & _
                           startPoint.Y.ToString(CultureInfo.InvariantCulture) & " " & _
                           width.ToString(CultureInfo.InvariantCulture) & " " & height.ToString(CultureInfo.InvariantCulture) & _
                           " " & cornerRadius.ToString(CultureInfo.InvariantCulture) & _
                           " roundbox ") 'Draw the rounded rectangle.
            ' The fill runs inside its own gsave/grestore because fill consumes the current
            ' path. Restoring brings the roundbox path back for stroke, and the fill color
            ' goes with that grestore, so the outline is painted in lineInkColor over the
            ' fill's edge.
            .Append("gsave ")
            .Append(fillInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
            .Append("fill ") 'Fill the rounded rectangle with the desired color.
            .Append("grestore ")
            .Append("stroke grestore") 'Stroke the rounded rectangle's edge and restore the graphics state.
        End With 'PaintCode.
        mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)

    End Sub

    'This method draws a rounded rectangle on the current 
    'PostScript drawing context. It does not fill the object.
    Public Overloads Sub DrawRdRectangle(ByVal startPoint As PointS, _
                                         ByVal width As Single, _
                                         ByVal height As Single, _
                                         ByVal lineWidth As Single, _
                                         ByVal cornerRadius As Single, _
                                         ByVal lineInkColor As PSColor)
        If Me.Initialized = True Then Throw New NotSupportedException( _
               "Form drawing operations can only be carried out " & _
               "before calling StartDoc().")
        If lineInkColor Is Nothing Then Throw New ArgumentNullException( _
               "lineInkColor")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ") 'Set line width
            .Append(lineInkColor.GetPostScriptCode.Replace( _
                                                        vbCrLf, " "))
            .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & _
                           startPoint.Y.ToString(CultureInfo.InvariantCulture) & " " & _
                           width.ToString(CultureInfo.InvariantCulture) & " " & height.ToString(CultureInfo.InvariantCulture) & _
                           " " & cornerRadius.ToString(CultureInfo.InvariantCulture) & _
                           " roundbox ") 'Draw the rounded rectangle.
            ' With no fill, the path is stroked directly in the line color. The outer
            ' gsave/grestore keeps the line width and color from carrying into later
            ' instructions.
            .Append("stroke ")
            .Append("grestore") 'Stroke the rounded rectangle's edge and restore the graphics state.
        End With 'PaintProcCode.
        mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)
    End Sub

    'This method allows an image to be place upon a form
    'or drawn from a form.
    Public Sub WriteImage(ByVal img As PSImage, _
                       ByVal location As PointS)

        If img Is Nothing Then Throw New ArgumentNullException("img")
        If location Is Nothing Then Throw New ArgumentNullException( _
              "location")
        ' The null checks run before the state check, so a null argument raises
        ' ArgumentNullException even after initialization.
        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form drawing operations can only be carried out " & _
              "before calling StartDoc().")

        'We have the image preserve its data by capturing a
        'reference to it.
        mImages.Add(img)

        ' The outer gsave holds the translate to location, and the inner one holds the color
        ' space and optional scaling, so both are undone after the image is drawn.
        With mPaintProcCodeBuffer
            .Append("        gsave" & vbCrLf)
            'The instructions for the paintproc code
            'are appended to the paint procedure buffer.
            .Append("       " & location.X.ToString(CultureInfo.InvariantCulture) & _
                           " " & location.Y.ToString(CultureInfo.InvariantCulture) & " translate" & _
                           vbCrLf)
            .Append("        gsave" & vbCrLf)
            ' Resets the counter i in userdict to 0, so every placement of an image reads its
            ' data from the first entry.
            .Append("        userdict /i 0 put" & vbCrLf)
            .Append("        /DeviceRGB setcolorspace" & vbCrLf)
            ' GetScaleCode is written only when it is non-empty; otherwise the image keeps the
            ' size its matrix gives it.
            If img.GetScaleCode <> "" Then
                .Append("        " & img.GetScaleCode & vbCrLf)
            End If
            .Append("        << /ImageType 1" & vbCrLf)
            .Append("            /Width " & img.Width.ToString & _
                          vbCrLf)
            ' Height is concatenated without ToString, and VB's & operator converts it to
            ' text.
            .Append("            /Height " & img.Height & vbCrLf)
            ' Lowercased so that "True" or "False" becomes the PostScript literal true or
            ' false.
            .Append("            /Interpolate " & _
                            img.Interpolate.ToString.ToLower & vbCrLf)
            .Append("            /BitsPerComponent 8" & vbCrLf)
            .Append("            /ImageMatrix " & _
                          img.ImageMatrix.GetMatrix & vbCrLf)
            ' Each time image needs data, this procedure fetches element i of the array named
            ' by the image's Name followed by "ImageData", then increments i. An image named
            ' Logo reads LogoImageData element 0, then 1, and so on.
            .Append("            /DataSource {" & vbCrLf)
            .Append("                          " & _
                          img.Name & "ImageData i get" & vbCrLf)
            .Append("                          /i i 1 add store" & vbCrLf)
            .Append("                        } bind" & vbCrLf)
            .Append("            /Decode " & _
                          img.DecodeMatrix.GetMatrix & vbCrLf)
            .Append("       >> image" & vbCrLf)
            .Append("       grestore" & vbCrLf)
            .Append("       grestore" & vbCrLf)
            'After executing the sequence laid down above,
            'the image will be portayed on the page.
        End With
    End Sub

    'This method draws a POST NET Code bar code. 
    Public Sub WritePostNetBarCode(ByVal location As PointS, _
                                   ByVal fontPTSize As Single, _
                                   ByVal value As String)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form drawing operations can only be carried out before " & _
              "calling StartDoc().")
        ' The value is trimmed before both tests and before it is written. " 123456789012 " is
        ' accepted and written without the spaces, while "12345" fails the length test.
        If IsNumeric(Trim(value)) = False Then Throw New _
               ArgumentException("value must be 12 numeric characters.")
        If Len(Trim(value)) <> 12 Then Throw New _
               ArgumentException("value must be 12 numeric characters.")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            ' The USPSBarCode font is selected inside gsave/grestore so it does not carry into
            ' later text. The digits are written between slashes inside the string and drawn
            ' with S.
            .Append("/USPSBarCode " & fontPTSize.ToString(CultureInfo.InvariantCulture) & " selectfont ")
            .Append("(/" & Trim(value) & "/) " & _
                           location.X.ToString(CultureInfo.InvariantCulture) & " " & _
                           location.Y.ToString(CultureInfo.InvariantCulture) & " S ")
            .Append("grestore")
        End With
        Me.mPaintProcCodeBuffer.Append(paintProcCode.ToString & _
                                       vbCrLf)

    End Sub

    'This method draws a circle outline.
    Public Overloads Sub DrawCircle(ByVal center As PointS, _
                                    ByVal lineWidth As Single, _
                                    ByVal radius As Single, _
                                    ByVal lineInkColor As PSColor)
        If Me.Initialized = True Then Throw New NotSupportedException( _
                "Form drawing operations can only be carried out " & _
                "before calling StartDoc().")
        ' Built in a local builder, so throwing for a null lineInkColor partway through leaves
        ' the form's buffer untouched.
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            If Not lineInkColor Is Nothing Then
                .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
            Else
                Throw New ArgumentNullException("lineInkColor")
            End If
            .Append("newpath ")
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
            ' An arc from 0 to 360 degrees around the center traces a complete circle. The
            ' newpath just before it keeps any earlier path from being stroked along with it.
            .Append(center.X.ToString(CultureInfo.InvariantCulture) & " " & _
                           center.Y.ToString(CultureInfo.InvariantCulture) & " " & _
                           radius.ToString(CultureInfo.InvariantCulture) & " 0 360 arc ")
            .Append("stroke ")
            .Append("grestore")
        End With
        Me.mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)

    End Sub

    Public Overloads Sub DrawCircle(ByVal center As PointS, _
                                    ByVal lineWidth As Single, _
                                    ByVal radius As Single, _
                                    ByVal lineInkColor As PSColor, _
                                    ByVal fillInkColor As PSColor)
        If Me.Initialized = True Then Throw New NotSupportedException( _
                "Form drawing operations can only be carried out " & _
                "before calling StartDoc().")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            If Not lineInkColor Is Nothing Then
                .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
            Else
                Throw New ArgumentNullException("lineInkColor")
            End If
            .Append("newpath ")
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
            .Append(center.X.ToString(CultureInfo.InvariantCulture) & " " & _
                           center.Y.ToString(CultureInfo.InvariantCulture) & " " & _
                           radius.ToString(CultureInfo.InvariantCulture) & " 0 360 arc ")
            ' Fill runs inside gsave/grestore so the arc path survives for the stroke that
            ' follows. A null fillInkColor throws before anything is appended.
            If Not fillInkColor Is Nothing Then
                .Append("gsave ")
                .Append(fillInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
                .Append("fill ")
                .Append("grestore ")
            Else
                Throw New ArgumentNullException("fillInkColor")
            End If
            .Append("stroke ")
            .Append("grestore")
        End With
        Me.mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)

    End Sub

    Public Overloads Sub DrawRectangle(ByVal startPoint As PointS, _
                                       ByVal width As Single, _
                                       ByVal height As Single, _
                                       ByVal lineWidth As Single, _
                                       ByVal join As PSDocument.LineJoin, _
                                       ByVal miterLimit As Single, _
                                       ByVal lineInkColor As PSColor)

        If Me.Initialized = True Then Throw New NotSupportedException( _
               "Form drawing operations can only be carried out " & _
               "before calling StartDoc().")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            If Not lineInkColor Is Nothing Then
                .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
            Else
                Throw New ArgumentNullException("lineInkColor")
            End If
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
            ' Enum values map to PostScript join codes 0, 1 and 2. Any other value writes no
            ' setlinejoin, leaving the join already in effect.
            Select Case join
                Case Is = PSDocument.LineJoin.Miter
                    .Append("0 setlinejoin ")
                Case Is = PSDocument.LineJoin.Round
                    .Append("1 setlinejoin ")
                Case Is = PSDocument.LineJoin.Bevel
                    .Append("2 setlinejoin ")
            End Select
            ' The miter limit is always written, even for round or bevel joins, where
            ' PostScript does not use it.
            .Append(miterLimit.ToString(CultureInfo.InvariantCulture) & " setmiterlimit ")
            .Append("newpath ")
            ' Three relative lines trace three sides, and closepath adds the fourth. Start
            ' (10, 20) with width 100 and height 50 gives corners (10, 20), (110, 20), (110,
            ' 70) and (10, 70). A negative width or height draws toward the opposite side.
            .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & _
                        " moveto ")
            .Append(width.ToString(CultureInfo.InvariantCulture) & " 0 rlineto ")
            .Append("0 " & height.ToString(CultureInfo.InvariantCulture) & " rlineto ")
            .Append(width.ToString(CultureInfo.InvariantCulture) & " neg 0 rlineto ")
            .Append("closepath ")
            .Append("stroke ")
            .Append("grestore")
        End With
        Me.mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)

    End Sub

    Public Overloads Sub DrawRectangle(ByVal startPoint As PointS, _
                                      ByVal width As Single, _
                                      ByVal height As Single, _
                                      ByVal lineWidth As Single, _
                                      ByVal join As PSDocument.LineJoin, _
                                      ByVal miterLimit As Single, _
                                      ByVal lineInkColor As PSColor, _
                                      ByVal fillInkColor As PSColor)
        If Me.Initialized = True Then Throw New NotSupportedException( _
                "Form drawing operations can only be carried out " & _
                "before calling StartDoc().")
        Dim paintProcCode As New StringBuilder
        With paintProcCode
            .Append("gsave ")
            If Not lineInkColor Is Nothing Then
                .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
            Else
                Throw New ArgumentNullException("lineInkColor")
            End If
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
            Select Case join
                Case Is = PSDocument.LineJoin.Miter
                    .Append("0 setlinejoin ")
                Case Is = PSDocument.LineJoin.Round
                    .Append("1 setlinejoin ")
                Case Is = PSDocument.LineJoin.Bevel
                    .Append("2 setlinejoin ")
            End Select
            .Append(miterLimit.ToString(CultureInfo.InvariantCulture) & " setmiterlimit ")
            .Append("newpath ")
            .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & _
                        " moveto ")
            .Append(width.ToString(CultureInfo.InvariantCulture) & " 0 rlineto ")
            .Append("0 " & height.ToString(CultureInfo.InvariantCulture) & " rlineto ")
            .Append(width.ToString(CultureInfo.InvariantCulture) & " neg 0 rlineto ")
            .Append("closepath ")
            If Not fillInkColor Is Nothing Then
                .Append("gsave ")
                .Append(fillInkColor.GetPostScriptCode.Replace( _
                        vbCrLf, " "))
                ' As with the circles, fill runs between gsave and grestore so the closed path
                ' is still present for stroke.
                .Append("fill ")
                .Append("grestore ")
            Else
                Throw New ArgumentNullException("fillInkColor")
            End If
            .Append("stroke ")
            .Append("grestore")
        End With
        Me.mPaintProcCodeBuffer.Append(paintProcCode.ToString & vbCrLf)

    End Sub

    Public Function ChangeInk(ByVal newInk As PSColor) As Boolean
        If newInk Is Nothing Then Throw New ArgumentNullException("newInk")
        If Me.Initialized = True Then Throw New NotSupportedException( _
            "Form drawing operations can only be carried out " & _
            "before calling StartDoc().")
        ' No gsave surrounds this color, so it stays in effect for later instructions that set
        ' no color of their own, such as the WriteString overloads. The drawing methods
        ' restore the state they change, so their own colors never replace it. No line end is
        ' appended, and the method always returns True.
        Me.mPaintProcCodeBuffer.Append(newInk.GetPostScriptCode.Replace( _
                                        vbCrLf, " "))
        Return True
    End Function

    Public Sub DrawSolidLine(ByVal startPoint As PointS, _
                             ByVal endPoint As PointS, _
                             ByVal lineWidth As Single, _
                             ByVal cap As PSDocument.LineCap, _
                             ByVal lineInk As PSColor)

        If Me.Initialized = True Then Throw New NotSupportedException( _
             "Form drawing operations can only be carried out " & _
             "before calling StartDoc().")
        Dim paintCode As New StringBuilder

        With paintCode
            .Append("gsave newpath ")
            If Not lineInk Is Nothing Then
                .Append(lineInk.GetPostScriptCode.Replace(vbCrLf, " "))
            Else
                Throw New ArgumentNullException("lineInk")
            End If
            ' Cap codes 0, 1 and 2 follow the enum. An unmatched value writes no setlinecap.
            Select Case cap
                Case Is = PSDocument.LineCap.Butt
                    .Append("0 setlinecap ")
                Case Is = PSDocument.LineCap.Round
                    .Append("1 setlinecap ")
                Case Is = PSDocument.LineCap.ProjectingSquare
                    .Append("2 setlinecap ")
            End Select
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
            .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & _
                          startPoint.Y.ToString(CultureInfo.InvariantCulture) & " moveto ")
            .Append(endPoint.X.ToString(CultureInfo.InvariantCulture) & " " & _
                        endPoint.Y.ToString(CultureInfo.InvariantCulture) & " lineto ")
            .Append("stroke ")
            .Append("grestore")
        End With
        mPaintProcCodeBuffer.Append(paintCode.ToString & vbCrLf)

    End Sub

    Public Sub DrawDashedLine(ByVal startPoint As PointS, _
                              ByVal endPoint As PointS, _
                              ByVal lineWidth As Single, _
                              ByVal lineInk As PSColor, _
                              ByVal dashOn As Single, _
                              ByVal dashOff As Single, _
                              ByVal dashPhase As Single)

        If Me.Initialized = True Then Throw New NotSupportedException( _
              "Form drawing operations can only be carried out " & _
              "before calling StartDoc().")
        ' Zero on or off lengths are rejected first and negative values next, so dashPhase may
        ' be zero but neither length may be.
        If dashOn = 0 Or dashOff = 0 Then Throw New ArgumentOutOfRangeException( _
               "dashOn and dashOff must be greater than 0 and non-negative.")
        If dashOn < 0 Or dashOff < 0 Or dashPhase < 0 Then Throw _
                   New ArgumentOutOfRangeException( _
                   "dashOn, dashOff or dashPhase cannot not " & _
                   "be negative numbers.")
        Dim paintCode As New StringBuilder
        With paintCode
            .Append("gsave newpath ")
            If Not lineInk Is Nothing Then
                .Append(lineInk.GetPostScriptCode.Replace(vbCrLf, " "))
            Else
                Throw New ArgumentNullException("lineInk")
            End If
            ' Equal lengths are written as a one-element array, which PostScript repeats for
            ' both on and off. For example, 3 and 3 with phase 0 give "[3] 0 setdash", while 3
            ' and 2 give "[3 2] 0 setdash".
            If dashOn = dashOff Then
                .Append("[" & dashOn.ToString(CultureInfo.InvariantCulture) & "] " & dashPhase.ToString(CultureInfo.InvariantCulture) & _
                         " setdash ")
            Else
                .Append("[" & dashOn.ToString(CultureInfo.InvariantCulture) & _
                        " " & dashOff.ToString(CultureInfo.InvariantCulture) & "] " & dashPhase.ToString(CultureInfo.InvariantCulture) & _
                        " setdash ")
            End If
            ' Butt caps keep each dash from extending past its on length.
            .Append("0 setlinecap ")
            .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
            .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & _
                         startPoint.Y.ToString(CultureInfo.InvariantCulture) & " moveto ")
            .Append(endPoint.X.ToString(CultureInfo.InvariantCulture) & " " & _
                         endPoint.Y.ToString(CultureInfo.InvariantCulture) & " lineto ")
            .Append("stroke grestore")
        End With
        mPaintProcCodeBuffer.Append(paintCode.ToString & vbCrLf)

    End Sub

    Public Sub WriteRaw(ByVal psCode As String)
        If Me.Initialized = True Then Throw New NotSupportedException( _
              "WriteRaw() operations can only be carried out " & _
              "before calling StartDoc().")
        ' Appended as given, with no escaping or length test, so the caller must supply valid
        ' PostScript. A Nothing argument adds only an empty line, because & treats Nothing as
        ' "".
        mPaintProcCodeBuffer.Append(psCode & vbCrLf)
    End Sub

End Class
