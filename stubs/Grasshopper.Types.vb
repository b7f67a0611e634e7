' Stand-in for Grasshopper (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. Goo types: the wrappers that carry values and geometry along the wires.

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

    ''' <summary>
    ''' Grasshopper's IGH_Goo has more members than these six, among them IsValidWhyNot,
    ''' ScriptVariable, EmitProxy and serialization through GH_ISerializable; this stub leaves them
    ''' out.
    ''' </summary>
    Public Interface IGH_Goo
        ReadOnly Property IsValid As Boolean
        ReadOnly Property TypeName As String
        ReadOnly Property TypeDescription As String
        Function Duplicate() As IGH_Goo
        Function CastFrom(source As Object) As Boolean
        Function CastTo(Of Q)(ByRef target As Q) As Boolean
    End Interface

    ''' <summary>
    ''' Grasshopper's IGH_GeometricGoo also declares Transform, Morph, DuplicateGeometry,
    ''' ReferenceID, IsReferencedGeometry, LoadGeometry and ClearCaches; this stub keeps only the
    ''' two bounding-box members.
    ''' </summary>
    Public Interface IGH_GeometricGoo
        Inherits IGH_Goo
        ReadOnly Property Boundingbox As BoundingBox
        Function GetBoundingBox(xform As Transform) As BoundingBox
    End Interface

    ''' <summary>A value of type T on a wire. Casts accept T itself, other goo holding T, and plain numbers.</summary>
    Public MustInherit Class GH_Goo(Of T)
        Implements IGH_Goo

        Protected Sub New()
        End Sub

        Protected Sub New(value As T)
            Me.Value = value
        End Sub

        Public Overridable Property Value As T

        Public Overridable ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
            Get
                Return CObj(Value) IsNot Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
            Get
                ' The name comes from the held type, so GH_Number reports "Double" and GH_Integer
                ' "Int32", whereas Grasshopper's own types report names such as "Number" and
                ' "Integer".
                Return GetType(T).Name
            End Get
        End Property

        Public Overridable ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
            Get
                Return TypeName
            End Get
        End Property

        Public Overridable Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            ' A shallow copy: for GH_Curve, GH_Brep, GH_Mesh and GH_GeometryGroup the copy shares
            ' the same held object with the original, whereas Grasshopper's geometry goo
            ' duplicates its geometry.
            Return DirectCast(MemberwiseClone(), IGH_Goo)
        End Function

        Public Overridable Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
            Dim converted As T = Nothing
            If Not GooConversion.TryCastValue(source, converted) Then Return False
            Value = converted
            Return True
        End Function

        Public Overridable Function CastTo(Of Q)(ByRef target As Q) As Boolean Implements IGH_Goo.CastTo
            Dim boxed As Object = Value
            If TypeOf boxed Is Q Then
                target = DirectCast(boxed, Q)
                Return True
            End If
            If TypeOf CObj(Me) Is Q Then
                target = DirectCast(CObj(Me), Q)
                Return True
            End If
            Return boxed IsNot Nothing AndAlso GooConversion.TryChangePrimitive(boxed, target)
        End Function

        Public Overrides Function ToString() As String
            Return If(CObj(Value) Is Nothing, "Null", Value.ToString())
        End Function

    End Class

    ''' <summary>Goo holding geometry; its bounds come from the geometry GH_Convert finds behind it.</summary>
    Public MustInherit Class GH_GeometricGoo(Of T)
        Inherits GH_Goo(Of T)
        Implements IGH_GeometricGoo

        Protected Sub New()
        End Sub

        Protected Sub New(value As T)
            MyBase.New(value)
        End Sub

        Public Overridable ReadOnly Property Boundingbox As BoundingBox Implements IGH_GeometricGoo.Boundingbox
            Get
                Dim g = GH_Convert.ToGeometryBase(Me)
                Return If(g Is Nothing, BoundingBox.Empty, g.GetBoundingBox(True))
            End Get
        End Property

        Public Overridable Function GetBoundingBox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
            Dim g = GH_Convert.ToGeometryBase(Me)
            If g Is Nothing Then Return BoundingBox.Empty
            g = g.Duplicate()
            g.Transform(xform)
            Return g.GetBoundingBox(True)
        End Function

    End Class

    Public Class GH_Boolean
        Inherits GH_Goo(Of Boolean)

        Public Sub New()
        End Sub

        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Integer
        Inherits GH_Goo(Of Integer)

        Public Sub New()
        End Sub

        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Number
        Inherits GH_Goo(Of Double)

        Public Sub New()
        End Sub

        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Colour
        Inherits GH_Goo(Of Color)

        Public Sub New()
        End Sub

        Public Sub New(value As Color)
            MyBase.New(value)
        End Sub
    End Class

    ''' <summary>
    ''' Only the implicit parameterless constructor exists in this stub; Grasshopper's GH_Transform
    ''' also has a constructor that takes a Transform.
    ''' </summary>
    Public Class GH_Transform
        Inherits GH_Goo(Of Transform)
    End Class

    Public Class GH_Plane
        Inherits GH_GeometricGoo(Of Plane)

        Public Sub New()
        End Sub

        Public Sub New(value As Plane)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return Value.IsValid
            End Get
        End Property

        ''' <summary>A plane is bounded by its origin.</summary>
        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Return New BoundingBox(Value.Origin, Value.Origin)
            End Get
        End Property

        Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
            Dim origin As New Rhino.Geometry.Point(Value.Origin)
            origin.Transform(xform)
            Return origin.GetBoundingBox(True)
        End Function
    End Class

    Public Class GH_Box
        Inherits GH_GeometricGoo(Of Box)

        Public Sub New()
        End Sub

        Public Sub New(value As Box)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return Value.IsValid
            End Get
        End Property
    End Class

    Public Class GH_Point
        Inherits GH_GeometricGoo(Of Point3d)

        Public Sub New()
        End Sub

        Public Sub New(value As Point3d)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return Value.IsValid
            End Get
        End Property
    End Class

    Public Class GH_Curve
        Inherits GH_GeometricGoo(Of Curve)

        Public Sub New()
        End Sub

        Public Sub New(value As Curve)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Brep
        Inherits GH_GeometricGoo(Of Brep)

        Public Sub New()
        End Sub

        Public Sub New(value As Brep)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Mesh
        Inherits GH_GeometricGoo(Of Mesh)

        Public Sub New()
        End Sub

        Public Sub New(value As Mesh)
            MyBase.New(value)
        End Sub
    End Class

    ''' <summary>
    ''' A block instance. Its bounds are the definition geometry found in the active Rhino document,
    ''' placed by the instance transform.
    ''' </summary>
    Public Class GH_InstanceReference
        Inherits GH_GeometricGoo(Of InstanceReferenceGeometry)

        Public Sub New(reference As InstanceReferenceGeometry)
            MyBase.New(reference)
            If reference IsNot Nothing Then InstanceDefinition = New ModelInstanceDefinition(reference.ParentIdefId)
        End Sub

        ''' <summary>Id of the Rhino instance object this reference stands for (Guid.Empty when none).</summary>
        Public Property ReferenceID As Guid

        Public Property InstanceDefinition As ModelInstanceDefinition

        Public ReadOnly Property ModelTransform As Transform
            Get
                Return If(Value Is Nothing, Transform.Identity, Value.Xform)
            End Get
        End Property

        Public Function LoadGeometry() As Boolean
            Return LoadGeometry(RhinoDoc.ActiveDoc)
        End Function

        ''' <summary>Reads the referenced instance object from doc when no geometry is held yet.</summary>
        Public Function LoadGeometry(doc As RhinoDoc) As Boolean
            If Value Is Nothing AndAlso doc IsNot Nothing AndAlso ReferenceID <> Guid.Empty Then
                Dim obj = TryCast(doc.Objects.FindId(ReferenceID), InstanceObject)
                If obj IsNot Nothing AndAlso obj.InstanceDefinition IsNot Nothing Then
                    Value = New InstanceReferenceGeometry(obj.InstanceDefinition.Id, obj.InstanceXform)
                    InstanceDefinition = New ModelInstanceDefinition(obj.InstanceDefinition.Id)
                End If
            End If
            Return Value IsNot Nothing
        End Function

        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Return GetBoundingBox(Transform.Identity)
            End Get
        End Property

        Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
            Dim bb = BoundingBox.Empty
            Dim doc = RhinoDoc.ActiveDoc
            If Value Is Nothing OrElse doc Is Nothing Then Return bb
            Dim idef = doc.InstanceDefinitions.FindId(Value.ParentIdefId)
            If idef IsNot Nothing Then UnionDefinition(idef, xform * Value.Xform, bb)
            Return bb
        End Function

        ''' <summary>Adds the bounds of the definition's objects, nested blocks included, placed by placement.</summary>
        Private Shared Sub UnionDefinition(idef As Rhino.DocObjects.InstanceDefinition, placement As Transform, ByRef bb As BoundingBox)
            For Each obj In idef.GetObjects()
                Dim nested = TryCast(obj, InstanceObject)
                If nested IsNot Nothing Then
                    UnionDefinition(nested.InstanceDefinition, placement * nested.InstanceXform, bb)
                ElseIf obj.Geometry IsNot Nothing Then
                    Dim g = obj.Geometry.Duplicate()
                    g.Transform(placement)
                    bb.Union(g.GetBoundingBox(True))
                End If
            Next
        End Sub

        Public Overrides Function Duplicate() As IGH_Goo
            Dim geometry = If(Value Is Nothing, Nothing, DirectCast(Value.Duplicate(), InstanceReferenceGeometry))
            Return New GH_InstanceReference(geometry) With {.ReferenceID = ReferenceID, .InstanceDefinition = InstanceDefinition}
        End Function
    End Class

    ''' <summary>A group of geometric goo; its bounds are the union of its members' bounds.</summary>
    Public Class GH_GeometryGroup
        Inherits GH_GeometricGoo(Of List(Of IGH_GeometricGoo))

        Public Sub New()
            MyBase.New(New List(Of IGH_GeometricGoo)())
        End Sub

        Public ReadOnly Property Objects As List(Of IGH_GeometricGoo)
            Get
                Return Value
            End Get
        End Property

        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                Return GetBoundingBox(Transform.Identity)
            End Get
        End Property

        Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
            Dim bb = BoundingBox.Empty
            For Each member In Objects
                If member IsNot Nothing Then bb.Union(member.GetBoundingBox(xform))
            Next
            Return bb
        End Function
    End Class

    ''' <summary>The plain value conversions goo casts fall back on.</summary>
    Friend Module GooConversion

        ''' <summary>Boolean, Integer and Double convert into one another.</summary>
        Friend Function TryChangePrimitive(Of Q)(source As Object, ByRef target As Q) As Boolean
            Dim qt = GetType(Q)
            If Not (qt Is GetType(Boolean) OrElse qt Is GetType(Integer) OrElse qt Is GetType(Double)) Then Return False
            If Not (TypeOf source Is Boolean OrElse TypeOf source Is Integer OrElse TypeOf source Is Double) Then Return False
            target = DirectCast(Convert.ChangeType(source, qt, Globalization.CultureInfo.InvariantCulture), Q)
            Return True
        End Function

        ''' <summary>item as a T: itself when it is one, else the goo's CastTo, else a primitive conversion.</summary>
        Friend Function TryCastValue(Of T)(item As Object, ByRef result As T) As Boolean
            If item Is Nothing Then Return False
            If TypeOf item Is T Then
                result = DirectCast(item, T)
                Return True
            End If
            Dim converted As T = Nothing
            Dim goo = TryCast(item, IGH_Goo)
            If (goo IsNot Nothing AndAlso goo.CastTo(converted)) OrElse TryChangePrimitive(item, converted) Then
                result = converted
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Converts item to T: item itself when it is a T, else the goo's CastTo, else a new T's CastFrom
        ''' (geometric goo types go through GH_Convert.ToGeometricGoo).
        ''' </summary>
        Friend Function TryConvert(Of T)(item As Object, ByRef result As T) As Boolean
            If item Is Nothing Then Return False
            If TryCastValue(item, result) Then Return True
            Dim tt = GetType(T)
            If Not GetType(IGH_Goo).IsAssignableFrom(tt) Then Return False
            If tt.IsInterface OrElse tt.IsAbstract Then
                Dim geometric As Object = GH_Convert.ToGeometricGoo(item)
                If Not TypeOf geometric Is T Then Return False
                result = DirectCast(geometric, T)
                Return True
            End If
            If tt.GetConstructor(Type.EmptyTypes) Is Nothing Then Return False
            Dim fresh = DirectCast(Activator.CreateInstance(tt), IGH_Goo)
            If Not fresh.CastFrom(item) Then Return False
            result = DirectCast(CObj(fresh), T)
            Return True
        End Function

    End Module

End Namespace

Namespace Grasshopper.Rhinoceros.Model

    ''' <summary>An object of a model (block) definition, holding one geometry.</summary>
    Public Class ModelObject

        Public Sub New(geometry As GeometryBase)
            Me.Geometry = geometry
        End Sub

        Public ReadOnly Property Geometry As GeometryBase

        Public ReadOnly Property ObjectType As ObjectType
            Get
                ' Every geometry other than a block instance reports ObjectType.None here, while a
                ' curve, Brep or mesh in Rhino reports its own object type.
                Return If(TypeOf Geometry Is InstanceReferenceGeometry, ObjectType.InstanceReference, ObjectType.None)
            End Get
        End Property

        Public Function GetBoundingBox(xform As Transform) As BoundingBox
            If Geometry Is Nothing Then Return BoundingBox.Empty
            Dim g = Geometry.Duplicate()
            g.Transform(xform)
            Return g.GetBoundingBox(True)
        End Function

    End Class

    ''' <summary>A model (block) definition: its Rhino definition id and the objects it holds.</summary>
    Public Class ModelInstanceDefinition

        Public Sub New(id As Guid)
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As Guid?

        Public ReadOnly Property Objects As New List(Of ModelObject)()

    End Class

End Namespace
