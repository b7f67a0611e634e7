' Lets pointer activity in Rhino viewports drive the owning component's slots. Two sources feed
' one routine, PollInteraction. The callback's own mouse events cache the latest viewport pick. A
' 16 ms WinForms timer, switched by SetHoverPollActive, samples the cursor through ViewportCursor.
' PollInteraction maps the cursor to a slot index, debounces brief misses, updates the hover
' highlight and turns left-button edges into toggles or press/release calls. One-shot activation
' and re-arming of the callback are deferred to RhinoApp.Idle. Turning polling off clears every
' armed, hovered and cached value.
Imports Rhino
Imports Rhino.UI
Imports Rhino.Geometry
Imports Rhino.Display
Imports System.Windows.Forms
Imports System.ComponentModel

Imports Grasshopper
Imports Grasshopper.GUI.Canvas

Public Class ButtonToggleMouse
    Inherits MouseCallback

    Private ReadOnly Comp As ButtonToggleComp

    Private _hoverTimer As System.Windows.Forms.Timer
    Private _hoverPollActive As Boolean
    Private _hookedCanvas As GH_Canvas
    ''' <summary>
    ''' Set while OnIdleRearmMouse is attached to RhinoApp.Idle, so repeated requests before idle
    ''' add only one handler.
    ''' </summary>
    Private _rearmIdleHooked As Boolean = False
    ''' <summary>Fallback press/release state for linked/local view updates.</summary>
    Private _pollLeftDown As Boolean = False
    ''' <summary>
    ''' Slot captured at the left-button press edge, or -1 when nothing is armed; while it is set,
    ''' polling leaves the hover highlight alone.
    ''' </summary>
    Private _pollArmedHit As Integer = -1
    Private _stableHover As Integer = -1
    ''' <summary>
    ''' Consecutive polls that found no slot while a stable hover existed; compared against
    ''' LeaveConfirmPolls.
    ''' </summary>
    Private _leaveMissStreak As Integer = 0
    Private Const LeaveConfirmPolls As Integer = 3
    ''' <summary>Deferred actions that must not run from canvas hover paint/mouse events (re-entrancy).</summary>
    Private _pendingHoverActivate As Integer = -1
    Private _hoverActivateIdleHooked As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard: a poll started while another is still running returns at once.
    ''' </summary>
    Private _polling As Boolean = False

    ''' <summary>
    ''' Cache of the last viewport pick: view, viewport, client point, and the tick when a mouse
    ''' event last wrote it.
    ''' </summary>
    Private _rhinoPickView As RhinoView
    Private _rhinoPickVp As RhinoViewport
    Private _rhinoPickClient As System.Drawing.Point
    Private _rhinoPickValid As Boolean = False
    Private _localRhinoPickTick As Integer = 0
    ''' <summary>
    ''' A cached pick younger than this many milliseconds overrides screen-cursor mapping during
    ''' polling.
    ''' </summary>
    Private Const LocalRhinoPickRecentMs As Integer = 400

    Public Sub New(ByVal owner As ButtonToggleComp)
        Comp = owner
    End Sub

    Friend Sub SetHoverPollActive(ByVal active As Boolean)
        ' Turning polling on only works while the callback is enabled; otherwise the request falls
        ' into the teardown branch.
        If active AndAlso Me.Enabled Then
            Dim wasActive = _hoverPollActive
            _hoverPollActive = True
            EnsureHoverTimer()
            _hoverTimer.Enabled = True
            ' Only the off-to-on transition hooks the canvas, resets the miss streak and polls at
            ' once, so hover reflects the cursor without waiting one timer tick.
            If Not wasActive Then
                AttachGhCanvasHoverHook()
                _leaveMissStreak = 0
                PollInteraction()
            End If
        Else
            _hoverPollActive = False
            If _hoverTimer IsNot Nothing Then _hoverTimer.Enabled = False
            DetachGhCanvasHoverHook()
            ' Teardown releases any armed press and any hover-held button before clearing the
            ' indices they need.
            CancelArmedPress()
            ReleaseHoverHeldButton(_stableHover)
            _pollLeftDown = False
            _stableHover = -1
            _leaveMissStreak = 0
            _pendingHoverActivate = -1
            ClearRhinoPickCache()
            If Comp IsNot Nothing Then Comp.SetHoverIndex(-1)
        End If
    End Sub

    ''' <summary>Main-thread deferred activate (avoids GH canvas Paint re-entrancy during hover transitions).</summary>
    Friend Sub QueueHoverActivate(ByVal index As Integer)
        ' A negative index is ignored. Only the last index queued before idle runs gets activated,
        ' and only one Idle handler is attached at a time.
        If index < 0 Then
            Return
        End If
        _pendingHoverActivate = index
        If _hoverActivateIdleHooked Then
            Return
        End If
        _hoverActivateIdleHooked = True
        AddHandler RhinoApp.Idle, AddressOf OnIdleHoverActivate
    End Sub

    Private Sub OnIdleHoverActivate(sender As Object, e As EventArgs)
        ' The handler detaches itself first, so each queue request yields at most one activation;
        ' exceptions from the activation are swallowed.
        RemoveHandler RhinoApp.Idle, AddressOf OnIdleHoverActivate
        _hoverActivateIdleHooked = False
        Dim index = _pendingHoverActivate
        _pendingHoverActivate = -1
        Try
            If Comp IsNot Nothing AndAlso index >= 0 Then
                Comp.ActivateSlotOnce(index)
            End If
        Catch
        End Try
    End Sub

    Private Sub ReleaseHoverHeldButton(ByVal index As Integer)
        ' Only slots in mode 1 with hover-clicking enabled are held down by hovering, so only
        ' those need a release here.
        If Comp Is Nothing OrElse index < 0 OrElse Not Comp.ClickWhenHovered OrElse Comp.ModeForIndex(index) <> 1 Then Return
        Try
            Comp.SetButtonPressed(index, False)
        Catch
        End Try
    End Sub

    Private Sub ClearRhinoPickCache()
        _rhinoPickValid = False
        _rhinoPickView = Nothing
        _rhinoPickVp = Nothing
        _localRhinoPickTick = 0
    End Sub

    Private Sub RememberRhinoPick(e As MouseCallbackEventArgs)
        If e Is Nothing OrElse e.View Is Nothing Then Return
        Dim vp = e.View.ActiveViewport
        If vp Is Nothing Then Return
        _rhinoPickView = e.View
        _rhinoPickVp = vp
        _rhinoPickClient = e.ViewportPoint
        _rhinoPickValid = True
        ' Stamping the time marks this pick as recent for HasLocalRecentRhinoPick; the pick is
        ' also forwarded to ViewportCursor.
        _localRhinoPickTick = Environment.TickCount
        ViewportCursor.NotifyRhinoClientPick(e.View, e.ViewportPoint)
    End Sub

    Private Function HasLocalRecentRhinoPick() As Boolean
        ' A tick of 0 counts as no pick. A negative age, which happens when TickCount wraps,
        ' counts as stale. Example: a pick at 1000 and now 1300 gives age 300, under 400, so it
        ' counts as recent.
        If Not _rhinoPickValid OrElse _localRhinoPickTick = 0 Then Return False
        Dim age = Environment.TickCount - _localRhinoPickTick
        Return age >= 0 AndAlso age < LocalRhinoPickRecentMs
    End Function

    Private Sub EnsureHoverTimer()
        If _hoverTimer IsNot Nothing Then Return
        ' Created once and reused; 16 ms gives roughly sixty polls per second while enabled.
        _hoverTimer = New System.Windows.Forms.Timer() With {.Interval = 16}
        AddHandler _hoverTimer.Tick, AddressOf OnHoverPollTick
    End Sub

    Private Sub OnHoverPollTick(ByVal sender As Object, ByVal e As EventArgs)
        PollInteraction()
    End Sub

    Private Sub AttachGhCanvasHoverHook()
        ' Detaching first keeps repeated attaches from stacking MouseMove handlers.
        DetachGhCanvasHoverHook()
        Dim canvas = TryResolveGrasshopperCanvas()
        If canvas Is Nothing Then Return
        _hookedCanvas = canvas
        AddHandler _hookedCanvas.MouseMove, AddressOf GhCanvas_MouseMoveHover
    End Sub

    Private Sub DetachGhCanvasHoverHook()
        If _hookedCanvas Is Nothing Then Return
        RemoveHandler _hookedCanvas.MouseMove, AddressOf GhCanvas_MouseMoveHover
        _hookedCanvas = Nothing
    End Sub

    ''' <summary>
    ''' Movement over the Grasshopper canvas means the cursor has left the viewports. Drop the
    ''' cached pick, release any hover-held button and clear the highlight.
    ''' </summary>
    Private Sub GhCanvas_MouseMoveHover(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ClearRhinoPickCache()
        If Comp Is Nothing Then Return
        ReleaseHoverHeldButton(_stableHover)
        _stableHover = -1
        Comp.SetHoverIndex(-1)
    End Sub

    ''' <summary>
    ''' Prefers the active canvas, then searches the document editor's control tree depth-first for
    ''' the first GH_Canvas.
    ''' </summary>
    Private Shared Function TryResolveGrasshopperCanvas() As GH_Canvas
        Dim active = Instances.ActiveCanvas
        If active IsNot Nothing Then Return active
        Dim editor As System.Windows.Forms.Control = Instances.DocumentEditor
        If editor Is Nothing Then Return Nothing
        Return FindDescendantCanvas(editor)
    End Function

    Private Shared Function FindDescendantCanvas(ByVal root As System.Windows.Forms.Control) As GH_Canvas
        Dim c = TryCast(root, GH_Canvas)
        If c IsNot Nothing Then Return c
        For Each child As System.Windows.Forms.Control In root.Controls
            Dim found = FindDescendantCanvas(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Function ResolveHitAtViewport(ByVal vp As RhinoViewport,
                                          ByVal viewportPoint As System.Drawing.Point) As Integer
        Return Comp.PickSlotIndexAtViewport(vp, viewportPoint)
    End Function

    Private Function ResolveCurrentHoverHit() As Integer
        If Comp Is Nothing Then Return -1
        ' A cursor over Grasshopper UI never hits a viewport slot, and the stale pick cache is
        ' dropped.
        If ViewportCursor.IsCursorOverGrasshopperUi() Then
            ClearRhinoPickCache()
            Return -1
        End If

        If HasLocalRecentRhinoPick() Then
            Return ResolveHitAtViewport(_rhinoPickVp, _rhinoPickClient)
        End If

        ' Uses the component's own Rhino document when it has one, otherwise the active document.
        Dim doc = Comp.OnPingDocument()
        Dim rdoc = If(doc IsNot Nothing, doc.RhinoDocument, Nothing)
        If rdoc Is Nothing Then rdoc = RhinoDoc.ActiveDoc
        If rdoc Is Nothing Then Return -1

        Dim view As RhinoView = Nothing
        Dim clientPt As System.Drawing.Point
        Dim vp As RhinoViewport = Nothing

        If ViewportCursor.TryMapToView(rdoc, view, clientPt, vp) Then
            ' A successful screen mapping refreshes the cache but not its timestamp, so it never
            ' counts as a recent local pick.
            _rhinoPickView = view
            _rhinoPickVp = vp
            _rhinoPickClient = clientPt
            _rhinoPickValid = True
            Return ResolveHitAtViewport(vp, clientPt)
        End If

        ClearRhinoPickCache()
        Return -1
    End Function

    ''' <summary>
    ''' Debounces leaving a slot. Example: stable hover 2 and raw hits -1, -1, -1 return 2, 2 and
    ''' then -1 on the third miss. Any real hit resets the streak and is returned unchanged.
    ''' </summary>
    Private Function StabilizeHoverHit(ByVal rawHit As Integer) As Integer
        If rawHit >= 0 Then
            _leaveMissStreak = 0
            Return rawHit
        End If
        If _stableHover < 0 Then
            _leaveMissStreak = 0
            Return -1
        End If
        _leaveMissStreak += 1
        If _leaveMissStreak >= LeaveConfirmPolls Then
            _leaveMissStreak = 0
            Return -1
        End If
        Return _stableHover
    End Function

    Friend Sub PollInteraction(Optional ByVal useRhinoViewportPoint As Boolean = False)
        If Not _hoverPollActive OrElse Comp Is Nothing Then Return
        If _polling Then Return
        _polling = True
        Try
            Dim rawHit As Integer
            ' Calls from the callback's mouse events use the cached pick regardless of its age,
            ' because that event just refreshed it.
            If useRhinoViewportPoint AndAlso _rhinoPickValid AndAlso _rhinoPickVp IsNot Nothing Then
                rawHit = ResolveHitAtViewport(_rhinoPickVp, _rhinoPickClient)
            ElseIf HasLocalRecentRhinoPick() Then
                rawHit = ResolveHitAtViewport(_rhinoPickVp, _rhinoPickClient)
            Else
                rawHit = ResolveCurrentHoverHit()
            End If
            Dim hit As Integer = StabilizeHoverHit(rawHit)

            ' While a press is armed, the highlight stays on the armed slot rather than following
            ' the cursor.
            If _pollArmedHit < 0 Then
                Comp.SetHoverIndex(hit)
            End If

            ' In hover-click mode, entering a new slot first releases the previous hover-held
            ' slot. A mode 0 slot is then scheduled for one activation, and any other mode is
            ' pressed until hover leaves.
            If Comp.ClickWhenHovered AndAlso hit <> _stableHover Then
                Dim priorHover = _stableHover
                _stableHover = hit
                ReleaseHoverHeldButton(priorHover)
                If hit >= 0 AndAlso Comp.IsSlotActiveForViewport(hit) Then
                    If Comp.ModeForIndex(hit) = 0 Then
                        Comp.ScheduleActivateSlotOnce(hit)
                    Else
                        Comp.SetButtonPressed(hit, True)
                    End If
                End If
            Else
                _stableHover = hit
            End If

            ' Reads the global button state, so press and release are detected as edges between
            ' successive polls, not from events.
            Dim leftDown As Boolean = (System.Windows.Forms.Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) = System.Windows.Forms.MouseButtons.Left

            ' Press edge: arm only when over a slot active for this viewport; mode 1 slots show as
            ' pressed right away.
            If leftDown AndAlso Not _pollLeftDown Then
                If hit >= 0 AndAlso Comp.IsSlotActiveForViewport(hit) Then
                    _pollArmedHit = hit
                    Comp.SetHoverIndex(hit)
                    If Comp.ModeForIndex(hit) = 1 Then
                        Comp.SetButtonPressed(hit, True)
                    End If
                End If
            ElseIf Not leftDown AndAlso _pollLeftDown Then
                Dim armedHit = _pollArmedHit
                _pollArmedHit = -1
                If armedHit >= 0 AndAlso armedHit < Comp.Slots.Count Then
                    If Comp.ModeForIndex(armedHit) = 0 Then
                        Comp.ToggleSlot(armedHit)
                    ElseIf Comp.ModeForIndex(armedHit) = 1 Then
                        Comp.SetButtonPressed(armedHit, False)
                    End If
                End If
                ScheduleRearmMouseCallback()
            End If

            ' Remembering the button state makes each press and release fire once, not on every
            ' poll while held.
            _pollLeftDown = leftDown
        Catch
        Finally
            ' Exceptions are swallowed, and the re-entrancy flag is always cleared, even after a
            ' failure.
            _polling = False
        End Try
    End Sub

    Private Sub CancelArmedPress()
        If _pollArmedHit < 0 OrElse Comp Is Nothing Then
            _pollArmedHit = -1
            Return
        End If
        Dim armed = _pollArmedHit
        _pollArmedHit = -1
        If Comp.ModeForIndex(armed) = 1 Then
            Comp.SetButtonPressed(armed, False)
        End If
    End Sub

    ''' <summary>Defer the MouseCallback toggle reset until Rhino is idle.</summary>
    Private Sub ScheduleRearmMouseCallback()
        If _rearmIdleHooked Then Return
        _rearmIdleHooked = True
        AddHandler RhinoApp.Idle, AddressOf OnIdleRearmMouse
    End Sub

    Private Sub OnIdleRearmMouse(sender As Object, e As EventArgs)
        RemoveHandler RhinoApp.Idle, AddressOf OnIdleRearmMouse
        _rearmIdleHooked = False
        Try
            ' Disables the callback, then lets Comp.SyncMouse settle its enabled state; without a
            ' component it is re-enabled directly.
            Me.Enabled = False
            If Comp IsNot Nothing Then
                Comp.SyncMouse()
            Else
                Me.Enabled = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Handle viewport point clicks (RhinoObjects in ZUI may not be project-able).</summary>
    Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
        RememberRhinoPick(e)
        ' Only a left click that lands on a slot is cancelled, so other clicks still reach Rhino.
        If Comp Is Nothing OrElse e.Button <> MouseButton.Left OrElse e.View Is Nothing Then Return
        Dim vp = e.View.ActiveViewport
        If vp Is Nothing Then Return
        If ResolveHitAtViewport(vp, e.ViewportPoint) < 0 Then Return
        e.Cancel = True
        ScheduleRearmMouseCallback()
        If _hoverPollActive Then PollInteraction(useRhinoViewportPoint:=True)
    End Sub

    ''' <summary>Hover glow with a fresh viewport ray while ZUI bulk buttons are active.</summary>
    Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        MyBase.OnMouseMove(e)
        RememberRhinoPick(e)
        If _hoverPollActive Then PollInteraction(useRhinoViewportPoint:=True)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        MyBase.OnMouseUp(e)
        RememberRhinoPick(e)
        If _hoverPollActive Then PollInteraction(useRhinoViewportPoint:=True)
        ' Every mouse-up schedules a re-arm, whether or not a slot was hit.
        ScheduleRearmMouseCallback()
    End Sub

End Class
