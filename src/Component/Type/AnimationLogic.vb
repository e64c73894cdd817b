' Per-instance playback state: the selected clip index, whether it runs, the engine time it
' started at, and its own list of clips that SkinnedData.Update reads. Clone copies the settings
' and clones each clip in turn.
Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class AnimationLogic
            Friend TimeStart As Single
            ''' <summary>
            ''' Index into Animations; UpdateModelAnimations does nothing unless it is below the
            ''' list count.
            ''' </summary>
            Friend CurrentAnimation As Integer
            Friend AnimationRunning As Boolean
            Friend Animations As New List(Of RigAnimation)

            'CLONED THE ANIMATION-CURRENT-STATUS BUT THE ANIMATION DATA CONNECTED IS SAME AS SINGLE
            Friend Function Clone() As AnimationLogic
                Dim c As New AnimationLogic
                With c
                    .TimeStart = TimeStart
                    .CurrentAnimation = CurrentAnimation
                    .AnimationRunning = AnimationRunning
                    .Animations = New List(Of RigAnimation)
                    For i = 0 To Animations.Count - 1
                        .Animations.Add(Animations(i).Clone)
                    Next
                End With
                Return c
            End Function

        End Class

    End Class
End Namespace
