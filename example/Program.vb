Imports GumballGH
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry

''' <summary>
''' Plays the host: places a Clipping Box fed with geometry in two branches and a Colour Scheme wired
''' into its Cs, solves, prints what comes back, then drags a box face with the viewport mouse.
''' </summary>
Module Program

    Sub Main()
        Dim rhinoDoc As New RhinoDoc()
        ' A top view looking down -Z at 20 pixels per unit, centred on the geometry.
        Dim view = rhinoDoc.Views.Add("Top", New Rectangle(0, 0, 800, 600), New Point3d(12, 5, 0), New Vector3d(0, 0, -1), 20.0)
        Dim doc As New GH_Document() With {.RhinoDocument = rhinoDoc}
        Instances.ActiveCanvas = New GH_Canvas() With {.Document = doc}

        ' Components are created the way Grasshopper creates them: by their parameterless constructor.
        Dim clip = CType(Activator.CreateInstance(GetType(ClippingBoxComp)), ClippingBoxComp)
        Dim scheme = CType(Activator.CreateInstance(GetType(ColourSchemeComp)), ColourSchemeComp)
        doc.AddObject(clip, False)
        doc.AddObject(scheme, False)
        ClickMenuItem(clip, "Show more parameters")

        ' Two branches of geometry: a 10 x 10 x 4 mesh box, and a small mesh box beside it.
        Dim geometry As New Param_Geometry()
        geometry.PersistentData.Append(New GH_Mesh(Mesh.CreateFromBox(New BoundingBox(0, 0, 0, 10, 10, 4), 1, 1, 1)), New GH_Path(0))
        geometry.PersistentData.Append(New GH_Mesh(Mesh.CreateFromBox(New BoundingBox(20, 2, 0, 24, 6, 2), 1, 1, 1)), New GH_Path(1))
        doc.AddObject(geometry, False)
        clip.Params.Input(0).AddSource(geometry)
        InputByNick(clip, "Cs").AddSource(scheme.Params.Output(0))
        ' Recompute everything, as Grasshopper's Recompute does.
        doc.NewSolution(True)

        PrintComponent(scheme)
        PrintComponent(clip)

        ' Select the box so its handles take the mouse, then drag the +X face of the first box 2 units out.
        clip.Attributes.Selected = True
        Dim first As Box = FirstBox(clip)
        Dim faceCentre As New Point3d(first.BoundingBox.Max.X, first.BoundingBox.Center.Y, first.BoundingBox.Center.Z)
        Dim start = view.ActiveViewport.WorldToClient(faceCentre)
        Dim down As New Drawing.Point(CInt(start.X), CInt(start.Y))
        view.SendMouseDown(MouseButtons.Left, down)
        view.SendMouseMove(MouseButtons.Left, New Drawing.Point(down.X + 20, down.Y))
        view.SendMouseMove(MouseButtons.Left, New Drawing.Point(down.X + 40, down.Y))
        view.SendMouseUp(MouseButtons.Left, New Drawing.Point(down.X + 40, down.Y))

        Console.WriteLine("After dragging the +X face of box 0 by 40 pixels:")
        PrintData(clip, "B")
        Console.WriteLine("Undo records: " & String.Join(", ", doc.UndoServer.UndoNames))
    End Sub

    Private Sub ClickMenuItem(component As GH_Component, text As String)
        Dim menu As New ContextMenuStrip()
        component.AppendMenuItems(menu)
        menu.Items.OfType(Of ToolStripMenuItem)().First(Function(item) item.Text = text).PerformClick()
    End Sub

    Private Function InputByNick(component As GH_Component, nick As String) As IGH_Param
        Return component.Params.Input.First(Function(p) p.NickName = nick)
    End Function

    Private Function FirstBox(component As GH_Component) As Box
        Dim data = component.Params.Output.First(Function(p) p.NickName = "B").VolatileData
        Return CType(data.AllData(True).First(), GH_Box).Value
    End Function

    Private Sub PrintComponent(component As GH_Component)
        Console.WriteLine("== " & component.Name & " ==")
        Console.WriteLine("Inputs: " & String.Join(", ", component.Params.Input.Select(Function(p) p.NickName)))
        Console.WriteLine("Message: " & component.Message)
        For Each level As GH_RuntimeMessageLevel In [Enum].GetValues(GetType(GH_RuntimeMessageLevel))
            For Each message In component.RuntimeMessages(level)
                Console.WriteLine(level.ToString() & ": " & message)
            Next
        Next
        For Each output In component.Params.Output
            PrintData(component, output.NickName)
        Next
    End Sub

    Private Sub PrintData(component As GH_Component, nick As String)
        Dim data = component.Params.Output.First(Function(p) p.NickName = nick).VolatileData
        Console.WriteLine(nick & ":")
        For Each path In data.Paths
            For Each item In data.Branch(path)
                Console.WriteLine("  " & path.ToString() & " " & Describe(item))
            Next
        Next
    End Sub

    Private Function Describe(item As Object) As String
        Dim boxGoo = TryCast(item, GH_Box)
        If boxGoo IsNot Nothing Then
            Dim bb = boxGoo.Value.BoundingBox
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "box from ({0:0.###}, {1:0.###}, {2:0.###}) to ({3:0.###}, {4:0.###}, {5:0.###})",
                                 bb.Min.X, bb.Min.Y, bb.Min.Z, bb.Max.X, bb.Max.Y, bb.Max.Z)
        End If
        Dim planeGoo = TryCast(item, GH_Plane)
        If planeGoo IsNot Nothing Then
            Dim pl = planeGoo.Value
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "plane at ({0:0.###}, {1:0.###}, {2:0.###}) normal ({3:0.###}, {4:0.###}, {5:0.###})",
                                 pl.Origin.X, pl.Origin.Y, pl.Origin.Z, pl.Normal.X, pl.Normal.Y, pl.Normal.Z)
        End If
        Return If(item Is Nothing, "(null)", item.ToString())
    End Function

End Module
