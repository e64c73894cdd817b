''' <summary>
''' None is -1, so each plane member's value equals its index 0 to 5.
''' </summary>
Friend Enum eCachePlane
 None = -1
 Plane0 = 0
 Plane1 = 1
 Plane2 = 2
 Plane3 = 3
 Plane4 = 4
 Plane5 = 5
End Enum
