' Stand-in for SlimDX's Direct3D 11 renderer: input layouts and vertex buffer bindings keep what they describe.
Imports SlimDX.D3DCompiler
Imports SlimDX.DXGI

Namespace SlimDX.Direct3D11
    Public Structure InputElement
        ''' <summary>Place the element right after the previous one.</summary>
        Public Const AppendAligned As Integer = -1

        Public SemanticName As String
        Public SemanticIndex As Integer
        Public Format As Format
        Public AlignedByteOffset As Integer
        Public Slot As Integer
        Public Classification As InputClassification
        Public InstanceDataStepRate As Integer

        Public Sub New(name As String, index As Integer, format As Format, offset As Integer, slot As Integer, slotClass As InputClassification, stepRate As Integer)
            SemanticName = name
            SemanticIndex = index
            Me.Format = format
            AlignedByteOffset = offset
            Me.Slot = slot
            Classification = slotClass
            InstanceDataStepRate = stepRate
        End Sub
    End Structure

    Public Enum InputClassification
        PerVertexData = 0
        PerInstanceData = 1
    End Enum

    ''' <summary>Accepts any elements against any signature (nothing is validated).</summary>
    Public Class InputLayout
        Inherits ComObject

        Private ReadOnly mElements As InputElement()

        Public Sub New(device As Device, shaderSignature As ShaderSignature, elements As InputElement())
            ' Only a copy of the elements is kept here. The device and shader signature are
            ' ignored, whereas SlimDX creates a native layout through the device.
            mElements = CType(elements.Clone(), InputElement())
        End Sub
    End Class

    Public Structure VertexBufferBinding
        Public Buffer As Buffer
        Public Stride, Offset As Integer

        Public Sub New(buffer As Buffer, stride As Integer, offset As Integer)
            Me.Buffer = buffer
            Me.Stride = stride
            Me.Offset = offset
        End Sub

        Public Shared Operator =(left As VertexBufferBinding, right As VertexBufferBinding) As Boolean
            Return left.Buffer Is right.Buffer AndAlso left.Stride = right.Stride AndAlso left.Offset = right.Offset
        End Operator

        Public Shared Operator <>(left As VertexBufferBinding, right As VertexBufferBinding) As Boolean
            Return Not left = right
        End Operator
    End Structure
End Namespace
