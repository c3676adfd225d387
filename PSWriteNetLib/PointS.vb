Imports System

''' <summary>
''' Represents a One X-Y Coordinates
''' </summary>
<Serializable()> _
    Public NotInheritable Class PointS

    ''' <summary>
    ''' Holds a mutable X-Y pair of Singles, starting at 0, 0, and converts it either to a
    ''' System.Drawing.PointF or to a space-separated text pair.
    ''' </summary>
    Private mXloc As Single = 0.0
    Private mYloc As Single = 0.0

#Region "Constructors"

    Public Sub New()

    End Sub

    Public Sub New(ByVal x As Single, ByVal y As Single)
        With Me
            .mXloc = x
            .mYloc = y
        End With
    End Sub

#End Region

    Public Property X() As Single
        Get
            Return mXloc
        End Get
        Set(ByVal Value As Single)
            mXloc = Value
        End Set
    End Property

    Public Property Y() As Single
        Get
            Return mYloc
        End Get
        Set(ByVal Value As Single)
            mYloc = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the origin counts as empty, so a point deliberately placed at 0, 0 also reports True;
    ''' -0.0 compares equal to 0.0 and counts as zero too.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        If mXloc <> 0.0 Or mYloc <> 0.0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ToPointF() As System.Drawing.PointF
        Return New System.Drawing.PointF(Me.mXloc, Me.mYloc)
    End Function

    Public Overrides Function ToString() As String
        ' Uses a point as the decimal separator under any culture, as PostScript does; for example
        ' X 1.5 and Y 20 give "1.5 20".
        Return Me.mXloc.ToString(CultureInfo.InvariantCulture) & " " & Me.mYloc.ToString(CultureInfo.InvariantCulture)
    End Function

End Class
