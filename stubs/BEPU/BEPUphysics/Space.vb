' Stand-in for BEPUphysics' Space: a plain world with no contact solving. Update(dt) moves the
' characters, then every dynamic entity by gravity, damping and velocity (kinematic entities stay
' put), then raises the collision events of entries whose boxes touch, unless their groups' rule
' is NoNarrowPhaseUpdate or stronger.
Imports BEPUutilities
Imports BEPUphysics.BroadPhaseEntries
Imports BEPUphysics.BroadPhaseEntries.MobileCollidables
Imports BEPUphysics.Character
Imports BEPUphysics.CollisionRuleManagement
Imports BEPUphysics.CollisionTests
Imports BEPUphysics.Entities
Imports BEPUphysics.NarrowPhaseSystems.Pairs

Namespace BEPUphysics

    Public Class ForceUpdater
        ''' <summary>Zero by default, as in BEPU.</summary>
        Public Property Gravity As Vector3
    End Class

    Public Class Space
        Public ReadOnly Property ForceUpdater As New ForceUpdater
        ''' <summary>Entity collidables and static meshes, in the order added.</summary>
        Friend ReadOnly mEntries As New List(Of BroadPhaseEntry)
        Private ReadOnly mCharacters As New List(Of CharacterController)
        Private ReadOnly mPairs As New Dictionary(Of Tuple(Of BroadPhaseEntry, BroadPhaseEntry), CollidablePairHandler)

        Public Sub Add(entity As Entity)
            AddEntry(entity.CollisionInformation)
        End Sub

        Public Sub Add(mesh As StaticMesh)
            AddEntry(mesh)
        End Sub

        Public Sub Add(character As CharacterController)
            AddEntry(character.Body.CollisionInformation)
            If Not mCharacters.Contains(character) Then mCharacters.Add(character)
        End Sub

        Public Sub Remove(entity As Entity)
            RemoveEntry(entity.CollisionInformation)
        End Sub

        Public Sub Remove(mesh As StaticMesh)
            RemoveEntry(mesh)
        End Sub

        Public Sub Remove(character As CharacterController)
            mCharacters.Remove(character)
            RemoveEntry(character.Body.CollisionInformation)
        End Sub

        ''' <summary>An entry already in another space must be removed from it first.</summary>
        Private Sub AddEntry(entry As BroadPhaseEntry)
            ' Adding an object that is already in this space returns quietly here, while BEPU's
            ' Space.Add throws for any object that already belongs to a space, this one included.
            If entry.mSpace Is Me Then Return
            If entry.mSpace IsNot Nothing Then Throw New InvalidOperationException("The object belongs to another space.")
            entry.mSpace = Me
            mEntries.Add(entry)
        End Sub

        ''' <summary>Its touching pairs end (with their events) at the next Update.</summary>
        Private Sub RemoveEntry(entry As BroadPhaseEntry)
            ' Removing an object that is not in this space is ignored here, while BEPU's
            ' Space.Remove throws an ArgumentException for it.
            If entry.mSpace IsNot Me Then Return
            entry.mSpace = Nothing
            mEntries.Remove(entry)
        End Sub

        ''' <summary>
        ''' Here dt is taken as a single step of that length, while BEPU's Space.Update(dt) advances
        ''' the simulation in fixed internal time steps and accumulates the time that is left over.
        ''' </summary>
        Public Sub Update(dt As Single)
            Dim gravity As Vector3 = ForceUpdater.Gravity
            For Each c As CharacterController In mCharacters.ToArray()
                c.Update(dt, gravity)
            Next
            Dim entries As BroadPhaseEntry() = mEntries.ToArray()
            For Each entry As BroadPhaseEntry In entries
                Dim ec As EntityCollidable = TryCast(entry, EntityCollidable)
                ' Kinematic entities are skipped, so their velocities never move them here. In
                ' BEPU, a kinematic entity's position and orientation still follow its velocities
                ' each step.
                If ec IsNot Nothing AndAlso ec.Entity.mCharacter Is Nothing AndAlso ec.Entity.IsDynamic Then ec.Entity.Integrate(dt, gravity)
            Next
            Detect(entries)
        End Sub

        Private Sub Detect(entries As BroadPhaseEntry())
            Dim touching As New HashSet(Of CollidablePairHandler)
            Dim deferred As New List(Of Action)
            For i As Integer = 0 To entries.Length - 1
                For j As Integer = i + 1 To entries.Length - 1
                    Dim a As Collidable = entries(i), b As Collidable = entries(j)
                    If Not (TypeOf a Is EntityCollidable OrElse TypeOf b Is EntityCollidable) Then Continue For
                    If CollisionGroup.GetRule(a.CollisionRules.Group, b.CollisionRules.Group) >= CollisionRule.NoNarrowPhaseUpdate Then Continue For
                    Dim contact As ContactData
                    If Not Touch(a, b, contact) Then Continue For
                    Dim key As Tuple(Of BroadPhaseEntry, BroadPhaseEntry) = Tuple.Create(Of BroadPhaseEntry, BroadPhaseEntry)(a, b)
                    Dim pair As CollidablePairHandler = Nothing
                    Dim isNew As Boolean = Not mPairs.TryGetValue(key, pair)
                    If isNew Then
                        pair = New CollidablePairHandler(a, b)
                        mPairs.Add(key, pair)
                    End If
                    pair.mContact = contact
                    touching.Add(pair)
                    Dim p As CollidablePairHandler = pair
                    If isNew Then
                        Raise(p, 0) : Raise(p, 1)
                        deferred.Add(Sub() Raise(p, 3))
                    End If
                    Raise(p, 2)
                    deferred.Add(Sub() Raise(p, 4))
                Next
            Next
            For Each kv As KeyValuePair(Of Tuple(Of BroadPhaseEntry, BroadPhaseEntry), CollidablePairHandler) In mPairs.ToArray()
                If touching.Contains(kv.Value) Then Continue For
                mPairs.Remove(kv.Key)
                Dim p As CollidablePairHandler = kv.Value
                Raise(p, 5) : Raise(p, 6)
                deferred.Add(Sub() Raise(p, 7))
            Next
            For Each d As Action In deferred
                d()
            Next
        End Sub

        ''' <summary>Raises event kind on each entity side of the pair, with the other side as other.</summary>
        Private Shared Sub Raise(pair As CollidablePairHandler, kind As Integer)
            Dim ea As EntityCollidable = TryCast(pair.A, EntityCollidable), eb As EntityCollidable = TryCast(pair.B, EntityCollidable)
            If ea IsNot Nothing Then ea.Events.Raise(kind, ea, pair.B, pair)
            If eb IsNot Nothing Then eb.Events.Raise(kind, eb, pair.A, pair)
        End Sub

        ''' <summary>Whether a and b touch; the contact lies in the overlap of their touching boxes.</summary>
        Private Shared Function Touch(a As Collidable, b As Collidable, ByRef contact As ContactData) As Boolean
            Dim aMin As Vector3, aMax As Vector3, bMin As Vector3, bMax As Vector3
            a.GetBounds(aMin, aMax) : b.GetBounds(bMin, bMax)
            If Not a.FindBox(bMin, bMax, aMin, aMax) Then Return False
            If Not b.FindBox(aMin, aMax, bMin, bMax) Then Return False
            Dim oMin As Vector3 = Vector3.Max(aMin, bMin), oMax As Vector3 = Vector3.Min(aMax, bMax)
            Dim size As Vector3 = oMax - oMin, between As Vector3 = (bMin + bMax) - (aMin + aMax)
            contact.Position = (oMin + oMax) / 2
            contact.Id = 0
            If size.X <= size.Y AndAlso size.X <= size.Z Then
                contact.PenetrationDepth = size.X : contact.Normal = New Vector3(If(between.X < 0, -1, 1), 0, 0)
            ElseIf size.Y <= size.Z Then
                contact.PenetrationDepth = size.Y : contact.Normal = New Vector3(0, If(between.Y < 0, -1, 1), 0)
            Else
                contact.PenetrationDepth = size.Z : contact.Normal = New Vector3(0, 0, If(between.Z < 0, -1, 1))
            End If
            Return True
        End Function
    End Class

End Namespace
