Imports System
Imports System.ComponentModel

''' <summary>
''' Arguments returned when a new page is created
''' </summary>
<Serializable()> _
    Public Class PageCreatedEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' Carries the number of the page just created to event handlers. The value is fixed at
    ''' construction, read through CurrentPageNumber, and stored without any range check, so zero or
    ''' negative numbers pass through unchanged.
    ''' </summary>
    Private mCurPage As Integer = 0

    ''' <summary>
    ''' Instantiate with current page number
    ''' </summary>
    Public Sub New(ByVal newPgNum As Integer)
        With Me
            .mCurPage = newPgNum
        End With
    End Sub

    ''' <summary>
    ''' Gets the current page number
    ''' </summary>
    Public ReadOnly Property CurrentPageNumber() As Integer
        Get
            Return Me.mCurPage
        End Get
    End Property

End Class
