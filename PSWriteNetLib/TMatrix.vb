<Serializable()> Public Class TMatrix
    Private mA, mB, mC, mD, mTx, mTy As Single
    Public Sub New(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal Tx As Single, ByVal Ty As Single)
        With Me
            .mA = a
            .mB = b
            .mC = c
            .mD = d
            .mTx = Tx
            .mTy = Ty
        End With
    End Sub
    Public ReadOnly Property A() As Single
        Get
            Return Me.mA
        End Get
    End Property
    Public ReadOnly Property B() As Single
        Get
            Return Me.mB
        End Get
    End Property
    Public ReadOnly Property C() As Single
        Get
            Return Me.mC
        End Get
    End Property
    Public ReadOnly Property D() As Single
        Get
            Return Me.mD
        End Get
    End Property
    Public ReadOnly Property Tx() As Single
        Get
            Return Me.mTx
        End Get
    End Property
    Public ReadOnly Property Ty() As Single
        Get
            Return Me.mTy
        End Get
    End Property
    Protected Friend Function GetMatrix() As String
        Dim sb As New System.Text.StringBuilder
        With sb
            .Append("[")
            .Append(Me.mA.ToString(CultureInfo.InvariantCulture))
            .Append(" ")
            .Append(Me.mB.ToString(CultureInfo.InvariantCulture))
            .Append(" ")
            .Append(Me.mC.ToString(CultureInfo.InvariantCulture))
            .Append(" ")
            .Append(Me.mD.ToString(CultureInfo.InvariantCulture))
            .Append(" ")
            .Append(Me.mTx.ToString(CultureInfo.InvariantCulture))
            .Append(" ")
            .Append(Me.mTy.ToString(CultureInfo.InvariantCulture))
            .Append("]")
        End With
        Return sb.ToString
    End Function

End Class
