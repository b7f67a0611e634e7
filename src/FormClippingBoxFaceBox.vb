' A floating one-line text box lets the user type a value for one face of a clipping box slot, and
' passes the text to the owning ClippingBoxComp. The shared _activeInstance tracks one open
' window; building a new one closes the previous one silently, without cancelling input on its
' component. Enter commits through CommitFaceValue. Escape, lost focus, deactivation, a left click
' on the Grasshopper canvas outside the box, or a call to ConsumeBackdropMouseDown cancel through
' CancelPendingFaceValueInput. Outside dismissal waits for both a 420 ms tick deadline and a 180
' ms timer after Shown, and _committing lets only the first exit path act.
Imports Grasshopper
Imports Grasshopper.GUI.Canvas

Public Class FormClippingBoxFaceBox
    ''' <summary>
    ''' Shared by all instances: it is set in the constructor and cleared when that window closes or
    ''' is replaced.
    ''' </summary>
    Private Shared _activeInstance As FormClippingBoxFaceBox
    Private Comp As ClippingBoxComp
    Private ReadOnly SlotIndex As Integer
    Private ReadOnly FaceIndex As Integer
    ''' <summary>
    ''' Set by whichever exit path runs first (commit, cancel or silent close); every handler checks
    ''' it, so the component gets at most one commit or cancel.
    ''' </summary>
    Private _committing As Boolean
    Private _outsideDismissReady As Boolean
    ''' <summary>
    ''' Environment.TickCount deadline before which no outside gesture may dismiss the box.
    ''' </summary>
    Private _suppressBackdropDismissUntil As Integer
    Private _hookedCanvas As GH_Canvas

    ''' <summary>
    ''' Returns True only when it has queued a dismiss, so the caller may treat the mouse-down as
    ''' used. It returns False when no visible box exists, during the arming delays, or after an
    ''' exit has begun.
    ''' </summary>
    Friend Shared Function ConsumeBackdropMouseDown() As Boolean
        Dim inst = _activeInstance
        If inst Is Nothing OrElse inst.IsDisposed OrElse Not inst.Visible Then Return False
        If inst._committing OrElse Not inst._outsideDismissReady Then Return False
        If Environment.TickCount < inst._suppressBackdropDismissUntil Then Return False
        inst.TryDismissFromOutsideRhinoGesture()
        Return True
    End Function

    Public Sub New(screenLocation As Point, owner As ClippingBoxComp, slot As Integer, face As Integer, initialText As String)
        ' This must run before _activeInstance is replaced.
        ClosePriorFloatingLeakNoCancelPending()

        Comp = owner
        SlotIndex = slot
        FaceIndex = face

        InitializeComponent()
        StartPosition = FormStartPosition.Manual

        ' Anchor near the face spine (layer + width stay inside the clip slab; left inset skips corner overlap).
        Dim desiredParentOffset As New Point(10, -24)
        ' For example, an anchor at (500, 300) gives a target of (510, 276) before clamping.
        Dim target = New Point(screenLocation.X + desiredParentOffset.X, screenLocation.Y + desiredParentOffset.Y)

        ' Keep inside the same working area that contains the requested anchor.
        Dim workingArea = Screen.GetWorkingArea(target)
        If target.X < workingArea.Left Then target.X = workingArea.Left
        If target.Y < workingArea.Top Then target.Y = workingArea.Top
        ' The right and bottom clamps use Math.Max, so a box larger than the working area still
        ' pins to the left or top. For example, with Width 200, a right edge of 1920 and X 1800, X
        ' becomes 1720.
        If target.X + Width > workingArea.Right Then target.X = Math.Max(workingArea.Left, workingArea.Right - Width)
        If target.Y + Height > workingArea.Bottom Then target.Y = Math.Max(workingArea.Top, workingArea.Bottom - Height)

        Location = target
        ' Null text gives an empty box, and SelectAll lets the first keystroke replace the shown
        ' value.
        TextBox1.Text = If(initialText, String.Empty)
        TextBox1.SelectAll()

        ' Filter + outside-dismiss sink. Ignore clicks for a window so opening gestures do not insta-close on some platforms.
        _suppressBackdropDismissUntil = Environment.TickCount + 420

        _activeInstance = Me
        ' The prior window's FormClosed ran while _activeInstance was Nothing and may have
        ' disabled listening, so it is enabled again here.
        GumballNumericBackdropMouse.Instance.EnsureEnabled()

        Dim host = Instances.DocumentEditor
        If host IsNot Nothing Then Show(host) Else Show()
        ' Focus failures are swallowed; the box stays shown either way.
        Try
            TopMost = True
            BringToFront()
            Activate()
            TextBox1.Focus()
        Catch
        End Try
    End Sub

    Private Shared Sub ClosePriorFloatingLeakNoCancelPending()
        If _activeInstance Is Nothing OrElse _activeInstance.IsDisposed Then Return
        Dim prior = _activeInstance
        _activeInstance = Nothing
        prior.SilentCloseLeakWithoutCancelPending()
    End Sub

    ''' <summary>
    ''' Tells the component to forget the box and then drops Comp before Close, so FormClosed does
    ''' not notify it again.
    ''' </summary>
    Private Sub SilentCloseLeakWithoutCancelPending()
        If _committing Then Return
        _committing = True
        DetachGrasshopperCanvasDismissHookInternal()
        If Comp IsNot Nothing Then Comp.ForgetFloatingFaceTextBox()
        Comp = Nothing
        Try
            Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The dismiss is deferred with BeginInvoke so it runs after the current mouse event. The
    ''' queued lambda checks again because another exit path may have run in between.
    ''' </summary>
    Private Sub TryDismissFromOutsideRhinoGesture()
        If _committing OrElse Not _outsideDismissReady OrElse Environment.TickCount < _suppressBackdropDismissUntil OrElse Not Visible Then Return
        BeginInvoke(
            New Action(
                Sub()
                    If _committing OrElse Not Visible Then Return
                    DismissWithoutCommit()
                End Sub
            )
        )
    End Sub

    Private Sub Canvas_MouseDownDismissHook(sender As Object, e As MouseEventArgs)
        If _committing OrElse Not _outsideDismissReady OrElse Environment.TickCount < _suppressBackdropDismissUntil Then Return
        If e.Button <> MouseButtons.Left Then Return
        Dim canvas = TryCast(sender, GH_Canvas)
        If canvas Is Nothing Then Return
        ' e.Location is relative to the canvas, so it is converted before the test against this
        ' form's screen Bounds.
        Dim gp = canvas.PointToScreen(e.Location)
        If Bounds.Contains(gp) Then Return
        TryDismissFromOutsideRhinoGesture()
    End Sub

    ''' <summary>
    ''' Prefers the active canvas, otherwise searches the editor's controls depth-first. Nothing
    ''' means canvas clicks are simply not hooked.
    ''' </summary>
    Private Shared Function TryResolveGrasshopperCanvas() As GH_Canvas
        Dim c = Instances.ActiveCanvas
        If c IsNot Nothing Then Return c
        Dim de As Control = Instances.DocumentEditor
        If de Is Nothing Then Return Nothing
        Return FindDescendantCanvas(de)
    End Function

    Private Shared Function FindDescendantCanvas(root As Control) As GH_Canvas
        Dim gc As GH_Canvas = TryCast(root, GH_Canvas)
        If gc IsNot Nothing Then Return gc
        For Each child As Control In root.Controls
            Dim hit = FindDescendantCanvas(child)
            If hit IsNot Nothing Then Return hit
        Next
        Return Nothing
    End Function

    Private Sub AttachGrasshopperCanvasDismissHookInternal()
        ' Detaching first keeps at most one subscription.
        DetachGrasshopperCanvasDismissHookInternal()
        Dim c = TryResolveGrasshopperCanvas()
        If c Is Nothing Then Return
        _hookedCanvas = c
        AddHandler _hookedCanvas.MouseDown, AddressOf Canvas_MouseDownDismissHook
    End Sub

    Private Sub DetachGrasshopperCanvasDismissHookInternal()
        If _hookedCanvas Is Nothing Then Return
        ' Unhooks from the stored canvas rather than resolving it again, since the active canvas
        ' may have changed since it was attached.
        RemoveHandler _hookedCanvas.MouseDown, AddressOf Canvas_MouseDownDismissHook
        _hookedCanvas = Nothing
    End Sub

    Private Shared Sub RefreshBackdropMouseCallbackListening()
        If _activeInstance Is Nothing OrElse _activeInstance.IsDisposed Then
            GumballNumericBackdropMouse.Instance.Enabled = False
            Return
        End If
        GumballNumericBackdropMouse.Instance.Enabled = True
    End Sub

    ''' <summary>
    ''' Unlike the silent close, this asks the component to cancel its pending face input.
    ''' </summary>
    Friend Sub DismissWithoutCommit()
        If _committing Then Return
        _committing = True
        DetachGrasshopperCanvasDismissHookInternal()
        If Comp IsNot Nothing Then Comp.CancelPendingFaceValueInput()
        Close()
    End Sub

    Private Sub FormClippingBoxFaceBox_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        TextBox1.Focus()
        GumballNumericBackdropMouse.Instance.EnsureEnabled()
        AttachGrasshopperCanvasDismissHookInternal()

        ' Tick makes this the WinForms timer, so it fires on the UI thread; it disposes itself on
        ' the first tick, so it fires once.
        Dim delay As New Timer With {.Interval = 180}
        AddHandler delay.Tick,
            Sub()
                delay.Stop()
                delay.Dispose()
                _outsideDismissReady = True
            End Sub
        delay.Start()
    End Sub

    Private Sub TextBox1_LostFocus(sender As Object, e As EventArgs) Handles TextBox1.LostFocus
        If Not _outsideDismissReady OrElse _committing Then Return
        BeginInvoke(
            CType(Sub()
                      ' Deferred so the check runs after focus settles, and the 420 ms deadline is
                      ' checked again here.
                      If _committing OrElse Not Visible OrElse Environment.TickCount < _suppressBackdropDismissUntil Then Return

                      DismissWithoutCommit()
                  End Sub, Action)
        )
    End Sub

    Private Sub FormClippingBoxFaceBox_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        If Not _outsideDismissReady OrElse _committing OrElse Environment.TickCount < _suppressBackdropDismissUntil Then Return
        DismissWithoutCommit()
    End Sub

    Private Sub TryCommitEntry()
        If _committing OrElse Comp Is Nothing OrElse TextBox1 Is Nothing Then Return
        _committing = True
        DetachGrasshopperCanvasDismissHookInternal()
        Try
            Comp.CommitFaceValue(SlotIndex, FaceIndex, TextBox1.Text)
        Finally
            ' Close sits in Finally so the box closes even if CommitFaceValue throws; the
            ' exception still propagates.
            Close()
        End Try
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' SuppressKeyPress keeps the key from also reaching KeyPress; a second TryCommitEntry
            ' would be blocked by _committing anyway.
            e.SuppressKeyPress = True
            DismissWithoutCommit()
        ElseIf e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TryCommitEntry()
        End If
    End Sub

    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Catches carriage return or line feed arriving as characters, for example when KeyDown
        ' did not see Enter.
        If e.KeyChar = Chr(13) OrElse e.KeyChar = Chr(10) Then
            e.Handled = True
            TryCommitEntry()
        End If
    End Sub

    Private Sub FormClippingBoxFaceBox_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Detaching here also covers closes that bypass the exit methods.
        DetachGrasshopperCanvasDismissHookInternal()
    End Sub

    Private Sub FormClippingBoxFaceBox_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the shared slot only if it still points to this form, so a replacement registered
        ' meanwhile is kept.
        If ReferenceEquals(_activeInstance, Me) Then _activeInstance = Nothing
        RefreshBackdropMouseCallbackListening()
        ' After a silent close Comp is Nothing, so the component is not told to forget twice.
        If Comp IsNot Nothing Then Comp.ForgetFloatingFaceTextBox()
    End Sub

End Class
