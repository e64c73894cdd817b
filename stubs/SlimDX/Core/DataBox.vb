' Stand-in for SlimDX's renderer: a DataBox is a DataStream with its row and slice pitches.
Namespace SlimDX
    Public Class DataBox
        Private ReadOnly mRowPitch, mSlicePitch As Integer
        Private ReadOnly mData As DataStream

        Public Sub New(rowPitch As Integer, slicePitch As Integer, data As DataStream)
            mRowPitch = rowPitch
            mSlicePitch = slicePitch
            mData = data
        End Sub

        Public ReadOnly Property Data As DataStream
            Get
                Return mData
            End Get
        End Property
    End Class
End Namespace
