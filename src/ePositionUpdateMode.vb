''' <summary>
''' Discrete is 0, so it is the default. In Continuous mode, moving an object also activates it if
''' it was inactive.
''' </summary>
Public Enum ePositionUpdateMode As Byte
 ''' <summary>
 ''' In discrete mode, changes to object positions and velocities only affect the objects themselves. No implicit updates are done.
 ''' </summary>
 Discrete
 ''' <summary>
 ''' In passive mode, changes to object positions affect the collidable component as well as leaner components. If an object is active, then changes to a collidable's positions will allow collision response to operate.
 ''' </summary>
 Passive
 ''' <summary>
 ''' This mode detects changes to object positions on a per-frame basis. Any changes to object positions and velocities made at any time affect the time step, regardless of how far in the time step the change was made. This makes motion and response smooth and continuous. Notably though, this mode implicitly activates objects which move, even if they were inactive.
 ''' </summary>
 Continuous
End Enum
