Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Runtime

Partial Public Class ClippingBoxComp
  Inherits GH_Component
  Implements Grasshopper.Kernel.IGH_VariableParameterComponent
  Implements IZuiBulkHost

  ' Optional outputs in canonical (Output Optional Parameters dialog) order.

  Private Function CreateZuiOutputParam(kind As ZuiOptionalOutputKind) As IGH_Param
    Select Case kind
      Case ZuiOptionalOutputKind.Box
        Dim p As New Grasshopper.Kernel.Parameters.Param_Box() With {
          .Name = "Box",
          .NickName = "B",
          .Description = "Oriented clipping boxes (one per G branch). Not drawn — viewport shows dashed wireframe only."
        }
        ' Tree access carries one box per G branch.
        p.Access = GH_ParamAccess.tree
        Return p
      Case ZuiOptionalOutputKind.Planes
        Dim p As New Grasshopper.Kernel.Parameters.Param_Plane() With {
          .Name = "Planes",
          .NickName = "P",
          .Description = "Six face planes per box (kept-side normals point inward), grafted under each G path. Not previewed."
        }
        ' Tree access carries six planes grafted under each G path.
        p.Access = GH_ParamAccess.tree
        Return p
      Case Else
        Return Nothing
    End Select
  End Function

  Public Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
    If side = GH_ParameterSide.Input Then
      ' None means no optional input fits at this index.
      Return KindToInsertAt(index) <> ZuiOptionalKind.None
    ElseIf side = GH_ParameterSide.Output Then
      Return KindToInsertOutputAt(index) <> ZuiOptionalOutputKind.None
    End If
    Return False
  End Function

  Public Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
    If side = GH_ParameterSide.Input Then
      Return IsRemovableZuiInput(index)
    ElseIf side = GH_ParameterSide.Output Then
      Return IsRemovableZuiOutput(index)
    End If
    Return False
  End Function

  Public Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
    If side = GH_ParameterSide.Input Then
      Dim k As ZuiOptionalKind = KindToInsertAt(index)
      ' Nothing is returned when no optional kind belongs at this index.
      If k = ZuiOptionalKind.None Then Return Nothing
      Return CreateZuiParam(k)
    ElseIf side = GH_ParameterSide.Output Then
      Dim k As ZuiOptionalOutputKind = KindToInsertOutputAt(index)
      If k = ZuiOptionalOutputKind.None Then Return Nothing
      Return CreateZuiOutputParam(k)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Returning True lets the base class go ahead with the deletion. Which indices get here is
  ''' decided by CanRemoveParameter.
  ''' </summary>
  Public Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
    ' The base class deletes the wrapping Param; IsRemovableZui* gates which indices we allow.
    Return True
  End Function

  ''' <summary>
  ''' True when at least one optional parameter can be hidden. Delegates to
  ''' <see cref="ZuiBulkOps.CanHide"/> with the per-param removal predicates.
  ''' </summary>
  Friend Function CanHideUnusedZui() As Boolean
    Return ZuiBulkOps.CanHide(
      Me,
      AddressOf IsRemovableZuiInput,
      AddressOf IsRemovableZuiOutput)
  End Function

  Private Function IZuiBulkHost_CanHideUnusedZui() As Boolean Implements IZuiBulkHost.CanHideUnusedZui
    Return Me.CanHideUnusedZui()
  End Function

  ''' <summary>
  ''' True when at least one optional slot is currently hidden. Delegates to
  ''' <see cref="NextZuiKindToInsert"/> so the rule lines up with Insert's
  ''' canonical order.
  ''' </summary>
  Friend Function CanShowMoreZui() As Boolean
    ' True if either an input or an output can still be shown.
    Return (NextZuiKindToInsert() <> ZuiOptionalKind.None OrElse
              NextZuiOutputToInsert() <> ZuiOptionalOutputKind.None)
  End Function

  Private Function IZuiBulkHost_CanShowMoreZui() As Boolean Implements IZuiBulkHost.CanShowMoreZui
    Return Me.CanShowMoreZui()
  End Function

  ''' <summary>
  ''' Bulk-deletes every currently-hideable optional parameter and finalises once.
  ''' </summary>
  Friend Sub HideUnusedZui()
    If Not CanHideUnusedZui() Then Return
    ' Recorded before deleting so that undo brings every removed parameter back in one step.
    RecordUndoEvent("Hide unused parameters")
    If ZuiBulkOps.HideUnused(
         Me,
         AddressOf IsRemovableZuiInput,
         AddressOf IsRemovableZuiOutput,
         AddressOf DestroyParameter) Then ZuiBulkOps.Finish(Me)
  End Sub

  Private Sub IZuiBulkHost_HideUnusedZui() Implements IZuiBulkHost.HideUnusedZui
    Me.HideUnusedZui()
  End Sub

  ''' <summary>
  ''' Bulk-inserts every hidden optional in canonical order, then finalises
  ''' exactly once.
  ''' </summary>
  Friend Sub ShowAllZui()
    If Not CanShowMoreZui() Then Return
    ' The undo record is taken before any parameter changes so that one undo restores the whole
    ' bulk insert. The guard above avoids recording an empty step.
    RecordUndoEvent("Show more parameters")
    Dim inserted As Boolean = False
    For Each k As ZuiOptionalKind In ZuiCanonicalOrder
      If HasZuiInput(k) Then Continue For
      Dim p As IGH_Param = CreateZuiParam(k)
      If p Is Nothing Then Continue For
      ' Inputs are inserted one at a time in canonical order, and each index is computed after
      ' earlier insertions, so the list stays in canonical order.
      Params.RegisterInputParam(p, CanonicalInsertIndex(k))
      inserted = True
    Next
    For Each k As ZuiOptionalOutputKind In ZuiOutputOrder
      If HasZuiOutput(k) Then Continue For
      Dim p As IGH_Param = CreateZuiOutputParam(k)
      If p Is Nothing Then Continue For
      Params.RegisterOutputParam(p, CanonicalOutputInsertIndex(k))
      inserted = True
    Next
    ' Finish runs once, and only if something was inserted.
    If inserted Then ZuiBulkOps.Finish(Me)
  End Sub

  Private Sub IZuiBulkHost_ShowAllZui() Implements IZuiBulkHost.ShowAllZui
    Me.ShowAllZui()
  End Sub

  ''' <summary>
  ''' Strip the legacy 'Size' input that older versions of ClipBox carried before
  ''' the parameter was moved to a component property. Grasshopper calls
  ''' this both on load and when the user clicks Update Component.
  ''' </summary>
  Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
    StripObsoleteSizeInput()
  End Sub

  Private Sub StripObsoleteSizeInput()
    ' Only an input with nickname "S" that is also named "Size" (any case) is removed, so a
    ' different input that happens to use "S" is left alone.
    Dim i As Integer = FindInputIndexByNick("S")
    If i < 0 Then Return
    Dim p As IGH_Param = Params.Input(i)
    If p IsNot Nothing AndAlso String.Equals(p.Name, "Size", StringComparison.OrdinalIgnoreCase) Then
      Params.UnregisterInputParameter(p)
    End If
  End Sub

  ''' <summary> A = Active (optional). </summary>
  Private Sub ReadActiveInput(DA As IGH_DataAccess)
    ' Active is reset to True on every solve, so a missing A input or a failed read leaves the
    ' clip on.
    Active = True
    Dim iActive As Integer = FindInputIndexByNick("A")
    If iActive >= 0 Then
      Dim a As Boolean = True
      If DA.GetData(iActive, a) Then
        Active = a
      End If
    End If
  End Sub

  ''' <summary> Cs = Colour Scheme (optional). </summary>
  Private Sub ReadColourSchemeInput(DA As IGH_DataAccess)
    ' Both fields are cleared on every solve, so a disconnected scheme does not keep its
    ' colours.
    HasScheme = False
    Scheme = Nothing
    Dim iSc As Integer = FindInputIndexByNick("Cs")
    ' An unconnected Cs input is not read at all.
    If iSc < 0 OrElse Params.Input(iSc).SourceCount = 0 Then Return
    Dim cs As GH_ColourScheme = Nothing
    If Not DA.GetData(iSc, cs) OrElse cs Is Nothing Then Return
    Scheme = cs.Value
    ' A scheme that sets nothing counts as no scheme, so every built-in fallback applies.
    HasScheme = Scheme.HasAny()
  End Sub

  ''' <summary> Fs and Sc are optional booleans that default to the existing properties. </summary>
  Private Sub ReadFillSectionsInput(DA As IGH_DataAccess)
    Dim i As Integer = FindInputIndexByNick("Fs")
    If i < 0 Then Return
    ' The current property value is the default, so a missing or failed read keeps it unchanged.
    Dim fsInput As Boolean = FillSections
    If DA.GetData(i, fsInput) Then FillSections = fsInput
  End Sub

  Private Sub ReadSectionCurvesInput(DA As IGH_DataAccess)
    Dim i As Integer = FindInputIndexByNick("Sc")
    If i < 0 Then Return
    Dim scInput As Boolean = ShowSectionCurves
    If DA.GetData(i, scInput) Then ShowSectionCurves = scInput
  End Sub

  ' ------------------------------------------------------------------------
  ' UI colour and look helpers driven by the resolved colour scheme. They
  ' fall back to the built-in colours when no scheme is connected.
  ' ------------------------------------------------------------------------

  ''' <summary>
  ''' Wireframe drawing color. Resolves edge slot 0 from the colour scheme
  ''' and falls back to WireOrange when no scheme connects.
  ''' </summary>
  Private Function UiWireColour() As Color
    If HasScheme Then Return ColourSchemeApply.ResolveEdgeColour(Scheme, 0, WireOrange)
    Return WireOrange
  End Function

  ''' <summary>
  ''' Geometry edge color. Uses the scheme's GeometryEdgeColour when set and
  ''' falls back to WireOrange otherwise.
  ''' </summary>
  Private Function UiGeomEdgeColour() As Color
    ' With no geometry edge colour set, edges use WireOrange, not SectionCurveColor.
    If HasScheme AndAlso Scheme.HasGeometryEdgeColour Then Return Scheme.GeometryEdgeColour
    Return WireOrange
  End Function

  ''' <summary>
  ''' Section curve color. Resolves edge slot 2 from the colour scheme and
  ''' falls back to SectionCurveColor when no scheme connects.
  ''' </summary>
  Private Function UiSectionColour() As Color
    If HasScheme Then Return ColourSchemeApply.ResolveEdgeColour(Scheme, 2, SectionCurveColor)
    Return SectionCurveColor
  End Function

  ''' <summary>
  ''' Section fill color. Resolves fill slot 0 from the colour scheme (when
  ''' a scheme is connected); otherwise WireOrange with alpha 160.
  ''' </summary>
  Private Function UiSectionFillColour() As Color
    ' The built-in section fill is WireOrange at alpha 160. It is also the fallback passed to
    ' the scheme.
    Dim baseSec As Color = Color.FromArgb(160, WireOrange.R, WireOrange.G, WireOrange.B)
    If HasScheme Then Return ColourSchemeApply.ResolveFillColour(Scheme, 0, baseSec)
    Return baseSec
  End Function

  ''' <summary>
  ''' Geometry body color. Uses the scheme's BodyColour when set and falls
  ''' back to ClipGeomColor otherwise.
  ''' </summary>
  Private Function UiBodyColour() As Color
    If HasScheme AndAlso Scheme.HasBodyColour Then Return Scheme.BodyColour
    Return ClipGeomColor
  End Function

  ''' <summary>
  ''' Drag-handle base color. When hovering, prefers the scheme's EdgeHover;
  ''' otherwise its FillHover colour; with no scheme the hardcoded
  ''' HandleFill / HandleHoverFill colours apply.
  ''' </summary>
  Private Function UiHandleColour(hovered As Boolean) As Color
    If hovered Then
      If HasScheme AndAlso Scheme.HasEdgeHover Then Return Scheme.EdgeHover
      Return HandleHoverFill
    End If
    If HasScheme AndAlso Scheme.HasFillHover Then Return Scheme.FillHover
    Return HandleFill
  End Function

  Private Function UiFaceFill(hovering As Boolean) As Color
    Return UiHandleColour(hovering)
  End Function

  Private Function UiFaceEdge(hovering As Boolean) As Color
    Dim c As Color = UiHandleColour(hovering)
    ' Edges are forced fully opaque, while the face fill keeps the handle colour's own alpha.
    Return Color.FromArgb(255, c.R, c.G, c.B)
  End Function

  Private Function UiCornerColour(hovered As Boolean) As Color
    Dim c As Color = UiHandleColour(hovered)
    ' Corners are forced opaque in the same way as face edges.
    Return Color.FromArgb(255, c.R, c.G, c.B)
  End Function

  Private Function UiCurveThickness(state As Integer) As Integer
    If HasScheme Then Return ColourSchemeApply.ResolveCurveThickness(Scheme, state, 2)
    ' Without a scheme, any positive state draws 3 wide, otherwise 2.
    Return If(state > 0, 3, 2)
  End Function
  ''' <summary>
  ''' Wire thickness.
  ''' </summary>
  ''' <remarks>
  ''' Scheme-driven via <see cref="ColourSchemeApply.ResolveWireThickness"/>;
  ''' default 1 keeps the wire hairline thin.
  ''' </remarks>
  Private Function UiWireThickness() As Integer
    If HasScheme Then Return ColourSchemeApply.ResolveWireThickness(Scheme, 1)
    Return 1
  End Function
  Private Function UiDashScale() As Double
    If HasScheme Then Return ColourSchemeApply.ResolveDashScale(Scheme, 1.0)
    Return 1.0
  End Function

  ''' <summary>
  ''' Picks the on-screen handle thickness for a grip: bolder while hovering,
  ''' otherwise normal.
  ''' </summary>
  Private Function UiHandleThickness(hovering As Boolean) As Integer
    If HasScheme Then Return ColourSchemeApply.ResolveHandleThickness(Scheme, hovering, 1)
    ' Without a scheme, hovering draws 2 wide and normal handles 1.
    Return If(hovering, 2, 1)
  End Function

  ''' <summary>
  ''' Draw-on-top flag for gizmo pass.
  ''' Resolved via <see cref="ColourSchemeApply.ResolveDrawOnTop"/>
  ''' </summary>
  ''' <remarks>
  ''' Default False keeps the clip box on the standard depth test.
  ''' </remarks>
  Private Function UiDrawOnTop() As Boolean
    If HasScheme Then Return ColourSchemeApply.ResolveDrawOnTop(Scheme, False)
    Return False
  End Function

  ' ------------------------------------------------------------------------
  ' Tolerance-aware box-sizing constants and helpers.
  ' ------------------------------------------------------------------------

  ''' <summary>
  ''' The active document's absolute model tolerance, with a conservative fallback
  ''' for places where no RhinoDoc is active.
  ''' </summary>
  Private Shared Function ModelAbsoluteTolerance() As Double
    Try
      Dim doc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
      ' The tolerance is raised to at least MinHalfExtent, so a zero document tolerance cannot
      ' produce zero-size boxes.
      If doc IsNot Nothing Then Return Math.Max(doc.ModelAbsoluteTolerance, MinHalfExtent)
    Catch
    End Try
    ' Reached when there is no active document or reading it throws.
    Return 0.001
  End Function

  ''' <summary>
  ''' Reads a plane out of a geometric Goo. Returns True when the Goo is a
  ''' valid GH_Plane holding a valid plane.
  ''' </summary>
  Private Shared Function TryParsePlane(g As Types.IGH_GeometricGoo, ByRef pl As Plane) As Boolean
    pl = Plane.Unset
    If g Is Nothing Then Return False

    Dim planeGoo As Types.GH_Plane = TryCast(g, Types.GH_Plane)
    If planeGoo IsNot Nothing AndAlso planeGoo.IsValid Then
      pl = planeGoo.Value
      ' A valid GH_Plane can still hold an invalid plane. In that case pl keeps that plane but
      ' the result is False.
      Return pl.IsValid
    End If
    Return False
  End Function

  ''' <summary>
  ''' Returns a GH_InstanceReference copy of the input, or Nothing
  ''' if the input is not instance based.
  ''' </summary>
  Private Shared Function TryGetInstanceGoo(d As Types.IGH_GeometricGoo) As Types.GH_InstanceReference
    If d Is Nothing Then Return Nothing
    Dim ir As Types.GH_InstanceReference = TryCast(d, Types.GH_InstanceReference)
    ' A copy is returned so callers can change it without affecting the input Goo.
    If ir IsNot Nothing Then Return CType(ir.Duplicate(), Types.GH_InstanceReference)

    ' Try the primary conversion to an instance reference.
    Dim converted As Types.GH_InstanceReference = Nothing
    If Grasshopper.Kernel.GH_Convert.ToGHInstanceReference_Primary(d, converted) AndAlso converted IsNot Nothing Then
      Return CType(converted.Duplicate(), Types.GH_InstanceReference)
    End If

    ' Otherwise look for instance reference geometry behind the Goo.
    Dim geom As GeometryBase = Nothing
    Try
      geom = Grasshopper.Kernel.GH_Convert.ToGeometryBase(d)
    Catch
    End Try
    Dim irGeom As InstanceReferenceGeometry = TryCast(geom, InstanceReferenceGeometry)
    ' Geometry found behind the Goo is wrapped in a new GH_InstanceReference.
    If irGeom IsNot Nothing Then Return New Types.GH_InstanceReference(irGeom)

    Return Nothing
  End Function

  ''' <summary>
  ''' Builds a stand-in <see cref="GeometryBase"/> for <paramref name="gg"/> from its
  ''' Boundingbox: a Brep box, or a point at the bbox center when no box can be
  ''' built. Returns Nothing when gg is Nothing or its bbox cannot be read or is
  ''' not valid - caller should skip.
  ''' </summary>
  Private Shared Function ProxyGeometryForGoo(gg As Types.IGH_GeometricGoo) As GeometryBase
    If gg Is Nothing Then Return Nothing

    Dim b As BoundingBox = BoundingBox.Unset
    Try
      b = gg.Boundingbox
    Catch
      ' A Goo that throws while reporting its bounds is skipped rather than stopping the solve.
      Return Nothing
    End Try
    If Not b.IsValid Then Return Nothing

    Dim proxy As Brep = Brep.CreateFromBox(b)
    ' If the box Brep cannot be built or is invalid, for example from a degenerate box, the
    ' centre point stands in.
    If proxy IsNot Nothing AndAlso proxy.IsValid Then Return proxy
    Return New Rhino.Geometry.Point(b.Center)
  End Function

  ''' <summary>
  ''' Best-effort world-space bounding box for any Goo including nested group
  ''' members. Groups are enumerated first (each member contributing); then
  ''' instance references; then the generic geometry cast and bounding box
  ''' accessor; finally a point conversion. Returns False when nothing valid
  ''' can be read.
  ''' </summary>
  Private Shared Function TryGetWorldBounds(goo As Types.IGH_GeometricGoo, ByRef bb As BoundingBox) As Boolean
    ' bb starts Empty so the first valid member box defines it and later ones widen it.
    bb = BoundingBox.Empty
    If goo Is Nothing Then Return False

    Dim members As New List(Of Types.IGH_GeometricGoo)()
    If TryEnumerateGeometryGroupMembers(goo, members) AndAlso members.Count > 0 Then
      Dim any As Boolean = False
      For Each member As Types.IGH_GeometricGoo In members
        Dim subBB As BoundingBox = BoundingBox.Empty
        If TryGetWorldBounds(member, subBB) AndAlso subBB.IsValid Then
          bb.Union(subBB)
          any = True
        End If
      Next
      ' If no member gives a valid box, the group is measured as a single item by the steps
      ' below.
      If any Then Return True
    End If

    Dim instanceGoo As Types.GH_InstanceReference = TryGetInstanceGoo(goo)
    If instanceGoo IsNot Nothing Then
      Dim irGeom As InstanceReferenceGeometry = SelectorInstanceUtil.CreateInstanceReferenceGeometry(instanceGoo)
      ' The instance's world box is preferred. The Goo's own Boundingbox is only a fallback.
      bb = SelectorInstanceUtil.GetInstanceWorldBoundingBox(irGeom, instanceGoo)
      If bb.IsValid Then Return True
      Try
        bb = instanceGoo.Boundingbox
        If bb.IsValid Then Return True
      Catch
      End Try
    End If

    Dim g As GeometryBase = Nothing
    Try
      g = Grasshopper.Kernel.GH_Convert.ToGeometryBase(goo)
    Catch
      g = Nothing
    End Try
    If g IsNot Nothing Then
      Dim irGeom As InstanceReferenceGeometry = TryCast(g, InstanceReferenceGeometry)
      If irGeom IsNot Nothing Then
        bb = SelectorInstanceUtil.GetInstanceWorldBoundingBox(irGeom, Nothing)
        If bb.IsValid Then Return True
      End If
      Try
        ' True asks for an accurate box rather than a fast, possibly loose one.
        bb = g.GetBoundingBox(True)
        If bb.IsValid Then Return True
      Catch
      End Try
    End If

    Try
      bb = goo.Boundingbox
      If bb.IsValid Then Return True
    Catch
    End Try

    Dim pt As Point3d = Point3d.Unset
    If GH_Convert.ToPoint3d(goo, pt, GH_Conversion.Both) AndAlso pt.IsValid Then
      ' A single point gives a zero-size box. SlotFromWorldBox inflates it so it still gives a
      ' usable slot.
      bb = New BoundingBox(pt, pt)
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Walks a geometry group down to its members and appends each leaf
  ''' into dest.
  ''' Returns False when goo is not a geometry group, so callers fall back
  ''' to single item behaviour.
  ''' </summary>
  Private Shared Function TryEnumerateGeometryGroupMembers(goo As Types.IGH_GeometricGoo, dest As List(Of Types.IGH_GeometricGoo)) As Boolean
    If goo Is Nothing OrElse dest Is Nothing Then Return False

    Dim grp As Types.GH_GeometryGroup = TryCast(goo, Types.GH_GeometryGroup)
    ' The Objectify carrier is tried before the generic CastTo, so those wrappers are unpacked
    ' through their own GetGeometryGroup.
    If grp Is Nothing Then grp = TryGetObjectifyGeometryGroup(goo)
    If grp Is Nothing Then
      Dim castGroup As Types.GH_GeometryGroup = Nothing
      Try
        If goo.CastTo(castGroup) AndAlso castGroup IsNot Nothing Then grp = castGroup
      Catch
        grp = Nothing
      End Try
    End If
    If grp Is Nothing Then Return False

    ' Reading the members may fail; an unreadable group still counts as a group.
    Dim items As System.Collections.IList = Nothing
    Try
      items = grp.Objects
    Catch
      items = Nothing
    End Try
    ' A group whose members cannot be read still returns True with nothing added. Bounds then
    ' fall back to the group itself because of the Count check, while the drawables pass draws
    ' nothing for it.
    If items Is Nothing Then Return True

    For Each node As Object In items
      If node Is Nothing Then Continue For
      ' Nodes that are not geometric Goo are converted first. Nodes that still cannot be
      ' converted are skipped.
      Dim itemGoo As Types.IGH_GeometricGoo = TryCast(node, Types.IGH_GeometricGoo)
      If itemGoo Is Nothing Then
        Try
          itemGoo = GH_Convert.ToGeometricGoo(node)
        Catch
          itemGoo = Nothing
        End Try
      End If
      If itemGoo Is Nothing Then Continue For
      ' Nested groups are flattened, so only non-group leaves reach dest.
      If TryEnumerateGeometryGroupMembers(itemGoo, dest) Then Continue For
      dest.Add(itemGoo)
    Next

    Return True
  End Function

  ''' <summary>
  ''' Reflection-based unwrap for "GeomObjGoo" carriers from an Objectify
  ''' namespace: reads their Value and calls GetGeometryGroup with the
  ''' VISIBLE GeometryFilter.
  ''' </summary>
  Private Shared Function TryGetObjectifyGeometryGroup(goo As Types.IGH_GeometricGoo) As Types.GH_GeometryGroup
    If goo Is Nothing Then Return Nothing
    Dim gooType As Type = goo.GetType()
    ' The type is matched by name and namespace only, so no reference to the Objectify assembly
    ' is needed.
    If Not String.Equals(gooType.Name, "GeomObjGoo", StringComparison.Ordinal) Then Return Nothing
    Dim ns As String = If(gooType.Namespace, String.Empty)
    If ns.IndexOf("Objectify", StringComparison.OrdinalIgnoreCase) < 0 Then Return Nothing

    Try
      Dim valueProp As Reflection.PropertyInfo = gooType.GetProperty("Value")
      If valueProp Is Nothing Then Return Nothing
      Dim innerObj As Object = valueProp.GetValue(goo, Nothing)
      If innerObj Is Nothing Then Return Nothing

      Dim innerType As Type = innerObj.GetType()
      ' The filter enum is looked up first in the inner object's assembly, then through
      ' Type.GetType.
      Dim filterType As Type = innerType.Assembly.GetType("GeometryFilter")
      If filterType Is Nothing Then filterType = Type.GetType("GeometryFilter")
      If filterType Is Nothing Then Return Nothing

      ' Look up the overload that takes a GeometryFilter argument.
      Dim method As Reflection.MethodInfo = innerType.GetMethod("GetGeometryGroup", New Type() {filterType})
      If method Is Nothing Then Return Nothing

      ' If the enum has no VISIBLE member, Parse throws and the Catch below returns Nothing.
      Dim visible As Object = [Enum].Parse(filterType, "VISIBLE")
      Return TryCast(method.Invoke(innerObj, New Object() {visible}), Types.GH_GeometryGroup)
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Read every drawable GeometryBase for <paramref name="goo"/> into <paramref name="dest"/>.
  ''' Chain:
  ''' 1) Planes are skipped; geometry groups recurse into their members
  ''' 2) Instance references are expanded into world-space pieces
  ''' 3) GH_Convert.ToGeometryBase + Duplicate
  ''' 4) Bounding-box proxy.
  ''' </summary>
  Private Shared Sub AppendDrawablesFromGoo(goo As Types.IGH_GeometricGoo, dest As List(Of GeometryBase))
    If goo Is Nothing OrElse dest Is Nothing Then Return

    ' Planes are not drawn.
    Dim pl As Plane
    ' Planes are checked first, so a plane never falls through to the bounding-box proxy.
    If TryParsePlane(goo, pl) Then Return

    Dim members As New List(Of Types.IGH_GeometricGoo)()
    If TryEnumerateGeometryGroupMembers(goo, members) Then
      For Each member As Types.IGH_GeometricGoo In members
        AppendDrawablesFromGoo(member, dest)
      Next
      Return
    End If

    Dim irGoo As Types.GH_InstanceReference = TryGetInstanceGoo(goo)
    If irGoo IsNot Nothing Then
      Dim irGeom As InstanceReferenceGeometry = SelectorInstanceUtil.CreateInstanceReferenceGeometry(irGoo)
      ' Counting before and after tells whether any world pieces were produced. If none were,
      ' the generic conversion below still gets a try. Each piece is disposed when the callback
      ' returns, so a duplicate is stored.
      Dim before As Integer = dest.Count
      SelectorInstanceUtil.ForEachWorldPiece(irGeom, irGoo, Sub(worldPiece) dest.Add(worldPiece.Duplicate()))
      If dest.Count > before Then Return
    End If

    Dim g As GeometryBase = Nothing
    Try
      g = Grasshopper.Kernel.GH_Convert.ToGeometryBase(goo)
    Catch
      g = Nothing
    End Try
    If g IsNot Nothing Then
      ' Detect InstanceReferenceGeometry.
      Dim irGeom2 As InstanceReferenceGeometry = TryCast(g, InstanceReferenceGeometry)
      If irGeom2 IsNot Nothing Then
        Dim before2 As Integer = dest.Count
        SelectorInstanceUtil.ForEachWorldPiece(irGeom2, Nothing, Sub(worldPiece) dest.Add(worldPiece.Duplicate()))
        If dest.Count > before2 Then Return
      Else
        Try
          ' A duplicate is stored so later changes to dest items never touch the input geometry.
          Dim d As GeometryBase = g.Duplicate()
          If d IsNot Nothing Then
            dest.Add(d)
            Return
          End If
        Catch
        End Try
      End If
    End If

    ' This is the last resort, so geometry that could not be converted is still shown by its box
    ' or centre point.
    Dim proxy As GeometryBase = ProxyGeometryForGoo(goo)
    If proxy IsNot Nothing Then dest.Add(proxy)
  End Sub

  ''' <summary>
  ''' Build a ClippingBoxSlot on a seed plane with ±halfSize ranges on every
  ''' axis (at least the model tolerance).
  ''' </summary>
  Private Function SlotFromPlane(pl As Plane, halfSize As Double, key As String) As ClippingBoxSlot
    ' The half size never drops below the tolerance. With halfSize 0 and tol 0.01 the slot spans
    ' ±0.01 on each axis.
    Dim half As Double = Math.Max(halfSize, ModelAbsoluteTolerance())
    Return New ClippingBoxSlot() With {
      .Frame = pl,
      .X = New Interval(-half, half),
      .Y = New Interval(-half, half),
      .Z = New Interval(-half, half),
      .SourceKey = key
    }
  End Function

  ''' <summary>
  ''' Build a ClippingBoxSlot from a world-space BoundingBox. The bbox is
  ''' slightly inflated and expressed as an axis-aligned box in slot-local
  ''' coords about its own center.
  ''' </summary>
  Private Function SlotFromWorldBox(bb As BoundingBox, key As String) As ClippingBoxSlot
    Dim tol As Double = ModelAbsoluteTolerance()
    ' An invalid box gives a slot with only SourceKey set, and the frame and intervals left at
    ' their defaults.
    If Not bb.IsValid Then Return New ClippingBoxSlot() With {.SourceKey = key}

    ' Inflation keeps grips grabbable even for zero-thickness input bboxes.
    Dim bbx As BoundingBox = bb
    Dim diag As Double = bb.Diagonal.Length
    ' Inflation is at least ten tolerances and at least 0.001, and grows with large inputs. With
    ' tol 0.001 and a diagonal of 500: max(0.01, 0.001) = 0.01, then max(0.01, 0.05) = 0.05.
    Dim inflate As Double = Math.Max(tol * PlanarGripPickPixels, 0.001)
    If diag > 0 Then inflate = Math.Max(inflate, diag * 0.0001)
    ' Inflate widens every side by the amount, so each size grows by twice the inflation.
    bbx.Inflate(inflate)

    Dim sizeX As Double = Math.Max(bbx.Max.X - bbx.Min.X, tol)
    Dim sizeY As Double = Math.Max(bbx.Max.Y - bbx.Min.Y, tol)
    Dim sizeZ As Double = Math.Max(bbx.Max.Z - bbx.Min.Z, tol)
    If sizeX <= tol Then sizeX = Math.Max(DefaultHalfSize * 0.2, tol * PlanarGripPickPixels)
    If sizeY <= tol Then sizeY = Math.Max(DefaultHalfSize * 0.2, tol * PlanarGripPickPixels)
    If sizeZ <= tol Then sizeZ = Math.Max(DefaultHalfSize * 0.2, tol * PlanarGripPickPixels)

    ' The frame is the world XY orientation at the box centre, with symmetric intervals.
    ' Example: X from 0 to 10, tol 0.001, diagonal about 17.3 gives inflation 0.01, sizeX 10.02
    ' and X = ±5.01.
    Return New ClippingBoxSlot() With {
      .Frame = New Plane(bbx.Center, Vector3d.ZAxis),
      .X = New Interval(-sizeX * 0.5, sizeX * 0.5),
      .Y = New Interval(-sizeY * 0.5, sizeY * 0.5),
      .Z = New Interval(-sizeZ * 0.5, sizeZ * 0.5),
      .SourceKey = key
    }
  End Function
End Class
