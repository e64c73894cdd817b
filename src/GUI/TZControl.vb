Imports BEPUutilities
Imports SlimDX
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports SlimDX.Direct3D9
Imports ValdeNor.Manager
Imports System.Threading.Thread

Namespace GUI
    Partial Public MustInherit Class TZControl
        Implements IDisposable

        ''' <summary>
        ''' The order of this list is the z-order. Render_Children draws from index 0 up, while
        ''' Process_Children and the hit tests walk from the end, so the last child is drawn on top
        ''' and gets input first. Sorting moves the focused child to the end.
        ''' </summary>
        Private mChildren As List(Of TZControl) 'Liste des ID enfant direct

        Protected mIsFocused As Boolean 'Focus equivaut à Actif. Le focus est prit à l'activation du ctrl et conserver jusqu'à une autre activation. (Clicker sur une image, ca clignotera pas à la deselection ^^)
        Protected mIsFocusable As Boolean = True 'Permet de dire si le Control peut prendre le Focus
        Protected mCanRaiseEvents As Boolean = True
        Protected mIsSelected As Boolean = False 'Cela signifi ce qui est sélectionné. Ex: Un tab est sélectionné sur le panel concerné. (pas comme un TextureBrush sur photoshop ou le focus semblable à la pointe de la souris).
        Protected mIsClicked As Boolean = False
        Private mIsInside As Boolean = False
        Protected mID As Integer 'mID est la position du control parmis ses frères. Les parent n'ayant pas de frère, leurs mID value is at -1. All Windows' mID is at -1 cause they don't have brothers. 
        ''' <summary>
        ''' Sorting indexes Parent.mChildren with mDepth, so mDepth must stay equal to the control's
        ''' position in that list.
        ''' </summary>
        Protected mDepth As Integer 'Utilisé pour le sorting des ctrl dans la liste du par. Win manager ou celle d'un parent. 
        Protected Friend mLevel As Integer = 0
        Protected mPosition As Vector2 'Position de base du control.
        Protected mSize As Vector2 'Grandeur de base du control.
        ''' <summary>
        ''' Assigned once in Init; the = and &lt;&gt; operators and focus handover compare it.
        ''' </summary>
        Protected mIndex As Integer = -1 'Est le numéro d'identifiant du ctrl permettant de le distinguer parmis tous les autres
        Private ReadOnly Manager As TZManager 'Manager.
        Protected Windows As TZWindowManager 'Windows' Manager

        ' Properties
        ' **********************
        ' Level of the control
        ' **
        Public ReadOnly Property MyIndex As Integer
            Get
                Return Me.mIndex
            End Get
        End Property
        Public Overridable Property AllowDrop As Boolean
        Public Overridable Property AutoScrollOffset As Vector2
        Public Overridable Property BackColor As Color
        Public ReadOnly Property Level As Integer
            Get
                Return Me.mLevel
            End Get
        End Property
        Public Property CanFocus As Boolean
            Get
                Return mIsFocusable
            End Get
            Set(value As Boolean)
                mIsFocusable = value
            End Set
        End Property
        Public Property CanRaiseEvents As Boolean
            Get
                Return mCanRaiseEvents
            End Get
            Set(value As Boolean)
                mCanRaiseEvents = value
            End Set
        End Property
        Public ReadOnly Property Controls As List(Of TZControl)
            Get
                Return mChildren
            End Get
        End Property
        Public Property Enabled As Boolean
        Public Overridable ReadOnly Property Focused As Boolean
            Get
                Return mIsFocused
            End Get
        End Property
        Public Overridable Property ForeColor As Color
        Public ReadOnly Property HasChildren As Boolean ' Indique si le conteneur possède des enfants
            Get
                If (mChildren Is Nothing) Then
                    Return False
                Else
                    If (mChildren.Count = 0) Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End Get
        End Property
        Friend Property ID As Integer
            Get
                ID = mID
            End Get
            Set(value As Integer)
                mID = value
            End Set
        End Property
        ''' <summary>
        ''' Get sums local offsets up the parent chain; Set stores the value as the local offset.
        ''' Example: parent at (100,50), child mPosition (10,10), so Position reads (110,60).
        ''' Writing back a value just read shifts a child by its parent's position. Set also raises
        ''' PositionChanged and Move.
        ''' </summary>
        Public Overridable Property Position As Vector2
            Get
                If (Parent IsNot Nothing) Then
                    Position = Parent.Position + mPosition
                Else
                    Position = mPosition
                End If
            End Get
            Set(value As Vector2)
                mPosition = value 'position (change x ou U suivant l'orientation)
                OnPositionChanged(Me) 'Raise l'event
                OnMove(Me) 'Aussi lié au Move
            End Set
        End Property 'Lis la position et la set (d'après le format du jeu)
        Public Property Size As Vector2
            Get
                Return mSize
            End Get
            Set(value As Vector2)
                mSize = value
                OnSizeChanged(Me) 'Offset axeU
            End Set
        End Property 'Format du jeu (Axe de base), lis la taille

        Private mI As Integer 'Used to replace "mSya as new integer" to avoid int def.
        Public Property ColorSeparator As String = "#"

        Public Property Name As String
        Public Property Parent As TZControl
        Public Property TabIndex As Integer
        Public Property TabStop As Boolean
        Public Property Tag As Object

        Public Overridable Property BorderStyle As eBorderStyle
        Private mBorder_Div2 As Single
        Friend mBorderSize As Integer
        Friend mBorderSizeSaved As Integer 'Use for Get/Show method
        Friend mBorderColor As Color
        Friend mBorderColorSaved As Color 'Use for Get/Show method
        ''' <summary>
        ''' Setting the size also updates the saved copy and the half size; for example 5 gives
        ''' mBorder_Div2 2.5.
        ''' </summary>
        Public Overridable Property BorderSize As Integer
            Get
                Return mBorderSize
            End Get
            Set(value As Integer)
                mBorderSize = value
                mBorderSizeSaved = value
                mBorder_Div2 = mBorderSize * 0.5F
            End Set
        End Property
        Public Overridable Property BorderColor As Color
            Get
                Return mBorderColor
            End Get
            Set(value As Color)
                mBorderColor = value
                mBorderColorSaved = value
            End Set
        End Property
        Public ReadOnly Property TopLevelControl As TZControl
            Get
                If Parent Is Nothing Then Return Me
                Return Parent.TopLevelControl
            End Get
        End Property
        Public Property Visible As Boolean

        ' *SPRITES* *TEXTURES* **************************************************************************************
        Public Property Texture_Source As Vector4
        ''' <summary>
        ''' Eight slots (upper bound 7), one per border piece, indexed by the eBorder value.
        ''' </summary>
        Private mTexture_Border(7) As Vector4 'Le ctrl possède systématiquement des borders
        Default Public Property Texture_Border(Side As eBorder) As Vector4
            Get
                Return mTexture_Border(Side)
            End Get
            Set(value As Vector4)
                mTexture_Border(Side) = value
            End Set
        End Property

        ' *MOVE METHOD* *MOVE*
        Public Property CanMove As Boolean 'Permet de savoir si le control bouge ou non (implique un click + update des coord + test de l'intersection)
        Friend mIsMoving As Boolean = False 'Le control est entrain de bouger. Utile à DoMove dans Control et WinManager
        Private mMouseLocationPivot As Vector2
        ' **************************************************************

        ' CHILD ****************
        Public ReadOnly Property ChildCount As Integer
            Get
                Return mChildren.Count
            End Get
        End Property

#Region "Constructor/Deconstructor"
        ''' <summary>
        ''' Nothing converts to 0 for Single, so Texture_Source starts as (0,0,1,1) and all eight
        ''' border pieces share it until set. Init(0) draws a unique mIndex; Add_Child later
        ''' re-inits with the real position.
        ''' </summary>
        Public Sub New()
            Windows = TZWindowManager.Instance()
            Me.Manager = TZManager.Instance()
            mChildren = New List(Of TZControl)

            ' Texture Border
            Texture_Source = New Vector4(Nothing, Nothing, 1, 1)
            Texture_Border(eBorder.TopLeft) = Texture_Source
            Texture_Border(eBorder.Top) = Texture_Source
            Texture_Border(eBorder.TopRight) = Texture_Source
            Texture_Border(eBorder.Left) = Texture_Source
            Texture_Border(eBorder.Right) = Texture_Source
            Texture_Border(eBorder.BottomLeft) = Texture_Source
            Texture_Border(eBorder.Bottom) = Texture_Source
            Texture_Border(eBorder.BottomRight) = Texture_Source
            Visible = True

            Init(0)

        End Sub
        ''' <summary>
        ''' Children are disposed from the end because each one removes itself from this list during
        ''' its own Dispose, which keeps the remaining indices valid. mChildren becomes Nothing
        ''' afterwards, which HasChildren, GetChildAtPoint and Contains test for.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Child dispose
                For i As Integer = mChildren.Count - 1 To 0 Step -1
                    mChildren.Item(i).Dispose()
                Next

                ' Remove yourself from your parent control's child list; the siblings after it
                ' move down one place, so their mDepth and mID follow the list position again.
                If Not Me.Parent Is Nothing Then
                    Me.Parent.mChildren.Remove(Me)
                    For i As Integer = 0 To Me.Parent.mChildren.Count - 1
                        Me.Parent.mChildren.Item(i).mDepth = i
                        Me.Parent.mChildren.Item(i).mID = i
                    Next
                End If

                mChildren.Clear()
                mChildren = Nothing

            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' Tells the Garbage Collector that we've deallocated our resources manually
            GC.SuppressFinalize(Me)
        End Sub

#End Region
        '***********CONTROL**************
        Public Sub Show()
            Visible = True
        End Sub
        Public Sub Hide()
            Visible = False
        End Sub
        Public Sub SetBounds(x As Integer, y As Integer, width As Integer, height As Integer)
            Position = New Vector2(x, y)
            Size = New Vector2(width, height)
        End Sub
        Public Sub SendToBack()
        End Sub
        Public Sub [Select]()
        End Sub
        ''' <summary>
        ''' Goes through OnGotFocus, which reorders the control with Sorting.
        ''' </summary>
        Public Sub BringToFront()
            OnGotFocus(Me)
        End Sub

#Region "Find method"
        ''' <summary>
        ''' Scans the parent's list after ctl.mID for the first sibling whose TabIndex is at least
        ''' Me.TabIndex; the backward branch scans from ctl.mID-1 down to 0 for the first whose
        ''' TabIndex is at most Me.TabIndex. Returns Me when nothing matches or there is no parent.
        ''' </summary>
        Public Function GetNextControl(ctl As TZControl, forward As Boolean) As TZControl
            If (Me.Parent Is Nothing) Then
                Return Me
            End If

            If (forward) Then
                For i As Integer = ctl.mID + 1 To Me.Parent.mChildren.Count - 1
                    If Me.Parent.mChildren(i).TabIndex >= Me.TabIndex Then
                        Return Me.Parent.mChildren(i)
                    End If
                Next
                Return Me
            Else
                For i As Integer = ctl.mID - 1 To 0 Step -1
                    If Me.Parent.mChildren(i).TabIndex <= Me.TabIndex Then
                        Return Me.Parent.mChildren(i)
                    End If
                Next
                Return Me
            End If
        End Function

        ''' <summary>
        ''' Searches from the end so the topmost child wins. WithChild is False, so a child matches
        ''' even when the point is over its own children.
        ''' </summary>
        Public Function GetChildAtPoint(pt As Vector2) As TZControl
            If (mChildren Is Nothing) Then
                Return Nothing
            End If
            For i As Integer = mChildren.Count - 1 To 0 Step -1
                If (mChildren(i).Intersect(pt, False)) Then
                    Return mChildren(i)
                End If
            Next
            Return Nothing
        End Function

        Public Function Contains(ctl As TZControl) As Boolean
            If (mChildren Is Nothing) Then
                Return False
            Else
                Return mChildren.Contains(ctl)
            End If
        End Function

#End Region

#Region "Core Method"
        ''' <summary>
        ''' mIndex is drawn only while it is still -1, so the second Init from Add_Child keeps the
        ''' identity given by the constructor. ID and mDepth both take the list position.
        ''' </summary>
        Friend Sub Init(ByVal ID As Integer)
            Me.ID = ID

            ' This set up the accurate hierarchic level in the software
            If mIndex = -1 Then 'Indique qu'une index n'a pas encore été distribué
                mIndex = Manager.mIndex.Get_Index
            End If
            mDepth = ID
        End Sub

        ''' <summary>
        ''' Init gets the current Count before the Add, so ID and mDepth equal the index the child
        ''' will occupy. Parent must be set before Fill_Level, which reads Parent.Level.
        ''' </summary>
        Protected Sub Add_Child(Control As TZControl)
            Control.Init(mChildren.Count)
            Control.Parent = Me
            Fill_Level(Control)
            mChildren.Add(Control)
        End Sub

        ''' <summary>
        ''' Recomputes the level for the whole subtree. Example: this control at level 1 makes the
        ''' added control 2 and that control's children 3.
        ''' </summary>
        Private Sub Fill_Level(ByRef Control As TZControl)
            If (Control.Parent IsNot Nothing) Then
                Control.mLevel = Control.Parent.Level + 1
            End If
            If (Control.HasChildren) Then
                For i As Integer = 0 To Control.mChildren.Count - 1
                    Fill_Level(Control.mChildren(i))
                Next
            End If
        End Sub

        Private MouseX As Integer
        Private MouseY As Integer
        Private MouseZ As Integer
        Private Mouse_Absolute As Vector2
        Private Mouse_Relative As Vector3
        Private Mouse_Event As MouseEventArgs
        Private Mouse_Left_Down As Boolean
        Private Mouse_Right_Down As Boolean
        Private Mouse_Left_Up As Boolean
        Private Mouse_Right_Up As Boolean
        Private Mouse_Buttons As MouseButtons

        ''' <summary>
        ''' Per frame the order is enter, hover, leave, move, wheel, down, then click and up, then
        ''' children. Children run only when mCanRaiseEvents is set, so turning events off on a
        ''' control silences its whole subtree.
        ''' </summary>
        Protected Friend Sub Process(ByRef Input As TZInput)
            Dim LastEventLevel As Integer = Windows.EventLevel ' Track de l'objet activé
            Dim MyLevel As Integer = Level 'Conserve le niveau de l'obj courant
            If (mCanRaiseEvents) Then 'Si les events sont lancés

#Region "Mouse Events"
                Mouse_Absolute = Input.Mouse_Position
                Mouse_Relative = Input.Mouse_Position_Relative
                MouseX = Mouse_Absolute.X
                MouseY = Mouse_Absolute.Y
                MouseZ = Mouse_Relative.Z

                Mouse_Left_Down = Input.Mouse_Buttons(eMouseButton.Button_1)
                Mouse_Right_Down = Input.Mouse_Buttons(eMouseButton.Button_2)
                ' Left or Right is set in Button when the button is held or reported by
                ' Mouse_Buttons_Pressed, so the down and up handlers see the same Button value.
                Mouse_Left_Up = Input.Mouse_Buttons_Pressed(eMouseButton.Button_1)
                Mouse_Right_Up = Input.Mouse_Buttons_Pressed(eMouseButton.Button_2)
                Mouse_Buttons = MouseButtons.None
                If (Mouse_Left_Down) OrElse (Mouse_Left_Up) Then
                    Mouse_Buttons = Mouse_Buttons Or MouseButtons.Left
                End If
                If (Mouse_Right_Down) OrElse (Mouse_Right_Up) Then
                    Mouse_Buttons = Mouse_Buttons Or MouseButtons.Right
                End If
                ' Clicks is always 0; Delta carries the relative Z value.
                Mouse_Event = New MouseEventArgs(Mouse_Buttons, 0, MouseX, MouseY, MouseZ)

                OnMouseEnter(Me, Mouse_Event)
                OnMouseHover(Me, Mouse_Event)
                OnMouseLeave(Me, Mouse_Event)

                If (Mouse_Relative.X <> 0) OrElse (Mouse_Relative.Y <> 0) Then
                    OnMouseMove(Me, Mouse_Event)
                End If
                If (Mouse_Relative.Z <> 0) Then
                    OnMouseWheel(Me, Mouse_Event)
                End If
                If (Mouse_Left_Down) OrElse (Mouse_Right_Down) Then
                    OnMouseDown(Me, Mouse_Event)
                End If
                If (Mouse_Left_Up) OrElse (Mouse_Right_Up) Then
                    OnClick(Me, Mouse_Event)
                    OnMouseUp(Me, Mouse_Event)
                End If
                Process_Children(Input)
#End Region

            End If
        End Sub

        Protected Friend Sub Process_Children(ByRef Input As TZInput)
            If (HasChildren) Then ' Return TRUE if control have child(ren)
                ' EventLevel takes this control's level before its children run.
                Windows.EventLevel = Level
                ' Walks from the end so the topmost child is processed first.
                For mI = mChildren.Count - 1 To 0 Step -1
                    mChildren(mI).Process(Input)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Draws the border first, then the background clipped to the parent's rectangle, then
        ''' sprites and text. It reads Parent unconditionally, so it is meant for controls that have
        ''' a parent.
        ''' </summary>
        Protected Overridable Sub Render()

            Render_Border()

            ' Interface ****************************************************************************************************
            ' Start with the Presentation
            ' Background
            Windows.mSprite.Area_Begin(New Vector4(Parent.Position.X, Parent.Position.Y, Parent.Size.X, Parent.Size.Y))
            'Create the limitation of render area of the control
            If (BackColor.A <> 0) Then 'If background is completely transparent, skip it !
                ' Alpha is capped by the parent's: parent alpha 128 and own alpha 200 draw at 128.
                Windows.mSprite.Draw(Texture_Source, New Vector4(Position.X, Position.Y, Size.X, Size.Y), Color.FromArgb(Math.Min(Parent.BackColor.A, BackColor.A), BackColor), 0) 'Min return the underline item of your both compares (here, color A part)

            End If
            ' Other part of presentation (Ascii, Border, Image...)
            Windows.Render_Sprite() 'Draw Sprite
            Windows.Render_Text(New Vector4(Position.X, Position.Y, Size.X, Size.Y)) 'Draw Text
            Windows.mSprite.Area_End()
        End Sub
        ''' <summary>
        ''' Draws direct children from index 0 up, so later children cover earlier ones.
        ''' </summary>
        Protected Friend Sub Render_Children()
            If (HasChildren) Then
                For mI = 0 To mChildren.Count - 1
                    mChildren(mI).Render()
                Next
            End If
        End Sub
        ''' <summary>
        ''' Flat draws corner squares of BorderSize outside the rectangle plus four side strips.
        ''' Example: at (10,10), size 100x50, BorderSize 2, the outline spans (8,8) to (112,62).
        ''' </summary>
        Protected Overridable Sub Render_Border() 'Gère le rendu d'un Border
            Select Case (BorderStyle)
                Case Is = eBorderStyle.Flat
                    ' Corner + Side(four) = Total Side 
                    If (BorderSize <> 0) Then
                        ' Corner******************************************************************
                        windows.msprite.draw(Texture_Border(eBorder.TopLeft), New Vector4(Position.X - CSng(BorderSize), Position.Y - CSng(BorderSize), CSng(BorderSize), CSng(BorderSize)), BorderColor, 0) 'Left corner
                        windows.msprite.draw(Texture_Border(eBorder.TopRight), New Vector4(Position.X + Size.X, Position.Y - CSng(BorderSize), CSng(BorderSize), CSng(BorderSize)), BorderColor, 0) 'Right corner
                        windows.msprite.draw(Texture_Border(eBorder.BottomLeft), New Vector4(Position.X - CSng(BorderSize), Position.Y + Size.Y, CSng(BorderSize), CSng(BorderSize)), BorderColor, 0) 'Left corner
                        windows.msprite.draw(Texture_Border(eBorder.BottomRight), New Vector4(Position.X + Size.X, Position.Y + Size.Y, CSng(BorderSize), CSng(BorderSize)), BorderColor, 0) 'Right corner

                        ' Side********************************************************************
                        windows.msprite.draw(Texture_Border(eBorder.Left), New Vector4(Position.X - CSng(BorderSize), Position.Y, CSng(BorderSize), CSng(Size.Y)), BorderColor, 0) 'Left Side
                        windows.msprite.draw(Texture_Border(eBorder.Top), New Vector4(Position.X, Position.Y - CSng(BorderSize), CSng(Size.X), CSng(BorderSize)), BorderColor, 0) 'Top
                        windows.msprite.draw(Texture_Border(eBorder.Bottom), New Vector4(Position.X, Position.Y + Size.Y, CSng(Size.X), CSng(BorderSize)), BorderColor, 0) 'Bottom

                        windows.msprite.draw(Texture_Border(eBorder.Right), New Vector4(Position.X + Size.X, Position.Y, CSng(BorderSize), CSng(Size.Y)), BorderColor, 0) 'Right Side
                    End If

                ' Left and top pieces use half the size and sit half outside; right and bottom
                ' pieces use the full size. BorderSize 4 gives a left strip 2 wide at X-2 and a
                ' right strip 4 wide at X+width.
                Case Is = eBorderStyle.Up
                    ' Corner(Transcribe on Border_Div2) + Side(four) = Total Side 
                    If (BorderSize <> 0) Then

                        ' Corner******************************************************************

                        windows.msprite.draw(Texture_Border(eBorder.TopLeft), New Vector4(Position.X - mBorder_Div2, Position.Y - mBorder_Div2, CSng(mBorder_Div2), CSng(mBorder_Div2)), BorderColor, 0) 'Left corner
                        windows.msprite.draw(Texture_Border(eBorder.TopRight), New Vector4(Position.X + Size.X, Position.Y - CSng(mBorder_Div2), BorderSize, CSng(mBorder_Div2)), BorderColor, 0) 'Right corner
                        windows.msprite.draw(Texture_Border(eBorder.BottomLeft), New Vector4(Position.X - mBorder_Div2, Position.Y + Size.Y, CSng(mBorder_Div2), CSng(BorderSize)), BorderColor, 0) 'Left corner
                        windows.msprite.draw(Texture_Border(eBorder.BottomRight), New Vector4(Position.X + Size.X, Position.Y + Size.Y, CSng(BorderSize), CSng(BorderSize)), BorderColor, 0) 'Right corner

                        ' Side********************************************************************
                        windows.msprite.draw(Texture_Border(eBorder.Left), New Vector4(Position.X - mBorder_Div2, Position.Y, CSng(mBorder_Div2), CSng(Size.Y)), BorderColor, 0) 'Left Side
                        windows.msprite.draw(Texture_Border(eBorder.Top), New Vector4(Position.X, Position.Y - mBorder_Div2, Size.X, CSng(mBorder_Div2)), BorderColor, 0) 'Top
                        windows.msprite.draw(Texture_Border(eBorder.Bottom), New Vector4(Position.X, Position.Y + Size.Y, Size.X, CSng(BorderSize)), BorderColor, 0) 'Bottom
                        windows.msprite.draw(Texture_Border(eBorder.Right), New Vector4(Position.X + Size.X, Position.Y, BorderSize, CSng(Size.Y)), BorderColor, 0) 'Right Side
                    End If

                ' Half-size pieces go on the right and bottom, full-size pieces on the left and
                ' top. Later draws cover earlier ones where they overlap.
                Case Is = eBorderStyle.Down
                    ' Side(three only, left exclude) + Juncture (two) = Total Side 
                    If (BorderSize <> 0) Then
                        windows.msprite.draw(Texture_Border(eBorder.TopRight), New Vector4(Position.X + Size.X, Position.Y - BorderSize, CSng(mBorder_Div2), CSng(BorderSize)), BorderColor, 0) 'Top
                        windows.msprite.draw(Texture_Border(eBorder.BottomLeft), New Vector4(Position.X - BorderSize, Position.Y + Size.Y, CSng(BorderSize), CSng(mBorder_Div2)), BorderColor, 0) 'Left Side (Inside only)
                        windows.msprite.draw(Texture_Border(eBorder.BottomRight), New Vector4(Position.X + Size.X, Position.Y + Size.Y, CSng(mBorder_Div2), CSng(mBorder_Div2)), BorderColor, 0) 'Bottom
                        windows.msprite.draw(Texture_Border(eBorder.Bottom), New Vector4(Position.X, Position.Y + Size.Y, Size.X, CSng(mBorder_Div2)), BorderColor, 0) 'Bottom
                        windows.msprite.draw(Texture_Border(eBorder.Right), New Vector4(Position.X + Size.X, Position.Y, CSng(mBorder_Div2), CSng(Size.Y)), BorderColor, 0) 'Right Side (Outside only)
                        windows.msprite.draw(Texture_Border(eBorder.TopLeft), New Vector4(Position.X - BorderSize, Position.Y - BorderSize, CSng(BorderSize), CSng(BorderSize)), BorderColor, 0) 'Left corner
                        windows.msprite.draw(Texture_Border(eBorder.Left), New Vector4(Position.X - BorderSize, Position.Y, CSng(BorderSize), CSng(Size.Y)), BorderColor, 0) 'Left Side
                        windows.msprite.draw(Texture_Border(eBorder.Top), New Vector4(Position.X, Position.Y - BorderSize, CSng(Size.X), CSng(BorderSize)), BorderColor, 0) 'Top
                    End If

                Case Is = eBorderStyle.None
                    'Do nothing

            End Select
        End Sub

#End Region

#Region "Outils"
        ''' <summary>
        ''' Edges are inclusive: with X 10 and width 100, X 110 still hits. The point must also lie
        ''' inside the parent, checked recursively, so every ancestor clips. With WithChild set, a
        ''' point on a direct child returns False, so the control counts as hit only where no child
        ''' covers it. A hidden control is never hit, so it takes no mouse events (only its leave)
        ''' and covers nothing of its parent.
        ''' </summary>
        Protected Function Intersect(pt As Vector2, WithChild As Boolean) As Boolean
            If Not Visible Then Return False
            ' Check for the main control
            If (pt.X >= Position.X) Then 'Check mouse X position regarding of Left/Right side
                If (pt.Y >= Position.Y) Then
                    If (pt.X <= Position.X + Size.X) Then
                        If (pt.Y <= Position.Y + Size.Y) Then

                            If (Parent IsNot Nothing) AndAlso (Parent.Intersect(pt, False) = False) Then
                                Return False
                            End If

                            ' Check for child too, it's the first (like Window.Manager) to check child intersection
                            ' Checking the child is the logical way, because it's on top of the main control
                            If (WithChild) Then
                                For mI = mChildren.Count - 1 To 0 Step -1
                                    If (mChildren.Item(mI).Intersect(pt, False) = True) Then
                                        Return False 'That's not the best way as WinManager who think he is hover the +TOP+ Windows (not really but it's better than this function way (return no choice))
                                    End If
                                Next
                            End If
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same rectangle test as Intersect, without parent clipping or child exclusion. It reads
        ''' Manager.Input directly instead of event arguments.
        ''' </summary>
        Public ReadOnly Property MouseIsInside As Boolean
            Get
                ' Detect if the mouse cursor is hoving the control (with it's childs)
                Dim Mouse_Position As Vector2 = Manager.Input.Mouse_Position

                ' Check for the main control
                If (Mouse_Position.X >= Position.X) Then 'Check mouse X position regarding of Left/Right side
                    If (Mouse_Position.Y >= Position.Y) Then
                        If (Mouse_Position.X <= Position.X + Size.X) Then
                            If (Mouse_Position.Y <= Position.Y + Size.Y) Then
                                ' El control is really click
                                Return True 'That's not the best way as WinManager who think he is hover the +TOP+ Windows (not really but it's better than this function way (return no choice))
                            End If
                        End If
                    End If
                End If
                Return False 'False if the control isn't clicked
            End Get
        End Property
        ''' <summary>
        ''' True when the cursor is within any visible direct child's own rectangle.
        ''' </summary>
        Public ReadOnly Property MouseIsInsideChild As Boolean
            Get
                Dim Mouse_Position As Vector2 = Manager.Input.Mouse_Position

                ' Check for child too, it's the first (like Window.Manager) to check child intersection
                ' Checking the child is the logical way, because it's on top of the main control
                For mI = mChildren.Count - 1 To 0 Step -1
                    If mChildren(mI).Visible AndAlso mChildren(mI).MouseIsInside Then ' If he check if his child is clicked, we deduce that he is clicked too
                        Return True 'A way to Check if is Me or a Child, to return TRUE, and cancel the "event" when mouse click the main window and is on his child
                    End If
                Next
                Return False 'Return false if nothing child is over. 
            End Get
        End Property

        ' Procedure **************************************************************************
        Private Sub Sorting(ByVal Focus_ID As Integer)
            If Parent IsNot Nothing Then
                ' Take a control
                Dim ctr As TZControl = Parent.mChildren(Focus_ID)
                ' Remove the control and re-insert it at a new position (here, the end <> front)
                Parent.mChildren.RemoveAt(Focus_ID)
                ' Inserting at Count appends, which places the control on top.
                Parent.mChildren.Insert(Parent.mChildren.Count, ctr)
                ' Re-create the previous real depth information linked to the "new" hierarchy switch (user work with mDepth v instead of mID v, mID is update automatically !) 
                For i As Integer = 0 To Parent.mChildren.Count - 1
                    Parent.mChildren.Item(i).mDepth = i
                    Parent.mChildren.Item(i).mID = i
                Next
                ' * End *
                ' At the end, if a Parent exist at this new position, finish to tran
                If (ctr.Parent.Parent IsNot Nothing) Then
                    ctr.Parent.Sorting(ctr.Parent.mDepth) 'Add the new orientate win in top level control
                End If
            End If
        End Sub

        ' *OPERATORS*
        Public Shared Operator =(Ctrl1 As TZControl, Ctrl2 As TZControl) As Boolean
            If Ctrl1.MyIndex = Ctrl2.MyIndex Then Return True
            Return False
        End Operator
        Public Shared Operator <>(Ctrl1 As TZControl, Ctrl2 As TZControl) As Boolean
            If Ctrl1.MyIndex <> Ctrl2.MyIndex Then Return True
            Return False
        End Operator

#End Region

    End Class
End Namespace
