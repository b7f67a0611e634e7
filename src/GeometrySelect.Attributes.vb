' Canvas attributes for the selection component that draw a set of bulk buttons over the standard
' component body and give those buttons first claim on input. Hover redraws, pick tests, mouse
' presses and tooltips all go to the button layer with the current Bounds, and the base behaviour
' runs only when the buttons don't claim the event. Each change of canvas selection is also passed
' to the owner through SyncMouse.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports System.Drawing

Public Class GeometrySelectCompAtt
  Inherits GH_ComponentAttributes

  Private ReadOnly MyOwner As GeometrySelectComp

  Private ReadOnly _zuiBulk As ZuiBulkButtons

  Public Overrides Property Selected As Boolean
    Get
      Return MyBase.Selected
    End Get
    Set(ByVal value As Boolean)
      MyBase.Selected = value
      ' Runs on every assignment, even when the value is unchanged.
      MyOwner.SyncMouse()
    End Set
  End Property

  Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
    MyBase.Render(canvas, graphics, channel)
    ' Buttons are drawn after the base render so they appear on top of the component body.
    _zuiBulk.Render(canvas, graphics, channel, Bounds)
  End Sub

  Public Overrides Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean
    ' The base call is made before the hover check so it always runs; putting it inside If would
    ' skip it whenever the buttons asked for a redraw.
    Dim baseInvalidated As Boolean = MyBase.InvalidateCanvas(canvas, e)
    Return If(_zuiBulk.InvalidateHover(canvas, e, Bounds), True, baseInvalidated)
  End Function

  Public Overrides Function IsPickRegion(point As PointF) As Boolean
    ' A point on a button counts as pickable even where the base pick region would reject it.
    Return If(_zuiBulk.HitTest(point, Bounds), True, MyBase.IsPickRegion(point))
  End Function

  Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' A press taken by a button returns Handled, so the base handler never sees it.
    Return If(_zuiBulk.TryMouseDown(sender, e, Bounds), GH_ObjectResponse.Handled, MyBase.RespondToMouseDown(sender, e))
  End Function

  Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
    If Not _zuiBulk.TryTooltip(canvasPoint, e, Bounds) Then
      MyBase.SetupTooltip(canvasPoint, e)
    End If
  End Sub

  Public Sub New(owner As GeometrySelectComp)
    MyBase.New(owner)
    MyOwner = owner
    _zuiBulk = New ZuiBulkButtons(owner)
  End Sub

End Class
