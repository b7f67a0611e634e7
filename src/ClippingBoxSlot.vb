' Describes an oriented box as a plane plus one interval per local axis, and derives world-space
' points and directions from it. Faces are numbered 0 to 5 as MinX, MaxX, MinY, MaxY, MinZ, MaxZ,
' and corners 0 to 7 in a fixed scheme. FaceCornerIndices, FaceContainsCorner, FacePlaneAxes and
' the normal helpers all follow that scheme, so face and corner indices can be passed between
' them.
Imports System
Imports Rhino.Geometry

''' <summary>Oriented clipping volume as three independent intervals in the frame's local XYZ axes.</summary>
Friend Structure ClippingBoxSlot
    Public Frame As Plane
    Public X As Interval
    Public Y As Interval
    Public Z As Interval

    ''' <summary>Packed runtime key identifying the slot's source.</summary>
    Public SourceKey As String

    Friend Function ToBox() As Box
        ' An invalid frame yields Box.Empty instead of constructing a box.
        If Not Frame.IsValid Then Return Box.Empty
        Return New Box(Frame, X, Y, Z)
    End Function

    Friend Function IsValid() As Boolean
        ' Each interval must have strictly positive length, so empty or reversed intervals make
        ' the slot invalid even on a valid frame.
        Return Frame.IsValid AndAlso
               X.IsValid AndAlso Y.IsValid AndAlso Z.IsValid AndAlso
               X.Length > 0 AndAlso Y.Length > 0 AndAlso Z.Length > 0
    End Function

    ''' <summary>Center in world space (frame origin offset by interval mids).</summary>
    Friend Function Center() As Point3d
        Return Frame.PointAt(X.Mid, Y.Mid, Z.Mid)
    End Function

    ''' <summary>Face centers: 0 MinX, 1 MaxX, 2 MinY, 3 MaxY, 4 MinZ, 5 MaxZ.</summary>
    Friend Function FaceCenter(ByVal face As Integer) As Point3d
        ' Any face number outside 0 to 4, including negatives, falls through to the MaxZ face.
        Select Case face
            Case 0 : Return Frame.PointAt(X.Min, Y.Mid, Z.Mid)
            Case 1 : Return Frame.PointAt(X.Max, Y.Mid, Z.Mid)
            Case 2 : Return Frame.PointAt(X.Mid, Y.Min, Z.Mid)
            Case 3 : Return Frame.PointAt(X.Mid, Y.Max, Z.Mid)
            Case 4 : Return Frame.PointAt(X.Mid, Y.Mid, Z.Min)
            Case Else : Return Frame.PointAt(X.Mid, Y.Mid, Z.Max)
        End Select
    End Function

    ''' <summary>Corner indices 0..7: corners 0-3 on MinZ, 4-7 on MaxZ; 1, 2, 5, 6 use MaxX; 2, 3, 6, 7 use MaxY.</summary>
    Friend Function CornerPoint(ByVal corner As Integer) As Point3d
        ' Corners go around each Z level as 0 (MinX,MinY), 1 (MaxX,MinY), 2 (MaxX,MaxY), 3
        ' (MinX,MaxY). Example: corner 6 uses MaxX, MaxY and MaxZ.
        Dim maxX As Boolean = (corner = 1 OrElse corner = 2 OrElse corner = 5 OrElse corner = 6)
        Dim maxY As Boolean = (corner = 2 OrElse corner = 3 OrElse corner = 6 OrElse corner = 7)
        Dim maxZ As Boolean = (corner >= 4)
        Return Frame.PointAt(If(maxX, X.Max, X.Min),
                             If(maxY, Y.Max, Y.Min),
                             If(maxZ, Z.Max, Z.Min))
    End Function

    Friend Shared Function CornerUsesMaxX(ByVal corner As Integer) As Boolean
        Return corner = 1 OrElse corner = 2 OrElse corner = 5 OrElse corner = 6
    End Function

    Friend Shared Function CornerUsesMaxY(ByVal corner As Integer) As Boolean
        Return corner = 2 OrElse corner = 3 OrElse corner = 6 OrElse corner = 7
    End Function

    Friend Shared Function CornerUsesMaxZ(ByVal corner As Integer) As Boolean
        Return corner >= 4
    End Function

    ''' <summary>Four corner indices that lie on the given face.</summary>
    Friend Shared Function FaceCornerIndices(ByVal face As Integer) As Integer()
        Select Case face
            ' Each list holds exactly the corners whose flags match the face's fixed bound.
            ' Example: MinX face 0 gets the corners without MaxX, which are 0, 3, 4 and 7.
            Case 0 : Return New Integer() {0, 3, 4, 7}
            Case 1 : Return New Integer() {1, 2, 5, 6}
            Case 2 : Return New Integer() {0, 1, 4, 5}
            Case 3 : Return New Integer() {2, 3, 6, 7}
            Case 4 : Return New Integer() {0, 1, 2, 3}
            Case Else : Return New Integer() {4, 5, 6, 7}
        End Select
    End Function

    Friend Shared Function FaceContainsCorner(ByVal face As Integer, ByVal corner As Integer) As Boolean
        For Each ci In FaceCornerIndices(face)
            If ci = corner Then Return True
        Next
        Return False
    End Function

    ''' <summary>Two local axes that vary along a face.</summary>
    Friend Shared Sub FacePlaneAxes(ByVal face As Integer, ByRef axisA As Integer, ByRef axisB As Integer)
        ' Axis numbers are 0 = X, 1 = Y, 2 = Z; the two returned axes exclude the face's normal
        ' axis.
        Select Case face
            Case 0, 1
                axisA = 1 : axisB = 2
            Case 2, 3
                axisA = 0 : axisB = 2
            Case Else
                axisA = 0 : axisB = 1
        End Select
    End Sub

    ''' <summary>
    ''' Gives the unit direction from the corner along the box edge on the given axis, toward the
    ''' opposite bound. Example: corner 1 sits at MaxX, so axis 0 gives -XAxis. Any axis above 1 is
    ''' treated as Z.
    ''' </summary>
    Friend Function CornerEdgeDirection(ByVal corner As Integer, ByVal axis As Integer) As Vector3d
        Dim v As Vector3d
        Select Case axis
            Case 0
                v = If(CornerUsesMaxX(corner), -Frame.XAxis, Frame.XAxis)
            Case 1
                v = If(CornerUsesMaxY(corner), -Frame.YAxis, Frame.YAxis)
            Case Else
                v = If(CornerUsesMaxZ(corner), -Frame.ZAxis, Frame.ZAxis)
        End Select
        ' Unitizing keeps the result unit length even when the frame's axes are not.
        v.Unitize()
        Return v
    End Function

    Friend Function FaceOutwardNormal(ByVal face As Integer) As Vector3d
        Dim v As Vector3d
        Select Case face
            Case 0 : v = -Frame.XAxis
            Case 1 : v = Frame.XAxis
            Case 2 : v = -Frame.YAxis
            Case 3 : v = Frame.YAxis
            Case 4 : v = -Frame.ZAxis
            Case Else : v = Frame.ZAxis
        End Select
        v.Unitize()
        Return v
    End Function

    ''' <summary>Inward clip normal, opposite of the outward face normal.</summary>
    Friend Function FaceClipNormal(ByVal face As Integer) As Vector3d
        Return -FaceOutwardNormal(face)
    End Function

End Structure
