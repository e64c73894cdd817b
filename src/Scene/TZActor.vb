Imports System.Runtime.CompilerServices
Namespace Scene
''' <summary>
''' Permet de créer des acteurs réutilisables dans la scène avec une transformation hiérarchique et des propriétés communes.
''' </summary>
''' <remarks>La classe TZActor est le fondement de toutes les autres entité dans une scène ValdeNor, elle gére toutes
''' les relations et transformations. La plupart des fonctions sont thread-safe pour autant qu'elle ne soit pas 
''' contenu dans une autre class non thread-safe.</remarks>
<DebuggerDisplay("Name: {Name} , Loaded: {Loaded}, Components: {Components_Contained}")> Public Class TZActor
    Implements IDisposable, IComparable

#Region "Declare"
    Friend mParent As TZActor
    Friend mChildren As List(Of TZActor)

    Private mTarget As TZActor

    Private mRotation As Quaternion
    Private mAngles As Vector3

    Private mUseQuaternion As Boolean
    Private mPosition As Vector3
    Private mScale As Vector3
    Private mPivot As Vector3

    Private mVelocity As Vector3

    Private mMatrix_Absolut As Matrix
    Private mMatrix_Relative As Matrix
    ''' <summary>
    ''' False means the matrices are stale; Transform_Down recomputes only in that state.
    ''' </summary>
    Friend mTransformed As Boolean

    ''' <summary>
    ''' The constructor overrides this to False, so only actors that set it, such as sub-mesh
    ''' actors, inherit parent scaling.
    ''' </summary>
    Private mInherit_Parent_Scaling As Boolean = True

    Private mModified_Pivot As Boolean
    Private mModified_Rotation As Boolean
    Private mModified_Translation As Boolean
    Private mModified_Scale As Boolean

    ''' <summary>
    ''' Cached pivot, rotation, scale and translation matrices. Each is rebuilt only when its
    ''' mModified_ flag is raised, then combined in Transform_Down.
    ''' </summary>
    Friend P, R, S, T As Matrix

    Friend mGeometry_BoundingBox As Geometry.Cube
    Friend mGeometry_BoundingSphere As Geometry.Sphere

    Friend mGeometry_Components As Geometry.Cube
    Friend mGeometry_Components_Computed As Boolean = False
    Friend mGeometry_Computed As Boolean = False

    Private mName As String

    Private mComponents As List(Of Component.TZComponent)

    Private mLoaded As Boolean
    Private mOnLoad As Boolean = False

    Private mStarted As Boolean        'Flag qui passe true si l'acteur à été start

    Friend mVisible As Boolean         'Permet de définir si l'acteur doit est considéré comme visible avant les calculs de la Frustrum Culling
    Friend mIsVisible As Boolean       'Permet de définir si l'acteur doit etre render dans la scene
    ''' <summary>
    ''' Written by Check_IsVisible_Light and read by Render during shadow passes.
    ''' </summary>
    Friend mIsVisibleByLight As Boolean

    ''' <summary>
    ''' Also used as the loop variable in Transform_Down and the Matrix_Absolut setter, so it is
    ''' shared between those calls.
    ''' </summary>
    Private mChild As TZActor 'child temporaire pour la normalisation du transform

    Private temp_Light() As Component.TZLight
    ''' <summary>
    ''' One flag per eComponentType value, indexed by the enum's integer value.
    ''' </summary>
    Friend mHaveComponent As List(Of Boolean)

    Friend mCurrentScene As TZScene

    Private ReadOnly Manager As Manager.TZManager

    Private mLookingTarget As Boolean = False
    Private mTargetLook As Vector3
    Friend mSubMeshAdded As Boolean = False

    ''' <summary>
    ''' Set through the mesh sphere test; sub-mesh children read their parent's flag to skip their
    ''' own test.
    ''' </summary>
    Friend mTotalyVisible As Boolean = False

    Private mLockChild As New Object
    Private mLockComponent As New Object
    Private mLockMatrix As New Object
    Private mLockBounding As New Object

    Friend Indices(1) As Vector3
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Création d'un actor
    ''' </summary>
    ''' <param name="Name">Nom de l'actor</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub New(Name As String)
        Me.Manager = Global.ValdeNor.Manager.TZManager.Instance
        mName = Name
        mComponents = New List(Of Component.TZComponent)
        mLoaded = False
        mUseQuaternion = False
        mIsVisible = False
        mIsVisibleByLight = False

        mChildren = New List(Of TZActor)()

        mRotation = Quaternion.Identity

        mMatrix_Relative = Matrix.Identity
        mMatrix_Absolut = Matrix.Identity

        mScale = New Vector3(1.0F, 1.0F, 1.0F)
        mPosition = New Vector3(0.0F, 0.0F, 0.0F)
        mAngles = New Vector3(0.0F, 0.0F, 0.0F)
        mPivot = New Vector3(0.0F, 0.0F, 0.0F)

        mGeometry_BoundingBox.Reset()
        mGeometry_BoundingSphere.Reset()

        mHaveComponent = New List(Of Boolean)
        ' The list size must equal the number of enum values for the flag indexing to hold.
        For i As Integer = 0 To [Enum].GetValues(GetType(eComponentType)).Length - 1
            mHaveComponent.Add(False)
        Next
        mVisible = True
        mIsVisible = True

        mInherit_Parent_Scaling = False

        ' P, R, S and T start as all-zero matrices. Raising all four flags makes the first
        ' Transform_Down build every one of them.
        Modified_Transform(True, True, True, True)
        mGeometry_Components.Reset()
    End Sub

    ''' <summary>
    ''' Création d'un actor et ajout d'un composant
    ''' </summary>
    ''' <param name="Name">Nom de l'actor</param>
    ''' <param name="Component">Composant de l'actor</param>
    Public Sub New(Name As String, Component As Component.TZComponent)
        Me.New(Name)
        'On ajoute le composant
        Add_Component(Component)
    End Sub

#End Region

#Region "Modified Transform"
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Modified_Transform(Optional Translation As Boolean = False, Optional Rotation As Boolean = False, Optional Scale As Boolean = False, Optional Pivot As Boolean = False)
        If Translation = True Then mModified_Translation = True
        If Rotation = True Then mModified_Rotation = True
        If Scale = True Then mModified_Scale = True
        If Pivot = True Then mModified_Pivot = True
        If Translation OrElse Rotation Or Scale OrElse Pivot Then Compute_Transform(True, False, True)
    End Sub
#End Region

#Region "Name_Clone"

    ''' <summary>
    ''' Nom de l'actor
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    '''  Changer le nom de l'actor
    ''' </summary>
    ''' <param name="NewName">Nouvelle nom</param>
    Public Sub Rename(NewName As String)
        mName = NewName
    End Sub


    Public Function Clone(Name As String) As TZActor
        Return Clone(Name, False, False)
    End Function

    Public Function Clone(Name As String, Hidden As Boolean) As TZActor
        Return Clone(Name, Hidden, False)
    End Function

    ''' <summary>
    ''' Cloner un acteur
    ''' </summary>
    ''' <param name="Name">Nom de l'acteur cloné</param>
    ''' <param name="Hidden">Indique si l'acteur doit rester confiné dans la scene s'il est attaché à un acteur contennu dans la scene</param>
    ''' <param name="CloneComponents">Renvoie faux si l'acteur cloné ne partage pas ses composants avec l'original</param>
    ''' <returns>Nouvelle instance de la classe TZActor</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Clone(Name As String, Hidden As Boolean, CloneComponents As Boolean) As TZActor

        Dim Result As New TZActor(Name)
        With Result
            ' The cached matrices, dirty flags and bounds are copied, so the clone matches the
            ' source without a rebuild.
            .Immediate_Transform = Immediate_Transform
            .mInherit_Parent_Scaling = mInherit_Parent_Scaling
            .mPivot = mPivot
            .S = S
            .P = P
            .R = R
            .mMatrix_Absolut = mMatrix_Absolut
            .mMatrix_Relative = mMatrix_Relative
            .mPosition = mPosition
            .mScale = mScale
            .mAngles = mAngles
            .mRotation = mRotation
            .mUseQuaternion = mUseQuaternion
            .mCurrentScene = mCurrentScene
            ' The clone points to the same parent but is not added to that parent's child list.
            ' Attach or Add_Child is needed to place it in the tree.
            .mParent = mParent
            .mTransformed = mTransformed
            .mModified_Pivot = mModified_Pivot
            .mModified_Translation = mModified_Translation
            .mModified_Rotation = mModified_Rotation
            .mModified_Scale = mModified_Scale
            .Show_BoundingBox = Show_BoundingBox
            .Show_BoundingSphere = Show_BoundingSphere
            .Show_Skeletal = Show_Skeletal
            .T = T
            .Tag = Tag
            .Target = Target
            If Hidden Then
                .mVisible = False
            Else
                .mVisible = mVisible
            End If

            .mGeometry_BoundingSphere = mGeometry_BoundingSphere
            .mGeometry_BoundingBox = mGeometry_BoundingBox
            .mGeometry_Computed = mGeometry_Computed
            .mGeometry_Components_Computed = mGeometry_Components_Computed
            .mGeometry_Components = mGeometry_Components
            .mSubMeshAdded = mSubMeshAdded

            Dim Exist As Boolean
            'Ajout des composants
            For i As Integer = 0 To mComponents.Count - 1
                ' Without CloneComponents the same component instances are shared, and
                ' Add_Component makes each one point to the clone as its owner.
                If CloneComponents Then
                    .Add_Component(mComponents(i).Clone)
                Else
                    .Add_Component(mComponents(i))
                End If
            Next
            'Ajout des children
            For i As Integer = 0 To mChildren.Count - 1
                ' Sub-mesh children are skipped: the clone's own mesh components have already
                ' made them. Exist is True when the clone has no child with this name.
                If mChildren(i).HaveComponent(eComponentType.SubMesh) Then Continue For
                Exist = True
                For j As Integer = 0 To Result.mChildren.Count - 1
                    If .mChildren(j).Name = mChildren(i).Name Then
                        Exist = False
                        Exit For
                    End If
                Next

                ' Children are cloned recursively under their own names, never hidden, with the
                ' same CloneComponents choice.
                If Exist Then .Add_Child(mChildren(i).Clone(mChildren(i).Name, False, CloneComponents))
            Next

        End With
        Return Result
    End Function
#End Region

#Region "Scale"

    ''' <summary>
    ''' Definit si l'acteur est en mode immediate transform, si non vrait le changement de transformation sera executé pendant la phase d'update
    ''' </summary>
    Public Property Immediate_Transform As Boolean = True

    Private mLockTransformDown As New Object

    ''' <summary>
    ''' Coefficient de mise à l'échelle , indique si c'est le cas, le caractère a l'échelle 1
    ''' </summary>
    Public Property Scale As Vector3
        Get
            Return mScale
        End Get
        Set(value As Vector3)
            If mScale = value Then Return
            mScale = value
            Modified_Transform(False, False, True, False)
        End Set
    End Property

#Region "Scale Set"

    ''' <summary>
    ''' Met à jour le coefficient de mise à l'échelle , indique si le caractère est 1.5 plus grand en X, 1.5 en Y et deux fois plus épais en Z
    ''' </summary>
    ''' <param name="X">Coefficient sur l'axe X</param>
    ''' <param name="Y">Coefficient sur l'axe Y</param>
    ''' <param name="Z">Coefficient sur l'axe Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scaling(X As Single, Y As Single, Z As Single)
        If mScale = New Vector3(X, Y, Z) Then Return
        mScale.X = X
        mScale.Y = Y
        mScale.Z = Z
        Modified_Transform(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Met à jour le coefficient de mise à l'échelle , indique si le caractère est 1.5 plus grand en X.
    ''' </summary>
    ''' <param name="X">Coefficient sur l'axe X</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_X(X As Single)
        If mScale.X = X Then Return
        mScale.X = X
        Modified_Transform(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Met à jour le coefficient de mise à l'échelle , indique si le caractère est 1.5 plus grand en Y.
    ''' </summary>
    ''' <param name="Y">Coefficient sur l'axe Y</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_Y(Y As Single)
        If mScale.Y = Y Then Return
        mScale.Y = Y
        Modified_Transform(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Met à jour le coefficient de mise à l'échelle , indique si le caractère est 2 fois plus épais en Z
    ''' </summary>
    ''' <param name="Z">Coefficient sur l'axe Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_Z(Z As Single)
        If mScale.Z = Z Then Return
        mScale.Z = Z
        Modified_Transform(False, False, True, False)
    End Sub
#End Region

#Region "Scale Step"

    ''' <summary>
    ''' Ajoute au coefficient de mise à l'échelle , indique si le caractère est 1.5 plus grand en X, 1.5 en Y et deux fois plus épais en Z
    ''' </summary>
    ''' <param name="X">Ajoute au coefficient sur l'axe X</param>
    ''' <param name="Y">Ajoute au coefficient sur l'axe Y</param>
    ''' <param name="Z">Ajoute au coefficient sur l'axe Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_Step(X As Single, Y As Single, Z As Single)
        If New Vector3(X, Y, Z) = Vector3.Zero Then Return
        mScale.X += X
        mScale.Y += Y
        mScale.Z += Z
        Modified_Transform(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Ajoute au coefficient de mise à l'échelle , indique si le caractère est plus grand en X.
    ''' </summary>
    ''' <param name="X">Ajoute au coefficient sur l'axe X</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_StepX(X As Single)
        If X = 0 Then Return
        mScale.X += X
        Modified_Transform(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Ajoute au coefficient de mise à l'échelle , indique si le caractère est plus grand en Y.
    ''' </summary>
    ''' <param name="Y">Ajoute au coefficient sur l'axe Y</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_StepY(Y As Single)
        If Y = 0 Then Return
        mScale.Y += Y
        Modified_Transform(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Ajoute au coefficient de mise à l'échelle , indique si le caractère est plus épais en Z
    ''' </summary>
    ''' <param name="Z">Ajoute au coefficient sur l'axe Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Scale_StepZ(Z As Single)
        If Z = 0 Then Return
        mScale.Z += Z
        Modified_Transform(False, False, True, False)
    End Sub
#End Region

#End Region

#Region "Position"

    ''' <summary>
    ''' Position d'un acteur dans le monde 3D
    ''' </summary>
    ''' <value>Position absolut de l'acteur</value>
    ''' <returns>Retourne la position absolut de l'acteur</returns>
    Public Overridable Property Position As Vector3
        Get
            ' The getter returns the world translation from the absolute matrix, while the setter
            ' writes the relative position. With a parent at (10,0,0) and no rotation or scale,
            ' setting (1,0,0) reads back as (11,0,0). With Immediate_Transform False, the last
            ' computed value is returned.
            If Immediate_Transform Then Transform_Down()
            Return New Vector3(mMatrix_Absolut.M41, mMatrix_Absolut.M42, mMatrix_Absolut.M43)
        End Get
        Set(value As Vector3)
            If mPosition = value Then
                mVelocity = Vector3.Zero
                Return
            End If
            ' Velocity is the change of relative position made by this call; moving from (2,0,0)
            ' to (5,0,0) gives (3,0,0). Setting the same value resets it to zero.
            mVelocity = value - mPosition
            mPosition = value
            Modified_Transform(True, False, False, False)
        End Set
    End Property

    ''' <summary>
    ''' Vitesse de déplacement total de l'acteur (X,Y,Z)
    ''' </summary>
    ''' <returns>Retourne la vitesse deplacement total de l'acteur (X,Y,Z)</returns>
    Public ReadOnly Property Velocity As Vector3
        Get
            Return mVelocity
        End Get
    End Property

    ''' <summary>
    ''' Position relative de l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <returns>Retourne la position relative de l'acteur par rapport à ses parents</returns>
    Public Overridable Property Position_Relative As Vector3
        Get
            If Immediate_Transform Then Transform_Down()
            Return mPosition
        End Get
        Set(value As Vector3)
            If mPosition = value Then
                mVelocity = Vector3.Zero
                Return
            End If
            mVelocity = value - mPosition
            mPosition = value
            Modified_Transform(True, False, False, False)
        End Set
    End Property

#Region "Translate_Position"

    ''' <summary>
    ''' Translation de l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="X">Translation sur l'axe du X</param>
    ''' <param name="Y">Translation sur l'axe du Y</param>
    ''' <param name="Z">Translation sur l'axe du Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate(X As Single, Y As Single, Z As Single)
        If mPosition = New Vector3(X, Y, Z) Then
            mVelocity = Vector3.Zero
            Return
        End If
        mVelocity = New Vector3(X, Y, Z) - mPosition
        mPosition.X = X
        mPosition.Y = Y
        mPosition.Z = Z
        Modified_Transform(True, False, False, False)
    End Sub
#End Region

#Region "Translation incrémental Méthodes"

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="dX">Translation sur l'axe du X</param>
    ''' <param name="dY">Translation sur l'axe du Y</param>
    ''' <param name="dZ">Translation sur l'axe du Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_Step(dX As Single, dY As Single, dZ As Single)
        If New Vector3(dX, dY, dZ) = Vector3.Zero Then Return
        ' For steps, the velocity is the step itself, not an accumulated total.
        mVelocity = New Vector3(dX, dY, dZ)
        mPosition.X += dX
        mPosition.Y += dY
        mPosition.Z += dZ
        Modified_Transform(True, False, False, False)
    End Sub

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="X">Translation sur l'axe du X</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_X(X As Single)
        If mPosition.X = X Then Return
        ' Only this axis of the velocity is updated, and an equal value returns without touching
        ' it; the other axes keep their last values.
        mVelocity.X = X - mPosition.X
        mPosition.X = X
        Modified_Transform(True, False, False, False)
    End Sub

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="Y">Translation sur l'axe du Y</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_Y(Y As Single)
        If mPosition.Y = Y Then Return
        mVelocity.Y = Y - mPosition.Y
        mPosition.Y = Y
        Modified_Transform(True, False, False, False)
    End Sub

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="Z">Translation sur l'axe du Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_Z(Z As Single)
        If mPosition.Z = Z Then Return
        mVelocity.Z = Z - mPosition.Z
        mPosition.Z = Z
        Modified_Transform(True, False, False, False)
    End Sub

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="dX">Translation sur l'axe du X</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_StepX(dX As Single)
        If dX = 0 Then Return
        mVelocity.X = dX
        mPosition.X += dX
        Modified_Transform(True, False, False, False)
    End Sub

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="dY">Translation sur l'axe du Y</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_StepY(dY As Single)
        If dY = 0 Then Return
        mVelocity.Y = dY
        mPosition.Y += dY
        Modified_Transform(True, False, False, False)
    End Sub

    ''' <summary>
    ''' Ajoute une translation à l'acteur dans le monde 3D par rapport à ses parents
    ''' </summary>
    ''' <param name="dZ">Translation sur l'axe du Z</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Translate_StepZ(dZ As Single)
        If dZ = 0 Then Return
        mVelocity.Z = dZ
        mPosition.Z += dZ
        Modified_Transform(True, False, False, False)
    End Sub
#End Region

    ''' <summary>
    ''' Retourne la matrice de translation de l'acteur projeter vers le minde 3D
    ''' </summary>
    ''' <returns>Retourne la matrice de translation</returns>
    Public ReadOnly Property Matrix_Translation As Matrix
        Get
            Transform_Down()
            Return T
        End Get
    End Property
#End Region

#Region "Rotation"
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Rustine_Camera()
        If HaveComponent(eComponentType.Camera) Then
            ' The view is the inverse of the actor's rotation, built as Transform_Down builds R
            ' (mAngles.X is the pitch, Y the yaw).
            If mUseQuaternion Then
                GetCamera.Correct_Camera(Quaternion.Conjugate(mRotation))
            Else
                GetCamera.Correct_Camera(Quaternion.Conjugate(Quaternion.RotationYawPitchRoll(mAngles.Y, mAngles.X, mAngles.Z)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Défini ou retourne l'angle de rotation contenu dans un quaternion (en Radian)
    ''' </summary>
    Public Property RotationQ As Quaternion
        Get
            Transform_Down()
            ' This is built from Angles, which adds the parent's angles, so it is not mRotation.
            ' The relative quaternion is returned by RotationQ_Relative.
            Return Quaternion.FromEuler(Angles)
        End Get
        Set(value As Quaternion)
            If mRotation = value Then Return
            mRotation = value
            Modified_Transform(False, True, False, False)
            ' mUseQuaternion must be set before Rustine_Camera, which reads it to choose the
            ' rotation source for the camera.
            mUseQuaternion = True
            Rustine_Camera()
        End Set
    End Property

    ''' <summary>
    ''' Défini ou retourne l'angle relatif de rotation contenu dans un quaternion (en Radian)
    ''' </summary>
    Public Property RotationQ_Relative As Quaternion
        Get
            Transform_Down()
            Return mRotation
        End Get
        Set(value As Quaternion)
            If mRotation = value Then Return
            mRotation = value
            Modified_Transform(False, True, False, False)
            mUseQuaternion = True
            Rustine_Camera()
        End Set
    End Property

    ''' <summary>
    ''' Angle de rotation en Radian pour chacun des axes cartésiens (X,Y,Z)
    ''' </summary>
    Public Property Angles As Vector3
        Get
            If Immediate_Transform Then Transform_Down()
            ' Parent angles are summed component by component, not composed as rotations. A parent
            ' at (0, 0.5, 0) with a child at (0, 0.25, 0) gives (0, 0.75, 0).
            Return mAngles + If(mParent IsNot Nothing, mParent.Angles, Vector3.Zero)
        End Get
        Set(value As Vector3)
            If mAngles = value Then Return
            mAngles = value
            Modified_Transform(False, True, False, False)
            mUseQuaternion = False
            Rustine_Camera()
        End Set
    End Property

    ''' <summary>
    ''' Angle relatif de rotation en Radian pour chacun des axes cartésiens (X,Y,Z)
    ''' </summary>
    Public Property Angles_Relative As Vector3
        Get
            If Immediate_Transform Then Transform_Down()
            Return mAngles
        End Get
        Set(value As Vector3)
            If mAngles = value Then Return
            mAngles = value
            Modified_Transform(False, True, False, False)
            mUseQuaternion = False
            Rustine_Camera()
        End Set
    End Property

    ''' <summary>
    ''' Angle de rotation en Degree pour chacun des axes cartésiens (X,Y,Z)
    ''' </summary>
    Public Property Rotation As Vector3
        Get
            If Immediate_Transform Then Transform_Down()
            ' Only the relative angles are converted; the parent's rotation is not included.
            Return New Vector3(TZGlobal.Maths.RadtoDeg(mAngles.X),
                               TZGlobal.Maths.RadtoDeg(mAngles.Y),
                               TZGlobal.Maths.RadtoDeg(mAngles.Z))
        End Get
        Set(value As Vector3)
            Dim Temp_Angles As Vector3 = New Vector3(TZGlobal.Maths.DegToRad(value.X),
                                                     TZGlobal.Maths.DegToRad(value.Y),
                                                     TZGlobal.Maths.DegToRad(value.Z))
            If mAngles = Temp_Angles Then Return

            mAngles = Temp_Angles
            Modified_Transform(False, True, False, False)
            mUseQuaternion = False
            Rustine_Camera()
        End Set
    End Property

#Region "Rotation Step"

    ''' <summary>
    ''' Ajoute une rotation en degre pour chacun des axes 
    ''' </summary>
    ''' <param name="dX">Rotation sur l'axe du X en Degree</param>
    ''' <param name="dY">Rotation sur l'axe du Y en Degree</param>
    ''' <param name="dZ">Rotation sur l'axe du Z en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_Step(dX As Single, dY As Single, dZ As Single)
        If New Vector3(dX, dY, dZ) = Vector3.Zero Then Return
        mAngles.X += TZGlobal.Maths.DegToRad(dX)
        mAngles.Y += TZGlobal.Maths.DegToRad(dY)
        mAngles.Z += TZGlobal.Maths.DegToRad(dZ)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub
#End Region

#Region "Rotation Set"
    ''' <summary>
    ''' Definit la rotation en degre pour l'axe du X 
    ''' </summary>
    ''' <param name="X">Rotation sur l'axe du X en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_X(X As Single)
        ' The comparison is done in radians after conversion, so setting the same degree value
        ' does not mark the rotation dirty.
        If mAngles.X = TZGlobal.Maths.DegToRad(X) Then Return
        mAngles.X = TZGlobal.Maths.DegToRad(X)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub

    ''' <summary>
    ''' Definit la rotation en degre pour l'axe du Y
    ''' </summary>
    ''' <param name="Y">Rotation sur l'axe du Y en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_Y(Y As Single)
        If mAngles.Y = TZGlobal.Maths.DegToRad(Y) Then Return
        mAngles.Y = TZGlobal.Maths.DegToRad(Y)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub

    ''' <summary>
    ''' Definit la rotation en degre pour l'axe du Z
    ''' </summary>
    ''' <param name="Z">Rotation sur l'axe du Z en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_Z(Z As Single)
        If mAngles.Z = TZGlobal.Maths.DegToRad(Z) Then Return
        mAngles.Z = TZGlobal.Maths.DegToRad(Z)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub
#End Region

#Region "Rotation Step Methodes"

    ''' <summary>
    ''' Ajoute une rotation en degre sur l'axe du X
    ''' </summary>
    ''' <param name="dX">Rotation sur l'axe du X en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_StepX(dX As Single)
        If dX = 0 Then Return
        mAngles.X += TZGlobal.Maths.DegToRad(dX)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub

    ''' <summary>
    ''' Ajoute une rotation en degre sur l'axe du Y
    ''' </summary>
    ''' <param name="dY">Rotation sur l'axe du Y en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_StepY(dY As Single)
        If dY = 0 Then Return
        mAngles.Y += TZGlobal.Maths.DegToRad(dY)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub

    ''' <summary>
    ''' Ajoute une rotation en degre sur l'axe du Z
    ''' </summary>
    ''' <param name="dZ">Rotation sur l'axe du Z en Degree</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_StepZ(dZ As Single)
        If dZ = 0 Then Return
        mAngles.Z += TZGlobal.Maths.DegToRad(dZ)
        Modified_Transform(False, True, False, False)
        mUseQuaternion = False
        Rustine_Camera()
    End Sub
#End Region

    ''' <summary>
    ''' Retourne une matrice de rotation en angle d'Euler (Pitch, Yaw, Roll)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Matrix_Rotation As Matrix
        Get
            Transform_Down()
            Return R
        End Get
    End Property

#End Region

#Region "Parent"

    ''' <summary>
    ''' Retourne le parent de l'actor
    ''' </summary>
    ''' <value></value>
    ''' <returns>Parent de l'actor, sinon retourne nothing</returns>
    Public ReadOnly Property Parent As TZActor
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Permet de savoir si l'actor à un parent
    ''' </summary>
    ''' <returns>Retourne vrait si cet acteur est associé à un acteur parent</returns>
    Public Function Have_Parent() As Boolean
        Return Not (mParent Is Nothing)
    End Function

#End Region

#Region "Look at target (node)"

    ''' <summary>
    ''' Défini la cible à regarder
    ''' </summary>
    ''' <returns>Retourn l'objectif actuel vers lequel l'acteur regarde</returns>
    ''' <remarks>La target c'est la node qui détermine une valeur affectant sa rotation</remarks>
    Public Property Target As TZActor
        Get
            Return mTarget
        End Get
        Set(value As TZActor)
            mTarget = value
            Compute_Transform(True, False, True)
        End Set
    End Property

#End Region

#Region "Liaison entre deux acteur"

#Region "Attachement/Detachement de l'actor dans l'arboresence"

    ''' <summary>
    ''' Attacher un acteur à un acteur Parent
    ''' </summary>
    ''' <param name="Parent">Acteurs parent où l'acteur doit être attaché</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Attach(Parent As TZActor)

        ' Parent must not be Nothing. The actor is first detached from any previous parent.
        If mParent IsNot Nothing Then mParent.Remove_Child(Me)

        'Ajout l'entité dans les child de l'actor Parent
        Parent.Add_Child(Me)

        'Assigne l'acteur parent à cet acteur
        mParent = Parent

        Compute_Transform(True, False, True)
    End Sub

    ''' <summary>
    ''' Modifie l'acteur parent dans l'arbre comportant l'acteur parent
    ''' </summary>
    ''' <param name="Parent">New parent (uniquement pour faire croire a l'acteur child qu'il a un nouveau parent)</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Parent(Parent As TZActor)
        ' This changes only the reference: neither child list is touched, and the transform is not
        ' marked dirty.
        mParent = Parent
    End Sub
#End Region

#Region "Child"

    ''' <summary>
    ''' Ajoute un acteur child à cet acteur
    ''' </summary>
    ''' <param name="Child">Acteur child</param>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Add_Child(Child As TZActor)
        ' Re-adding a child already in this list does nothing. Child must not be Nothing.
        If Child.mParent Is Me AndAlso mChildren.Contains(Child) Then Exit Sub
        ' Detaching takes the old parent's lock, not this one.
        If Child.mParent IsNot Nothing Then Child.mParent.Remove_Child(Child)
        SyncLock mLockChild
            Child.Set_Parent(Me)
            mChildren.Add(Child)
            ' The child's absolute matrix depends on its new parent, and this actor is marked
            ' dirty so that its next Transform_Down walks the child.
            Child.Compute_Transform(True, False, True)
            Compute_Transform(True, False, True)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Retourne un acteur child par indexation
    ''' </summary>
    ''' <param name="Index">Index de l'acteur child</param>
    ''' <returns>Retourne l'acteur enfant selon l'index donner</returns>
    ''' <remarks>Cette fonction protège contre un index supérieur à la quantité d'actor child et si la list de child ne contient aucun élément</remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Child(Index As Integer) As TZActor
        SyncLock mLockChild
            ' An empty list gives Nothing. For a non-empty list, an index outside 0 to Count-1
            ' raises the List indexer's ArgumentOutOfRangeException.
            If mChildren.Count = 0 Then Return Nothing
            Return mChildren(Index)
        End SyncLock
    End Function

    ''' <summary>
    ''' Retourne un acteur child par son nom
    ''' </summary>
    ''' <param name="Name">Nom de l'actor</param>
    ''' <returns>Retourne l'acteur child selon le nom spécifié</returns>
    ''' <remarks>Si plusieurs acteurs ont le meme nom, ne retourne que le premier, si aucun ne retourne nothing</remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Child(Name As String) As TZActor
        SyncLock mLockChild
            ' FindAll never returns Nothing; the first match in insertion order is returned.
            Dim Result As List(Of TZActor) = mChildren.FindAll(Function(p As TZActor) p.Name = Name)
            If Result IsNot Nothing AndAlso Result.Count > 0 Then
                Return Result(0)
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Retourne tout les acteurs child de cette acteur
    ''' </summary>
    ''' <returns>Null si aucun child</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Childs() As List(Of TZActor)
        SyncLock mLockChild
            ' The live list is returned, not a copy; the lock covers only handing out the
            ' reference.
            Return mChildren
        End SyncLock
    End Function

    ''' <summary>
    ''' Retourne la nombre d'acteur child
    ''' </summary>
    Public ReadOnly Property Child_Count As Integer
        Get
            SyncLock mLockChild
                Return mChildren.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Enleve une acteur child
    ''' </summary>
    ''' <param name="Child">Acteur child à supprimer</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Remove_Child(Child As TZActor)
        SyncLock mLockChild
            mChildren.Remove(Child)
            ' The child's parent link is cleared even when it was not in this list.
            Child.mParent = Nothing
            Child.Compute_Transform(True, False, True)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Enleve tout les acteurs child
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Remove_Children()
        SyncLock mLockChild
            For i As Integer = 0 To mChildren.Count - 1
                mChildren(i).mParent = Nothing
                mChildren(i).Compute_Transform(True, False, True)
            Next
            mChildren.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fait que l'actor child soit maintenant tourné vers l'actor Target
    ''' </summary>
    ''' <param name="Target">Cible à regarder</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub LookatNode(Target As TZActor)
        mTarget = Target
        Compute_Transform(True, False, True)
    End Sub

#End Region

#End Region

#Region "Transformation de la matrice"

#Region "Look at target (regarder dans la direction d'un vector)"

    Public Property LookAt As Vector3
        Get
            Return mTargetLook
        End Get
        Set(value As Vector3)
            mTargetLook = value
            mLookingTarget = True
            Compute_Transform(True, False, True)
        End Set
    End Property

#End Region

#Region "Absolut/Relative"

    ''' <summary>
    ''' Modifier relativement la matrice par rapport a une matrice absolut
    ''' </summary>
    Public WriteOnly Property Matrix_Relative_From_Absolute As Matrix
        Set(value As Matrix)
            If mParent IsNot Nothing Then
                value = Matrix.Invert(mParent.Matrix_Absolut) * value
            End If
            ' Only the translation is copied back into mPosition; rotation and scale are not
            ' written to mAngles or mScale. The value is replaced at the rebuild marked here.
            mMatrix_Relative = value
            mPosition.X = mMatrix_Relative.M41
            mPosition.Y = mMatrix_Relative.M42
            mPosition.Z = mMatrix_Relative.M43
            Modified_Transform(True, False, False, False)
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou definit la matrice de transformation de l'acteur relative par rapport a son parent
    ''' </summary>
    Public Property Matrix_Relative As Matrix
        Get
            Transform_Down()
            Return mMatrix_Relative
        End Get
        Set(value As Matrix)
            SyncLock mLockMatrix

                ' Only the translation is kept: the flag raised below makes the next
                ' Transform_Down rebuild the matrix from S, P, R and T with the new position.
                mMatrix_Relative = value

                ' The old position is kept in mVelocity and subtracted afterwards; going from
                ' (1,0,0) to (4,0,0) gives a velocity of (3,0,0).
                mVelocity = mPosition
                mPosition.X = mMatrix_Relative.M41
                mPosition.Y = mMatrix_Relative.M42
                mPosition.Z = mMatrix_Relative.M43
                mVelocity = mPosition - mVelocity

                Modified_Transform(True, False, False, False)
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou definit la matrice de transformation de l'acteur dans le monde absolut
    ''' </summary>
    Public Property Matrix_Absolut As Matrix
        Get
            Transform_Down()
            Return mMatrix_Absolut
        End Get
        Set(value As Matrix)
            ' The getter brings a dirty actor up to date before the comparison.
            If Matrix_Absolut = value Then Return

            mMatrix_Absolut = value

            ' These three act only as by-reference outputs of Decompose2. Reading them through the
            ' properties runs Transform_Down.
            Dim TempScale As Vector3 = Scale
            Dim TempQuaternion As Quaternion = RotationQ
            Dim TempVector As Vector3 = Position
            ' The parent's part, as Transform_Down applies it, is taken out first, so what is
            ' decomposed is the relative matrix.
            Dim mRelative As Matrix = value * Matrix.Invert(If(mParent Is Nothing OrElse mInherit_Parent_Scaling OrElse mParent.mScale = Vector3.One, Parent_Matrix, Matrix_Unscale))
            mRelative.Decompose2(TempScale, TempQuaternion, TempVector)

            ' The decomposed values go through the public setters, which store them as the
            ' relative position, rotation and scale. This updates velocity and dirty flags and
            ' switches the actor to quaternion mode.
            Position = TempVector
            RotationQ = TempQuaternion
            Scale = TempScale


            Compute_Transform(True, False, True)
            Compute_Bounding()

            ' Children are marked dirty and rebuilt at once so that their absolute matrices
            ' follow. The loop reuses the mChild field.
            For Each mChild In mChildren
                mChild.Compute_Transform(True, False, True)
                mChild.Transform_Down()
            Next
        End Set
    End Property

    Public ReadOnly Property Matrix_Unscale As Matrix
        Get
            ' This needs a parent. It removes the parent's own scale; a parent scale of (2,2,2)
            ' applies a (0.5,0.5,0.5) scaling before the parent's world matrix.
            Return Matrix.Invert(Matrix.Scaling(mParent.Scale)) * mParent.Matrix_Absolut
        End Get
    End Property

    ''' <summary>
    ''' Réinitialise entièrement la transformation comme si jamais une maj avait été effectuée
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Reset_Transform()
        ' This only marks the subtree dirty; nothing is recomputed until Transform_Down runs.
        Compute_Transform(True, False)
        SyncLock mLockChild
            For Each Child In mChildren
                Child.Reset_Transform()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Retourne ou définit la transformation en profondeur (Translator_Down)
    ''' </summary>
    ''' <remarks>En définissant un paramètre, la transformation est appliquer sur ces enfants</remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Transform_Down()

        ' The whole rebuild runs only when the actor is marked dirty. Compute_Bounding at the end
        ' runs on every call and returns early when the bounds are already computed.
        If Not mTransformed Then
            ' The flag is set before the work, so a second call made during the same rebuild skips
            ' the recomputation.
            mTransformed = True
            SyncLock mLockMatrix
                ' A target actor takes precedence over a LookAt vector and over the actor's own
                ' angles. Both positions are relative positions, and world Y is used as up. While
                ' a target is set, mAngles and mRotation are not updated from the result.
                If mTarget IsNot Nothing Then
                    R = Matrix.LookAtLH(mPosition, mTarget.mPosition, New Vector3(0.0F, 1.0F, 0.0F))
                    ' LookAtLH builds a view matrix. The translation row is cleared so that the
                    ' inverse is a pure rotation whose Z row points toward the target.
                    R.M41 = 0
                    R.M42 = 0
                    R.M43 = 0
                    R.Invert()
                ElseIf mLookingTarget Then
                    R = Matrix.LookAtLH(mPosition, mTargetLook, New Vector3(0.0F, 1.0F, 0.0F))
                    R.M41 = 0
                    R.M42 = 0
                    R.M43 = 0
                    R.Invert()
                    ' The LookAt vector is applied once: after this rebuild the actor falls back
                    ' to its angles or quaternion.
                    mLookingTarget = False
                Else
                    ' P, R, S and T are rebuilt only for the parts flagged as modified; the other
                    ' cached matrices are reused unchanged.
                    If mModified_Rotation Then
                        If mUseQuaternion Then
                            R = Matrix.RotationQuaternion(mRotation)
                            ' In quaternion mode mAngles is rederived from mRotation, so both
                            ' representations agree after every rebuild.
                            mAngles = Quaternion.ToEuler(mRotation) * TZGlobal.Maths.DegToRad()
                        Else
                            ' This overload takes (pitch, yaw, roll), so mAngles.X is the pitch, Y
                            ' the yaw and Z the roll.
                            R = Matrix.RotationYawPitchRoll(mAngles.X, mAngles.Y, mAngles.Z)
                            mRotation = Quaternion.FromEuler(mAngles)
                        End If
                        mModified_Rotation = False
                    End If
                End If

                If mModified_Pivot Then
                    P = Matrix.Translation(mPivot)
                    mModified_Pivot = False
                End If

                If mModified_Scale Then
                    S = Matrix.Scaling(mScale)
                    mModified_Scale = False
                End If

                If mModified_Translation Then
                    T = Matrix.Translation(mPosition)
                    mModified_Translation = False
                End If
                ' Row-vector order: scale first, then move the pivot to the origin, rotate, move
                ' it back, then translate. A point sitting at the pivot only moves by T. For
                ' example, with pivot (1,0,0) and scale 1, the point (1,0,0) goes to (0,0,0), is
                ' unchanged by R, returns to (1,0,0), and is then offset by the position. The
                ' pivot is applied after scaling, so it is in scaled local units.
                mMatrix_Relative = S * Matrix.Invert(P) * R * P * T
            End SyncLock

            If mParent IsNot Nothing Then
                ' When the child does not inherit scaling, the inverse of the parent's own scale
                ' is placed in front of the parent's absolute matrix. That absolute matrix starts
                ' with the parent's S, so only the parent's own scale cancels; scales of
                ' grandparents still apply. A parent scale of exactly One skips the inversion
                ' because it would be identity.
                If mInherit_Parent_Scaling OrElse mParent.mScale = Vector3.One Then
                    ' Reading mParent.Matrix_Absolut runs the parent's Transform_Down first, so a
                    ' dirty parent is rebuilt before this product is taken. This actor's flag is
                    ' already set, so the parent's child loop does not recompute it a second time.
                    mMatrix_Absolut = mMatrix_Relative * mParent.Matrix_Absolut
                Else
                    mMatrix_Absolut = mMatrix_Relative * Matrix.Invert(Matrix.Scaling(mParent.Scale)) * mParent.Matrix_Absolut
                End If
            Else
                mMatrix_Absolut = mMatrix_Relative
            End If

            'Vérifie si le component est susceptible d'être affecté par une lumière
            If HaveComponent(eComponentType.SkinnedMesh) OrElse HaveComponent(eComponentType.SubMesh) Then
                If Manager.mMovingDetector.HaveLights Then
                    Manager.mMovingDetector.Checker(New Vector3(mMatrix_Absolut.M41, mMatrix_Absolut.M42, mMatrix_Absolut.M43), mGeometry_BoundingSphere.Radius)
                End If
            End If

            ' Only loaded children are recomputed here. An unloaded child stays dirty until its
            ' own Transform_Down runs. The loop reuses the mChild field.
            For i As Integer = mChildren.Count - 1 To 0 Step -1
                mChild = mChildren(i)
                If mChild.Loaded Then
                    mChild.Compute_Transform(True, False)
                    mChild.Transform_Down()
                End If
            Next
        End If
        ' Bounds are refreshed after the matrices so that the box is transformed with the new
        ' absolute matrix.
        Compute_Bounding()

    End Sub

    ''' <summary>
    ''' Retourne la matrice du parent
    ''' </summary>
    ''' <returns>Retourne une matrice identity si parent est nothing</returns>
    Public ReadOnly Property Parent_Matrix As Matrix
        Get
            If mParent IsNot Nothing Then
                Return mParent.Matrix_Absolut
            Else
                Return Matrix.Identity
            End If
        End Get
    End Property

    ''' <summary>
    ''' Retourne l'angle du parent en Radian
    ''' </summary>
    ''' <returns>Retourne 0,0,0 si aucun parent</returns>
    Public ReadOnly Property Parent_Angles As Vector3
        Get
            If mParent IsNot Nothing Then
                ' This is the recursive sum of all ancestor angles, as in Angles.
                Return mParent.Angles
            Else
                Return Vector3.Zero
            End If
        End Get
    End Property

    ''' <summary>
    ''' Définit que les coordonnées ont été mis à jour et requiert une mise à jour
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Compute_Transform(Matrix As Boolean, Geometry_Components As Boolean, Optional Bounding As Boolean = False)
        ' This only marks state dirty and never recomputes. Matrix=True also invalidates the
        ' bounds, and Geometry_Components=True additionally forces the local component box to be
        ' rebuilt.
        If Matrix Then mTransformed = False
        If Geometry_Components Then mGeometry_Computed = False : mGeometry_Components_Computed = False
        If Matrix Then mGeometry_Computed = False
        If Bounding Then mGeometry_Computed = False
    End Sub

    ''' <summary>
    ''' Définit les bornes de l'acteur (AABB et BoundingSphere)
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Compute_Bounding()
        ' Nothing is computed before Load. When mGeometry_Computed is already set, the current box
        ' and sphere are kept.
        If Not mLoaded OrElse mGeometry_Computed Then Return

        mGeometry_BoundingSphere.Reset()

        ' The component box is accumulated in local space, and only when components changed (see
        ' Compute_Transform with Geometry_Components).
        If Not mGeometry_Components_Computed Then
            mGeometry_Components_Computed = True
            mGeometry_Components.Reset()

            SyncLock mLockComponent
                For i As Integer = 0 To mComponents.Count - 1
                    If mComponents(i).mLoaded Then
                        Select Case mComponents(i).mComponentType
                            Case eComponentType.Light
                                Dim Light As Component.TZLight = CType(mComponents(i), Component.TZLight)
                                ' A spot light contributes its full range along its local
                                ' forward axis (the absolute matrix turns it). Other lights reach
                                ' their range all around.
                                If Light.Type = eLight_Type.Spot Then
                                    mGeometry_Components.Analyze(Vector3.Zero, Light.Range, New Vector3(0, 0, 1))
                                Else
                                    mGeometry_Components.Analyze(Vector3.Zero, Light.Range)
                                End If
                            Case Else
                                mGeometry_Components.Analyze(mComponents(i).Geometry_Min)
                                mGeometry_Components.Analyze(mComponents(i).Geometry_Max)
                        End Select
                    End If
                Next
            End SyncLock
        End If

        ' This flag is True when a previous pass built the box but found the parent unloaded. In
        ' that case the box is not rebuilt, and only the push into the parent below is retried.
        If Not Compute_Parent_Bounding Then
            mGeometry_BoundingBox = mGeometry_Components
            ' The local component box is moved into world space with the absolute matrix, and the
            ' sphere is derived from that box.
            mGeometry_BoundingBox.Set_Matrix(mMatrix_Absolut)
            mGeometry_BoundingSphere.FromCube(mGeometry_BoundingBox)
        End If

        If mParent IsNot Nothing Then
            If mParent.Loaded Then
                ' The parent's box only grows here to enclose the child; it is not shrunk by this
                ' path.
                mParent.mGeometry_BoundingBox.Analyze(mGeometry_BoundingBox)
                mParent.mGeometry_BoundingSphere.FromCube(mParent.mGeometry_BoundingBox)
                mGeometry_Computed = True 'Really useful ?
                Compute_Parent_Bounding = False
            Else
                ' mGeometry_Computed stays False, so the next call retries merging into the parent
                ' once it is loaded.
                Compute_Parent_Bounding = True
            End If
        Else
            mGeometry_Computed = True
        End If

    End Sub
    Private Compute_Parent_Bounding As Boolean = False

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Parent_Compute_Bounding()
        ' This walks up to the root so that every ancestor's box encloses this actor.
        Compute_Bounding()
        If mParent IsNot Nothing Then mParent.Parent_Compute_Bounding()
    End Sub


#Region "Boundings"

    ''' <summary>
    ''' Retourne la Bounding sphere
    ''' </summary>
    Public ReadOnly Property Bounding_Sphere As Geometry.Sphere
        Get
            Return mGeometry_BoundingSphere
        End Get
    End Property

    ''' <summary>
    ''' Retourne la Boundin Box
    ''' </summary>
    Public ReadOnly Property Bounding_Box As Geometry.Cube
        Get
            Return mGeometry_BoundingBox
        End Get
    End Property

#End Region
#End Region

#Region "Orientation Vectors"

    ''' <summary>
    ''' Retourne le vector Right de l'acteur (intéragis avec le vector World.Up)
    ''' </summary>
    ''' <returns>Le vector Right</returns>
    ''' <remarks>Inversement non mutable, résultat immédiat à la transformation matricielle du vector Right</remarks>
    Public ReadOnly Property Right As Vector3
        Get
            ' The vectors are rows of the absolute matrix, not normalized; with a scale of 2 they
            ' have length 2. They are read without a rebuild.
            Return New Vector3(mMatrix_Absolut.M11, mMatrix_Absolut.M12, mMatrix_Absolut.M13)
        End Get
    End Property

    ''' <summary>
    ''' Retourne le vector Up de l'acteur (intéragis avec le vector World.Direction et World.Right)
    ''' </summary>
    ''' <returns>Le vector Up</returns>
    ''' <remarks>Inversement non mutable, résultat immédiat à la transformation matricielle du vector Up</remarks>
    Public ReadOnly Property Up As Vector3
        Get
            Return New Vector3(mMatrix_Absolut.M21, mMatrix_Absolut.M22, mMatrix_Absolut.M23)
        End Get
    End Property

    ''' <summary>
    ''' Retourne le vector Direction de l'acteur (intéragis avec le vector World.Up)
    ''' </summary>
    ''' <returns>Le vector Direction</returns>
    ''' <remarks>Inversement non mutable, résultat immédiat à la transformation matricielle du vector Direction</remarks>
    Public Property Direction As Vector3
        Get
            Return New Vector3(mMatrix_Absolut.M31, mMatrix_Absolut.M32, mMatrix_Absolut.M33)
        End Get
        Set(value As Vector3)
            ' The rows of mMatrix_Absolut are read without running Transform_Down, so they can be
            ' stale, and they include scale.
            If Vector3.IsEqual(New Vector3(mMatrix_Absolut.M31, mMatrix_Absolut.M32, mMatrix_Absolut.M33), value, 6) Then Return
            mMatrix_Absolut.M31 = value.X
            mMatrix_Absolut.M32 = value.Y
            mMatrix_Absolut.M33 = value.Z
            ' The vector is normalized first so that Asin receives a Y within -1 to 1. A direction
            ' of (1,0,0) gives angles (0, π/2, 0), and (0,0,1) gives (0,0,0).
            value.Normalize()
            mAngles.X = Math.Asin(-value.Y)
            mAngles.Y = Math.Atan2(value.X, value.Z)
            mAngles.Z = 0
            ' The new angles drive the rotation only in Euler mode, and this setter does not
            ' change mUseQuaternion.
            Modified_Transform(False, True, False, False)
        End Set
    End Property

#End Region

#Region "Elements Show/Render"
    ''' <summary>
    ''' Affiche la bounding Box
    ''' </summary>
    Public Property Show_BoundingBox As Boolean

    ''' <summary>
    ''' Affiche la bounding sphere
    ''' </summary>
    Public Property Show_BoundingSphere As Boolean

    ''' <summary>
    ''' Affiche le squelette
    ''' </summary>
    Public Property Show_Skeletal As Boolean

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub RenderName()
        ' The name is drawn at the world-space center of the bounding sphere.
        Manager.mEngine.Text_Billboard_Write(Name, Bounding_Sphere.Center)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub RenderName(Position As Vector3)
        Manager.mEngine.Text_Billboard_Write(Name, Position)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub RenderName(Text As String, Position As Vector3)
        Manager.mEngine.Text_Billboard_Write(Text, Position)
    End Sub
#End Region

#Region "Inherit_Parent_Scaling"

    Public Property Inherit_Parent_Scaling As Boolean
        Get
            Return mInherit_Parent_Scaling
        End Get
        Set(value As Boolean)
            ' Changing this does not mark the transform dirty; it takes effect at the next
            ' rebuild.
            mInherit_Parent_Scaling = value
        End Set
    End Property

#End Region

#Region "Pivot"

    Public Property Pivot As Vector3
        Get
            Return mPivot
        End Get
        Set(value As Vector3)
            If mPivot = value Then Return
            mPivot = value
            Modified_Transform(False, False, False, True)
        End Set
    End Property

#End Region

#Region "Pivot in %"

    Public WriteOnly Property Pivot_Percent As Vector3
        Set(value As Vector3)
            ' The pivot is a percentage of the current world-space bounding box; a width of 4 and
            ' X = 50 gives a pivot X of 2. The box is only meaningful after the actor has been
            ' loaded and its bounds computed.
            mPivot = New Vector3((Bounding_Box.Width / 100) * value.X, (Bounding_Box.Height / 100) * value.Y, (Bounding_Box.Depth / 100) * value.Z)
            Modified_Transform(False, False, False, True)
        End Set
    End Property

#End Region

#End Region

#Region "Visibility"

    ''' <summary>
    ''' Permet de savoir si l'acteur va être afficher sur l'écran (ne tient pas compte du child)
    ''' </summary>
    ''' <value>True est consideré comme visible, false ne l'est pas</value>
    ''' <remarks>Cette propriété est utilisée avant tout calcul comme le Frustum ou les BSP, cette propriété peut être utiliser sur un bloc de géométrie qui n'a pas 
    ''' besoin d'une refresh. ex: La reflection dans un milieu aquatique est une scène que a déja été calculé,elle n'est plus considéré lors du calcul
    ''' de visibilité a chaque trame</remarks>
    Public Property Visible As Boolean
        Get
            ' A hidden actor is skipped, together with its subtree, by Render and by both
            ' visibility checks.
            Return mVisible
        End Get
        Set(value As Boolean)
            mVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Indique si l'acteur est affiché après les calcul du Frustum et d'autre Acteur (ne concerne que la visibilité de l'acteur)
    ''' </summary>
    Public ReadOnly Property IsVisible As Boolean
        Get
            Return mIsVisible
        End Get
    End Property

#Region "Verification_Visibility"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function Check_IsVisible_Light(ByRef Camera As Component.TZCamera) As Boolean
        ' The component flags are scanned in enum order, and the first flag that is present
        ' decides. A camera or cloud points always count as visible, a light never does, and a
        ' mesh uses a sphere test. Any other type uses a box test.
        If Not mVisible Then Return False
        For i As Integer = 0 To mHaveComponent.Count - 1
            If mHaveComponent(i) Then
                Select Case i
                    Case eComponentType.Camera
                        mIsVisibleByLight = True
                        Return mIsVisibleByLight
                    Case eComponentType.Mesh
                        If Camera Is Nothing Then
                            mIsVisibleByLight = False
                        Else
                            mIsVisibleByLight = Camera.Frustrum.Sphere_Visible(mGeometry_BoundingSphere.Center, mGeometry_BoundingSphere.Radius)
                        End If
                        ' A visible mesh leaves the scan and still checks the children. A mesh
                        ' outside the frustum returns False without visiting them.
                        If mIsVisibleByLight Then Exit For
                        Return mIsVisibleByLight
                    Case eComponentType.Light
                        mIsVisibleByLight = False
                        Return mIsVisibleByLight
                    Case eComponentType.CloudPoints
                        mIsVisibleByLight = True
                        Return mIsVisibleByLight
                    Case Else
                        If Camera Is Nothing Then
                            mIsVisibleByLight = False
                        Else
                            mIsVisibleByLight = Camera.Frustrum.Box_Visible_Bool(mGeometry_BoundingBox.Min, mGeometry_BoundingBox.Max)
                        End If
                        Return mIsVisibleByLight
                End Select
            End If
        Next

        ' Children can only turn the result to True; this is reached only when no flag decided
        ' earlier or when a mesh was visible.
        For i As Integer = mChildren.Count - 1 To 0 Step -1
            If mChildren(i).Check_IsVisible_Light(Camera) Then mIsVisibleByLight = True
        Next
        Return mIsVisibleByLight
    End Function

    ''' <summary>
    ''' Permet de savoir si l'actor child doit être vérifier pour savoir s'il est visible (choix d'optimisation)
    ''' </summary>
    '''<Remarks>Par défaut Vrait, Faux serait utilisé à partir du moment ou l'acteur aurait beaucoup de child dont ses child se déplace, ex. une queue de plant la pluppart
    ''' du temps l'acteur est déja visible il n'est pas nescessaire de vérifier toute les child.</Remarks>
    Public Property Check_Visible_Child As Boolean = True

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function Check_IsVisible_Thread(ByRef LightArray() As Component.TZLight, ByRef lightIndex As Integer, Camera As Component.TZCamera) As Boolean
        ' A hidden actor returns without resetting mIsVisible and without visiting its subtree, so
        ' those keep their previous values.
        If Not mVisible Then Return False
        mIsVisible = False
        For i As Integer = 0 To mHaveComponent.Count - 1
            If mHaveComponent(i) Then
                Select Case i
                    Case eComponentType.Camera
                        mIsVisible = True
                        Exit For
                    Case eComponentType.SubMesh
                        ' A sub-mesh actor skips its own test when its parent mesh lies entirely
                        ' inside the frustum. Sub-mesh actors are always attached by
                        ' Add_Component, so mParent is set here.
                        If mParent.mTotalyVisible Then
                            mIsVisible = True
                            Exit For
                        End If
                        If Camera IsNot Nothing AndAlso Camera.Frustrum.Box_Visible_Bool(mGeometry_BoundingBox.Min, mGeometry_BoundingBox.Max, mGeometry_BoundingBox.mCache) Then
                            mIsVisible = True
                            Exit For
                        End If
                    Case eComponentType.Mesh
                        ' mTotalyVisible is passed to the sphere test; sub-mesh children read it
                        ' through the parent check above.
                        If Camera IsNot Nothing AndAlso Camera.Frustrum.Sphere_Visible(mGeometry_BoundingSphere.Center, mGeometry_BoundingSphere.Radius, mGeometry_BoundingSphere.mCache, mTotalyVisible) Then
                            mIsVisible = True
                            Exit For
                        End If
                    Case eComponentType.Light
                        If Camera IsNot Nothing AndAlso Camera.Frustrum.Sphere_Visible(mGeometry_BoundingSphere.Center, mGeometry_BoundingSphere.Radius, mGeometry_BoundingSphere.mCache) Then
                            mIsVisible = True
                        End If

                        ' Every enabled light of a visible actor is appended to LightArray. A
                        ' directional light sets mIsVisible, so every later enabled light in this
                        ' loop is appended too.
                        Dim Lights() As Component.TZLight = GetLights()
                        For c As Integer = 0 To Lights.Count - 1
                            If Not Lights(c).Enable Then Continue For
                            If Lights(c).Type = eLight_Type.Directional Then
                                mIsVisible = True
                            End If
                            If mIsVisible Then
                                'Ajouter aux lights activer, cette coordonnee 
                                SyncLock Manager.mEngine.mLockLights
                                    LightArray(lightIndex) = Lights(c)
                                    lightIndex += 1
                                End SyncLock
                            End If
                        Next
                    Case eComponentType.CloudPoints
                        mIsVisible = True
                    Case Else
                        If Camera IsNot Nothing AndAlso Camera.Frustrum.Box_Visible_Bool(mGeometry_BoundingBox.Min, mGeometry_BoundingBox.Max, mGeometry_BoundingBox.mCache) Then
                            mIsVisible = True
                        End If
                End Select
            End If
        Next
        ' With Check_Visible_Child False the children keep their old mIsVisible, and Render skips
        ' any child whose flag is False.
        If Not Check_Visible_Child Then Return mIsVisible
        For i As Integer = mChildren.Count - 1 To 0 Step -1
            ' Every child is visited, with no early exit, so each child's own flags and light
            ' entries are refreshed.
            If mChildren(i).Check_IsVisible_Thread(LightArray, lightIndex, Camera) Then mIsVisible = True
        Next

        Return mIsVisible
    End Function

#End Region

#End Region

#Region "Scene"

    ''' <summary>
    ''' Retourne la scene où l'acteur est chargé
    ''' </summary>
    Public ReadOnly Property Scene As TZScene
        Get
            Return mCurrentScene
        End Get
    End Property

#End Region

#Region "Loaded/Unload"

    ''' <summary>
    ''' Charge l'acteur et ses composants
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Load()

        ' mOnLoad guards against re-entry. Load, Unload and Dispose all refuse to run while it is
        ' set.
        If mLoaded OrElse mOnLoad Then Exit Sub
        mOnLoad = True

        For i As Integer = 0 To mComponents.Count - 1
            ' Each component gets its owner before loading, and each child gets the scene before
            ' loading.
            mComponents(i).mActor = Me
            mComponents(i).Load()
        Next

        For i As Integer = 0 To mChildren.Count - 1
            mChildren(i).mCurrentScene = mCurrentScene
            mChildren(i).Load()
        Next

        mLoaded = True 'true pour forcer le IsLoaded du child à true

        ' mLoaded must already be True here. Transform_Down recomputes only loaded children, and
        ' Compute_Bounding returns early for unloaded actors.
        Transform_Down()
        ' The bounds are merged into every ancestor up to the root.
        Parent_Compute_Bounding()
        mOnLoad = False
    End Sub

    ''' <summary>
    ''' Décharge l'acteur de la mémoire et ses composants
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Unload()
        If Not mLoaded OrElse mOnLoad Then Exit Sub
        mOnLoad = True
        SyncLock mLockComponent
            For i As Integer = 0 To mComponents.Count - 1
                mComponents(i).Unload()
            Next
        End SyncLock
        For i As Integer = 0 To mChildren.Count - 1
            mChildren(i).Unload()
        Next
        mLoaded = False
        ' A reload starts the actor and its components again.
        mStarted = False
        mOnLoad = False
    End Sub

    ''' <summary>
    ''' Retourne vrait si l'acteur est loaded (ne tient pas compte des Child)
    ''' </summary>
    Public ReadOnly Property Loaded As Boolean
        Get
            Return Me.Loaded(False)
        End Get
    End Property

    ''' <summary>
    ''' Retourne vrait si l'acteur est loaded (avec ou sans Child)
    ''' </summary>
    ''' <param name="WithChild">Retourne vrait seulement si acteur et actor child sont load</param>
    ''' <returns></returns>
    Public ReadOnly Property Loaded(WithChild As Boolean) As Boolean
        Get
            ' WithChild checks direct children with Loaded(False) only, so grandchildren are not
            ' considered.
            If Not mLoaded Then Return False
            For i As Integer = 0 To mComponents.Count - 1
                If Not mComponents(i).Loaded Then
                    Return False
                End If
            Next
            If WithChild Then
                For i As Integer = 0 To mChildren.Count - 1
                    If Not mChildren(i).Loaded Then
                        Return False
                    End If
                Next
            End If
            Return True
        End Get
    End Property

#End Region

#Region "Start"
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Start()

        ' Start runs once until Add_Component or Unload clears mStarted. When the actor is not
        ' loaded, this call only loads it and neither starts the children nor calls Starting on
        ' the components.
        If mStarted Then Exit Sub
        mStarted = True

        If Not mLoaded Then
            Load()
        Else
            For i As Integer = 0 To mChildren.Count - 1
                mChildren(i).Start()
            Next
            For i As Integer = 0 To mComponents.Count - 1
                mComponents(i).mActor = Me
                mComponents(i).Starting()
            Next

            ' Both the matrices and the local component box are rebuilt before the first frame.
            Compute_Transform(True, True)
            Transform_Down()
        End If
    End Sub
#End Region


#Region "Update"

    ''' <summary>
    ''' Update additionel pour des informations supplémentaire sur l'acteur
    ''' </summary>
    ''' <param name="Scene"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Update(ByRef Scene As TZScene)
        If Not mLoaded Then Exit Sub

        ' The transform is refreshed before components update so that they read current matrices;
        ' an actor with a target is re-aimed at it each update.
        If mTarget IsNot Nothing Then Compute_Transform(True, False)
        Transform_Down()

        mCurrentScene = Scene

        If Manager.mEngine.Optimize_Parallel_Update_Component Then
            ' In parallel mode components update concurrently, so each Updating must not depend on
            ' another component of the same actor. The lists must not change during the loop.
            Parallel.For(0, mComponents.Count, Sub(index)
                                                   mComponents(index).mActor = Me
                                                   mComponents(index).Updating()
                                               End Sub)
        Else
            For i As Integer = 0 To mComponents.Count - 1
                mComponents(i).mActor = Me
                mComponents(i).Updating()
            Next
        End If
        If Manager.mEngine.Optimize_Parallel_Update_Child Then
            ' A child that a new component left unloaded and unstarted is started (and loaded) here.
            Parallel.For(0, mChildren.Count, Sub(index)
                                                 mChildren(index).Start()
                                                 mChildren(index).Update(mCurrentScene)
                                             End Sub)
        Else
            For i As Integer = 0 To mChildren.Count - 1
                mChildren(i).Start()
                mChildren(i).Update(Scene)
            Next
        End If
    End Sub

#End Region

#Region "Clean Component"
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Clean_Component()
        ' Children are cleaned before this actor's own components.
        For i As Integer = 0 To mChildren.Count - 1
            mChildren(i).Clean_Component()
        Next
        For i As Integer = 0 To mComponents.Count - 1
            mComponents(i).Clean()
        Next
    End Sub
#End Region


#Region "Render"

    ''' <summary>
    ''' Render/Draw le nescessaire pour l'acteur
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Render()
        If Not mLoaded Then Return
        If Not mVisible Then Return

        For i As Integer = 0 To mComponents.Count - 1
            mComponents(i).mActor = Me
            ' Updating_Render runs before Rendering for each component.
            mComponents(i).Updating_Render()
            mComponents(i).Rendering()
        Next

        For i As Integer = 0 To mChildren.Count - 1
            ' In a shadow pass, children are filtered by mIsVisibleByLight; otherwise they are
            ' filtered by mIsVisible. The actor itself is checked here only for mLoaded and
            ' mVisible.
            If Not Manager.mEngine.mShadowPass Then
                If Not mChildren(i).mIsVisible Then Continue For
            Else
                If Not mChildren(i).mIsVisibleByLight Then Continue For
            End If

            mChildren(i).Render()

        Next

    End Sub

#End Region

#Region "Components"

#Region "Add"

    ''' <summary>
    ''' Ajouter un component à l'acteur
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Add_Component(Component As Component.TZComponent)
        If Component Is Nothing Then Exit Sub

        SyncLock mLockComponent
            mComponents.Add(Component)
        End SyncLock

        ' Flags are indexed by the enum's integer value, so every eComponentType value must lie
        ' within 0 to Count-1.
        mHaveComponent((CByte(Component.mComponentType))) = True

        ' The component's owner becomes this actor even when the same instance is also held by
        ' another actor, as a non-deep Clone does.
        Component.mActor = Me

        Select Case Component.mComponentType
            Case eComponentType.Camera
                Rustine_Camera()
            Case eComponentType.Mesh
                Dim Mesh As Component.TZMesh = CType(Component, Component.TZMesh)
                ' Each actor that uses the mesh adds a reference; Remove_Component releases it
                ' with Sub_Ref.
                Mesh.Add_Ref()

                ' One child actor is created per sub-mesh and named Name~i, for example "Tree~0"
                ' and "Tree~1".
                For i As Integer = 0 To Mesh.SubMesh_Count - 1
                    Dim SubMeshActor As New TZActor(Name & "~" & i.ToString) With {
                        .Inherit_Parent_Scaling = True
                    }
                    SubMeshActor.Add_Component(Mesh(i))
                    SubMeshActor.Position = Mesh.Part_Position(i)
                    SubMeshActor.Pivot = Mesh.mMeshData.mData(i).mPivot
                    SubMeshActor.Scale = Mesh.mMeshData.Transform(i).Scale
                    SubMeshActor.RotationQ = Mesh.mMeshData.Transform(i).Rot
                    ' The sub-mesh actor is attached before it is loaded, so its bounds can merge
                    ' into this actor. If this actor is not loaded yet, the merge is retried
                    ' later.
                    SubMeshActor.Attach(Me)
                    SubMeshActor.Load()
                Next

                If Mesh.SubMesh_Count > 0 Then
                    mSubMeshAdded = True
                End If
            Case eComponentType.Light
        End Select

        ' Adding a component marks the actor unloaded and unstarted, so the next Start or Load
        ' loads it, including the new component.
        mLoaded = False
        mStarted = False
        mOnLoad = False

        ' The local component box must be rebuilt to include the new component.
        Compute_Transform(False, True, False)

    End Sub
#End Region

#Region "Remove"

    ''' <summary>
    ''' Enlever un component à l'acteur
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Remove_Component(Component As Component.TZComponent)
        SyncLock mLockComponent
            ' Removing a component that is not held by this actor does nothing.
            If Not mComponents.Contains(Component) Then Exit Sub 'Le component n'est pas contenu dans l'acteur
            mComponents.Remove(Component)
        End SyncLock
        Compute_Transform(False, True, False)

        Select Case Component.mComponentType
            Case eComponentType.SubMesh
            Case eComponentType.Mesh
                Dim Mesh As Component.TZMesh = CType(Component, Component.TZMesh)
                Mesh.Sub_Ref()
                For i As Integer = 0 To Mesh.SubMesh_Count - 1
                    Dim SubMesh As Component.TZSubMesh = Mesh(i)
                    ' The sub-mesh actor is the child holding this sub-mesh, whichever name the
                    ' mesh gave it when loading (part name, or mesh name~i).
                    Dim SubMeshActor As TZActor = mChildren.Find(Function(c) c.Get_Components.Contains(SubMesh))
                    SubMeshActor.Remove_Component(SubMesh)
                    Remove_Child(SubMeshActor)
                Next
        End Select

        ' The type flag stays set while another component of the same type remains.
        For i As Integer = 0 To mComponents.Count - 1
            If mComponents(i).mComponentType = Component.mComponentType Then Exit Sub 'Un autre component du meme type est encore contenu
        Next

        mHaveComponent((CByte(Component.mComponentType))) = False
    End Sub
#End Region

#Region "Remove(By Name)"

    ''' <summary>
    ''' Enlever un component à l'acteur
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Remove_Component(Name As String)
        ' Backwards, so a removal does not skip the next component.
        For i As Integer = mComponents.Count - 1 To 0 Step -1
            If mComponents(i).Name = Name Then
                Remove_Component(mComponents(i))
            End If
        Next
    End Sub
#End Region

#Region "Get"

    ''' <summary>
    ''' Methode de recherche sur toutes les Components existent
    ''' </summary>
    ''' <returns>Tout les components contenu dans l'acteur</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Components() As List(Of Component.TZComponent)
        SyncLock mLockComponent
            ' The live list is returned, not a copy.
            Return mComponents
        End SyncLock
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Components(Of T)() As List(Of Component.TZComponent)
        SyncLock mLockComponent
            ' Only the exact runtime type matches; subclasses of T are not returned.
            Return mComponents.FindAll(Function(m) m.GetType = GetType(T))
        End SyncLock
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Component(Of T)() As Component.TZComponent
        SyncLock mLockComponent
            Return mComponents.Find(Function(m) m.GetType = GetType(T))
        End SyncLock
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Component(Component_Type As eComponentType) As Component.TZComponent
        ' The flag check avoids the lock and the search when the type is absent.
        If Not mHaveComponent(Component_Type) Then Return Nothing
        SyncLock mLockComponent
            Return mComponents.Find(Function(s) s.mComponentType = Component_Type)
        End SyncLock
    End Function

#Region "Get_Component(With Child)"

    ''' <summary>
    ''' Methode de recherche sur toutes les Components existent
    ''' </summary>
    ''' <param name="Component_Type">Type de Component à rechercher</param>
    ''' <param name="WithChild">défini S'il y a recherche dans l'arbre descendant</param>
    ''' <returns>Null s'il n'a aucune correspondance ou s'il n'a pas de child</returns>
    ''' <remarks>Retourne le premier Component dans l'arbre descendant (Acteur, Actor Child)</remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Component(Component_Type As eComponentType, WithChild As Boolean) As Component.TZComponent
        ' The search is depth-first: this actor's components first, then each child subtree in
        ' order; the first match wins.
        If WithChild Then
            'Recherche du component dans l'acteur et dans arbre descendant 
            If mHaveComponent(Component_Type) Then
                Dim Temp_Component As Component.TZComponent
                SyncLock mLockComponent
                    Temp_Component = mComponents.Find(Function(s) s.mComponentType = Component_Type)
                End SyncLock
                Return Temp_Component
            Else
                Dim Temp_Component As Component.TZComponent = Nothing
                For i As Integer = 0 To mChildren.Count - 1
                    Temp_Component = mChildren(i).Get_Component(Component_Type, True)
                    If Temp_Component IsNot Nothing Then Return Temp_Component
                Next
                Return Temp_Component
            End If
        Else
            'Recherche du component dans l'acteur seulement
            If Not mHaveComponent(Component_Type) Then Return Nothing
            Dim Temp_Component As Component.TZComponent
            SyncLock mLockComponent
                Temp_Component = mComponents.Find(Function(s) s.mComponentType = Component_Type)
            End SyncLock
            Return Temp_Component
        End If
    End Function

#End Region

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_ComponentArray(Component_Type As eComponentType) As List(Of Component.TZComponent)
        ' When the actor has no component of the type, this returns an empty list, so callers
        ' such as GetMeshs give an empty array.
        If Not mHaveComponent(Component_Type) Then Return New List(Of Component.TZComponent)
        SyncLock mLockComponent
            Return mComponents.FindAll(Function(s) s.mComponentType = Component_Type)
        End SyncLock
    End Function

#Region "Get_Component(WithChild)"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_ComponentArray(Component_Type As eComponentType, WithChild As Boolean) As List(Of Component.TZComponent)
        If WithChild Then
            ' With children included, the result is also an empty list when nothing matches.
            Dim Temp_Component As New List(Of Component.TZComponent)
            If mHaveComponent(Component_Type) Then
                SyncLock mLockComponent
                    Temp_Component.AddRange(mComponents.FindAll(Function(s) s.mComponentType = Component_Type))
                End SyncLock
            End If
            For i As Integer = 0 To mChildren.Count - 1
                ' Subtrees without the type are skipped before collecting.
                If Not mChildren(i).HaveComponent(Component_Type, True) Then Continue For
                Temp_Component.AddRange(mChildren(i).Get_ComponentArray(Component_Type, True))
            Next
            Return Temp_Component
        Else
            If Not mHaveComponent(Component_Type) Then Return New List(Of Component.TZComponent)
            SyncLock mLockComponent
                Return mComponents.FindAll(Function(s) s.mComponentType = Component_Type)
            End SyncLock
        End If
    End Function

#End Region

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetMesh() As Component.TZMesh
        Return CType(Get_Component(eComponentType.Mesh), Component.TZMesh)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetMeshs() As Component.TZMesh()
        Return Get_ComponentArray(eComponentType.Mesh).Cast(Of Component.TZMesh)().ToArray
    End Function


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCloudPoints() As Component.TZCloudPoints
        Return CType(Get_Component(eComponentType.CloudPoints), Component.TZCloudPoints)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCloudPoints(WithChild As Boolean) As Component.TZCloudPoints
        Return CType(Get_Component(eComponentType.CloudPoints, WithChild), Component.TZCloudPoints)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCloudPointsArray() As Component.TZCloudPoints()
        Return Get_ComponentArray(eComponentType.CloudPoints).Cast(Of Component.TZCloudPoints)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCloudPointsArray(WithChild As Boolean) As Component.TZCloudPoints()
        Return Get_ComponentArray(eComponentType.CloudPoints, WithChild).Cast(Of Component.TZCloudPoints)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSubMesh() As Component.TZSubMesh
        Return CType(Get_Component(eComponentType.SubMesh), Component.TZSubMesh)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSubMeshs() As Component.TZSubMesh()
        Return Get_ComponentArray(eComponentType.SubMesh).Cast(Of Component.TZSubMesh)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetLight() As Component.TZLight
        Return CType(Get_Component(eComponentType.Light), Component.TZLight)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetLights() As Component.TZLight()
        Return Get_ComponentArray(eComponentType.Light).Cast(Of Component.TZLight)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetBehavior() As Component.TZBehavior
        Return CType(Get_Component(eComponentType.Behavior), Component.TZBehavior)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetBehaviors() As Component.TZBehavior()
        Return Get_ComponentArray(eComponentType.Behavior).Cast(Of Component.TZBehavior)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetPhysicBody() As Component.TZPhysicBody
        Return CType(Get_Component(eComponentType.Physic), Component.TZPhysicBody)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetPhysicBodys() As Component.TZPhysicBody()
        Return Get_ComponentArray(eComponentType.Physic).Cast(Of Component.TZPhysicBody)().ToArray
    End Function


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCamera() As Component.TZCamera
        Return CType(Get_Component(eComponentType.Camera), Component.TZCamera)
    End Function


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCamera(WithChild As Boolean) As Component.TZCamera
        Return CType(Get_Component(eComponentType.Camera, WithChild), Component.TZCamera)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetCameras() As Component.TZCamera()
        Return Get_ComponentArray(eComponentType.Camera).Cast(Of Component.TZCamera)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetTileMap() As Component.TZTileMap
        Return CType(Get_Component(eComponentType.TileMap), Component.TZTileMap)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetTileMaps() As Component.TZTileMap()
        Return Get_ComponentArray(eComponentType.TileMap).Cast(Of Component.TZTileMap)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSpriteSheet() As Component.TZSpriteSheet
        Return CType(Get_Component(eComponentType.SpriteSheet), Component.TZSpriteSheet)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSpriteSheets() As Component.TZSpriteSheet()
        Return Get_ComponentArray(eComponentType.SpriteSheet).Cast(Of Component.TZSpriteSheet)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetText() As Component.TZText
        Return CType(Get_Component(eComponentType.Text), Component.TZText)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetTexts() As Component.TZText()
        Return Get_ComponentArray(eComponentType.Text).Cast(Of Component.TZText)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSkinnedMesh() As Component.TZSkinnedMesh
        Return CType(Get_Component(eComponentType.SkinnedMesh), Component.TZSkinnedMesh)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSkinnedMeshs() As Component.TZSkinnedMesh()
        Return Get_ComponentArray(eComponentType.SkinnedMesh).Cast(Of Component.TZSkinnedMesh)().ToArray
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSound() As Component.TZSound
        Return CType(Get_Component(eComponentType.Sound), Component.TZSound)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetSounds() As Component.TZSound()
        Return Get_ComponentArray(eComponentType.Sound).Cast(Of Component.TZSound)().ToArray
    End Function
#End Region

#End Region

#Region "Type_Dynamic"

    Public ReadOnly Property IsPhysicDynamic As Boolean
        Get
            ' Dynamic means loaded, holding a physic body, and with a shape other than StaticMesh.
            If Not mLoaded OrElse GetPhysicBody() Is Nothing OrElse GetPhysicBody().mShapeDescription.PhysicShape = ePhysicShape.StaticMesh Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

#Region "Have_Component"

    ''' <summary>
    ''' Vérifie si l'acteur possède un composant
    ''' </summary>
    ''' <param name="ComponentType">Type de composat à vérifier</param>
    ''' <returns>Retourne vrait si la l'acteur possède le composant spécifié</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function HaveComponentLoaded(ComponentType As eComponentType) As Boolean
        ' For the listed types this checks that a component of that type is present. Emettor,
        ' SkinnedMesh, Skybox, Terrain, TriRender and Water always give False.
        If Not mHaveComponent(ComponentType) Then Return False
        Select Case ComponentType
            Case eComponentType.CloudPoints
                If GetCloudPoints() Is Nothing Then Return False
            Case eComponentType.Behavior
                If GetBehavior() Is Nothing Then Return False
            Case eComponentType.Camera
                If GetCamera() Is Nothing Then Return False
            Case eComponentType.Emettor
                Return False
            Case eComponentType.Light
                If GetLight() Is Nothing Then Return False
            Case eComponentType.Mesh
                If GetMesh() Is Nothing Then Return False
            Case eComponentType.Physic
                If GetPhysicBody() Is Nothing Then Return False
            Case eComponentType.SkinnedMesh
                GetSkinnedMesh()
                Return False
            Case eComponentType.Skybox
                Return False
            Case eComponentType.SpriteSheet
                If GetSpriteSheet() Is Nothing Then Return False
            Case eComponentType.SubMesh
                If GetSubMesh() Is Nothing Then Return False
            Case eComponentType.Terrain
                Return False
            Case eComponentType.Text
                If GetText() Is Nothing Then Return False
            Case eComponentType.TileMap
                If GetTileMap() Is Nothing Then Return False
            Case eComponentType.TriRender
                Return False
            Case eComponentType.Water
                Return False
            Case eComponentType.Sound
                If GetSound() Is Nothing Then Return False
        End Select
        Return True
    End Function

#Region "Get_Component(WithChild)"

    ''' <summary>
    ''' Vérifie si l'acteur possède un composant
    ''' </summary>
    ''' <returns>Retourne vrait si l'acteur possède le composant spécifié</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function HaveComponent(ComponentType As eComponentType) As Boolean
        Return HaveComponent(ComponentType, False)
    End Function

    ''' <summary>
    ''' Vérifie si l'acteur possède un composant
    ''' </summary>
    ''' <param name="WithChild">Indique si l'actor child dans l'arbre descendant doit être vérifier</param>
    ''' <returns>Retourne vrait si l'acteur possède le composant spécifié</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function HaveComponent(ComponentType As eComponentType, WithChild As Boolean) As Boolean

        If WithChild Then

            If mHaveComponent Is Nothing OrElse mHaveComponent.Count = 0 Then If Child_Count = 0 Then Return False
            If mHaveComponent(ComponentType) Then
                Return True
            Else
                ' The search stops at the first descendant that has the flag.
                If Child_Count = 0 Then Return False
                For i As Integer = 0 To mChildren.Count - 1
                    If mChildren(i).HaveComponent(ComponentType, True) Then Return True
                Next
                Return False
            End If
        Else
            ' After Dispose, mHaveComponent is Nothing, and this returns False instead of indexing
            ' it.
            If mHaveComponent Is Nothing OrElse mHaveComponent.Count = 0 Then Return False
            Return mHaveComponent(ComponentType)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Vérifie si l'acteur possède un composant avec le nom spécifié
    ''' </summary>
    ''' <param name="Component_Name">Nom du component à recherché</param>
    ''' <returns>Retourne vrait si l'acteur possède le composant spécifié</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function HaveComponent(Component_Name As String) As Boolean
        SyncLock mLockComponent
            For i As Integer = 0 To mComponents.Count - 1
                If mComponents(i).Name = Component_Name Then Return True
            Next
            Return False
        End SyncLock
    End Function

#End Region

#Region "Components_Conntained - Messagesage"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Components_Contained() As String
        Dim Result As String = ""
        Dim Need_AndOperator As Boolean = False
        SyncLock mLockComponent
            ' Type names are joined with ", " in flag order. This string is shown by the
            ' DebuggerDisplay attribute.
            For i As Integer = 0 To mHaveComponent.Count - 1
                If mHaveComponent(i) Then
                    If Need_AndOperator Then Result &= ", "
                    Result &= (CType(i, eComponentType).ToString)
                    Need_AndOperator = True
                End If
            Next
        End SyncLock

        Return Result
    End Function

#End Region

#Region "Lights"

#Region "Shadow_Free"
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Free_Shadow()
        ' Children are visited only when this actor itself holds a light.
        If HaveComponent(eComponentType.Light) Then
            Dim Lights() As Component.TZLight = GetLights()
            For i As Integer = 0 To Lights.Length - 1
                Lights(i).Shadow_Free()
            Next

            For i As Integer = 0 To mChildren.Count - 1
                mChildren(i).Free_Shadow()
            Next
        End If
    End Sub
#End Region

#End Region

#Region "Picking"
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Picking(MouseX As Integer, MouseY As Integer, Mode As ePickingMode, ByRef Result As List(Of TZGlobal.Vertices.PickingResult))
        ' Each actor is picked by at most one method, with priority SubMesh, SkinnedMesh, sprites
        ' and text, then light or camera. Children are always visited, even when this actor is
        ' hidden.
        If Visible Then
            If HaveComponent(eComponentType.SubMesh) AndAlso GetSubMesh.Visible Then
                TZGlobal.Picking.Picking_Mesh(Manager, Me, MouseX, MouseY, Mode, Result)
            ElseIf HaveComponent(eComponentType.SkinnedMesh) Then
                TZGlobal.Picking.Picking_SkinnedMesh(Manager, Me, MouseX, MouseY, Mode, Result)
            ElseIf HaveComponent(eComponentType.TileMap) OrElse HaveComponent(eComponentType.SpriteSheet) OrElse HaveComponent(eComponentType.Text) Then
                TZGlobal.Picking.Picking_Sprites(Manager, Me, MouseX, MouseY, Mode, Result)
            ElseIf HaveComponent(eComponentType.Light) OrElse HaveComponent(eComponentType.Camera) Then
                If Manager.mEngine.Show_EntitiesIcons Then _
                    TZGlobal.Picking.Picking_Light_Camera(Manager, Me, MouseX, MouseY, Mode, Result)
            End If
        End If
        If mChildren Is Nothing OrElse mChildren.Count = 0 Then Exit Sub

        For i As Integer = 0 To mChildren.Count - 1
            mChildren(i).Picking(MouseX, MouseY, Mode, Result)
        Next
    End Sub
#End Region

#Region "Tag"

    Public Property Tag As Object

#End Region
#Region "Clear"
    ''' <summary>
    ''' Clear tout les composants de l'acteur
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Clear()

        ' Shadows are freed while the lights are still in the component list, since Free_Shadow
        ' reads them.
        Free_Shadow()

        ' Components are removed from the list without being disposed and without releasing mesh
        ' references.
        mComponents.Clear()

        mLoaded = False
        mUseQuaternion = False
        mIsVisible = False

        SyncLock mLockChild
            If mChildren.Count > 0 Then
                For i As Integer = 0 To mChildren.Count - 1
                    mChildren(i).Clear()
                Next
            End If
            mChildren.Clear()
        End SyncLock

        mRotation = Quaternion.Identity

        mMatrix_Relative = Matrix.Identity
        mMatrix_Absolut = Matrix.Identity

        mScale = New Vector3(1.0F, 1.0F, 1.0F)
        mPosition = New Vector3(0.0F, 0.0F, 0.0F)
        mAngles = New Vector3(0.0F, 0.0F, 0.0F)
        mPivot = New Vector3(0.0F, 0.0F, 0.0F)

        mHaveComponent.Clear()
        ' The flag list is rebuilt with one False entry per enum value.
        mHaveComponent = Nothing
        mHaveComponent = New List(Of Boolean)
        For i As Integer = 0 To [Enum].GetValues(GetType(eComponentType)).Length - 1

            mHaveComponent.Add(False)
        Next

        ' Only this actor's parent link is cleared; the parent's child list is not touched.
        mParent = Nothing
        mTarget = Nothing

        mVisible = True
        mIsVisible = True

        ' All four parts are flagged so that the next rebuild starts from the identity values set
        ' above.
        Modified_Transform(True, True, True, True)

    End Sub

#End Region

#Region "Dispose + Destructeur"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only a loaded actor that is not currently loading or unloading is disposed.
        If Not mLoaded OrElse mOnLoad Then Exit Sub

        mOnLoad = True
        If disposing Then

            ' Lights free their shadows before the components are disposed.
            Free_Shadow()

            mLoaded = False
            mUseQuaternion = False
            mIsVisible = False

            SyncLock mLockChild
                For i As Integer = 0 To mChildren.Count - 1
                    ' Children are cleared, not disposed.
                    mChildren(i).Clear()
                Next
                mChildren.Clear()
            End SyncLock

            SyncLock mLockComponent
                If mComponents IsNot Nothing Then
                    For i As Integer = 0 To mComponents.Count - 1
                        mComponents(i).Dispose()
                    Next
                    mComponents.Clear()
                    mComponents = Nothing
                End If
            End SyncLock

            If mHaveComponent IsNot Nothing Then
                mHaveComponent.Clear()
                mHaveComponent = Nothing
            End If

        End If

        mLoaded = False

        mOnLoad = False
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

#Region "Comparator"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' The sort key is the lowest enum index among the actor's component flags. An actor
        ' without components gets 0, the same as one whose first flag is index 0. Keys 2 and 3
        ' compare as -1.
        Dim Value As Integer = 0
        Dim ValueActor As Integer = 0

        ' obj must be a TZActor; any other type fails the cast.
        Dim tActor As TZActor = CType(obj, TZActor)

        For i As Integer = 0 To [Enum].GetValues(GetType(eComponentType)).Length - 1
            If HaveComponent(CType(i, eComponentType)) Then
                Value = i
                Exit For
            End If
        Next

        For i As Integer = 0 To [Enum].GetValues(GetType(eComponentType)).Length - 1
            If tActor.HaveComponent(CType(i, eComponentType)) Then
                ValueActor = i
                Exit For
            End If
        Next

        If Value > ValueActor Then Return 1
        If Value < ValueActor Then Return -1
        Return 0

    End Function
#End Region

End Class
End Namespace
