Imports System.Globalization
Imports Grasshopper.Kernel
Imports Rhino.Display
Imports Rhino.Geometry

Partial Public Class ClippingBoxComp
  Inherits GH_Component
  Implements IGH_VariableParameterComponent, IZuiBulkHost

  ''' <summary>The twelve box edges as corner index pairs: bottom ring, top ring, then the uprights.</summary>
  Private Shared ReadOnly BoxEdgeCorners As Integer()() = {
    New Integer() {0, 1}, New Integer() {1, 2}, New Integer() {2, 3}, New Integer() {3, 0},
    New Integer() {4, 5}, New Integer() {5, 6}, New Integer() {6, 7}, New Integer() {7, 4},
    New Integer() {0, 4}, New Integer() {1, 5}, New Integer() {2, 6}, New Integer() {3, 7}
  }

  Friend Function AnySlotValid() As Boolean
    For Each s As ClippingBoxSlot In Slots
      If s.IsValid() Then Return True
    Next
    Return False
  End Function

#Region "Face value editor"

  ''' <summary>Closes an open face editor without committing its text.</summary>
  Private Sub CloseFaceTextBoxIfAny()
    Dim box As FormClippingBoxFaceBox = FaceTextBox
    If box Is Nothing Then Return
    FaceTextBox = Nothing
    If Not box.IsDisposed Then box.DismissWithoutCommit()
  End Sub

  ''' <summary>Opens the editor at screenPoint, showing the interval end the face stands on.</summary>
  Friend Sub OpenFaceValueEditor(slot As Integer, face As Integer, screenPoint As Drawing.Point)
    If slot < 0 OrElse slot >= Slots.Count OrElse face < 0 OrElse face > 5 OrElse Not Slots(slot).IsValid() Then Return
    CloseFaceTextBoxIfAny()
    Dim current As Double = FaceValue(Slots(slot), face)
    FaceTextBox = New FormClippingBoxFaceBox(screenPoint, Me, slot, face, current.ToString("R", CultureInfo.InvariantCulture))
  End Sub

  ''' <summary>A typed number moves the face to that value; any other text changes nothing.</summary>
  Friend Sub CommitFaceValue(slot As Integer, face As Integer, text As String)
    If slot < 0 OrElse slot >= Slots.Count OrElse face < 0 OrElse face > 5 Then Return
    Dim value As Double
    Dim typed As String = If(text, String.Empty).Trim()
    If Not Double.TryParse(typed, NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso
       Not Double.TryParse(typed, value) Then Return
    If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return
    ' Recorded before the change, so undo brings back the earlier face value.
    RecordUndoEvent("Set clipping box face")
    Slots(slot) = WithFaceValue(Slots(slot), face, value)
    ExpireSolution(True)
  End Sub

  Friend Sub CancelPendingFaceValueInput()
    ForgetFloatingFaceTextBox()
  End Sub

  ''' <summary>Forgets the editor and lets SyncInteraction resume hover polling.</summary>
  Friend Sub ForgetFloatingFaceTextBox()
    FaceTextBox = Nothing
    SyncInteraction()
  End Sub

#End Region

#Region "Dragging"

  ''' <summary>Moves the face along its axis to where the mouse ray comes closest; the opposite face stays.</summary>
  Friend Sub DragFace(slot As Integer, face As Integer, view As RhinoView, viewportPoint As Drawing.Point)
    If slot < 0 OrElse slot >= Slots.Count OrElse face < 0 OrElse face > 5 OrElse view Is Nothing Then Return
    Dim ray As Line
    If Not TryMouseRay(view, viewportPoint, ray) Then Return
    Dim s As ClippingBoxSlot = Slots(slot)
    Dim axis As Vector3d = FrameAxis(s, face \ 2)
    Dim rayDir As Vector3d = ray.To - ray.From
    ' Closest points of the axis line through the face centre and the mouse ray; parallel lines
    ' have no single closest point.
    Dim w As Vector3d = s.FaceCenter(face) - ray.From
    Dim b As Double = axis * rayDir
    Dim c As Double = rayDir * rayDir
    Dim denom As Double = c - b * b
    If c <= 0.0 OrElse Math.Abs(denom) <= 1.0E-12 * c Then Return
    Dim along As Double = (b * (rayDir * w) - c * (axis * w)) / denom
    Slots(slot) = WithFaceValue(s, face, FaceValue(s, face) + along)
    AfterBoxDragStep(view)
  End Sub

  ''' <summary>Moves the corner within the face plane to where the mouse ray meets it.</summary>
  Friend Sub DragCornerInPlane(slot As Integer, corner As Integer, planeFace As Integer, view As RhinoView, viewportPoint As Drawing.Point)
    If slot < 0 OrElse slot >= Slots.Count OrElse corner < 0 OrElse corner > 7 OrElse planeFace < 0 OrElse planeFace > 5 OrElse view Is Nothing Then Return
    Dim ray As Line
    If Not TryMouseRay(view, viewportPoint, ray) Then Return
    Dim s As ClippingBoxSlot = Slots(slot)
    Dim normal As Vector3d = s.FaceOutwardNormal(planeFace)
    Dim rayDir As Vector3d = ray.To - ray.From
    Dim denom As Double = rayDir * normal
    If Math.Abs(denom) <= 1.0E-12 Then Return
    Dim t As Double = ((s.FaceCenter(planeFace) - ray.From) * normal) / denom
    Dim hit As Point3d = ray.From + rayDir * t
    Dim rel As Vector3d = hit - s.Frame.Origin
    Dim axisA As Integer = 0
    Dim axisB As Integer = 1
    ClippingBoxSlot.FacePlaneAxes(planeFace, axisA, axisB)
    For Each axis As Integer In New Integer() {axisA, axisB}
      Dim onMax As Boolean = CornerUsesMax(corner, axis)
      s = WithFaceValue(s, axis * 2 + If(onMax, 1, 0), rel * FrameAxis(s, axis))
    Next
    Slots(slot) = s
    AfterBoxDragStep(view)
  End Sub

  ''' <summary>Solves again so B, P and the section geometry follow the dragged box.</summary>
  Friend Sub CommitBoxDrag()
    ExpireSolution(True)
  End Sub

  Private Sub AfterBoxDragStep(view As RhinoView)
    RebuildSectionCurves()
    view.Redraw()
  End Sub

  Private Shared Function TryMouseRay(view As RhinoView, viewportPoint As Drawing.Point, ByRef ray As Line) As Boolean
    Dim vp As RhinoViewport = view.ActiveViewport
    Return vp IsNot Nothing AndAlso vp.GetFrustumLine(viewportPoint.X, viewportPoint.Y, ray) AndAlso ray.IsValid
  End Function

  Private Shared Function FrameAxis(s As ClippingBoxSlot, axis As Integer) As Vector3d
    Dim v As Vector3d
    Select Case axis
      Case 0 : v = s.Frame.XAxis
      Case 1 : v = s.Frame.YAxis
      Case Else : v = s.Frame.ZAxis
    End Select
    v.Unitize()
    Return v
  End Function

  Private Shared Function CornerUsesMax(corner As Integer, axis As Integer) As Boolean
    Select Case axis
      Case 0 : Return ClippingBoxSlot.CornerUsesMaxX(corner)
      Case 1 : Return ClippingBoxSlot.CornerUsesMaxY(corner)
      Case Else : Return ClippingBoxSlot.CornerUsesMaxZ(corner)
    End Select
  End Function

  Private Shared Function AxisInterval(s As ClippingBoxSlot, axis As Integer) As Interval
    Select Case axis
      Case 0 : Return s.X
      Case 1 : Return s.Y
      Case Else : Return s.Z
    End Select
  End Function

  ''' <summary>The interval end a face stands on: even faces the Min end, odd faces the Max end (see FaceId).</summary>
  Private Shared Function FaceValue(s As ClippingBoxSlot, face As Integer) As Double
    Dim iv As Interval = AxisInterval(s, face \ 2)
    Return If(face Mod 2 = 0, iv.Min, iv.Max)
  End Function

  ''' <summary>Moves one face to value with the opposite face fixed, keeping the box at least MinHalfExtent thick.</summary>
  Private Shared Function WithFaceValue(s As ClippingBoxSlot, face As Integer, value As Double) As ClippingBoxSlot
    Dim iv As Interval = AxisInterval(s, face \ 2)
    If face Mod 2 = 0 Then
      iv = New Interval(Math.Min(value, iv.Max - MinHalfExtent), iv.Max)
    Else
      iv = New Interval(iv.Min, Math.Max(value, iv.Min + MinHalfExtent))
    End If
    Select Case face \ 2
      Case 0 : s.X = iv
      Case 1 : s.Y = iv
      Case Else : s.Z = iv
    End Select
    Return s
  End Function

#End Region

#Region "Viewport drawing"

  ''' <summary>Clipped bodies shaded in the body colour, their edges in the geometry-edge colour.</summary>
  Friend Sub DrawClipGeometry(display As DisplayPipeline, geoms As List(Of GeometryBase), slot As ClippingBoxSlot)
    If display Is Nothing OrElse geoms Is Nothing Then Return
    Dim onTop As Boolean = UiDrawOnTop()
    Dim previous As DepthMode = ColourSchemeApply.BeginDrawOnTop(display, onTop)
    Try
      Dim body As DisplayMaterial = ColourSchemeApply.MakeFillMaterial(UiBodyColour(), True)
      Dim edge As Color = UiGeomEdgeColour()
      For Each g As GeometryBase In geoms
        If g Is Nothing Then Continue For
        Dim b As Brep = TryCast(g, Brep)
        If b IsNot Nothing Then display.DrawBrepShaded(b, body)
        Dim m As Mesh = TryCast(g, Mesh)
        If m IsNot Nothing Then display.DrawMeshShaded(m, body)
        ColourSchemeApply.DrawGeometryWiresThick(display, g, edge, 1)
      Next
    Finally
      ColourSchemeApply.EndDrawOnTop(display, onTop, previous)
    End Try
  End Sub

  Friend Sub DrawSectionFills(display As DisplayPipeline)
    If display Is Nothing OrElse SectionFills.Count = 0 Then Return
    Dim onTop As Boolean = UiDrawOnTop()
    Dim previous As DepthMode = ColourSchemeApply.BeginDrawOnTop(display, onTop)
    Try
      Dim fill As DisplayMaterial = ColourSchemeApply.MakeFillMaterial(UiSectionFillColour(), True)
      For Each fm As Mesh In SectionFills
        If fm IsNot Nothing AndAlso fm.IsValid Then display.DrawMeshShaded(fm, fill)
      Next
    Finally
      ColourSchemeApply.EndDrawOnTop(display, onTop, previous)
    End Try
  End Sub

  Friend Sub DrawSectionCurves(display As DisplayPipeline)
    If display Is Nothing OrElse SectionCurves.Count = 0 Then Return
    Dim onTop As Boolean = UiDrawOnTop()
    Dim previous As DepthMode = ColourSchemeApply.BeginDrawOnTop(display, onTop)
    Try
      Dim colour As Color = UiSectionColour()
      Dim thickness As Integer = UiCurveThickness(0)
      For Each sc As Curve In SectionCurves
        If sc IsNot Nothing AndAlso sc.IsValid Then display.DrawCurve(sc, colour, thickness)
      Next
    Finally
      ColourSchemeApply.EndDrawOnTop(display, onTop, previous)
    End Try
  End Sub

  ''' <summary>The dashed box wire, the face triangles and the corner grips; hovered handles draw bolder.</summary>
  Friend Sub DrawBoxUi(display As DisplayPipeline, viewport As RhinoViewport)
    If display Is Nothing Then Return
    Dim onTop As Boolean = UiDrawOnTop()
    Dim previous As DepthMode = ColourSchemeApply.BeginDrawOnTop(display, onTop)
    Try
      Dim wire As Color = UiWireColour()
      Dim wireThickness As Integer = UiWireThickness()
      Dim pattern As Integer = DashPattern(UiDashScale())
      For si As Integer = 0 To Slots.Count - 1
        Dim s As ClippingBoxSlot = Slots(si)
        If Not s.IsValid() Then Continue For
        For Each e As Integer() In BoxEdgeCorners
          display.DrawPatternedLine(s.CornerPoint(e(0)), s.CornerPoint(e(1)), wire, pattern, wireThickness)
        Next
        If viewport Is Nothing Then Continue For

        For f As Integer = 0 To 5
          Dim tip As Point3d
          Dim left As Point3d
          Dim right As Point3d
          If Not TryFaceHandleTriangle(s, f, si, viewport, tip, left, right) Then Continue For
          Dim hovered As Boolean = si = HoverSlot AndAlso HoverCorner < 0 AndAlso f = HoverFace
          Dim edgeColour As Color = UiFaceEdge(hovered)
          Dim edgeThickness As Integer = UiHandleThickness(hovered)
          display.DrawPolygon(New Point3d() {tip, left, right}, UiFaceFill(hovered), True)
          display.DrawLine(tip, left, edgeColour, edgeThickness)
          display.DrawLine(left, right, edgeColour, edgeThickness)
          display.DrawLine(right, tip, edgeColour, edgeThickness)
        Next

        If Not BoxHandlesVisibleInViewport(s, viewport) Then Continue For
        For f As Integer = 0 To 5
          For Each ci As Integer In ClippingBoxSlot.FaceCornerIndices(f)
            Dim a0 As Point3d
            Dim a1 As Point3d
            Dim b0 As Point3d
            Dim b1 As Point3d
            If Not TryPlanarGripSegments(s, ci, f, viewport, a0, a1, b0, b1) Then Continue For
            ' A corner hover names both the grip's face and its corner.
            Dim hovered As Boolean = si = HoverSlot AndAlso ci = HoverCorner AndAlso f = HoverFace
            Dim gripColour As Color = UiCornerColour(hovered)
            Dim gripThickness As Integer = UiHandleThickness(hovered)
            display.DrawLine(a0, a1, gripColour, gripThickness)
            display.DrawLine(b0, b1, gripColour, gripThickness)
            display.DrawPoint(a0, PointStyle.RoundActivePoint, CInt(CornerHandlePixels) + If(hovered, 2, 0), gripColour)
          Next
        Next
      Next
    Finally
      ColourSchemeApply.EndDrawOnTop(display, onTop, previous)
    End Try
  End Sub

  ''' <summary>
  ''' A 32-bit on/off line pattern whose dashes and gaps are four pixels at scale 1, longer for a
  ''' larger scale (1 to 16 pixels).
  ''' </summary>
  Private Shared Function DashPattern(scale As Double) As Integer
    Dim dash As Integer = Math.Max(1, Math.Min(16, CInt(Math.Round(4.0 * scale))))
    Dim pattern As Integer = 0
    For bit As Integer = 0 To 31
      If (bit \ dash) Mod 2 = 0 Then pattern = pattern Or (1 << bit)
    Next
    Return pattern
  End Function

#End Region

End Class
