' Stand-in for Grasshopper (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. Parameters: wires in and out, persistent data, and the data of the last solve.

Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel

    ''' <summary>
    ''' A parameter carrying goo of type T. Incoming goo is used as it is when it is a T, else converted
    ''' by a new T's CastFrom. Sources and recipients changes raise ObjectChanged and expire the solution.
    ''' </summary>
    Public MustInherit Class GH_Param(Of T As {Class, IGH_Goo})
        Inherits GH_ActiveObject
        Implements IGH_Param, IGH_ParamData

        Private ReadOnly _sources As New List(Of IGH_Param)()
        Private ReadOnly _recipients As New List(Of IGH_Param)()
        Private ReadOnly _volatileData As New GH_Structure(Of T)()

        Protected Sub New(tag As GH_InstanceDescription)
            MyBase.New(tag)
        End Sub

        Public Property Access As GH_ParamAccess Implements IGH_Param.Access

        Public Property [Optional] As Boolean Implements IGH_Param.Optional

        Public ReadOnly Property Sources As IList(Of IGH_Param) Implements IGH_Param.Sources
            Get
                Return _sources.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property SourceCount As Integer Implements IGH_Param.SourceCount
            Get
                Return _sources.Count
            End Get
        End Property

        Public ReadOnly Property Recipients As IList(Of IGH_Param) Implements IGH_Param.Recipients
            Get
                Return _recipients.AsReadOnly()
            End Get
        End Property

        ''' <summary>The data used when nothing is wired in.</summary>
        Public ReadOnly Property PersistentData As New GH_Structure(Of T)()

        ''' <summary>The data of the last solve.</summary>
        Public ReadOnly Property VolatileData As IGH_Structure Implements IGH_Param.VolatileData
            Get
                Return _volatileData
            End Get
        End Property

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_FloatingParamAttributes(Me)
        End Sub

        Public Sub AddSource(source As IGH_Param) Implements IGH_Param.AddSource
            If source Is Nothing OrElse _sources.Contains(source) Then Return
            _sources.Add(source)
            DirectCast(source, IGH_ParamData).AddRecipient(Me)
            OnObjectChanged()
            ExpireSolution(False)
        End Sub

        Public Sub RemoveSource(source As IGH_Param) Implements IGH_Param.RemoveSource
            If Not _sources.Remove(source) Then Return
            DirectCast(source, IGH_ParamData).RemoveRecipient(Me)
            OnObjectChanged()
            ExpireSolution(False)
        End Sub

        Public Sub RemoveAllSources() Implements IGH_Param.RemoveAllSources
            For Each source In _sources.ToList()
                RemoveSource(source)
            Next
        End Sub

        ''' <summary>Replaces the persistent data with the values (goo or plain values), all in path {0}.</summary>
        Public Sub SetPersistentData(ParamArray values As Object())
            PersistentData.Clear()
            For Each v In values
                Dim item As T = Nothing
                If GooConversion.TryConvert(v, item) Then PersistentData.Append(item, New GH_Path(0))
            Next
        End Sub

        Friend Overrides Function UpstreamObjects() As List(Of GH_ActiveObject)
            Return TopLevelsOf(_sources)
        End Function

        Friend Overrides Function DownstreamObjects() As List(Of GH_ActiveObject)
            Return TopLevelsOf(_recipients)
        End Function

        ''' <summary>A parameter on its own in the document solves by collecting its data.</summary>
        Friend Overrides Sub ComputeData()
            ClearRuntimeMessages()
            CollectData()
        End Sub

        Private Sub ClearData() Implements IGH_ParamData.ClearData
            _volatileData.Clear()
        End Sub

        ''' <summary>The sources' data when wired, else the persistent data.</summary>
        Private Sub CollectData() Implements IGH_ParamData.CollectData
            ClearData()
            If _sources.Count = 0 Then
                For Each path In PersistentData.Paths
                    For Each item In PersistentData.Branch(path)
                        _volatileData.Append(item, path)
                    Next
                Next
                Return
            End If
            For Each source In _sources
                Dim data = source.VolatileData
                For Each path In data.Paths
                    For Each item In data.Branch(path)
                        AppendData(item, path)
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' A failed conversion stores Nothing silently in this stub, unlike Grasshopper, which also
        ''' adds a runtime message naming the failed conversion.
        ''' </summary>
        Private Sub AppendData(item As Object, path As GH_Path) Implements IGH_ParamData.AppendData
            Dim value As T = Nothing
            GooConversion.TryConvert(item, value)
            _volatileData.Append(value, path)
        End Sub

        Private Sub AddRecipient(recipient As IGH_Param) Implements IGH_ParamData.AddRecipient
            If _recipients.Contains(recipient) Then Return
            _recipients.Add(recipient)
            OnObjectChanged()
        End Sub

        Private Sub RemoveRecipient(recipient As IGH_Param) Implements IGH_ParamData.RemoveRecipient
            If _recipients.Remove(recipient) Then OnObjectChanged()
        End Sub

    End Class

End Namespace

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_Geometry
        Inherits GH_Param(Of IGH_GeometricGoo)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Geometry", "Geo", "Generic geometry", "Params", "Geometry"))
        End Sub
    End Class

    Public Class Param_Plane
        Inherits GH_Param(Of GH_Plane)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Planes", "Params", "Geometry"))
        End Sub
    End Class

    Public Class Param_Box
        Inherits GH_Param(Of GH_Box)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Box", "Box", "Boxes", "Params", "Geometry"))
        End Sub
    End Class

    Public Class Param_Boolean
        Inherits GH_Param(Of GH_Boolean)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Booleans", "Params", "Primitive"))
        End Sub
    End Class

    Public Class Param_Integer
        Inherits GH_Param(Of GH_Integer)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Integer", "Int", "Integers", "Params", "Primitive"))
        End Sub
    End Class

    Public Class Param_Number
        Inherits GH_Param(Of GH_Number)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Number", "Num", "Numbers", "Params", "Primitive"))
        End Sub
    End Class

    Public Class Param_Colour
        Inherits GH_Param(Of GH_Colour)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Colour", "Col", "Colours", "Params", "Primitive"))
        End Sub
    End Class

End Namespace
