Imports System.Runtime.CompilerServices
Imports ValdeNor.Manager
Imports SlimDX.Direct3D11

Namespace State.Type

    ''' <summary>
    ''' Caches one RasterizerState for each distinct combination of its ten description fields. A
    ''' state is bound only when its description differs from the bound one. Setters change one
    ''' field of the bound description, and Save and Restore keep a fallback.
    ''' </summary>
    Friend Class StateRasterizer
        Implements IDisposable

#Region "Base"

        ''' <summary>
        ''' Engine access point used for two things: the device that FromDescription creates new
        ''' states on, and StateCall_Add, which is called once for each bind that actually happens.
        ''' </summary>
        Private ReadOnly Manager As TZManager = TZManager.Instance
        ''' <summary>
        ''' Field order matches the Get_Rasterizer parameters. myTuple is a field reused by every
        ''' lookup rather than a local.
        ''' </summary>
        Private myTuple As (eCullMode, Integer, Single, eFillMode, Boolean, Boolean, Boolean, Boolean, Boolean, Single)
        ''' <summary>
        ''' Entries are removed only in Dispose, so each distinct combination ever requested keeps
        ''' one state alive until then.
        ''' </summary>
        Private list_rasterizer As Dictionary(Of (eCullMode, Integer, Single, eFillMode, Boolean, Boolean, Boolean, Boolean, Boolean, Single), RasterizerState)
        ''' <summary>
        ''' Written only on a cache miss, so after a hit it still holds the last newly created
        ''' description, not the one returned. The ten-field Set_Rasterizer overload reads this field.
        ''' </summary>
        Private mRasterizerDescription As RasterizerStateDescription
        ''' <summary>
        ''' Fallback description written only by Save. Restore rebuilds a state from its ten fields,
        ''' and the ten-field Set_Rasterizer overload compares against it. Until Save runs, it holds
        ''' the structure's default field values.
        ''' </summary>
        Private mRasterizerDescriptionSaved As RasterizerStateDescription
        ''' <summary>
        ''' Description of the state last bound to the context. Setters copy their other nine fields
        ''' from it.
        ''' </summary>
        Private mRasterizerDescriptionCurrent As RasterizerStateDescription
        ''' <summary>
        ''' Set by every setter even when the value is unchanged, and cleared only by Restore.
        ''' </summary>
        Private mIsModified As Boolean

        ''' <summary>
        ''' Cull mode that Create_Default passes. The other nine default fields are literals in that
        ''' call.
        ''' </summary>
        Private Const Default_CullMode As eCullMode = eCullMode.Back

        ''' <summary>
        ''' Context that every bind targets. mRasterizerDescriptionCurrent mirrors only what this
        ''' object last sent to it, not changes made to the context by other code.
        ''' </summary>
        Private mCurrentContext As DeviceContext

        ''' <summary>
        ''' True after any setter, or after a ten-field Set_Rasterizer call whose check passes.
        ''' Restore sets it back to false, and Save does not change it.
        ''' </summary>
        Friend ReadOnly Property IsModified As Boolean
            Get
                Return mIsModified
            End Get
        End Property

        ''' <summary>
        ''' Only the context is stored here. States are created on Manager's device at lookup time,
        ''' so no state exists until the first Get_Rasterizer call.
        ''' </summary>
        Friend Sub New(ByRef Context As DeviceContext)
            mCurrentContext = Context
            ' The key is the full ten-field tuple, compared with the tuple's default equality.
            ' Single fields must be equal to match, so a DepthBiasClamp of 0 and one of 0.0001
            ' give two separate cached states.
            list_rasterizer = New Dictionary(Of (eCullMode, Integer, Single, eFillMode, Boolean, Boolean, Boolean, Boolean, Boolean, Single), RasterizerState)()
            ' 9999 differs from the 0 that Create_Default uses, so the first Set_Rasterizer call
            ' finds a difference and binds.
            mRasterizerDescriptionCurrent.SlopeScaledDepthBias = 9999
        End Sub

        ''' <summary>
        ''' Back culling, solid fill and depth clip on, with every other flag off and all biases 0.
        ''' </summary>
        Friend Sub Create_Default()
            ' Uses the same lookup and bind path as the setters but leaves mIsModified untouched.
            ' Calling Save right after this makes the defaults the fallback.
            Set_Rasterizer(Get_Rasterizer(Default_CullMode, 0, 0, eFillMode.Solid, False, True, False, False, False, 0))
        End Sub

        ''' <summary>
        ''' Copies the description of the bound state, so right after Create_Default this copies
        ''' the defaults.
        ''' </summary>
        Friend Sub Save()
            ' Neither binds anything nor touches mIsModified. A later Restore returns to exactly
            ' these ten fields, even when setters ran before Save.
            mRasterizerDescriptionSaved = mRasterizerDescriptionCurrent
        End Sub

        ''' <summary>
        ''' Rebinds the saved description only if a setter ran since the last Restore. Otherwise
        ''' nothing is sent.
        ''' </summary>
        Friend Sub Restore()
            ' Example: Save with Back culling, set CullMode to None, then call Restore. The flag
            ' is true, the Back state is found in the cache, and its description differs from the
            ' bound None one, so it is bound and counted, and the flag goes false. A second
            ' Restore skips the block entirely.
            If mIsModified Then
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionSaved.CullMode,
                              mRasterizerDescriptionSaved.DepthBias,
                              mRasterizerDescriptionSaved.DepthBiasClamp,
                              mRasterizerDescriptionSaved.FillMode,
                              mRasterizerDescriptionSaved.IsAntialiasedLineEnabled,
                              mRasterizerDescriptionSaved.IsDepthClipEnabled,
                              mRasterizerDescriptionSaved.IsFrontCounterclockwise,
                              mRasterizerDescriptionSaved.IsMultisampleEnabled,
                              mRasterizerDescriptionSaved.IsScissorEnabled,
                              mRasterizerDescriptionSaved.SlopeScaledDepthBias))
                ' Cleared only after the bind, so a later Restore with no setters in between costs
                ' nothing. If Get_Rasterizer throws, the flag stays set.
                mIsModified = False
            End If
        End Sub

        ''' <summary>
        ''' Each setter below replaces one field and takes the other nine from the bound state, so
        ''' consecutive setters accumulate their changes. The getters read the bound state.
        ''' </summary>
        Friend Property CullMode As eCullMode
            Get
                ' Getters return the bound state's fields, not the saved ones. They reflect a
                ' setter's value right away and the saved values after Restore rebinds.
                Return mRasterizerDescriptionCurrent.CullMode
            End Get
            Set(value As eCullMode)
                ' Example: the bound state has Back culling and DepthBias 0. Setting None looks up
                ' (None, 0, …), creating that state on first use, then binds it, so the next
                ' setter starts from None.
                Set_Rasterizer(Get_Rasterizer(value,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                ' Set after the bind call whether or not a bind happened, so Restore will run even
                ' when the new value equaled the bound one.
                mIsModified = True
            End Set
        End Property

        Friend Property DepthBias As Integer
            Get
                Return mRasterizerDescriptionCurrent.DepthBias
            End Get
            Set(value As Integer)
                ' The integer bias is part of the key. Each distinct value used adds an entry that
                ' stays alive until Dispose.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        value,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                ' Marked modified even when the bias was unchanged and nothing was rebound.
                mIsModified = True
            End Set
        End Property

        Friend Property DepthBiasClamp As Single
            Get
                Return mRasterizerDescriptionCurrent.DepthBiasClamp
            End Get
            Set(value As Single)
                ' Compared through the tuple's Single equality, so a clamp that differs from a
                ' cached one only by rounding error still creates a separate state.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        value,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property FillMode As eFillMode
            Get
                Return mRasterizerDescriptionCurrent.FillMode
            End Get
            Set(value As eFillMode)

                ' Same pattern as the other setters: only the fill field is replaced, and the
                ' other nine come from the bound state.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        value,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property IsAntialiasedLineEnabled As Boolean
            Get
                Return mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled
            End Get
            Set(value As Boolean)
                ' After each value has been used once, toggling this flag back and forth switches
                ' between two cached states without creating new ones.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        value,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property IsDepthClipEnabled As Boolean
            Get
                Return mRasterizerDescriptionCurrent.IsDepthClipEnabled
            End Get
            Set(value As Boolean)
                ' Example: the default has depth clip on. Setting False builds a new key and binds
                ' it. Setting True again, with nothing else changed, finds the original default
                ' state in the cache.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        value,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property IsFrontCounterclockwise As Boolean
            Get
                Return mRasterizerDescriptionCurrent.IsFrontCounterclockwise
            End Get
            Set(value As Boolean)
                ' Changing the winding keeps CullMode as it is bound, so which faces get culled
                ' flips along with this flag.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        value,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property IsMultisampleEnabled As Boolean
            Get
                Return mRasterizerDescriptionCurrent.IsMultisampleEnabled
            End Get
            Set(value As Boolean)
                ' Like the other flags, the value is stored in the key as given, with no check
                ' against the rest of the bound state.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        value,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property IsScissorEnabled As Boolean
            Get
                Return mRasterizerDescriptionCurrent.IsScissorEnabled
            End Get
            Set(value As Boolean)

                ' Enabling scissor only changes the rasterizer state. The scissor rectangles
                ' themselves are not set by this class.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        value,
                        mRasterizerDescriptionCurrent.SlopeScaledDepthBias))
                mIsModified = True
            End Set
        End Property

        Friend Property SlopeScaledDepthBias As Single
            Get
                Return mRasterizerDescriptionCurrent.SlopeScaledDepthBias
            End Get
            Set(value As Single)
                ' If any setter runs before Create_Default, the other nine fields are copied from
                ' the constructor's description, including the 9999 in this field. That
                ' combination is then what gets created and bound.
                Set_Rasterizer(Get_Rasterizer(mRasterizerDescriptionCurrent.CullMode,
                        mRasterizerDescriptionCurrent.DepthBias,
                        mRasterizerDescriptionCurrent.DepthBiasClamp,
                        mRasterizerDescriptionCurrent.FillMode,
                        mRasterizerDescriptionCurrent.IsAntialiasedLineEnabled,
                        mRasterizerDescriptionCurrent.IsDepthClipEnabled,
                        mRasterizerDescriptionCurrent.IsFrontCounterclockwise,
                        mRasterizerDescriptionCurrent.IsMultisampleEnabled,
                        mRasterizerDescriptionCurrent.IsScissorEnabled,
                        value))
                mIsModified = True
            End Set
        End Property

        ''' <summary>
        ''' Returns a cached state or creates one. It binds nothing and does not set mIsModified. A
        ''' state returned here stays owned by the cache and is disposed in Dispose.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Function Get_Rasterizer(cullMode As eCullMode,
                        DepthBias As Integer,
                        DepthBiasClamp As Single,
                        FillMode As eFillMode,
                        IsAntialiasedLineEnabled As Boolean,
                        IsDepthClipEnabled As Boolean,
                        IsFrontCounterclockwise As Boolean,
                        IsMultisampleEnabled As Boolean,
                        IsScissorEnabled As Boolean,
                        SlopeScaledDepthBias As Single) As RasterizerState

            ' Tuple equality compares all ten fields, so two requests share a state only when
            ' every field matches.
            myTuple = (cullMode, DepthBias, DepthBiasClamp, FillMode,
                    IsAntialiasedLineEnabled, IsDepthClipEnabled, IsFrontCounterclockwise,
                    IsMultisampleEnabled, IsScissorEnabled, SlopeScaledDepthBias)
            ' If FromDescription throws, nothing is added to the cache, but mRasterizerDescription
            ' already holds the new fields.
            If Not list_rasterizer.ContainsKey(myTuple) Then
                ' The fields are written into the shared member rather than a local, and that
                ' member is then passed to FromDescription.
                With mRasterizerDescription
                    .CullMode = cullMode
                    .DepthBias = DepthBias
                    .DepthBiasClamp = DepthBiasClamp
                    .FillMode = FillMode
                    .IsAntialiasedLineEnabled = IsAntialiasedLineEnabled
                    .IsDepthClipEnabled = IsDepthClipEnabled
                    .IsFrontCounterclockwise = IsFrontCounterclockwise
                    .IsMultisampleEnabled = IsMultisampleEnabled
                    .IsScissorEnabled = IsScissorEnabled
                    .SlopeScaledDepthBias = SlopeScaledDepthBias
                End With

                ' Created on the engine's device rather than through mCurrentContext, and created
                ' once for each distinct tuple.
                Dim new_rasterizer As RasterizerState = RasterizerState.FromDescription(Manager.mEngine.mDev, mRasterizerDescription)
                ' Add cannot collide here because ContainsKey has just returned false for the same
                ' tuple.
                list_rasterizer.Add(myTuple, new_rasterizer)
                Return new_rasterizer
            Else
                ' A hit returns the same object every time for this tuple, so Set_Rasterizer sees
                ' an unchanged description and skips the bind.
                Return list_rasterizer(myTuple)
            End If
        End Function

        ''' <summary>
        ''' Overload that takes the ten fields directly instead of a state object.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Set_Rasterizer(cullMode As eCullMode,
                        DepthBias As Integer,
                        DepthBiasClamp As Single,
                        FillMode As eFillMode,
                        IsAntialiasedLineEnabled As Boolean,
                        IsDepthClipEnabled As Boolean,
                        IsFrontCounterclockwise As Boolean,
                        IsMultisampleEnabled As Boolean,
                        IsScissorEnabled As Boolean,
                        SlopeScaledDepthBias As Single)

            ' The condition reads mRasterizerDescription and mRasterizerDescriptionSaved, not the
            ' arguments. Only when those two differ is the flag set and the state for the ten
            ' arguments looked up and bound through the other overload.
            If Not mRasterizerDescription = mRasterizerDescriptionSaved Then
                mIsModified = True
                Set_Rasterizer(Get_Rasterizer(cullMode, DepthBias, DepthBiasClamp, FillMode, IsAntialiasedLineEnabled, IsDepthClipEnabled, IsFrontCounterclockwise, IsMultisampleEnabled, IsScissorEnabled, SlopeScaledDepthBias))
            End If
        End Sub

        ''' <summary>
        ''' Every path in the class that reaches the context goes through this method.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Set_Rasterizer(State As RasterizerState)
            ' Compares descriptions rather than objects, so a different state object with an equal
            ' description does not cause a rebind or a counted call.
            If Not State.Description = mRasterizerDescriptionCurrent Then
                ' Current is updated before the context call, so the setters' next copy of the
                ' nine unchanged fields uses this description.
                mRasterizerDescriptionCurrent = State.Description
                mCurrentContext.Rasterizer.State = State
                ' Counted only on an actual bind, so the engine's count reflects changes sent to
                ' the context rather than requests made.
                Manager.mEngine.StateCall_Add()
            End If
        End Sub


#End Region

#Region "IDisposable Support"

        ''' <summary>
        ''' Only the managed branch does any work. The context passed to the constructor is not
        ''' disposed here.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Disposes every cached state. list_rasterizer is Nothing afterwards, so any later
                ' lookup fails.
                For Each _key In list_rasterizer.Keys
                    ' Indexing by key inside the loop is allowed because the dictionary is not
                    ' modified until the loop ends.
                    list_rasterizer(_key).Dispose()
                Next
                ' Both the entries and the reference are dropped, so none of the disposed states
                ' can be returned from the cache afterwards.
                list_rasterizer.Clear()
                list_rasterizer = Nothing
            End If

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs the managed branch, which disposes every cached state.
            Dispose(True)
            ' Tells the garbage collector not to run a finalizer for this object, since the cached
            ' states were released above.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
