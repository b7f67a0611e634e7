' Stand-in for RhinoCommon (the CAD host is not available here): only the members GumballGH calls, with plain behaviour.
' This file: the Rhino document (RhinoDoc), its objects and block (instance) definitions, and its tables.

Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry

Namespace Rhino

    ''' <summary>A Rhino document: objects, block definitions, views and the model tolerance.</summary>
    Public Class RhinoDoc

        Private Shared ReadOnly OpenDocs As New List(Of RhinoDoc)()

        ''' <summary>Host side: a new document is listed by OpenDocuments and becomes ActiveDoc when there is none.</summary>
        Public Sub New()
            Objects = New ObjectTable(Me)
            InstanceDefinitions = New InstanceDefinitionTable(Me)
            Views = New ViewTable(Me)
            OpenDocs.Add(Me)
            If ActiveDoc Is Nothing Then ActiveDoc = Me
        End Sub

        Public Shared Property ActiveDoc As RhinoDoc

        Public Shared Function OpenDocuments() As RhinoDoc()
            Return OpenDocs.ToArray()
        End Function

        Public Property ModelAbsoluteTolerance As Double = 0.001

        Public ReadOnly Property Objects As ObjectTable

        Public ReadOnly Property InstanceDefinitions As InstanceDefinitionTable

        Public ReadOnly Property Views As ViewTable

    End Class

End Namespace

Namespace Rhino.DocObjects

    Public Enum ObjectType
        None = 0
        InstanceReference = &H1000
    End Enum

    Public Enum CoordinateSystem
        World = 0
        Camera = 1
        Clip = 2
        Screen = 3
    End Enum

    ''' <summary>An object of the document, or of a block definition, holding one geometry.</summary>
    Public Class RhinoObject

        Friend Sub New(geometry As GeometryBase)
            Id = Guid.NewGuid()
            Me.Geometry = geometry
        End Sub

        Public ReadOnly Property Id As Guid

        Public ReadOnly Property Geometry As GeometryBase

        ''' <summary>A mesh object gives its own mesh; meshing other geometry is the CAD kernel's, so it gives none.</summary>
        Public Function GetMeshes(meshType As MeshType) As Mesh()
            Dim m = TryCast(Geometry, Mesh)
            If m Is Nothing Then Return New Mesh() {}
            Return New Mesh() {m}
        End Function

    End Class

    ''' <summary>A placed block: its definition and the placement transform.</summary>
    Public Class InstanceObject
        Inherits RhinoObject

        Friend Sub New(definition As InstanceDefinition, xform As Transform)
            MyBase.New(New InstanceReferenceGeometry(definition.Id, xform))
            InstanceDefinition = definition
            InstanceXform = xform
        End Sub

        Public ReadOnly Property InstanceDefinition As InstanceDefinition

        Public ReadOnly Property InstanceXform As Transform

    End Class

    ''' <summary>A block definition: named objects in definition coordinates (the base point at the origin).</summary>
    Public Class InstanceDefinition

        Private ReadOnly _objects As New List(Of RhinoObject)()

        Friend Sub New(index As Integer, name As String, description As String)
            Id = Guid.NewGuid()
            Me.Index = index
            Me.Name = name
            Me.Description = description
        End Sub

        Public ReadOnly Property Id As Guid

        Public ReadOnly Property Index As Integer

        Public ReadOnly Property Name As String

        Public ReadOnly Property Description As String

        Public Function GetObjects() As RhinoObject()
            Return _objects.ToArray()
        End Function

        Friend Sub AddObject(obj As RhinoObject)
            _objects.Add(obj)
        End Sub

    End Class

End Namespace

Namespace Rhino.DocObjects.Tables

    Public Class ObjectTable

        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _objects As New Dictionary(Of Guid, RhinoObject)()

        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub

        Public Function FindId(id As Guid) As RhinoObject
            Dim obj As RhinoObject = Nothing
            _objects.TryGetValue(id, obj)
            Return obj
        End Function

        ''' <summary>Host side: places the block definition at definitionIndex with xform.</summary>
        Public Function AddInstanceObject(definitionIndex As Integer, xform As Transform) As Guid
            Dim definitions = _doc.InstanceDefinitions
            If definitionIndex < 0 OrElse definitionIndex >= definitions.Count Then Return Guid.Empty
            Dim obj As New InstanceObject(definitions(definitionIndex), xform)
            _objects.Add(obj.Id, obj)
            Return obj.Id
        End Function

    End Class

    Public Class InstanceDefinitionTable

        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _definitions As New List(Of InstanceDefinition)()

        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub

        Public Function FindId(id As Guid) As InstanceDefinition
            Return _definitions.FirstOrDefault(Function(d) d.Id = id)
        End Function

        Friend ReadOnly Property Count As Integer
            Get
                Return _definitions.Count
            End Get
        End Property

        ''' <summary>Host side: the definition at index.</summary>
        Default Public ReadOnly Property Item(index As Integer) As InstanceDefinition
            Get
                Return _definitions(index)
            End Get
        End Property

        ''' <summary>
        ''' Host side: a new definition holding copies of the geometry moved so basePoint sits at the origin.
        ''' An InstanceReferenceGeometry of a known definition becomes a nested block. Returns the index.
        ''' </summary>
        Public Function Add(name As String, description As String, basePoint As Point3d, geometry As IEnumerable(Of GeometryBase)) As Integer
            Dim definition As New InstanceDefinition(_definitions.Count, name, description)
            Dim toDefinition As Transform = Transform.Translation(Point3d.Origin - basePoint)
            If geometry IsNot Nothing Then
                For Each g As GeometryBase In geometry
                    If g Is Nothing Then Continue For
                    Dim nested = TryCast(g, InstanceReferenceGeometry)
                    Dim nestedDefinition As InstanceDefinition = If(nested Is Nothing, Nothing, FindId(nested.ParentIdefId))
                    If nestedDefinition IsNot Nothing Then
                        definition.AddObject(New InstanceObject(nestedDefinition, toDefinition * nested.Xform))
                    Else
                        Dim copy As GeometryBase = g.Duplicate()
                        copy.Transform(toDefinition)
                        definition.AddObject(New RhinoObject(copy))
                    End If
                Next
            End If
            _definitions.Add(definition)
            Return definition.Index
        End Function

    End Class

    Public Class ViewTable
        Implements IEnumerable(Of RhinoView)

        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _views As New List(Of RhinoView)()

        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub

        ''' <summary>
        ''' Host side: a view at screenRectangle looking along cameraDirection in parallel projection,
        ''' with target at the client centre and pixelsPerUnit screen pixels per model unit.
        ''' </summary>
        Public Function Add(name As String, screenRectangle As Rectangle, target As Point3d, cameraDirection As Vector3d, pixelsPerUnit As Double) As RhinoView
            Dim view As New RhinoView(_doc, name, screenRectangle, target, cameraDirection, pixelsPerUnit)
            _views.Add(view)
            Return view
        End Function

        Public Sub Redraw()
            For Each view As RhinoView In _views.ToArray()
                view.Redraw()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of RhinoView) Implements IEnumerable(Of RhinoView).GetEnumerator
            Return _views.GetEnumerator()
        End Function

        Private Function GetEnumeratorObject() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
