' Renders shadow depth maps for point and spot lights into tiles of one shared 8192×8192 float
' texture and uploads one view-projection record per rendered view to a GPU structured buffer.
' Instance creates the single shared object, and Init must run before Process. Process walks the
' lights, and Render_Light reserves tiles from a free list on a light's first shadowed frame. It
' then writes one record per view into a staging stream and redraws a tile only when the moving
' detector reports a collision for that light. After the loop, the records written are copied to
' the buffer exposed by LightsMatrix, and tiles stay owned by a light until returned with
' Slot_Free_ID or Free_Shadow.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ValdeNor.Component
Imports ValdeNor.Debug
Imports ValdeNor.Manager
Imports ValdeNor.Scene
Imports ValdeNor.Texture

Namespace Graphics
    Friend Class TZShadows
        Implements IDisposable


#Region " Variable"
        Private mTotalSize As Vector2
        Private mLightSize As Vector2
        Private mTileCount As Vector2

        Private mTexture_Shadow As TZTexture
        Private myRTT As TZRenderToTexture

        ''' <summary>
        ''' Index of the last DataLight record written this frame, or -1 when none; record indices
        ''' are counted per frame and differ from tile slot numbers.
        ''' </summary>
        Private mLast_ShadowID As Integer = -1
        ''' <summary>
        ''' Reused result of Render_Light: for each view, the index of the record written, or -1 if
        ''' unused; a spot light fills only element 0.
        ''' </summary>
        Private mLast_ShadowIDArray() As Integer = {-1, -1, -1, -1, -1, -1}
        Private mMax_LightID As Integer = 0

        ''' <summary>
        ''' Tile indices owned by no light; Get_Slot takes from the front and freeing appends at the
        ''' back.
        ''' </summary>
        Private mFreeSlot As List(Of Integer)

        ''' <summary>
        ''' CPU staging stream for DataLight records, sized for one record per tile; Process rewinds
        ''' it each frame and copies the part written into mSB_MatLight.
        ''' </summary>
        Private mDS_MatLight As SlimDX.DataStream
        Private mSB_MatLight As SlimDX.Direct3D11.Buffer
        Friend mSRV_MatLight As SlimDX.Direct3D11.ShaderResourceView
        Private dataB As SlimDX.DataBox

        Private mLight_Camera As TZCamera
        Private mLight_CameraActor As TZActor

        Private ReadOnly Manager As TZManager = TZManager.Instance
        ''' <summary>
        ''' Keeps the render target from being begun or ended twice within one Process.
        ''' </summary>
        Private mRender_Beginned As Boolean = False
#End Region

#Region " Singleton "
        Private Shared _TZShadows As TZShadows
        Private OldCam As TZCamera
        Private Shared ReadOnly mylock As New Object
        Private mDataLight As DataLight

        ''' <summary>
        ''' Builds the shared instance on the first call, under a lock; Init still has to run before
        ''' Process.
        ''' </summary>
        Public Shared Function Instance() As TZShadows
            SyncLock mylock
                If _TZShadows Is Nothing Then
                    _TZShadows = New TZShadows
                End If
                Return _TZShadows
            End SyncLock
        End Function


        ''' <summary>
        ''' Reads the shared field without taking the lock.
        ''' </summary>
        Public Shared Function IsInstanced() As Boolean
            If _TZShadows Is Nothing Then
                IsInstanced = False
            Else
                IsInstanced = True
            End If
        End Function


#End Region

        Private Sub New()

        End Sub

#Region " Init "
        Friend Sub Init()
            ' Must run before Process, because it creates the texture, buffers, light camera and
            ' free list that Process uses.
            mTotalSize = New Vector2(8192, 8192)
            mLightSize = New Vector2(Manager.mEngine.Shadow_Resolution, Manager.mEngine.Shadow_Resolution)

            ' With Shadow_Resolution 1024, 8192 / 1024 gives 8 tiles per side and 64 tiles in all.
            mTileCount = mTotalSize / mLightSize
            mMax_LightID = (mTileCount.X * mTileCount.Y)

            mTexture_Shadow = Manager.mTextures.Create_TextureTarget(mTotalSize.X, mTotalSize.Y, "solrorix_LocalShadowsRT_0", eTexFormat.R32_Float, False)
            myRTT = New TZRenderToTexture(mTexture_Shadow) With {.Device_Stencil = False}


            ' Stream and buffer each hold mMax_LightID records with stride DataLight.mySize, so
            ' every tile can have a record; for example, 64 tiles give 64 records.
            mDS_MatLight = New SlimDX.DataStream(CLng(DataLight.mySize * mMax_LightID), False, True)
            ' Dynamic with CPU write access, so Process can overwrite it with WriteDiscard each
            ' frame.
            mSB_MatLight = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, DataLight.mySize * mMax_LightID, SlimDX.Direct3D11.ResourceUsage.Dynamic, SlimDX.Direct3D11.BindFlags.ShaderResource, SlimDX.Direct3D11.CpuAccessFlags.Write, SlimDX.Direct3D11.ResourceOptionFlags.StructuredBuffer, DataLight.mySize)
            mSRV_MatLight = New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, mSB_MatLight)


            mLight_Camera = New TZCamera("LocalShadowsCAM_0")
            mLight_CameraActor = New TZActor("LocalShadowsACTOR_0")
            mLight_Camera.Set_Mode(eCameraMode.Flight)
            ' Placeholder projection; Render_Light sets the real one for each light.
            mLight_Camera.Perspective(30, 1, 1, 100)
            mLight_Camera.AutoAspect = False
            mLight_CameraActor.Add_Component(mLight_Camera)

            ' All tiles start free in order 0 to mMax_LightID - 1, so tile 0, at texture offset
            ' (0, 0), is handed out first.
            mFreeSlot = New List(Of Integer)
            mFreeSlot.Capacity = mMax_LightID
            For i = 0 To mMax_LightID - 1
                mFreeSlot.Add(i)
            Next

        End Sub

#End Region

#Region " Public Method "

        ''' <summary>
        ''' Returns every tile to the free list in order. Lights keep the IDs they hold, so their
        ''' arrays need Reset_ID, or a light would keep a tile that another light can now take.
        ''' </summary>
        Friend Sub Free_Shadow()
            mFreeSlot.Clear()
            For i = 0 To mMax_LightID - 1
                mFreeSlot.Add(i)
            Next
        End Sub

        Friend Sub Process(ByRef List_Light() As TZLight, ByVal LightCount As Integer, ByRef List_Actor As List(Of TZActor))
            ' With no lights nothing is touched, and the structured buffer keeps the previous
            ' frame's records.
            If LightCount = 0 Then Exit Sub

            ' Saved because Render_Light switches the engine to the light camera through
            ' Camera_Update_Forced; it is restored after the loop.
            OldCam = Manager.mEngine.mCamera_Active
            mLast_ShadowID = -1
            mList_Actor = List_Actor
            ' Rewinds the stream so this frame's records start at record 0, matching
            ' mLast_ShadowID + 1.
            mDS_MatLight.Position = 0

            Manager.mEngine.mDepthPass = True
            Manager.mEngine.mShadowPass = True

            ' Lights with shadows off or marked too far get no record and keep their previous
            ' LightShadowID.
            For i = 0 To LightCount - 1
                If Not List_Light(i).Shadow_Enable Then Continue For
                If List_Light(i).mShadow_TooFar Then Continue For
                Manager.mEngine.ShadowCount_Add()
                ' Begins the shared render target on the first shadowed light only; later calls
                ' return at once.
                Render_Begin()
                Select Case List_Light(i).Type
                    Case eLight_Type.Point
                        ' A point light needs six records and a spot light one; once the next
                        ' light would not fit, the loop stops. With 64 records and mLast_ShadowID
                        ' = 57, 57 + 6 = 63 < 64, so records 58 to 63 are used; at 58 the sum is
                        ' 64 and the loop exits.
                        If mLast_ShadowID + 6 >= mMax_LightID Then
                            Exit For
                        End If
                    Case eLight_Type.Spot
                        If mLast_ShadowID + 1 >= mMax_LightID Then
                            Exit For
                        End If
                End Select
                ' The structure copies the returned values, so mLast_ShadowIDArray can be
                ' overwritten by the next light.
                List_Light(i).LightShadowID = New struct_ShadowID(Render_Light(List_Light(i), List_Light(i).ShadowSlotID))
            Next

            ' Ends the target only if some light began it.
            Render_End()

            With Manager.mEngine
                .mDepthPass = False
                .mShadowPass = False
                .mCamera_Active = OldCam
                .camera_Forced = False
            End With

            ' Uploads only the records written this frame; for example, mLast_ShadowID = 6 copies
            ' 7 records. WriteDiscard drops the old contents, so anything past that count is
            ' undefined.
            If mLast_ShadowID > -1 Then
                dataB = Manager.mEngine.mImmediateContext.MapSubresource(mSB_MatLight, SlimDX.Direct3D11.MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None)
                dataB.Data.WriteRange(mDS_MatLight.DataPointer, DataLight.mySize * (mLast_ShadowID + 1))
                Manager.mEngine.mImmediateContext.UnmapSubresource(mSB_MatLight, 0)
            End If

        End Sub

#End Region

#Region " Render_Target "

        Private Sub Render_Begin()
            If mRender_Beginned Then Exit Sub

            myRTT.Render_Begin(False)
            mRender_Beginned = True
        End Sub

        Private Sub Render_End()
            If Not mRender_Beginned Then Exit Sub

            myRTT.Render_End()
            mRender_Beginned = False
        End Sub

#End Region

#Region " Light "

        Private CurrentShadow_X As Integer
        Private CurrentShadow_Y As Integer

        ''' <summary>
        ''' For each view, writes a DataLight record and redraws the view's tile when the moving
        ''' detector reports a collision for the light; returns the per-view record indices in the
        ''' shared array.
        ''' </summary>
        Private Function Render_Light(ByRef Light As TZLight, ByRef ShadowSlotID() As Integer) As Integer()
            Dim bool As Boolean

            ' Clears the results left by the previous light.
            Reset_lastShadowID_Array()

            Select Case Light.Type
                Case eLight_Type.Point
                    ' A 90-degree square frustum per face, so the six axis-aligned views together
                    ' cover every direction around the light.
                    mLight_Camera.Perspective(90, 1, Light.Shadow_ZNear, Light.Range)

                    For i = 0 To 5
                        mLast_ShadowID += 1
                        mLast_ShadowIDArray(i) = mLast_ShadowID

                        bool = True
                        ' Slots are requested only when the light holds none; all six are reserved
                        ' on the first face, so later faces reuse them.
                        If ShadowSlotID(0) = -1 Then
                            bool = Get_Slot(ShadowSlotID, 6)
                        End If

                        ' When no tiles are free, the record index is taken back and the array
                        ' returns with this view at -1.
                        If bool = False Then
                            mLast_ShadowID -= 1
                            mLast_ShadowIDArray(i) = -1
                            Return mLast_ShadowIDArray
                        End If

                        ' Tile position in pixels: with 8 tiles per row and 1024-pixel tiles, slot
                        ' 10 lands at X = (10 Mod 8) × 1024 = 2048 and Y = Floor(10 / 8) × 1024 =
                        ' 1024.
                        CurrentShadow_X = (ShadowSlotID(i) Mod mTileCount.X) * mLightSize.X
                        CurrentShadow_Y = Math.Floor(ShadowSlotID(i) / mTileCount.X) * mLightSize.Y

                        mLight_Camera.LookAt(Light.DataLight.Position, Light.DataLight.Position + PointDirection(i), Vector3.Up)
                        Manager.mEngine.Camera_Update_Forced(mLight_Camera)


                        mDataLight.VIEWPROJ = mLight_Camera.mVIEWPROJ
                        mDataLight.ShadowSlotID = ShadowSlotID(i)
                        mDataLight.bias = Light.Shadow_Bias
                        mDataLight.normalOffset = Light.Shadow_NormalOffset

                        ' The record is written even when the tile is not redrawn, so each view
                        ' always has this frame's matrix in the buffer.
                        mDS_MatLight.Write(Of DataLight)(mDataLight)

                        'visibility
                        mVisibleActorCount = 0

                        ' Without a reported collision this face is not redrawn, and the loop
                        ' moves on to the next face.
                        If Not Manager.mMovingDetector.Collided(Light.mMovingGUID, Light.mMovingType) Then
                            Continue For
                        End If

                        Manager.mEngine.ShadowUpdate_Add()

                        myRTT.Set_ViewPort(CurrentShadow_X, CurrentShadow_Y, mLightSize.X, mLightSize.Y, 0, 1)
                        myRTT.Clear(Color.Transparent, True)

                        ' Visibility is tested in parallel into mList_VisibleActor; the visible
                        ' actors then render one after another on this thread.
                        Parallel.For(0, mList_Actor.Count, Manager.mEngine.mParallelOption, AddressOf Visibility_Actor)
                        For j = 0 To mVisibleActorCount - 1
                            mList_Actor(mList_VisibleActor(j)).Render()
                        Next

                        ' Batched and skinned meshes are drawn after the actors, while this tile's
                        ' viewport is still set.
                        Manager.Batchs.Render_Depth()
                        Manager.mSkinMeshs.Render_Depth()
                    Next

                    ' Reset only after all six faces, so every face sees the same collision state.
                    Manager.mMovingDetector.Reset(Light.mMovingGUID, Light.mMovingType)


                Case eLight_Type.Spot
                    mLast_ShadowID += 1
                    mLast_ShadowIDArray(0) = mLast_ShadowID

                    bool = True
                    If ShadowSlotID(0) = -1 Then
                        bool = Get_Slot(ShadowSlotID, 1)
                    End If

                    If bool = False Then
                        mLast_ShadowID -= 1
                        mLast_ShadowIDArray(0) = -1
                        Return mLast_ShadowIDArray
                    End If

                    CurrentShadow_X = (ShadowSlotID(0) Mod mTileCount.X) * mLightSize.X
                    CurrentShadow_Y = Math.Floor(ShadowSlotID(0) / mTileCount.X) * mLightSize.Y
                    mLight_Camera.LookAt(Light.DataLight.Position, Light.DataLight.Position + Light.DataLight.Direction, Vector3.Up)

                    ' The field of view comes from the outer cone angle, converted from radians to
                    ' degrees, and is set before the camera update that fills mVIEWPROJ.
                    mLight_Camera.Perspective(TZGlobal.Maths.RadtoDeg(Light.OuterConeAngle), 1, Light.Shadow_ZNear, Light.Range)

                    Manager.mEngine.Camera_Update_Forced(mLight_Camera)

                    mDataLight.VIEWPROJ = mLight_Camera.mVIEWPROJ
                    mDataLight.ShadowSlotID = ShadowSlotID(0)
                    mDataLight.bias = Light.Shadow_Bias
                    mDataLight.normalOffset = Light.Shadow_NormalOffset

                    mDS_MatLight.Write(Of DataLight)(mDataLight)

                    'visibility
                    mVisibleActorCount = 0


                    ' Unlike the point branch, the detector is reset only when the tile is about
                    ' to be redrawn.
                    If Not Manager.mMovingDetector.Collided(Light.mMovingGUID, Light.mMovingType) Then Return mLast_ShadowIDArray

                    Manager.mMovingDetector.Reset(Light.mMovingGUID, Light.mMovingType)

                    Manager.mEngine.ShadowUpdate_Add()

                    myRTT.Set_ViewPort(CurrentShadow_X, CurrentShadow_Y, mLightSize.X, mLightSize.Y, 0, 1)
                    myRTT.Clear(Color.Transparent, True)
                    Parallel.For(0, mList_Actor.Count, Manager.mEngine.mParallelOption, AddressOf Visibility_Actor)

                    For i = 0 To mVisibleActorCount - 1
                        mList_Actor(mList_VisibleActor(i)).Render()
                    Next

                    Manager.Batchs.Render_Depth()
                    Manager.mSkinMeshs.Render_Depth()

            End Select

            Return mLast_ShadowIDArray
        End Function

        ''' <summary>
        ''' Face directions in the order used for views 0 to 5: -X, +X, -Y, +Y, -Z, +Z.
        ''' </summary>
        Private Function PointDirection(ByVal Id As Integer) As Vector3
            Select Case Id
                Case 0
                    Return New Vector3(-1, 0, 0)
                Case 1
                    Return New Vector3(+1, 0, 0)
                Case 2
                    Return New Vector3(0, -1, 0)
                Case 3
                    Return New Vector3(0, +1, 0)
                Case 4
                    Return New Vector3(0, 0, -1)
                Case 5
                    Return New Vector3(0, 0, +1)
            End Select
        End Function

        Private Sub Reset_lastShadowID_Array()
            For j = 0 To mLast_ShadowIDArray.Count - 1
                mLast_ShadowIDArray(j) = -1
            Next
        End Sub



#End Region

#Region " Visibility "
        ''' <summary>
        ''' Indices into mList_Actor of the actors visible to the light camera in the current view.
        ''' The array grows by about ten entries at a time and never shrinks, and mVisibleActorCount
        ''' gives its valid length.
        ''' </summary>
        Private mList_VisibleActor(0) As Integer
        Private mVisibleActorCount As Integer = 0
        Private mList_Actor As List(Of TZActor)
        Private ReadOnly mVisibleLock As New Object

        ''' <summary>
        ''' Runs on worker threads from Parallel.For; the lock serialises growing and appending, so
        ''' the order of indices follows thread timing, not actor order.
        ''' </summary>
        Private Sub Visibility_Actor(ByVal Index As Integer)
            If Not mList_Actor(Index).Check_IsVisible_Light(mLight_Camera) Then Exit Sub

            SyncLock mVisibleLock
                If mVisibleActorCount >= mList_VisibleActor.Count Then
                    ReDim Preserve mList_VisibleActor(mVisibleActorCount + 10)
                End If
                mList_VisibleActor(mVisibleActorCount) = Index
                System.Threading.Interlocked.Increment(mVisibleActorCount)
            End SyncLock
        End Sub

#End Region

#Region " Free_Slot  "
        ''' <summary>
        ''' All or nothing: if fewer than Count tiles are free, none are taken and the first Count
        ''' entries become -1. Otherwise each entry gets the next free tile; for example, a free
        ''' list {3, 9, 12} with Count 1 gives ID(0) = 3.
        ''' </summary>
        Private Function Get_Slot(ByRef ShadowID() As Integer, ByVal Count As Integer) As Boolean
            If Count > mFreeSlot.Count Then
                Manager.mLog.Write("TZSHADOWS : No free slot: Range= Count=" & mFreeSlot.Count, eLogState.Warning)
                For i = 0 To Count - 1
                    ShadowID(i) = -1
                Next
                Return False
            End If

            For i = 0 To Count - 1
                ShadowID(i) = Get_Slot()
            Next
            Return True

        End Function

        ''' <summary>
        ''' Takes the entry at the front of the free list, or -1 when it is empty.
        ''' </summary>
        Private Function Get_Slot() As Integer
            If mFreeSlot.Count = 0 Then
                Manager.mLog.Write("TZSHADOWS : No free slot: Range= Count=" & mFreeSlot.Count, eLogState.Warning)
                Return -1
            End If
            Dim nID As Integer = mFreeSlot(0)
            mFreeSlot.RemoveRange(0, 1)
            Return nID
        End Function

        ''' <summary>
        ''' A spot light holds only ID(0), so only the elements that are real slots are freed.
        ''' Freeing the same IDs twice puts duplicates in the free list, so follow this with
        ''' Reset_ID.
        ''' </summary>
        Friend Sub Slot_Free_ID(ByVal ID() As Integer)
            If ID(0) = -1 Then Exit Sub

            For i = 0 To ID.Count - 1
                If ID(i) <> -1 Then mFreeSlot.Add(ID(i))
            Next

        End Sub


        ''' <summary>
        ''' Appends with no duplicate check, so each ID must be freed only once.
        ''' </summary>
        Friend Sub Slot_Free_ID(ByVal ID As Integer)
            If ID = -1 Then Exit Sub
            mFreeSlot.Add(ID)

        End Sub

        ''' <summary>
        ''' Marks the ID as unowned, so Render_Light requests a new slot next time.
        ''' </summary>
        Friend Sub Reset_ID(ByRef ID As Integer)
            ID = -1
        End Sub

        Friend Sub Reset_ID(ByRef ID() As Integer)
            For i = 0 To ID.Count - 1
                ID(i) = -1
            Next

        End Sub


#End Region

#Region " Properties "

        Friend ReadOnly Property Texture_Shadow As TZTexture
            Get
                Return mTexture_Shadow
            End Get
        End Property


        Friend ReadOnly Property LightsMatrix() As SlimDX.Direct3D11.ShaderResourceView
            Get
                Return mSRV_MatLight
            End Get
        End Property

        Friend ReadOnly Property Shadow_Tile_Max As Vector2
            Get
                Return mTileCount
            End Get
        End Property

        Friend ReadOnly Property Shadow_Texture_Factor As Vector2
            Get
                Return mTexture_Shadow.TextureFactor.XY
            End Get
        End Property

#End Region

        Friend Structure struct_ShadowID
            Friend ID_0 As Integer
            Friend ID_1 As Integer
            Friend ID_2 As Integer
            Friend ID_3 As Integer
            Friend ID_4 As Integer
            Friend ID_5 As Integer
            Friend ID_6 As Integer
            Friend ID_7 As Integer

            ''' <summary>
            ''' ParamArray accepts the array returned by Render_Light directly, which must have at
            ''' least six elements.
            ''' </summary>
            Friend Sub New(ByVal ParamArray ID() As Integer)
                ID_0 = ID(0)
                ID_1 = ID(1)
                ID_2 = ID(2)
                ID_3 = ID(3)
                ID_4 = ID(4)
                ID_5 = ID(5)
            End Sub
        End Structure

        ''' <summary>
        ''' Layout of one record in the structured buffer; its field order and size must match the
        ''' shader's structure. mySize is its marshalled size, used as the buffer stride.
        ''' </summary>
        Private Structure DataLight
            Public VIEWPROJ As Matrix
            Public ShadowSlotID As Integer
            Public normalOffset As Single
            Public bias As Single

            Friend Shared mySize As Integer = Marshal.SizeOf(GetType(DataLight))
        End Structure


#Region "IDisposable Support"

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                mSRV_MatLight.Dispose()
                mSB_MatLight.Dispose()
                mDS_MatLight.Dispose()
                dataB = Nothing

            End If

            ' Clearing the shared field makes Instance build a fresh object, which needs Init
            ' again.
            _TZShadows = Nothing
        End Sub

        ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne changez pas ce code. Mettez le code de nettoyage ci-dessus dans Dispose(disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

End Namespace
