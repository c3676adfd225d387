Imports System.Text
Imports System.IO

''' <summary>
''' The PSDocument class defines the PostScript (PS) document properties. That is size, orientation, etc... It conforms
''' to standard PS print spooler nomenclature (StartDoc(), StartPage() etc...). All PS drawing, text and image commands can be
''' written.
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class PSDocument

   ''' <summary>
   ''' The chosen member's name is written verbatim by ToString into the %%Orientation and
   ''' %%PageOrientation comments. Renaming a member therefore changes the generated file.
   ''' SetOrientation turns the value into a width and height order.
   ''' </summary>
   Public Enum DocumentOrientation
      Portrait
      Landscape
   End Enum

   ''' <summary>
   ''' SetPageSize maps each member to fixed point dimensions in portrait order. A new member
   ''' also needs a Case there. Without one, width and height keep whatever they held before,
   ''' which is zero on a fresh instance.
   ''' </summary>
   Public Enum PaperSize
      Letter
      Legal
      Tabloid
      A4
      A3
      mm223x297mm
      NinexEleven
      B4
      EightPointFivex13
      ISOB4
      NONE
   End Enum

   ''' <summary>
   ''' The rectangle methods map these members through Select Case to the PostScript setlinejoin
   ''' codes: Miter 0, Round 1, Bevel 2. They do not use the enum's numeric value, so reordering
   ''' the members does not change the output.
   ''' </summary>
   Public Enum LineJoin
      Miter
      Round
      Bevel
   End Enum

   ''' <summary>
   ''' DrawSolidLine maps these to the PostScript setlinecap codes: Butt 0, Round 1,
   ''' ProjectingSquare 2.
   ''' </summary>
   Public Enum LineCap
      Butt
      Round
      ProjectingSquare
   End Enum

   ''' <summary>
   ''' StartPage raises this only after the %%EndPageSetup line is written. A handler that writes
   ''' through WriteRaw or the draw methods therefore places its output on the new page's body.
   ''' </summary>
   Public Delegate Sub NewPage_CreatedEventHandler(ByVal sender As Object, ByVal e As PageCreatedEventArgs)

   ''' <summary>
   ''' EndDoc raises this after the stream is flushed and closed and mDocInProgress is cleared.
   ''' Any public write method called from a handler throws NotSupportedException.
   ''' </summary>
   Public Delegate Sub Document_CompleteEventHandler(ByVal sender As Object, ByVal e As DocumentCompleteEventArgs)

   ''' <summary>
   ''' One font registration. Common fonts leave both PFA fields empty. Embedded fonts fill
   ''' exactly one of them, and EmbedPFAFiles decides which source to write by testing whether
   ''' PFAFilePath is empty.
   ''' </summary>
   Friend Structure FontDef
      Public CommonName As String
      Public OfficialName As String
      Public PFAContents As String
      Public PFAFilePath As String
   End Structure

   ''' <summary>
   ''' Describes the one pie chart a document may define. The two font names are baked into the
   ''' DrawPieChart procedure when StartDoc writes the prolog. Title and the two sizes are pushed
   ''' as arguments on every DrawPieChart call.
   ''' </summary>
   Public Structure PieChart
      Public Title As String
      Public TitleFontName As String
      Public TitleFontSz As Short
      Public LabelFontName As String
      Public LabelFontSz As Short
   End Structure

   ''' <summary>
   ''' Percentage is on a 0 to 100 scale. DrawPieChart divides it by 100, and the PostScript loop
   ''' multiplies that fraction by 360. For example, 25 becomes 0.25 and then a 90 degree wedge.
   ''' </summary>
   Public Structure PieChartSlice
      Public Label As String
      Public Percentage As Double
   End Structure

   Public Event NewPage_Created As NewPage_CreatedEventHandler
   Public Event Document_Complete As Document_CompleteEventHandler

   ''' <summary>
   ''' StartDoc writes this as the first PostScript line, after any PJL header lines. It marks
   ''' the output as a DSC-conforming document, which the %% comment structure that follows
   ''' relies on.
   ''' </summary>
   Private Const PSHEADER As String = "%!PS-Adobe-3.0"
   Private Const IS_TRIAL_VERSION As Boolean = True

   ''' <summary>
   ''' Set only by the constructor. StartDoc opens it with a new StreamWriter, which overwrites
   ''' any existing file of that name.
   ''' </summary>
   Private mFilePath As String = ""
   ''' <summary>
   ''' Stays Nothing until StartDoc and is closed by EndDoc. The private writers return quietly
   ''' when it is Nothing. The public write methods guard with mDocInProgress instead.
   ''' </summary>
   Private mStream As StreamWriter
   ''' <summary>
   ''' These are points, first set from mPaperSize by SetPageSize and then possibly swapped by
   ''' SetOrientation. They feed the bounding box comments, every setpagedevice dictionary, the
   ''' watermark positions and the footer's centre.
   ''' </summary>
   Private mPageWidth As Single
   Private mPageHeight As Single

   ''' <summary>
   ''' DefinePieChart sets both before StartDoc. The flag decides whether StartDoc writes the pie
   ''' procset and whether DrawPieChart is allowed. EndDoc clears it again.
   ''' </summary>
   Private mPieChartDefined As Boolean = False
   Private mPieChartDefinition As PieChart
   Private mDocumentCopyright As String = "Copyright " & DateTime.Now.Year.ToString & ", All Rights Reserved"
   Private mPaperSize As PaperSize = PaperSize.Letter
   ''' <summary>
   ''' StartDoc copies duplex, tumble and the copy count from its arguments. They are repeated in
   ''' every setpagedevice dictionary, both in the setup section and at each media or orientation
   ''' change in StartPage.
   ''' </summary>
   Private mDuplex As Boolean = False
   Private mTumble As Boolean = False
   Private mNumberCopies As Integer = 1

   ''' <summary>
   ''' Both lists hold FontDef values and are filled only before StartDoc by the Define methods.
   ''' GetFontName searches the embedded list first, so an embedded font shadows a common font
   ''' that has the same common name.
   ''' </summary>
   Private mCommonFonts As New ArrayList
   Private mEmbeddedFonts As New ArrayList

   ''' <summary>
   ''' Becomes True only at the very end of StartDoc, after the prolog and setup are written, and
   ''' becomes False again in EndDoc. Every public write method requires it True. The Define
   ''' methods and AddPrintJobLanguageInstructions require it False.
   ''' </summary>
   Private mDocInProgress As Boolean = False
   ''' <summary>
   ''' StartDoc assigns this from its usePJLInstructions argument. Lines stored by
   ''' AddPrintJobLanguageInstructions are therefore written only when StartDoc is also passed
   ''' True. When True, the header lines go before the PostScript header and end-of-job lines
   ''' follow %%EOF.
   ''' </summary>
   Private mIsPJLJob As Boolean

   'PJL models
   Private mPJLLines() As String = {Chr(27) & "%-12345X@PJL JOB NAME=""PSWriteNetLib""",
                                    "@PJL COMMENT DSSC JOB NAME=""PSWriteNetLib""",
                                    "@PJL ENTER LANGUAGE = POSTSCRIPT"}

   ''' <summary>
   ''' mCurMedia is the media already in effect, and mNewMedia is the one requested by
   ''' ChangePaperSource. StartPage compares the two. When they differ, it writes a new
   ''' setpagedevice and copies mNewMedia into mCurMedia.
   ''' </summary>
   Private mCurMedia As String
   Private mNewMedia As String
   ''' <summary>
   ''' StartPage increments this before writing the %%Page comment, so the first page is 1.
   ''' EndDoc writes it into the trailer's %%Pages line and both events carry it.
   ''' </summary>
   Private mPageCount As Integer = 0
   ''' <summary>
   ''' Forms must be added to this list before StartDoc. WritePSFormsCode writes their
   ''' definitions into the prolog and initializes each one. WriteForm rejects any form that
   ''' never went through that step.
   ''' </summary>
   Private mForms As New ArrayList
   ''' <summary>
   ''' Holds the current orientation. StartDoc assigns it, and SetOrientation updates it both
   ''' there and when StartPage switches a page to landscape.
   ''' </summary>
   Private mOrient As DocumentOrientation = DocumentOrientation.Portrait

   ''' <summary>
   ''' Only the directory part of the path is checked, and the file itself is not created until
   ''' StartDoc opens the StreamWriter. A relative path, such as the bare file name "out.ps", is
   ''' taken from the current directory; an empty argument throws.
   ''' </summary>
   Public Sub New(ByVal outputFilePathAndName As String)
      If Not outputFilePathAndName = "" Then
         If Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(outputFilePathAndName))) Then
            mFilePath = outputFilePathAndName
         Else
            Throw New System.IO.DirectoryNotFoundException("Cannot locate the directory in " & outputFilePathAndName & ". Please use a valid directory path.")
         End If
      Else
         Throw New System.IO.DirectoryNotFoundException("Cannot locate the directory in " & outputFilePathAndName & ". Please use a valid directory path.")
      End If
   End Sub

   ''' <summary>
   ''' Gets whether the document is evaluating tumble duplex.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property Tumble() As Boolean
      Get
         ' StartDoc sets this from its tumble argument. It is also written as the /Tumble entry
         ' of each setpagedevice dictionary.
         Return mTumble
      End Get
   End Property

   ''' <summary>
   ''' Sets the document copyright to be used in the %%Copyright line of a PostScript document.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Property DocumentCopyright() As String
      Set(ByVal newCopyRight As String)
         ' Only StartDoc reads this, when it writes the header. A value set after StartDoc has
         ' no effect on the file being written.
         mDocumentCopyright = newCopyRight
      End Set
      Get
         Return mDocumentCopyright
      End Get
   End Property

   ''' <summary>
   ''' Returns the name of the current paper source being used by the PostScript
   ''' document.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property CurrentPaperSource() As String
      Get
         ' Nothing until StartDoc assigns the paperSource argument. After that it changes only
         ' when StartPage applies a pending media change.
         Return mCurMedia
      End Get
   End Property

   ''' <summary>
   ''' Gets the name of the last paper source set.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property NewPaperSource() As String
      Get
         ' This is the pending media. It differs from CurrentPaperSource only between a
         ' ChangePaperSource call and the next StartPage.
         Return mNewMedia
      End Get
   End Property

   ''' <summary>
   ''' Returns the current document height.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property PageHeight() As Single
      Get
         ' Reflects the current orientation, so landscape Letter reports 612 here and 792 as
         ' the width. Both values are zero before StartDoc.
         Return mPageHeight
      End Get
   End Property

   ''' <summary>
   ''' Returns the current document width.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property PageWidth() As Single
      Get
         Return mPageWidth
      End Get
   End Property

   ''' <summary>
   ''' Gets whether the document is currently doing a postscript print spooling.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property DocumentInProgress() As Boolean
      Get
         Return mDocInProgress
      End Get
   End Property

   ''' <summary>
   ''' Gets the current document orientation.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property Orientation() As DocumentOrientation
      Get
         Return mOrient
      End Get
   End Property

   ''' <summary>
   ''' Gets the duplex status of the document.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property Duplex() As Boolean
      Get
         Return mDuplex
      End Get
   End Property

   ''' <summary>
   ''' Gets the size of the postscript document paper.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property PageSize() As PaperSize
      Get
         Return mPaperSize
      End Get
   End Property

   ''' <summary>
   ''' Gets the total number of pages currently in the document.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property PageCount() As Long
      Get
         ' The Integer counter is widened to Long, so the value is the same as the one written
         ' into the %%Page and %%Pages comments.
         Return mPageCount
      End Get
   End Property

   ''' <summary>
   ''' Gets the name of the output PostScript file.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property PSOutputFileName() As String
      Get
         Return mFilePath
      End Get
   End Property

   ''' <summary>
   ''' Gets all of the PostScript forms defined in this document.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks>These forms are called as ExecForm operations in the PostScript code of
   ''' a stream or drawing operation.
   ''' </remarks>
   Public ReadOnly Property PSForms() As ArrayList
      Get
         ' Returns the live list rather than a copy. Forms added through this property are
         ' exactly the ones StartDoc writes and initializes, and additions made after StartDoc
         ' are never initialized.
         Return mForms
      End Get
   End Property

   ''' <summary>
   ''' Defines the pie chart that will be drawn in the document. This must be done prior to calling StartDoc().
   ''' </summary>
   ''' <param name="pieChartDefinition">The title and font settings of the pie chart.</param>
   ''' <remarks></remarks>
   Public Sub DefinePieChart(ByVal pieChartDefinition As PieChart)
      ' The pie procedures are written into the prolog during StartDoc, so a definition made
      ' afterwards could never reach the file.
      If mDocInProgress Then
         Throw New NotSupportedException("You must define a pie chart prior to calling StartDoc().")
      End If

      With Me
         ' PieChart is a structure, so this assignment copies it. Later changes to the caller's
         ' variable do not affect the stored definition.
         .mPieChartDefinition = pieChartDefinition
         .mPieChartDefined = True
      End With
   End Sub

   ''' <summary>
   ''' Draws the actual call code for the pie chart that was just defined. This call
   ''' is what actually places the pie on the page.
   ''' </summary>
   ''' <remarks>This code can only be called once per page. To use this method
   ''' for more than a single page in a document, call it again to write the page
   ''' procedure for each page. Calling this procedure prior to StartDoc() will raise an error.</remarks>
   Private Sub WritePieChartCode()
      ' Builds the prolog procedures that DrawPieChart calls. PieDict holds DrawSlice and
      ' findgray, and DrawPieChart opens that dictionary so its many temporary names do not
      ' spill into userdict. StartDoc calls this only between its piechart_ops resource
      ' markers.
      Dim sb As New System.Text.StringBuilder

      With sb
         ' The number 24 is the dictionary's initial capacity. The names defined inside
         ' DrawSlice, findgray and DrawPieChart all live in this dictionary while a chart is
         ' drawn.
         .Append("/PieDict 24 dict def" & vbCrLf)
         .Append("PieDict begin" & vbCrLf)
         .Append("/DrawSlice" & vbCrLf)
         ' DrawSlice expects label, start angle, end angle and gray level on the stack and pops
         ' them in reverse order. The wedge is built by moving to the origin, arcing along the
         ' rim and closing back to the centre.
         .Append("{ /grayshade exch def" & vbCrLf)
         .Append("   /endangle exch def" & vbCrLf)
         .Append("   /startangle exch def" & vbCrLf)
         .Append("   /thelabel exch def" & vbCrLf)
         .Append("   newpath 0 0 moveto " & vbCrLf)
         .Append("   0 0 radius startangle endangle arc" & vbCrLf)
         .Append("   closepath" & vbCrLf)
         .Append("   1.415 setmiterlimit" & vbCrLf)
         ' The fill runs inside gsave and grestore, so the gray level does not persist and the
         ' wedge path survives. The following stroke then outlines the same wedge in the colour
         ' that was current before.
         .Append("   gsave" & vbCrLf)
         .Append("   grayshade setgray" & vbCrLf)
         .Append("   fill" & vbCrLf)
         .Append("   grestore" & vbCrLf)
         .Append("   stroke" & vbCrLf)
         .Append("   gsave" & vbCrLf)
         ' Rotating to the mid angle and translating out by the radius puts the origin on the
         ' rim at the wedge's centre. A tick of 0.8 times the label size is drawn outward, and
         ' a further translate by the label size marks the label anchor.
         .Append("   startangle endangle add 2 div rotate" & vbCrLf)
         .Append("   radius 0 translate" & vbCrLf)
         .Append("   newpath" & vbCrLf)
         .Append("   0 0 moveto labelps .8 mul 0 lineto stroke" & vbCrLf)
         .Append("   labelps 0 translate" & vbCrLf)
         ' The anchor is converted to device space while the rotation is still active. After
         ' grestore removes the rotation, itransform converts it back into plain page
         ' coordinates, which the next line stores as x and y.
         .Append("   0 0 transform" & vbCrLf)
         .Append("   grestore" & vbCrLf)
         .Append("   itransform" & vbCrLf)
         .Append("   /y exch def /x exch def" & vbCrLf)
         .Append("   x y moveto" & vbCrLf)
         ' Labels whose anchor lies left of the centre are moved left by their own width so
         ' they end at the tick. Labels below the centre drop by one label size so their text
         ' sits under the anchor.
         .Append("   x 0 lt" & vbCrLf)
         .Append("   { thelabel stringwidth pop neg 0 rmoveto }" & vbCrLf)
         .Append("   if" & vbCrLf)
         .Append("   y 0 lt { 0 labelps neg rmoveto } if" & vbCrLf)
         .Append("   thelabel show" & vbCrLf)
         .Append("} def" & vbCrLf & vbCrLf)
         ' findgray maps the 1-based slice index i of n slices to a gray level, alternating
         ' dark and light. With n = 4: i = 1 gives 2/2/4 = 0.25, i = 2 gives (1 + 2)/4 = 0.75,
         ' i = 3 gives 0.5, and i = 4 gives 1.0.
         .Append("/findgray " & vbCrLf)
         .Append("{ /i exch def" & vbCrLf)
         .Append("   /n exch def" & vbCrLf)
         .Append("   i 2 mod 0 eq { i 2 div n 2 div round add n div }" & vbCrLf)
         .Append("   { i 1 add 2 div n div } ifelse" & vbCrLf)
         .Append("} def" & vbCrLf)
         .Append("end" & vbCrLf & vbCrLf)
         .Append("/DrawPieChart" & vbCrLf)
         ' DrawPieChart expects title, title size, label size, slice array, x centre, y centre
         ' and radius, in that push order, and pops them in reverse. This matches the line that
         ' the public DrawPieChart method writes.
         .Append("{ PieDict begin" & vbCrLf)
         .Append("   /radius exch def" & vbCrLf)
         .Append("   /ycenter exch def /xcenter exch def" & vbCrLf)
         .Append("   /PieArray exch def" & vbCrLf)
         .Append("   /labelps exch def /titleps exch def" & vbCrLf)
         .Append("   /title exch def" & vbCrLf)
         .Append("   gsave" & vbCrLf)
         .Append("   xcenter ycenter translate" & vbCrLf)
         ' The font names are inserted literally, as PostScript names, when StartDoc runs. They
         ' must be real font names known to the printer or embedded in the document, not the
         ' common names used by GetFontName.
         .Append("   /" & mPieChartDefinition.TitleFontName & " findfont titleps scalefont setfont" & vbCrLf)
         ' Centres the title horizontally under the pie, with its baseline at minus the radius
         ' minus three title sizes. With radius 100 and title size 12, it sits 136 points below
         ' the centre.
         .Append("   title stringwidth pop 2 div neg radius neg" & vbCrLf)
         .Append("   titleps 3 mul sub moveto" & vbCrLf)
         .Append("   title show" & vbCrLf)
         .Append("   /" & mPieChartDefinition.LabelFontName & " findfont labelps scalefont setfont" & vbCrLf)
         .Append("   /numslices PieArray length def" & vbCrLf)
         .Append("   /slicecnt 0 def" & vbCrLf)
         .Append("   /curangle 0 def" & vbCrLf & vbCrLf)
         .Append("   PieArray" & vbCrLf)
         ' Each element is a two-item array of label and fraction. aload unpacks it, and
         ' curangle accumulates, so each wedge starts where the previous one ended, beginning
         ' at 0 degrees.
         .Append("   { /slicearray exch def" & vbCrLf)
         .Append("       slicearray aload pop" & vbCrLf)
         .Append("       /percent exch def" & vbCrLf)
         .Append("       /label exch def" & vbCrLf)
         ' The fraction becomes degrees here. For example, 0.25 gives 90, so with curangle at
         ' 90 this wedge spans 90 to 180.
         .Append("       /perangle percent 360 mul def" & vbCrLf)
         .Append("       /slicecnt slicecnt 1 add def" & vbCrLf)
         .Append("       label curangle curangle perangle add" & vbCrLf)
         ' slicecnt has already been incremented, so findgray receives a 1-based index together
         ' with the total slice count.
         .Append("       numslices slicecnt findgray DrawSlice" & vbCrLf)
         .Append("       /curangle curangle perangle add def" & vbCrLf)
         .Append("   } forall" & vbCrLf)
         .Append("   grestore" & vbCrLf)
         .Append("   end" & vbCrLf)
         .Append("} def" & vbCrLf & vbCrLf)
      End With

      mStream.Write(sb.ToString)
   End Sub

   ''' <summary>
   ''' Writes all of the Postscript code necessary to define any forms
   ''' that need to be written. The forms must be created prior to
   ''' issuing this command.
   ''' </summary>
   ''' <remarks>This code will always be written immediately following the encapsulated
   ''' postscript header at the top of the PS document.
   ''' <para>Use this procedure to write the form code to the PostScript document.</para></remarks>
   Private Sub WritePSFormsCode()
      ' Returns without writing if StartDoc has not yet created the stream. Nothing is written
      ' until the whole builder is complete, so an exception from any form leaves this method's
      ' output entirely out of the file.
      If mStream Is Nothing Then Exit Sub
      If mForms Is Nothing Then Exit Sub

      Dim sb As New System.Text.StringBuilder
      Dim psf As PSForm
      Dim i As Integer
      Dim j As Integer
      Dim oStreamEps As System.IO.StreamReader

      ' Each form becomes one %%BeginResource form block in one of three shapes: EPS read from
      ' a file, EPS held in a string, or a standard form with PaintProc drawing code. Every
      ' block defines a FormType 1 dictionary under the form's name for execform to use.
      For i = 0 To mForms.Count - 1
         psf = CType(mForms(i), PSForm)

         With sb
            .Append(vbCrLf & "%%BeginResource: form " & psf.FormName & vbCrLf)
            ' A file-backed form whose file is missing throws at StartDoc time. By then the
            ' header and earlier prolog sections are already in the file, which StartDoc closes.
            If Not psf.EmbeddedEPSFileName = "" Then
               If File.Exists(psf.EmbeddedEPSFileName) Then
                  .Append("%%Title: (Embedded EPS Form " & psf.FormName & ")" & vbCrLf)
                  .Append("%%Version: 1.0" & vbCrLf)
                  .Append("%Data procedure called by PaintProc of form dictionary" & vbCrLf)
                  .Append("/" & psf.FormName & "Data" & vbCrLf)
                  ' currentfile with SubFileDecode reads the following inline lines up to the
                  ' first *EOD* marker, because EODCount 0 means stop at the first occurrence.
                  ' ReusableStreamDecode turns that data into a repositionable stream, so
                  ' PaintProc can rewind it and run it every time the form is painted.
                  .Append("currentfile" & vbCrLf)
                  .Append("<< /Filter /SubFileDecode" & vbCrLf)
                  .Append("   /DecodeParms << /EODCount 0 /EODString (*EOD*) >>" & vbCrLf)
                  .Append(">> /ReusableStreamDecode filter" & vbCrLf)
                  .Append("%%BeginDocument: (" & Path.GetFileName(psf.EmbeddedEPSFileName) & ")" & vbCrLf)
                  'open stream containing data read from file
                  oStreamEps = New StreamReader(psf.EmbeddedEPSFileName)

                  'write out the embeded EPS code for the form
                  Do While oStreamEps.Peek <> -1
                     ' The EPS text is copied line by line into the builder. A file containing
                     ' the *EOD* marker text would end the data early.
                     .Append(oStreamEps.ReadLine & vbCrLf)
                  Loop
                  oStreamEps.Close()

                  .Append("%%EndDocument" & vbCrLf)
                  .Append("*EOD*" & vbCrLf)
                  .Append("def" & vbCrLf & vbCrLf)
                  .Append("%Define a form dictionary" & vbCrLf)
                  .Append("/" & psf.FormName & vbCrLf)
                  .Append("<< /FormType 1" & vbCrLf)
                  .Append("   /BBox " & psf.BBox.GetBoundingBox & vbCrLf)
                  .Append("   /Matrix " & psf.TransformationMatrix.GetMatrix & vbCrLf)
                  .Append("   /PaintProc" & vbCrLf)
                  .Append("   { pop" & vbCrLf)
                  ' execform passes the form dictionary, which pop discards. save and restore
                  ' isolate the EPS. Redefining showpage as empty and setpagedevice as pop
                  ' stops the embedded EPS from ending the page or resetting the device, and
                  ' the restore undoes both redefinitions.
                  .Append("       /ostate save def" & vbCrLf)
                  ' Scaling code from the form is placed inside the saved state, so it applies
                  ' only while this form paints.
                  If Not psf.GetFormScaling = "" Then
                     .Append("       " & psf.GetFormScaling & vbCrLf)
                  End If
                  .Append("          /showpage {} def" & vbCrLf)
                  .Append("          /setpagedevice /pop load def" & vbCrLf)
                  ' Rewinding with setfileposition 0 before each execution is what lets the
                  ' same inline data be replayed on every page that calls the form.
                  .Append("         " & psf.FormName & "Data 0 setfileposition " & psf.FormName & "Data cvx exec" & vbCrLf)
                  .Append("       ostate restore" & vbCrLf)
                  .Append("    } bind" & vbCrLf)
                  .Append(">> def" & vbCrLf & vbCrLf)
               Else
                  Throw New System.IO.FileNotFoundException("The EPS file for this form does not exist.", psf.EmbeddedEPSFileName)
               End If
            Else
               'is the string blank or contains the EPS graphic?
               If psf.EPSDataString.Length > 0 Then
                  .Append("%%Title: (Embedded EPS Form " & psf.FormName & ")" & vbCrLf)
                  .Append("%%Version: 1.0" & vbCrLf)
                  .Append("%Data procedure called by PaintProc of form dictionary" & vbCrLf)
                  .Append("/" & psf.FormName & "Data" & vbCrLf)
                  .Append("currentfile" & vbCrLf)
                  .Append("<< /Filter /SubFileDecode" & vbCrLf)
                  .Append("   /DecodeParms << /EODCount 0 /EODString (*EOD*) >>" & vbCrLf)
                  .Append(">> /ReusableStreamDecode filter" & vbCrLf)
                  .Append("%%BeginDocument: (" & psf.FormName & ")" & vbCrLf)
                  .Append(psf.EPSDataString & vbCrLf)
                  .Append("%%EndDocument" & vbCrLf)
                  .Append("*EOD*" & vbCrLf)
                  .Append("def" & vbCrLf & vbCrLf)
                  .Append("%Define a form dictionary" & vbCrLf)
                  .Append("/" & psf.FormName & vbCrLf)
                  .Append("<< /FormType 1" & vbCrLf)
                  .Append("   /BBox " & psf.BBox.GetBoundingBox & vbCrLf)
                  .Append("   /Matrix " & psf.TransformationMatrix.GetMatrix & vbCrLf)
                  .Append("   /PaintProc" & vbCrLf)
                  .Append("   { pop" & vbCrLf)
                  .Append("       /ostate save def" & vbCrLf)
                  If Not psf.GetFormScaling = "" Then
                     .Append("       " & psf.GetFormScaling & vbCrLf)
                  End If
                  .Append("          /showpage {} def" & vbCrLf)
                  .Append("          /setpagedevice /pop load def" & vbCrLf)
                  .Append("         " & psf.FormName & "Data 0 setfileposition " & psf.FormName & "Data cvx exec" & vbCrLf)
                  .Append("       ostate restore" & vbCrLf)
                  .Append("    } bind" & vbCrLf)
                  .Append(">> def" & vbCrLf & vbCrLf)
               Else
                  ' A standard form carries PostScript drawing code directly in its PaintProc.
                  .Append("%%Title: (Standard Form " & psf.FormName & ")" & vbCrLf)
                  .Append("%%Version: 1.0" & vbCrLf)
                  .Append("% Define a form dictionary" & vbCrLf)
                  .Append("/" & psf.FormName & vbCrLf)
                  .Append("<< /FormType 1" & vbCrLf)
                  .Append("   /BBox " & psf.BBox.GetBoundingBox & vbCrLf)
                  .Append("   /Matrix " & psf.TransformationMatrix.GetMatrix & vbCrLf)
                  .Append("   /PaintProc" & vbCrLf)
                  .Append("   " & vbTab & "{ pop" & vbCrLf)
                  .Append("   " & vbTab & "    % Code below draws the 'Form'" & vbCrLf)
                  .Append("           /ostate save def" & vbCrLf)
                  If Not psf.GetFormScaling = "" Then
                     .Append("       " & psf.GetFormScaling & vbCrLf)
                  End If
                  ' The PaintProcCode array takes priority and is written one entry per line.
                  ' Buffered code is used only when the array is Nothing. Having neither
                  ' throws, so a form must supply drawing code one way or the other.
                  If Not psf.PaintProcCode Is Nothing Then
                     'Add PS drawing code
                     If psf.PaintProcCode.Length > 0 Then
                        For j = 0 To psf.PaintProcCode.Length - 1
                           .Append("            " & psf.PaintProcCode(j) & vbCrLf)
                        Next j
                     End If
                  ElseIf psf.GetBufferedPaintProcCode.Length > 0 Then
                     .Append(psf.GetBufferedPaintProcCode & vbCrLf)
                  Else
                     'No code in the PaintProc so we cannot write the PostScript form.
                     Throw New NotSupportedException("There is no PostScript code in the PintProcCode of a form and no code was created with the form methods. Form cannot be written.")
                  End If
                  .Append("       ostate restore" & vbCrLf)
                  .Append("   " & vbTab & "} bind" & vbCrLf)
                  .Append(">> def" & vbCrLf)
               End If
            End If

            '  Terminal for each forms code
            .Append("%%EndResource" & vbCrLf & vbCrLf)
         End With
         ' A form is marked initialized only after its block has been built. This flag is what
         ' WriteForm checks, which is why forms added after StartDoc cannot be called.
         psf.Initialize()

      Next i

      ' The buffered definitions of all forms are written in one piece. They end up after the
      ' image data procs and before %%EndProlog, because StartDoc calls this method last in the
      ' prolog.
      mStream.Write(sb.ToString)

   End Sub

   ''' <summary>
   ''' Sets the page height and width to the correct point values that correspond
   ''' to the paper size specified.
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub SetPageSize()
      ' Sizes are in points at 72 per inch, always in portrait order. For example, Letter is
      ' 8.5 × 72 = 612 wide and 11 × 72 = 792 high. StartDoc calls SetOrientation right after
      ' this, which swaps the pair for landscape. There is no Case Else, so an unlisted value
      ' keeps the previous dimensions.
      With Me
         Select Case .mPaperSize
            Case PaperSize.Letter, PaperSize.NONE
               .mPageWidth = 612
               .mPageHeight = 792
            Case PaperSize.Legal
               .mPageWidth = 612
               .mPageHeight = 1008
            Case PaperSize.Tabloid
               .mPageWidth = 792
               .mPageHeight = 1224
            Case PaperSize.A4
               .mPageWidth = 595
               .mPageHeight = 842
            Case PaperSize.A3
               .mPageWidth = 842
               .mPageHeight = 1191
            Case PaperSize.mm223x297mm
               .mPageWidth = 632
               .mPageHeight = 842
            Case PaperSize.NinexEleven
               .mPageWidth = 648
               .mPageHeight = 792
            Case PaperSize.B4
               .mPageWidth = 729
               .mPageHeight = 1032
            Case PaperSize.ISOB4
               .mPageWidth = 709
               .mPageHeight = 1001
            Case PaperSize.EightPointFivex13
               .mPageWidth = 612
               .mPageHeight = 936
         End Select
      End With
   End Sub

   ''' <summary>
   ''' Embeds the resource fonts into the PostScript drawing document.
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub EmbedResourceFonts()
      ' Writes the bar code font from the assembly's resources into every document, whether or
      ' not it is used. This lets WritePostNetBarCode select /USPSBarCode by name.
      ' ResourceManager built from GetType looks up resources named after this class's full
      ' type name.
      With Me
         .mStream.WriteLine("%%BeginResource: font USPSBarCode")
         Dim rm As New System.Resources.ResourceManager(.GetType())
         .mStream.Write(rm.GetString("USPSBarCodePfa"))
         .mStream.WriteLine("%%EndResource" & vbCrLf)
      End With
   End Sub

   ''' <summary>
   ''' Lets you define common PS fonts to be used in the PS document. The fonts must be standard
   ''' font supported by your printer driver unless they have been previously defined using the
   ''' DefineEmbeddedFont() method. The commonName can be used when selecting the font face with
   ''' PSDocument.GetFontName( commonName ).
   ''' </summary>
   ''' <param name="commonName">A common name of the font you are embedding. This name is used as 
   ''' an alias when selecting a font with the CSPSDoc.SelectFont( commonName ) method.</param>
   ''' <param name="officialName">The layout name of the font that the PostScript file will use. The official name
   ''' is opposed to the common name which you can specify in your code when selecting the font face. 
   ''' The official name is how the PS file will refer to your font.</param>
   ''' <remarks></remarks>
   Public Sub DefineFont(ByVal commonName As String, ByVal officialName As String)

      ' No check is made for duplicate common names or for the font's existence. GetFontName
      ' returns the first match, and an embedded font with the same common name takes
      ' precedence.
      If mDocInProgress Then
         Throw New NotSupportedException("Fonts must be defined prior to calling StartDoc().")
      End If

      Dim fD As New FontDef
      With fD
         .CommonName = commonName
         .OfficialName = officialName
         .PFAContents = ""
         .PFAFilePath = ""
      End With

      mCommonFonts.Add(fD)

   End Sub

   ''' <summary>
   ''' Lets you define a new embedded font from supplied PFA font file data.
   ''' </summary>
   ''' <param name="PFAFileContents">The executable code of the Printer Font ASCII (PFA) font
   ''' that you want to embed into the PostScript document. This is the actual hexcode of
   ''' the font program data that you want to place into the PostScript file.</param>
   ''' <param name="commonName">A common name of the font you are embedding. This name is used as 
   ''' an alias when selecting a font with the CSPSDoc.SelectFont( commonName ) method.</param>
   ''' <param name="officialName">The layout name of the font that the PostScript file will use. The official name
   ''' is opposed to the common name which you can specify in your code when selecting the font face. 
   ''' The official name is how the PS file will refer to your font.</param>
   ''' <remarks>The Private use/Windows-1252 west europe character encoding encoding vector will be written.
   ''' </remarks>
   Public Sub DefineEmbeddedFontCnt(ByVal PFAFileContents As String, ByVal commonName As String, ByVal officialName As String)

      ' A Nothing argument and an empty one raise different exceptions. The contents are stored
      ' now and written verbatim by EmbedPFAFiles during StartDoc, including any comment lines.
      If mDocInProgress Then
         Throw New NotSupportedException("Fonts must be defined prior to calling StartDoc().")
      End If

      If PFAFileContents Is Nothing Then
         Throw New ArgumentNullException("PFAFileContents")
      End If

      If PFAFileContents = "" Then
         Throw New ArgumentException("PFAFileContents must be a string containing all the PostScript code from a PFA file.")
      End If

      Dim fD As New FontDef
      With fD
         .PFAFilePath = ""
         .CommonName = commonName
         .OfficialName = officialName
         .PFAContents = PFAFileContents
      End With
      mEmbeddedFonts.Add(fD)

   End Sub

   ''' <summary>
   ''' Defines a new PostScript embedded font that will be used in the current document using the PFA, PostScript Font ASCII, file.
   ''' </summary>
   ''' <param name="PFAFilePath">The full file path of a PostScript Font Ascii, PFA file. This method does not support embedding
   ''' Printer font metric (PFM) files.</param>
   ''' <param name="commonName">A common name of the font you are embedding. This name is used as 
   ''' an alias when selecting a font with the CSPSDoc.SelectFont( commonName ) method.</param>
   ''' <param name="officialName">The layout name of the font that the PostScript file will use. The official name
   ''' is opposed to the common name which you can specify in your code when selecting the font face. 
   ''' The official name is how the PS file will refer to your font.</param>
   ''' <remarks>The Private use/Windows-1252 west europe character encoding encoding vector will be written.
   ''' Embedding Printer Font Metric, PFM, files is not supported.</remarks>
   Public Sub DefineEmbeddedFont(ByVal PFAFilePath As String, ByVal commonName As String, ByVal officialName As String)

      ' The file is only checked for existence here. It is read during StartDoc by
      ' EmbedPFAFiles, which checks again and throws if the file has gone missing in between.
      If mDocInProgress Then
         Throw New NotSupportedException("Fonts must be defined prior to calling StartDoc().")
      End If

      'check for valid PFA file path
      If File.Exists(PFAFilePath) = False Then
         Throw New FileNotFoundException("Cannot locate the PostScript font description file (PFA).", PFAFilePath)
      End If

      Dim fD As New FontDef
      With fD
         .PFAFilePath = PFAFilePath
         .CommonName = commonName
         .OfficialName = officialName
         .PFAContents = ""
      End With
      mEmbeddedFonts.Add(fD)

   End Sub

   ''' <summary>
   ''' Writes the PostScript document's resources listed in the %%DocumentNeededResources:
   ''' line at the top underneath the %%Orientation: and %%Pages: lines.
   ''' </summary>
   ''' <remarks>The resources that are written are any common PS fonts used by the 
   ''' document and any embedded PS fonts written to the document. The resources are listed
   ''' as %%+ Font FontName lines no more than 255 characters long. You can create a new line of resources
   ''' by using a %%+ line specifier.
   ''' This method is called automatically when you call the StartDoc() method.</remarks>
   Private Sub WriteDocumentNeededResources()
      ' Returns without writing if the stream does not exist yet. StartDoc calls this right
      ' after %%EndComments.
      If mStream Is Nothing Then Exit Sub

      Dim sb As New System.Text.StringBuilder
      Dim i As Integer, j As Integer
      Dim fD As FontDef
      Dim resArr As New ArrayList
      Dim k As Integer

      With sb
         ' Lists the official names of both common and embedded fonts. resArr removes
         ' duplicates, so a name registered more than once, or both ways, appears once.
         .Append("%%DocumentNeededResources: ")

         If mCommonFonts.Count > 0 Then
            .Append(" font")
            For i = 0 To mCommonFonts.Count - 1
               fD = CType(mCommonFonts(i), FontDef)
               ' The 255 limit keeps DSC comment lines under the convention's line length. The
               ' test measures the whole builder rather than only the current line.
               If sb.Length + fD.OfficialName.Length < 255 Then
                  If Not resArr.Contains(fD.OfficialName) Then
                     .Append(" " & fD.OfficialName)
                     resArr.Add(fD.OfficialName)
                  End If
               Else
                  ' Once the limit is reached, a %%+ continuation line is started for the
                  ' remaining names.
                  .Append(vbCrLf & "%%+ font")
                  For j = i To mCommonFonts.Count - 1
                     fD = CType(mCommonFonts(j), FontDef)
                     If Not resArr.Contains(fD.OfficialName) Then
                        .Append(" " & fD.OfficialName)
                        resArr.Add(fD.OfficialName)
                     End If
                  Next j
                  Exit For
               End If
            Next i
         End If

         If mEmbeddedFonts.Count > 0 Then
            ' The font keyword is added only when the common-font branch did not already write
            ' it. Embedded names then continue the same list.
            If mCommonFonts.Count = 0 Then .Append(" font")
            For i = 0 To mEmbeddedFonts.Count - 1
               fD = CType(mEmbeddedFonts(i), FontDef)
               If sb.Length + fD.OfficialName.Length < 255 Then
                  If Not resArr.Contains(fD.OfficialName) Then
                     .Append(" " & fD.OfficialName)
                     resArr.Add(fD.OfficialName)
                  End If
               Else
                  .Append(vbCrLf & "%%+ font")
                  For k = i To mEmbeddedFonts.Count - 1
                     fD = CType(mEmbeddedFonts(k), FontDef)
                     If Not resArr.Contains(fD.OfficialName) Then
                        .Append(" " & fD.OfficialName)
                        resArr.Add(fD.OfficialName)
                     End If
                  Next k
                  Exit For
               End If
            Next i
         End If
      End With

      With mStream
         ' WriteLine adds the line end, so the list is terminated even when both font lists are
         ' empty and only the keyword is written.
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Writes the PostScript document's suppled resources listed in the %%DocumentSuppliedResources:
   ''' line at the top underneath the %%Version: line.
   ''' </summary>
   ''' <remarks>The resources that are written are any embedded PostScript fonts that are to be written to the PostScript
   ''' document. The resources are listed as %%+ Font FontName lines no more than 255 characters long.
   ''' This line specifies any embedded postscript fonts that will be written in the PostScript code.
   ''' This method is called automatically when you call the StartDoc() method.</remarks>
   Private Sub WriteDocumentSuppliedResources()

      ' Returns without writing if the stream does not exist yet. Only embedded fonts are
      ' supplied by the document itself, so common fonts never appear here.
      If mStream Is Nothing Then Exit Sub

      Dim sb As New System.Text.StringBuilder
      Dim i As Integer, j As Integer, fD As FontDef
      Dim resArr As New ArrayList

      With sb
         .Append("%%DocumentSuppliedResources: ")

         ' With no embedded fonts, the comment is still written with an empty resource list.
         If mEmbeddedFonts.Count > 0 Then
            .Append(" font")
            For i = 0 To mEmbeddedFonts.Count - 1
               fD = CType(mEmbeddedFonts(i), FontDef)
               If sb.Length + fD.OfficialName.Length < 255 Then
                  If Not resArr.Contains(fD.OfficialName) Then
                     .Append(" " & fD.OfficialName)
                     resArr.Add(fD.OfficialName)
                  End If
               Else
                  .Append(vbCrLf & "%%+ font")
                  For j = i To mEmbeddedFonts.Count - 1
                     fD = CType(mEmbeddedFonts(j), FontDef)
                     If Not resArr.Contains(fD.OfficialName) Then
                        .Append(" " & fD.OfficialName)
                        resArr.Add(fD.OfficialName)
                     End If
                  Next j
                  Exit For
               End If
            Next i
         End If
      End With
      With mStream
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Writes the image accquisition and ASCII data coding for each image to the PostScript document
   ''' prior to the document processing to be memory efficient.
   ''' </summary>
   ''' <remarks>This code cannot be added or written after a form has already been processed and written
   ''' via the WriteForm method calls.</remarks>
   Private Sub WriteImageAccquisitionProcs()
      ' Defines one ImageData array in the prolog for every image held by any form. The form
      ' PaintProcs refer to these arrays, so they must exist before the form definitions that
      ' StartDoc writes next. It relies on CreateDataArray from the image_ops procset, which
      ' StartDoc writes earlier.
      Dim psf As PSForm
      Dim pSimg As PSImage
      With mStream
         For Each psf In mForms
            For Each pSimg In psf.ImageList
               ' The procset resource is named after the image. Two images with the same name
               ' would define the same ImageData name twice, and the later one would replace
               ' the earlier.
               .WriteLine("%%BeginResource: procset " & pSimg.Name & "_ops 1.0 0")
               .WriteLine("%%Title: (Image Accquisition Procedure - " & pSimg.Name & ")")
               .WriteLine("%%Version: 1.0")
               .WriteLine("% Image Accqisition Proc For " & pSimg.Name)
               .WriteLine("/" & pSimg.Name & "ImageData")
               ' The name is pushed first, then CreateDataArray immediately reads the hex text
               ' that follows through an ASCIIHexDecode filter. That filter stops at the '>'
               ' written after the data, and def then binds the finished array to the name.
               .WriteLine("currentfile /ASCIIHexDecode filter CreateDataArray")
               .Write(pSimg.ImageData)
               .WriteLine(">")
               .WriteLine("def")
               .WriteLine("%%EndResource")
               .WriteLine()
            Next pSimg
         Next psf
      End With

   End Sub

   ''' <summary>
   ''' Writes the beginning PostScript document code. Everything that must be
   ''' written prior to drawing operations.
   ''' </summary>
   ''' <param name="orient">The documents orientation for Portrait note Landscape rotation.</param>
   ''' <param name="usePJLInstructions">Specifies whether the PJL Header should be automatically written. The default
   ''' value is False.</param>
   ''' <param name="title">The document's title.</param>
   ''' <param name="pageSize">The paper size.</param>
   ''' <param name="paperSource">The paper source the document should print from.</param>
   ''' <param name="duplex">An indication of whether the document should be printing duplex.</param>
   ''' <param name="tumble">An indication of whether the document should be printing duplex with tumble.</param>
   ''' <param name="numCopies">The number of Copies that should be printed.</param>
   ''' <param name="targetDevice">The target output device, the name and network share name or IP address.</param>
   ''' <remarks></remarks>
   Public Sub StartDoc(ByVal orient As DocumentOrientation,
                       Optional ByVal usePJLInstructions As Boolean = False,
                       Optional ByVal title As String = "PSWriteNetLib.PSDocument",
                       Optional ByVal pageSize As PaperSize = PaperSize.Letter,
                       Optional ByVal paperSource As String = "Plain",
                       Optional ByVal duplex As Boolean = False,
                       Optional ByVal tumble As Boolean = False,
                       Optional ByVal numCopies As Integer = 1,
                       Optional ByVal targetDevice As String = "(Generic PostScript Device) (0) 0")

      ' The registration dialog is created only after the whole header has been written.
      Dim frmrf As fReg

      ' EndDoc clears the flag, so a finished instance can call StartDoc again. That opens a
      ' new writer on the same path and replaces the earlier file.
      If mDocInProgress Then
         Throw New NotSupportedException("StartDoc() can only be called once per document.")
      End If

      'No title so create one
      If title = "" Then title = "PSWriteNetLib Document"

      With Me
         'Assign the document member variables.
         .mIsPJLJob = usePJLInstructions
         ' SetPageSize must run before SetOrientation. Sizes start in portrait order and are
         ' then swapped when needed. Reversing the two would discard the swap.
         .mPaperSize = pageSize
         .SetPageSize()
         .SetOrientation(orient)
         ' Current and new media start out equal, so the first StartPage writes no media
         ' change. The setup section below has already selected this media.
         .mCurMedia = paperSource
         .mNewMedia = paperSource
         .mPageCount = 0
         .mOrient = orient
         .mDuplex = duplex
         .mTumble = tumble
         .mNumberCopies = numCopies
         'Setup our StreamWriter as it itinitialized by calling StartDoc()
         .mStream = New StreamWriter(mFilePath)

         'Do we write PJL code to the header of this job?
         'if we do then don't forget to pass the plain text so PS processor can read
         'output pathway uses Chr(27)&%-12345X throughout.
         Dim i As Integer
         ' PJL lines must precede the PostScript header, so they are the very first thing
         ' written to the file.
         If mIsPJLJob = True Then
            If Not mPJLLines Is Nothing Then
               ' An array of fewer than two lines writes nothing at all.
               If mPJLLines.Length > 1 Then
                  For i = 0 To mPJLLines.Length - 1
                     ' Each PJL line is written as-is.
                     .mStream.WriteLine(mPJLLines(i))
                  Next
               End If
            End If
         End If

         ' Write the document header information.
         .mStream.WriteLine(PSHEADER)
         ' The title is never empty at this point, because of the default above.
         If title.Length > 0 Then .mStream.WriteLine("%%Title: " & title)
         .mStream.WriteLine("%%Creator: PSWriteNetLib.PSWriteNet Library by Contoso Software")
         .mStream.WriteLine("%%CreationDate: " & DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString)
         ' Uses the dimensions after SetOrientation, so landscape Letter gives 0 0 792 612.
         .mStream.WriteLine("%%BoundingBox: 0 0 " & mPageWidth.ToString & " " & mPageHeight.ToString)
         .mStream.WriteLine("%%Copyright: " & mDocumentCopyright)
         .mStream.WriteLine("%%TargetDevice: " & targetDevice)
         ' LanguageLevel 3 matches operators used later, such as the ReusableStreamDecode
         ' filter in form definitions.
         .mStream.WriteLine("%%LanguageLevel: 3")
         .mStream.WriteLine("%%DocumentData: Clean7Bit")
         .mStream.WriteLine("%%Orientation: " & orient.ToString)
         ' The page count is not known yet. (atend) defers it to the %%Pages line that EndDoc
         ' writes in the trailer.
         .mStream.WriteLine("%%Pages: (atend)")
         .mStream.WriteLine("%%PageOrder: Special")
         'close comments
         .mStream.WriteLine("%%EndComments")

         'Document required resources
         .WriteDocumentNeededResources()
         'Document supplied resources
         .WriteDocumentSuppliedResources()

         ' Begin defaults.  At this time there are no defaults, but this section is included for compliance.
         .mStream.WriteLine("%%BeginDefaults")
         ' The defaults section is written empty, but keeping it preserves the DSC section
         ' order that the resources comments precede.
         .mStream.WriteLine("%%EndDefaults")
         ' The prolog order matters. Image data arrays call CreateDataArray, and form
         ' PaintProcs use the image arrays and drawing procsets. Each of those must therefore
         ' be defined before anything that uses it.
         .mStream.WriteLine("%%BeginProlog")

         ' Define the String Operators
         .mStream.WriteLine("%%BeginResource: procset string_ops 1.0 0")
         .mStream.WriteLine("%%Title: (String Operators)")
         .mStream.WriteLine("%%Version: 1.0")
         ' S expects string x y and shows the string with its left end at that point.
         .mStream.WriteLine("/S { moveto show } bind def                     % Creates a string in the current font.")
         ' CS halves the string's width and height advance and moves back by them before
         ' showing. A string 100 points wide placed at x 300 therefore starts at 250, centred
         ' on the point.
         .mStream.WriteLine("/CS { moveto dup stringwidth 2 div neg exch 2 div neg exch rmoveto show } bind def  % Centers a string on a point")
         ' RS moves back by the full advance, so the string ends at the given point.
         .mStream.WriteLine("/RS { moveto dup stringwidth neg exch neg exch rmoveto show } bind def    % Creates a right justified string")
         ' SU shows the string, moves one unit below the baseline, and draws a line back to the
         ' starting x. The current line width is saved on the stack, a solid 1-unit line is
         ' stroked, and the old width is then restored.
         .mStream.WriteLine("/SU { moveto dup show 0 1 neg rmoveto stringwidth neg exch neg exch rlineto currentlinewidth [] 0 setdash 1 setlinewidth stroke setlinewidth} bind def  % Creates an underlined string")
         ' SF expects string x y font size-or-matrix. selectfont accepts either a number or a
         ' matrix, which is how both WriteString overloads share it.
         .mStream.WriteLine("/SF { selectfont moveto show } bind def         % Font switching, scaling")
         ' SFAJ expects ax ay string x y font size. ashow adds ax and ay to every glyph's
         ' advance.
         .mStream.WriteLine("/SFAJ {selectfont moveto ashow} bind def        % Font switching, scaling, width adjusting")
         .mStream.WriteLine("%%EndResource")

         ' Define the Paragraph Operators
         .mStream.WriteLine("%%BeginResource: procset paragraph_ops 1.0 0")
         .mStream.WriteLine("%%Title: (Paragraph Operators)")
         .mStream.WriteLine("%%Version: 1.0")
         ' BreakIntoLines takes a string, a line width and a procedure. It splits the string at
         ' spaces and calls the procedure once for each substring whose words fit within the
         ' width. WriteParagraph supplies the procedure that moves down one line per call.
         .mStream.WriteLine("/wordbreak ( ) def")
         .mStream.WriteLine("/BreakIntoLines")
         .mStream.WriteLine("{ /proc exch def /linewidth exch def /textstring exch def /breakwidth wordbreak stringwidth pop def ")
         .mStream.WriteLine("/curwidth 0 def /lastwordbreak 0 def /startchar 0 def /restoftext textstring def { restoftext wordbreak ")
         .mStream.WriteLine("search {/nextword exch def pop /restoftext exch def /wordwidth nextword stringwidth pop def ")
         .mStream.WriteLine("curwidth wordwidth add linewidth gt { textstring startchar lastwordbreak startchar sub ")
         .mStream.WriteLine("getinterval proc /startchar lastwordbreak def /curwidth wordwidth breakwidth add def } { /curwidth ")
         .mStream.WriteLine("curwidth wordwidth add breakwidth add def" & vbTab & "} ifelse /lastwordbreak lastwordbreak nextword length ")
         .mStream.WriteLine("add 1 add def } { pop exit } ifelse } loop /lastchar textstring length def textstring startchar ")
         .mStream.WriteLine("lastchar startchar sub getinterval proc } def")
         .mStream.WriteLine("%%EndResource")

         ' Define our Drawing operators
         .mStream.WriteLine("%%BeginResource: procset drawing_ops 1.0 0")
         .mStream.WriteLine("%%Title: (Drawing Operators)")
         .mStream.WriteLine("%%Version: 1.0")
         ' roundpath takes a corner radius and a flat array of points. It moves to the first
         ' point, joins the middle points with arcto curves, and lines to the last point.
         ' roundbox translates to the lower-left corner and feeds roundpath a closed box that
         ' starts and ends at the middle of the bottom edge.
         .mStream.WriteLine("/roundpath {/rpdata exch def /rprad exch def rpdata length 1 sub")
         .mStream.WriteLine("cvi /rppoints exch def rpdata 0 get rpdata 1 get moveto 2 2  rppoints")
         .mStream.WriteLine("2 sub {/rpvalue exch def 0 1 3 {rpdata exch rpvalue add get } for")
         .mStream.WriteLine("rprad arcto pop pop pop pop} for rpdata rppoints 1 sub get rpdata")
         .mStream.WriteLine("rppoints get lineto} def")
         .mStream.WriteLine("/roundbox {/rad exch def /bt exch def /br exch def /bb exch")
         .mStream.WriteLine("def /bl exch def bl bb translate rad mark br 2 div 0 0 0 0 bt br")
         .mStream.WriteLine("bt br 0 br 2 div 0] roundpath /bc br bl sub 2 div def} def")
         .mStream.WriteLine("%%EndResource")

         'Image operators
         .mStream.WriteLine("%%BeginResource: procset image_ops 1.0 0")
         .mStream.WriteLine("%%Title: (Image Operators)")
         .mStream.WriteLine("%%Version: 1.0")
         .mStream.WriteLine("% Proc creates a string array of image hex ascii data that is called when forms require image data")
         'Dump datafile into an array of strings -- establish file already at beginning of data
         .mStream.WriteLine("/CreateDataArray                                % srcfileobj => [(Array)(of)(Strings)...]")
         .mStream.WriteLine("   {")
         .mStream.WriteLine("      /temp exch def                            % Save the file object")
         .mStream.WriteLine("      [                                         % Begin our array (puts a mark on the stack)")
         .mStream.WriteLine("         {                                      % Begin our loop")
         .mStream.WriteLine("          temp 16384 string readstring          % Read data into a new string")
         .mStream.WriteLine("          not { exit } if                       % Exit if we are out of data")
         .mStream.WriteLine("         } loop                                 % Otherwise, go back & do it again")
         .mStream.WriteLine("       ]                                        % Create the array")
         .mStream.WriteLine("   } bind def")
         .mStream.WriteLine("%%EndResource")

         'Ink switching operators
         .mStream.WriteLine("%%BeginResource: procset inkcolor_ops 1.0 0")
         .mStream.WriteLine("%%Title: (Ink Change Operators)")
         .mStream.WriteLine("%%Version: 1.0")
         ' Chr(37) is the percent character, which starts a PostScript comment after each
         ' definition.
         .mStream.WriteLine("/CL { setrgbcolor } bind def                    " & Chr(37) & " sets a rgb color: 1.0 0.0 0.0 CL")
         .mStream.WriteLine("/GR { setgray } bind def                        " & Chr(37) & " sets a grayscale color: 1.0 GR")
         .mStream.WriteLine("/CM { setcmykcolor } bind def                   " & Chr(37) & " sets a cmyk color: 1.0 0.21 0.25 0.36 CM")
         .mStream.WriteLine("%%EndResource")

         'Write the piechart drawing code if a chart has been defined.
         If mPieChartDefined = True Then
            .mStream.WriteLine("%%BeginResource: procset piechart_ops 1.0 0")
            .mStream.WriteLine("%%Title: (Pie Chart Operators)")
            .mStream.WriteLine("%%Version: 1.0")
            .WritePieChartCode()
            .mStream.WriteLine("%%EndResource")
         End If

         Try
            'Embed our resource fonts.
            .EmbedResourceFonts()
            'Embed our PFA files.
            .EmbedPFAFiles()

            'Write all image accqisition procedures.
            .WriteImageAccquisitionProcs()

            'Dump the Form PostScript code into the document
            If Not .mForms Is Nothing Then .WritePSFormsCode()
         Catch
            ' A PFA or EPS file that has gone missing, or a form without drawing code, ends
            ' StartDoc here; the file is closed so that it is not left open and locked.
            .mStream.Close()
            Throw
         End Try

         'end prolog
         .mStream.WriteLine("%%EndProlog")

         ' We don't need to set the paper size in the document setup since that information
         ' is in the page setup.  Setting it in both places causes two blank pages to be printed.
         .mStream.WriteLine("%%BeginSetup")
         ' The .NET Boolean strings True and False are lowercased because PostScript booleans
         ' are lowercase names. The dictionary is written once here for the whole document, and
         ' StartPage repeats it only when media or orientation changes.
         .mStream.WriteLine("<< /NumCopies " & mNumberCopies.ToString & " /Duplex " & mDuplex.ToString.ToLower & " /Tumble " & mTumble.ToString.ToLower & " /PageSize[" & mPageWidth.ToString & " " & mPageHeight.ToString & "] /MediaType (" & paperSource & ") >> setpagedevice")
         .mStream.WriteLine("%%EndSetup")

         ' The flag is set last. The Define methods therefore stay allowed while this method
         ' runs, and the write methods are refused until the prolog and setup are complete.
         .mDocInProgress = True

      End With

      'launch the user reg form
      frmrf = New fReg
      ' ShowDialog is modal, so StartDoc does not return until the dialog closes. The output
      ' file is already open and holds the complete header by then.
      frmrf.ShowDialog()

   End Sub

   ''' <summary>
   ''' Writes the beginning of a new page to the postscript file.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub StartPage(Optional ByVal useSave As Boolean = True,
                        Optional ByVal orient As DocumentOrientation = DocumentOrientation.Portrait)

      ' Pages can only follow a completed prolog and setup, which StartDoc writes.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Writing operations can only be carried out after calling StartDoc().")
      End If

      'increase our page counter
      With Me
         .mPageCount += 1
         ' Flushing before each new page pushes the previous page's text to disk. After a
         ' failure, the file then holds every completed page.
         .mStream.Flush()
         .mStream.WriteLine("")
         ' The page label and the ordinal are both the running count, so the third call writes
         ' %%Page: 3 3.
         .mStream.WriteLine("%%Page: " & .mPageCount.ToString & " " & .mPageCount.ToString)
         .mStream.WriteLine("%%BeginPageSetup")

         'Check if we need to change media
         If Not .mCurMedia = .mNewMedia Then
            ' A pending paper source from ChangePaperSource is applied here, at the start of
            ' the page. This is why changing media never affects the page already in progress.
            .WriteCommentLine("Changing Paper Source: " & .mNewMedia)
            .mStream.WriteLine("<< /NumCopies " & mNumberCopies.ToString & " /Duplex " & mDuplex.ToString.ToLower & " /Tumble " & mTumble.ToString.ToLower & " /PageSize[" & mPageWidth.ToString & " " & mPageHeight.ToString & "] /MediaType (" & mNewMedia & ") >> setpagedevice")
            .mCurMedia = .mNewMedia
         End If

         'Check if we need to change orientation.
         If orient <> DocumentOrientation.Portrait Then
            ' Only a non-Portrait argument that differs from the current orientation enters
            ' this branch. A Portrait argument, which is the default, writes nothing, so the
            ' current orientation carries over.
            If Not orient = .mOrient Then
               'Set the page height and width according to the new page orientation.
               .SetOrientation(orient)

               ' SetOrientation has already swapped the dimensions, so the page bounding box
               ' and the setpagedevice below both use the landscape width and height.
               .mStream.WriteLine("%%PageBoundingBox: 0 0 " & mPageWidth.ToString & " " & mPageHeight.ToString)
               .mStream.WriteLine("%%PageOrientation: " & orient.ToString)
               .WriteCommentLine("New Document Orientation: " & orient.ToString)
               .mStream.WriteLine("<< /NumCopies " & mNumberCopies.ToString & " /Duplex " & mDuplex.ToString.ToLower & " /Tumble " & mTumble.ToString.ToLower & " /PageSize[" & mPageWidth.ToString & " " & mPageHeight.ToString & "] /MediaType (" & mNewMedia & ") >> setpagedevice")
            End If
         End If

         ' The save written here pairs with the restore that EndPage writes when useRestore is
         ' True. Both calls must pass the same flag to keep the PostScript save nesting
         ' balanced.
         If useSave = True Then .mStream.WriteLine("save")
         .mStream.WriteLine("%%EndPageSetup")

      End With

      ' The event carries the number of the page just opened.
      RaiseEvent NewPage_Created(Me, New PageCreatedEventArgs(mPageCount))
   End Sub

   Private Sub SetOrientation(ByVal orient As DocumentOrientation)
      ' Swaps only when the current width and height disagree with the requested orientation,
      ' so repeating a call has no effect. For example, Letter at 612 by 792 set to Landscape
      ' becomes 792 by 612, and setting Landscape again leaves it unchanged.
      Dim w As Integer
      Dim h As Integer
      With Me
         .mOrient = orient
         If .mOrient = DocumentOrientation.Portrait Then
            If .mPageHeight < .mPageWidth Then
               'Switch orientation
               h = .mPageHeight
               .mPageHeight = .mPageWidth
               .mPageWidth = h
            End If
         ElseIf .mOrient = DocumentOrientation.Landscape Then
            'Set to landscape
            If .mPageWidth < .mPageHeight Then
               'Switch Orientation
               w = .mPageWidth
               .mPageWidth = .mPageHeight
               .mPageHeight = w
            End If
         End If
      End With
   End Sub

   ''' <summary>
   ''' Ends the Page in progress.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub EndPage(Optional ByVal useRestore As Boolean = True)
      ' The watermark and footer are drawn before the restore and showpage, so they land on the
      ' page being closed.
      If mDocInProgress = False Then
         Throw New NotSupportedException("EndPage() can only be carried out after calling StartDoc().")
      End If

      'Trial only
      WriteTrialWaterMark()

      With mStream
         ' The footer uses gsave and grestore so its font and gray do not leak into the next
         ' page's drawing.
         .WriteLine("gsave")
         .WriteLine("/Helvetica-Bold 30 selectfont")
         .WriteLine("0.820 GR")
         ' The footer is centred with the CS procedure at half the page width, 10 points above
         ' the bottom edge. On portrait Letter that is x 306.
         .WriteLine("(www.contoso-software.example) " & (mPageWidth / 2).ToString(CultureInfo.InvariantCulture) & " 10 CS")
         .WriteLine("grestore")
      End With
      WriteCommentLine("EndPage: " & mPageCount.ToString)
      ' This restore must match a save from StartPage. Writing it without one, or leaving one
      ' out, unbalances the saves.
      If useRestore = True Then mStream.WriteLine("restore")
      ' showpage follows the restore, so the page is emitted with its graphics state already
      ' unwound.
      mStream.WriteLine("showpage")

      'After every page flush info in case of fatal printing errors.
      Me.mStream.Flush()
   End Sub

   ''' <summary>
   ''' Writes the end of the document code.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub EndDoc()
      ' After this method the stream is closed. Further public write calls fail their
      ' mDocInProgress check.
      If mDocInProgress = False Then
         Throw New NotSupportedException("EndDoc() can only be carried out after calling StartDoc().")
      End If

      'Restart pie chart procedure
      If mPieChartDefined Then mPieChartDefined = False

      With mStream
         'Write out the document trailer
         .WriteLine("%%Trailer")
         ' This fills in the count that the header deferred with (atend).
         .WriteLine("%%Pages: " & mPageCount.ToString)
         .WriteLine("%%EOF")
         ' When the job began with PJL lines, it is closed with the matching escape-prefixed
         ' end-of-job lines after %%EOF.
         If mIsPJLJob = True Then
            .WriteLine(Chr(27) & "%-12345X@PJL EOJ")
            .Write(Chr(27) & "%-12345X")
         End If
         ' The stream is flushed and closed before the event is raised, so handlers can already
         ' read the finished file.
         .Flush()
         .Close()
      End With
      Me.mDocInProgress = False

      RaiseEvent Document_Complete(Me, New DocumentCompleteEventArgs(mPageCount))
   End Sub

   ''' <summary>
   ''' Sets the paper source (aka Media type) for multiple page documents when called prior to issueing
   ''' a new StartPage() call.
   ''' </summary>
   ''' <param name="newSource">The name of the new printing paper source. This name will correspond to the PostScript driver
   ''' suplied paper source. Consult your PostScript driver to capture the correct paper source name.</param>
   ''' <remarks></remarks>
   Public Sub ChangePaperSource(ByVal newSource As String)
      ' Only records the request. StartPage writes it into the next page's setup, so a call
      ' made mid-page affects the following page.
      If mDocInProgress = False Then
         Throw New NotSupportedException("ChangePaperSource() can only be carried out after calling StartDoc().")
      End If
      mNewMedia = newSource
   End Sub

   ''' <summary>
   ''' Writes an image to the postscript file using the previously defined image properties.
   ''' </summary>
   ''' <param name="img">The image object that contains all of the imaging data to be written.</param>
   ''' <param name="location">The lower left hand corner of where you want the image written.</param>
   ''' <remarks></remarks>
   Public Sub WriteImage(ByVal img As PSImage, ByVal location As PointS)

      ' Arguments are checked before the document state, so a Nothing image fails with
      ' ArgumentNullException even before StartDoc.
      If img Is Nothing Then Throw New ArgumentNullException("img")
      If location Is Nothing Then Throw New ArgumentNullException("location")
      If mDocInProgress = False Then
         Throw New NotSupportedException("Image writing onto documents can only be carried out after calling StartDoc().")
      End If

      ' Unlike form images, which are defined once in the prolog, this writes the image's full
      ' hex data inline at every call. The data array is defined right before it is drawn.
      With mStream
         .WriteLine("% Image Accqisition Proc For " & img.Name)
         .WriteLine("/" & img.Name & "ImageData")
         .WriteLine("currentfile /ASCIIHexDecode filter CreateDataArray")
         .Write(img.ImageData)
         .WriteLine(">")
         .WriteLine("def")
         .WriteLine()
         .WriteLine("        gsave")
         ' Translating first makes the image's origin the given location. The scale code and
         ' ImageMatrix then work relative to that point.
         .WriteLine("       " & location.X.ToString(CultureInfo.InvariantCulture) & " " & location.Y.ToString(CultureInfo.InvariantCulture) & " translate")
         .WriteLine("        gsave")
         ' The counter i lives in userdict and is reset to 0 before every image. The DataSource
         ' procedure starts reading from the first chunk of this image's array.
         .WriteLine("        userdict /i 0 put")
         .WriteLine("        /DeviceRGB setcolorspace")
         If Not img.GetScaleCode = "" Then
            .WriteLine("        " & img.GetScaleCode)
         End If
         ' This is the dictionary form of the image operator: 8 bits per component in
         ' DeviceRGB, so each pixel takes three bytes of decoded data.
         .WriteLine("        << /ImageType 1")
         .WriteLine("            /Width " & img.Width.ToString)
         .WriteLine("            /Height " & img.Height)
         .WriteLine("            /Interpolate " & img.Interpolate.ToString.ToLower)
         .WriteLine("            /BitsPerComponent 8")
         .WriteLine("            /ImageMatrix " & img.ImageMatrix.GetMatrix)
         ' The image operator calls this procedure repeatedly. Each call returns the next
         ' string of the data array and stores the incremented counter, until the operator has
         ' read Width × Height pixels.
         .WriteLine("            /DataSource {")
         .WriteLine("                          " & img.Name & "ImageData i get")
         .WriteLine("                          /i i 1 add store")
         .WriteLine("                        } bind")
         .WriteLine("            /Decode " & img.DecodeMatrix.GetMatrix)
         .WriteLine("       >> image")
         .WriteLine("       grestore")
         .WriteLine("       grestore")
      End With
   End Sub

   ''' <summary>
   ''' Writes a form to the PostScript code. A form is a template or outline of a drawing
   ''' that cannot be modified. In this library forms are written to the PostScript code using
   ''' the AddForm methods of the PSDocument object.
   ''' </summary>
   ''' <param name="formName">The name of the form that was added to the document using
   ''' the AddForm methods.</param>
   ''' <remarks>You would typically use a form to define any common drawings in a 
   ''' large PostScript document since defining them byu calling the WriteForm method
   ''' will reduce the number of lines that are actually written to the PostScript code.
   ''' In other words, make the PostScript code smaller.
   ''' <para>When a form is referenced it is called by such referenced as the Form.FormName.</para>
   ''' <para>Form = theDocument.AddForm(FormName, And Form
   ''' Form.Write</para></remarks>
   Public Overloads Sub WriteForm(ByVal formName As String)
      ' The document must be in progress and at least one form must exist before the name is
      ' looked up.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If
      If mForms.Count = 0 Then
         Throw New System.ArgumentOutOfRangeException("formName", "No forms have been defined. Call fails.")
      End If

      Dim foundForm As Boolean = False
      Dim psf As PSForm
      ' The loop scans every form without stopping at the first match. If names repeat, any
      ' uninitialized form with that name makes the call throw.
      For Each psf In mForms
         If psf.FormName = formName Then
            If psf.Initialized = False Then
               Throw New NotSupportedException("Form " & formName & " was not initialized properly. Forms must be added prior to calling StartDoc(). " & formName & " form cannot be called.")
            End If
            foundForm = True
         End If
      Next
      If Not foundForm Then
         Throw New ArgumentException("Cannot locate a form named " & formName & " in the PSForms collection. Call fails.")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         ' The form is called, not redefined. Only this short execform sequence is added per
         ' use, while the definition sits once in the prolog.
         .Append("% Calling form: " & formName & vbCrLf)
         .Append("gsave" & vbCrLf)
         ' Translating by 0 0 changes nothing. It keeps the output the same shape as the
         ' overload that places the form at a location.
         .Append("0 0 translate" & vbCrLf)
         .Append(formName & " execform" & vbCrLf)
         .Append("grestore" & vbCrLf)
      End With

      Me.mStream.Write(sb.ToString)

   End Sub

   ''' <summary>
   ''' Writes a form to the PostScript code. A form is a template or outline of a drawing
   ''' that cannot be modified. In this library forms are written to the PostScript code using
   ''' the AddForm methods of the PSDocument object.
   ''' </summary>
   ''' <param name="formName">The name of the form that was added to the document using
   ''' the AddForm methods.</param>
   ''' <param name="formLocation">The location on the document page to place the form. This posistion is 
   ''' determimed by moving the ctm to this point and then telling PostScript to draw the
   ''' form at the translated rotation.</param>
   ''' <remarks>You would typically use a form to define any common drawings in a 
   ''' large PostScript document since defining them by calling the WriteForm method
   ''' will reduce the number of lines that are actually written to the PostScript code.
   ''' In other words, make the PostScript code smaller.
   ''' <para>When a form is referenced it is called by such referenced as the Form.FormName.</para>
   ''' <para>Form = theDocument.AddForm(FormName, And Form
   ''' Form.Write</para></remarks>
   Public Overloads Sub WriteForm(ByVal formName As String, ByVal formLocation As PointS)
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If
      If mForms.Count = 0 Then
         Throw New System.ArgumentOutOfRangeException("formName", "No forms have been defined. Call fails.")
      End If

      Dim foundForm As Boolean = False
      Dim psf As PSForm
      For Each psf In mForms
         If psf.FormName = formName Then
            If psf.Initialized = False Then
               Throw New NotSupportedException("Form " & formName & " was not initialized properly. Forms must be added prior to calling StartDoc(). " & formName & " form cannot be called.")
            End If
            foundForm = True
         End If
      Next
      If Not foundForm Then
         Throw New ArgumentException("Cannot locate a form named " & formName & " in the form definitions. Call fails.")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("% Calling form: " & formName & vbCrLf)
         .Append("gsave" & vbCrLf)
         ' The translate moves the origin to the location, so the form's BBox coordinates are
         ' measured from there. For example, location 72, 100 draws a form whose BBox starts at
         ' 0 0 with its corner one inch from the left and 100 points up.
         .Append(formLocation.X.ToString(CultureInfo.InvariantCulture) & " " & formLocation.Y.ToString(CultureInfo.InvariantCulture) & " translate" & vbCrLf)
         .Append(formName & " execform" & vbCrLf)
         .Append("grestore" & vbCrLf)
      End With

      Me.mStream.Write(sb.ToString)

   End Sub

   ''' <summary>
   ''' Writes a raw line of code into the PS code. Use this method with caution
   ''' if you are not adept with PS code.
   ''' </summary>
   ''' <param name="psCode">The line of reverse polish code that you want to write directly
   ''' to the PostScript file.</param>
   ''' <remarks></remarks>
   Public Sub WriteRaw(ByVal psCode As String)
      ' The text is written verbatim with a line end. It bypasses CleanString, so parentheses
      ' and backslashes are taken as PostScript syntax.
      If mDocInProgress = False Then
         Throw New NotSupportedException("WriteRaw operations can only be carried out after calling StartDoc().")
      End If
      mStream.WriteLine(psCode)
   End Sub

   ''' <summary>
   ''' Writes a new paragraph of text to the PS code. PostScript takes care of word wrap. The word wrap width
   ''' is calculated using the font in use by the paragraph of text.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <param name="lineLen">The width of the lines that will be wrapped.</param>
   ''' <param name="lineHeight">The line height between each carriage return. The line
   ''' height is calculated as the baseline to baseline of any two lines of type. The line height
   ''' does not consider the actual letter sizes.</param>
   ''' <param name="commonFontName">The common name of the font face to be used expressed as a string.
   ''' The selected font becomes the activefont until another font is selected.</param>
   ''' <param name="fontSz">The Font point size to use when selecting the above font face.</param>
   ''' <remarks></remarks>
   Public Sub WriteParagraph(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal lineLen As Single, ByVal lineHeight As Single, ByVal commonFontName As String, ByVal fontSz As Single)
      ' The text is cleaned first, so parentheses and backslashes are escaped before the words
      ' are split.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      sb.Append(Me.CleanString(str))

      'Reformat the string to add a new line to every 20 words
      With sb
         Dim cnt As Integer = 0
         ' Splitting on single spaces turns runs of spaces into empty words. Those still count
         ' toward the 20-word grouping and keep their spaces in the output.
         Dim wordarr() As String = Split(sb.ToString, " ", -1, CompareMethod.Text)
         sb.Remove(0, .Length)

         'Now add a carraige return on every 20 words to prevent a runaway
         'string to the printer.
         Dim i As Integer
         For i = 0 To wordarr.GetUpperBound(0)
            cnt += 1
            ' After every 20th word, a backslash and a line break are written. Inside a
            ' PostScript string, a backslash before a newline is a line continuation, so the
            ' string itself has no break but the file line stays short. A 45-word text gets
            ' continuations after words 20 and 40.
            If cnt = 20 Then
               sb.Append(wordarr(i) & " \" & vbCrLf)
               cnt = 0
            Else
               sb.Append(wordarr(i) & " ")
            End If
         Next
      End With

      Dim pSb As New StringBuilder
      With pSb
         .Append("gsave ")
         ' GetFontName throws for an undefined common name, and nothing has been written by
         ' that point.
         .Append(GetFontName(commonFontName) & " " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
         .Append("/yline " & yPos.ToString(CultureInfo.InvariantCulture) & " def ")
         .Append("(" & sb.ToString & ")" & vbCrLf)
         ' The procedure passed to BreakIntoLines shows each fitted line at xPos and yline,
         ' then lowers yline by lineHeight. With yPos 700 and lineHeight 14, the lines land at
         ' 700, 686, 672 and so on.
         .Append(lineLen.ToString(CultureInfo.InvariantCulture) & " { " & xPos.ToString(CultureInfo.InvariantCulture) & " yline moveto show /yline yline " & lineHeight.ToString(CultureInfo.InvariantCulture) & " sub def}" & vbCrLf)
         .Append("BreakIntoLines grestore")
      End With
      mStream.WriteLine(pSb.ToString)

   End Sub

   ''' <summary>
   ''' Writes the contents of a string to the PS file at X and Y indicies using the current font in use.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <remarks>The current font in use is whatever font was used in the last string written or set via the
   ''' SelectFont methods.
   ''' </remarks>
   Public Sub WriteString(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String)
      ' No font is selected here. The text uses whatever font was last set on the page, and a
      ' page with no font selected yet has no font for show to use.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("(")
         .Append(Me.CleanString([str]))
         .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & " S")
      End With
      ' The limit is tested against the whole command, including the parentheses, coordinates
      ' and operator. The cleaned text may therefore be somewhat shorter than 65,533
      ' characters, and escaping can make it longer.
      If sb.ToString.Length < 65533 Then
         mStream.WriteLine(sb.ToString)
      Else
         Throw New ArgumentOutOfRangeException("str", "There is a maximum limit of 65,535 characters in a single string. Minus 2 for the carraige return and line feed leaves 65,533 characters in a single string.")
      End If
   End Sub

   ''' <summary>
   ''' Writes a string to the PS code centered on any X and Y index.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <param name="fontSz">The Font point size to use when selecting the above font face.</param>
   ''' <param name="commonFontName">The common name of the font face to be used expressed as a string.
   ''' The selected font becomes the activefont until another font is selected.</param>
   ''' <remarks></remarks>
   Public Function WriteStringCN(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal fontSz As Single, ByVal commonFontName As String) As Boolean
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         ' selectfont comes before the string, so this font stays current for later WriteString
         ' calls that use the current font.
         .Append(GetFontName(commonFontName) & " " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
         .Append("(")
         .Append(Me.CleanString([str]))
         .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & "  CS")
      End With
      If sb.ToString.Length < 65533 Then
         mStream.WriteLine(sb.ToString)
      Else
         Throw New ArgumentOutOfRangeException("str", "There is a maximum limit of 65,535 characters in a single string. Minus 2 for the carraige return and line feed leaves 65,533 characters in a single string.")
      End If

      ' The function always returns True when it returns at all. Failures surface only as
      ' exceptions.
      Return True
   End Function

   ''' <summary>
   ''' Writes a string to the PS code centered on any X and Y index using a specific font face.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <param name="fontSz">The Font point size to use when selecting the above font face.</param>
   ''' <param name="commonFontName">The common name of the font face to be used expressed as a string.
   ''' The selected font becomes the activefont until another font is selected.</param>
   ''' <remarks></remarks>
   Public Sub WriteStringRJ(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal fontSz As Single, ByVal commonFontName As String)
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      With mStream
         ' An empty font name makes the call write nothing and raise no error. An unknown
         ' non-empty name makes GetFontName throw.
         If Not commonFontName = "" Then
            .WriteLine(GetFontName(commonFontName) & " " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont " & "(" & CleanString([str]) & ")" & " " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & " RS")
         End If
      End With
   End Sub

   ''' <summary>
   ''' Writes a string to the PS code using a transformation matrix.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <param name="matrix">The matrix object that defined how the string is transformed.</param>
   ''' <param name="commonFontName">The common name of the font face to be used expressed as a string.
   ''' The selected font becomes the activefont until another font is selected.</param>
   ''' <remarks></remarks>
   Public Sub WriteString(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal matrix As TMatrix, ByVal commonFontName As String)
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("(")
         .Append(Me.CleanString([str]))
         ' The matrix's PostScript text is passed where SF expects a size. selectfont accepts a
         ' matrix there, which allows scaled, slanted or rotated text.
         .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & " " & GetFontName(commonFontName) & " " & matrix.GetMatrix & " SF")
      End With
      If sb.ToString.Length < 65533 Then
         mStream.WriteLine(sb.ToString)
      Else
         Throw New ArgumentOutOfRangeException("str", "There is a maximum limit of 65,535 characters in a single string. Minus 2 for the carraige return and line feed leaves 65,533 characters in a single string.")
      End If
   End Sub

   ''' <summary>
   ''' Writes a string to the PS file at positive X and Y indicies using the current font in use.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <param name="fontSz">The font point size to use when writing the string.</param>
   ''' <param name="commonFontName">The common name of the font face to be used expressed as a string.
   ''' The selected font becomes the activefont until another font is selected.</param>
   ''' <remarks></remarks>
   Public Sub WriteString(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal fontSz As Single, ByVal commonFontName As String)
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("(")
         .Append(Me.CleanString([str]))
         ' The font is selected inside SF, so it also stays current after this line.
         .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & " " & GetFontName(commonFontName) & " " & fontSz.ToString(CultureInfo.InvariantCulture) & " SF")
      End With
      If sb.ToString.Length < 65533 Then
         mStream.WriteLine(sb.ToString)
      Else
         Throw New ArgumentOutOfRangeException("str", "There is a maximum limit of 65,535 characters in a single string. Minus 2 for the carraige return and line feed leaves 65,533 characters in a single string.")
      End If
   End Sub

   ''' <summary>
   ''' Writes an underlined string 
   ''' </summary>
   ''' <param name="xPos"></param>
   ''' <param name="yPos"></param>
   ''' <param name="str"></param>
   ''' <param name="fontSz"></param>
   ''' <param name="commonFontName"></param>
   ''' <remarks></remarks>
   Public Sub WriteStringUL(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal fontSz As Single, ByVal commonFontName As String)
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         ' The font is selected first, then SU shows the text and draws the underline one unit
         ' below the baseline across the text's width.
         .Append(GetFontName(commonFontName) & " " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
         .Append("(")
         .Append(Me.CleanString([str]))
         .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & " SU")
      End With
      If sb.ToString.Length < 65533 Then
         mStream.WriteLine(sb.ToString)
      Else
         Throw New ArgumentOutOfRangeException("str", "There is a maximum limit of 65,535 characters in a single string. Minus 2 for the carraige return and line feed leaves 65,533 characters in a single string.")
      End If
   End Sub

   ''' <summary>
   ''' Writes a string using a pre-adjusted character and word spaces. The purpose of this is so you can issue a
   ''' string and stretch it within a line of text.
   ''' </summary>
   ''' <param name="xPos">The page X position.</param>
   ''' <param name="yPos">The page Y position.</param>
   ''' <param name="str">The string to be written.</param>
   ''' <param name="fontSz">The font point size to use when writing the string.</param>
   ''' <param name="commonFontName">The common name of the font face to be used expressed as a string.
   ''' The selected font becomes the activefont until another font is selected.</param>
   ''' <param name="addXSpacing">The character spacing adjustment.</param>
   ''' <param name="addYSpacing">The Word spacing adjustment.</param>
   ''' <remarks></remarks>
   Public Sub WriteString(ByVal xPos As Single, ByVal yPos As Single, ByVal [str] As String, ByVal fontSz As Single, ByVal commonFontName As String, ByVal addXSpacing As Single, Optional ByVal addYSpacing As Single = 0)
      If mDocInProgress = False Then
         Throw New NotSupportedException("Write operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append(addXSpacing.ToString(CultureInfo.InvariantCulture))
         .Append(" ")
         .Append(addYSpacing.ToString(CultureInfo.InvariantCulture))
         .Append(" (")
         .Append(Me.CleanString([str]))
         ' SFAJ ends in ashow, which adds addXSpacing to every glyph's horizontal advance and
         ' addYSpacing to every glyph's vertical advance. It applies to each character, not
         ' only to spaces.
         .Append(") " & xPos.ToString(CultureInfo.InvariantCulture) & " " & yPos.ToString(CultureInfo.InvariantCulture) & " " & GetFontName(commonFontName) & " " & fontSz.ToString(CultureInfo.InvariantCulture) & " SFAJ")
      End With
      If sb.ToString.Length < 65533 Then
         mStream.WriteLine(sb.ToString)
      Else
         Throw New ArgumentOutOfRangeException("str", "There is a maximum limit of 65,535 characters in a single string. Minus 2 for the carraige return and line feed leaves 65,533 characters in a single string.")
      End If
   End Sub

   ''' <summary>
   ''' Adds a comment line to the current document.
   ''' </summary>
   ''' <remarks>Comments are continued on a new line using the %+ separator.</remarks>
   Public Sub WriteCommentLine(ByVal strComment As String)
      ' Writes nothing while the stream is Nothing, so calls before StartDoc are silently
      ' dropped. Each call becomes one line starting with a percent sign.
      If mStream Is Nothing Then Exit Sub
      With mStream
         .WriteLine("%" & strComment)
      End With
   End Sub

   ''' <summary>
   ''' Draws a pie chart to the next available page in a document.
   ''' </summary>
   ''' <param name="center">This is the lower left center of the pie chart.</param>
   ''' <param name="slices">An array of pie chart slices defined with the PieChartSlice
   ''' definition.</param>
   ''' <param name="chartRadius">Is the radius of the pie chart.</param>
   ''' <param name="suppressZeroPercentSlices">An option that lets you suppress any slice that
   ''' equals zero percent value.</param>
   ''' <remarks></remarks>
   Public Sub DrawPieChart(ByVal center As PointS, ByVal slices() As PieChartSlice, ByVal chartRadius As Single, Optional ByVal suppressZeroPercentSlices As Boolean = False)
      ' A chart requires both StartDoc and a prior DefinePieChart, because the procedures it
      ' calls exist only if the definition reached the prolog.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Draw operations can only be carried out after calling StartDoc().")
      End If

      If mPieChartDefined = False Then
         Throw New NotSupportedException("Piecharts must be defined prior to calling StartDoc()")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("%Drawing pie chart" & vbCrLf)
         ' These three values are the first arguments of the DrawPieChart procedure: title
         ' string, title size and label size.
         .Append("(" & CleanString(mPieChartDefinition.Title) & ") " & mPieChartDefinition.TitleFontSz.ToString & " " & mPieChartDefinition.LabelFontSz.ToString & vbCrLf)
         .Append("[ ")

         ' With suppression on, only slices above zero are written, which also drops negative
         ' values. Without it, zero slices are kept and produce a label and a tick at their
         ' angle.
         If suppressZeroPercentSlices = True Then
            For Each pcs As PieChartSlice In slices
               If pcs.Percentage > 0 Then
                  .Append("[(" & CleanString(pcs.Label) & ") " & (pcs.Percentage / 100).ToString(CultureInfo.InvariantCulture) & " ]" & vbCrLf)
               End If
            Next
         Else
            For Each pcs As PieChartSlice In slices
               .Append("[(" & CleanString(pcs.Label) & ") " & (pcs.Percentage / 100).ToString(CultureInfo.InvariantCulture) & " ]" & vbCrLf)
            Next
         End If

         ' The line ends with the centre and radius and calls the prolog procedure. Percentages
         ' are not checked against 100, and wedges follow each other from 0 degrees. Slices
         ' totalling 80 therefore leave a 72 degree gap.
         .Append("] " & center.X.ToString(CultureInfo.InvariantCulture) & " " & center.Y.ToString(CultureInfo.InvariantCulture) & " " & chartRadius.ToString(CultureInfo.InvariantCulture) & " DrawPieChart" & vbCrLf)
      End With

      Me.mStream.Write(sb.ToString)

   End Sub

   ''' <summary>
   ''' Draws a circle centered on a specific page index.
   ''' </summary>
   ''' <param name="center">The center point to draw the circle.</param>
   ''' <param name="lineWidth">The line width to draw the outline of the circle.</param>
   ''' <param name="radius">The distance from the center of the circle to the outer rim.</param>
   ''' <param name="lineInkColor">The outline ink color of the circle.</param>
   ''' <remarks></remarks>
   Public Sub DrawCircle(ByVal center As PointS, ByVal lineWidth As Single, ByVal radius As Single, ByVal lineInkColor As PSColor)
      ' Colour code may span several lines. Line breaks are replaced by spaces, so the whole
      ' circle is written as one output line.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave ")
         ' The line colour is checked while the text is being built. Because the stream write
         ' happens only at the end, a throw here leaves nothing in the file.
         If Not lineInkColor Is Nothing Then
            .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         Else
            Throw New ArgumentNullException("lineInkColor")
         End If

         .Append("newpath ")

         'Setup line width.
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")

         'setup circle
         .Append(center.X.ToString(CultureInfo.InvariantCulture) & " " & center.Y.ToString(CultureInfo.InvariantCulture) & " " & radius.ToString(CultureInfo.InvariantCulture) & " 0 360 arc ")
         .Append("stroke ")
         .Append("grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With

   End Sub

   ''' <summary>
   ''' Draws a circle centered on a specific page index.
   ''' </summary>
   ''' <param name="center">The center point to draw the circle.</param>
   ''' <param name="lineWidth">The line width to draw the outline of the circle.</param>
   ''' <param name="radius">The distance from the center of the circle to the outer rim.</param>
   ''' <param name="lineInkColor">The outline ink color of the circle.</param>
   ''' <param name="fillInkColor">The fill ink color of the area within the circle.</param>
   ''' <remarks></remarks>
   Public Sub DrawCircle(ByVal center As PointS, ByVal lineWidth As Single, ByVal radius As Single, ByVal lineInkColor As PSColor, ByVal fillInkColor As PSColor)
      ' Same as the outline-only circle, with a fill added before the stroke.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave ")
         If Not lineInkColor Is Nothing Then
            .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         Else
            Throw New ArgumentNullException("lineInkColor")
         End If

         .Append("newpath ")

         'Setup line width.
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")

         'setup circle
         .Append(center.X.ToString(CultureInfo.InvariantCulture) & " " & center.Y.ToString(CultureInfo.InvariantCulture) & " " & radius.ToString(CultureInfo.InvariantCulture) & " 0 360 arc ")
         ' Filling inside gsave and grestore keeps the path for the stroke and restores the
         ' line colour. The fill therefore never hides the outline.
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
      With Me.mStream
         .WriteLine(sb.ToString)
      End With

   End Sub

   ''' <summary>
   ''' Draws a simple square rectangle using a line contrain to define the lines that make it and no fill.
   ''' </summary>
   ''' <param name="startPoint">The lower left start point.</param>
   ''' <param name="width">The width of the rectangle.</param>
   ''' <param name="height">The height of the rectangle.</param>
   ''' <param name="lineWidth">The line width to draw the outline of the rectangle.</param>
   ''' <param name="join">The line join to be used in the rectangle corners.</param>
   ''' <param name="miterLimit">The miterlimit when joining the rectangle lines together to form
   ''' square corners.</param>
   ''' <param name="lineInkColor">The ink color to draw the line that outlines the rectangle.</param>
   ''' <remarks></remarks>
   Public Sub DrawRectangle(ByVal startPoint As PointS, ByVal width As Single, ByVal height As Single, ByVal lineWidth As Single, ByVal join As LineJoin, ByVal miterLimit As Single, ByVal lineInkColor As PSColor)
      ' The outline is drawn in the line colour, with its width, join and miter limit set
      ' inside gsave, so none of these leak to later drawing.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave ")
         If Not lineInkColor Is Nothing Then
            .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         Else
            Throw New ArgumentNullException("lineInkColor")
         End If
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
         Select Case join
            Case LineJoin.Miter
               .Append("0 setlinejoin ")
            Case LineJoin.Round
               .Append("1 setlinejoin ")
            Case LineJoin.Bevel
               .Append("2 setlinejoin ")
         End Select
         .Append(miterLimit.ToString(CultureInfo.InvariantCulture) & " setmiterlimit ")
         .Append("newpath ")
         ' The path starts at the lower-left corner and runs right, up and back left. closepath
         ' adds the left edge. With start 100, 200, width 50 and height 30, the corners are
         ' 100,200, 150,200, 150,230 and 100,230.
         .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & " moveto ")
         .Append(width.ToString(CultureInfo.InvariantCulture) & " 0 rlineto ")
         .Append("0 " & height.ToString(CultureInfo.InvariantCulture) & " rlineto ")
         .Append(width.ToString(CultureInfo.InvariantCulture) & " neg 0 rlineto ")
         .Append("closepath ")
         .Append("stroke ")
         .Append("grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With

   End Sub

   ''' <summary>
   ''' Draws a simple square rectangle using a line contrain to define the lines that make it and bothe a fill
   ''' and line ink.
   ''' </summary>
   ''' <param name="startPoint">The lower left start point.</param>
   ''' <param name="width">The width of the rectangle.</param>
   ''' <param name="height">The height of the rectangle.</param>
   ''' <param name="lineWidth">The line width to draw the outline of the rectangle.</param>
   ''' <param name="join">The line join to be used in the rectangle corners.</param>
   ''' <param name="miterLimit">The miterlimit when joining the rectangle lines together to form
   ''' square corners.</param>
   ''' <param name="lineInkColor">The ink color to draw the line that outlines the rectangle.</param>
   ''' <param name="fillInkColor">The ink color of the area within the rectangle.</param>
   ''' <remarks></remarks>
   Public Sub DrawRectangle(ByVal startPoint As PointS, ByVal width As Single, ByVal height As Single, ByVal lineWidth As Single, ByVal join As LineJoin, ByVal miterLimit As Single, ByVal lineInkColor As PSColor, ByVal fillInkColor As PSColor)
      ' Same as the outline rectangle, with a fill added before the stroke.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave ")
         If Not lineInkColor Is Nothing Then
            .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         Else
            Throw New ArgumentNullException("lineInkColor")
         End If
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
         Select Case join
            Case LineJoin.Miter
               .Append("0 setlinejoin ")
            Case LineJoin.Round
               .Append("1 setlinejoin ")
            Case LineJoin.Bevel
               .Append("2 setlinejoin ")
         End Select
         .Append(miterLimit.ToString(CultureInfo.InvariantCulture) & " setmiterlimit ")
         .Append("newpath ")
         .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & " moveto ")
         .Append(width.ToString(CultureInfo.InvariantCulture) & " 0 rlineto ")
         .Append("0 " & height.ToString(CultureInfo.InvariantCulture) & " rlineto ")
         .Append(width.ToString(CultureInfo.InvariantCulture) & " neg 0 rlineto ")
         .Append("closepath ")
         ' The fill is painted inside gsave and grestore before the stroke, so the path
         ' survives and the outline is drawn on top of the fill.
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
      With Me.mStream
         .WriteLine(sb.ToString)
      End With

   End Sub

   ''' <summary>
   ''' Draws a rounded rectangle or box using line and fill color.
   ''' </summary>
   ''' <param name="startPoint">The center starting point of the rectangle.</param>
   ''' <param name="width">The width of the rectangle.</param>
   ''' <param name="height">The height of the rectangle.</param>
   ''' <param name="lineWidth">The width of the rectangle border.</param>
   ''' <param name="cornerRadius">The arc or corner radius.</param>
   ''' <param name="lineInkColor">The color of the border.</param>
   ''' <param name="fillInkColor">The color of the area within the border.</param>
   ''' <remarks></remarks>
   Public Sub DrawRdRectangle(ByVal startPoint As PointS, ByVal width As Single, ByVal height As Single, ByVal lineWidth As Single, ByVal cornerRadius As Single, ByVal lineInkColor As PSColor, ByVal fillInkColor As PSColor)
      ' Both colours are checked before anything is built, so a Nothing argument never leaves
      ' partial output.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      If lineInkColor Is Nothing Then
         Throw New ArgumentNullException("lineInkColor")
      End If

      If fillInkColor Is Nothing Then
         Throw New ArgumentNullException("fillInkColor")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave ")
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
         .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         ' roundbox translates to startPoint before building the path, so startPoint is the
         ' lower-left corner of the box. The outer gsave and grestore undo that translation.
         ' For example, width 100 and height 40 give a path that starts and ends at 50,0
         ' relative to startPoint.
         .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & " " & width.ToString(CultureInfo.InvariantCulture) & " " & height.ToString(CultureInfo.InvariantCulture) & " " & cornerRadius.ToString(CultureInfo.InvariantCulture) & " roundbox ")
         .Append("gsave ")
         .Append(fillInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         .Append("fill ")
         .Append("grestore ")
         .Append("stroke grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Draws a rounded rectangle or box using only line color.
   ''' </summary>
   ''' <param name="startPoint">The center starting point of the rectangle.</param>
   ''' <param name="width">The width of the rectangle.</param>
   ''' <param name="height">The height of the rectangle.</param>
   ''' <param name="lineWidth">The width of the rectangle border.</param>
   ''' <param name="cornerRadius">The arc or corner radius.</param>
   ''' <param name="lineInkColor">The color of the border.</param>
   ''' <remarks></remarks>
   Public Sub DrawRdRectangle(ByVal startPoint As PointS, ByVal width As Single, ByVal height As Single, ByVal lineWidth As Single, ByVal cornerRadius As Single, ByVal lineInkColor As PSColor)
      ' This is the outline-only variant, with the same corner placement as the filled version.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      If lineInkColor Is Nothing Then
         Throw New ArgumentNullException("lineInkColor")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave ")
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
         .Append(lineInkColor.GetPostScriptCode.Replace(vbCrLf, " "))
         .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & " " & width.ToString(CultureInfo.InvariantCulture) & " " & height.ToString(CultureInfo.InvariantCulture) & " " & cornerRadius.ToString(CultureInfo.InvariantCulture) & " roundbox ")
         .Append("stroke ")
         .Append("grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Draws a solid line to the page.
   ''' </summary>
   ''' <param name="startPoint">The starting point of the line.</param>
   ''' <param name="endPoint">The end point of the line.</param>
   ''' <param name="lineWidth">The line width.</param>
   ''' <param name="cap">The line cap to be used for both starting and ending line cap.</param>
   ''' <param name="lineInk">The ink color of the line.</param>
   ''' <remarks></remarks>
   Public Sub DrawSolidLine(ByVal startPoint As PointS, ByVal endPoint As PointS, ByVal lineWidth As Single, ByVal cap As LineCap, ByVal lineInk As PSColor)
      ' The line colour is checked while the text is being built. Nothing reaches the stream
      ' until the end, so a Nothing colour leaves no output.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave newpath ")
         If Not lineInk Is Nothing Then
            .Append(lineInk.GetPostScriptCode.Replace(vbCrLf, " "))
         Else
            Throw New ArgumentNullException("lineInk")
         End If
         Select Case cap
            Case LineCap.Butt
               .Append("0 setlinecap ")
            Case LineCap.Round
               .Append("1 setlinecap ")
            Case LineCap.ProjectingSquare
               .Append("2 setlinecap ")
         End Select
         ' The cap applies at both ends. Round and projecting caps extend the visible line by
         ' half the line width beyond each endpoint.
         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
         .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & " moveto ")
         .Append(endPoint.X.ToString(CultureInfo.InvariantCulture) & " " & endPoint.Y.ToString(CultureInfo.InvariantCulture) & " lineto ")
         .Append("stroke ")
         .Append("grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Draws a dashed line to the page.
   ''' </summary>
   ''' <param name="startPoint">The starting point of the line.</param>
   ''' <param name="endPoint">The end point of the line.</param>
   ''' <param name="lineWidth">The line width.</param>
   ''' <param name="lineInk">The ink color of the line.</param>
   ''' <param name="dashOn">The length of the visable portion of the dash given in units.</param>
   ''' <param name="dashOff">The length of the invisible part of the dash given in units.</param>
   ''' <param name="dashPhase">Represents the distance into the dash pattern at which to start the 
   ''' pattern as measured from the begnning of the dash-gap pattern.</param>
   ''' <remarks></remarks>
   Public Sub DrawDashedLine(ByVal startPoint As PointS, ByVal endPoint As PointS, ByVal lineWidth As Single, ByVal lineInk As PSColor, ByVal dashOn As Single, ByVal dashOff As Single, ByVal dashPhase As Single)
      ' Zero values are rejected first, then negative ones, so a pattern with a zero length
      ' never reaches setdash.
      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      If dashOn = 0 Or dashOff = 0 Then
         Throw New ArgumentOutOfRangeException("dashOn and dashOff must be greater than 0 and non-negative.")
      End If

      If dashOn < 0 Or dashOff < 0 Or dashPhase < 0 Then
         Throw New ArgumentOutOfRangeException("dashOn, dashOff or dashPhase cannot not be negative numbers.")
      End If

      Dim sb As New System.Text.StringBuilder
      With sb
         .Append("gsave newpath ")
         If Not lineInk Is Nothing Then
            .Append(lineInk.GetPostScriptCode.Replace(vbCrLf, " "))
         Else
            Throw New ArgumentNullException("lineInk")
         End If
         ' With equal on and off lengths, a one-element array is enough, because PostScript
         ' reuses it for the gap. For example, 5 and 5 produce [5] 0 setdash.
         If dashOn = dashOff Then
            .Append("[" & dashOn.ToString(CultureInfo.InvariantCulture) & "] " & dashPhase.ToString(CultureInfo.InvariantCulture) & " setdash ")
         Else
            .Append("[" & dashOn.ToString(CultureInfo.InvariantCulture) & " " & dashOff.ToString(CultureInfo.InvariantCulture) & "] " & dashPhase.ToString(CultureInfo.InvariantCulture) & " setdash ")
         End If
         ' Butt caps are forced so each dash is exactly its on length. Other caps would
         ' lengthen every dash.
         .Append("0 setlinecap ")

         .Append(lineWidth.ToString(CultureInfo.InvariantCulture) & " setlinewidth ")
         .Append(startPoint.X.ToString(CultureInfo.InvariantCulture) & " " & startPoint.Y.ToString(CultureInfo.InvariantCulture) & " moveto ")
         .Append(endPoint.X.ToString(CultureInfo.InvariantCulture) & " " & endPoint.Y.ToString(CultureInfo.InvariantCulture) & " lineto ")
         .Append("stroke grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Draws the PostNet bar code in the application using USPS extended zip code specifications. For true outputs
   ''' rather than low quality printouts the font used for this method must be embedded in the documents using the
   ''' DefineEmbededFont() method.
   ''' </summary>
   ''' <param name="location">The X and Y of the lower left location point.</param>
   ''' <param name="fontSz">The font size to be selected when writing out the bar code. A font size of 24 is
   ''' usually standard.</param>
   ''' <param name="value">The numeric value 12 digits in length of the PostNet bar codes value.</param>
   ''' <remarks>For true bar code images the font used to render the bar code must be embeded into the document.
   ''' See Me.
   ''' </remarks>
   Public Sub WritePostNetBarCode(ByVal location As PointS, ByVal fontSz As Single, ByVal [value] As String)
      ' The value is trimmed before both the numeric check and the twelve-character length
      ' check. Surrounding spaces are accepted, but the trimmed text must be exactly 12
      ' characters long.
      If mDocInProgress = False Then
         Throw New NotSupportedException("WritePostNetBarCode() can only be carried out after calling StartDoc().")
      End If

      If IsNumeric(Trim([value])) = False Then
         Throw New ArgumentException("value must be 12 numeric characters.")
      End If

      If Len(Trim([value])) <> 12 Then
         Throw New ArgumentException("value must be 12 numeric characters.")
      End If

      Dim sb As New StringBuilder
      With sb
         .Append("gsave ")
         ' Selects the bar code font that EmbedResourceFonts writes into every document's
         ' prolog.
         .Append("/USPSBarCode " & fontSz.ToString(CultureInfo.InvariantCulture) & " selectfont ")
         ' The trimmed digits are wrapped in slash characters inside the PostScript string.
         ' They are shown with the S procedure at the given location.
         .Append("(/" & Trim([value]) & "/) " & location.X.ToString(CultureInfo.InvariantCulture) & " " & location.Y.ToString(CultureInfo.InvariantCulture) & " S ")
         .Append("grestore")
      End With
      With Me.mStream
         .WriteLine(sb.ToString)
      End With
   End Sub

   ''' <summary>
   ''' Changes the current ink color.
   ''' </summary>
   ''' <param name="newInk">The new ink color object that contains the next color information.</param>
   ''' <remarks>This method of changing a line or area ink color should be used when you have to change only one color and you don't want that
   ''' color change to apply to any subsequent draw calls unless they are told to do so. You should handle changing an ink color in the underlying
   ''' PostScript code as you would any other operation such as wrapping the change using a gsave and grestore call. For instances, if you wanted to change the ink color to red
   ''' in a standard rectangle you would use this code below
   ''' <para> gsave % store the current ink color </para>
   ''' </remarks>
   Public Sub ChangeInk(ByVal newInk As PSColor)
      ' The colour code is written bare, without gsave, so it stays in effect until a grestore
      ' or restore. The page restore written by EndPage is one such point.
      If newInk Is Nothing Then
         Throw New ArgumentNullException("newInk")
      End If

      If mDocInProgress = False Then
         Throw New NotSupportedException("Drawing operations can only be carried out after calling StartDoc().")
      End If

      mStream.WriteLine(newInk.GetPostScriptCode)
   End Sub

   ''' <summary>
   ''' Lets you clean an outgoing string of special characters that can have ill effects when used
   ''' in postscript programming code.
   ''' </summary>
   ''' <param name="str">The string to be cleaned.</param>
   ''' <remarks></remarks>
   Public Function CleanString(ByVal [str] As String) As String
      ' Backslashes must be doubled before the parentheses are escaped. Otherwise the
      ' backslashes just added would be doubled too. For example, a(b)\c becomes a(b)\\c and
      ' then a\(b\)\\c. Nothing becomes an empty string, and carriage returns, line feeds, tabs
      ' and form feeds are removed.
      If [str] Is Nothing Then [str] = ""
      If [str].IndexOf("\") > -1 Then [str] = Replace([str], "\", "\\")
      If [str].IndexOf("(") > -1 Then [str] = Replace([str], "(", "\(")
      If [str].IndexOf(")") > -1 Then [str] = Replace([str], ")", "\)")
      If [str].IndexOf(vbCr) > -1 Then [str] = Replace([str], vbCr, "")
      If [str].IndexOf(vbLf) > -1 Then [str] = Replace([str], vbLf, "")
      If [str].IndexOf(Chr(9)) > -1 Then [str] = Replace([str], Chr(9), "")
      If [str].IndexOf(Chr(12)) > -1 Then [str] = Replace([str], Chr(12), "")
      ' PostScript ignores a backslash before a character it does not know as an escape. The
      ' printed text therefore still shows the percent sign.
      If [str].IndexOf("%") > -1 Then [str] = Replace([str], "%", "\%")
      Return [str]
   End Function

   ''' <summary>
   ''' Allows you to manually specify the Print Job Language control and header
   ''' instructions.
   ''' </summary>
   ''' <param name="pjlLinesArray">An array of string lines containing the PJL
   ''' specific instructions to be added.</param>
   ''' <remarks>This must be done prior to calling StartDoc in order for these lines
   ''' to prepend the beginning of the output file. See Me.StartDoc() for more details.
   ''' The default PJL codes are:
   ''' <para><code>"" &amp; Chr(27) &amp; "%-12345X@PJL JOB NAME=""PSWriteNetLib""", _</code></para>
   ''' <para><code>"@PJL COMMENT DSSC JOB NAME=""PSWriteNetLib""", _</code></para>
   ''' <para><code>"@PJL ENTER LANGUAGE = POSTSCRIPT"}</code></para>
   ''' </remarks>
   Public Sub AddPrintJobLanguageInstructions(ByVal pjlLinesArray() As String)
      ' Replaces the default header lines. StartDoc sets mIsPJLJob from its own argument, so
      ' these lines are written only if StartDoc is also called with usePJLInstructions True.
      If mDocInProgress = False Then
         With Me
            .mPJLLines = pjlLinesArray
            .mIsPJLJob = True
         End With
      Else
         Throw New NotSupportedException("You must add the Print Job Language instructions prior to calling StartDoc().")
      End If
   End Sub

   ''' <summary>
   ''' Writes a free trial version watermark.
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub WriteTrialWaterMark()
      ' Does nothing outside a document in progress. Otherwise it writes five light-gray lines,
      ' each a randomly chosen watermark string placed at a random point no closer than 10
      ' points to the left and bottom edges.
      If mDocInProgress = False Then Exit Sub

      Dim wmStr() As String = {"PSWrite Trial Version", "Contoso Software", "Faster Development",
                               "Try DirectPrint", "Better Tools", "www.contoso-software.example"}

      Dim rVal As Random
      Dim i As Integer

      Randomize()
      rVal = New Random(Rnd())

      With mStream
         .WriteLine("gsave")
         .WriteLine("/Helvetica-Bold 30 selectfont")
         .WriteLine("0.95 GR")

         For i = 0 To 4
            .WriteLine("(" & wmStr(rVal.Next(0, 5)) & ") " & rVal.Next(10, mPageWidth) & " " & rVal.Next(10, mPageHeight) & " S")
         Next

         .WriteLine("grestore")
      End With

   End Sub

   'Font face names used when creating the PS file.
   Friend Function GetFontName(ByVal commonName As String) As String

      ' Embedded fonts are searched before common fonts, and the first match wins. The official
      ' name comes back with a leading slash as a PostScript literal name, ready for
      ' selectfont. An undefined name throws NotSupportedException.
      Dim efD As FontDef
      For Each efD In mEmbeddedFonts
         If efD.CommonName = commonName Then
            Return "/" & efD.OfficialName
         End If
      Next

      Dim fD As FontDef
      For Each fD In mCommonFonts
         If fD.CommonName = commonName Then
            Return "/" & fD.OfficialName
         End If
      Next
      Throw New NotSupportedException("Cannot locate a common font name in the font definitions. Font " & commonName & " has not been defined.")
   End Function

   Private Sub EmbedPFAFiles()
      ' Returns without writing if the stream does not exist yet. All font resources are
      ' collected in one builder and written together, so a missing file throws before any of
      ' them reach the output.
      If mStream Is Nothing Then Exit Sub

      Dim sb As New System.Text.StringBuilder
      Dim oPFAFile As StreamReader
      Dim line As String = ""
      Dim fd As FontDef

      For Each fd In mEmbeddedFonts
         ' A non-empty path means the font comes from a file, and the file is checked again
         ' here. Otherwise the stored PFA text is used. An entry with neither is skipped.
         If fd.PFAFilePath <> "" Then
            If File.Exists(fd.PFAFilePath) Then
               oPFAFile = New StreamReader(fd.PFAFilePath)
               sb.Append("%%BeginResource: font " & fd.OfficialName & vbCrLf)

               Do
                  'Read the file line by line.
                  line = oPFAFile.ReadLine()
                  'comment lines must be skipped since only the first two lines in our PFA file 
                  'should contain the font name.
                  If line IsNot Nothing AndAlso Left(line, 1) <> "%" Then
                     ' Lines starting with a percent sign are dropped from file-based fonts.
                     ' Every other line is copied with a CRLF ending.
                     sb.Append(line & vbCrLf)
                  End If
               Loop While Not line Is Nothing
               sb.Append("%%EndResource" & vbCrLf)
               oPFAFile.Close()
            Else
               Throw New FileNotFoundException("PFA file cannot be found.", fd.PFAFilePath)
            End If
         Else
            'we have raw PFA file code so write that.
            If Not fd.PFAContents = "" Then
               ' Raw PFA text is written verbatim, comment lines included, unlike fonts read
               ' from a file.
               With sb
                  .Append("%%BeginResource: font " & fd.OfficialName & vbCrLf)
                  .Append(fd.PFAContents & vbCrLf)
                  .Append("%%EndResource" & vbCrLf)
               End With
            End If

         End If
      Next
      With mStream
         ' This writes the font resources after the barcode font and before the image data
         ' procs and forms in the prolog.
         .Write(sb.ToString)
      End With
   End Sub

End Class
