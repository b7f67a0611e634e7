' Grasshopper component attributes that draw the standard component, then a set of bulk buttons
' within its bounds, and offer hover, picking, clicks and tooltips to those buttons first, falling
' back to the base behaviour when they decline; changing selection also resyncs the owner's
' gumball visibility.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports System.Drawing

Public Class GumballCompAtt
  Inherits GH_ComponentAttributes

  Private ReadOnly MyOwner As GumballComp
  Private ReadOnly _zuiBulk As ZuiBulkButtons

  Public Sub New(owner As GumballComp)
    MyBase.New(owner)
    MyOwner = owner
    _zuiBulk = New ZuiBulkButtons(owner)
  End Sub

  Public Overrides Property Selected As Boolean
    Get
      Return MyBase.Selected
    End Get
    Set(value As Boolean)
      MyBase.Selected = value
      ' Called after the base setter, so the sync runs once the new value is stored.
      MyOwner.SyncGumballVisibility(False)
    End Set
  End Property

  Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
    MyBase.Render(canvas, graphics, channel)
    _zuiBulk.Render(canvas, graphics, channel, Bounds)
  End Sub

  Public Overrides Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean
    ' The base call runs first and is kept, so it still happens when a button hover change forces
    ' a redraw.
    Dim baseRequest = MyBase.InvalidateCanvas(canvas, e)
    If _zuiBulk.InvalidateHover(canvas, e, Bounds) Then Return True
    Return baseRequest
  End Function

  Public Overrides Function IsPickRegion(point As PointF) As Boolean
    If _zuiBulk.HitTest(point, Bounds) Then Return True
    Return MyBase.IsPickRegion(point)
  End Function

  Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' When a button takes the press, the base handler is skipped for that click.
    If _zuiBulk.TryMouseDown(sender, e, Bounds) Then Return GH_ObjectResponse.Handled
    Return MyBase.RespondToMouseDown(sender, e)
  End Function

  Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
    If Not _zuiBulk.TryTooltip(canvasPoint, e, Bounds) Then MyBase.SetupTooltip(canvasPoint, e)
  End Sub

End Class
