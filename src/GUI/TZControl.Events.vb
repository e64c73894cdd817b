Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices

Namespace GUI
    Partial Public MustInherit Class TZControl
        ' * EVENTS * 
        ' Core
        Public Event Click(sender As TZControl, e As Windows.Forms.MouseEventArgs)
        Public Event ControlAdded(sender As TZControl)
        Public Event ControlRemoved(sender As TZControl)
        Public Event DragDrop(sender As TZControl, e As Windows.Forms.DragEventArgs)
        Public Event DragEnter(sender As TZControl, e As Windows.Forms.DragEventArgs)
        Public Event DragLeave(sender As TZControl, e As EventArgs)
        Public Event DragOver(sender As TZControl, e As Windows.Forms.DragEventArgs)
        Public Event EnabledChanged(sender As TZControl)
        Public Event GotFocus(sender As TZControl)
        Public Event KeyDown(sender As TZControl, e As Windows.Forms.KeyEventArgs)
        Public Event KeyPress(sender As TZControl, e As Windows.Forms.KeyPressEventArgs)
        Public Event KeyUp(sender As TZControl, e As Windows.Forms.KeyEventArgs)
        Public Event PositionChanged(sender As TZControl)
        Public Event LostFocus(sender As TZControl)
        Public Event MouseDown(sender As TZControl, e As Windows.Forms.MouseEventArgs)
        Public Event MouseEnter(sender As TZControl, e As EventArgs)
        Public Event MouseHover(sender As TZControl, e As EventArgs)
        Public Event MouseLeave(sender As TZControl, e As EventArgs)
        Public Event MouseMove(sender As TZControl, e As Windows.Forms.MouseEventArgs)
        Public Event MouseUp(sender As TZControl, e As Windows.Forms.MouseEventArgs)
        Public Event MouseWheel(sender As TZControl, e As Windows.Forms.MouseEventArgs)
        Public Event Move(sender As TZControl)
        Public Event Resize(sender As TZControl)
        Public Event SizeChanged(sender As TZControl)
        Public Event TabIndexChanged(sender As TZControl)
        Public Event TabStopChanged(sender As TZControl)
        Public Event TextChanged(sender As TZControl)
        Public Event VisibleChanged(sender As TZControl)

        ' * EVENTS INVOKER *
        ' Core
        ' By default, it's not a good idea to raise events in child class, so we declare them VIRTUAL.
        Protected Overridable Sub OnControlAdded(ctl As TZControl)
            RaiseEvent ControlAdded(ctl)
        End Sub
        Protected Overridable Sub OnControlRemoved(ctl As TZControl)
            RaiseEvent ControlRemoved(ctl)
        End Sub
        Protected Overridable Sub OnDragDrop(ctl As TZControl, e As DragEventArgs)
            RaiseEvent DragDrop(ctl, e)
        End Sub
        Protected Overridable Sub OnDragEnter(ctl As TZControl, e As DragEventArgs)
            RaiseEvent DragEnter(ctl, e)
        End Sub
        Protected Overridable Sub OnDragLeave(ctl As TZControl, e As DragEventArgs)
            RaiseEvent DragLeave(ctl, e)
        End Sub
        Protected Overridable Sub OnDragOver(ctl As TZControl, e As DragEventArgs)
            RaiseEvent DragOver(ctl, e)
        End Sub
        Protected Overridable Sub OnEnableChanged(ctl As TZControl)
            RaiseEvent EnabledChanged(ctl)
        End Sub
        Protected Overridable Sub OnVisibleChanged(ctl As TZControl)
            RaiseEvent VisibleChanged(ctl)
        End Sub
        Protected Overridable Sub OnPositionChanged(ctl As TZControl)
            RaiseEvent PositionChanged(ctl)
        End Sub
        Protected Overridable Sub OnSizeChanged(ctl As TZControl)
            RaiseEvent SizeChanged(ctl)
        End Sub

        Protected Overridable Sub OnGotFocus(ctl As TZControl)
            ' Nothing happens when no control holds focus or when ctl already holds it. Identity
            ' is compared by MyIndex, not by reference.
            If (Windows.FocusedControl IsNot Nothing) AndAlso (ctl.MyIndex <> Manager.mWindows.FocusedControl.MyIndex) Then
                ' OnLostFocus clears FocusedControl and the old holder's focus flags; ctl, the
                ' control taking focus, is handed to its LostFocus event.
                Windows.FocusedControl.OnLostFocus(ctl)

                ' Change de focus
                Windows.FocusedControl = ctl
                ctl.mIsFocused = True
                ' Sorting moves ctl to the end of its parent's child list and renumbers mDepth.
                ' Children are drawn from index 0 upward and processed from the end, so the
                ' focused control is drawn last and tested for input first.
                ctl.Sorting(ctl.mDepth)

                ' Put that 'FocusTaken' with no ClosedBracket value to say that's OK, the focus is taken
                Windows.FocusTaken = True

                RaiseEvent GotFocus(ctl)
            End If
        End Sub
        Protected Overridable Sub OnLostFocus(ctl As TZControl)
            mIsFocused = False
            mIsClicked = False
            Windows.FocusedControl = Nothing 'But there's nothing in List now...so be careful for that issue in 'OnFocus' ?

            RaiseEvent LostFocus(ctl)
        End Sub
        Protected Overridable Sub OnKeyDown(ctl As TZControl, e As System.Windows.Forms.KeyEventArgs)
            RaiseEvent KeyDown(ctl, e)
        End Sub
        Protected Overridable Sub OnKeyUp(ctl As TZControl, e As System.Windows.Forms.KeyEventArgs)
            RaiseEvent KeyUp(ctl, e)
        End Sub
        Protected Overridable Sub OnKeyPress(ctl As TZControl, e As System.Windows.Forms.KeyPressEventArgs)
            RaiseEvent KeyPress(ctl, e)
        End Sub
        ''' <summary>
        ''' Hands this control the keys TZInput collected, as "{F5}a": a key named in braces raises
        ''' KeyDown then KeyUp, any other character KeyPress.
        ''' </summary>
        Friend Sub Process_Keys(Typed As String)
            Dim i As Integer = 0
            Dim Key As System.Windows.Forms.Keys
            Do While i < Typed.Length
                Dim Closing As Integer = -1
                If (Typed(i) = "{"c) Then
                    Closing = Typed.IndexOf("}"c, i)
                End If
                If (Closing > i + 1) AndAlso (Char.IsLetter(Typed(i + 1))) AndAlso
                   ([Enum].TryParse(Typed.Substring(i + 1, Closing - i - 1), True, Key)) Then
                    OnKeyDown(Me, New KeyEventArgs(Key))
                    OnKeyUp(Me, New KeyEventArgs(Key))
                    i = Closing + 1
                Else
                    OnKeyPress(Me, New KeyPressEventArgs(Typed(i)))
                    i += 1
                End If
            Loop
        End Sub

        Protected Overridable Sub OnClick(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            ' Checks this instance's mIsInside rather than ctl's. Process passes Me, so the two
            ' agree there.
            If (mIsInside) Then
                RaiseEvent Click(ctl, e)
            End If
        End Sub
        Protected Overridable Sub OnMouseDown(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            If (ctl Is Nothing) Then
                MsgBox("pas bon")
            End If
            ' While any control is being dragged, presses start nothing on other controls.
            If (ctl.mIsInside) AndAlso (Not Windows.ControlMoving) Then
                ' Records the tree level of the control that received the press.
                Windows.EventLevel = ctl.Level
                If (Not Windows.FocusTaken) Then 'Indique que le focus n'a pas encore été pris car mouse down est le premier event appelé
                    If (ctl.CanFocus) Then 'if control need to take focus, let's do it... 
                        OnGotFocus(ctl)
                    Else 'else, his parent take it
                        OnGotFocus(ctl.Parent)
                    End If
                End If
                ' Dragging is armed only for the left button and only while this instance holds
                ' focus. The pivot records the press point so that OnMouseMove moves by the
                ' difference.
                If (Focused) AndAlso (e.Button = MouseButtons.Left) Then
                    If (Not ctl.mIsMoving) Then
                        ctl.mIsMoving = True
                    End If
                    ctl.mMouseLocationPivot = New Vector2(e.X, e.Y)
                End If
                RaiseEvent MouseDown(ctl, e)
            End If
        End Sub
        Protected Overridable Sub OnMouseUp(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            If (ctl.mIsInside) Then 'il faut d'abbord vérifier que la souris est encore dessus
                If (ctl.mIsMoving) Then
                    ctl.mIsMoving = False
                End If
                ' Releasing over the control ends the drag here and in the window manager, and
                ' clears FocusTaken. A release outside the control skips this; the window manager
                ' clears FocusTaken on the next frame with no button held.
                Windows.StopMoving()
                Windows.FocusTaken = False
                RaiseEvent MouseUp(ctl, e)
            End If
        End Sub
        Protected Overridable Sub OnMouseEnter(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            ' Entry needs three things: the control is not already inside, the point is over it
            ' but not over one of its children, and the left button is not held. So dragging
            ' across controls raises no enter events.
            If (Not ctl.mIsInside) AndAlso (ctl.Intersect(New Vector2(e.X, e.Y), True)) AndAlso (e.Button <> MouseButtons.Left) Then

                If (Windows.ControlEnter IsNot Nothing) Then

                    ' Both controls are at the same tree level. A control with a smaller mDepth
                    ' lies below the current ControlEnter and is ignored, so the one drawn on top
                    ' keeps the hover. Otherwise the previous control is forced out before this
                    ' one takes over.
                    If (ctl.Level = Windows.ControlEnter.Level) Then 'si on est sur cette partie du code c'est que ctrl est vers le bas et entre dans une fenetre qui en contient d'autres
                        ' si ctrl est un enfant de ControlEnter alors : Check le depth, on passe sur le plus haut destructeur !
                        ' si ctrl est un parent de ControlEnter alors : Tout va bien car le sorting c'est bien passé dans OnFocus
                        If (ctl.mDepth < Windows.ControlEnter.mDepth) Then
                            Exit Sub
                        Else
                            If (ctl.mIndex <> Windows.ControlEnter.mIndex) Then
                                Windows.ControlEnter.OnMouseForceLeave(Windows.ControlEnter, e)
                            End If
                        End If
                    End If

                End If

                ' When the levels differ, the previous ControlEnter gets no leave event here; it
                ' is simply replaced.
                Windows.ControlEnter = ctl
                ctl.mIsInside = True
                RaiseEvent MouseEnter(ctl, e)
            End If
        End Sub
        ' Permet de terminer le MoveEvent sans avoir quitté le ctrl, typiquement : quand le WindowManager prend le relais, le dernier event est reçu mais on n'a pas quitté le control. 
        Protected Overridable Sub OnMouseForceLeave(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            ' Unlike OnMouseLeave, this does not test the point and does not clear ControlEnter;
            ' the caller replaces ControlEnter itself.
            ctl.mIsInside = False
            Windows.StopMoving()

            RaiseEvent MouseLeave(ctl, e)
        End Sub
        Protected Overridable Sub OnMouseLeave(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            ' The point is tested with children excluded from the hit area, so moving from a
            ' control onto one of its children counts as leaving it.
            If (ctl.mIsInside) AndAlso (Not ctl.Intersect(New Vector2(e.X, e.Y), True)) Then
                ' Faire un StopMoving mais pas un MouseUp
                ctl.mIsInside = False
                Windows.StopMoving()
                Windows.ControlEnter = Nothing 'Car on est en dehors

                RaiseEvent MouseLeave(ctl, e)
            End If
        End Sub
        Protected Overridable Sub OnMouseHover(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            If (ctl.mIsInside) Then
                RaiseEvent MouseHover(ctl, e)
            End If
        End Sub

        Protected Overridable Sub OnMouseMove(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            If (ctl.mIsInside) Then ' Vérifie si on est dans le control
                If (ctl.CanMove) AndAlso (ctl.mIsMoving) Then 'Vérifi si le control peut bouger et a indiqué qu'il bouge
                    ' ControlMoving blocks OnMouseDown on every control until StopMoving is
                    ' called.
                    Windows.ControlMoving = True 'Indique au WindowManager directement pour le 'EventLevel'
                    ' An ID of -1 marks a control without siblings, as the mID comment states;
                    ' such controls take the simple path.
                    If (ctl.Parent IsNot Nothing) AndAlso (ctl.Parent.ID <> -1) Then
                        ' The Position getter returns the absolute position (parent plus local),
                        ' but the setter stores a local offset, so the parent's absolute position
                        ' is subtracted first. Example: parent at (100,50), local (10,10), pivot
                        ' (120,70), mouse at (125,72): 110-100+5, 60-50+2 gives a new local
                        ' position of (15,12).
                        ctl.Position = ctl.Position - ctl.Parent.Position + New Vector2(e.X, e.Y) - ctl.mMouseLocationPivot
                    Else 'isn't a child, for him move is very simple
                        ctl.Position += New Vector2(e.X, e.Y) - ctl.mMouseLocationPivot
                    End If
                    ' The pivot advances on every move, so each step applies only the delta since
                    ' the previous event.
                    ctl.mMouseLocationPivot = New Vector2(e.X, e.Y)
                End If
                RaiseEvent MouseMove(ctl, e)
            End If
        End Sub
        Protected Overridable Sub OnMouseWheel(ctl As TZControl, e As System.Windows.Forms.MouseEventArgs)
            If (ctl.mIsInside) Then
                RaiseEvent MouseWheel(ctl, e)
            End If
        End Sub

        Protected Overridable Sub OnMove(ctl As TZControl)
            RaiseEvent Move(ctl)
        End Sub
        Protected Overridable Sub OnTabIndexChanged(ctl As TZControl)
            RaiseEvent TabIndexChanged(ctl)
        End Sub
        Protected Overridable Sub OnTabStopChanged(ctl As TZControl)
            RaiseEvent TabStopChanged(ctl)
        End Sub
        Protected Overridable Sub OnTextChanged(ctl As TZControl)
            RaiseEvent TextChanged(ctl)
        End Sub


    End Class
End Namespace
