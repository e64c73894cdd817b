' Queues sprites during a frame and draws them together in a fixed order when Render is called,
' then empties the queue; the whole file compiles only when the Win symbol is defined. Add stores
' a copy of each sprite's draw settings and numbers screen sprites, those with no actor, in
' arrival order. Render sorts the queue with Struct_Sprite.CompareTo, calls each sprite's
' Rendering with its stored settings, and restarts the numbering for the next frame.
#If Win Then
Imports ValdeNor.Texture
Imports ValdeNor.Scene

Namespace Graphics
    Friend Class TZSpriteBatch
        Implements IDisposable

#Region " Singleton "

        Private Shared _TZSpriteBatch As TZSpriteBatch
        Private Shared ReadOnly mylock As New Object
        Public Shared Function Instance() As TZSpriteBatch
            SyncLock mylock
                If _TZSpriteBatch Is Nothing Then
                    _TZSpriteBatch = New TZSpriteBatch
                End If

                Return _TZSpriteBatch
            End SyncLock
        End Function


        Public Shared Function IsInstanced() As Boolean

            If _TZSpriteBatch Is Nothing Then
                IsInstanced = False
            Else
                IsInstanced = True
            End If
        End Function
#End Region

        ''' <summary>
        ''' Draw settings captured by Add for one sprite; as a structure, each list entry is an
        ''' independent copy.
        ''' </summary>
        Private Structure Struct_Sprite
            Implements IComparable

            Dim Sprite As TZSprite
            Dim Texture As TZTexture
            Dim Clear As Boolean
            Dim Is3D As Boolean
            Dim DepthTest As Boolean
            Dim AlphaTest As Single
            Dim Actor As TZActor
            Dim ZOrder As Integer

            <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
            Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
                Dim value As Struct_Sprite

                value = CType(obj, Struct_Sprite)
                ' Actor sprites come first, in order of decreasing Position.Z. Screen sprites, those
                ' with no actor, come after them and keep their insertion order by ZOrder.
                ' List.Sort is unstable, so sprites with equal Z have no fixed order.
                If Actor Is Nothing AndAlso value.Actor Is Nothing AndAlso ZOrder < value.ZOrder Then
                    Return -1
                ElseIf Actor Is Nothing Then
                    Return +1
                ElseIf value.Actor Is Nothing Then
                    Return -1
                Else
                    If Actor.Position.Z < value.Actor.Position.Z Then
                        Return +1
                    ElseIf Actor.Position.Z > value.Actor.Position.Z Then
                        Return -1
                    End If
                End If

                Return 0
            End Function

        End Structure

        ''' <summary>
        ''' Per-frame queue that Render empties.
        ''' </summary>
        Private mListSprites As New List(Of Struct_Sprite)
        ''' <summary>
        ''' Scratch value reused by Add and Render; because it is a structure, adding it to the list
        ''' stores a copy.
        ''' </summary>
        Private mSpriteData As Struct_Sprite
        ''' <summary>
        ''' Next ZOrder for a screen sprite; it restarts at 0 on each Render.
        ''' </summary>
        Private Zorders As Integer = 0

        Private Sub New()
        End Sub

        <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Add(ByRef mSprite As TZSprite, ByRef Actor As TZActor, texture As TZTexture, Clear As Boolean, Is3D As Boolean, DepthTest As Boolean, AlphaTest As Single)
            ' A sprite already queued this frame is ignored, so the settings from its first Add
            ' win. The check compares references and takes time linear in the queue length.
            For i = 0 To mListSprites.Count - 1
                If mListSprites.Item(i).Sprite Is mSprite Then Exit Sub
            Next

            With mSpriteData
                .Sprite = mSprite
                .Texture = texture
                .Clear = Clear
                .Is3D = Is3D
                .DepthTest = DepthTest
                .AlphaTest = AlphaTest
                .Actor = Actor

                ' Only screen sprites are numbered; for actor sprites ZOrder keeps whatever the
                ' scratch held, which CompareTo reads only when both sprites have no actor.
                If Actor Is Nothing Then
                    .ZOrder = Zorders
                    Zorders += 1
                End If

            End With

            mListSprites.Add(mSpriteData)
        End Sub

        <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Render()
            ' For example, actor sprites at Z 5 and 2 draw Z 5 first, then screen sprites numbered
            ' 0, 1 and 2.
            mListSprites.Sort()
            For Each struct As Struct_Sprite In mListSprites
                mSpriteData = struct
                With mSpriteData
                    .Sprite.Rendering(.Texture, .Clear, .Is3D, .DepthTest, .AlphaTest)
                End With
            Next

            ' Because of this clear, sprites must be added again every frame to stay visible.
            mListSprites.Clear()
            Zorders = 0
        End Sub

#Region "IDisposable Support"

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only clears the shared reference, so the next Instance call builds an empty batch.
            _TZSpriteBatch = Nothing
        End Sub


        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
#End If
