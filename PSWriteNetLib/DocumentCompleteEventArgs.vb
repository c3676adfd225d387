Imports System

''' <summary>
''' Event raised when the document is complete
''' </summary>
<Serializable()> _
Public Class DocumentCompleteEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' Carries the total page count to event handlers when a document is finished. It is set once
    ''' in the constructor and read through PageCount, with no check on the value, so zero or
    ''' negative counts pass through unchanged.
    ''' </summary>
    Private mTotalPageCount As Integer = 0

    ''' <summary>
    ''' Instantiate with page count
    ''' </summary>
    Public Sub New(ByVal pgCount As Integer)
        With Me
            .mTotalPageCount = pgCount
        End With
    End Sub

    ''' <summary>
    ''' Gets the total number of pages in the document
    ''' </summary>
    Public ReadOnly Property PageCount() As Integer
        Get
            Return Me.mTotalPageCount
        End Get
    End Property

End Class
