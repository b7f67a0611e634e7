' Adds a ZuiBulkButtons overlay to the standard component attributes. Each canvas hook offers the
' event to the overlay first, passing the current Bounds, and falls back to the base behaviour
' only when the overlay does not claim it. Render is the exception: the base draws first, so the
' buttons paint over the component.
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports System.Drawing

Public Class ColourSchemeCompAtt
  Inherits GH_ComponentAttributes

  Private ReadOnly _zuiBulk As ZuiBulkButtons

  Public Sub New(owner As ColourSchemeComp)
    MyBase.New(owner)
    _zuiBulk = New ZuiBulkButtons(owner)
  End Sub

  Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
    MyBase.Render(canvas, graphics, channel)
    _zuiBulk.Render(canvas, graphics, channel, Bounds)
  End Sub

  Public Overrides Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean
    ' The base is always evaluated, so the result is True when either the base or an overlay hover
    ' change needs a repaint.
    Dim baseInvalidated As Boolean = MyBase.InvalidateCanvas(canvas, e)
    If _zuiBulk.InvalidateHover(canvas, e, Bounds) Then
      Return True
    End If

    Return baseInvalidated
  End Function

  Public Overrides Function IsPickRegion(point As PointF) As Boolean
    ' Points on the overlay buttons count as part of the component.
    If _zuiBulk.HitTest(point, Bounds) Then
      Return True
    End If
    Return MyBase.IsPickRegion(point)
  End Function

  Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    If _zuiBulk.TryMouseDown(sender, e, Bounds) Then
      ' Returning Handled keeps a click the overlay consumed from reaching the base handler.
      Return GH_ObjectResponse.Handled
    End If
    Return MyBase.RespondToMouseDown(sender, e)
  End Function

  Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
    If _zuiBulk.TryTooltip(canvasPoint, e, Bounds) Then
      Return
    End If
    MyBase.SetupTooltip(canvasPoint, e)
  End Sub

End Class
