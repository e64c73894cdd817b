' One animation clip read from Assimp: its timing in ticks and one AnimNodes channel per animated
' node. Interpolate turns a clip time into a node's local matrix. For scale, rotation and position
' separately, it finds the keys on either side of the time and blends between them with
' GetInterpolateTimePercent, then combines the three results into one matrix. Past the last key
' each track blends back toward its first key, so the clip loops over DurationInTicks plus
' DurationInTickAdded without a jump.
Imports System.Runtime.CompilerServices
Imports SlimDX

Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class RigAnimation : Implements IDisposable
            Public Animation_Name As String
            ''' <summary>
            ''' Clip length in ticks as Assimp reports it; DurationInTickAdded lengthens the loop
            ''' period that Interpolate and AnimationTimeLogic use.
            ''' </summary>
            Public DurationInTicks As Double 'SLIMDX
            Public DurationInTickAdded As Double
            Public TickPerSecond As Double 'SLIMDX
            Public TotalFrames As Integer
            Public HasMeshAnims As Boolean
            Public HasNodeAnims As Boolean
            Public AnimatedNodes As List(Of AnimNodes)

            'CLONED THE ANIMATION-CURRENT-STATUS BUT THE ANIMATION DATA CONNECTED IS SAME AS SINGLE
            Public Function Clone() As RigAnimation
                ' Gives the copy its own AnimatedNodes list of cloned channels, while each
                ' channel's NodeRef still points to the same tree node. AnimatedNodes must be set
                ' before cloning.
                Dim c As New RigAnimation
                With c
                    .Animation_Name = Animation_Name
                    .DurationInTicks = DurationInTicks
                    .DurationInTickAdded = DurationInTickAdded
                    .TickPerSecond = TickPerSecond
                    .TotalFrames = TotalFrames
                    .HasMeshAnims = HasMeshAnims
                    .HasNodeAnims = HasNodeAnims
                    .AnimatedNodes = New List(Of AnimNodes)
                    For i = 0 To AnimatedNodes.Count - 1
                        .AnimatedNodes.Add(AnimatedNodes(i).Clone)
                    Next
                End With
                Return c
            End Function


            <MethodImpl(MethodImplOptions.AggressiveInlining)>
            Friend Function Interpolate(AnimTime As Double, NodeAnim As AnimNodes) As Matrix
                ' Calculate the relative AnimationTime based on the current time and Animationduration
                Dim MaxTimeInTick As Double = DurationInTicks + DurationInTickAdded
                'ALL BIG NUMBERS CAN BE CONVERTED TO A SMALLER ONE
                'Loop the Animation if the Current time is bigger than the Animationduration
                While MaxTimeInTick > 0 AndAlso AnimTime > MaxTimeInTick
                    ' Wraps the time into the loop period by whole subtractions. Example: with a
                    ' period of 100, a time of 250 becomes 150 and then 50; a time of exactly 100
                    ' is kept. A period of 0 or less leaves the time unchanged.
                    AnimTime -= MaxTimeInTick
                End While

                '\-----------------------SCALING------------------------------\
                Dim factorScale As Single
                ' Every track needs at least one key, because index 0 of both lists is read
                ' unconditionally and an empty List throws ArgumentOutOfRangeException.
                Dim currScale As Vector3 = NodeAnim.Scale(0)
                Dim nextScale As Vector3 = currScale
                Dim currKeyScale As Double = NodeAnim.ScaleTime(0)
                Dim nextKeyScale As Double = currKeyScale
                '
                Dim SR As Integer = NodeAnim.ScaleTime.Count - 1
                Dim SC As Integer = NodeAnim.Scale.Count - 1
                Dim lastScaleTime As Double = NodeAnim.ScaleTime(SR)

                ' Past the last key, the value blends from the last key toward the first key's
                ' value, with the first key placed one loop period later. Example: keys at 0, 10
                ' and 20 with a period of 30 and a time of 25 blend from 20 to 0+30 with factor
                ' (25-20)/10 = 0.5.
                If (AnimTime > lastScaleTime) Then
                    currKeyScale = lastScaleTime
                    nextKeyScale += MaxTimeInTick
                    currScale = NodeAnim.Scale(SC)
                Else
                    ' Walks back from the last key to the last one whose time is below AnimTime;
                    ' frame ends at -1 if no key qualifies. In this branch AnimTime is no later
                    ' than the last key, so with lists of equal length frame always ends below SC.
                    ' The step after the loop then moves it to the first key at or after AnimTime.
                    Dim frame As Integer = SC
                    While (frame >= 0)
                        If (NodeAnim.ScaleTime(frame) < AnimTime) Then
                            Exit While
                        End If
                        frame -= 1
                    End While
                    If (frame < SC) Then frame += 1
                    nextScale = NodeAnim.Scale(frame)
                    nextKeyScale = NodeAnim.ScaleTime(frame)
                    Dim prevFrameIndex As Integer = frame - 1
                    ' When the next key is the first one, the previous key is the last one shifted
                    ' back one period. Example: keys 5, 10 and 20, period 30, time 2 give a
                    ' previous time of 20-30 = -10, a next time of 5 and a factor of 12/15 = 0.8.
                    ' In the normal case, keys 0, 10 and 20 with time 12 give previous 10, next 20
                    ' and factor 0.2.
                    If (prevFrameIndex < 0) Then
                        prevFrameIndex = SC
                        currKeyScale = NodeAnim.ScaleTime(prevFrameIndex) - MaxTimeInTick
                    Else
                        currKeyScale = NodeAnim.ScaleTime(prevFrameIndex)
                    End If
                    currScale = NodeAnim.Scale(prevFrameIndex)
                End If
                ' A single-key track blends that key with itself, so it yields that key's value at
                ' any time.
                factorScale = CSng(GetInterpolateTimePercent(currKeyScale, nextKeyScale, AnimTime))
                Dim scale As Vector3 = Vector3.Lerp(currScale, nextScale, factorScale)

                '\--------------------ROTATION---------------------------------\
                Dim qfact As Single
                Dim curr_qrot As Quaternion = NodeAnim.qrot(0)
                Dim next_qrot As Quaternion = curr_qrot
                Dim curr_qrotTime As Double = NodeAnim.qRotTime(0)
                Dim next_qrotTime As Double = curr_qrotTime
                '
                Dim RR As Integer = NodeAnim.qRotTime.Count - 1
                Dim RC As Integer = NodeAnim.qrot.Count - 1
                Dim lastRotTime As Double = NodeAnim.qRotTime(RR)
                If AnimTime > lastRotTime Then
                    curr_qrotTime = lastRotTime
                    next_qrotTime += MaxTimeInTick
                    curr_qrot = NodeAnim.qrot(RC)
                Else
                    Dim frame As Integer = RC
                    While (frame >= 0)
                        If (NodeAnim.qRotTime(frame) < AnimTime) Then
                            Exit While
                        End If
                        frame -= 1
                    End While
                    If (frame < RC) Then frame += 1
                    next_qrot = NodeAnim.qrot(frame)
                    next_qrotTime = NodeAnim.qRotTime(frame)
                    Dim prevFrameIndex As Integer = frame - 1
                    If (prevFrameIndex < 0) Then
                        prevFrameIndex = RC
                        curr_qrotTime = NodeAnim.qRotTime(prevFrameIndex) - MaxTimeInTick
                    Else
                        curr_qrotTime = NodeAnim.qRotTime(prevFrameIndex)
                    End If
                    curr_qrot = NodeAnim.qrot(prevFrameIndex)
                End If
                qfact = CSng(GetInterpolateTimePercent(curr_qrotTime, next_qrotTime, AnimTime))
                Dim rotQuaternion = Quaternion.Slerp(curr_qrot, next_qrot, qfact)
                Dim q As Quaternion = New Quaternion(rotQuaternion.X, rotQuaternion.Y, rotQuaternion.Z, rotQuaternion.W)

                '\------------------------------TRANSLATION----------------------\
                Dim FactorPosition As Single
                Dim currPosition As Vector3 = NodeAnim.Position(0)
                Dim nextPosition As Vector3 = currPosition
                Dim currPositionTime As Double = NodeAnim.PositionTime(0)
                Dim nextPositionTime As Double = currPositionTime
                '
                Dim PR As Integer = NodeAnim.PositionTime.Count - 1
                Dim PC As Integer = NodeAnim.Position.Count - 1
                Dim lastPositionTime As Double = NodeAnim.PositionTime(PR)

                If AnimTime > lastPositionTime Then
                    currPositionTime = lastPositionTime
                    nextPositionTime += MaxTimeInTick
                    currPosition = NodeAnim.Position(PC)
                Else
                    Dim frame As Integer = PC
                    While (frame >= 0)
                        If (NodeAnim.PositionTime(frame) < AnimTime) Then
                            Exit While
                        End If
                        frame -= 1
                    End While
                    If (frame < PC) Then frame += 1
                    nextPosition = NodeAnim.Position(frame)
                    nextPositionTime = NodeAnim.PositionTime(frame)
                    Dim prevFrameIndex As Integer = frame - 1
                    If (prevFrameIndex < 0) Then
                        prevFrameIndex = PC
                        currPositionTime = NodeAnim.PositionTime(prevFrameIndex) - MaxTimeInTick
                    Else
                        currPositionTime = NodeAnim.PositionTime(prevFrameIndex)
                    End If
                    currPosition = NodeAnim.Position(prevFrameIndex)
                End If
                'Calculate the translation factor
                'This number (from 0-1) I use to get the value from the last frame To the current frame
                FactorPosition = CSng(GetInterpolateTimePercent(currPositionTime, nextPositionTime, AnimTime))
                'Interpolate between the last frame And the current frame
                Dim position As Vector3 = Vector3.Lerp(currPosition, nextPosition, FactorPosition)

                '\------------------------FINAL-----------------------------------\

                'Scale Matix Scaling Values on Diagonals
                Dim S As Matrix = Matrix.Scaling(scale)
                'From a Quaternion to a 4x4 matrix
                Dim R As Matrix = Matrix.RotationQuaternion(q)
                'Translation Matix Translation values on last column (fourth)
                Dim T As Matrix = Matrix.Translation(position)
                ' With SlimDX's row-vector convention this product scales first, then rotates,
                ' then translates, giving the node's local matrix.
                Return S * R * T
            End Function


            <MethodImpl(MethodImplOptions.AggressiveInlining)>
            Friend Function GetInterpolateTimePercent(min As Double, max As Double, val As Double) As Double
                ' Returns where val lies between min and max as a fraction from 0 to 1. A value
                ' outside the range, or an empty range where min = max, gives 0, which selects the
                ' earlier key. Example: min 10, max 20, val 12 gives 0.2.
                If val < min OrElse val > max Then
                    Return 0
                ElseIf min = max Then
                    Return 0
                Else
                    Return (val - min) / (max - min)
                End If
            End Function

            ''' <summary>
            ''' Clears every channel's key lists and then the channel list itself; AnimatedNodes
            ''' must be set.
            ''' </summary>
            Protected Overridable Overloads Sub Dispose(disposing As Boolean)
                If disposing = True Then
                    If AnimatedNodes.Count > 0 Then
                        For i = 0 To AnimatedNodes.Count - 1
                            AnimatedNodes(i).Dispose()
                        Next
                    End If
                    AnimatedNodes.Clear()
                End If
            End Sub

            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub

        End Class

    End Class
End Namespace
