' Wraps a BEPU 3x3 matrix so engine code can use it with the engine's own Vector3. Each property
' reads or writes the wrapped value directly. The shared operations copy their arguments into BEPU
' matrices, call the matching BEPU routine, and copy the results back into ByRef parameters or
' return values. Data moves both ways through ToBEPU and FromBEPU, which copy all nine entries, so
' no BEPU matrix handed out stays linked to this structure.
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports SlimDX

''' <summary>
''' Sequential layout keeps the wrapped BEPU matrix as the only laid-out field, so mySize measures
''' that matrix's nine singles.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure Matrix3x3
    Friend mMatrix As BEPUutilities.Matrix3x3
    ''' <summary>
    ''' Measured once when the type is first used; it is Shared but not ReadOnly, so any assignment
    ''' changes it for every user.
    ''' </summary>
    Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Matrix3x3))

    Public Sub New(ByVal M11 As Single, ByVal M12 As Single, ByVal M13 As Single, ByVal M21 As Single, ByVal M22 As Single,
                   ByVal M23 As Single, ByVal M31 As Single, ByVal M32 As Single, ByVal M33 As Single)

        ' Arguments go to BEPU in the same row-major order they arrive, M11 through M33.
        mMatrix = New BEPUutilities.Matrix3x3(M11, M12, M13, M21, M22, M23, M31, M32, M33)
    End Sub
    Public Property M11 As Single
        Set(value As Single)
            mMatrix.M11 = value
        End Set
        Get
            Return mMatrix.M11
        End Get
    End Property

    Public Property M12 As Single
        Set(value As Single)
            mMatrix.M12 = value
        End Set
        Get
            Return mMatrix.M12
        End Get
    End Property

    Public Property M13 As Single
        Set(value As Single)
            mMatrix.M13 = value
        End Set
        Get
            Return mMatrix.M13
        End Get
    End Property

    Public Property M21 As Single
        Set(value As Single)
            mMatrix.M21 = value
        End Set
        Get
            Return mMatrix.M21
        End Get
    End Property

    Public Property M22 As Single
        Set(value As Single)
            mMatrix.M22 = value
        End Set
        Get
            Return mMatrix.M22
        End Get
    End Property

    Public Property M23 As Single
        Set(value As Single)
            mMatrix.M23 = value
        End Set
        Get
            Return mMatrix.M23
        End Get
    End Property

    Public Property M31 As Single
        Set(value As Single)
            mMatrix.M31 = value
        End Set
        Get
            Return mMatrix.M31
        End Get
    End Property

    Public Property M32 As Single
        Set(value As Single)
            mMatrix.M32 = value
        End Set
        Get
            Return mMatrix.M32
        End Get
    End Property

    Public Property M33 As Single
        Set(value As Single)
            mMatrix.M33 = value
        End Set
        Get
            Return mMatrix.M33
        End Get
    End Property
    ''' <summary>
    ''' The direction properties convert through Vector3.FromBEPU and ToBEPU, and BEPU's own
    ''' property decides which entries a direction reads or writes.
    ''' </summary>
    Public Property Left As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Left)
        End Get
        Set(value As Vector3)
            mMatrix.Left = value.ToBEPU
        End Set
    End Property
    Public Property Forward As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Forward)
        End Get
        Set(value As Vector3)
            mMatrix.Forward = value.ToBEPU
        End Set
    End Property
    Public Property Down As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Down)
        End Get
        Set(value As Vector3)
            mMatrix.Down = value.ToBEPU
        End Set
    End Property
    Public Property Backward As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Backward)
        End Get
        Set(value As Vector3)
            mMatrix.Backward = value.ToBEPU
        End Set
    End Property
    Public Property Right As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Right)
        End Get
        Set(value As Vector3)
            mMatrix.Right = value.ToBEPU
        End Set
    End Property
    Public Property Up As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Up)
        End Get
        Set(value As Vector3)
            mMatrix.Up = value.ToBEPU
        End Set
    End Property

    ''' <summary>
    ''' A new copy is built on each read, so changing the returned value never alters later reads of
    ''' Identity.
    ''' </summary>
    Public Shared ReadOnly Property Identity As Matrix3x3
        Get
            Return FromBEPU(BEPUutilities.Matrix3x3.Identity)
        End Get
    End Property
    ''' <summary>
    ''' Builds a separate BEPU matrix from the nine properties, so BEPU routines can work on it
    ''' without touching this structure.
    ''' </summary>
    Friend Function ToBEPU() As BEPUutilities.Matrix3x3
        Return New BEPUutilities.Matrix3x3(M11, M12, M13, M21, M22, M23, M31, M32, M33)
    End Function
    Friend Shared Function FromBEPU(mat As BEPUutilities.Matrix3x3) As Matrix3x3
        Return New Matrix3x3(mat.M11, mat.M12, mat.M13, mat.M21, mat.M22, mat.M23, mat.M31, mat.M32, mat.M33)
    End Function

    ''' <summary>
    ''' BEPU writes the whole scale matrix into bmatrix, so whatever the caller passed in is
    ''' replaced; scale 2 gives 2 on the diagonal and 0 elsewhere.
    ''' </summary>
    Public Shared Sub CreateScale(ByVal scale As Single, ByRef matrix As Matrix3x3)
        Dim bmatrix = matrix.ToBEPU
        BEPUutilities.Matrix3x3.CreateScale(scale, bmatrix)
        matrix = FromBEPU(bmatrix)
    End Sub
    ''' <summary>
    ''' Both arguments are converted, and both are copied back after the call; result gets each
    ''' entry negated, so M11 = 3 becomes -3.
    ''' </summary>
    Public Shared Sub Negate(ByRef matrix As Matrix3x3, ByRef result As Matrix3x3)
        Dim bmatrix = matrix.ToBEPU
        Dim bresult = result.ToBEPU
        BEPUutilities.Matrix3x3.Negate(bmatrix, bresult)

        matrix = FromBEPU(bmatrix)
        result = FromBEPU(bresult)

    End Sub
    ''' <summary>
    ''' a and b are passed by value and only result is written: entry by entry a minus b, so a.M11 =
    ''' 5 and b.M11 = 2 give 3.
    ''' </summary>
    Public Shared Sub Subtract(ByVal a As Matrix3x3, ByVal b As Matrix3x3, ByRef result As Matrix3x3)
        Dim bresult As BEPUutilities.Matrix3x3
        Dim amatrix = a.ToBEPU
        Dim bmatrix = b.ToBEPU

        BEPUutilities.Matrix3x3.Subtract(amatrix, bmatrix, bresult)
        result = FromBEPU(bresult)
    End Sub
    ''' <summary>
    ''' Both inputs are converted to BEPU types, and BEPU's product is converted back to the
    ''' engine's Vector3.
    ''' </summary>
    Public Shared Function Transform(ByVal V As Vector3, ByVal Matrix As Matrix3x3) As Vector3

        Return Vector3.FromBEPU(BEPUutilities.Matrix3x3.Transform(V.ToBEPU, Matrix.ToBEPU))
    End Function
    ''' <summary>
    ''' Axis and Angle are handed to BEPU unchanged; this wrapper does no normalization or unit
    ''' conversion.
    ''' </summary>
    Public Shared Function CreateFromAxisAngle(ByVal Axis As Vector3, ByVal Angle As Single) As Matrix3x3
        Return FromBEPU(BEPUutilities.Matrix3x3.CreateFromAxisAngle(Axis.ToBEPU, Angle))
    End Function
    ''' <summary>
    ''' BEPU computes the inverse into bresult; Matrix is also copied back so it reflects whatever
    ''' BEPU left in its own argument.
    ''' </summary>
    Public Shared Sub AdaptiveInvert(ByRef Matrix As Matrix3x3, ByRef Result As Matrix3x3)
        Dim bmatrix = Matrix.ToBEPU
        Dim bresult = Result.ToBEPU
        BEPUutilities.Matrix3x3.AdaptiveInvert(bmatrix, bresult)
        Matrix = FromBEPU(bmatrix)
        Result = FromBEPU(bresult)
    End Sub
End Structure
