Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Public Class ClippingBoxOptionsTests

    Private ReadOnly _host As New HostScene()
    Private ReadOnly _comp As ClippingBoxComp

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from its own scene holding
    ''' one 10 x 10 x 4 mesh box and its clipping component.
    ''' </summary>
    Public Sub New()
        _comp = _host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)})
    End Sub

    ''' <summary>
    ''' Any menu text other than the first two reads LockUnselected, so the three theory cases map
    ''' one to one onto the three options.
    ''' </summary>
    Private Function Flag(menuText As String) As Boolean
        Select Case menuText
            Case "Section curves" : Return _comp.ShowSectionCurves
            Case "Fill sections" : Return _comp.FillSections
            Case Else : Return _comp.LockUnselected
        End Select
    End Function

    <Theory>
    <InlineData("Section curves")>
    <InlineData("Fill sections")>
    <InlineData("Lock unselected")>
    Public Sub MenuTogglesFlipTheirOptionAndUndoBringsItBack(menuText As String)
        Dim before = Flag(menuText)
        ' The menu item's check mark must mirror the option before it is clicked.
        Assert.Equal(before, HostScene.MenuItem(_comp, menuText).Checked)
        HostScene.ClickMenu(_comp, menuText)

        Assert.Equal(Not before, Flag(menuText))
        ' Each toggle leaves one undo record named after its menu text, and undoing it restores
        ' the earlier value.
        Assert.Equal(menuText, _host.Doc.UndoServer.UndoNames.Last())
        _host.Doc.UndoServer.Undo()
        Assert.Equal(before, Flag(menuText))
    End Sub

    <Fact>
    Public Sub SectionCurvesFollowTheOptionAndTheScInput()
        ' Move the +X face (frame value 5.01) to the middle of the mesh so that face cuts it.
        _comp.CommitFaceValue(0, 1, "0")
        ' Frame value 0 lands at world X 5 because the frame sits at the box centre; the cut
        ' yields four curves, all starting on that plane.
        Assert.Equal(4, _comp.SectionCurves.Count)
        Assert.All(_comp.SectionCurves, Sub(c) Assert.Equal(5.0, c.PointAtStart.X, 6))

        HostScene.ClickMenu(_comp, "Section curves")
        Assert.Empty(_comp.SectionCurves)
        HostScene.ClickMenu(_comp, "Section curves")
        Assert.Equal(4, _comp.SectionCurves.Count)

        ' An Sc input reading False wins over the option.
        HostScene.ClickMenu(_comp, "Show more parameters")
        ' Sc exists only after the menu adds the extra inputs; once the forced solve applies it,
        ' the option itself reads False too.
        DirectCast(HostScene.Input(_comp, "Sc"), Param_Boolean).SetPersistentData(False)
        _comp.ExpireSolution(True)
        Assert.Empty(_comp.SectionCurves)
        Assert.False(_comp.ShowSectionCurves)
    End Sub

End Class
