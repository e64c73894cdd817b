' Per-instance skinning state: the node tree that animation writes into, the clip time, the
' looping and override settings, and the axis locks with the saved offset they restore. Clone
' copies the settings but keeps the same RootNodeOfTree object, so a clone and its source pose one
' shared tree.
Imports SlimDX

Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class SkinnedInstanceData : Implements IDisposable

            Friend RootNodeOfTree As ModelNode 'PICK TRANSLATION FROM HERE
            Friend currentFrame As Integer 'FOR REFFERENCING FRAME-NR. IN GUI
            Friend LoopAnimation As Boolean = True
            Friend CurrentAnimFrameTime As Single
            ''' <summary>
            ''' -1 turns the override off; AnimationTimeLogic uses any value of 0 or more as the
            ''' frame time.
            ''' </summary>
            Friend OverrideAnimFrameTime As Single = -1 'HOLD CURRENT FRAME IF > 0 - 
            ''' <summary>
            ''' Copied into each clip's DurationInTickAdded when the clip is read, which lengthens
            ''' its loop period.
            ''' </summary>
            Friend addedLoppingDuration As Double 'Animation loop secound abort Duration
            Friend SavedRooNodePostion As Vector3
            Friend Lock_Animation_X As Boolean
            Friend Lock_Animation_Y As Boolean
            Friend Lock_Animation_Z As Boolean

            'CLONED THE INSTANCE-DATA BUT THE MESH DATA CONNECTED IS SAME AS SINGLE
            Friend Function Clone() As SkinnedInstanceData
                Return New SkinnedInstanceData With {.RootNodeOfTree = RootNodeOfTree, .currentFrame = currentFrame, .LoopAnimation = LoopAnimation, .CurrentAnimFrameTime = CurrentAnimFrameTime, .OverrideAnimFrameTime = OverrideAnimFrameTime, .addedLoppingDuration = addedLoppingDuration, .SavedRooNodePostion = SavedRooNodePostion, .Lock_Animation_X = Lock_Animation_X, .Lock_Animation_Y = Lock_Animation_Y, .Lock_Animation_Z = Lock_Animation_Z}
            End Function

#Region "IDisposable Support"
            Private disposedValue As Boolean

            Protected Overridable Sub Dispose(disposing As Boolean)
                ' Runs only once, because the flag makes later calls do nothing. Disposing the
                ' root disposes the whole tree.
                If Not Me.disposedValue Then
                    If disposing Then
                        RootNodeOfTree.Dispose()
                    End If
                    Me.disposedValue = True
                End If
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

    End Class
End Namespace
