' Rhino viewport mouse callback that turns presses on the clipping box handles into drags. A left
' press asks PickHandle for the slot and handle under the cursor and stores a drag kind: 1 for a
' face handle, 2 for a corner moved within a face plane. Once the pointer leaves a 3-pixel slop
' radius, an undo record starts and each move feeds DragFace or DragCornerInPlane. Release either
' commits the drag or, for a face handle clicked without moving, opens the numeric editor. Between
' drags, hover comes from mouse moves and from a 33 ms timer that polls the cursor position.
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Reflection
Public Class ClippingBoxMouse
  Inherits MouseCallback

  Private ReadOnly _comp As ClippingBoxComp
  ''' <summary>
  ''' _dragKind is 0 when idle, 1 for a face drag and 2 for an in-plane corner drag. The slot, index
  ''' and face fields use -1 to mean none.
  ''' </summary>
  Private _dragKind As Integer = 0
  Private _dragSlot As Integer = -1
  Private _dragIndex As Integer = -1
  Private _dragPlaneFace As Integer = -1
  Private _dragged As Boolean = False
  ''' <summary>
  ''' Viewport position at the press, used by the slop test in OnMouseMove.
  ''' </summary>
  Private _downViewport As System.Drawing.Point
  ''' <summary>Poll while the pointer is over an OpenGL view so grips highlight before clicking (OnMouseMove alone does not fire).</summary>
  Private _hoverTimer As System.Windows.Forms.Timer
  Private Const ClickSlopPx As Double = 3.0

  Public Sub New(comp As ClippingBoxComp)
    _comp = comp
  End Sub

  ''' <summary>
  ''' OpenGL viewports do not reliably feed <see cref="Rhino.UI.MouseCallback"/> for plain moves over geometry.
  ''' While active, a short timer polls <see cref="Control.MousePosition"/> and converts to viewport coords.
  ''' </summary>
  Friend Sub SetHoverPollActive(active As Boolean)
    If active Then
      If _hoverTimer Is Nothing Then
        ' The timer is created once and reused afterwards; 33 ms gives about 30 polls per second.
        _hoverTimer = New System.Windows.Forms.Timer() With {.Interval = 33}
        AddHandler _hoverTimer.Tick, AddressOf HoverPollTick
      End If
      _hoverTimer.Enabled = True
    Else
      If _hoverTimer IsNot Nothing Then
        _hoverTimer.Enabled = False
        ' Disabling the poll also clears the hover, so no highlight is left behind.
        If _comp IsNot Nothing Then _comp.SetHover(-1, -1, -1)
      End If
    End If
  End Sub

  Private Sub ApplyHoverFromPick(vp As Rhino.Display.RhinoViewport, client As System.Drawing.Point)
    _comp.ApplyHoverPick(vp, client)
  End Sub

  Private Sub HoverPollTick(sender As Object, e As EventArgs)
    ' Polling is skipped during a drag, while the face editor is open, or when Rhino has sent a
    ' recent callback, so callback-driven hover takes precedence.
    If _comp Is Nothing OrElse _dragKind <> 0 OrElse _comp.FaceTextBox IsNot Nothing OrElse ViewportCursor.HasRecentRhinoCallback() Then Return
    If ViewportCursor.IsCursorOverGrasshopperUi() Then
      _comp.SetHover(-1, -1, -1)
      Return
    End If
    Try
      Dim doc As RhinoDoc = _comp.PreviewRhinoDoc
      Dim view As RhinoView = Nothing
      Dim pt As System.Drawing.Point = Nothing
      Dim vp As Rhino.Display.RhinoViewport = Nothing
      ' If the cursor cannot be mapped to a view of the preview document, the hover is cleared.
      If Not ViewportCursor.TryMapToView(doc, view, pt, vp) OrElse vp Is Nothing Then
        _comp.SetHover(-1, -1, -1)
        Return
      End If
      ApplyHoverFromPick(vp, pt)
    Catch
    End Try
  End Sub

  Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
    MyBase.OnMouseDown(e)
    ' The drag state is reset before any early return, so a press that picks nothing leaves no
    ' stale drag behind.
    _dragKind = 0
    _dragSlot = -1
    _dragIndex = -1
    _dragPlaneFace = -1
    _dragged = False
    If _comp Is Nothing Then Return
    If _comp.FaceTextBox IsNot Nothing Then Return
    If Not ViewportPreview.IsLinkedRhinoDocumentActive(_comp) Then Return
    If e.Button <> MouseButtons.Left OrElse e.View Is Nothing Then Return
    If e.View.Document IsNot Nothing AndAlso Not _comp.MatchesPreviewRhinoDoc(e.View.Document) Then Return

    Dim vp As Rhino.Display.RhinoViewport = e.View.ActiveViewport
    If vp Is Nothing Then Return

    Dim slotIdx As Integer = -1
    Dim isPlane As Boolean = False
    Dim handleIdx As Integer = -1
    Dim planeFace As Integer = -1
    ' Register the view here so PreviewRhinoDoc works and OnMouseMove can preview the same open doc
    ' without requiring a prior RhinoView.MouseDown handler firing.
    ViewportCursor.NotifyRhinoClientPick(e.View, e.ViewportPoint)
    ' If no handle is under the cursor, the press is left for Rhino to handle normally.
    If Not _comp.PickHandle(vp, e.ViewportPoint, slotIdx, isPlane, handleIdx, planeFace) Then Return

    _dragKind = If(isPlane, 2, 1)
    _dragSlot = slotIdx
    _dragIndex = handleIdx
    _dragPlaneFace = planeFace
    _downViewport = e.ViewportPoint
    If _hoverTimer IsNot Nothing Then _hoverTimer.Enabled = False
    ' Cancelling here stops Rhino from also acting on a press that hit a handle.
    e.Cancel = True
  End Sub

  Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
    MyBase.OnMouseMove(e)
    If _comp Is Nothing Then Return
    If _comp.FaceTextBox IsNot Nothing Then
      e.Cancel = True
      Return
    End If

    If _dragKind = 0 Then
      If e.View IsNot Nothing AndAlso e.View.ActiveViewport IsNot Nothing Then
        ViewportCursor.NotifyRhinoClientPick(e.View, e.ViewportPoint)
        ApplyHoverFromPick(e.View.ActiveViewport, e.ViewportPoint)
      End If
      Return
    End If

    ' The drag starts once the squared distance reaches 9. Moving from (100,100) to (102,102)
    ' gives 8, which is still a click. Moving to (103,100) gives 9, which starts the drag.
    If Not _dragged Then
      Dim dx As Double = e.ViewportPoint.X - _downViewport.X
      Dim dy As Double = e.ViewportPoint.Y - _downViewport.Y
      If (dx * dx + dy * dy) < (ClickSlopPx * ClickSlopPx) Then
        e.Cancel = True
        Return
      End If
      _dragged = True
      ' The undo record is made once, at the start of the drag and before the first change to the
      ' box.
      _comp.RecordUndoEvent("Resize clipping box")
      ' The dragged handle is pinned as the hover. Corner drags pass the face as the second
      ' argument, while face drags pass the handle index there.
      If _dragKind = 2 Then
        _comp.SetHover(_dragSlot, _dragPlaneFace, _dragIndex)
      Else
        _comp.SetHover(_dragSlot, _dragIndex, -1)
      End If
    End If

    If _dragKind = 2 Then
      _comp.DragCornerInPlane(_dragSlot, _dragIndex, _dragPlaneFace, e.View, e.ViewportPoint)
    Else
      _comp.DragFace(_dragSlot, _dragIndex, e.View, e.ViewportPoint)
    End If
    e.Cancel = True
  End Sub

  Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
    MyBase.OnMouseUp(e)
    ' The values are copied before the fields are reset, so the reset happens even on the early
    ' return below.
    Dim kind As Integer = _dragKind
    Dim slot As Integer = _dragSlot
    Dim idx As Integer = _dragIndex
    Dim moved As Boolean = _dragged
    If kind <> 0 Then e.Cancel = True
    _dragKind = 0
    _dragSlot = -1
    _dragIndex = -1
    _dragPlaneFace = -1
    _dragged = False
    If _comp Is Nothing OrElse kind = 0 OrElse slot < 0 OrElse idx < 0 Then Return
    If moved Then
      _comp.CommitBoxDrag()
      _comp.SyncInteraction()
      Return
    End If
    ' Short click (no drag): face handles open the numeric value editor.
    If kind = 1 Then
      ' The numeric editor opens at the current screen cursor position.
      _comp.OpenFaceValueEditor(slot, idx, Control.MousePosition)
    End If
    _comp.SyncInteraction()
  End Sub

End Class
