Namespace Physic
    ''' <summary>
    ''' Instance-call forms (bepuValue.FromBEPU) of the math types' converters from BEPU values.
    ''' </summary>
    Friend Module TZBEPUExtension
        ''' <summary>
        ''' The overloads differ only in the BEPU parameter type, so the receiver's static type
        ''' picks the converter; for example, a BEPUutilities.Vector3 value resolves to this one.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function FromBEPU(Value As BEPUutilities.Vector3) As Vector3
            Return Vector3.FromBEPU(Value)
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function FromBEPU(Value As BEPUutilities.Quaternion) As Quaternion
            Return Quaternion.FromBEPU(Value)
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function FromBEPU(Value As BEPUutilities.Matrix3x3) As Matrix3x3
            ' Matrix3x3.FromBEPU builds a new wrapper from the nine elements, so editing the
            ' result never changes the BEPU value.
            Return Matrix3x3.FromBEPU(Value)
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function FromBEPU(Value As BEPUutilities.Matrix) As Matrix
            Return Matrix.FromBEPU(Value)
        End Function
    End Module
End Namespace
