' Draws two small circular buttons centred on a ZUI capsule and handles clicks on them. The top
' button is white with a black rim and an up arrow, and calls the host's HideUnusedZui. The bottom
' button is black with a white down arrow, and calls ShowAllZui. Render runs only on the Wires
' channel, advances a fade tied to the canvas ZUI zoom level, and stores its alpha, which then
' gates hover, hit testing, clicks and tooltips. Every entry point first re-runs Layout from the
' capsule rectangle, so visibility follows the host's CanHide/CanShow answers and the component's
' Locked state at that moment.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>Hover-only circle pair drawn at the top and bottom of the ZUI capsule.</summary>
Friend NotInheritable Class ZuiBulkButtons
  ''' <summary>Local flat layout (not HiDPI-scaled like vanilla extension buttons).</summary>
  Friend Const BtnSize As Single = 3.4F
  ''' <summary>
  ''' Distance from the capsule's top and bottom edges to each button centre; times 1.7 it is also
  ''' the hover distance at which a button reaches full scale.
  ''' </summary>
  Friend Const EdgePad As Single = 2.0F
  Friend Const FadeInMs As Integer = 150
  Friend Const FadeOutMs As Integer = 300
  ''' <summary>
  ''' With the 1.7 reach factor, a button starts growing once the cursor is within 10.2 canvas units
  ''' of its centre.
  ''' </summary>
  Friend Const HoverStartRadii As Single = 6.0F
  Friend Const HoverMaxScale As Single = 2.0F
  Friend Const RimWidth As Single = 0.45F

  Private ReadOnly _host As IZuiBulkHost
  Private ReadOnly _comp As IGH_Component
  Private ReadOnly _fade As GH_FadeAnimation
  ''' <summary>
  ''' Alpha from the last Render; it stays 0 until the first render, so nothing reacts to the mouse
  ''' before the buttons have been drawn.
  ''' </summary>
  Private _alpha As Integer

  ''' <summary>
  ''' Set by InvalidateHover and never cleared, so the last known cursor position keeps shaping the
  ''' scales.
  ''' </summary>
  Private _hoverPt As PointF
  Private _hoverValid As Boolean

  Private _hideCenter As PointF
  Private _showCenter As PointF
  Private _hideScale As Single = 1.0F
  Private _showScale As Single = 1.0F
  Private _hideRect As RectangleF
  Private _showRect As RectangleF
  Private _hideVisible As Boolean
  Private _showVisible As Boolean

  Public Sub New(ByVal host As IZuiBulkHost)
    _host = host
    _comp = TryCast(host, IGH_Component)
    _fade = New GH_FadeAnimation(Grasshopper.CentralSettings.CanvasZuiZoomLevel, FadeInMs)
  End Sub

  Friend Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel, ByVal capsule As RectangleF)
    If channel <> GH_CanvasChannel.Wires OrElse canvas Is Nothing OrElse graphics Is Nothing Then Return

    ' Picks the duration before Evaluate: FadeInMs while at Rest, FadeOutMs in the From phase;
    ' other phases keep the last duration set.
    If _fade.Phase = GH_FadePhase.Rest Then
      _fade.Duration = FadeInMs
    ElseIf _fade.Phase = GH_FadePhase.From Then
      _fade.Duration = FadeOutMs
    End If

    _fade.Evaluate(canvas)
    _alpha = _fade.FadeAlpha
    ' Fully faded out, so layout and drawing are skipped; the zero alpha also disables hover
    ' scaling, hit tests and clicks.
    If _alpha <= 0 Then Return

    Layout(capsule)
    Draw(graphics)
  End Sub

  ''' <summary>
  ''' Stores the cursor even while invisible, so the next Layout uses it; returns True only when
  ''' either scale moved by more than 0.008, telling the caller a repaint is worth doing.
  ''' </summary>
  Friend Function InvalidateHover(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent, ByVal capsule As RectangleF) As Boolean
    If e Is Nothing Then Return False
    _hoverPt = e.CanvasLocation
    _hoverValid = True
    If _alpha <= 0 Then Return False

    Dim prevHide = _hideScale
    Dim prevShow = _showScale
    Layout(capsule)
    Return Math.Abs(_hideScale - prevHide) > 0.008F OrElse Math.Abs(_showScale - prevShow) > 0.008F
  End Function

  Friend Function IsInteractive() As Boolean
    ' Buttons below a quarter of full opacity ignore hits, clicks and tooltips, even though they
    ' are still drawn.
    Return _alpha > 64
  End Function

  Friend Function HitTest(ByVal point As PointF, ByVal capsule As RectangleF) As Boolean
    If Not IsInteractive() Then Return False
    Layout(capsule)
    Return (_hideVisible AndAlso ContainsPoint(_hideRect, point)) OrElse
           (_showVisible AndAlso ContainsPoint(_showRect, point))
  End Function

  Friend Function TryMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent, ByVal capsule As RectangleF) As Boolean
    ' Only the left button counts; True means the click was handled here, and the canvas is
    ' refreshed to show the changed pins.
    If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse Not IsInteractive() Then Return False
    Layout(capsule)
    If _hideVisible AndAlso ContainsPoint(_hideRect, e.CanvasLocation) Then
      _host.HideUnusedZui()
      If sender IsNot Nothing Then sender.Refresh()
      Return True
    End If
    If _showVisible AndAlso ContainsPoint(_showRect, e.CanvasLocation) Then
      _host.ShowAllZui()
      If sender IsNot Nothing Then sender.Refresh()
      Return True
    End If
    Return False
  End Function

  Friend Function TryTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs, ByVal capsule As RectangleF) As Boolean
    If e Is Nothing OrElse Not IsInteractive() Then Return False
    Layout(capsule)
    If _hideVisible AndAlso ContainsPoint(_hideRect, canvasPoint) Then
      e.Title = "Hide unused parameters"
      e.Text = "Remove optional pins that have no wires."
      e.Description = "Same as Hide unused parameters in the component menu."
      Return True
    End If
    If _showVisible AndAlso ContainsPoint(_showRect, canvasPoint) Then
      e.Title = "Show more parameters"
      e.Text = "Add every remaining optional ZUI pin."
      e.Description = "Same as Show more parameters in the component menu."
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Resets both rectangles and scales on every call, so a hidden button keeps an empty rectangle
  ''' that ContainsPoint rejects. A locked component or a missing host hides both buttons.
  ''' </summary>
  Private Sub Layout(ByVal capsule As RectangleF)
    Dim locked As Boolean = _comp IsNot Nothing AndAlso _comp.Locked
    _hideVisible = Not locked AndAlso _host IsNot Nothing AndAlso _host.CanHideUnusedZui()
    _showVisible = Not locked AndAlso _host IsNot Nothing AndAlso _host.CanShowMoreZui()
    _hideRect = RectangleF.Empty
    _showRect = RectangleF.Empty
    _hideScale = 1.0F
    _showScale = 1.0F

    If Not _hideVisible AndAlso Not _showVisible Then Return

    Dim cx = capsule.X + capsule.Width * 0.5F
    If _hideVisible Then
      _hideCenter = New PointF(cx, capsule.Top + EdgePad)
      _hideScale = HoverScale(_hideCenter)
      _hideRect = CenteredButton(_hideCenter, BtnSize * _hideScale)
    End If

    If _showVisible Then
      _showCenter = New PointF(cx, capsule.Bottom - EdgePad)
      _showScale = HoverScale(_showCenter)
      _showRect = CenteredButton(_showCenter, BtnSize * _showScale)
    End If
  End Sub

  ''' <summary>
  ''' Smoothstep growth from 1 to HoverMaxScale between 10.2 and 3.4 units of distance. For example,
  ''' at d = 6.8, t = (10.2 − 6.8) / 6.8 = 0.5, which smoothstep keeps at 0.5, giving a scale of
  ''' 1.5.
  ''' </summary>
  Private Function HoverScale(ByVal center As PointF) As Single
    If Not _hoverValid Then Return 1.0F

    Dim reach As Single = 1.7F
    Dim start = reach * HoverStartRadii
    Dim full = reach * EdgePad
    Dim dx = _hoverPt.X - center.X
    Dim dy = _hoverPt.Y - center.Y
    Dim d = CSng(Math.Sqrt(CDbl(dx) * CDbl(dx) + CDbl(dy) * CDbl(dy)))
    If d >= start Then Return 1.0F
    If d <= full Then Return HoverMaxScale

    Dim t = (start - d) / (start - full)
    t = t * t * (3.0F - 2.0F * t)
    Return 1.0F + t * (HoverMaxScale - 1.0F)
  End Function

  Private Shared Function CenteredButton(ByVal center As PointF, ByVal size As Single) As RectangleF
    Return New RectangleF(center.X - size * 0.5F, center.Y - size * 0.5F, size, size)
  End Function

  Private Shared Function ContainsPoint(ByVal r As RectangleF, ByVal pt As PointF) As Boolean
    ' An empty rectangle never hits. The 1-unit inflation on each side gives a slightly larger
    ' target. Since r is a structure passed ByVal, the caller's field is not changed.
    If r.Width <= 0F OrElse r.Height <= 0F Then Return False
    r.Inflate(1.0F, 1.0F)
    Return r.Contains(pt)
  End Function

  Private Sub Draw(ByVal graphics As Graphics)
    Dim smooth = graphics.SmoothingMode
    graphics.SmoothingMode = SmoothingMode.AntiAlias
    If _hideVisible Then DrawCircle(graphics, _hideCenter, _hideScale, False, True)
    If _showVisible Then DrawCircle(graphics, _showCenter, _showScale, True, False)
    graphics.SmoothingMode = smooth
  End Sub

  ''' <summary>
  ''' The transform scales about the centre, so the circle and arrow are drawn at the base BtnSize
  ''' and grow together. The rim is drawn after Restore on the already scaled rectangle, with an
  ''' unscaled pen inset by half its width so the stroke stays inside the button. Only the hide
  ''' style gets a rim.
  ''' </summary>
  Private Sub DrawCircle(ByVal graphics As Graphics, ByVal center As PointF, ByVal scale As Single, ByVal addStyle As Boolean, ByVal pointingUp As Boolean)
    If scale <= 0F Then Return

    Dim r = CenteredButton(center, BtnSize * scale)
    Dim state = graphics.Save()
    graphics.TranslateTransform(center.X, center.Y)
    graphics.ScaleTransform(scale, scale)
    graphics.TranslateTransform(-center.X, -center.Y)

    Dim circle = CenteredButton(center, BtnSize)
    Dim fill = WithAlpha(If(addStyle, Color.Black, Color.White), _alpha)
    Dim arrow = WithAlpha(If(addStyle, Color.White, Color.Black), _alpha)

    Using b = New SolidBrush(fill)
      graphics.FillEllipse(b, circle)
    End Using
    DrawArrow(graphics, circle, pointingUp, arrow)

    graphics.Restore(state)

    If Not addStyle Then
      Dim rim = r
      rim.Inflate(-RimWidth * 0.5F, -RimWidth * 0.5F)
      Using p = New Pen(WithAlpha(Color.Black, _alpha), RimWidth)
        graphics.DrawEllipse(p, rim)
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Triangle size follows the rectangle: for BtnSize 3.4, hw = 0.748 and hy = 0.612. The apex sits
  ''' hy from the centre and the base 0.85·hy on the other side.
  ''' </summary>
  Private Shared Sub DrawArrow(ByVal graphics As Graphics, ByVal r As RectangleF, ByVal pointingUp As Boolean, ByVal col As Color)
    Dim cx = r.X + r.Width * 0.5F
    Dim cy = r.Y + r.Height * 0.5F
    Dim hw = r.Width * 0.22F
    Dim hy = r.Height * 0.18F
    Dim pts As PointF()
    If pointingUp Then
      pts = {New PointF(cx, cy - hy),
             New PointF(cx - hw, cy + hy * 0.85F),
             New PointF(cx + hw, cy + hy * 0.85F)}
    Else
      pts = {New PointF(cx, cy + hy),
             New PointF(cx - hw, cy - hy * 0.85F),
             New PointF(cx + hw, cy - hy * 0.85F)}
    End If
    Using b = New SolidBrush(col)
      graphics.FillPolygon(b, pts)
    End Using
  End Sub

  ''' <summary>
  ''' Color.FromArgb throws if alpha falls outside 0–255, so the fade alpha must stay in that range.
  ''' </summary>
  Private Shared Function WithAlpha(ByVal c As Color, ByVal alpha As Integer) As Color
    Return Color.FromArgb(alpha, c)
  End Function

End Class
