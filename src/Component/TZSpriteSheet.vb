' Draws its actor as a single tile cut from a texture atlas, with named animations that step
' through lists of tile IDs over time. Tiles are numbered row by row across the texture, and
' Get_Source turns an ID into that tile's pixel rectangle. Setters and changes to the actor's
' position, angles or scale set mNeed_Update; Updating then rebuilds the one-quad sprite for the
' current frame and recomputes the actor's transform. Rendering advances the frame at the set rate
' and submits the sprite each call, while Load builds a bounding cube from the destination size.
Imports ValdeNor.Component
Imports ValdeNor.Geometry
Imports ValdeNor.Graphics
Imports ValdeNor.Texture
Imports ValdeNor.Scene
Imports ValdeNor.Line

Namespace Component
    Public Class TZSpriteSheet
        Inherits TZComponent

        Private mSprite As TZSprite
        ''' <summary>
        ''' Pixel size of one tile in the texture; the number of tile columns is the texture width
        ''' divided by this, rounded down.
        ''' </summary>
        Private mSource_TileSize As Vector2
        ''' <summary>
        ''' Size of the drawn quad; it also sets the width and height of the bounding cube.
        ''' </summary>
        Private mDestination_TileSize As Vector2
        Private mTexture As TZTexture
        Private mColor As System.Drawing.Color = Drawing.Color.White

        Private mPlay_Animation As Boolean
        ''' <summary>
        ''' Index into the current animation's Sequence, not a tile ID; Rendering advances it and
        ''' Updating turns it into a tile.
        ''' </summary>
        Private mCurrentID As Integer
        Private mLastTick As Long
        Private mCurrentAnimation As String = ""
        ''' <summary>
        ''' Set by any change that affects the drawn quad; Updating rebuilds the sprite only while
        ''' it is set, then clears it.
        ''' </summary>
        Private mNeed_Update As Boolean

        Private mActor_Position As Vector3
        Private mActor_Rotation As Vector3
        Private mActor_Scale As Vector3

        ''' <summary>
        ''' Milliseconds per frame, derived from mFramePerSecond by its setter.
        ''' </summary>
        Private mFramePerSecondMillis As Single
        Private mFramePerSecond As Integer

        ''' <summary>
        ''' Actor seen at Load; Updating replaces it when the component's actor has a different
        ''' name.
        ''' </summary>
        Private mCurrentActor As TZActor
        Private Structure Struct_Anim
            Dim Sequence() As Integer
        End Structure
        Private mAnimation As Dictionary(Of String, Struct_Anim)
        Private _Loop_Animation As Boolean
        Sub New(Name As String)
            MyBase.New(Name, eComponentType.SpriteSheet)

            mManager.mLog.Write("NEW CLASS: SPRITESHEET (" & Name & ")", eLogState.Creation)

            mAnimation = New Dictionary(Of String, Struct_Anim)


            mSprite = New TZSprite(1000)
            mSprite.Filter(eFilter.Point)
            mSprite.CullMode(eCullMode.Front)

            ' Until a texture is assigned, the sheet draws this built-in texture.
            mTexture = mManager.mTextures.Texture_RedGreenBlue

            mSource_TileSize = New Vector2(1, 1)
            mDestination_TileSize = New Vector2(32, 32)

            ' Goes through the property, so 12 frames per second give an interval of about 83.3
            ' ms.
            FramePerSecond = 12
            mNeed_Update = True

        End Sub
        Public Overrides Function Clone() As TZComponent
            ' The clone shares this sheet's animation dictionary and texture, so animations
            ' created on either show on both, but it gets its own sprite from the constructor;
            ' mNeed_Update makes it build its quad on its first update.
            Return New TZSpriteSheet(Name) With {
                .mSource_TileSize = mSource_TileSize,
                .mDestination_TileSize = mDestination_TileSize,
                .mTexture = mTexture,
                .mColor = mColor,
                .mPlay_Animation = mPlay_Animation,
                .mCurrentID = mCurrentID,
                .mLastTick = mLastTick,
                .mCurrentAnimation = mCurrentAnimation,
                .mActor_Position = mActor_Position,
                .mActor_Rotation = mActor_Rotation,
                .mActor_Scale = mActor_Scale,
                .mFramePerSecond = mFramePerSecond,
                .mFramePerSecondMillis = mFramePerSecondMillis,
                .mCurrentActor = mCurrentActor,
                .mAnimation = mAnimation,
                .mActor = mActor,
                .mLoaded = mLoaded,
                .mNeed_Update = True,
                .mStarted = False
            }
        End Function

        ''' <summary>
        ''' Adding a name that already exists replaces its sequence; the Id values are tile IDs,
        ''' shown in the order given.
        ''' </summary>
        Public Sub Create_Animation(Name As String, ParamArray Id() As Integer)
            Dim mNew_Animation As Struct_Anim = Nothing

            mNew_Animation.Sequence = Id
            If mAnimation.ContainsKey(Name) Then
                mAnimation(Name) = mNew_Animation
            Else
                mAnimation.Add(Name, mNew_Animation)
            End If
        End Sub
        ''' <summary>
        ''' Keeps the sequence under the new name; mCurrentAnimation is left as it was, so if it
        ''' held the old name, Rendering and Updating no longer find it.
        ''' </summary>
        Public Sub Rename_Animation(Name As String, New_Name As String)
            If Not mAnimation.ContainsKey(Name) Then Exit Sub

            Dim mAnim As Struct_Anim = mAnimation(Name)

            mAnimation.Remove(Name)
            mAnimation.Add(New_Name, mAnim)
        End Sub
        Public Sub Set_Sequence_Start(Name As String, Start_Index As Integer)
            If Not mAnimation.ContainsKey(Name) Then Exit Sub

            Dim mAnim As Struct_Anim = mAnimation(Name)
            ' Rebuilds the sequence as a contiguous run from Start_Index to the current last tile,
            ' counting down when the start is larger: for {4,5,6,7} and start 9, the end is 7, the
            ' sign is -1 and the array has |7-9|+1 = 3 slots, giving {9,8,7}.
            Dim mEnd As Integer = mAnim.Sequence(mAnim.Sequence.Count - 1)
            Dim mSign As Integer = If(Start_Index > mEnd, -1, 1)
            Dim mSeq() As Integer = New Integer(Math.Abs(mEnd - Start_Index)) {}

            For i As Integer = 0 To mSeq.Count - 1
                mSeq(i) = Start_Index + (mSign * i)
            Next i

            mAnim.Sequence = mSeq
            mAnimation(Name) = mAnim
        End Sub
        Public Function Get_Sequence_Start(Name As String) As Integer
            If Not mAnimation.ContainsKey(Name) Then Return -1

            Return mAnimation(Name).Sequence(0)
        End Function

        Public Sub Set_Sequence_End(Name As String, End_Index As Integer)
            If Not mAnimation.ContainsKey(Name) Then Exit Sub

            Dim mAnim As Struct_Anim = mAnimation(Name)
            ' Works like Set_Sequence_Start but keeps the first tile: for {2,3} and end 5 the
            ' result is {2,3,4,5}, and for end 0 it is {2,1,0}.
            Dim mStart As Integer = mAnim.Sequence(0)
            Dim mSign As Integer = If(mStart > End_Index, -1, 1)
            Dim mSeq() As Integer = New Integer(Math.Abs(End_Index - mStart)) {}

            For i As Integer = 0 To mSeq.Count - 1
                mSeq(i) = mStart + (mSign * i)
            Next i

            mAnim.Sequence = mSeq
            mAnimation(Name) = mAnim
        End Sub
        Public Function Get_Sequence_End(Name As String) As Integer
            If Not mAnimation.ContainsKey(Name) Then Return -1

            Return mAnimation(Name).Sequence(mAnimation(Name).Sequence.Count - 1)
        End Function
        Public Function Sequence_Count(Name As String) As Integer
            ' Returns -1 for an unknown name, as do the other name lookups that return an integer.
            If Not mAnimation.ContainsKey(Name) Then Return -1

            Return mAnimation(Name).Sequence.Count
        End Function
        Public Function Get_Sequence(Name As String, frame As Integer) As Integer
            If Not mAnimation.ContainsKey(Name) Then Return -1

            Return mAnimation(Name).Sequence(frame)
        End Function

        Public Function Get_Sequence(Name As String) As Integer()
            If Not mAnimation.ContainsKey(Name) Then Return Nothing

            Return mAnimation(Name).Sequence
        End Function

        Public Property Animation As String
            Get
                Return mCurrentAnimation
            End Get
            Set(value As String)
                mCurrentAnimation = value
                ' Any assignment, even of the same name, restarts at the first frame and forces a
                ' redraw.
                mCurrentID = 0
                mNeed_Update = True
            End Set
        End Property

        Public ReadOnly Property Animation_Count As Integer
            Get
                Return mAnimation.Count
            End Get
        End Property
        Public Function Get_Animation_Name(ID As Integer) As String
            ' ID indexes the keys in the dictionary's enumeration order.
            Return mAnimation.Keys(ID)
        End Function

        Public Property Loop_Animation As Boolean
            Get
                Return _Loop_Animation
            End Get
            Set(value As Boolean)
                _Loop_Animation = value
            End Set
        End Property
        Public Property FramePerSecond As Integer
            Get
                Return mFramePerSecond
            End Get
            Set(value As Integer)
                mFramePerSecond = value
                ' The integer is divided as Single, so a value of 0 gives positive infinity and
                ' frames never advance.
                mFramePerSecondMillis = 1000.0F / value
            End Set
        End Property

        Public Sub Play()
            mPlay_Animation = True
            ' Restarts the frame clock, so the first step waits a full interval from now.
            mLastTick = mManager.mEngine.ElapsedMilliseconds
        End Sub

        Public Sub [Stop]()
            mPlay_Animation = False
        End Sub
        Public Function Get_Source(ID As Integer) As Vector4
            ' ID -1 selects the whole texture; Updating uses it when no animation matches.
            If ID = -1 Then Return New Vector4(0.0F, 0.0F, mTexture.Width, mTexture.Height)

            ' Tiles are numbered row by row: with a 128-pixel-wide texture and 32-pixel tiles
            ' there are 4 columns, so ID 6 maps to X = (6 Mod 4) * 32 = 64 and Y = (6 \ 4) * 32 =
            ' 32.
            Dim MAX_X As Integer = Math.Floor(mTexture.Width / mSource_TileSize.X)
            Dim MAX_Y As Integer = Math.Floor(mTexture.Height / mSource_TileSize.Y)
            Dim X As Single
            Dim Y As Single

            ' A tile wider than the texture leaves zero columns, so every ID falls back to the
            ' origin instead of hitting a division by zero.
            If MAX_X = 0 Then
                X = 0
                Y = 0
            Else
                X = (ID Mod MAX_X) * mSource_TileSize.X
                Y = (ID \ MAX_X) * mSource_TileSize.Y
            End If

            Return New Vector4(X, Y, mSource_TileSize.X, mSource_TileSize.Y)
        End Function
        Public Function Get_Source(ID As Integer, Size As Vector2) As Vector4
            If ID = -1 Then Return New Vector4(0.0F, 0.0F, mTexture.Width, mTexture.Height)

            Dim MAX_X As Integer = Math.Floor(mTexture.Width / mSource_TileSize.X)
            Dim MAX_Y As Integer = Math.Floor(mTexture.Height / mSource_TileSize.Y)
            Dim X As Single
            Dim Y As Single

            If MAX_X = 0 Then
                X = 0
                Y = 0
            Else
                ' Columns still come from the source tile size, but the offsets and the returned
                ' size use Size.
                X = (ID Mod MAX_X) * Size.X
                Y = (ID \ MAX_X) * Size.Y
            End If

            Return New Vector4(X, Y, Size.X, Size.Y)
        End Function

        Public Function Get_Max_Tile_X() As Integer
            Return Math.Floor(mTexture.Width / mSource_TileSize.X)
        End Function
        Public Function Get_Max_Tile_Y() As Integer
            Return Math.Floor(mTexture.Height / mSource_TileSize.Y)
        End Function

        Public Function Get_ID(X As Integer, Y As Integer) As Integer
            Dim MAX_X As Integer = Math.Floor(mTexture.Width / mSource_TileSize.X)

            ' Inverse of Get_Source's numbering: X 2 and Y 1 with 4 columns give ID 6.
            Return (X + Y * MAX_X)
        End Function

        Public Property Texture As TZTexture
            Get
                Return mTexture
            End Get
            Set(value As TZTexture)
                mTexture = value
                mNeed_Update = True
            End Set
        End Property
        Public Property Color As System.Drawing.Color
            Get
                Return mColor
            End Get
            Set(value As System.Drawing.Color)
                mColor = value
                mNeed_Update = True
            End Set
        End Property
        Public Property Source_Size As Vector2
            Get
                Return mSource_TileSize
            End Get
            Set(value As Vector2)
                mSource_TileSize = value
                mNeed_Update = True
            End Set
        End Property
        Public Property Destination_Size As Vector2
            Get
                Return mDestination_TileSize
            End Get
            Set(value As Vector2)
                mDestination_TileSize = value

                ' Before the sheet is attached to an actor only the size is stored, and Load
                ' builds the cube later.
                If Not mActor Is Nothing Then
                    Geometry_Reset()

                    ' The bounding cube is centred on the actor's origin, as wide and high as the
                    ' destination size and one unit deep.
                    Geometry_Analyze(New Cube(New Vector3(-mDestination_TileSize.X * 0.5F, -mDestination_TileSize.Y * 0.5F, -0.5F), New Vector3(mDestination_TileSize.X * 0.5F, mDestination_TileSize.Y * 0.5F, 0.5F)))
                    mActor.Compute_Transform(False, True, False)
                End If

                mNeed_Update = True
            End Set
        End Property

        Public Overrides Sub Load()
            If Not Waiting_For_Load() Then Exit Sub

            mCurrentActor = mActor

            Geometry_Reset()

            Geometry_Analyze(New Cube(New Vector3(-mDestination_TileSize.X * 0.5F, -mDestination_TileSize.Y * 0.5F, -0.5F), New Vector3(mDestination_TileSize.X * 0.5F, mDestination_TileSize.Y * 0.5F, 0.5F)))
            mActor.Compute_Transform(True, True, False)

            Load_Done()
        End Sub

        Public Overrides Sub Unload()
            If Not Waiting_For_UnLoad() Then Exit Sub

            Unload_Done()
        End Sub

        Friend Overrides Sub Rendering()
            ' Sprites are not drawn in the depth pass.
            If mManager.mEngine.mDepthPass Then Exit Sub

            If mPlay_Animation Then
                If mAnimation.ContainsKey(Animation) Then
                    ' At most one frame advances per render call, however much time has passed,
                    ' and the clock restarts from now rather than from the due time.
                    If (mManager.mEngine.ElapsedMilliseconds - mLastTick) > mFramePerSecondMillis Then
                        mCurrentID += 1

                        ' Past the last entry the frame wraps to 0; without looping, the animation
                        ' then stops with the first frame showing.
                        If mCurrentID > mAnimation(mCurrentAnimation).Sequence.Count - 1 Then
                            mCurrentID = 0

                            If Not Loop_Animation Then [Stop]()
                        End If

                        mNeed_Update = True

                        mLastTick = mManager.mEngine.ElapsedMilliseconds
                    End If
                End If
            End If

            ' The sprite is submitted on every render, but its quad changes only when Updating
            ' rebuilds it.
            mManager.mSprites.Add(mSprite, Actor, mTexture, False, True, True, 0.5001F)

            ' The bounding cube is drawn only when bounding volumes are enabled and either the
            ' engine or this actor shows bounding boxes.
            If Not mManager.mEngine.Show_BoundingBox AndAlso Not mActor.Show_BoundingBox Then Exit Sub
            If Not mManager.mEngine.Show_BoundingVolume Then Exit Sub

            mManager.mLines.Draw_Cube(Geometry_Min, Geometry_Max, System.Drawing.Color.Yellow, mActor.Matrix_Absolut, True)
            mActor.RenderName()
        End Sub

        Private Sub UpdateSprite(ID As Integer)
            Dim mCoord_Source As Vector4 = Get_Source(ID)
            Dim mCoord_Dest As Vector4 = New Vector4(0, 0, mDestination_TileSize.X, mDestination_TileSize.Y)
            ' Shifts the quad by minus half its width on X and plus half its height on Y before
            ' the actor's transform, so a 32 by 32 quad moves by (-16, 16) and sits centred on the
            ' actor.
            Dim mAction As Matrix = Matrix.Translation(-mDestination_TileSize.X * 0.5F, mDestination_TileSize.Y * 0.5F, 0) * mActor.Matrix_Absolut

            ' Clearing first leaves the sprite holding only the current tile's quad.
            mSprite.Clear()
            mSprite.Draw(mCoord_Source, mCoord_Dest, mColor, mAction, 0)
        End Sub

        Friend Overrides Sub Starting()
            If Not Loaded OrElse mStarted Then Exit Sub
            mStarted = True
        End Sub
        Friend Overrides Sub Updating()
            If Not Loaded Then Exit Sub
            If Not mStarted Then Starting()

            ' Compares against the pose cached at the last change, so an actor that has not moved
            ' causes no rebuild.
            If mActor.Position <> mActor_Position OrElse mActor.Angles <> mActor_Rotation OrElse mActor.Scale <> mActor_Scale Then
                mNeed_Update = True

                ' A negative scale on X or Y mirrors the quad and reverses its winding, so the
                ' culled face is swapped; a zero scale on either axis, with no negative one, keeps
                ' the previous mode.
                If mActor.Scale.X < 0 OrElse mActor.Scale.Y < 0 Then
                    mSprite.CullMode(eCullMode.Back)
                End If
                If mActor.Scale.X > 0 AndAlso mActor.Scale.Y > 0 Then
                    mSprite.CullMode(eCullMode.Front)
                End If

                mActor_Position = mActor.Position
                mActor_Rotation = mActor.Angles
                mActor_Scale = mActor.Scale
            End If

            If mNeed_Update Then
                mNeed_Update = False

                If mAnimation.ContainsKey(mCurrentAnimation) Then
                    ' Maps the current frame index to its tile ID.
                    UpdateSprite(mAnimation(Animation).Sequence(mCurrentID))
                Else
                    UpdateSprite(-1)
                End If

                mActor.Compute_Transform(True, True, False)
            End If

            ' Follows the component when it is moved to an actor with a different name.
            If Not mCurrentActor Is Nothing Then
                If mCurrentActor.Name <> mActor.Name Then mCurrentActor = mActor
            End If
        End Sub

        Friend Overrides Sub Updating_Render()

        End Sub
        Friend Overrides Sub Clean()

        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The sprite is released only on explicit disposal.
            If Not disposing Then Exit Sub

            mSprite.Dispose()
            mSprite = Nothing
        End Sub
    End Class
End Namespace
