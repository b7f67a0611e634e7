' Canvas attributes for the clipping box component that add a ZuiBulkButtons strip on top of the
' standard component drawing. Rendering, hover invalidation, hit testing, mouse presses and
' tooltips each ask the buttons first and fall back to the base behaviour. Selection changes
' notify the owner through SyncInteraction.
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System
Imports System.ComponentModel
Imports System.Drawing
Public Class ClippingBoxCompAtt
  Inherits GH_ComponentAttributes

  Private ReadOnly _zuiBulk As ZuiBulkButtons

  Public Sub New(owner As ClippingBoxComp)
    MyBase.New(owner)
    _zuiBulk = New ZuiBulkButtons(owner)
  End Sub

  Public Overrides Property Selected() As Boolean
    Get
      Return MyBase.Selected
    End Get
    Set(value As Boolean)
      ' The base selection is set first, so SyncInteraction sees the new selected state.
      MyBase.Selected = value
      Dim c As ClippingBoxComp = TryCast(Me.Owner, ClippingBoxComp)
      If c IsNot Nothing Then c.SyncInteraction()
    End Set
  End Property

  Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
    MyBase.Render(canvas, graphics, channel)
    _zuiBulk.Render(canvas, graphics, channel, Bounds)
  End Sub

  Public Overrides Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean
    Dim baseHandled As Boolean = MyBase.InvalidateCanvas(canvas, e)
    Dim zuiHover As Boolean = _zuiBulk.InvalidateHover(canvas, e, Bounds)
    ' A redraw is requested when either the base attributes or the button hover asks for one.
    Return If(zuiHover, True, baseHandled)
  End Function

  Public Overrides Function IsPickRegion(point As PointF) As Boolean
    ' Points over the buttons count as part of the object, so presses there reach
    ' RespondToMouseDown.
    If _zuiBulk.HitTest(point, Bounds) Then Return True
    Return MyBase.IsPickRegion(point)
  End Function

  Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' A press taken by a button is reported as handled, so the base never starts its own press
    ' handling for it.
    If _zuiBulk.TryMouseDown(sender, e, Bounds) Then Return GH_ObjectResponse.Handled
    Return MyBase.RespondToMouseDown(sender, e)
  End Function

  Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
    If _zuiBulk.TryTooltip(canvasPoint, e, Bounds) Then Return
    MyBase.SetupTooltip(canvasPoint, e)
  End Sub

End Class
