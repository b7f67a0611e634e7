Imports System.Reflection
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Rhino.Display
Imports Rhino.Geometry

''' <summary>
''' One 10 x 10 x 4 mesh box; its clipping box spans -0.01..10.01 in X and Y. In the 20 px/unit top
''' view the +X face handle sits at client (500, 300) and the top corner (max X, max Y) at (500, 200).
''' The box frame sits at its centre (5, 5, 2), so the +X face stands at 5.01 in the frame.
''' </summary>
Public Class ClippingBoxViewportTests

    Private ReadOnly _host As New HostScene()
    Private ReadOnly _comp As ClippingBoxComp
    ''' <summary>
    ''' Client position of the +X face handle, shared by the drag, click and hover tests.
    ''' </summary>
    Private ReadOnly _faceHandle As New Drawing.Point(500, 300)

    Public Sub New()
        _comp = _host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)})
        ' Handles take the mouse only on a selected component while LockUnselected is on, so the
        ' fixture selects it.
        _comp.Attributes.Selected = True
    End Sub

    ''' <summary>
    ''' Read from the output on each access, so it always reflects the latest solve.
    ''' </summary>
    Private ReadOnly Property Box As BoundingBox
        Get
            Return HostScene.Boxes(_comp)(0)
        End Get
    End Property

    <Fact>
    Public Sub DraggingAFaceMovesItWithOneUndoRecord()
        Dim undoBefore = _host.Doc.UndoServer.UndoCount
        ' Press, move and release; however many moves the drag sends, it must leave one undo
        ' record while only the +X bound changes.
        _host.Drag(_faceHandle, 40, 0)

        Assert.Equal(12.0, Box.Max.X, 6)
        Assert.Equal(-0.01, Box.Min.X, 9)
        Assert.Equal(undoBefore + 1, _host.Doc.UndoServer.UndoCount)
        Assert.Equal("Resize clipping box", _host.Doc.UndoServer.UndoNames.Last())
        ' Undo reports success and puts the face back at its inflated bound.
        Assert.True(_host.Doc.UndoServer.Undo())
        Assert.Equal(10.01, Box.Max.X, 9)
    End Sub

    <Fact>
    Public Sub DraggingACornerMovesItWithinTheFacingFace()
        Dim undoBefore = _host.Doc.UndoServer.UndoCount
        ' Screen y grows downward, so -40 px moves toward +Y; in this top view the corner slides
        ' within the top face, so Z stays at 4.01.
        _host.Drag(New Drawing.Point(500, 200), 40, -40)

        Assert.Equal(12.0, Box.Max.X, 6)
        Assert.Equal(12.0, Box.Max.Y, 6)
        Assert.Equal(4.01, Box.Max.Z, 9)
        Assert.Equal(-0.01, Box.Min.X, 9)
        Assert.Equal(undoBefore + 1, _host.Doc.UndoServer.UndoCount)
    End Sub

    <Fact>
    Public Sub DraggingAFacePastTheOppositeOneKeepsTheMinimumThickness()
        ' The drag would carry the +X face far past the -X face; it stops at min + 0.000001 and
        ' adds no slot.
        _host.Drag(_faceHandle, -400, 0)

        Assert.Equal(-0.01, Box.Min.X, 9)
        Assert.Equal(0.000001, Box.Max.X - Box.Min.X, 9)
        Assert.Single(_comp.Slots)
    End Sub

    <Fact>
    Public Sub ClickWithoutMovingOpensTheFaceEditorWithTheFaceValue()
        ' Down and up at the same point count as a click, not a drag.
        _host.View.SendMouseDown(MouseButtons.Left, _faceHandle)
        _host.View.SendMouseUp(MouseButtons.Left, _faceHandle)

        Dim editor = _comp.FaceTextBox
        Assert.NotNull(editor)
        Assert.True(editor.Visible)
        Assert.Equal("5.01", editor.TextBox1.Text)
        ' Dismissing also clears the component's reference to the editor.
        editor.DismissWithoutCommit()
        Assert.Null(_comp.FaceTextBox)
    End Sub

    <Theory>
    <InlineData("2", Keys.Enter, 7.0)>
    <InlineData("2", Keys.Escape, 10.01)>
    <InlineData("seven", Keys.Enter, 10.01)>
    Public Sub TheFaceEditorCommitsOnlyANumberOnEnter(text As String, key As Keys, expectedMaxX As Double)
        ' Face (0, 1) is the +X face, as in the CommitFaceValue call of the options tests; Enter
        ' with "2" gives 5 + 2 = 7 in world X, while Escape or a non-number leaves 10.01.
        _comp.OpenFaceValueEditor(0, 1, New Drawing.Point(100, 100))
        Dim editor = _comp.FaceTextBox
        editor.TextBox1.Text = text
        PressKey(editor.TextBox1, key)

        Assert.Null(_comp.FaceTextBox)
        ' A closed editor may be disposed or only hidden; either is accepted.
        Assert.True(editor.IsDisposed OrElse Not editor.Visible)
        Assert.Equal(expectedMaxX, Box.Max.X, 9)
    End Sub

    <Fact>
    Public Sub AClickOutsideDismissesTheFaceEditor()
        _comp.OpenFaceValueEditor(0, 1, New Drawing.Point(100, 100))
        Dim editor = _comp.FaceTextBox
        ' Outside clicks count only after the opening gesture's grace period.
        HostScene.Pump(1000)
        ' True means the click was taken and not passed on to the view.
        Assert.True(_host.View.SendMouseDown(MouseButtons.Left, New Drawing.Point(50, 50)))
        ' Pumping messages lets the dismissal run; it must not commit the value.
        HostScene.Pump(100)

        Assert.Null(_comp.FaceTextBox)
        Assert.False(editor.Visible)
        Assert.Equal(10.01, Box.Max.X, 9)
    End Sub

    <Fact>
    Public Sub HandlesTakeTheMouseOnlyWhenSelectedUnlessLockUnselectedIsOff()
        _comp.Attributes.Selected = False
        ' False: an unselected component leaves the mouse to the view while LockUnselected is on.
        Assert.False(_host.View.SendMouseDown(MouseButtons.Left, _faceHandle))
        _host.View.SendMouseUp(MouseButtons.Left, _faceHandle)

        HostScene.ClickMenu(_comp, "Lock unselected")
        Assert.True(_host.View.SendMouseDown(MouseButtons.Left, _faceHandle))
        _host.View.SendMouseUp(MouseButtons.Left, _faceHandle)
        ' That click opened the face editor, which is closed so it does not carry into the locked
        ' check.
        _comp.FaceTextBox.DismissWithoutCommit()

        ' A locked component never takes the mouse, whatever the options.
        _comp.Locked = True
        Assert.False(_host.View.SendMouseDown(MouseButtons.Left, _faceHandle))
    End Sub

    <Fact>
    Public Sub HoveringAFaceHandleDrawsItBolder()
        _host.View.SendMouseMove(MouseButtons.None, _faceHandle)
        ' Face handle 1 is the +X face; no corner is hovered at the same time.
        Assert.Equal(1, _comp.HoverFace)
        Assert.Equal(-1, _comp.HoverCorner)

        Dim polygons = Redraw().Where(Function(r) r.Kind = "Polygon").ToList()
        ' Of the six face handle polygons, only the hovered one gets the hover fill.
        Assert.Single(polygons, Function(r) r.Colour = ClippingBoxComp.HandleHoverFill)
        Assert.Equal(5, polygons.Where(Function(r) r.Colour = ClippingBoxComp.HandleFill).Count())
        Assert.Equal(3, _host.View.LastPipeline.Records.Where(Function(r) r.Kind = "Line" AndAlso r.Thickness = 2).Count())

        _host.View.SendMouseMove(MouseButtons.None, New Drawing.Point(50, 50))
        Assert.Equal(-1, _comp.HoverFace)
    End Sub

    <Fact>
    Public Sub ClippedPreviewDrawsOnlyWhilePreviewedAndUnlocked()
        ' Six clipping planes, one per box face.
        Assert.Contains(Redraw(), Function(r) r.Kind = "MeshShaded" AndAlso r.ClippingPlanes = 6)

        _comp.Locked = True
        Assert.Empty(Redraw())
        _comp.Locked = False
        Assert.Contains(Redraw(), Function(r) r.Kind = "MeshShaded")

        ' Hiding needs ExpirePreview before the view drops the preview.
        _comp.Hidden = True
        _comp.ExpirePreview(True)
        Assert.Empty(Redraw())
    End Sub

    <Fact>
    Public Sub BoxUiDrawsOnlyWhileItsDocumentIsOnTheActiveCanvas()
        Dim records = Redraw()
        ' Twelve patterned lines for the box edges and six polygons for the face handles.
        Assert.Equal(12, records.Where(Function(r) r.Kind = "PatternedLine").Count())
        Assert.Equal(6, records.Where(Function(r) r.Kind = "Polygon").Count())

        ' With another document on the active canvas the box UI stops, but the clipped mesh
        ' preview still draws.
        Instances.ActiveCanvas = New GH_Canvas() With {.Document = New GH_Document()}
        records = Redraw()
        Assert.DoesNotContain(records, Function(r) r.Kind = "PatternedLine")
        Assert.Contains(records, Function(r) r.Kind = "MeshShaded")
    End Sub

    Private Function Redraw() As List(Of DrawRecord)
        _host.View.Redraw()
        Return _host.View.LastPipeline.Records
    End Function

    Private Shared Sub PressKey(box As TextBox, key As Keys)
        ' OnKeyDown is protected on Control, so reflection is used to feed a key to the text box
        ' as if typed.
        Dim onKeyDown = GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic)
        onKeyDown.Invoke(box, New Object() {New KeyEventArgs(key)})
    End Sub

End Class
