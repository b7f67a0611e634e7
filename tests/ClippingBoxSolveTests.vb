Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Public Class ClippingBoxSolveTests

    <Fact>
    Public Sub TwoBranchesGiveTwoBoxesAndSixPlanesEach()
        Dim host As New HostScene()
        ' Each array passed to ClippingBox is one branch of the geometry input, and each branch
        ' yields its own box.
        Dim comp = host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)}, {HostScene.MeshBox(20, 0, 0, 22, 2, 2)})

        Dim boxes = HostScene.Boxes(comp)
        Assert.Equal(2, boxes.Count)
        ' Inflation is the same on both sides, so the centres are those of the raw bounds: 0..10
        ' gives 5 and 20..22 gives 21.
        Assert.Equal(5.0, boxes(0).Center.X, 6)
        Assert.Equal(21.0, boxes(1).Center.X, 6)
        ' The P output mirrors the branches: one path per box, holding one plane per face.
        Dim planes = HostScene.Output(comp, "P").VolatileData
        Assert.Equal(2, planes.PathCount)
        Assert.All(planes.Paths, Sub(path) Assert.Equal(6, planes.Branch(path).Count))
        Assert.Empty(comp.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
    End Sub

    <Fact>
    Public Sub WorldBoxIsTheInflatedBoundsWithInwardPlanes()
        Dim host As New HostScene()
        Dim comp = host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)})

        ' Ten tolerances (0.001) of inflation on every side.
        Dim box = HostScene.Boxes(comp)(0)
        ' Each bound moves outward by 0.01: 0 becomes -0.01, 10 becomes 10.01 and 4 becomes 4.01.
        Assert.Equal(-0.01, box.Min.X, 9)
        Assert.Equal(10.01, box.Max.Y, 9)
        Assert.Equal(4.01, box.Max.Z, 9)
        ' The first plane is the min X face: it sits on the inflated bound and its normal points
        ' into the box, along +X.
        Dim minXPlane = DirectCast(HostScene.Output(comp, "P").VolatileData.AllData(True).First(), GH_Plane).Value
        Assert.Equal(-0.01, minXPlane.Origin.X, 9)
        Assert.Equal(1.0, minXPlane.Normal.X, 9)
    End Sub

    <Fact>
    Public Sub OrientPlaneAlignsTheBox()
        Dim host As New HostScene()
        ' The component is built by hand because its Pl input is hidden until "Show more
        ' parameters" adds it.
        Dim comp As New ClippingBoxComp()
        host.Doc.AddObject(comp, False)
        HostScene.ShowOutputs(comp)
        HostScene.ClickMenu(comp, "Show more parameters")
        ' X axis along (1, 1, 0) and Y along (-1, 1, 0): the plane is turned 45 degrees about Z.
        Dim turned As New Plane(Point3d.Origin, New Vector3d(1, 1, 0), New Vector3d(-1, 1, 0))
        Dim planes As New Param_Plane()
        planes.PersistentData.Append(New GH_Plane(turned), New GH_Path(0))
        host.Doc.AddObject(planes, False)
        HostScene.Input(comp, "Pl").AddSource(planes)
        comp.Params.Input(0).AddSource(host.Geometry({HostScene.MeshBox(0, 0, 0, 10, 10, 4)}))
        host.Doc.NewSolution(False)

        Dim box = DirectCast(HostScene.Output(comp, "B").VolatileData.AllData(True).Single(), GH_Box).Value
        Assert.Equal(Math.Sqrt(0.5), box.Plane.XAxis.X, 9)
        Assert.Equal(Math.Sqrt(0.5), box.Plane.XAxis.Y, 9)
        ' The diagonal (0,0)-(10,10) lies along the plane's X axis, the other two corners along Y.
        Assert.Equal(Math.Sqrt(200.0) + 0.02, box.X.Length, 6)
        Assert.Equal(Math.Sqrt(200.0) + 0.02, box.Y.Length, 6)
        ' Turning the frame does not move the box off the mesh's centre.
        Assert.Equal(5.0, box.BoundingBox.Center.X, 6)
    End Sub

    <Fact>
    Public Sub PlanesOnlyBranchGivesTheDefaultSizeBoxOnThatPlane()
        Dim host As New HostScene()
        ' A branch with a plane and no geometry; the asserted corners put the box 10 units from
        ' the origin (1, 2, 3) on each checked side, with no tolerance inflation.
        Dim comp = host.ClippingBox({New GH_Plane(New Plane(New Point3d(1, 2, 3), Vector3d.ZAxis))})

        Dim box = HostScene.Boxes(comp)(0)
        Assert.Equal(-9.0, box.Min.X, 9)
        Assert.Equal(12.0, box.Max.Y, 9)
        Assert.Equal(-7.0, box.Min.Z, 9)
    End Sub

    <Fact>
    Public Sub BlockInstancesAndGroupsAreMeasuredByTheirPieces()
        Dim host As New HostScene()
        Dim definition = host.RhinoDocument.InstanceDefinitions.Add("block", "", Point3d.Origin,
            {Mesh.CreateFromBox(New BoundingBox(0, 0, 0, 1, 1, 1), 1, 1, 1)})
        ' The definition's unit cube placed 100 units along X, so its box centre is 100.5.
        Dim block As New GH_InstanceReference(New InstanceReferenceGeometry(
            host.RhinoDocument.InstanceDefinitions(definition).Id, Transform.Translation(New Vector3d(100, 0, 0))))
        ' The group's two cubes span 0..6 in X, so its box is 6 + 0.02 wide.
        Dim group As New GH_GeometryGroup()
        group.Objects.Add(HostScene.MeshBox(0, 0, 0, 1, 1, 1))
        group.Objects.Add(HostScene.MeshBox(5, 0, 0, 6, 1, 1))
        ' A block placed in the Rhino document and referenced by its object id.
        Dim placed = host.RhinoDocument.Objects.AddInstanceObject(definition, Transform.Translation(New Vector3d(0, 50, 0)))
        ' This reference carries no geometry, only the id of the placed block, which sits 50 units
        ' along Y; its box centre Y is therefore 50.5.
        Dim referenced As New GH_InstanceReference(Nothing) With {.ReferenceID = placed}
        Dim comp = host.ClippingBox({block}, {group}, {referenced})

        Dim boxes = HostScene.Boxes(comp)
        Assert.Equal(100.5, boxes(0).Center.X, 6)
        Assert.Equal(50.5, boxes(2).Center.Y, 6)
        Assert.Equal(1.02, boxes(0).Max.X - boxes(0).Min.X, 6)
        Assert.Equal(6.02, boxes(1).Max.X - boxes(1).Min.X, 6)
        ' The drawables are the block's pieces placed in the world and the group's members.
        Assert.Equal(100.0, comp.SlotClipDrawables(0).Single().GetBoundingBox(True).Min.X, 9)
        Assert.True(comp.SlotClipDrawables(0).Single().IsValid)
        ' The group gives one drawable per member.
        Assert.Equal(2, comp.SlotClipDrawables(1).Count)
    End Sub

    <Fact>
    Public Sub NothingUsableWarnsAndClearsTheBoxes()
        Dim host As New HostScene()
        Dim comp = host.ClippingBox({HostScene.MeshBox(0, 0, 0, 1, 1, 1)})
        comp.Params.Input(0).RemoveAllSources()
        ' An empty group leaves nothing to measure in the only branch.
        comp.Params.Input(0).AddSource(host.Geometry({New GH_GeometryGroup()}))
        host.Doc.NewSolution(False)

        Assert.Contains("Could not build a clipping box from the connected geometry.", comp.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
        ' The slots from the earlier solve are dropped rather than kept.
        Assert.Empty(comp.Slots)
        Assert.Equal(0, HostScene.Output(comp, "B").VolatileData.DataCount)
    End Sub

    <Fact>
    Public Sub WriteAndReadRoundTripTheBoxesAndOptions()
        Dim host As New HostScene()
        Dim comp = host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)}, {HostScene.MeshBox(20, 0, 0, 22, 2, 2)})
        ' Both options are set away from the values they are checked against below, so the round
        ' trip is shown to carry them; ShowSectionCurves is left untouched and must read True on
        ' the copy.
        comp.FillSections = True
        comp.LockUnselected = False
        Dim chunk As New GH_LooseChunk("clip")
        comp.Write(chunk)

        ' The copy never solves, so Read alone must rebuild the slots in the same order.
        Dim copy As New ClippingBoxComp()
        Assert.True(copy.Read(chunk))
        Assert.Equal(2, copy.Slots.Count)
        For i As Integer = 0 To 1
            Assert.Equal(comp.Slots(i).SourceKey, copy.Slots(i).SourceKey)
            Assert.Equal(comp.Slots(i).ToBox().BoundingBox.Min, copy.Slots(i).ToBox().BoundingBox.Min)
            Assert.Equal(comp.Slots(i).ToBox().BoundingBox.Max, copy.Slots(i).ToBox().BoundingBox.Max)
        Next
        Assert.True(copy.FillSections)
        Assert.False(copy.LockUnselected)
        Assert.True(copy.ShowSectionCurves)
    End Sub

    <Fact>
    Public Sub LegacySizeInputIsStrippedAndAnotherSInputKept()
        Dim legacy As New ClippingBoxComp()
        ' Both extra inputs share the nickname S before the components join the document; only the
        ' one named "Size" is removed, so the match goes by more than the nickname.
        legacy.Params.RegisterInputParam(New Param_Number() With {.Name = "Size", .NickName = "S"})
        Dim other As New ClippingBoxComp()
        other.Params.RegisterInputParam(New Param_Number() With {.Name = "Spacing", .NickName = "S"})
        Dim host As New HostScene()
        host.Doc.AddObject(legacy, False)
        host.Doc.AddObject(other, False)

        Assert.Equal("G", HostScene.InputNicks(legacy))
        Assert.Equal("G,S", HostScene.InputNicks(other))
    End Sub

End Class
