Imports System.Threading
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry

' The host stand-in and the plug-in keep process-wide state (active documents, callbacks, presets).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the host for a test: a Rhino document with a top view at 20 pixels per unit centred on
''' (5, 5, 0), and a Grasshopper document shown on the active canvas.
''' </summary>
Friend Class HostScene
    Friend ReadOnly RhinoDocument As RhinoDoc
    Friend ReadOnly View As RhinoView
    Friend ReadOnly Doc As GH_Document

    Friend Sub New()
        RhinoDocument = New RhinoDoc()
        RhinoDoc.ActiveDoc = RhinoDocument
        View = RhinoDocument.Views.Add("Top", New Rectangle(0, 0, 800, 600), New Point3d(5, 5, 0), New Vector3d(0, 0, -1), 20.0)
        Doc = New GH_Document() With {.RhinoDocument = RhinoDocument}
        Instances.ActiveCanvas = New GH_Canvas() With {.Document = Doc}
    End Sub

    ''' <summary>A geometry parameter holding one branch {i} per argument.</summary>
    Friend Function Geometry(ParamArray branches As IGH_GeometricGoo()()) As Param_Geometry
        Dim p As New Param_Geometry()
        For i As Integer = 0 To branches.Length - 1
            For Each goo In branches(i)
                p.PersistentData.Append(goo, New GH_Path(i))
            Next
        Next
        Doc.AddObject(p, False)
        Return p
    End Function

    ''' <summary>A Clipping Box fed by the branches, with its B and P outputs shown, solved.</summary>
    Friend Function ClippingBox(ParamArray branches As IGH_GeometricGoo()()) As ClippingBoxComp
        Dim comp As New ClippingBoxComp()
        Doc.AddObject(comp, False)
        ShowOutputs(comp)
        comp.Params.Input(0).AddSource(Geometry(branches))
        Doc.NewSolution(False)
        Return comp
    End Function

    ''' <summary>Inserts every optional output the way the zoomable interface does.</summary>
    Friend Shared Sub ShowOutputs(comp As IGH_VariableParameterComponent)
        Dim c = DirectCast(comp, GH_Component)
        While comp.CanInsertParameter(GH_ParameterSide.Output, c.Params.Output.Count)
            c.Params.RegisterOutputParam(comp.CreateParameter(GH_ParameterSide.Output, c.Params.Output.Count), c.Params.Output.Count)
        End While
        c.Params.OnParametersChanged()
    End Sub

    ''' <summary>Moves the mouse in the view: down at a point, two moves by the offset, up.</summary>
    Friend Sub Drag(from As Drawing.Point, dx As Integer, dy As Integer)
        View.SendMouseDown(MouseButtons.Left, from)
        View.SendMouseMove(MouseButtons.Left, New Drawing.Point(from.X + dx \ 2, from.Y + dy \ 2))
        View.SendMouseMove(MouseButtons.Left, New Drawing.Point(from.X + dx, from.Y + dy))
        View.SendMouseUp(MouseButtons.Left, New Drawing.Point(from.X + dx, from.Y + dy))
    End Sub

    Friend Function ClientPoint(world As Point3d) As Drawing.Point
        Dim p = View.ActiveViewport.WorldToClient(world)
        Return New Drawing.Point(CInt(Math.Round(p.X)), CInt(Math.Round(p.Y)))
    End Function

    Friend Shared Function MeshBox(x0 As Double, y0 As Double, z0 As Double, x1 As Double, y1 As Double, z1 As Double) As GH_Mesh
        Return New GH_Mesh(Mesh.CreateFromBox(New BoundingBox(x0, y0, z0, x1, y1, z1), 1, 1, 1))
    End Function

    Friend Shared Function Input(comp As GH_Component, nick As String) As IGH_Param
        Return comp.Params.Input.FirstOrDefault(Function(p) p.NickName = nick)
    End Function

    Friend Shared Function Output(comp As GH_Component, nick As String) As IGH_Param
        Return comp.Params.Output.FirstOrDefault(Function(p) p.NickName = nick)
    End Function

    Friend Shared Function InputNicks(comp As GH_Component) As String
        Return String.Join(",", comp.Params.Input.Select(Function(p) p.NickName))
    End Function

    ''' <summary>The world bounds of each box on the B output, in path order.</summary>
    Friend Shared Function Boxes(comp As GH_Component) As List(Of BoundingBox)
        Return Output(comp, "B").VolatileData.AllData(True).Select(Function(g) DirectCast(g, GH_Box).Value.BoundingBox).ToList()
    End Function

    Friend Shared Function MenuItem(comp As GH_Component, text As String) As ToolStripMenuItem
        Dim menu As New ContextMenuStrip()
        comp.AppendMenuItems(menu)
        Return menu.Items.OfType(Of ToolStripMenuItem)().First(Function(item) item.Text = text)
    End Function

    Friend Shared Sub ClickMenu(comp As GH_Component, text As String)
        MenuItem(comp, text).PerformClick()
    End Sub

    ''' <summary>Lets WinForms run its timers and posted calls for a while.</summary>
    Friend Shared Sub Pump(milliseconds As Integer)
        Dim until = Environment.TickCount + milliseconds
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Environment.TickCount < until
    End Sub

    ''' <summary>A Colour Scheme with preset P, its Cs wired into the Cs input of the given Clipping Box; solved.</summary>
    Friend Function ColourScheme(preset As Integer, Optional consumer As ClippingBoxComp = Nothing) As ColourSchemeComp
        If consumer IsNot Nothing AndAlso Input(consumer, "Cs") Is Nothing Then consumer.ShowAllZui()
        Dim cs As New ColourSchemeComp()
        Doc.AddObject(cs, False)
        CObj(Input(cs, "P")).SetPersistentData(preset)
        If consumer IsNot Nothing Then Input(consumer, "Cs").AddSource(cs.Params.Output(0))
        Doc.NewSolution(False)
        Return cs
    End Function

    ''' <summary>Wires a new parameter of the input's own type, holding the value, into the named input.</summary>
    Friend Function Feed(comp As GH_Component, nick As String, value As Object) As Object
        Dim source As Object = Activator.CreateInstance(Input(comp, nick).GetType())
        source.SetPersistentData(value)
        Doc.AddObject(source, False)
        Input(comp, nick).AddSource(source)
        Return source
    End Function

    ''' <summary>
    ''' Checks that the presets file lives under the tests' HOME, then writes it (deletes it when Nothing) and
    ''' clears the presets module's loaded flag, so the next read parses the file. Returns the file path.
    ''' </summary>
    Friend Shared Function FreshPresets(Optional fileText As String = Nothing) As String
        Assert.StartsWith("/tmp/gumballgh-tests-home/", ColourSchemePresets.UserPresetsDirectory())
        Dim file = ColourSchemePresets.UserPresetsFilePath()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        If fileText Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, fileText)
        GetType(ColourSchemePresets).GetField("_diskLoaded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        Return file
    End Function
End Class
