' Turns each branch of the first input into a clipping box slot, draws and picks its on-screen
' handles, and trims or closes section curves against a box face. SolveInstance rebuilds the
' parallel lists Slots, SlotPaths and SlotClipDrawables on each solve, keeping an earlier slot
' when its SourceKey matches a new one. It then rebuilds section curves and writes one box and six
' face planes per slot to the B and P outputs. The viewport code sizes face triangles and corner
' grips from screen pixels, and PickHandle tests corner grips before face handles. ApplyHoverPick
' stores the pick in HoverSlot, HoverFace and HoverCorner, which TryFaceHandleTriangle reads back
' to enlarge the hovered handle.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports RhinoDisplay = Rhino.Display

Partial Public Class ClippingBoxComp
  Inherits GH_Component
  Implements IGH_VariableParameterComponent, IZuiBulkHost

  ''' <summary>
  ''' Trims a preview curve to where it lies inside the clipping face rectangle (no projected cuts through the box).
  ''' </summary>
  Private Shared Sub AppendTrimmedToFace(crv As Curve, slot As ClippingBoxSlot, face As Integer, tol As Double, dest As List(Of Curve))
    If crv Is Nothing OrElse Not crv.IsValid Then Return

    ' A polyline curve supplies its own vertices exactly; any other curve, or a polyline with
    ' fewer than two vertices, is sampled below.
    Dim pts As List(Of Point3d) = New List(Of Point3d)()
    Dim pl = TryCast(crv, PolylineCurve)
    If pl IsNot Nothing Then
      Dim poly As Polyline = pl.ToPolyline()

      If poly IsNot Nothing Then
        For Each pp As Point3d In poly
          pts.Add(pp)
        Next
      End If
    End If

    ' The sampling step is 20 × tol, but never less than 0.01. With tol 0.001 the step is 0.02, so
    ' a curve of length 1 gets 50 segments, while a curve of length 10 would get 500 and is capped
    ' at 256. If GetLength throws, len stays 0 and the minimum of 2 segments (3 points) is used.
    If pts.Count < 2 Then
      Dim len As Double = 0.0
      Try
        len = crv.GetLength()
      Catch
      End Try

      Dim step0 As Double = Math.Max(tol * 20.0, 0.01)
      Dim numSeg As Integer = Math.Max(2, CInt(Math.Ceiling(len / step0)))
      If numSeg > 256 Then numSeg = 256
      pts.Clear()
      Dim si As Integer = 0
      Do While si <= numSeg
        ' VB's "/" is floating-point division, so the samples run from normalized length 0 to 1 in
        ' equal arc-length steps.
        pts.Add(crv.PointAtNormalizedLength(si / numSeg))
        si += 1
      Loop
    End If

    If pts.Count < 2 Then
      Return
    End If

    ' Consecutive inside points form a run, and an outside point ends it. A run of two or more
    ' points becomes a polyline; a lone inside point is dropped. Pieces end at the last inside
    ' sample, not at the exact crossing of the face boundary.
    Dim run As List(Of Point3d) = New List(Of Point3d)()
    For Each p In pts
      If PointInFaceRect(slot, face, p, tol) Then
        run.Add(p)
      ElseIf run.Count >= 2 Then
        dest.Add(New PolylineCurve(run))
        run = New List(Of Point3d)()
      Else
        run.Clear()
      End If
    Next
    If run.Count >= 2 Then
      dest.Add(New PolylineCurve(run))
    End If
  End Sub

  ''' <summary>
  ''' If an open section curve has both ends on the clipping face, joins it with the shorter stretch of the face
  ''' boundary between those ends and returns the result when it is closed; otherwise returns Nothing.
  ''' </summary>
  Private Shared Function TryCloseCurveOnFaceBoundary(crv As Curve, slot As ClippingBoxSlot, face As Integer, tol As Double) As Curve
    ' Closed or invalid curves are never closed along the boundary; Nothing is returned for them.
    If crv Is Nothing OrElse Not crv.IsValid OrElse crv.IsClosed Then Return Nothing

    Dim sStart As Point3d = crv.PointAtStart
    Dim sEnd As Point3d = crv.PointAtEnd
    ' Both ends must lie in the face rectangle within tol; otherwise no boundary stretch can join
    ' them.
    If Not PointInFaceRect(slot, face, sStart, tol) OrElse Not PointInFaceRect(slot, face, sEnd, tol) Then Return Nothing

    ' Nearly coincident endpoints: close the curve directly instead of routing along the face boundary.
    If sStart.DistanceTo(sEnd) <= tol Then
      ' The gap is already within tol, so MakeClosed is given a looser 10 × tol allowance. On
      ' failure the duplicate is disposed, so only a returned curve outlives the call.
      Dim cDup As Curve = crv.DuplicateCurve()
      If cDup Is Nothing Then Return Nothing

      Try
        If cDup.MakeClosed(tol * 10.0) AndAlso cDup.IsClosed Then Return cDup
      Catch
      End Try

      cDup.Dispose()
      Return Nothing
    End If

    Dim crn() As Point3d = FaceRectangleCorners(slot, face)
    If crn Is Nothing OrElse crn.Length < 4 Then Return Nothing

    ' Repeating crn(0) closes the rectangle into a four-segment loop. Closest-point parameters on
    ' it then give positions around the perimeter, starting and ending at crn(0).
    Dim ppts As List(Of Point3d) = New List(Of Point3d)() From {
      crn(0), crn(1), crn(2), crn(3), crn(0)
    }
    Dim rect As PolylineCurve = New PolylineCurve(ppts)

    Dim t0 As Double = 0.0, t1 As Double = 0.0
    If Not rect.ClosestPoint(sStart, t0) OrElse Not rect.ClosestPoint(sEnd, t1) Then
      rect.Dispose()
      Return Nothing
    End If

    ' A degenerate (near-zero) rectangle has no usable perimeter to route along.
    Dim ri As Interval = rect.Domain
    If ri.Length <= tol Then
      rect.Dispose()
      Return Nothing
    End If

    Dim seg As Curve = Nothing
    Try
      ' The two stretches of the face rectangle between the section endpoints; the shorter one is used.
      Dim ab As Curve = Nothing
      Dim ba As Curve = Nothing
      Try
        ' ab runs from the start projection to the end projection in the loop's direction; ba runs
        ' the other way round. Whichever one crosses the crn(0) seam is trimmed in two pieces and
        ' joined. Example on a 0..4 domain with t0 = 0.5 and t1 = 3.5: ab is 0.5..3.5 (three
        ' sides), and ba is 3.5..4 plus 0..0.5 (one side).
        If t1 >= t0 Then
          ab = rect.Trim(t0, t1)
          ba = rect.Trim(t1, ri.T1)
          Dim baTail As Curve = rect.Trim(ri.T0, t0)
          If ba IsNot Nothing AndAlso baTail IsNot Nothing Then
            ' Only the first joined curve is kept; any extra pieces from the join are disposed.
            Dim baJoined() As Curve = Curve.JoinCurves(New Curve() {ba, baTail}, tol * 2.0, False)
            ba.Dispose()
            baTail.Dispose()
            ba = Nothing
            If baJoined IsNot Nothing AndAlso baJoined.Length >= 1 Then
              ba = baJoined(0)
              For q As Integer = 1 To baJoined.Length - 1
                If baJoined(q) IsNot Nothing Then baJoined(q).Dispose()
              Next
            End If
          End If
        Else
          ab = rect.Trim(t0, ri.T1)
          Dim abHead As Curve = rect.Trim(ri.T0, t1)
          If ab IsNot Nothing AndAlso abHead IsNot Nothing Then
            Dim abJoined() As Curve = Curve.JoinCurves(New Curve() {ab, abHead}, tol * 2.0, False)
            ab.Dispose()
            abHead.Dispose()
            ab = Nothing
            If abJoined IsNot Nothing AndAlso abJoined.Length >= 1 Then
              ab = abJoined(0)
              For q As Integer = 1 To abJoined.Length - 1
                If abJoined(q) IsNot Nothing Then abJoined(q).Dispose()
              Next
            End If
          End If
          ba = rect.Trim(t1, t0)
        End If
      Catch
      End Try

      ' A stretch that could not be trimmed counts as infinitely long, so the other one wins. If
      ' both are missing, seg stays Nothing and the function returns Nothing.
      Dim lenAb As Double = If(ab IsNot Nothing, ab.GetLength(), Double.MaxValue)
      Dim lenBa As Double = If(ba IsNot Nothing, ba.GetLength(), Double.MaxValue)
      If lenAb <= lenBa AndAlso ab IsNot Nothing Then
        seg = ab
        ab = Nothing
        If ba IsNot Nothing Then ba.Dispose() : ba = Nothing
      ElseIf ba IsNot Nothing Then
        seg = ba
        ba = Nothing
        If ab IsNot Nothing Then ab.Dispose() : ab = Nothing
      End If

    Finally
      ' The rectangle is disposed on every path; seg and the stretches are separate curves
      ' produced by Trim.
      rect.Dispose()
    End Try

    If seg Is Nothing Then Return Nothing

    Try
      ' Orient seg to start at the section's end point, so the section and seg chain end-to-start
      ' into one loop.
      If seg.PointAtStart.DistanceTo(sEnd) > seg.PointAtEnd.DistanceTo(sEnd) Then seg.Reverse()
    Catch
    End Try

    ' A duplicate of crv is joined so the caller's curve is left untouched. The duplicate and seg
    ' are disposed once JoinCurves has produced new curves.
    Dim joinIn As Curve() = New Curve() {crv.DuplicateCurve(), seg}
    Dim joined As Curve() = Nothing
    Try
      joined = Curve.JoinCurves(joinIn, tol * 2.0, False)
    Catch
      joined = Nothing
    End Try

    If joinIn(0) IsNot Nothing Then joinIn(0).Dispose()
    seg.Dispose()

    ' The result is accepted only if the first joined curve is closed. Every joined curve is
    ' disposed on rejection.
    If joined Is Nothing OrElse joined.Length < 1 OrElse joined(0) Is Nothing OrElse Not joined(0).IsClosed Then
      If joined IsNot Nothing Then
        For Each jc In joined
          If jc IsNot Nothing Then jc.Dispose()
        Next
      End If
      Return Nothing
    End If

    Dim best As Curve = joined(0)
    For jj As Integer = 1 To joined.Length - 1
      If joined(jj) IsNot Nothing Then joined(jj).Dispose()
    Next
    Return best
  End Function

  ''' <summary>
  ''' Empties the slot state, releases drawables, section curves and fills, and clears hover to -1,
  ''' then calls SyncInteraction on the emptied state.
  ''' </summary>
  Private Sub ClearBoxAndStopClipping()
    Slots.Clear()
    SlotPaths.Clear()
    DisposeSlotClipDrawables()
    DisposeSectionCurves()
    DisposeSectionFills()
    HoverSlot = -1
    HoverFace = -1
    HoverCorner = -1
    SyncInteraction()
  End Sub

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    ' Settings inputs are read before any early exit, so they are applied even when no geometry is
    ' connected.
    ReadActiveInput(DA)
    ReadColourSchemeInput(DA)
    ReadSectionCurvesInput(DA)
    ReadFillSectionsInput(DA)

    ' No wire, or an empty tree, clears all boxes rather than keeping the previous ones.
    If Params.Input(0).SourceCount = 0 Then
      ClearBoxAndStopClipping()
      Return
    End If

    Dim tree As New GH_Structure(Of IGH_GeometricGoo)
    If Not DA.GetDataTree(0, tree) OrElse tree.DataCount = 0 Then
      ClearBoxAndStopClipping()
      Return
    End If

    ' Read the "Pl" tree once so each slot can pull from the branch matching its path.
    ' Resolve by NickName so reordering parameters doesn't break the binding.
    Dim planeTree As GH_Structure(Of GH_Plane) = Nothing
    Dim plInIdx As Integer = FindInputIndexByNick("Pl")
    If plInIdx >= 0 AndAlso Params.Input(plInIdx).SourceCount > 0 Then
      planeTree = New GH_Structure(Of GH_Plane)()
      If Not DA.GetDataTree(plInIdx, planeTree) Then
        planeTree = Nothing
      End If
    End If

    ' Existing valid slots are indexed by SourceKey, and the first slot wins for a duplicate key.
    ' A newly built slot with a matching key is then replaced by that earlier slot object.
    Dim existingBySource As New Dictionary(Of String, ClippingBoxSlot)()
    For Each ex As ClippingBoxSlot In Slots
      If ex.IsValid() AndAlso Not String.IsNullOrEmpty(ex.SourceKey) AndAlso Not existingBySource.ContainsKey(ex.SourceKey) Then
        existingBySource(ex.SourceKey) = ex
      End If
    Next

    Dim newSlots As New List(Of ClippingBoxSlot)
    Dim newPaths As New List(Of GH_Path)
    Dim newDrawables As New List(Of List(Of GeometryBase))

    Dim pathCount As Integer = tree.PathCount
    ' bi counts every branch, including empty and invalid ones, so it stays the branch's position
    ' in the tree when passed to TryResolveOrientPlane.
    Dim bi As Integer = 0
    For Each path In tree.Paths
      Dim goos As List(Of IGH_GeometricGoo) = tree.Branch(path)
      If goos Is Nothing OrElse goos.Count = 0 Then
        bi += 1 : Continue For
      End If

      ' Resolve the orient plane for this slot's path, or Unset to fall through to the local
      ' "align to largest face" rule inside BuildSlotFromGoos.
      Dim orientPlane As Plane = Plane.Unset
      TryResolveOrientPlane(planeTree, path, bi, pathCount, orientPlane)

      Dim s As ClippingBoxSlot = BuildSlotFromGoos(goos, DefaultHalfSize, path.ToString(), orientPlane)
      bi += 1
      ' Invalid slots are skipped before anything is added, which keeps newSlots, newPaths and
      ' newDrawables index-aligned.
      If Not s.IsValid() Then Continue For

      Dim prevByPath As ClippingBoxSlot = Nothing
      If existingBySource.TryGetValue(s.SourceKey, prevByPath) AndAlso prevByPath.IsValid() Then
        s = prevByPath
      End If
      newSlots.Add(s)
      newPaths.Add(path)
      newDrawables.Add(CollectBranchDrawables(goos))
    Next

    ' This warning fires only when data arrived but no branch yielded a valid slot.
    If newSlots.Count = 0 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Could not build a clipping box from the connected geometry.")
      ClearBoxAndStopClipping()
      Return
    End If

    ' The old drawables are disposed only after the new ones are collected, and just before the
    ' lists are swapped.
    DisposeSlotClipDrawables()

    Slots.Clear()
    SlotPaths.Clear()
    Slots.AddRange(newSlots)
    SlotPaths.AddRange(newPaths)
    SlotClipDrawables.AddRange(newDrawables)
    ' Called after Slots is replaced, so section curves are built from the new slots.
    RebuildSectionCurves()

    ' Outputs are found by nickname, and either may be absent; a missing one is simply not
    ' written.
    Dim boxOutIdx As Integer = FindOutputIndexByNick("B")
    Dim planeOutIdx As Integer = FindOutputIndexByNick("P")
    If boxOutIdx >= 0 OrElse planeOutIdx >= 0 Then
      Dim boxTree As New GH_Structure(Of GH_Box)()
      Dim planeOutTree As New GH_Structure(Of GH_Plane)()
      For i = 0 To Slots.Count - 1
        Dim s = Slots(i)
        Dim path = SlotPaths(i)
        If boxOutIdx >= 0 Then boxTree.Append(New GH_Box(s.ToBox()), path)
        If planeOutIdx >= 0 Then
          ' Six planes are added per slot, in face order 0–5, each at a face centre with
          ' FaceClipNormal as its normal. The P branch for a path therefore holds six planes,
          ' while B holds one box.
          For f = 0 To 5
            planeOutTree.Append(New GH_Plane(New Plane(s.FaceCenter(f), s.FaceClipNormal(f))), path)
          Next
        End If
      Next

      If boxOutIdx >= 0 Then DA.SetDataTree(boxOutIdx, boxTree)
      If planeOutIdx >= 0 Then DA.SetDataTree(planeOutIdx, planeOutTree)
    End If

    SyncInteraction()
  End Sub

  ''' <summary>Current hover slot &amp; face (-1 if none) for face-pick.</summary>
  Friend Sub SetHover(slot As Integer, face As Integer, Optional corner As Integer = -1)
    ' The early return skips the redraw when the pick has not changed. A corner of -1 means a face
    ' handle is hovered; otherwise face is the grip's face and corner is its corner.
    If Me.HoverSlot = slot AndAlso Me.HoverFace = face AndAlso Me.HoverCorner = corner Then Return
    Me.HoverSlot = slot
    Me.HoverFace = face
    Me.HoverCorner = corner
    ViewportPreview.TryRedrawLinkedOrActiveDoc(Me)
  End Sub

  ''' <summary>In-plane direction used for the width of a face handle.</summary>
  Friend Shared Function FaceTangentU(slot As ClippingBoxSlot, face As Integer) As Vector3d
    ' Faces 0 and 1 use the frame's Y axis; every other index, including 4 and 5, uses the X axis.
    Select Case face
      Case 0, 1
        Return slot.Frame.YAxis
      Case 2, 3
        Return slot.Frame.XAxis
      Case Else
        Return slot.Frame.XAxis
    End Select
  End Function

  ''' <summary>World-space triangle of the face handle, sized from screen pixels; enlarged while hovered.</summary>
  Friend Function TryFaceHandleTriangle(slot As ClippingBoxSlot, face As Integer, slotIndex As Integer, vp As RhinoDisplay.RhinoViewport, ByRef tip As Point3d, ByRef left As Point3d, ByRef right As Point3d) As Boolean
    tip = Point3d.Unset
    left = Point3d.Unset
    right = Point3d.Unset
    If vp Is Nothing OrElse Not slot.IsValid() Then Return False
    If Not BoxHandlesVisibleInViewport(slot, vp) Then Return False

    Dim center As Point3d = slot.FaceCenter(face)
    Dim normal As Vector3d = slot.FaceOutwardNormal(face)
    Dim tangent As Vector3d = FaceTangentU(slot, face)
    tangent.Unitize()

    Dim pixelsPerUnit As Double = 0.0
    ' pixelsPerUnit is the number of screen pixels per world unit at the face centre. If
    ' projection fails, 1 / max(tolerance, 0.001) is used instead, so size becomes HandlePixels ×
    ' tolerance.
    If Not vp.GetWorldToScreenScale(center, pixelsPerUnit) OrElse pixelsPerUnit <= 0.0 Then
      pixelsPerUnit = 1.0 / Math.Max(ModelAbsoluteTolerance(), 0.001)
    End If

    ' For example, at 50 pixels per unit each pixel is 0.02 units, so size is HandlePixels × 0.02.
    Dim size As Double = HandlePixels / pixelsPerUnit
    ' The handle is enlarged only while this slot's face handle itself is hovered, not one of its
    ' corner grips.
    Dim hoverScale As Double = If(slotIndex = HoverSlot AndAlso HoverCorner < 0 AndAlso face = HoverFace, 1.25, 1.0)
    size *= hoverScale

    ' The tip stands out along the outward normal by size. The base points lie 0.72 × size to each
    ' side and 0.18 × size inward, so the triangle is 1.44 × size wide and 1.18 × size tall,
    ' straddling the face.
    tip = center + normal * size
    left = center - tangent * (size * 0.72) - normal * (size * 0.18)
    right = center + tangent * (size * 0.72) - normal * (size * 0.18)
    Return tip.IsValid AndAlso left.IsValid AndAlso right.IsValid
  End Function

  ''' <summary>False when the box is too small on screen for its handles to be useful.</summary>
  Friend Function BoxHandlesVisibleInViewport(slot As ClippingBoxSlot, vp As RhinoDisplay.RhinoViewport) As Boolean
    If vp Is Nothing OrElse Not slot.IsValid() Then Return False
    Try
      Dim bbox As BoundingBox = slot.ToBox().BoundingBox
      If Not bbox.IsValid Then Return False
      Dim scale As Double = 0.0
      ' If the scale is unknown, or an exception occurs, the method returns True so handles stay
      ' shown. Otherwise the diagonal is compared in pixels: a 2-unit diagonal at 40 px/unit is 80
      ' px.
      If Not vp.GetWorldToScreenScale(bbox.Center, scale) OrElse scale <= 0.0 Then Return True
      Return bbox.Diagonal.Length * scale >= MinBoxScreenPixelsForHandles
    Catch
      Return True
    End Try
  End Function

  ''' <summary>
  ''' Each d is the cross product for one edge. A point on or inside the triangle never gets mixed
  ''' signs, so the test works for either winding.
  ''' </summary>
  Private Shared Function PointInTriangle2d(p As Point2d, a As Point2d, b As Point2d, c As Point2d) As Boolean
    Dim d1 As Double = (p.X - b.X) * (a.Y - b.Y) - (a.X - b.X) * (p.Y - b.Y)
    Dim d2 As Double = (p.X - c.X) * (b.Y - c.Y) - (b.X - c.X) * (p.Y - c.Y)
    Dim d3 As Double = (p.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (p.Y - a.Y)
    Dim hasNeg As Boolean = d1 < 0.0 OrElse d2 < 0.0 OrElse d3 < 0.0
    Dim hasPos As Boolean = d1 > 0.0 OrElse d2 > 0.0 OrElse d3 > 0.0
    Return Not hasNeg OrElse Not hasPos
  End Function

  ''' <summary>
  ''' Converts PlanarGripPixels to a world length at the corner. The fallback matches the
  ''' face-handle one: pixels × tolerance.
  ''' </summary>
  Private Function PlanarGripWorldLength(slot As ClippingBoxSlot, corner As Integer, vp As RhinoDisplay.RhinoViewport) As Double
    Dim cp As Point3d = slot.CornerPoint(corner)
    Dim scale As Double = 0.0
    If vp Is Nothing OrElse Not vp.GetWorldToScreenScale(cp, scale) OrElse scale <= 0.0 Then
      Return PlanarGripPixels * Math.Max(ModelAbsoluteTolerance(), 0.001)
    End If
    Return PlanarGripPixels / scale
  End Function

  ''' <summary>The two arms of the planar corner grip along the face's edges from the corner.</summary>
  Friend Function TryPlanarGripSegments(slot As ClippingBoxSlot, corner As Integer, face As Integer, vp As RhinoDisplay.RhinoViewport, ByRef a0 As Point3d, ByRef a1 As Point3d, ByRef b0 As Point3d, ByRef b1 As Point3d) As Boolean
    a0 = Point3d.Unset
    a1 = Point3d.Unset
    b0 = Point3d.Unset
    b1 = Point3d.Unset
    ' Corners are 0–7 and faces 0–5; anything else fails before indexing.
    If Not slot.IsValid() OrElse corner < 0 OrElse corner > 7 OrElse face < 0 OrElse face > 5 Then Return False

    ' A grip only exists for a corner that belongs to the given face.
    Dim onFace As Boolean = False
    For Each ci As Integer In ClippingBoxSlot.FaceCornerIndices(face)
      If ci = corner Then
        onFace = True
        Exit For
      End If
    Next
    If Not onFace Then Return False

    ' The face's two in-plane axes give the arm directions along the edges that leave the corner.
    ' Both arms share the corner as origin, so a0 equals b0.
    Dim axisU As Integer = 0
    Dim axisV As Integer = 1
    ClippingBoxSlot.FacePlaneAxes(face, axisU, axisV)
    Dim origin As Point3d = slot.CornerPoint(corner)
    Dim armLen As Double = PlanarGripWorldLength(slot, corner, vp)
    Dim armU As Vector3d = slot.CornerEdgeDirection(corner, axisU) * armLen
    Dim armV As Vector3d = slot.CornerEdgeDirection(corner, axisV) * armLen
    a0 = origin
    a1 = origin + armU
    b0 = origin
    b1 = origin + armV
    Return a1.IsValid AndAlso b1.IsValid
  End Function

  Private Shared Function DistPointToSegment2dSq(p As Point2d, a As Point2d, b As Point2d) As Double
    Dim dx As Double = b.X - a.X
    Dim dy As Double = b.Y - a.Y
    Dim lenSq As Double = dx * dx + dy * dy
    ' A segment shorter than 1e-6 pixels is treated as a point.
    If lenSq <= 1.0E-12 Then
      Dim ex As Double = p.X - a.X
      Dim ey As Double = p.Y - a.Y
      Return ex * ex + ey * ey
    End If

    ' The projection parameter is clamped to [0, 1] so the nearest point stays on the segment.
    ' With a = (0,0), b = (10,0) and p = (15,3), t is 1.5, clamped to 1, giving q = (10,0) and a
    ' result of 25 + 9 = 34.
    Dim t As Double = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / lenSq
    If t < 0.0 Then t = 0.0
    If t > 1.0 Then t = 1.0
    Dim qx As Double = a.X + t * dx
    Dim qy As Double = a.Y + t * dy
    Dim rx As Double = p.X - qx
    Dim ry As Double = p.Y - qy
    Return rx * rx + ry * ry
  End Function

  Private Shared Function NearestFaceCorner(slot As ClippingBoxSlot, face As Integer, vp As RhinoDisplay.RhinoViewport, clientPt As Drawing.Point) As Integer
    Dim bestIdx As Integer = -1
    Dim bestD2 As Double = Double.PositiveInfinity
    Dim mp As New Point2d(clientPt.X, clientPt.Y)
    For Each ci As Integer In ClippingBoxSlot.FaceCornerIndices(face)
      Dim cp As Point3d = slot.CornerPoint(ci)
      If Not cp.IsValid Then Continue For
      Dim cs As Point2d = vp.WorldToClient(cp)
      Dim d2 As Double = (mp.X - cs.X) * (mp.X - cs.X) + (mp.Y - cs.Y) * (mp.Y - cs.Y)
      If d2 < bestD2 Then
        bestD2 = d2
        bestIdx = ci
      End If
    Next
    Return bestIdx
  End Function

  ''' <summary>
  ''' Picks a planar corner grip first (closest arms, then facing the camera), otherwise the nearest face handle.
  ''' </summary>
  Friend Function PickHandle(vp As RhinoDisplay.RhinoViewport, clientPt As Drawing.Point, ByRef slotIndex As Integer, ByRef isPlanar As Boolean, ByRef index As Integer, ByRef planeFace As Integer) As Boolean
    slotIndex = -1
    isPlanar = False
    index = -1
    planeFace = -1
    ' All outputs are reset first, so a False return leaves -1 and False in every output.
    If vp Is Nothing OrElse Slots.Count = 0 Then Return False

    Dim mouse As New Point2d(clientPt.X, clientPt.Y)
    Dim camDir As Vector3d = vp.CameraDirection
    ' facing is n · (-camDir): positive for faces turned toward the camera, and 0 when either
    ' vector is tiny.
    If Not camDir.IsTiny() Then camDir.Unitize()

    Dim bestMinD2 As Double = Double.PositiveInfinity
    Dim bestSumD2 As Double = Double.PositiveInfinity
    Dim bestFacing As Double = Double.NegativeInfinity
    Dim bestSlot As Integer = -1
    Dim bestCorner As Integer = -1
    Dim bestFace As Integer = -1
    ' Thresholds are squared so they compare directly with squared pixel distances.
    Dim gripPickSq As Double = PlanarGripPickPixels * PlanarGripPickPixels

    For si As Integer = 0 To Slots.Count - 1
      Dim s As ClippingBoxSlot = Slots(si)
      If Not s.IsValid() OrElse Not BoxHandlesVisibleInViewport(s, vp) Then Continue For

      For f As Integer = 0 To 5
        Dim n As Vector3d = s.FaceOutwardNormal(f)
        Dim facing As Double = 0.0
        If Not camDir.IsTiny() AndAlso Not n.IsTiny() Then
          facing = n * -camDir
        End If

        ' Each corner belongs to three faces, so it is tried once per face; the face decides which
        ' edges its arms follow.
        For Each ci As Integer In ClippingBoxSlot.FaceCornerIndices(f)
          Dim a0 As Point3d = Nothing
          Dim a1 As Point3d = Nothing
          Dim b0 As Point3d = Nothing
          Dim b1 As Point3d = Nothing
          If Not TryPlanarGripSegments(s, ci, f, vp, a0, a1, b0, b1) Then Continue For

          Dim sa0 As Point2d = vp.WorldToClient(a0)
          Dim sa1 As Point2d = vp.WorldToClient(a1)
          Dim sb0 As Point2d = vp.WorldToClient(b0)
          Dim sb1 As Point2d = vp.WorldToClient(b1)
          Dim distA As Double = DistPointToSegment2dSq(mouse, sa0, sa1)
          Dim distB As Double = DistPointToSegment2dSq(mouse, sb0, sb1)
          Dim dMin As Double = Math.Min(distA, distB)
          ' A grip qualifies when either arm lies within PlanarGripPickPixels of the cursor.
          If dMin > gripPickSq Then Continue For

          Dim dSum As Double = distA + distB
          Dim better As Boolean = False
          ' Each candidate is compared only with the current best. A smaller arm-distance sum wins
          ' by more than 1 px². Within that band, a min distance lower by 0.25 wins, then facing
          ' higher by 0.02, then the higher face index. Example: a best with sum 40 and min 4
          ' loses to sum 40.5 and min 3.
          If bestCorner < 0 Then
            better = True
          ElseIf dSum < bestSumD2 - 1.0 Then
            better = True
          ElseIf dSum <= bestSumD2 + 1.0 AndAlso dMin < bestMinD2 - 0.25 Then
            better = True
          ElseIf dSum <= bestSumD2 + 1.0 AndAlso Math.Abs(dMin - bestMinD2) <= 0.25 AndAlso facing > bestFacing + 0.02 Then
            better = True
          ElseIf Math.Abs(dSum - bestSumD2) <= 1.0 AndAlso Math.Abs(dMin - bestMinD2) <= 0.25 AndAlso Math.Abs(facing - bestFacing) <= 0.02 AndAlso f > bestFace Then
            better = True
          End If

          If better Then
            bestMinD2 = dMin
            bestSumD2 = dSum
            bestFacing = facing
            bestSlot = si
            bestCorner = ci
            bestFace = f
          End If
        Next
      Next
    Next

    ' Corner grips take precedence; face handles are searched only when no grip is within range.
    If bestCorner >= 0 Then
      slotIndex = bestSlot
      isPlanar = True
      index = bestCorner
      planeFace = bestFace
      Return True
    End If

    bestMinD2 = Double.PositiveInfinity
    Dim bestHandleFace As Integer = -1
    bestSlot = -1
    Dim handlePickSq As Double = HandlePixels * HandlePixels

    For si As Integer = 0 To Slots.Count - 1
      Dim s As ClippingBoxSlot = Slots(si)
      If Not s.IsValid() Then Continue For

      For f As Integer = 0 To 5
        Dim tip As Point3d = Nothing
        Dim leftPt As Point3d = Nothing
        Dim rightPt As Point3d = Nothing
        If Not TryFaceHandleTriangle(s, f, si, vp, tip, leftPt, rightPt) Then Continue For

        Dim st As Point2d = vp.WorldToClient(tip)
        Dim sl As Point2d = vp.WorldToClient(leftPt)
        Dim sr As Point2d = vp.WorldToClient(rightPt)
        Dim inside As Boolean = PointInTriangle2d(mouse, st, sl, sr)
        Dim cx As Double = (st.X + sl.X + sr.X) / 3.0
        Dim cy As Double = (st.Y + sl.Y + sr.Y) / 3.0
        Dim dc As Double = (mouse.X - cx) * (mouse.X - cx) + (mouse.Y - cy) * (mouse.Y - cy)
        ' A face handle qualifies when the cursor is inside its screen triangle or within
        ' HandlePixels of its centroid. The nearest centroid wins, and the strict "<" keeps the
        ' earlier slot and face on ties.
        If inside OrElse dc <= handlePickSq Then
          If dc < bestMinD2 Then
            bestMinD2 = dc
            bestSlot = si
            bestHandleFace = f
          End If
        End If
      Next
    Next

    If bestHandleFace < 0 Then Return False

    ' For a face handle, index carries the face and planeFace is -1.
    slotIndex = bestSlot
    isPlanar = False
    index = bestHandleFace
    planeFace = -1
    Return True
  End Function

  ''' <summary>Updates the hover state from the handle under the cursor.</summary>
  Friend Sub ApplyHoverPick(vp As RhinoDisplay.RhinoViewport, clientPt As Drawing.Point)
    Dim slotIndex As Integer = -1
    Dim isPlanar As Boolean = False
    Dim index As Integer = -1
    Dim planeFace As Integer = -1
    If Not PickHandle(vp, clientPt, slotIndex, isPlanar, index, planeFace) Then
      SetHover(-1, -1, -1)
      Return
    End If
    ' A grip stores its face and corner; a face handle stores corner -1. This matches the
    ' HoverCorner < 0 check in TryFaceHandleTriangle.
    If isPlanar Then
      SetHover(slotIndex, planeFace, index)
      Return
    End If
    SetHover(slotIndex, index, -1)
  End Sub

End Class
