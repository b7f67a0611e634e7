' Stand-in for RhinoCommon (the CAD host is not available here): only the members GumballGH calls, with plain behaviour.
' This file: views with a plain parallel-projection viewport, display conduits, and a display pipeline
' that records what is drawn instead of rendering it.

Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI

Namespace Rhino.Display

    Public Enum DepthMode
        Neutral = 0
        AlwaysInFront = 1
    End Enum

    Public Enum PointStyle
        RoundActivePoint
    End Enum

    ''' <summary>A view of a document: one viewport on a rectangle of the screen.</summary>
    Public Class RhinoView

        Private _lastPipeline As DisplayPipeline

        Friend Sub New(doc As RhinoDoc, name As String, screenRectangle As Rectangle, target As Point3d, cameraDirection As Vector3d, pixelsPerUnit As Double)
            Document = doc
            Me.ScreenRectangle = screenRectangle
            ActiveViewport = New RhinoViewport(name, screenRectangle.Size, target, cameraDirection, pixelsPerUnit)
        End Sub

        Public ReadOnly Property Document As RhinoDoc

        Public ReadOnly Property ActiveViewport As RhinoViewport

        ''' <summary>The client area in screen coordinates.</summary>
        Public ReadOnly Property ScreenRectangle As Rectangle

        Public Function ScreenToClient(screenPoint As System.Drawing.Point) As System.Drawing.Point
            Return New System.Drawing.Point(screenPoint.X - ScreenRectangle.X, screenPoint.Y - ScreenRectangle.Y)
        End Function

        ''' <summary>
        ''' Calls every enabled DisplayConduit, in the order they were enabled, with a fresh pipeline:
        ''' all CalculateBoundingBox, then all PostDrawObjects, then all DrawForeground.
        ''' </summary>
        Public Sub Redraw()
            Dim pipeline As New DisplayPipeline()
            DisplayConduit.DrawAll(Me, pipeline)
            _lastPipeline = pipeline
        End Sub

        ''' <summary>Host side: the pipeline of the latest Redraw, holding what was drawn.</summary>
        Public ReadOnly Property LastPipeline As DisplayPipeline
            Get
                Return _lastPipeline
            End Get
        End Property

        ''' <summary>Host side: a mouse press at clientPoint, passed to the enabled MouseCallbacks; returns Cancel.</summary>
        Public Function SendMouseDown(button As MouseButtons, clientPoint As System.Drawing.Point) As Boolean
            Return MouseCallback.Send(MouseCallback.MouseEventKind.Down, Me, button, clientPoint)
        End Function

        ''' <summary>Host side: a mouse move to clientPoint, passed to the enabled MouseCallbacks; returns Cancel.</summary>
        Public Function SendMouseMove(button As MouseButtons, clientPoint As System.Drawing.Point) As Boolean
            Return MouseCallback.Send(MouseCallback.MouseEventKind.Move, Me, button, clientPoint)
        End Function

        ''' <summary>Host side: a mouse release at clientPoint, passed to the enabled MouseCallbacks; returns Cancel.</summary>
        Public Function SendMouseUp(button As MouseButtons, clientPoint As System.Drawing.Point) As Boolean
            Return MouseCallback.Send(MouseCallback.MouseEventKind.Up, Me, button, clientPoint)
        End Function

    End Class

    ''' <summary>
    ''' A parallel projection: the camera looks along CameraDirection, the target sits at the client
    ''' centre, one model unit spans pixelsPerUnit pixels, client Y grows downwards.
    ''' </summary>
    Public Class RhinoViewport

        Private ReadOnly _size As Size
        Private ReadOnly _target As Point3d
        Private ReadOnly _pixelsPerUnit As Double
        Private ReadOnly _cameraDistance As Double
        ' Camera frame: X to the right, Y up on screen, Z back towards the viewer.
        Private ReadOnly _xAxis As Vector3d
        Private ReadOnly _yAxis As Vector3d
        Private ReadOnly _zAxis As Vector3d

        Friend Sub New(name As String, size As Size, target As Point3d, cameraDirection As Vector3d, pixelsPerUnit As Double)
            Me.Name = name
            _size = size
            _target = target
            _pixelsPerUnit = pixelsPerUnit
            Dim direction As Vector3d = cameraDirection
            If Not direction.Unitize() Then direction = New Vector3d(0, 0, -1)
            ' World Z is up on screen, or world Y when looking along Z (so a top view shows X right, Y up).
            Dim up As Vector3d = Vector3d.ZAxis
            If Vector3d.CrossProduct(direction, up).Length < 0.000001 Then up = Vector3d.YAxis
            _zAxis = -direction
            _xAxis = Vector3d.CrossProduct(up, _zAxis)
            _xAxis.Unitize()
            _yAxis = Vector3d.CrossProduct(_zAxis, _xAxis)
            ' The camera stands well in front of everything the view shows.
            _cameraDistance = Math.Max(1000.0, 100.0 * Math.Max(size.Width, size.Height) / pixelsPerUnit)
        End Sub

        ''' <summary>Host side: the name given when the view was added.</summary>
        Public ReadOnly Property Name As String

        Public ReadOnly Property CameraDirection As Vector3d
            Get
                Return -_zAxis
            End Get
        End Property

        Private ReadOnly Property CameraLocation As Point3d
            Get
                Return _target + _zAxis * _cameraDistance
            End Get
        End Property

        Public Function WorldToClient(worldPoint As Point3d) As Point2d
            Dim d As Vector3d = worldPoint - _target
            Return New Point2d(_size.Width / 2.0 + (d * _xAxis) * _pixelsPerUnit, _size.Height / 2.0 - (d * _yAxis) * _pixelsPerUnit)
        End Function

        ''' <summary>The same scale everywhere in a parallel projection.</summary>
        Public Function GetWorldToScreenScale(pointInFrustum As Point3d, ByRef pixelsPerUnit As Double) As Boolean
            pixelsPerUnit = _pixelsPerUnit
            Return True
        End Function

        ''' <summary>The line through the client point along the camera direction, from the camera side to the far side.</summary>
        Public Function GetFrustumLine(clientX As Double, clientY As Double, ByRef line As Line) As Boolean
            Dim onTarget As Point3d = _target +
                _xAxis * ((clientX - _size.Width / 2.0) / _pixelsPerUnit) +
                _yAxis * ((_size.Height / 2.0 - clientY) / _pixelsPerUnit)
            line = New Line() With {.From = onTarget + _zAxis * _cameraDistance, .[To] = onTarget - _zAxis * _cameraDistance}
            Return True
        End Function

        ''' <summary>World to Camera (the camera at the origin looking down -Z); a system to itself is the identity.</summary>
        Public Function GetTransform(sourceSystem As CoordinateSystem, destinationSystem As CoordinateSystem) As Transform
            If sourceSystem = destinationSystem Then Return Transform.Identity
            If sourceSystem <> CoordinateSystem.World OrElse destinationSystem <> CoordinateSystem.Camera Then
                Throw New NotSupportedException("The stand-in viewport only maps World to Camera.")
            End If
            Dim c As Vector3d = CameraLocation - Point3d.Origin
            Dim t As Transform = Transform.Identity
            t.M00 = _xAxis.X : t.M01 = _xAxis.Y : t.M02 = _xAxis.Z : t.M03 = -(c * _xAxis)
            t.M10 = _yAxis.X : t.M11 = _yAxis.Y : t.M12 = _yAxis.Z : t.M13 = -(c * _yAxis)
            t.M20 = _zAxis.X : t.M21 = _zAxis.Y : t.M22 = _zAxis.Z : t.M23 = -(c * _zAxis)
            Return t
        End Function

    End Class

    ''' <summary>Draws into views while enabled; enabled conduits are called in the order they were enabled.</summary>
    Public MustInherit Class DisplayConduit

        Private Shared ReadOnly EnabledConduits As New List(Of DisplayConduit)()

        Public Property Enabled As Boolean
            Get
                Return EnabledConduits.Contains(Me)
            End Get
            Set(value As Boolean)
                If value AndAlso Not EnabledConduits.Contains(Me) Then
                    EnabledConduits.Add(Me)
                ElseIf Not value Then
                    EnabledConduits.Remove(Me)
                End If
            End Set
        End Property

        Protected Overridable Sub CalculateBoundingBox(e As CalculateBoundingBoxEventArgs)
        End Sub

        Protected Overridable Sub PostDrawObjects(e As DrawEventArgs)
        End Sub

        Protected Overridable Sub DrawForeground(e As DrawEventArgs)
        End Sub

        ''' <summary>One redraw of view into pipeline; returns the bounds the conduits included.</summary>
        Friend Shared Sub DrawAll(view As RhinoView, pipeline As DisplayPipeline)
            Dim conduits As DisplayConduit() = EnabledConduits.ToArray()
            Dim bounds As New CalculateBoundingBoxEventArgs(pipeline, view)
            For Each conduit As DisplayConduit In conduits
                conduit.CalculateBoundingBox(bounds)
            Next
            Dim e As New DrawEventArgs(pipeline, view)
            For Each conduit As DisplayConduit In conduits
                conduit.PostDrawObjects(e)
            Next
            For Each conduit As DisplayConduit In conduits
                conduit.DrawForeground(e)
            Next
        End Sub

    End Class

    Public Class DrawEventArgs
        Inherits EventArgs

        Friend Sub New(display As DisplayPipeline, view As RhinoView)
            Me.Display = display
            Viewport = view.ActiveViewport
            RhinoDoc = view.Document
        End Sub

        Public ReadOnly Property Display As DisplayPipeline

        Public ReadOnly Property Viewport As RhinoViewport

        Public ReadOnly Property RhinoDoc As RhinoDoc

    End Class

    Public Class CalculateBoundingBoxEventArgs
        Inherits DrawEventArgs

        Private _boundingBox As BoundingBox = BoundingBox.Empty

        Friend Sub New(display As DisplayPipeline, view As RhinoView)
            MyBase.New(display, view)
        End Sub

        Public Sub IncludeBoundingBox(box As BoundingBox)
            _boundingBox.Union(box)
        End Sub

    End Class

    Public Class DisplayMaterial

        Public Sub New(diffuse As Color, transparency As Double)
            Me.Diffuse = diffuse
            Me.Transparency = transparency
        End Sub

        Public Property Diffuse As Color

        Public Property Transparency As Double

        Public Property IsTwoSided As Boolean

        Public Property BackDiffuse As Color

        Public Property BackTransparency As Double

    End Class

    ''' <summary>Host side: one draw call the pipeline received.</summary>
    Public Class DrawRecord

        Friend Sub New(kind As String, colour As Color, thickness As Integer, geometry As GeometryBase, points As Point3d(),
                       material As DisplayMaterial, pattern As Integer, filled As Boolean, depthTesting As Boolean, clippingPlanes As Integer)
            Me.Kind = kind
            Me.Colour = colour
            Me.Thickness = thickness
            Me.Geometry = geometry
            Me.Points = points
            Me.Material = material
            Me.Pattern = pattern
            Me.Filled = filled
            Me.DepthTesting = depthTesting
            Me.ClippingPlanes = clippingPlanes
        End Sub

        ''' <summary>The draw method without "Draw": Point, Curve, MeshWires, BrepWires, Box, BrepShaded, MeshShaded, Line, PatternedLine, Polygon.</summary>
        Public ReadOnly Property Kind As String

        ''' <summary>The colour given, or the material's Diffuse for shaded draws.</summary>
        Public ReadOnly Property Colour As Color

        ''' <summary>The thickness in pixels (a point's size for Point, 0 for shaded draws and polygons).</summary>
        Public ReadOnly Property Thickness As Integer

        ''' <summary>The curve, mesh or Brep drawn; Nothing for point-based draws.</summary>
        Public ReadOnly Property Geometry As GeometryBase

        ''' <summary>The points of point-based draws (a box gives its Min and Max); empty otherwise.</summary>
        Public ReadOnly Property Points As Point3d()

        Public ReadOnly Property Material As DisplayMaterial

        ''' <summary>The line pattern of PatternedLine; 0 otherwise.</summary>
        Public ReadOnly Property Pattern As Integer

        ''' <summary>Whether a Polygon was filled.</summary>
        Public ReadOnly Property Filled As Boolean

        ''' <summary>Whether depth testing was on.</summary>
        Public ReadOnly Property DepthTesting As Boolean

        ''' <summary>How many clipping planes were active (0 while clipping planes are disabled).</summary>
        Public ReadOnly Property ClippingPlanes As Integer

    End Class

    ''' <summary>Nothing is rendered: each draw call appends a DrawRecord to Records.</summary>
    Public Class DisplayPipeline

        Private ReadOnly _clippingPlanes As New HashSet(Of Integer)()
        Private _nextClippingPlane As Integer
        Private _clippingEnabled As Boolean
        Private _depthTesting As Boolean = True

        Friend Sub New()
        End Sub

        ''' <summary>Host side: the draw calls, in order.</summary>
        Public ReadOnly Property Records As New List(Of DrawRecord)()

        Public Property DepthMode As DepthMode = DepthMode.Neutral

        Public Sub EnableDepthTesting(enable As Boolean)
            _depthTesting = enable
        End Sub

        Public Sub EnableClippingPlanes(enable As Boolean)
            _clippingEnabled = enable
        End Sub

        Public Function AddClippingPlane(point As Point3d, normal As Vector3d) As Integer
            Dim index As Integer = _nextClippingPlane
            _nextClippingPlane += 1
            _clippingPlanes.Add(index)
            Return index
        End Function

        Public Sub RemoveClippingPlane(index As Integer)
            _clippingPlanes.Remove(index)
        End Sub

        Public Sub DrawPoint(point As Point3d, style As PointStyle, radius As Integer, color As Color)
            Record("Point", color, radius, points:=New Point3d() {point})
        End Sub

        Public Sub DrawCurve(curve As Curve, color As Color, thickness As Integer)
            Record("Curve", color, thickness, geometry:=curve)
        End Sub

        Public Sub DrawMeshWires(mesh As Mesh, color As Color, thickness As Integer)
            Record("MeshWires", color, thickness, geometry:=mesh)
        End Sub

        ''' <summary>Brep wires are one pixel thick; wireDensity is the host's isocurve density.</summary>
        Public Sub DrawBrepWires(brep As Brep, color As Color, wireDensity As Integer)
            Record("BrepWires", color, 1, geometry:=brep)
        End Sub

        Public Sub DrawBox(box As BoundingBox, color As Color, thickness As Integer)
            Record("Box", color, thickness, points:=New Point3d() {box.Min, box.Max})
        End Sub

        Public Sub DrawBrepShaded(brep As Brep, material As DisplayMaterial)
            Record("BrepShaded", material.Diffuse, 0, geometry:=brep, material:=material)
        End Sub

        Public Sub DrawMeshShaded(mesh As Mesh, material As DisplayMaterial)
            Record("MeshShaded", material.Diffuse, 0, geometry:=mesh, material:=material)
        End Sub

        Public Sub DrawLine(from As Point3d, [to] As Point3d, color As Color, thickness As Integer)
            Record("Line", color, thickness, points:=New Point3d() {from, [to]})
        End Sub

        Public Sub DrawPatternedLine(from As Point3d, [to] As Point3d, color As Color, pattern As Integer, thickness As Integer)
            Record("PatternedLine", color, thickness, points:=New Point3d() {from, [to]}, pattern:=pattern)
        End Sub

        Public Sub DrawPolygon(points As IEnumerable(Of Point3d), color As Color, filled As Boolean)
            Record("Polygon", color, 0, points:=points.ToArray(), filled:=filled)
        End Sub

        Private Sub Record(kind As String, colour As Color, thickness As Integer, Optional geometry As GeometryBase = Nothing,
                           Optional points As Point3d() = Nothing, Optional material As DisplayMaterial = Nothing,
                           Optional pattern As Integer = 0, Optional filled As Boolean = False)
            Dim activePlanes As Integer = If(_clippingEnabled, _clippingPlanes.Count, 0)
            Records.Add(New DrawRecord(kind, colour, thickness, geometry, If(points, New Point3d() {}), material, pattern, filled, _depthTesting, activePlanes))
        End Sub

    End Class

End Namespace
