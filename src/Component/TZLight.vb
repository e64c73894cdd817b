' Holds a light component's parameters in one marshalable structure and keeps the engine's shadow
' bookkeeping in step with them. The first Updating call runs Starting, which loads the component
' if needed, registers point and spot lights with the manager's moving detector and checks camera
' distance. Later calls go through Update, which drops shadow resources when the light leaves the
' shadow range and re-registers it once shadows are enabled again. Property setters write straight
' into the structure, which DataLight returns with the actor's current position and direction.
' CompareTo orders lights by type, and lights of the same non-directional type by camera distance.
Imports System.Runtime.InteropServices
Imports SlimDX
Imports ValdeNor.Graphics
Imports ValdeNor.Graphics.TZShadows
Imports Plane = SlimDX.Plane


Namespace Component


    ''' <summary>
    ''' Represents a Light Component
    ''' </summary>
    Public Class TZLight
        Inherits TZComponent
        Implements IComparable

#Region "Description"

#End Region
#Region "Structures"
        ''' <summary>
        ''' Plain data block whose byte size is measured with Marshal.SizeOf, so field order and
        ''' types decide the memory layout. Each Vector3 is followed by one Single, so every pair
        ''' fills four floats (16 bytes). That is the packing the padding note on UNUSED refers to.
        ''' </summary>
        Friend Structure Struct_datalight
            Public Diffuse As Vector3
            Public Falloff As Single
            Public Specular As Vector3
            Public InnerConeAngle As Single
            Public Position As Vector3
            Public OuterConeAngle As Single
            Public Direction As Vector3
            Public Range As Single

            ''' <summary>
            ''' mType, Intensity, Enable and UNUSED form the next four-slot group. A marshaled
            ''' Boolean takes four bytes by default, so Enable fills a full slot.
            ''' </summary>
            Public mType As eLight_Type
            Public Intensity As Single
            Public Enable As Boolean
            Public UNUSED As Single '! UTILISER MINIMUM 4 OCTET ALIGNEMENT / PACK SM4.0
            ''' <summary>
            ''' Six shadow IDs, which are set to -1 whenever shadows are freed or disabled.
            ''' </summary>
            Public LightShadowID As struct_ShadowID
            ''' <summary>
            ''' Computed once per process, when the structure is first used.
            ''' </summary>
            Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Struct_datalight))
        End Structure
#End Region
#Region "Properties"

        Private mDataLight As Struct_datalight

        ''' <summary>
        ''' Neither flag is read or written anywhere in this class.
        ''' </summary>
        Friend mDoRemove As Boolean
        Friend mCanRemove As Boolean

        ''' <summary>
        ''' -1 means the light has no entry in the moving detector. Every add, update and remove
        ''' call below keys on this handle.
        ''' </summary>
        Friend mMovingGUID As Integer = -1
        ''' <summary>
        ''' Chooses which update call Update makes: sphere for point lights, cone for spot lights.
        ''' </summary>
        Friend mMovingType As eMovingDetectorType = eMovingDetectorType.None
        Private mShadow_Enable As Boolean = False
        ''' <summary>
        ''' Set when the light's nearest reach is farther from the active camera than
        ''' Shadow_Distance_Max. While it is set, Update will not register the light for shadows.
        ''' </summary>
        Friend mShadow_TooFar As Boolean = False
        Private _Shadow_Bias As Single
        Private _Shadow_ZNear As Single = 1.0F
        Private _Shadow_NormalOffset As Single
        ''' <summary>
        ''' One entry per shadow ID. The shadow engine frees and resets these entries in Shadow_Free
        ''' and when shadows are disabled.
        ''' </summary>
        Private _ShadowSlotID() As Integer = {-1, -1, -1, -1, -1, -1}
#End Region
#Region "Internal Methods"
        ''' <summary>
        ''' Defaults go through the public setters. mActor is not yet assigned here, so the Range
        ''' and cone setters skip their transform recompute.
        ''' </summary>
        Public Sub New(Name As String)
            MyBase.New(Name, eComponentType.Light)
            mManager.mLog.Write("NEW CLASS: LIGHT (" & Name & ")", eLogState.Creation)
            Diffuse = Color.White
            Specular = Color.White
            Enable = True
            Falloff = 1.0F
            ' Cone angles are stored in radians; 45 and 60 degrees become about 0.785 and 1.047.
            InnerConeAngle = TZGlobal.Maths.DegToRad(45)
            OuterConeAngle = TZGlobal.Maths.DegToRad(60)
            Intensity = 1.0F
            Range = 100
            Type = eLight_Type.Point

            Shadow_Bias = 0.00004

            ' All six IDs start at -1, so a new light owns no shadow map.
            LightShadowID = New struct_ShadowID(-1, -1, -1, -1, -1, -1)
        End Sub

        ''' <summary>
        ''' The object initializer runs after the constructor, so the copied mDataLight replaces
        ''' every default. Shadow_Enable is assigned after it; when it is False, the setter clears
        ''' the copied shadow IDs. The clone keeps the field's default slot array and starts
        ''' unstarted, so Starting registers it on its own.
        ''' </summary>
        Public Overrides Function Clone() As TZComponent
            Return New TZLight(Name) With {.mActor = mActor, .mDataLight = mDataLight, .Shadow_Enable = mShadow_Enable, .mLoaded = mLoaded, .mStarted = False}
        End Function

        Public Overrides Sub Load()

            ' Runs only when the base class reports a pending load.
            If Waiting_For_Load() Then
                '! Modifier bouding volume
                Dim [dim] As Single = mManager.mEngine.EntitiesIcons_Size
                ' Feeding two opposite corners gives a cube centred on the origin with side 2 ×
                ' EntitiesIcons_Size. For example, a size of 0.5 gives bounds from -0.5 to 0.5 on
                ' each axis.
                Geometry_Reset()
                Geometry_Analyze(New Vector3(-[dim], -[dim], -[dim]))
                Geometry_Analyze(New Vector3([dim], [dim], [dim]))

                ' Recomputes the actor transform so its bounds pick up the new geometry before the
                ' load is marked done.
                mActor.Compute_Transform(True, True, False)

                Load_Done()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing unless the light is registered with the moving detector. Otherwise it
        ''' removes the entry, clears the six shadow IDs and returns its slots to the shadow engine.
        ''' Update calls this when the light moves out of shadow range.
        ''' </summary>
        Public Sub Shadow_Free()
            If mMovingGUID <> -1 Then

                ' The light type is converted to the detector type to pick which detector list
                ' holds the entry.
                mManager.mMovingDetector.Remove(mMovingGUID, CType(Type, eMovingDetectorType))
                mMovingGUID = -1

                With mDataLight.LightShadowID
                    .ID_0 = -1
                    .ID_1 = -1
                    .ID_2 = -1
                    .ID_3 = -1
                    .ID_4 = -1
                    .ID_5 = -1
                End With

                mManager.ShadowEngine.Slot_Free_ID(ShadowSlotID)
                mManager.ShadowEngine.Reset_ID(ShadowSlotID)

            End If

        End Sub

        ''' <summary>
        ''' Draws editor helpers only. Lights produce no geometry in the depth pass.
        ''' </summary>
        Friend Overrides Sub Rendering()

            If mManager.mEngine.mDepthPass Then Exit Sub

            If mActor.Show_BoundingBox OrElse mActor.Show_BoundingSphere Then
                ' Return leaves the whole method, so the entity icon below is also skipped when
                ' bounding volumes are hidden.
                If Not mManager.mEngine.Show_BoundingVolume Then Return
                Select Case Type
                    Case eLight_Type.Point
                        ' A point light's reach is a sphere of radius Range around the actor.
                        mManager.mLines.Draw_Sphere(mActor.Position, Range, 64, Color.DodgerBlue, True)
                    Case eLight_Type.Spot
                        ' A spot light's reach is a cone of length Range with the outer
                        ' half-angle, oriented by the actor's absolute matrix.
                        mManager.mLines.Draw_Cone(mActor.Position, mActor.Matrix_Absolut, Range, OuterConeAngle, 20, Color.CornflowerBlue, True)
                End Select
                ' The name is placed halfway up the range; with Range 100 it sits 50 units above
                ' the light.
                mActor.RenderName(mActor.Position + Vector3.Up * Range * 0.5F)
            End If

            If mManager.mEngine.Show_EntitiesIcons Then
                Dim source As eEntitiesSource
                Select Case Type
                    Case eLight_Type.Directional
                        source = eEntitiesSource.DirectionalLight
                    Case eLight_Type.Point
                        source = eEntitiesSource.PointLight
                    Case eLight_Type.Spot
                        source = eEntitiesSource.SpotLight
                End Select
                ' The icon is tinted with the light's diffuse colour.
                mManager.mEngine.Sprite_Billboard_Draw(mManager.mTextures.Texture_Entities, mManager.mTextures.Entities_Source(source), mActor.Position, Diffuse)
            End If
        End Sub

        ''' <summary>
        ''' Called repeatedly by Updating until mStarted becomes True.
        ''' </summary>
        Friend Overrides Sub Starting()
            If Not Loaded Then
                ' A load already in progress makes this call return with mStarted still False, so
                ' the next Updating call tries again.
                If mOnLoad Then Return
                Load()
            End If
            If Not mStarted Then
                mStarted = True
                Select Case Type
                    Case eLight_Type.Point
                        ' Point and spot lights are registered here whether or not shadows are
                        ' enabled. Directional lights are never registered.
                        mMovingGUID = mManager.mMovingDetector.Add(mActor.Bounding_Sphere.Center, mActor.Bounding_Sphere.Radius, mDataLight.Enable)
                        mMovingType = eMovingDetectorType.Point
                    Case eLight_Type.Spot
                        mMovingType = eMovingDetectorType.Cone
                        mMovingGUID = mManager.mMovingDetector.Add_Cone(mActor.Position, mActor.Direction, mDataLight.OuterConeAngle, mDataLight.Range, mDataLight.Enable)

                End Select

                '! VERIFIE SI LA LUMIERE PEUT PROJETER DES OMBRES
                If Type <> eLight_Type.Directional Then
                    ' Unlike Update, the distance is not clamped at zero here. A camera inside the
                    ' range gives a negative value, which is never over the limit.
                    Dim d = Vector3.Distance(Actor.Position, mManager.mEngine.mCamera_Active.Actor.Position)
                    ' Example: camera 150 units away, Range 100, maximum 40. Then 150 − 100 = 50,
                    ' which is over 40, so shadows are marked too far.
                    If d - Range > mManager.mEngine.Shadow_Distance_Max Then
                        mShadow_TooFar = True
                        Return
                    Else
                        mShadow_TooFar = False
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' The first call only starts the light, so Update runs from the next call onward.
        ''' </summary>
        Friend Overrides Sub Updating()
            If Not mStarted Then
                Starting()
                Exit Sub
            End If
            Update()
        End Sub

        Friend Overrides Sub Updating_Render()

        End Sub

        ''' <summary>
        ''' Runs every update after start. It checks shadow distance first, registers the light with
        ''' the moving detector when shadows are wanted, then pushes the current volume.
        ''' </summary>
        Private Sub Update()

            '! Verifie l'éloignment de la camera pour ne pas générer de shadow map trop loin 
            If Type <> eLight_Type.Directional Then
                ' Distance from the camera to the nearest edge of the light's range, floored at
                ' zero. If the camera is 30 units away and Range is 100, the result is 0.
                Dim d = Math.Max(0.0F, Vector3.Distance(Actor.Position, mManager.mEngine.mCamera_Active.Actor.Position) - Range)

                If d > mManager.mEngine.Shadow_Distance_Max Then
                    ' Releasing the detector entry and shadow slots here lets another light use
                    ' them.
                    Shadow_Free()
                    mShadow_TooFar = True
                Else
                    mShadow_TooFar = False
                End If
            End If

            '! Ajoute lumiere au systeme d'ombres
            '! ATTENTION decalage du as le la verification du moving ne traite pas les objets
            If mMovingGUID = -1 AndAlso mDataLight.Enable AndAlso Shadow_Enable AndAlso Not mShadow_TooFar Then
                Select Case Type
                    Case eLight_Type.Point
                        mMovingGUID = mManager.mMovingDetector.Add(mActor.Bounding_Sphere.Center, mActor.Bounding_Sphere.Radius, mDataLight.Enable)
                        mMovingType = eMovingDetectorType.Point
                    Case eLight_Type.Spot
                        mMovingType = eMovingDetectorType.Cone
                        mMovingGUID = mManager.mMovingDetector.Add_Cone(mActor.Position, mActor.Direction, mDataLight.OuterConeAngle, mDataLight.Range, mDataLight.Enable)

                End Select
            End If

            '! UPDATE ==================================================
            Select Case mMovingType
                Case eMovingDetectorType.Point
                    mManager.mMovingDetector.Update(mMovingGUID, mActor.Bounding_Sphere.Center, mActor.Bounding_Sphere.Radius, mDataLight.Enable)
                Case eMovingDetectorType.Cone
                    mManager.mMovingDetector.Update_Cone(mMovingGUID, mActor.Position, mActor.Direction, mDataLight.OuterConeAngle, mDataLight.Range, mDataLight.Enable)
            End Select
        End Sub
#End Region
#Region "Public properties"

        ''' <summary>
        ''' Copies the actor's position and direction into the structure before returning it,
        ''' because the other setters never write those fields. The caller receives a copy of the
        ''' structure.
        ''' </summary>
        Friend ReadOnly Property DataLight As Struct_datalight
            Get
                mDataLight.Position = mActor.Position
                mDataLight.Direction = mActor.Direction
                Return mDataLight
            End Get
        End Property

        ''' <summary>
        ''' Changing the type also moves the detector entry to the matching volume kind, but only
        ''' while the light is registered.
        ''' </summary>
        Public Property Type As eLight_Type
            Get
                Return mDataLight.mType
            End Get
            Set(ByVal Value As eLight_Type)
                '! Remove moving
                If Value <> mMovingType AndAlso mMovingGUID <> -1 Then
                    ' The old entry is removed under the previous volume kind before a new one is
                    ' added.
                    mManager.mMovingDetector.Remove(mMovingGUID, mMovingType)

                    Select Case Value
                        Case eLight_Type.Point
                            mMovingGUID = mManager.mMovingDetector.Add(mActor.Bounding_Sphere.Center, mActor.Bounding_Sphere.Radius, mDataLight.Enable)
                            mMovingType = eMovingDetectorType.Point
                        Case eLight_Type.Spot
                            mMovingType = eMovingDetectorType.Cone
                            mMovingGUID = mManager.mMovingDetector.Add_Cone(mActor.Position, mActor.Direction, mDataLight.OuterConeAngle, mDataLight.Range, mDataLight.Enable)
                        Case eLight_Type.Directional
                            mMovingType = eMovingDetectorType.Direction
                            ' Directional lights have no detector volume, so the handle goes back
                            ' to unregistered.
                            mMovingGUID = -1
                    End Select

                End If

                mDataLight.mType = Value

            End Set
        End Property

        Public Property Falloff As Single
            Get

                Return mDataLight.Falloff
            End Get
            Set(ByVal Value As Single)
                mDataLight.Falloff = Value
            End Set
        End Property

        Public Property InnerConeAngle As Single
            Get

                Return mDataLight.InnerConeAngle
            End Get
            Set(ByVal Value As Single)
                mDataLight.InnerConeAngle = Value
            End Set
        End Property

        ''' <summary>
        ''' Degree view of InnerConeAngle; setting 30 stores about 0.524 radians.
        ''' </summary>
        Public Property InnerConeAngleD As Single
            Get

                Return TZGlobal.Maths.RadtoDeg(mDataLight.InnerConeAngle)
            End Get
            Set(ByVal Value As Single)
                mDataLight.InnerConeAngle = TZGlobal.Maths.DegToRad(Value)
            End Set
        End Property

        Public Property OuterConeAngle As Single
            '?Destiner aux lumiere spot uniquement
            Get
                Return mDataLight.OuterConeAngle
            End Get

            Set(value As Single)
                ' Changing the cone angle recomputes the actor's transform. The guard covers calls
                ' made before an actor is attached, such as from the constructor.
                mDataLight.OuterConeAngle = value
                If mActor Is Nothing Then Return
                mActor.Compute_Transform(False, True, False)
            End Set
        End Property

        ''' <summary>
        ''' Degree view of OuterConeAngle, with the same transform recompute as the radian setter.
        ''' </summary>
        Public Property OuterConeAngleD As Single
            Get

                Return TZGlobal.Maths.RadtoDeg(mDataLight.OuterConeAngle)
            End Get
            Set(ByVal Value As Single)
                mDataLight.OuterConeAngle = TZGlobal.Maths.DegToRad(Value)
                If mActor Is Nothing Then Return
                mActor.Compute_Transform(False, True, False)
            End Set
        End Property

        Public Property Range As Single
            Get
                Return mDataLight.Range
            End Get
            Set(ByVal Value As Single)
                ' Range also drives the drawn sphere and cone and the shadow distance check, so
                ' the transform is recomputed when an actor exists.
                mDataLight.Range = Value
                If mActor Is Nothing Then Return
                mActor.Compute_Transform(False, True, False)
            End Set
        End Property

        Public Property Enable As Boolean
            Get
                Return mDataLight.Enable
            End Get
            Set(ByVal Value As Boolean)
                mDataLight.Enable = Value
            End Set
        End Property

        ''' <summary>
        ''' Measured from the active camera's position to the actor, not to the stored structure
        ''' position.
        ''' </summary>
        Public ReadOnly Property DistanceToCam As Single
            Get
                Return Vector3.Distance(mManager.mEngine.mCamera_Active.Position, mActor.Position)
            End Get
        End Property

        ''' <summary>
        ''' Avoids the square root, so it suits distance ordering but not comparison with real
        ''' distances.
        ''' </summary>
        Public ReadOnly Property DistanceSquaredToCam As Single
            Get
                Return Vector3.DistanceSquared(mManager.mEngine.mCamera_Active.Position, mActor.Position)
            End Get
        End Property

        Public Property Diffuse As Color
            Get
                ' Stored as a Vector3 in the structure and converted back to a Color on every
                ' read.
                Return TZGlobal.Colors.Get_Color(mDataLight.Diffuse)
            End Get
            Set(ByVal Value As Color)
                mDataLight.Diffuse = TZGlobal.Colors.Get_ColorVector3(Value)
            End Set
        End Property

        Public Property Specular As Color
            Get
                Return TZGlobal.Colors.Get_Color(mDataLight.Specular)
            End Get
            Set(ByVal Value As Color)
                mDataLight.Specular = TZGlobal.Colors.Get_ColorVector3(Value)
            End Set
        End Property

        Public Property Intensity As Single
            Get
                Return mDataLight.Intensity
            End Get
            Set(ByVal Value As Single)
                mDataLight.Intensity = Value
            End Set
        End Property

        ''' <summary>
        ''' Turning shadows off clears the IDs and frees slots at once but keeps the detector entry.
        ''' Turning them on only lets Update register the light later.
        ''' </summary>
        Public Property Shadow_Enable As Boolean
            Get
                Return mShadow_Enable
            End Get
            Set
                mShadow_Enable = Value

                If mShadow_Enable = False Then
                    With mDataLight.LightShadowID
                        .ID_0 = -1
                        .ID_1 = -1
                        .ID_2 = -1
                        .ID_3 = -1
                        .ID_4 = -1
                        .ID_5 = -1
                    End With

                    mManager.ShadowEngine.Slot_Free_ID(ShadowSlotID)
                    mManager.ShadowEngine.Reset_ID(ShadowSlotID)
                End If

            End Set
        End Property

        Public Property Shadow_Bias As Single
            Get
                Return _Shadow_Bias
            End Get
            Set(value As Single)
                _Shadow_Bias = value
            End Set
        End Property

        Public Property Shadow_ZNear As Single
            Get
                Return _Shadow_ZNear
            End Get
            Set(value As Single)
                _Shadow_ZNear = value
            End Set
        End Property

        Public Property Shadow_NormalOffset As Single
            Get
                Return _Shadow_NormalOffset
            End Get
            Set(value As Single)
                _Shadow_NormalOffset = value
            End Set
        End Property

        ''' <summary>
        ''' Stored inside mDataLight, so it travels with the structure that DataLight returns.
        ''' </summary>
        Friend Property LightShadowID As struct_ShadowID
            Get
                Return mDataLight.LightShadowID
            End Get
            Set(value As struct_ShadowID)
                mDataLight.LightShadowID = value
            End Set
        End Property


        ''' <summary>
        ''' The array is returned by reference, so changes made through it change this light's
        ''' slots.
        ''' </summary>
        Friend Property ShadowSlotID As Integer()
            Get
                Return _ShadowSlotID
            End Get
            Set(ByVal value As Integer())
                _ShadowSlotID = value
            End Set
        End Property

        ''' <summary>
        ''' Type is set first. A spot light that re-registers during that step uses the previous
        ''' range and outer angle until the next Update sends the new values.
        ''' </summary>
        Public Sub Set_Light(ByVal Type As eLight_Type, ByVal Diffuse As Color, ByVal Specular As Color, ByVal Range As Single, ByVal Intensity As Single, ByVal Enable As Boolean, ByVal InnerConeAngleD As Single, ByVal OuterConeAngleD As Single, ByVal Falloff As Single)
            Me.Type = Type
            Me.Diffuse = Diffuse
            Me.Specular = Specular
            Me.Range = Range
            Me.Intensity = Intensity
            Me.Enable = Enable
            Me.InnerConeAngleD = InnerConeAngleD
            Me.OuterConeAngleD = OuterConeAngleD
            Me.Falloff = Falloff

        End Sub
#End Region
#Region "Disposing"

        ''' <summary>
        ''' Removes the detector entry and marks the light unregistered before the base class
        ''' completes the unload.
        ''' </summary>
        Public Overrides Sub Unload()
            If Waiting_For_UnLoad() Then
                mManager.mMovingDetector.Remove(mMovingGUID, CType(Type, eMovingDetectorType))
                mMovingGUID = -1
                Unload_Done()
            End If

        End Sub

        ''' <summary>
        ''' Only a managed dispose unloads. A finaliser call, where disposing is False, does nothing
        ''' here.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If disposing Then
                Unload()
            End If
        End Sub
#End Region
#Region "Icomparer"

        ''' <summary>
        ''' Sort key: lower type value first (directional 0, point 1, spot 2). Same-type point or
        ''' spot lights are ordered nearest to the camera first, and two directional lights rank
        ''' equal. DirectCast throws if obj is not a TZLight.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

            'cast l'objet en light
            Dim mother As TZLight = DirectCast(obj, TZLight)

            'si type directional
            'restera placé prioritaire par rapport au autre

            'priorité en fonction du type 
            '[0] sun light (directional)
            '[1] point light
            '[2] spot light


            'si les lumière sont du même type alors calculer 
            'si son thing du type directional

            If CInt(Me.Type) > CInt(mother.mDataLight.mType) Then

                ' A larger type value sorts after the other light.
                Return 1

            ElseIf (Me.Type <> eLight_Type.Directional And mother.Type <> eLight_Type.Directional) AndAlso Me.Type = mother.Type Then
                ' Uses the stored structure positions, which are refreshed only when DataLight is
                ' read. Example: camera at the origin, this light at 10 units and the other at 20
                ' gives -1, so this light sorts first.
                Return Vector3.Distance(TZEngine.Instance.mCamera_Active.Position, Me.mDataLight.Position).CompareTo(Vector3.Distance(TZEngine.Instance.mCamera_Active.Position, mother.mDataLight.Position))

            ElseIf Me.Type = mother.Type Then

                ' Two directional lights rank equal.
                Return 0

            Else

                ' Reached only when this light's type value is lower, so it sorts before the other
                ' light.
                Return -1

            End If

        End Function
#End Region
    End Class

End Namespace
