' Holds a Rhino point with a plane flag and three plane Z-axis components.
Imports Rhino.Geometry

Friend Structure TextTagProximityKey
    Public Location As Point3d
    Public HasPlane As Boolean
    Public PlaneZx As Double
    Public PlaneZy As Double
    Public PlaneZz As Double
End Structure
