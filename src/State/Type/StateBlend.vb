' Caches Direct3D 11 blend states so that each distinct combination of blend settings creates only
' one BlendState on the device. Named presets such as Blend_Disable and Blend_OneOne call
' Get_Blend with fixed arguments. Get_Blend packs its eight arguments into a tuple key and, on a
' miss, writes them into the first render target entry of a reused description, builds the state
' from Manager.mEngine.mDev and stores it. Dispose releases every cached state, so a returned
' BlendState must not be used afterwards.
Imports System.Runtime.CompilerServices
Imports SlimDX.Direct3D11
Imports SlimDX
Imports ValdeNor.State

Namespace State.Type
    Friend Class StateBlend
        Implements IDisposable

        Private ReadOnly Manager As Manager.TZManager = ValdeNor.Manager.TZManager.Instance()

        Friend Sub New()
            ' Key order: enable, colour operation, source, destination, alpha operation, alpha
            ' source, alpha destination, write mask.
            list_blend = New Dictionary(Of (Boolean, eBlendOperation, eBlendOption, eBlendOption, eBlendOperation, eBlendOption, eBlendOption, eColorWriteMask), BlendState)
        End Sub

        ''' <summary>
        ''' Holds the key of the latest Get_Blend call and is overwritten on every call.
        ''' </summary>
        Private myTuple As (Boolean, eBlendOperation, eBlendOption, eBlendOption, eBlendOperation, eBlendOption, eBlendOption, eColorWriteMask)
        Private list_blend As Dictionary(Of (Boolean, eBlendOperation, eBlendOption, eBlendOption, eBlendOperation, eBlendOption, eBlendOption, eColorWriteMask), BlendState)
        ''' <summary>
        ''' Reused for every cache miss; only RenderTargets(0) is written, so all other fields keep
        ''' the values they already hold.
        ''' </summary>
        Private mBlendDescription As BlendStateDescription

#Region "Create"

        Friend Function Blend_ColorDisable() As BlendState
            ' Identical to Blend_Disable except for the None mask, so no colour is written; the
            ' two presets are cached as separate entries.
            Return Get_Blend(False, eBlendOperation.Add, eBlendOption.SourceAlpha, eBlendOption.InverseSourceAlpha, eBlendOperation.Add, eBlendOption.Zero, eBlendOption.Zero, eColorWriteMask.None)
        End Function

        Friend Function Blend_Disable() As BlendState
            Return Get_Blend(False, eBlendOperation.Add, eBlendOption.SourceAlpha, eBlendOption.InverseSourceAlpha, eBlendOperation.Add, eBlendOption.Zero, eBlendOption.Zero, eColorWriteMask.All)
        End Function

        Friend Function Blend_SourceAlphaInvSourceAlpha() As BlendState
            ' Standard alpha blending: with a source alpha of 0.25 the colour is 0.25 × source +
            ' 0.75 × destination, while Zero/Zero makes the written alpha 0.
            Return Get_Blend(True, eBlendOperation.Add, eBlendOption.SourceAlpha, eBlendOption.InverseSourceAlpha, eBlendOperation.Add, eBlendOption.Zero, eBlendOption.Zero, eColorWriteMask.All)
        End Function

        Friend Function Blend_OneOne() As BlendState
            ' Additive blending: source and destination colours are summed.
            Return Get_Blend(True, eBlendOperation.Add, eBlendOption.One, eBlendOption.One, eBlendOperation.Add, eBlendOption.Zero, eBlendOption.Zero, eColorWriteMask.All)
        End Function

        Friend Function Blend_SourceDestinationAlpha() As BlendState
            Return Get_Blend(True, eBlendOperation.Add, eBlendOption.SourceAlpha, eBlendOption.DestinationAlpha, eBlendOperation.Add, eBlendOption.Zero, eBlendOption.Zero, eColorWriteMask.All)
        End Function

#End Region

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function ParameterToString(hack As Object) As String
            Dim SB = ""
            Dim Properties = hack.GetType().GetProperties()
            For Each myinfo In Properties
                SB &= myinfo.GetValue(hack, Nothing).ToString()
            Next
            Return SB
        End Function

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Function Get_Blend(Enable As Boolean, Op As eBlendOperation, Source As eBlendOption, Destination As eBlendOption, OpAlpha As eBlendOperation, SourceAlpha As eBlendOption, DestinationAlpha As eBlendOption, Mask As eColorWriteMask) As BlendState
            myTuple = (Enable, Op, Source, Destination, OpAlpha, SourceAlpha, DestinationAlpha, Mask)
            ' Value-tuple keys compare element by element, so equal arguments return the very same
            ' cached BlendState object.
            If Not list_blend.ContainsKey(myTuple) Then
                With mBlendDescription.RenderTargets(0)
                    .BlendEnable = Enable
                    .BlendOperation = Op
                    .SourceBlend = Source
                    .DestinationBlend = Destination
                    .BlendOperationAlpha = OpAlpha
                    .SourceBlendAlpha = SourceAlpha
                    .DestinationBlendAlpha = DestinationAlpha
                    .RenderTargetWriteMask = Mask
                End With
                Dim myblend As BlendState = BlendState.FromDescription(Manager.mEngine.mDev, mBlendDescription)
                list_blend.Add(myTuple, myblend)
                Return myblend
            Else
                Return list_blend(myTuple)
            End If
        End Function


#Region "IDisposable Support"

        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Disposes each cached state; Get_Blend must not be called after this because
                ' list_blend is then Nothing.
                For Each key In list_blend.Keys
                    list_blend.Item(key).Dispose()
                Next
                list_blend.Clear()
                list_blend = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
