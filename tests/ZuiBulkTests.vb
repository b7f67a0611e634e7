Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters

''' <summary>Hide unused / Show more parameters, from the right-click menu and the canvas buttons.</summary>
Public Class ZuiBulkTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own host scene.
    ''' </summary>
    Private ReadOnly _host As New HostScene()

    ''' <summary>
    ''' The output-side counterpart of HostScene.InputNicks.
    ''' </summary>
    Private Shared Function OutputNicks(comp As GH_Component) As String
        Return String.Join(",", comp.Params.Output.Select(Function(p) p.NickName))
    End Function

    <Fact>
    Public Sub MenuHidesOnlyUnwiredOptionalsAndShowsThemBackInCanonicalOrder()
        Dim clip = _host.ClippingBox({HostScene.MeshBox(0, 0, 0, 1, 1, 1)})
        HostScene.ClickMenu(clip, "Show more parameters")
        ' Showing more puts the optional inputs in canonical order: G,Pl,A,Cs,Sc,Fs.
        Assert.Equal("G,Pl,A,Cs,Sc,Fs", HostScene.InputNicks(clip))
        Dim scheme As New ColourSchemeComp()
        _host.Doc.AddObject(scheme, False)
        HostScene.Input(clip, "Cs").AddSource(scheme.Params.Output(0))
        Dim toggle As New Param_Boolean()
        _host.Doc.AddObject(toggle, False)
        HostScene.Input(clip, "Sc").AddSource(toggle)
        Dim boxUser As New Param_Box()
        _host.Doc.AddObject(boxUser, False)
        boxUser.AddSource(HostScene.Output(clip, "B"))

        ' Cs, Sc and output B are wired above and G is fed by the helper. Hiding must keep these
        ' and drop only Pl, A, Fs and output P.
        HostScene.ClickMenu(clip, "Hide unused parameters")
        Assert.Equal("G,Cs,Sc", HostScene.InputNicks(clip))
        Assert.Equal("B", OutputNicks(clip))
        ' Once nothing unwired is left, the hide item is disabled.
        Assert.False(HostScene.MenuItem(clip, "Hide unused parameters").Enabled)

        HostScene.ClickMenu(clip, "Show more parameters")
        Assert.Equal("G,Pl,A,Cs,Sc,Fs", HostScene.InputNicks(clip))
        Assert.Equal("B,P", OutputNicks(clip))
        Assert.False(HostScene.MenuItem(clip, "Show more parameters").Enabled)
        ' Showing again restores the canonical order around the kept inputs. The existing Cs wire
        ' stays on the same source.
        Assert.Same(scheme.Params.Output(0), HostScene.Input(clip, "Cs").Sources.Single())
    End Sub

    <Fact>
    Public Sub ColourSchemeMenuKeepsItsBaseInputs()
        Dim clip = _host.ClippingBox({HostScene.MeshBox(0, 0, 0, 1, 1, 1)})
        HostScene.ClickMenu(clip, "Show more parameters")
        Dim scheme As New ColourSchemeComp()
        _host.Doc.AddObject(scheme, False)
        HostScene.Input(clip, "Cs").AddSource(scheme.Params.Output(0))
        ' Solving makes the scheme adapt its inputs to the Clipping Box. That list is kept for
        ' comparison.
        _host.Doc.NewSolution(True)
        Dim adapted = HostScene.InputNicks(scheme)

        HostScene.ClickMenu(scheme, "Hide unused parameters")
        ' Hiding keeps the base inputs P, Ot and Sp even though they are unwired.
        Assert.Equal("P,Ot,Sp", HostScene.InputNicks(scheme))
        HostScene.ClickMenu(scheme, "Show more parameters")
        Assert.Equal(adapted, HostScene.InputNicks(scheme))
    End Sub

    <Fact>
    Public Sub CanvasButtonsHideAndShowWhenZoomedInAndUnlocked()
        Dim clip = _host.ClippingBox({HostScene.MeshBox(0, 0, 0, 1, 1, 1)})
        Dim canvas = Instances.ActiveCanvas
        Dim attributes = DirectCast(clip.Attributes, ClippingBoxCompAtt)

        canvas.Viewport.Zoom = 1.0F
        Assert.False(ClickButton(canvas, attributes, atTop:=False))
        ' At zoom 1 the click is not handled and the inputs do not change.
        Assert.Equal("G", HostScene.InputNicks(clip))

        canvas.Viewport.Zoom = 2.0F
        Assert.True(ClickButton(canvas, attributes, atTop:=False))
        Assert.Equal("G,Pl,A,Cs,Sc,Fs", HostScene.InputNicks(clip))
        Assert.True(ClickButton(canvas, attributes, atTop:=True))
        ' Nothing consumes B or P here, so hiding also removes every output.
        Assert.Equal("G", HostScene.InputNicks(clip))
        Assert.Equal("", OutputNicks(clip))

        clip.Locked = True
        ' A locked component ignores the button.
        Assert.False(ClickButton(canvas, attributes, atTop:=False))
    End Sub

    ''' <summary>Draws the component, then clicks its top (hide) or bottom (show) button.</summary>
    Private Shared Function ClickButton(canvas As GH_Canvas, attributes As GH_ComponentAttributes, atTop As Boolean) As Boolean
        ' Draws the Wires channel into a throwaway bitmap; only the effects of drawing matter.
        Using bitmap As New Bitmap(200, 200), graphics = Drawing.Graphics.FromImage(bitmap)
            attributes.RenderToCanvas(canvas, graphics, GH_CanvasChannel.Wires)
        End Using
        Dim bounds = attributes.Bounds
        ' The click lands EdgePad inside the top or bottom edge, centred across the width.
        Dim y = If(atTop, bounds.Top + ZuiBulkButtons.EdgePad, bounds.Bottom - ZuiBulkButtons.EdgePad)
        Dim e As New GH_CanvasMouseEvent(New PointF(bounds.X + bounds.Width / 2, y), MouseButtons.Left)
        Return attributes.RespondToMouseDown(canvas, e) = GH_ObjectResponse.Handled
    End Function

End Class
