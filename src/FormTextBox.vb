''' <summary>
''' A floating text box that collects a typed value for its GhGumball owner. Enter commits the
''' trimmed text through GB.ValueString and TransformFromTextBox. Escape, lost focus, deactivation
''' or a left press outside the form closes it and calls CancelPendingNumericInput. The shared
''' _activeInstance tracks one form at a time, and building a new one first closes any leftover
''' without cancelling input. Outside presses arrive through a MouseDown hook on the Grasshopper
''' canvas, attached on Shown, or through ConsumeBackdropMouseDown. The _committing flag lets only
''' one of these close paths run.
''' </summary>
Public Class FormTextBox
    Inherits System.Windows.Forms.Form

    ''' <summary>Set while shown so Rhino's main <see cref="Rhino.UI.MouseCallback" /> can route outside-presses here (Grasshopper canvases often do not).</summary>
    Private Shared _activeInstance As FormTextBox

    ''' <summary>
    ''' The silent close path sets this to Nothing, so the handlers check it before calling back
    ''' into the owner.
    ''' </summary>
    Public GB As GhGumball

    ''' <summary>
    ''' True means the press was claimed; the dismissal itself is posted by BeginInvoke and has not
    ''' yet happened when this returns.
    ''' </summary>
    Friend Shared Function ConsumeBackdropMouseDown() As Boolean
        Dim inst As FormTextBox = _activeInstance
        If inst Is Nothing OrElse inst.IsDisposed OrElse Not inst.Visible Then Return False
        If inst._committing OrElse Not inst._outsideDismissReady Then Return False
        ' For example, if the form was built at tick 1000, presses before tick 1420 are ignored.
        If Environment.TickCount < inst._suppressBackdropDismissUntil Then Return False
        inst.TryDismissFromOutsideRhinoGesture()
        Return True
    End Function

    ''' <summary>
    ''' Calls ConsumeBackdropMouseDown and discards its result, for callers that do not need to know
    ''' whether the press was claimed.
    ''' </summary>
    Friend Shared Sub RequestDismissFromBackdropMouse()
        ConsumeBackdropMouseDown()
    End Sub

    Private _committing As Boolean
    Private _outsideDismissReady As Boolean
    '''<summary>Opening gesture: ignore dismiss until this tick so callbacks cannot fight the same drag/click.</summary>
    Private _suppressBackdropDismissUntil As Integer

    Private _hookedCanvas As Grasshopper.GUI.Canvas.GH_Canvas

    Public Sub New(screenLocation As Point, MyOwner As GhGumball)
        ClosePriorFloatingLeakNoCancelPending()
        Me.GB = MyOwner
        InitializeComponent()

        Dim offsetX As Integer = 10
        Dim offsetY As Integer = -24
        Me.StartPosition = FormStartPosition.Manual

        ' The form opens 10 px right of and 24 px above the given point. It is then clamped to
        ' that screen's working area. For example, with point (1915, 10), a 1920×1040 area and a
        ' 200 px wide form, p becomes (1720, 0).
        Dim p As Point = New Point(screenLocation.X + offsetX, screenLocation.Y + offsetY)
        Dim bounds As Rectangle = Screen.GetWorkingArea(p)
        If p.X < bounds.Left Then p.X = bounds.Left
        If p.Y < bounds.Top Then p.Y = bounds.Top
        If p.X + Me.Width > bounds.Right Then p.X = Math.Max(bounds.Left, bounds.Right - Me.Width)
        If p.Y + Me.Height > bounds.Bottom Then p.Y = Math.Max(bounds.Top, bounds.Bottom - Me.Height)

        Me.Location = p

        ' The same guard is checked by every outside-dismiss path except the Escape key.
        Me._suppressBackdropDismissUntil = Environment.TickCount + 420
        FormTextBox._activeInstance = Me
        GumballNumericBackdropMouse.Instance.EnsureEnabled()
        Dim dockParent As Form = Grasshopper.Instances.DocumentEditor
        If dockParent IsNot Nothing Then
            ' Giving the form an owner keeps it tied to the Grasshopper editor window; without an
            ' editor it is shown unowned.
            Me.Show(dockParent)
        Else
            Me.Show()
        End If
        Try
            Me.TopMost = True
            Me.BringToFront()
            Me.Activate()
            TextBox1.Focus()
        Catch
            ' intentionally-hidden
        End Try
    End Sub

    ''' <summary>Closes a leftover instance without cancelling pending Rhino input.</summary>
    Private Shared Sub ClosePriorFloatingLeakNoCancelPending()
        If _activeInstance IsNot Nothing AndAlso Not _activeInstance.IsDisposed Then
            Dim inst As FormTextBox = _activeInstance
            _activeInstance = Nothing
            ' _activeInstance is cleared first, so the old form's FormClosed does not touch the
            ' slot this constructor is about to fill.
            inst.SilentCloseLeakWithoutCancelPending()
        End If
    End Sub

    Private Sub SilentCloseLeakWithoutCancelPending()
        If _committing Then Return
        _committing = True
        DetachGrasshopperCanvasDismissHookInternal()
        ' Calls ForgetFloatingTextBox instead of CancelPendingNumericInput. Clearing GB also makes
        ' FormClosed skip DetachTextBoxForm.
        If GB IsNot Nothing Then GB.ForgetFloatingTextBox()
        GB = Nothing
        Try
            Me.Close()
        Catch
            ' intentionally-hidden
        End Try
    End Sub

    Private Sub TryDismissFromOutsideRhinoGesture()
        If _committing OrElse Not _outsideDismissReady OrElse Environment.TickCount < _suppressBackdropDismissUntil OrElse Not Me.Visible Then Return
        ' Posting the dismissal lets the current mouse message finish. The lambda checks again
        ' because a commit may run before it does.
        Me.BeginInvoke(New Action(Sub()
                                      If _committing OrElse Not Me.Visible Then Return
                                      DismissWithoutCommit()
                                  End Sub))
    End Sub

    Private Sub Canvas_MouseDownDismissHook(sender As Object, e As MouseEventArgs)
        ' Only left presses count.
        If _committing OrElse Not _outsideDismissReady OrElse Environment.TickCount < _suppressBackdropDismissUntil OrElse e.Button <> MouseButtons.Left Then Return
        Dim c As Grasshopper.GUI.Canvas.GH_Canvas = TryCast(sender, Grasshopper.GUI.Canvas.GH_Canvas)
        If c Is Nothing Then Return
        Dim screenPoint As Point = c.PointToScreen(e.Location)
        ' Converts the press to screen coordinates and ignores it when it falls inside this form.
        If Me.Bounds.Contains(screenPoint) Then Return
        TryDismissFromOutsideRhinoGesture()
    End Sub

    Private Shared Function TryResolveGrasshopperCanvas() As Grasshopper.GUI.Canvas.GH_Canvas
        ' Prefers the active canvas. Otherwise it searches the editor's control tree.
        Dim fromInstances As Grasshopper.GUI.Canvas.GH_Canvas = Grasshopper.Instances.ActiveCanvas
        If fromInstances IsNot Nothing Then Return fromInstances
        Dim root As Control = Grasshopper.Instances.DocumentEditor
        If root Is Nothing Then Return Nothing
        Return FindDescendantCanvas(root)
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first canvas found in Controls order, or Nothing.
    ''' </summary>
    Private Shared Function FindDescendantCanvas(root As Control) As Grasshopper.GUI.Canvas.GH_Canvas
        Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = TryCast(root, Grasshopper.GUI.Canvas.GH_Canvas)
        If canvas IsNot Nothing Then Return canvas
        For Each child As Control In root.Controls
            Dim nested As Grasshopper.GUI.Canvas.GH_Canvas = FindDescendantCanvas(child)
            If nested IsNot Nothing Then Return nested
        Next
        Return Nothing
    End Function

    Private Sub AttachGrasshopperCanvasDismissHookInternal()
        ' Detaching first means repeated attaches never subscribe twice.
        DetachGrasshopperCanvasDismissHookInternal()
        Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = TryResolveGrasshopperCanvas()
        If canvas Is Nothing Then Return
        _hookedCanvas = canvas
        AddHandler _hookedCanvas.MouseDown, AddressOf Canvas_MouseDownDismissHook
    End Sub

    Private Sub DetachGrasshopperCanvasDismissHookInternal()
        If _hookedCanvas Is Nothing Then Return
        RemoveHandler _hookedCanvas.MouseDown, AddressOf Canvas_MouseDownDismissHook
        _hookedCanvas = Nothing
    End Sub

    ''' <summary>
    ''' Called from FormClosed, so the Rhino mouse callback stays on only while a live instance is
    ''' registered.
    ''' </summary>
    Private Shared Sub RefreshBackdropMouseCallbackListening()
        If _activeInstance Is Nothing OrElse _activeInstance.IsDisposed Then
            GumballNumericBackdropMouse.Instance.Enabled = False
        Else
            GumballNumericBackdropMouse.Instance.Enabled = True
        End If
    End Sub

    Friend Sub DismissWithoutCommit()
        If _committing Then Return
        _committing = True
        DetachGrasshopperCanvasDismissHookInternal()
        ' Unlike the silent close, this tells the owner to drop its pending numeric input.
        If GB IsNot Nothing Then GB.CancelPendingNumericInput()
        Me.Close()
    End Sub

    Private Sub FormTextBox_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        TextBox1.Focus()
        GumballNumericBackdropMouse.Instance.EnsureEnabled()
        AttachGrasshopperCanvasDismissHookInternal()
        ' Until this 180 ms timer fires after Shown, every outside-dismiss path returns early. It
        ' is a Windows Forms timer, so it ticks on the UI thread.
        Dim warmup As New Timer With {.Interval = 180}
        AddHandler warmup.Tick, Sub()
                                    warmup.Stop()
                                    warmup.Dispose()
                                    _outsideDismissReady = True
                                End Sub
        warmup.Start()
    End Sub

    Private Sub TextBox1_LostFocus(sender As Object, e As EventArgs) Handles TextBox1.LostFocus
        If Not _outsideDismissReady OrElse _committing Then Return
        ' Deferred like the canvas hook, and it checks the tick guard again inside.
        BeginInvoke(Sub()
                        If _committing OrElse Not Visible OrElse Environment.TickCount < _suppressBackdropDismissUntil Then Return
                        DismissWithoutCommit()
                    End Sub)
    End Sub

    Private Sub FormTextBox_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate
        If Not _outsideDismissReady OrElse _committing Then Return
        If Environment.TickCount < _suppressBackdropDismissUntil Then Return
        ' Deactivation closes at once, without BeginInvoke.
        DismissWithoutCommit()
    End Sub

    Private Sub TryCommitEntry()
        If _committing OrElse GB Is Nothing OrElse TextBox1 Is Nothing Then Return
        _committing = True
        DetachGrasshopperCanvasDismissHookInternal()
        Try
            ' Stores the trimmed text, replacing the untrimmed copy that TextChanged kept.
            GB.ValueString = TextBox1.Text.Trim()
            GB.TransformFromTextBox()
        Finally
            ' The form closes even if TransformFromTextBox throws.
            Me.Close()
        End Try
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            DismissWithoutCommit()
            Return
        End If
        If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Enter Then
            ' Suppressing the key press stops KeyPress from seeing the same Enter.
            e.SuppressKeyPress = True
            TryCommitEntry()
        End If
    End Sub

    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Backs up KeyDown for carriage return or line feed characters; _committing blocks a
        ' second commit.
        If e.KeyChar = ChrW(13) OrElse e.KeyChar = ChrW(10) Then
            e.Handled = True
            TryCommitEntry()
        End If
    End Sub

    Private Sub FormTextBox_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        DetachGrasshopperCanvasDismissHookInternal()
    End Sub

    Private Sub FormTextBox_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Only clears the slot if it still points here, so a replacement's registration survives.
        If ReferenceEquals(_activeInstance, Me) Then _activeInstance = Nothing
        FormTextBox.RefreshBackdropMouseCallbackListening()
        If GB IsNot Nothing Then GB.DetachTextBoxForm()
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        ' Mirrors the raw text into the owner on every edit.
        If GB IsNot Nothing Then GB.ValueString = TextBox1.Text
    End Sub

End Class
