' Stand-in for BEPUphysics' collision rules: groups with pair rules; the space reads them to
' decide whether two overlapping entries raise collision events.
Namespace BEPUphysics.CollisionRuleManagement

    ''' <summary>Same value order as the engine's ePhysicsGroupRules.</summary>
    Public Enum CollisionRule
        Defer
        Normal
        NoSolver
        NoNarrowPhaseUpdate
        NoNarrowPhasePair
        NoBroadPhase
    End Enum

    Public Class CollisionGroup
        Private Shared ReadOnly mRules As New Dictionary(Of Tuple(Of CollisionGroup, CollisionGroup), CollisionRule)

        ''' <summary>Rule for pairs of entries in groupA and groupB (either order).</summary>
        Public Shared Sub DefineCollisionRule(groupA As CollisionGroup, groupB As CollisionGroup, rule As CollisionRule)
            SyncLock mRules
                mRules(Tuple.Create(groupA, groupB)) = rule
                mRules(Tuple.Create(groupB, groupA)) = rule
            End SyncLock
        End Sub

        ''' <summary>Defer when no rule is defined for the pair or a group is missing.</summary>
        Friend Shared Function GetRule(groupA As CollisionGroup, groupB As CollisionGroup) As CollisionRule
            Dim rule As CollisionRule = CollisionRule.Defer
            If groupA Is Nothing OrElse groupB Is Nothing Then Return rule
            SyncLock mRules
                mRules.TryGetValue(Tuple.Create(groupA, groupB), rule)
            End SyncLock
            Return rule
        End Function
    End Class

    Public Class CollisionRules
        Public Property Group As CollisionGroup
    End Class

End Namespace
