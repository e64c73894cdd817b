' Keeps a grid of tiles in one or more named layers and turns it into sprite quads placed through
' the owning actor's absolute matrix. Each tile holds an index into the texture and a tint. Tiles
' are stored row by row at index X + Y * Width. Every setter raises mNeed_Update, and so does a
' change in the actor's position, angles or scale. Updating then rebuilds the sprite through
' UpdateMap, which asks Get_Source, Get_Destination and Get_Color for each cell. Rendering submits
' that sprite every frame except during the depth pass.
Imports System.Drawing
Imports System.Windows.Forms
Imports ValdeNor.Geometry
Imports ValdeNor.Graphics
Imports ValdeNor.Line
Imports ValdeNor.Texture

Namespace Component
Public Class TZTileMap
    Inherits TZComponent

    ''' <summary>
    ''' Layer stays Nothing until the first Add_Layer call, which is why Add_Layer tests it before
    ''' growing it.
    ''' </summary>
    Private Structure Struct_Map
        Public Layer() As Struct_Tiles
    End Structure

    ''' <summary>
    ''' Tiles always holds Width * Height entries, row by row, so index X + Y * Width addresses cell
    ''' (X, Y).
    ''' </summary>
    Private Structure Struct_Tiles
        Public Name As String
        Public Tiles() As Struct_Tile
    End Structure

    Public Structure Struct_Tile
        ''' <summary>
        ''' A Value of -1 marks an empty tile; Get_Source draws it from the bottom-right cell of the
        ''' texture.
        ''' </summary>
        Public Value As Integer
        Public Color As Color
        ''' <summary>
        ''' Create a tile
        ''' </summary>
        ''' <param name="ID">Tile's ID, -1 for empty tile</param>
        ''' <param name="Color">Tile's Color</param>
        Public Sub New(ByVal ID As Integer, ByVal Color As Color)
            Me.Value = ID
            Me.Color = Color
        End Sub

        Public Overrides Function toString() As String
            ' The "[Value/Color]" text built here is the format MapToString joins with "|" and
            ' MapFromString splits apart again.
            Return String.Format("[{0}/{1}]", Value, Color)
        End Function
    End Structure

    ' === VARIABLES PRIVÉES ===================================================

    Private mMap As Struct_Map

    Private mSprite As TZSprite             ' Sprite

    Private mHeight As Integer              ' Map Height
    Private mWidth As Integer               ' Map Width
    Private mSource_TileSize As Vector2
    Private mDestination_TileSize As Vector2
    ''' <summary>
    ''' Each layer L is pushed to depth -L * mLayer_Height in UpdateMap, and Load sizes the bounding
    ''' cube's depth from this value.
    ''' </summary>
    Private mLayer_Height As Single = 4

    Friend mNeed_Update As Boolean = True   ' Texture Need Update

    Private mTexture As TZTexture           ' Map Texture

    ''' <summary>
    ''' The constructor starts these cached values at Vector3.MaxValue, so the first Updating almost
    ''' surely sees them differ from the actor's own values.
    ''' </summary>
    Private mActor_Position As Vector3
    Private mActor_Rotation As Vector3
    Private mActor_Scale As Vector3

    Private mCurrentActor As Scene.TZActor

    ' === CONSTRUCTEUR ========================================================

    Public Sub New(Name As String)
        ' With no size given, the map is 40 by 40 tiles with a single layer.
        Me.New(Name, 40, 40, 1)
    End Sub

    Public Sub New(Name As String, Width As Integer, Height As Integer, Layer_Count As Integer)
        MyBase.New(Name, eComponentType.TileMap)

        mManager.mLog.Write("NEW CLASS: TILEMAP (" & Name & ")", eLogState.Creation)

        mSprite = New TZSprite(10000)
        ' Point filtering samples the nearest texel, so neighbouring atlas cells do not blend at
        ' tile edges.
        mSprite.Filter(eFilter.Point)

        ' mWidth and mHeight must be set before Add_Layer, because Add_Layer sizes each new
        ' layer's tile array from them.
        mWidth = Width
        mHeight = Height

        For n = 0 To Layer_Count - 1
            Add_Layer()
        Next

        ' With ConserveData left False, this reallocates and clears every layer at the new size.
        Set_MapSize(mWidth, mHeight) ' Definit la taille de la map

        ' With a 1 by 1 source size, each tile ID selects a single texel of the texture.
        mSource_TileSize = New Vector2(1, 1)
        mDestination_TileSize = New Vector2(32, 32)

        ' This needs at least one layer, because ClearRGB_Map writes into layer 0.
        ClearRGB_Map()

        ' Texture
        mTexture = mManager.mTextures.Texture_RedGreenBlue

        ' Positon
        mActor_Position = Vector3.MaxValue()
        mActor_Rotation = Vector3.MaxValue()
        mActor_Scale = Vector3.MaxValue()
    End Sub

    ''' <summary>
    ''' The clone keeps the new sprite created by its own constructor, and it starts with
    ''' mNeed_Update True and mStarted False so that it rebuilds that sprite on its first update.
    ''' </summary>
    Public Overrides Function Clone() As TZComponent
        ' The clone starts as a 40x40 single-layer map and then takes this map's fields. Each
        ' layer and its tile array are copied, so the two maps do not share layers.
        Return New TZTileMap(Name) With {.mDestination_TileSize = Me.mDestination_TileSize, .mActor = Me.mActor,
                                         .mActor_Position = Me.mActor_Position, .mActor_Rotation = Me.mActor_Rotation, .mActor_Scale = Me.mActor_Scale, .mCurrentActor = Me.mCurrentActor,
                                         .mHeight = Me.mHeight, .mLayer_Height = Me.mLayer_Height, .mMap = New Struct_Map With {.Layer = Me.mMap.Layer.Select(Function(L) New Struct_Tiles With {.Name = L.Name, .Tiles = CType(L.Tiles.Clone(), Struct_Tile())}).ToArray()}, .mSource_TileSize = Me.mSource_TileSize, .mTexture = Me.mTexture,
                                         .mWidth = Me.mWidth, .mLoaded = Me.mLoaded, .mNeed_Update = True, .mStarted = False}
    End Function

    Public Function MapToString(Layer As Integer) As String
        ' String.Join calls each tile's toString, which gives text such as "[3/Color
        ' [White]]|[-1/Color [White]]".
        Return String.Join("|", mMap.Layer(Layer).Tiles)
    End Function

    Public Sub MapFromString(Data As String, Layer As Integer)
        ' Each "|" part is split on "/". The first piece, with "[" removed, is read as the ID, and
        ' the trimmed second piece goes to ColorFromString. Entry n overwrites tile n, so a string
        ' with more entries than the layer has tiles throws, and a shorter one leaves the
        ' remaining tiles as they were.
        Dim tmpString() As String = Split(Data, "|")

        For n = 0 To tmpString.Count - 1
            Dim tmp() As String = Split(tmpString(n), "/")

            Dim Val As Integer = Integer.Parse(Trim(tmp(0).Replace("[", "")))
            Dim Clr As Color = TZGlobal.Colors.ColorFromString(Trim(tmp(1)))
            mMap.Layer(Layer).Tiles(n) = New Struct_Tile(Val, Clr)
        Next
    End Sub

    Public Property Source_TileSize As Vector2
        Set(value As Vector2)
            mSource_TileSize = value
            mNeed_Update = True
        End Set
        Get
            Return mSource_TileSize
        End Get
    End Property

    Public Property Destination_TileSize As Vector2
        Set(value As Vector2)
            mDestination_TileSize = value
            mNeed_Update = True
        End Set
        Get
            Return mDestination_TileSize
        End Get
    End Property

    Public Function Add_Layer() As Integer
        Dim Count As Integer = 0
        If mMap.Layer IsNot Nothing Then Count = mMap.Layer.Count
        ' The default name uses the current count: with two layers present the new one is named
        ' "Layer 2".
        Return Add_Layer("Layer " & Count)
    End Function

    ''' <summary>
    ''' The new layer gets a fresh Width * Height array cleared to empty white tiles, and the
    ''' function returns its index, which is always the last one.
    ''' </summary>
    Public Function Add_Layer(ByVal Name As String) As Integer
        If mMap.Layer Is Nothing Then
            ReDim mMap.Layer(0)
            ReDim mMap.Layer(0).Tiles(mWidth * mHeight - 1)
        Else
            ' ReDim Preserve grows the array by one slot and keeps the existing layers.
            ReDim Preserve mMap.Layer(mMap.Layer.Count)
            ReDim mMap.Layer(mMap.Layer.Count - 1).Tiles(mWidth * mHeight - 1)
        End If

        mMap.Layer(mMap.Layer.Count - 1).Name = Name

        Clear_Map(mMap.Layer.Count - 1)
        mNeed_Update = True

        Return mMap.Layer.Count - 1
    End Function

    ''' <summary>
    ''' An index outside the layer list makes List.RemoveAt throw; removing the only layer leaves an
    ''' empty array.
    ''' </summary>
    Public Sub Remove_Layer(Index As Integer)
        Dim Layers As New List(Of Struct_Tiles)
        Layers.AddRange(mMap.Layer)
        Layers.RemoveAt(Index)

        mMap.Layer = Nothing

        mMap.Layer = Layers.ToArray
        Layers.Clear()

        mNeed_Update = True
    End Sub

    Public Property Layer_Name(Index As Integer) As String
        Get
            Return mMap.Layer(Index).Name
        End Get
        Set(value As String)
            mMap.Layer(Index).Name = value
        End Set
    End Property

    ''' <summary>
    ''' The search is linear and returns the first layer whose name matches, or -1 when none does.
    ''' </summary>
    Public Function Get_Layer_Index(Name As String) As Integer
        For k = 0 To mMap.Layer.Count - 1
            If mMap.Layer(k).Name = Name Then Return k
        Next

        Return -1
    End Function

    Public ReadOnly Property Layer_Count As Integer
        Get
            Return mMap.Layer.Count
        End Get
    End Property

    ''' <summary>
    ''' Without ConserveData every layer is simply reallocated and cleared. With it, tiles are
    ''' re-laid out because the row stride changes. For example, going from 3 by 2 to 2 by 3, new
    ''' cell (1,1) at index 3 reads old index 1 + 1 * 3 = 4, while new cell (0,2) lies below the old
    ''' height and becomes empty.
    ''' </summary>
    Public Sub Set_MapSize(Width As Integer, Height As Integer, Optional ConserveData As Boolean = False)
        For Layer = 0 To mMap.Layer.Count - 1
            If ConserveData Then
                ' ReDim Preserve allocates a new array, so TmpMap still holds the old layout to
                ' read from while the new one is filled.
                Dim TmpMap() As Struct_Tile = mMap.Layer(Layer).Tiles
                ReDim Preserve mMap.Layer(Layer).Tiles(Width * Height - 1)

                Dim CurrentTile As Struct_Tile
                For Y = 0 To Height - 1
                    For X = 0 To Width - 1
                        If X < mWidth AndAlso Y < mHeight Then
                            CurrentTile = TmpMap(X + (Y * mWidth))
                        Else
                            CurrentTile = New Struct_Tile(-1, Color.White)
                        End If

                        mMap.Layer(Layer).Tiles(X + (Y * Width)) = CurrentTile
                    Next
                Next
            Else
                ReDim mMap.Layer(Layer).Tiles(Width * Height - 1)
                Clear_Map(Layer)
            End If
        Next

        ' The size fields change only after the loop, because the copy above indexes the old array
        ' with the old width and height.
        mWidth = Width
        mHeight = Height

        mNeed_Update = True
    End Sub

    Public Sub Clear_Map()
        For Layer = 0 To mMap.Layer.Count - 1
            With mMap.Layer(Layer)
                ' A new array of the same length replaces each layer, with every tile reset to -1
                ' and white.
                .Tiles = (From I In Enumerable.Range(0, mMap.Layer(Layer).Tiles.Count)
                         Select New Struct_Tile(-1, Color.White)).ToArray()
            End With
        Next

        mNeed_Update = True
    End Sub

    Public Sub Clear_Map(Layer As Integer)
        ' An out-of-range layer index is ignored rather than raising an error.
        If Layer < 0 OrElse Layer > mMap.Layer.Count - 1 Then Exit Sub

        With mMap.Layer(Layer)
            .Tiles = (From I In Enumerable.Range(0, mMap.Layer(Layer).Tiles.Count)
                     Select New Struct_Tile(-1, Color.White)).ToArray()
        End With

        mNeed_Update = True
    End Sub

    ''' <summary>
    ''' Only layer 0 is written. The values form a 2 by 2 pattern: (0,0) gets 0, (1,0) gets 1, (0,1)
    ''' gets 2 and (1,1) gets 3, and this repeats across the grid.
    ''' </summary>
    Public Sub ClearRGB_Map()
        Dim Value As Integer
        For y = 0 To mHeight - 1
            For x = 0 To mWidth - 1
                Value = x Mod 2
                If y Mod 2 = 1 Then Value += 2

                Set_Tile(0, x, y, Value, Color.White)
            Next
        Next
    End Sub

    Public Function IsInsideMap(ByVal X As Integer, ByVal Y As Integer) As Boolean
        If X < 0 OrElse Y < 0 OrElse X > mWidth - 1 OrElse Y > mHeight - 1 Then Return False Else Return True
    End Function

    Public Sub Set_Tile(ByVal Layer As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal Value As Integer)
        ' Coordinates off the grid are silently ignored; the layer index is not checked and throws
        ' if it is out of range.
        If X < 0 OrElse Y < 0 OrElse X > mWidth - 1 OrElse Y > mHeight - 1 Then Exit Sub

        mMap.Layer(Layer).Tiles(X + (Y * mWidth)).Value = Value
        mNeed_Update = True
    End Sub

    Public Sub Set_Tile(ByVal Layer As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal Value As Integer, ByVal Color As Color)
        If X < 0 OrElse Y < 0 OrElse X > mWidth - 1 OrElse Y > mHeight - 1 Then Exit Sub

        ' With on an array element of a structure type edits the stored element in place, not a
        ' copy.
        With mMap.Layer(Layer).Tiles(X + (Y * mWidth))
            .Value = Value
            .Color = Color
        End With
        mNeed_Update = True
    End Sub

    Public Function Get_Tile(ByVal Layer As Integer, ByVal X As Integer, ByVal Y As Integer) As Struct_Tile
        ' Off-grid reads return -1 with black, which differs from a cleared tile's white.
        If X < 0 OrElse Y < 0 OrElse X > mWidth - 1 OrElse Y > mHeight - 1 Then Return New Struct_Tile(-1, Color.Black)

        Return mMap.Layer(Layer).Tiles(X + (Y * mWidth))
    End Function

    Public Function Get_TileID(ByVal Layer As Integer, ByVal X As Integer, ByVal Y As Integer) As Integer
        If X < 0 OrElse Y < 0 OrElse X > mWidth - 1 OrElse Y > mHeight - 1 Then Return -1

        Return mMap.Layer(Layer).Tiles(X + (Y * mWidth)).Value
    End Function

    Public Function Get_MouseTile(ByVal Mouse_X As Integer, ByVal Mouse_Y As Integer, Viewport As Vector4, Projection As Matrix, View As Matrix) As Point
        Dim Pos As Vector3
        ' The projection is mirrored on Y and the view's Y translation (M42) is negated before the
        ' screen point at depth 0 is unprojected through the actor's absolute matrix.
        Dim tmpCam As Matrix = Matrix.Scaling(1, -1, 1) * Projection

        Dim tmpV As Matrix = View
        tmpV.M42 = -tmpV.M42

        Pos = Vector3.Unproject(New Vector3(Mouse_X, Mouse_Y, 0), Viewport, mActor.Matrix_Absolut, tmpV, tmpCam)

        ' A degenerate matrix makes Unproject yield NaN, which is reported as (-1, -1).
        If Single.IsNaN(Pos.X) OrElse Single.IsNaN(Pos.Y) OrElse Single.IsNaN(Pos.Z) Then Return New Point(-1, -1)

        ' Math.Floor keeps negative positions negative: -0.5 of a tile gives -1. The result can
        ' therefore lie outside the grid, and callers can check it with IsInsideMap.
        Dim X As Integer = Math.Floor(Pos.X / Destination_TileSize.X)
        Dim Y As Integer = Math.Floor(Pos.Y / Destination_TileSize.Y)

        Return New Point(X, Y)
    End Function

    Public Function Get_TileCoord(ByVal X As Integer, ByVal Y As Integer) As Vector4
        ' Returns left, top, right and bottom with Y negated: tile (2,3) at 32 by 32 gives (64,
        ' -96, 96, -128).
        Dim Pos As New Vector2(X * mDestination_TileSize.X, -Y * mDestination_TileSize.Y)

        Return New Vector4(Pos.X, Pos.Y, Pos.X + mDestination_TileSize.X, Pos.Y - mDestination_TileSize.Y)
    End Function

    Private Sub UpdateMap()
        ' The sprite is cleared and refilled for every cell of every layer, empty tiles included.
        ' Layer 2 with a layer height of 4 is drawn at depth -8.
        mSprite.Clear()

        For Layer = 0 To mMap.Layer.Count - 1
            For Y = 0 To mHeight - 1
                For X = 0 To mWidth - 1
                    mSprite.Draw(Get_Source(X, Y, Layer), Get_Destination(X, Y), Get_Color(X, Y, Layer), mActor.Matrix_Absolut, -Layer * mLayer_Height)
                Next
            Next
        Next
    End Sub

    Private Function Get_Source(ByVal X As Integer, ByVal Y As Integer, Layer As Integer) As Vector4
        Dim ID As Integer = Get_Tile(Layer, X, Y).Value

        ' Tiles_X and Tiles_Y count how many whole cells fit across and down the texture.
        Dim Tiles_X As Integer = Math.Floor(mTexture.Width / mSource_TileSize.X)
        Dim Tiles_Y As Integer = Math.Floor(mTexture.Height / mSource_TileSize.Y)

        If ID = -1 Then Return New Vector4((Tiles_X - 1) * mSource_TileSize.X, (Tiles_Y - 1) * mSource_TileSize.Y, mSource_TileSize.X, mSource_TileSize.Y)

        Dim Source_X, Source_Y As Single

        ' A texture narrower than one cell gives Tiles_X = 0, so every ID falls back to cell (0,0)
        ' instead of dividing by zero.
        If Tiles_X = 0 Then
            Source_X = 0
            Source_Y = 0
        Else
            ' IDs run row by row through the texture: with 4 columns and 16-texel cells, ID 5 maps
            ' to (16, 16).
            Source_X = (ID Mod Tiles_X) * mSource_TileSize.X
            Source_Y = (ID \ Tiles_X) * mSource_TileSize.Y
        End If

        Return New Vector4(Source_X, Source_Y, mSource_TileSize.X, mSource_TileSize.Y)
    End Function

    Private Function Get_Color(ByVal X As Integer, ByVal Y As Integer, Layer As Integer) As Color
        Return Get_Tile(Layer, X, Y).Color
    End Function

    Private Function Get_Destination(ByVal X As Integer, ByVal Y As Integer) As Vector4
        ' Destination rectangles are x, y, width, height in map units, with rows growing along +Y.
        Return New Vector4(X * mDestination_TileSize.X, Y * mDestination_TileSize.Y, mDestination_TileSize.X, mDestination_TileSize.Y)
    End Function

    Public ReadOnly Property Width As Integer
        Get
            Return mWidth
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return mHeight
        End Get
    End Property

    Public Property Texture As TZTexture
        Set(value As TZTexture)
            ' Source rectangles depend on the texture size, so a new texture marks the map for
            ' a rebuild.
            mTexture = value
            mNeed_Update = True
        End Set
        Get
            Return mTexture
        End Get
    End Property

    Public Property Layer_Height As Single
        Set(value As Single)
            mLayer_Height = value
            mNeed_Update = True
        End Set
        Get
            Return mLayer_Height
        End Get
    End Property

    Public Overrides Sub Load()
        If Not Waiting_For_Load() Then Exit Sub

        ' Geométrie
        Geometry_Reset()
        ' The cube spans the full grid in X and -Y. In depth it runs from 0.5 down past the last
        ' layer: three layers of height 4 reach -0.5 - 8 = -8.5. This box feeds Geometry_Min and
        ' Geometry_Max, which Rendering draws.
        Geometry_Analyze(New Cube(New Vector3(0, 0, 0.5), New Vector3(Width * Destination_TileSize.X, -Height * Destination_TileSize.Y, -0.5 - (Layer_Height * (Layer_Count - 1)))))

        ' Terminer
        Load_Done()
    End Sub

    Public Overrides Sub Unload()
        If Not Waiting_For_UnLoad() Then Exit Sub

        Unload_Done()
    End Sub

    Friend Overrides Sub Rendering()
        ' Nothing is submitted during the depth pass.
        If mManager.mEngine.mDepthPass Then Exit Sub

        mManager.mSprites.Add(mSprite, Actor, mTexture, False, True, True, 0.5001F)

        ' Bounding Volume
        If (mManager.mEngine.Show_BoundingBox OrElse mActor.Show_BoundingBox) AndAlso mManager.mEngine.Show_BoundingVolume Then
            ' The bounding cube is drawn only when bounding volumes are enabled and either the
            ' engine or this actor asks for boxes.
            mManager.mLines.Draw_Cube(Geometry_Min, Geometry_Max, Color.Yellow, mActor.Matrix_Absolut, True)
            mActor.RenderName()
        End If
    End Sub

    Friend Overrides Sub Starting()
        ' Starting runs at most once per load and forces a sprite rebuild.
        If Not Loaded Then Exit Sub
        If mStarted Then Exit Sub
        mStarted = True

        mNeed_Update = True
    End Sub

    Friend Overrides Sub Updating()
        If Not Loaded Then Exit Sub

        If Not mStarted Then Starting()

        ' Detection - Position - Actor
        If mActor.Position <> mActor_Position OrElse mActor.Angles <> mActor_Rotation OrElse mActor.Scale <> mActor_Scale Then
            mNeed_Update = True

            mActor_Position = mActor.Position
            mActor_Rotation = mActor.Angles
            mActor_Scale = mActor.Scale
        End If

        If mNeed_Update Then
            ' The flag is cleared before UpdateMap, so any change made afterwards triggers another
            ' rebuild on the next update.
            mNeed_Update = False
            UpdateMap()
            mActor.Compute_Transform(True, False, False)
        End If
    End Sub

    Friend Overrides Sub Updating_Render()

    End Sub

    Friend Overrides Sub Clean()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The sprite is released and the layers dropped; assigning Nothing to the structure
            ' resets it to its default value.
            mSprite.Dispose() : mSprite = Nothing

            mMap.Layer = Nothing
            mMap = Nothing
        End If
    End Sub
End Class
End Namespace
