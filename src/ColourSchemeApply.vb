Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino
Imports System.Drawing
Imports Grasshopper.Kernel.Types

Module ColourSchemeApply

  ' ================================================================
  ' Module: GumballGH_ColourSchemeApply
  ' Purpose: Shared utilities for resolving ColourSchemeData values
  '          and applying them to Gumball / Plane class slots.
  ' ================================================================

  ' ── Constants ────────────────────────────────────────────────────────────────
  ''' <summary>Maximum Brep edge count before thick-wire drawing is disabled.</summary>
  Friend Const MaxBrepEdgesForThickDraw As Integer = 250

  ' ── Slot application from scheme ───────────────────────────────────────────
  ''' <summary>
  ''' Applies colour-scheme values to a <see cref="ButtonToggleComp.ButtonToggleSlotSettings"/>
  ''' slot. Only populated scheme channels are written — absent channels
  ''' preserve existing slot values.
  ''' </summary>
  Friend Sub ApplyToButtonSlot(ByRef s As ButtonToggleComp.ButtonToggleSlotSettings, scheme As ColourSchemeData)
    ' Each channel copies the value and sets its Has flag together. Channels the scheme lacks
    ' leave both the slot value and its flag unchanged.
    If scheme.HasTextDefault Then s.TextDefault = scheme.TextDefault : s.HasTextDefault = True
    If scheme.HasTextHover Then s.TextHover = scheme.TextHover : s.HasTextHover = True
    If scheme.HasTextClicked Then s.TextClicked = scheme.TextClicked : s.HasTextClicked = True
    If scheme.HasEdgeDefault Then s.EdgeDefault = scheme.EdgeDefault : s.HasEdgeDefault = True
    If scheme.HasEdgeHover Then s.EdgeHover = scheme.EdgeHover : s.HasEdgeHover = True
    If scheme.HasEdgeClicked Then s.EdgeClicked = scheme.EdgeClicked : s.HasEdgeClicked = True
    If scheme.HasFillDefault Then s.FillDefault = scheme.FillDefault : s.HasFillDefault = True
    If scheme.HasFillHover Then s.FillHover = scheme.FillHover : s.HasFillHover = True
    If scheme.HasFillClicked Then s.FillClicked = scheme.FillClicked : s.HasFillClicked = True
    ' Thickness is clamped to at least 1, so a scheme value of 0 or -3 is stored as 1.
    If scheme.HasCurveThickness Then s.CurveThickness = Math.Max(1, scheme.CurveThickness) : s.HasCurveThickness = True
    If scheme.HasDrawOnTop Then s.DrawOnTop = scheme.DrawOnTop : s.HasDrawOnTop = True
  End Sub

  ' ── Scheme unwrap from Goo ─────────────────────────────────────────────────
  ''' <summary>Attempts to extract a <see cref="ColourSchemeData"/> from an <see cref="IGH_Goo"/>.</summary>
  Friend Function TryGetSchemeFromGoo(g As IGH_Goo, ByRef scheme As ColourSchemeData) As Boolean
    ' Cleared first so the out value is Nothing on every False return.
    scheme = Nothing
    If g Is Nothing Then Return False
    Dim cg = TryCast(g, GH_ColourScheme)
    If cg IsNot Nothing Then scheme = cg.Value : Return True
    Return False
  End Function

  ' ── Edge colour resolution ─────────────────────────────────────────────────
  ''' <summary>
  ''' Resolves an edge colour from the scheme based on interaction state (0=Default, 1=Hover, 2=Clicked).
  ''' Falls back through: state-specific edge → text → <paramref name="fallback"/>.
  ''' </summary>
  Friend Function ResolveEdgeColour(scheme As ColourSchemeData, state As Integer, fallback As Color) As Color
    ' Any state other than 1 or 2 resolves as Default. Lookups stay within the requested state and
    ' never borrow another state's colours.
    Select Case state
      Case 1  ' Hover
        If scheme.HasEdgeHover Then Return scheme.EdgeHover
        If scheme.HasTextHover Then Return scheme.TextHover

      Case 2  ' Clicked
        If scheme.HasEdgeClicked Then Return scheme.EdgeClicked
        If scheme.HasTextClicked Then Return scheme.TextClicked

      Case Else  ' Default
        If scheme.HasEdgeDefault Then Return scheme.EdgeDefault
        If scheme.HasTextDefault Then Return scheme.TextDefault
    End Select

    Return fallback
  End Function

  ' ── Fill colour resolution ─────────────────────────────────────────────────
  ''' <summary>
  ''' Resolves a fill colour from the scheme based on interaction state (0=Default, 1=Hover, 2=Clicked).
  ''' Falls back through: state-specific fill → matching edge → matching text → <paramref name="fallback"/>.
  ''' </summary>
  Friend Function ResolveFillColour(scheme As ColourSchemeData, state As Integer, fallback As Color) As Color
    ' Fill falls back to edge before text, so a scheme that sets only edge colours still yields
    ' coloured fills.
    Select Case state
      Case 1  ' Hover
        If scheme.HasFillHover Then Return scheme.FillHover
        If scheme.HasEdgeHover Then Return scheme.EdgeHover
        If scheme.HasTextHover Then Return scheme.TextHover

      Case 2  ' Clicked
        If scheme.HasFillClicked Then Return scheme.FillClicked
        If scheme.HasEdgeClicked Then Return scheme.EdgeClicked
        If scheme.HasTextClicked Then Return scheme.TextClicked

      Case Else  ' Default
        If scheme.HasFillDefault Then Return scheme.FillDefault
        If scheme.HasEdgeDefault Then Return scheme.EdgeDefault
        If scheme.HasTextDefault Then Return scheme.TextDefault
    End Select

    Return fallback
  End Function

  ' ── Text colour resolution ─────────────────────────────────────────────────
  ''' <summary>
  ''' Resolves a text colour from the scheme based on interaction state (0=Default, 1=Hover, 2=Clicked).
  ''' Falls back through: state-specific text → matching edge → <paramref name="fallback"/>.
  ''' </summary>
  Friend Function ResolveTextColour(scheme As ColourSchemeData, state As Integer, fallback As Color) As Color
    ' Text falls back to edge, the reverse of the edge lookup order, so either channel alone
    ' colours both.
    Select Case state
      Case 1  ' Hover
        If scheme.HasTextHover Then Return scheme.TextHover
        If scheme.HasEdgeHover Then Return scheme.EdgeHover

      Case 2  ' Clicked
        If scheme.HasTextClicked Then Return scheme.TextClicked
        If scheme.HasEdgeClicked Then Return scheme.EdgeClicked

      Case Else  ' Default
        If scheme.HasTextDefault Then Return scheme.TextDefault
        If scheme.HasEdgeDefault Then Return scheme.EdgeDefault
    End Select

    Return fallback
  End Function

  ' ── Thickness resolution ──────────────────────────────────────────────
  ''' <summary>
  ''' Returns the curve thickness for the given state.
  ''' Hovering adds +2 and Clicking adds +1 on top of the base value.
  ''' </summary>
  Friend Function ResolveCurveThickness(scheme As ColourSchemeData, state As Integer, fallback As Integer) As Integer
    ' When the scheme has no thickness, the fallback is returned without any state bump. With a
    ' base of 3, Hover and state 3 give 5, Clicked gives 4 and Default gives 3.
    If Not scheme.HasCurveThickness Then Return Math.Max(1, fallback)
    Dim baseVal As Integer = Math.Max(1, scheme.CurveThickness)
    Select Case state
      Case 1, 3 : Return baseVal + 2  ' Hovering and stacked Hover+Clicked
      Case 2 : Return baseVal + 1  ' Clicked
      Case Else : Return baseVal      ' Default
    End Select
  End Function

  ''' <summary>Returns the structural wire thickness from the scheme, or <paramref name="fallback"/> if absent.</summary>
  Friend Function ResolveWireThickness(scheme As ColourSchemeData, fallback As Integer) As Integer
    If scheme.HasWireThickness Then Return Math.Max(1, scheme.WireThickness)
    Return Math.Max(1, fallback)
  End Function

  ''' <summary>Returns the dash scale from the scheme, or <paramref name="fallback"/> if absent.</summary>
  Friend Function ResolveDashScale(scheme As ColourSchemeData, fallback As Double) As Double
    Dim v As Double = fallback
    If scheme.HasDashScale Then v = scheme.DashScale
    ' Zero, negative, NaN or infinite values become 1.0, and this also applies to a bad fallback.
    If v <= 0 OrElse Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return 1.0R
    Return v
  End Function

  ''' <summary>Returns the handle thickness from the scheme, with a +1 hover bump.</summary>
  Friend Function ResolveHandleThickness(scheme As ColourSchemeData, hovering As Boolean, fallback As Integer) As Integer
    Dim t As Integer = Math.Max(1, fallback)
    If scheme.HasHandleThickness Then t = Math.Max(1, scheme.HandleThickness)
    ' A thickness of 2 becomes 3 while hovering.
    Return If(hovering, t + 1, t)
  End Function

  ' ── DrawOnTop resolution ───────────────────────────────────────────────────
  ''' <summary>Returns the DrawOnTop flag from the scheme, or <paramref name="fallback"/> if absent.</summary>
  Friend Function ResolveDrawOnTop(scheme As ColourSchemeData, fallback As Boolean) As Boolean
    If scheme.HasDrawOnTop Then Return scheme.DrawOnTop
    Return fallback
  End Function

  ' ── DisplayPipeline wrappers ──────────────────────────────────────────────
  ''' <summary>
  ''' Creates a fill DisplayMaterial using the SYNTHETIC transparent display convention.
  ''' All geometry is fully opaque (A=255); alpha is encoded in the Transparency float.
  ''' </summary>
  Friend Function MakeFillMaterial(fill As Color, Optional twoSided As Boolean = False) As DisplayMaterial
    Dim a As Integer = fill.A
    If a < 0 Then a = 0
    If a > 255 Then a = 255

    ' Alpha is removed from the colour because transparency is passed separately. Keeping it as
    ' well would apply the alpha twice.
    Dim opaque As Color = Color.FromArgb(255, fill.R, fill.G, fill.B)
    ' Alpha 255 gives 0.0 (opaque), alpha 0 gives 1.0, and alpha 128 gives about 0.498.
    Dim tr As Double = 1.0R - (a / 255.0R)

    Dim mat As New DisplayMaterial(opaque, tr)
    If twoSided Then
      mat.IsTwoSided = True
      ' The back face gets the same colour and transparency, so both sides look identical.
      mat.BackDiffuse = opaque
      mat.BackTransparency = tr
    End If
    Return mat
  End Function

  ''' <summary>
  ''' If <paramref name="drawOnTop"/> is True, disables depth testing so geometry draws on top.
  ''' Returns the previous <see cref="DepthMode"/> value for restoration.
  ''' </summary>
  Friend Function BeginDrawOnTop(display As DisplayPipeline, drawOnTop As Boolean) As DepthMode
    If display Is Nothing Then Return DepthMode.Neutral

    ' drawOnTop overrides the pipeline's depth settings when true.
    ' When false, the pipeline's existing depth settings are respected (no save/restore).
    Dim previous = display.DepthMode

    ' Callers must pass the same drawOnTop value here and to EndDrawOnTop. Otherwise depth testing
    ' is left disabled, or is changed when it never was disabled.
    If drawOnTop Then
      display.DepthMode = DepthMode.AlwaysInFront
      display.EnableDepthTesting(False)
    End If

    ' The previous mode is returned even when nothing changed. EndDrawOnTop ignores it when
    ' drawOnTop is False.
    Return previous
  End Function

  ''' <summary>
  ''' If <paramref name="drawOnTop"/> is True, restores depth testing and mode.
  ''' If False, leaves the pipeline's depth settings untouched.
  ''' </summary>
  Friend Sub EndDrawOnTop(display As DisplayPipeline, drawOnTop As Boolean, previous As DepthMode)
    If display Is Nothing Then Return
    If drawOnTop Then
      display.EnableDepthTesting(True)
      display.DepthMode = previous
    End If
  End Sub

  ''' <summary>
  ''' Draws supported geometry in thick wire mode when possible and falls back to
  ''' native wire draw for unsupported types.
  ''' <para>
  ''' Thick rendering target policy:
  ''' - Curve-like geometry: curve thick draw
  ''' - Surface-like geometry (Brep/Surface/Extrusion): Brep edge extraction + thick curve draw
  ''' - Mesh and SubD: mesh wire draw (native wire topology)
  ''' - Point: point draw with enlarged size
  ''' - Fallback: bounding box draw
  ''' Brep performance guard:
  ''' - Brep edge thick rendering is skipped for complex models.
  ''' </para>
  ''' </summary>
  Friend Sub DrawGeometryWiresThick(display As DisplayPipeline, geom As GeometryBase, col As Color, thickness As Integer)
    If display Is Nothing OrElse geom Is Nothing Then Return
    Dim t As Integer = Math.Max(1, thickness)

    Dim pt = TryCast(geom, Rhino.Geometry.Point)
    If pt IsNot Nothing Then
      ' Points are drawn at a minimum size of 3, so thickness 1 gives 3 and thickness 4 gives 6.
      display.DrawPoint(pt.Location, PointStyle.RoundActivePoint, Math.Max(3, t + 2), col)
      Return
    End If

    Dim crv = TryCast(geom, Curve)
    If crv IsNot Nothing Then
      display.DrawCurve(crv, col, t)
      Return
    End If

    Dim msh = TryCast(geom, Mesh)
    If msh IsNot Nothing Then
      display.DrawMeshWires(msh, col, t)
      Return
    End If

    ' Convert surface-like inputs into a transient Brep so thick edge rendering
    ' can be applied without changing this component's public input contract.
    Dim tempBrep As Brep = Nothing
    ' Only converted geometry is assigned to tempBrep, so a Brep passed in by the caller is never
    ' disposed here.
    Dim b As Brep = TryCast(geom, Brep)
    If b Is Nothing Then
      Dim srf = TryCast(geom, Surface)
      If srf IsNot Nothing Then tempBrep = srf.ToBrep() : b = tempBrep
    End If
    If b Is Nothing Then
      Dim ext = TryCast(geom, Extrusion)
      If ext IsNot Nothing Then tempBrep = ext.ToBrep() : b = tempBrep
    End If
    If b IsNot Nothing Then
      Try
        DrawBrepWiresAdaptive(display, b, col, t)
      Finally
        tempBrep?.Dispose()
      End Try
      Return
    End If

    Dim sd = TryCast(geom, SubD)
    If sd IsNot Nothing Then
      ' If the mesh conversion returns Nothing, the SubD draws nothing and does not fall through
      ' to the bounding box.
      Dim subdMesh = Mesh.CreateFromSubD(sd, 2)
      If subdMesh IsNot Nothing Then
        Try
          display.DrawMeshWires(subdMesh, col, t)
        Finally
          subdMesh.Dispose()
        End Try
      End If
      Return
    End If

    ' All other geometry is drawn as its bounding box. An invalid box draws nothing.
    Dim bbox = geom.GetBoundingBox(True)
    If bbox.IsValid Then display.DrawBox(bbox, col, t)
  End Sub

  ''' <summary>
  ''' Drawing every edge as a thick curve costs more as the edge count grows, so complex Breps use
  ''' native wire drawing instead.
  ''' </summary>
  Private Sub DrawBrepWiresAdaptive(display As DisplayPipeline, solid As Brep, col As Color, thickness As Integer)
    If solid Is Nothing Then Return

    ' A missing edge list counts as zero edges.
    Dim edgeCount As Integer = If(solid.Edges Is Nothing, 0, solid.Edges.Count)
    ' A thickness of 1 gains nothing from per-edge drawing, so native wires are used for that case
    ' as well.
    If edgeCount > MaxBrepEdgesForThickDraw OrElse thickness <= 1 Then
      display.DrawBrepWires(solid, col, -1)
      Return
    End If

    DrawBrepEdgesThick(display, solid, col, thickness)
  End Sub

  Private Sub DrawBrepEdgesThick(display As DisplayPipeline, solid As Brep, col As Color, thickness As Integer)
    If solid Is Nothing OrElse solid.Edges Is Nothing Then Return

    For Each edge In solid.Edges
      ' Bad edges are skipped one at a time, so a single invalid edge does not stop the rest from
      ' drawing.
      If edge Is Nothing OrElse Not edge.IsValid Then Continue For
      display.DrawCurve(edge, col, thickness)
    Next
  End Sub

End Module
