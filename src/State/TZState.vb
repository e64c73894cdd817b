' Holds the Direct3D 11 rasterizer, blend, depth-stencil, scissor and sampler settings for one
' device context, and binds a setting only when a request differs from what it last recorded. The
' constructor only stores the context, so Init must run next. Init builds the rasterizer, blend
' and filter helpers and five depth-stencil states on the engine's device, then binds defaults
' through DefaultValue. After that the blend and depth-stencil methods compare each request with
' mBlendState or mStencilState, bind on a mismatch and report that bind through StateCall_Add on
' the engine. Scissor rectangles are kept in one array that is resent whole on each change, and
' Dispose releases what Init created.
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports ValdeNor.Manager
Imports ValdeNor.State.Type
Imports SlimDX.Direct3D11

Namespace State
    Friend Class TZState
        Implements IDisposable

#Region "Base"

        ''' <summary>
        ''' Names which prebuilt depth-stencil state is bound; None (-1) matches none of them, so
        ''' the first request of any kind binds.
        ''' </summary>
        Private Enum eStencilState
            None = -1
            StencilDepth_Enable = 1
            Depth_Disable_Stencil_Enable = 2
            Depth_Enable_Stencil_Disable = 3
            Depth_Disable_Stencil_Disable = 4
            Stencil_Clear = 5
        End Enum

        Friend mRasterizer As StateRasterizer
        Private mBlend As StateBlend
        Friend Filter As StateFilter
        Friend mStencilDepth_Enable As DepthStencilState
        Friend mDepth_Disable_Stencil_Enable As DepthStencilState
        Friend mDepth_Disable_Stencil_Disable As DepthStencilState
        Friend mDepth_Enable_Stencil_Disable As DepthStencilState
        Friend mStencilClear As DepthStencilState

        ''' <summary>
        ''' Starts with two slots, indices 0 and 1. ScissorRectangle grows it on demand, and each
        ''' change resends the whole array, so the number of rectangles sent equals its length.
        ''' </summary>
        Private mScissorRectangle(1) As Rectangle

        Private ReadOnly Manager As TZManager = TZManager.Instance

        Private Const Default_Depth_Comparaison As Comparison = Comparison.LessEqual

        Private mStencilState As eStencilState = eStencilState.None

        ''' <summary>
        ''' Code of the last blend sent. The fixed blends use 4, 11, 12 and 13, and Blend packs its
        ''' three values into a code above these. The initial -1 matches none of them, so the first
        ''' blend call always sends.
        ''' </summary>
        Private mBlendState As Integer = -1
        ''' <summary>
        ''' Created only by the AlphaToCoverage setter, so it stays Nothing until that setter first
        ''' runs.
        ''' </summary>
        Private mAlphaToCoverage As BlendState

        ''' <summary>
        ''' Every bind in this class goes to this context, while the device objects themselves are
        ''' made on Manager.mEngine.mDev.
        ''' </summary>
        Private mCurrentContext As DeviceContext

        Public Sub New(ByRef Context As DeviceContext)
            mCurrentContext = Context
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Init()

            ' Other members use these fields without Nothing checks, so Init must run before them;
            ' DefaultValue at the end needs the rasterizer and blend helpers created here.
            mRasterizer = New StateRasterizer(mCurrentContext)

            mBlend = New StateBlend()
            Filter = New StateFilter()

            ' Init Depth Stencil
            Dim myStencilDepth_Enable As DepthStencilStateDescription
            Dim myFace As DepthStencilOperationDescription
            With myStencilDepth_Enable
                .IsDepthEnabled = True
                .DepthWriteMask = DepthWriteMask.All
                .DepthComparison = Comparison.LessEqual
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                ' The stencil test always passes, so only a depth failure changes the value. Front
                ' faces add one and back faces take one, so the stored count is the front faces
                ' minus the back faces that failed the depth test at that pixel.
                With myFace
                    .FailOperation = StencilOperation.Keep
                    .DepthFailOperation = StencilOperation.Increment
                    .PassOperation = StencilOperation.Keep
                    .Comparison = Comparison.Always
                End With
                .FrontFace = myFace
                With myFace
                    .FailOperation = StencilOperation.Keep
                    .DepthFailOperation = StencilOperation.Decrement
                    .PassOperation = StencilOperation.Keep
                    .Comparison = Comparison.Always
                End With
                .BackFace = myFace
            End With
            ' Built on the engine's device, so Manager.mEngine.mDev must exist before Init runs.
            mStencilDepth_Enable = DepthStencilState.FromDescription(Manager.mEngine.mDev, myStencilDepth_Enable)

            ' Init Depth Disable Stencil Enable
            With myStencilDepth_Enable
                ' The one description is reused, and each following block changes only the flags
                ' it names and inherits the rest. The order of these blocks therefore matters: the
                ' third has to set IsDepthEnabled back to True after the second cleared it.
                .IsDepthEnabled = False
            End With
            mDepth_Disable_Stencil_Enable = DepthStencilState.FromDescription(Manager.mEngine.mDev, myStencilDepth_Enable)

            ' Depth Enable Stencil Disable
            With myStencilDepth_Enable
                .IsDepthEnabled = True
                .IsStencilEnabled = False
            End With
            mDepth_Enable_Stencil_Disable = DepthStencilState.FromDescription(Manager.mEngine.mDev, myStencilDepth_Enable)

            ' Depth Disable Stencil Disable
            With myStencilDepth_Enable
                .IsDepthEnabled = False
                .IsStencilEnabled = False
            End With
            mDepth_Disable_Stencil_Disable = DepthStencilState.FromDescription(Manager.mEngine.mDev, myStencilDepth_Enable)
            ' Stencil for Clear
            Dim myClearFace As DepthStencilOperationDescription
            ' Every field is set again here, so this state does not inherit the disabled flags
            ' left by the previous block. Depth Always with Replace on every outcome makes each
            ' drawn pixel write its depth and the reference stencil value.
            With myStencilDepth_Enable
                .IsDepthEnabled = True
                .DepthWriteMask = DepthWriteMask.All
                .DepthComparison = Comparison.Always
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With myClearFace
                    .FailOperation = StencilOperation.Replace
                    .DepthFailOperation = StencilOperation.Replace
                    .PassOperation = StencilOperation.Replace
                    .Comparison = Comparison.Always
                End With
                .FrontFace = myClearFace
                With myClearFace
                    .FailOperation = StencilOperation.Replace
                    .DepthFailOperation = StencilOperation.Replace
                    .PassOperation = StencilOperation.Replace
                    .Comparison = Comparison.Always
                End With
                .BackFace = myClearFace
            End With

            mStencilClear = DepthStencilState.FromDescription(Manager.mEngine.mDev, myStencilDepth_Enable)

            DefaultValue()
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub DefaultValue()
            mRasterizer.Create_Default()
            mRasterizer.Save()

            ' Binds disabled blending but leaves mBlendState at -1, so the first blend call
            ' afterwards still sends, even Blend_Disable.
            mCurrentContext.OutputMerger.BlendState = mBlend.Blend_Disable()
            mCurrentContext.OutputMerger.DepthStencilState = mStencilDepth_Enable
            ' Recorded to match the state bound above, so an immediate StencilDepth_Enable call
            ' sends nothing.
            mStencilState = eStencilState.StencilDepth_Enable

        End Sub

        Friend WriteOnly Property CullMode As eCullMode
            Set(value As eCullMode)
                ' Only the three listed modes are passed on; any other value leaves the
                ' rasterizer's cull mode unchanged.
                Select Case value
                    Case eCullMode.Back
                        mRasterizer.CullMode = eCullMode.Back
                    Case eCullMode.Front
                        mRasterizer.CullMode = eCullMode.Front
                    Case eCullMode.None
                        mRasterizer.CullMode = eCullMode.None
                End Select
            End Set
        End Property

        Friend WriteOnly Property ScissorEnable As Boolean
            Set(value As Boolean)
                If value = True Then
                    mRasterizer.IsScissorEnabled = True
                Else
                    mRasterizer.IsScissorEnabled = False
                End If

            End Set
        End Property

        Friend WriteOnly Property Writeframe As Boolean
            Set(value As Boolean)
                If value = True Then
                    mRasterizer.FillMode = eFillMode.Wireframe
                Else
                    mRasterizer.FillMode = eFillMode.Solid
                End If
            End Set
        End Property

        Friend WriteOnly Property ScissorRectangle(ID As Integer) As Rectangle
            Set(value As Rectangle)
                ' An ID at or past the end grows the array to ID + 1 slots and keeps the old ones.
                ' For example, ID 3 on the initial two-slot array gives four slots, with slot 2
                ' left as the default empty Rectangle, and all four are then sent.
                If ID >= mScissorRectangle.Length Then
                    ReDim Preserve mScissorRectangle(ID)
                End If
                mScissorRectangle(ID) = value
                mCurrentContext.Rasterizer.SetScissorRectangles(mScissorRectangle)
                Manager.mEngine.StateCall_Add()
            End Set
        End Property

        Friend Sub ScissorReset(ID As Integer)
            ' Empties one slot without shrinking the array, so the same number of rectangles is
            ' still sent; the ID must already lie within the array.
            mScissorRectangle(ID) = Rectangle.Empty
            mCurrentContext.Rasterizer.SetScissorRectangles(mScissorRectangle)
            Manager.mEngine.StateCall_Add()
        End Sub

        Friend Sub ScissorReset()
            ' All slots are emptied, but the array keeps whatever length earlier growth gave it.
            For i As Integer = 0 To mScissorRectangle.Length - 1
                mScissorRectangle(i) = Rectangle.Empty
            Next
            mCurrentContext.Rasterizer.SetScissorRectangles(mScissorRectangle)
            Manager.mEngine.StateCall_Add()
        End Sub

#End Region

#Region "Blend"

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Blend_SourceAlphaInvSourceAlpha()
            ' Codes 11, 12, 13 and 4 belong to the four fixed blends. A repeated call with the
            ' same code neither binds nor counts.
            If Not mBlendState = 11 Then
                mBlendState = 11
                mCurrentContext.OutputMerger.BlendState = mBlend.Blend_SourceAlphaInvSourceAlpha()
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Blend_Disable()
            If Not mBlendState = 12 Then
                mBlendState = 12
                mCurrentContext.OutputMerger.BlendState = mBlend.Blend_Disable()
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        ''' <summary>
        ''' Builds a new BlendState from the description of the one bound now, on every call. It
        ''' replaces, and releases, the one the previous call built; mBlendState is not changed.
        ''' </summary>
        Friend WriteOnly Property AlphaToCoverage As Boolean
            Set(value As Boolean)
                Dim mCurrentBlend As BlendStateDescription
                ' Reads back the state bound on the context, which DefaultValue or a blend call
                ' must have bound first; only AlphaToCoverageEnable is altered.
                mCurrentBlend = mCurrentContext.OutputMerger.BlendState.Description
                mCurrentBlend.AlphaToCoverageEnable = value

                Dim mPrevious As BlendState = mAlphaToCoverage
                mAlphaToCoverage = BlendState.FromDescription(Manager.mEngine.mDev, mCurrentBlend)
                mCurrentContext.OutputMerger.BlendState = mAlphaToCoverage
                ' The old object is released only after the new one is bound, so this setter does
                ' not leave the context holding the released state.
                If mPrevious IsNot Nothing Then mPrevious.Dispose()
                Manager.mEngine.StateCall_Add()
            End Set
        End Property

        ' Light 
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Blend_OneOne()
            If Not mBlendState = 4 Then
                mBlendState = 4
                mCurrentContext.OutputMerger.BlendState = mBlend.Blend_OneOne()
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Blend_SourceDestinationAlpha()
            If Not mBlendState = 13 Then
                mBlendState = 13
                mCurrentContext.OutputMerger.BlendState = mBlend.Blend_SourceDestinationAlpha()
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Blend(Enable As Boolean, Op As eBlendOperation, Source As eBlendOption, Destination As eBlendOption)
            ' The code packs the three enum values (Op below 8, Source below 32), so no two
            ' combinations share it. With Enable False the request goes to Blend_Disable, which
            ' records 12.
            If Enable = False OrElse Not mBlendState = Op + Source * 8 + Destination * 256 Then
                ' Enable False always reaches this point, and Blend_Disable then skips the bind
                ' itself when 12 is already recorded.
                If Enable = False Then
                    Blend_Disable()
                Else
                    ' For example, Op 1, Source 5 and Destination 6 give 1 + 40 + 1536 = 1577. The
                    ' last four arguments to Get_Blend are fixed (Add, Zero, Zero, All), so they
                    ' never enter the code.
                    mBlendState = Op + Source * 8 + Destination * 256
                    mCurrentContext.OutputMerger.BlendState = mBlend.Get_Blend(Enable, Op, Source, Destination, eBlendOperation.Add, eBlendOption.Zero, eBlendOption.Zero, eColorWriteMask.All)
                    Manager.mEngine.StateCall_Add()
                End If
            End If
        End Sub


        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Filtering(texfilter As eFilter)
            ' Nothing is bound here: the chosen sampler goes to the engine's mFilter_Current with
            ' no change check and no StateCall_Add, and values not listed leave it as it was.
            Select Case texfilter
                Case eFilter.Point
                    Manager.mEngine.mFilter_Current = Filter.Filter_Point_Wrap()
                Case eFilter.Bilinear
                    Manager.mEngine.mFilter_Current = Filter.Filter_Bilinear_Wrap()
                Case eFilter.Trilinear
                    Manager.mEngine.mFilter_Current = Filter.Filter_Trilinear_Wrap()
                Case eFilter.AnisotropicX1
                    Manager.mEngine.mFilter_Current = Filter.Filter_AnisotropicX1_Wrap()
                Case eFilter.AnisotropicX2
                    Manager.mEngine.mFilter_Current = Filter.Filter_AnisotropicX2_Wrap()
                Case eFilter.AnisotropicX4
                    Manager.mEngine.mFilter_Current = Filter.Filter_AnisotropicX4_Wrap()
                Case eFilter.AnisotropicX8
                    Manager.mEngine.mFilter_Current = Filter.Filter_AnisotropicX8_Wrap()
                Case eFilter.AnisotropicX16
                    Manager.mEngine.mFilter_Current = Filter.Filter_AnisotropicX16_Wrap()
            End Select
        End Sub
#End Region

#Region "Depth/Stencil"

        ''' <summary>
        ''' Each of the five methods below binds its prebuilt state only when mStencilState shows
        ''' that another one is bound.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub StencilDepth_Enable()
            If Not mStencilState = eStencilState.StencilDepth_Enable Then
                mStencilState = eStencilState.StencilDepth_Enable
                mCurrentContext.OutputMerger.DepthStencilState = mStencilDepth_Enable
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Depth_Disable_Stencil_Enable()
            If Not mStencilState = eStencilState.Depth_Disable_Stencil_Enable Then
                mStencilState = eStencilState.Depth_Disable_Stencil_Enable
                mCurrentContext.OutputMerger.DepthStencilState = mDepth_Disable_Stencil_Enable
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Depth_Enable_Stencil_Disable()
            If Not mStencilState = eStencilState.Depth_Enable_Stencil_Disable Then
                mStencilState = eStencilState.Depth_Enable_Stencil_Disable
                mCurrentContext.OutputMerger.DepthStencilState = mDepth_Enable_Stencil_Disable
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Depth_Disable_Stencil_Disable()
            If Not mStencilState = eStencilState.Depth_Disable_Stencil_Disable Then
                mStencilState = eStencilState.Depth_Disable_Stencil_Disable
                mCurrentContext.OutputMerger.DepthStencilState = mDepth_Disable_Stencil_Disable
                Manager.mEngine.StateCall_Add()
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Stencil_Clear()
            If Not mStencilState = eStencilState.Stencil_Clear Then
                mStencilState = eStencilState.Stencil_Clear
                mCurrentContext.OutputMerger.DepthStencilState = mStencilClear
                Manager.mEngine.StateCall_Add()
            End If
        End Sub
#End Region

#Region "IDisposable Support"

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Dispose(False) releases nothing. With True, it expects Init to have run, because it
            ' disposes the objects Init created without Nothing checks. The only check is on
            ' mAlphaToCoverage, which exists only after the AlphaToCoverage setter has run.
            If disposing Then
                Filter.Dispose()
                mRasterizer.Dispose()
                mRasterizer = Nothing
                mStencilDepth_Enable.Dispose()

                mDepth_Disable_Stencil_Enable.Dispose()

                mDepth_Disable_Stencil_Disable.Dispose()

                mDepth_Enable_Stencil_Disable.Dispose()

                mStencilClear.Dispose()

                mBlend.Dispose()
                mBlend = Nothing

                If mAlphaToCoverage IsNot Nothing Then mAlphaToCoverage.Dispose()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
