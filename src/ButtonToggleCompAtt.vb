' Puts a set of bulk buttons, handled by a ZuiBulkButtons helper, on top of the normal Grasshopper
' component attributes. The helper draws after the base render and gets first claim on picking,
' mouse-down and tooltips; the base behaviour runs only when the helper declines. Any change to
' the selected state asks the owning component to re-sync its viewport mouse handling.
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Drawing

Public Class ButtonToggleCompAtt
    Inherits GH_ComponentAttributes

    Private ReadOnly _zuiBulk As ZuiBulkButtons

    Public Sub New(ByVal owner As ButtonToggleComp)
        MyBase.New(owner)
        _zuiBulk = New ZuiBulkButtons(owner)
    End Sub

    Public Overrides Property Selected As Boolean
        Get
            Return MyBase.Selected
        End Get
        Set(ByVal value As Boolean)
            MyBase.Selected = value
            Dim comp = TryCast(Me.Owner, ButtonToggleComp)
            If comp IsNot Nothing Then comp.SyncMouse()
        End Set
    End Property

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
        MyBase.Render(canvas, graphics, channel)
        _zuiBulk.Render(canvas, graphics, channel, Me.Bounds)
    End Sub

    Public Overrides Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean
        ' The base invalidation runs first and unconditionally, so its side effects still happen
        ' when the hover check alone forces a redraw.
        Dim baseResult As Boolean = MyBase.InvalidateCanvas(canvas, e)
        Dim hoverResult As Boolean = _zuiBulk.InvalidateHover(canvas, e, Me.Bounds)
        Return If(hoverResult, True, baseResult)
    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
        ' The If operator evaluates lazily, so the base pick test runs only when no bulk button is
        ' under the point.
        Return If(_zuiBulk.HitTest(point, Me.Bounds), True, MyBase.IsPickRegion(point))
    End Function

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        ' A press on a bulk button is consumed here and never reaches the base drag or selection
        ' handling.
        If _zuiBulk.TryMouseDown(sender, e, Me.Bounds) Then Return GH_ObjectResponse.Handled
        Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs)
        If Not _zuiBulk.TryTooltip(canvasPoint, e, Me.Bounds) Then MyBase.SetupTooltip(canvasPoint, e)
    End Sub

End Class
