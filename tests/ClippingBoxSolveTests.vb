Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Public Class ClippingBoxSolveTests

    <Fact>
    Public Sub TwoBranchesGiveTwoBoxesAndSixPlanesEach()
        Dim host As New HostScene()
        Dim comp = host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)}, {HostScene.MeshBox(20, 0, 0, 22, 2, 2)})

        Dim boxes = HostScene.Boxes(comp)
        Assert.Equal(2, boxes.Count)
        Assert.Equal(5.0, boxes(0).Center.X, 6)
        Assert.Equal(21.0, boxes(1).Center.X, 6)
        Dim planes = HostScene.Output(comp, "P").VolatileData
        Assert.Equal(2, planes.PathCount)
        Assert.All(planes.Paths, Sub(path) Assert.Equal(6, planes.Branch(path).Count))
        Assert.Empty(comp.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
    End Sub

End Class
