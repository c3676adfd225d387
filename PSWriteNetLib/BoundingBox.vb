Imports System

''' <summary>
''' Represents a Bounding Box for drawing PostScript objects
''' </summary>
<Serializable()> _
    Public Class BoundingBox

    ''' <summary>
    ''' Describes a rectangle by origin, width and height, and renders it as a bracketed array of
    ''' four numbers. Values cannot change after construction except through the shared origin. The
    ''' constructor always overwrites the 10 by 10 size, so only the 0, 0 origin default can
    ''' survive, when Nothing is passed.
    ''' </summary>
    Private mOrigin As New PointS(0.0, 0.0)
    Private mHeight As Single = 10.0
    Private mWidth As Single = 10.0

    ''' <summary>
    ''' Creates a new BoundingBox with Origin, Height and Width values
    ''' </summary>
    ''' <param name="origin">Point with X-Y coordinates</param>
    ''' <param name="height">Height of Bounding Box</param>
    ''' <param name="width">Width of Bounding Box</param>
    Public Sub New(ByVal origin As PointS, ByVal height As Single, ByVal width As Single)
        With Me
            ' PointS is a class, so the box keeps a reference to the caller's point; later changes
            ' to that point's X or Y move this box's origin too.
            If Not origin Is Nothing Then .mOrigin = origin
            .mHeight = height
            .mWidth = width
        End With
    End Sub

    ''' <summary>
    ''' Gets the origin of the Bounding Box
    ''' </summary>
    Public ReadOnly Property Origin() As PointS
        Get
            Return mOrigin
        End Get

    End Property

    ''' <summary>
    ''' Gets the Width for the Bounding Box
    ''' </summary>
    Public ReadOnly Property Width() As Single
        Get
            Return mWidth

        End Get

    End Property

    ''' <summary>
    ''' Gets the Height for the Bounding Box
    ''' </summary>
    Public ReadOnly Property Height() As Single
        Get
            Return mHeight
        End Get
    End Property

    ''' <summary>
    ''' Writes origin X and Y, then width, then height. For example, origin 10, 20 with height 100
    ''' and width 50 gives "[10 20 50 100]"; width comes before height here, the reverse of the
    ''' constructor's parameter order.
    ''' </summary>
    Protected Friend Function GetBoundingBox() As String

        ' Construct string which describes bounding box
        Return "[" & mOrigin.X.ToString(CultureInfo.InvariantCulture) & " " & mOrigin.Y.ToString(CultureInfo.InvariantCulture) & " " & mWidth.ToString(CultureInfo.InvariantCulture) & " " & mHeight.ToString(CultureInfo.InvariantCulture) & "]"


    End Function


End Class
