Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

''' <summary>
''' Canvas attributes for a CurveSliderComp. They add a link grip below the body, draw dashed sync
''' wires, and turn a drag from the grip onto another component into a sync toggle.
''' </summary>
Public Class CurveSliderCompAtt
  Inherits GH_ComponentAttributes

  Private MyOwner As CurveSliderComp
  Private ReadOnly _zuiBulk As ZuiBulkButtons
  Private _bodyBounds As RectangleF
  Private _linkGrip As RectangleF
  Private _linking As Boolean
  Private _linkEnd As PointF
  Private _hoverSyncTarget As IGH_DocumentObject = Nothing

  Friend Shared ReadOnly SyncWireColour As Color = Color.FromArgb(220, 230, 110, 55)
  Private Shared ReadOnly SyncGripFill As Color = Color.FromArgb(255, 255, 255, 255)
  Private Shared ReadOnly SyncGripEdge As Color = Color.FromArgb(255, 40, 40, 40)

  Public Sub New(owner As CurveSliderComp)
    MyBase.New(owner)
    Me.MyOwner = owner
    _zuiBulk = New ZuiBulkButtons(owner)
  End Sub

  ''' <summary>
  ''' Changing selection also updates the owner's viewport interaction, so the viewport follows the
  ''' selection state.
  ''' </summary>
  Public Overrides Property Selected As Boolean
    Get
      Return MyBase.Selected
    End Get
    Set(value As Boolean)
      MyBase.Selected = value
      MyOwner.SyncViewportInteraction()
    End Set
  End Property
  
  Protected Overrides Sub Layout()
    ' The base layout fills Bounds first. That value is kept as the body rect before the bounds
    ' are widened.
    MyBase.Layout()
    _bodyBounds = Bounds
    Dim gx As Single = _bodyBounds.Left + _bodyBounds.Width * 0.5F
    ' The grip centre sits 6.5 below the body. With a body bottom of 100, the centre is at 106.5
    ' and the grip spans 101.5 to 111.5.
    Dim gy As Single = _bodyBounds.Bottom + 5F + 1.5F
    _linkGrip = New RectangleF(gx - 5F, gy - 5F, 10F, 10F)
    Dim wider = _bodyBounds
    ' Bounds grow by 14, so in that example they end at 114 and hold the whole grip. Without this
    ' the grip would fall outside the bounds and could not be clicked.
    wider.Height += 14F
    Bounds = wider
  End Sub
  Public Overrides Function IsPickRegion(point As PointF) As Boolean
    ' Buttons are tested first, then the grip, so both stay pickable even where the base pick test
    ' would reject them.
    If _zuiBulk.HitTest(point, _bodyBounds) Then Return True
    If _linkGrip.Contains(point) Then Return True
    Return MyBase.IsPickRegion(point)
  End Function

  Public Overrides Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean
    ' The base is always called first so its hover update still runs when the buttons report a
    ' change.
    Dim parentChanged = MyBase.InvalidateCanvas(canvas, e)
    If _zuiBulk.InvalidateHover(canvas, e, _bodyBounds) Then Return True
    Return parentChanged
  End Function

  Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
    ' Sync wires live on the Wires channel so they render below the
    ' component bodies. While dragging a link, the rubber-band and the
    ' hover frame are drawn there too.
    If channel = GH_CanvasChannel.Wires Then
      DrawSyncWires(graphics)
      If _linking Then
        DrawRubberBand(graphics)
        DrawHoverSyncFrame(graphics)
      End If
    End If
    If channel = GH_CanvasChannel.Objects Then
      ' Draw the body with the slim body rect, not the bounds widened
      ' for the link grip.
      Dim savedBounds = Bounds
      Bounds = _bodyBounds
      MyBase.Render(canvas, graphics, channel)
      _zuiBulk.Render(canvas, graphics, channel, _bodyBounds)
      ' Restore the widened bounds so the grip stays pickable.
      Bounds = savedBounds
      ' The grip is drawn after the body so the body fill cannot cover it.
      DrawLinkGrip(graphics)
      Return
    End If
    MyBase.Render(canvas, graphics, channel)
  End Sub

  Private Sub DrawLinkGrip(graphics As Graphics)
    ' The sync link grip is always present so the user's affordance is stable;
    ' it is filled only while this component has sync links.
    If graphics Is Nothing Then Return
    graphics.SmoothingMode = SmoothingMode.AntiAlias
    Using fill As New SolidBrush(SyncGripFill)
      graphics.FillEllipse(fill, _linkGrip)
    End Using
    Using rim As New Pen(SyncGripEdge, 1.2F)
      graphics.DrawEllipse(rim, _linkGrip)
    End Using
    If MyOwner Is Nothing Then Return
    If Not MyOwner.IsInSyncGroup() AndAlso
       (MyOwner.SyncLinks Is Nothing OrElse MyOwner.SyncLinks.Count = 0) Then Return
    Dim dot = _linkGrip
    ' Shrinking by 2.5 on each side turns the 10x10 grip into a 5x5 inner dot.
    dot.Inflate(-2.5F, -2.5F)
    Using b As New SolidBrush(SyncWireColour)
      graphics.FillEllipse(b, dot)
    End Using
  End Sub

  Private Sub DrawRubberBand(graphics As Graphics)
    Dim org = GripCenter()
    Using wire As New Pen(SyncWireColour, 1.5F)
      wire.DashStyle = DashStyle.Dash
      graphics.DrawLine(wire, org, _linkEnd)
    End Using
    Using b As New SolidBrush(SyncWireColour)
      graphics.FillEllipse(b, _linkEnd.X - 3F, _linkEnd.Y - 3F, 6F, 6F)
    End Using
  End Sub

  Private Sub DrawHoverSyncFrame(graphics As Graphics)
    If graphics Is Nothing OrElse _hoverSyncTarget Is Nothing OrElse _hoverSyncTarget.Attributes Is Nothing Then Return
    Dim frame = _hoverSyncTarget.Attributes.Bounds
    Dim oc = TryCast(_hoverSyncTarget, CurveSliderComp)
    If oc IsNot Nothing Then
      Dim ot = TryCast(_hoverSyncTarget.Attributes, CurveSliderCompAtt)
      ' A Width greater than zero means the target has been laid out. Its body rect is then used
      ' so the frame does not wrap its grip strip.
      If ot IsNot Nothing AndAlso ot._bodyBounds.Width > 0F Then frame = ot._bodyBounds
    End If
    frame.Inflate(3F, 3F)
    Using pen As New Pen(SyncWireColour, 1.5F)
      pen.DashStyle = DashStyle.Dash
      graphics.DrawRectangle(pen, frame.X, frame.Y, frame.Width, frame.Height)
    End Using
  End Sub

  Private Sub DrawSyncWires(graphics As Graphics)
    If MyOwner Is Nothing Then Return
    If MyOwner.NeedsSyncCopyRemap() Then
      ' A pasted copy resolves its sync partners later; only request it here.
      CurveSliderComp.RequestSyncCopyRemap(MyOwner.OnPingDocument())
      Return
    End If
    ' Migration of legacy sync links.
    MyOwner.MigrateLegacySyncLinksIfNeeded()
    ' Opportunistic self-heal of any duplicate sync edge for this component.
    MyOwner.HealSyncEdges()
    If MyOwner.SyncLinks Is Nothing OrElse MyOwner.SyncLinks.Count = 0 Then Return
    Dim doc = MyOwner.OnPingDocument()
    If doc Is Nothing Then Return
    Dim myGrip = GripCenter()
    Using wire As New Pen(SyncWireColour, 1.4F)
      wire.DashStyle = DashStyle.Dash
      For Each linkedId In MyOwner.SyncLinks
        Dim obj As IGH_DocumentObject = doc.FindObject(linkedId, True)
        Dim otherComp = TryCast(obj, CurveSliderComp)
        If otherComp IsNot Nothing Then
          ' Edge-keyed: only the smaller-id end draws the wire, so each
          ' sync edge renders once even if both lists contain the other id.
          If MyOwner.InstanceGuid.CompareTo(linkedId) > 0 Then Continue For
          If otherComp.Attributes Is Nothing Then Continue For
          Dim otherGrip = SyncGripCenterOf(otherComp)
          graphics.DrawLine(wire, myGrip, otherGrip)
          Continue For
        End If
        ' Number sliders never draw sync wires, so this end always draws their wire, with no
        ' edge-keyed skip.
        Dim ns = TryCast(obj, GH_NumberSlider)
        If ns IsNot Nothing AndAlso ns.Attributes IsNot Nothing Then
          graphics.DrawLine(wire, myGrip, SyncAnchorOf(ns))
        End If
      Next
    End Using
  End Sub

  Private Function GripCenter() As PointF
    Return New PointF(
      _linkGrip.Left + _linkGrip.Width * 0.5F,
      _linkGrip.Top + _linkGrip.Height * 0.5F)
  End Function

  ''' <summary>
  ''' Grip centre of a linked CurveSliderComp. Prefers the linked
  ''' attribute's own grip layout; otherwise falls back to the bottom
  ''' centre of its attribute bounds.
  ''' </summary>
  Private Shared Function SyncGripCenterOf(comp As CurveSliderComp) As PointF
    Dim att = TryCast(comp.Attributes, CurveSliderCompAtt)
    ' A zero grip width means Layout has not run yet, so the bottom of the bounds is used instead.
    If att IsNot Nothing AndAlso att._linkGrip.Width > 0F Then
      Return att.GripCenter()
    End If
    Dim r = comp.Attributes.Bounds
    Return New PointF(r.Left + r.Width * 0.5F, r.Bottom)
  End Function

  ''' <summary>Centre of a linked number slider's bounds.</summary>
  Private Shared Function SyncAnchorOf(ns As GH_NumberSlider) As PointF
    Dim r = ns.Attributes.Bounds
    Return New PointF(r.Left + r.Width * 0.5F, r.Top + r.Height * 0.5F)
  End Function

  Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' Body buttons have priority over the sync-link grip; let ZUI hit-test
    ' first so the small grip can never steal a click meant for a button.
    If _zuiBulk.TryMouseDown(sender, e, _bodyBounds) Then Return GH_ObjectResponse.Handled
    If e.Button = Windows.Forms.MouseButtons.Left AndAlso _linkGrip.Contains(e.CanvasLocation) Then
      _linking = True
      _linkEnd = e.CanvasLocation
      _hoverSyncTarget = Nothing
      sender.Invalidate()
      ' Capture routes the following moves and the mouse-up to this object until Release.
      Return GH_ObjectResponse.Capture
    End If
    Return MyBase.RespondToMouseDown(sender, e)
  End Function

  Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
    If _zuiBulk.TryTooltip(canvasPoint, e, _bodyBounds) Then Return
    MyBase.SetupTooltip(canvasPoint, e)
  End Sub

  Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' While a drag-link is active, every move is consumed here.
    If _linking Then
      _linkEnd = e.CanvasLocation
      Dim hit = FindSyncTargetAt(sender, e.CanvasLocation)
      ' The component itself is never a target, so no hover frame is drawn around it.
      If hit Is MyOwner Then hit = Nothing
      If Not Object.ReferenceEquals(_hoverSyncTarget, hit) Then
        _hoverSyncTarget = hit
      End If
      sender.Invalidate()
      Return GH_ObjectResponse.Handled
    End If
    Return MyBase.RespondToMouseMove(sender, e)
  End Function

  Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' Finish the drag-link and toggle sync with the target under the cursor.
    If _linking Then
      _linking = False
      Dim target = FindSyncTargetAt(sender, e.CanvasLocation)
      ' The hover frame is cleared whether or not a target was found, so it never outlives the
      ' drag.
      _hoverSyncTarget = Nothing
      If target IsNot Nothing AndAlso Not ReferenceEquals(target, MyOwner) Then
        Dim oc = TryCast(target, CurveSliderComp)
        If oc IsNot Nothing Then
          ' Dropping on a component that is already linked removes the link, because the call
          ' toggles.
          MyOwner.ToggleSyncWith(oc)
        Else
          Dim ns = TryCast(target, GH_NumberSlider)
          If ns IsNot Nothing Then MyOwner.ToggleSyncWithNumberSlider(ns)
        End If
      End If
      sender.Invalidate()
      ' Release is returned even when no target was hit, which ends the drag and frees the
      ' capture.
      Return GH_ObjectResponse.Release
    End If
    Return MyBase.RespondToMouseUp(sender, e)
  End Function

  ''' <summary>
  ''' Returns the top-level object under the point, but only if it is a CurveSliderComp or a
  ''' GH_NumberSlider. Otherwise it returns Nothing.
  ''' </summary>
  Private Shared Function FindSyncTargetAt(canvas As GH_Canvas, pt As PointF) As IGH_DocumentObject
    If canvas Is Nothing OrElse canvas.Document Is Nothing Then Return Nothing
    Dim gotAtt As IGH_Attributes = Nothing
    Try
      gotAtt = canvas.Document.FindAttribute(pt, True)
    Catch
      gotAtt = Nothing
    End Try
    If gotAtt Is Nothing Then Return Nothing
    Try
      ' A hit on nested attributes, such as a parameter, resolves to the component that owns them.
      Dim topAtt = gotAtt.GetTopLevel
      If topAtt IsNot Nothing Then gotAtt = topAtt
    Catch
    End Try
    Dim owner = gotAtt.DocObject
    If TypeOf owner Is CurveSliderComp OrElse TypeOf owner Is GH_NumberSlider Then
      Return owner
    End If
    Return Nothing
  End Function

End Class
