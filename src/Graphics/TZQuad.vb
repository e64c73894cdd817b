' Builds a unit quad as a four-vertex triangle strip in a GPU vertex buffer and draws it. The
' constructor picks one of two vertex formats: position and texture coordinate, or those plus a
' per-vertex color. The vertex buffer, its binding and the matching input element array are filled
' together, so Get_InputElement always describes the buffer Render binds. The caller must build an
' InputLayout from Get_InputElement and set a shader before calling Render, since Render sets only
' topology, vertex buffer and cull mode.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports ValdeNor.Shader
Imports ValdeNor.Texture
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports ValdeNor.Manager

Namespace Graphics
    '''<summary>Klasse um ein Quad zu erstellen. Benötigt eine Shader Class</summary>
    Friend Class TZQuad
        Implements IDisposable

        ''' <summary>
        ''' Singleton manager, used for the device, the immediate context, logging, render states
        ''' and the object registry.
        ''' </summary>
        Private ReadOnly Manager As TZManager = TZManager.Instance()

        ''' <summary>
        ''' Holds four vertices of Struct_Quad or Struct_QuadColor, depending on the constructor's
        ''' choice.
        ''' </summary>
        Private mVertexBuffer As Buffer
        ''' <summary>
        ''' Pairs the buffer with the stride of the chosen struct (16 or 32 bytes) at offset 0.
        ''' </summary>
        Private mVertexBufferBinding As VertexBufferBinding

        'Layout für GPU des Structs Quad
        Private elem() As InputElement

        ''' <summary>
        ''' Plain quad without the color channel; White is passed but not used on this path.
        ''' </summary>
        Friend Sub New()
            Me.New(False, System.Drawing.Color.White)
        End Sub

        ''' <summary>
        ''' WithColor selects the three-element vertex format; Color is then written into all four
        ''' vertices, so the quad has one uniform tint.
        ''' </summary>
        Friend Sub New(WithColor As Boolean, Color As System.Drawing.Color)
            Me.Manager.mLog.Write("NEW CLASS: QUAD", eLogState.Creation)
            If WithColor Then
                Me.Create_Quad_Color(Color)
            Else
                Me.Create_Quad()
            End If

            ' Registers the instance with the manager's collector; Dispose here does not remove
            ' it.
            Me.Manager.ClassCollector.Add(Me)
        End Sub

        ''' <summary>
        ''' Strip order (0,0), (1,0), (0,1), (1,1) yields triangles 0-1-2 and 2-1-3, which together
        ''' cover the square from 0 to 1 on both axes.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)> _
        Private Sub Create_Quad_Color(Color As System.Drawing.Color)
            '== Erstelle Quad
            Dim ObjectQuad(3) As Struct_QuadColor

            ' Buffer size is 4 vertices times 32 bytes (two Vector2 of 8 bytes plus a Vector4 of
            ' 16), so 128 bytes; the stream is write-only.
            Dim mStream As New DataStream(Struct_QuadColor.mySize * ObjectQuad.Length, False, True)

            ObjectQuad(0).Position = New Vector2(0.0F, 0.0F)
            ObjectQuad(0).TexCoord = New Vector2(1.0F, 0.0F)
            ObjectQuad(0).Color = TZGlobal.Colors.Get_ColorVector4(Color)
            ObjectQuad(1).Position = New Vector2(1.0F, 0.0F)
            ObjectQuad(1).TexCoord = New Vector2(1.0F, 1.0F)
            ObjectQuad(1).Color = TZGlobal.Colors.Get_ColorVector4(Color)
            ObjectQuad(2).Position = New Vector2(0.0F, 1.0F)
            ObjectQuad(2).TexCoord = New Vector2(0.0F, 0.0F)
            ObjectQuad(2).Color = TZGlobal.Colors.Get_ColorVector4(Color)
            ObjectQuad(3).Position = New Vector2(1.0F, 1.0F)
            ObjectQuad(3).TexCoord = New Vector2(0.0F, 1.0F)
            ObjectQuad(3).Color = TZGlobal.Colors.Get_ColorVector4(Color)

            mStream.WriteRange(ObjectQuad)
            ' Rewinds after WriteRange so the buffer is filled from the start of the written data.
            mStream.Position = 0

            ' Default usage, no CPU access, no option flags; the last argument is the per-vertex
            ' stride.
            Me.mVertexBuffer = New Buffer(Me.Manager.mEngine.mDev, mStream, Struct_QuadColor.mySize * ObjectQuad.Length, 0, BindFlags.VertexBuffer, 0, 0, Struct_QuadColor.mySize)
            mStream.Dispose()

            Me.mVertexBufferBinding = New VertexBufferBinding(Me.mVertexBuffer, Struct_QuadColor.mySize, 0)
            ' AppendAligned puts TEXCOORD at byte 8 and COLOR at byte 16, matching the sequential
            ' field order of Struct_QuadColor.
            ReDim elem(2)
            Me.elem(0) = New InputElement("POSITION", 0, Format.R32G32_Float, 0, 0, InputClassification.PerVertexData, 0)
            Me.elem(1) = New InputElement("TEXCOORD", 0, Format.R32G32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
            Me.elem(2) = New InputElement("COLOR", 0, Format.R32G32B32A32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
        End Sub

        ''' <summary>
        ''' Same strip as the colored version, with 16-byte vertices, so the buffer is 64 bytes.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)> _
        Private Sub Create_Quad()
            '== Erstelle Quad
            Dim ObjectQuad(3) As Struct_Quad
            Dim mStream As New DataStream(Struct_Quad.mySize * ObjectQuad.Length, False, True)

            ObjectQuad(0).Position = New Vector2(0.0F, 0.0F)
            ObjectQuad(0).TexCoord = New Vector2(1.0F, 0.0F)
            ObjectQuad(1).Position = New Vector2(1.0F, 0.0F)
            ObjectQuad(1).TexCoord = New Vector2(1.0F, 1.0F)
            ObjectQuad(2).Position = New Vector2(0.0F, 1.0F)
            ObjectQuad(2).TexCoord = New Vector2(0.0F, 0.0F)
            ObjectQuad(3).Position = New Vector2(1.0F, 1.0F)
            ObjectQuad(3).TexCoord = New Vector2(0.0F, 1.0F)

            mStream.WriteRange(ObjectQuad)
            mStream.Position = 0

            Me.mVertexBuffer = New Buffer(Me.Manager.mEngine.mDev, mStream, Struct_Quad.mySize * ObjectQuad.Length, 0, BindFlags.VertexBuffer, 0, 0, Struct_Quad.mySize)
            mStream.Dispose()

            Me.mVertexBufferBinding = New VertexBufferBinding(Me.mVertexBuffer, Struct_Quad.mySize, 0)
            ' Two elements only; a shader expecting COLOR cannot be paired with this layout.
            ReDim elem(1)
            Me.elem(0) = New InputElement("POSITION", 0, Format.R32G32_Float, 0, 0, InputClassification.PerVertexData, 0)
            Me.elem(1) = New InputElement("TEXCOORD", 0, Format.R32G32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
        End Sub


        ''' <summary>
        ''' Returns the array built by the chosen Create method, two or three elements long; it is
        ''' used with a shader signature to create an InputLayout.
        ''' </summary>
        Friend Function Get_InputElement() As InputElement()
            Return Me.elem
        End Function


        ''' <summary>
        ''' Binds slot 0 and back-face culling, then draws; the 4 passed to Draw matches the four
        ''' strip vertices in the buffer.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)> _
        Friend Sub Render()
            Dim mImm As DeviceContext = Me.Manager.mEngine.mImmediateContext

            '== Setzt den Primitive Type...Immer Triangle Strips nutzen!
            mImm.InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleStrip

            '== Stream für Inputassembler
            mImm.InputAssembler.SetVertexBuffers(0, mVertexBufferBinding)
            Me.Manager.mStates.CullMode = eCullMode.Back

            Me.Manager.mEngine.Draw(4, 0)
        End Sub

        '''<summary>
        '''Byte Array in das Shader Programm senden
        '''</summary>
        <StructLayout(LayoutKind.Sequential)> _
        Private Structure Struct_Quad
            Public Position As Vector2
            Public TexCoord As Vector2

            ''' <summary>
            ''' Computed once per type through marshaling; it is 16 here and serves as stride and
            ''' size factor.
            ''' </summary>
            Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Struct_Quad))
        End Structure

        '''<summary>
        '''Byte Array in das Shader Programm senden
        '''</summary>
        <StructLayout(LayoutKind.Sequential)> _
        Private Structure Struct_QuadColor
            Public Position As Vector2
            Public TexCoord As Vector2
            Public Color As Vector4

            ''' <summary>
            ''' 32 bytes here; must match the COLOR element's offset and format.
            ''' </summary>
            Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Struct_QuadColor))
        End Structure

        ''' <summary>
        ''' Only the managed path releases the GPU buffer; the binding is cleared because it still
        ''' refers to that buffer.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                Me.mVertexBuffer.Dispose()
                Me.mVertexBufferBinding = Nothing
            End If
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
