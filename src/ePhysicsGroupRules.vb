''' <summary>
''' Values run from 0 to 5 in declaration order, so Defer is what an unset field holds. Reordering
''' the members changes every stored value.
''' </summary>
Public Enum ePhysicsGroupRules As Byte
 ''' <summary>
 ''' Pair undergoes most complicated situations; considers passing the pair to the solver, checking filters, checking overlaps, etc.
 ''' </summary>
 Defer
 ''' <summary>
 ''' Explicitly allows the pair, and fires off the best callbacks it can currently send for the pair.
 ''' </summary>
 Normal
 ''' <summary>
 ''' Pair does get past the narrow phase, but is handled via callback only; the response is deterministic and completely handled by the external user. No constraints are involved at all.
 ''' </summary>
 [NoSolver]
 ''' <summary>
 ''' Like the NoSolver condition, except objects are prevented from being inactive.
 ''' </summary>
 NoNarrowPhaseUpdate
 ''' <summary>
 ''' Category indicates that the collision will not be processed by the narrow phase.
 ''' </summary>
 NoNarrowPhasePair
 ''' <summary>
 ''' Category indicates objects should not generate pairs with one another.
 ''' </summary>
 NoBroadPhase
End Enum
