<Serializable()> Public MustInherit Class PSFormBase
    Protected mID As Guid = Guid.NewGuid
    Private mInitialized As Boolean = False
    Public Sub New()

    End Sub
    Friend ReadOnly Property Initialized() As Boolean
        Get
            Return Me.mInitialized
        End Get
    End Property
    Protected Friend Sub OnInitialize()
        Me.mInitialized = True
    End Sub

End Class
