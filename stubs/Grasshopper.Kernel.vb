' Stand-in for Grasshopper (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. Kernel: document objects, components, their parameter lists, data access and conversions.

Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Rhino.Geometry

Namespace Grasshopper.Kernel

    ''' <summary>
    ''' GH_ParamAccess has only item and tree in this stub, unlike Grasshopper, whose enum also has
    ''' list.
    ''' </summary>
    Public Enum GH_ParamAccess
        item
        tree
    End Enum

    Public Enum GH_ParameterSide
        Input
        Output
    End Enum

    Public Enum GH_Exposure
        primary
        secondary
        hidden
    End Enum

    ''' <summary>
    ''' Only Blank and Warning exist in this stub, unlike Grasshopper, which also has the Remark and
    ''' Error levels.
    ''' </summary>
    Public Enum GH_RuntimeMessageLevel
        Blank
        Warning
    End Enum

    Public Enum GH_DocumentContext
        Unloaded
    End Enum

    Public Enum GH_Conversion
        Both
    End Enum

    Public Class GH_ObjectChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class GH_SolutionEventArgs
        Inherits EventArgs
    End Class

    Public Class GH_InstanceDescription

        Friend ReadOnly Name As String
        Friend ReadOnly NickName As String
        Friend ReadOnly Description As String
        Friend ReadOnly Category As String
        Friend ReadOnly SubCategory As String

        Public Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            Me.Name = name
            Me.NickName = nickname
            Me.Description = description
            Me.Category = category
            Me.SubCategory = subCategory
        End Sub

    End Class

    Public Interface IGH_Attributes
        Property Bounds As RectangleF
        Property Selected As Boolean
        ReadOnly Property DocObject As IGH_DocumentObject
        ReadOnly Property Parent As IGH_Attributes
        ReadOnly Property GetTopLevel As IGH_Attributes
        Sub ExpireLayout()
    End Interface

    Public Interface IGH_DocumentObject
        Event ObjectChanged(sender As IGH_DocumentObject, e As GH_ObjectChangedEventArgs)
        Property Name As String
        Property NickName As String
        Property Description As String
        ReadOnly Property InstanceGuid As Guid
        Property Attributes As IGH_Attributes
        Sub CreateAttributes()
        Function OnPingDocument() As GH_Document
        Sub AddedToDocument(document As GH_Document)
        Sub RemovedFromDocument(document As GH_Document)
        Sub ExpireSolution(recompute As Boolean)
    End Interface

    Public Interface IGH_ActiveObject
        Inherits IGH_DocumentObject
        Property Locked As Boolean
    End Interface

    Public Interface IGH_Component
        Inherits IGH_ActiveObject
        ReadOnly Property Params As GH_ComponentParamServer
    End Interface

    Public Interface IGH_Param
        Inherits IGH_ActiveObject
        Property Access As GH_ParamAccess
        Property [Optional] As Boolean
        ReadOnly Property Sources As IList(Of IGH_Param)
        ReadOnly Property SourceCount As Integer
        ReadOnly Property Recipients As IList(Of IGH_Param)
        ReadOnly Property VolatileData As IGH_Structure
        Sub AddSource(source As IGH_Param)
        Sub RemoveSource(source As IGH_Param)
        Sub RemoveAllSources()
    End Interface

    Public Interface IGH_VariableParameterComponent
        Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param
        Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Sub VariableParameterMaintenance()
    End Interface

    ''' <summary>What the host does with a parameter's data; GH_Param implements it.</summary>
    Friend Interface IGH_ParamData
        Sub ClearData()
        Sub CollectData()
        Sub AppendData(item As Object, path As GH_Path)
        Sub AddRecipient(recipient As IGH_Param)
        Sub RemoveRecipient(recipient As IGH_Param)
    End Interface

    ''' <summary>Anything placed in a document: names, id, attributes, file and undo state.</summary>
    Public MustInherit Class GH_DocumentObject
        Implements IGH_DocumentObject

        Protected m_attributes As IGH_Attributes

        ''' <summary>Set for objects placed directly in a document.</summary>
        Friend OwnerDocument As GH_Document
        ''' <summary>Set for parameters registered on a component.</summary>
        Friend OwnerComponent As GH_Component

        Protected Sub New(tag As GH_InstanceDescription)
            Name = tag.Name
            NickName = tag.NickName
            Description = tag.Description
            Category = tag.Category
            SubCategory = tag.SubCategory
            InstanceGuid = Guid.NewGuid()
        End Sub

        Public Event ObjectChanged(sender As IGH_DocumentObject, e As GH_ObjectChangedEventArgs) Implements IGH_DocumentObject.ObjectChanged

        Public Property Name As String Implements IGH_DocumentObject.Name
        Public Property NickName As String Implements IGH_DocumentObject.NickName
        Public Property Description As String Implements IGH_DocumentObject.Description
        Public Property Category As String
        Public Property SubCategory As String
        Public ReadOnly Property InstanceGuid As Guid Implements IGH_DocumentObject.InstanceGuid

        Public Property Attributes As IGH_Attributes Implements IGH_DocumentObject.Attributes
            Get
                Return m_attributes
            End Get
            Set(value As IGH_Attributes)
                m_attributes = value
            End Set
        End Property

        Public MustOverride Sub CreateAttributes() Implements IGH_DocumentObject.CreateAttributes

        ''' <summary>
        ''' Gives Guid.Empty unless overridden in this stub, unlike Grasshopper, where ComponentGuid
        ''' is abstract and every object must supply its own id.
        ''' </summary>
        Public Overridable ReadOnly Property ComponentGuid As Guid
            Get
                Return Guid.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overridable ReadOnly Property Icon As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public Function OnPingDocument() As GH_Document Implements IGH_DocumentObject.OnPingDocument
            If OwnerComponent IsNot Nothing Then Return OwnerComponent.OnPingDocument()
            Return OwnerDocument
        End Function

        Public Overridable Sub AddedToDocument(document As GH_Document) Implements IGH_DocumentObject.AddedToDocument
        End Sub

        Public Overridable Sub RemovedFromDocument(document As GH_Document) Implements IGH_DocumentObject.RemovedFromDocument
        End Sub

        Public Overridable Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext)
        End Sub

        ''' <summary>Objects without a solution have nothing to expire.</summary>
        Public Overridable Sub ExpireSolution(recompute As Boolean) Implements IGH_DocumentObject.ExpireSolution
        End Sub

        Public Overridable Sub ExpirePreview(redraw As Boolean)
        End Sub

        Public Overridable Sub OnDisplayExpired(redraw As Boolean)
            If redraw AndAlso Instances.ActiveCanvas IsNot Nothing Then Instances.ActiveCanvas.Invalidate()
        End Sub

        ''' <summary>Keeps a Write snapshot of this object in its document's undo server.</summary>
        Public Sub RecordUndoEvent(undoName As String)
            Dim doc = OnPingDocument()
            If doc IsNot Nothing Then doc.UndoServer.PushUndoRecord(undoName, Me)
        End Sub

        ''' <summary>
        ''' Writes nothing and reports success in this stub, unlike Grasshopper, whose base Write
        ''' stores the object's identity. Read likewise restores nothing here.
        ''' </summary>
        Public Overridable Function Write(writer As GH_IWriter) As Boolean
            Return True
        End Function

        Public Overridable Function Read(reader As GH_IReader) As Boolean
            Return True
        End Function

        Friend Sub OnObjectChanged()
            RaiseEvent ObjectChanged(Me, New GH_ObjectChangedEventArgs())
        End Sub

        Public Shared Sub Menu_AppendSeparator(menu As ToolStripDropDown)
            menu.Items.Add(New ToolStripSeparator())
        End Sub

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler) As ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, True, False)
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler, enabled As Boolean, checked As Boolean) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(text) With {.Enabled = enabled, .Checked = checked}
            If click IsNot Nothing Then AddHandler item.Click, click
            menu.Items.Add(item)
            Return item
        End Function

    End Class

    ''' <summary>A document object that takes part in solutions: expiry, runtime messages, locking.</summary>
    Public MustInherit Class GH_ActiveObject
        Inherits GH_DocumentObject
        Implements IGH_ActiveObject

        Private ReadOnly _messages As New List(Of KeyValuePair(Of GH_RuntimeMessageLevel, String))()

        ''' <summary>True until the object is solved, and again after it expires.</summary>
        Friend Expired As Boolean = True

        Protected Sub New(tag As GH_InstanceDescription)
            MyBase.New(tag)
        End Sub

        Public Overridable Property Locked As Boolean Implements IGH_ActiveObject.Locked

        Public Sub AddRuntimeMessage(level As GH_RuntimeMessageLevel, text As String)
            _messages.Add(New KeyValuePair(Of GH_RuntimeMessageLevel, String)(level, text))
        End Sub

        Public Overridable Sub ClearRuntimeMessages()
            _messages.Clear()
        End Sub

        ''' <summary>The messages of one level added since the last solve started.</summary>
        Public Function RuntimeMessages(level As GH_RuntimeMessageLevel) As IList(Of String)
            Return _messages.Where(Function(m) m.Key = level).Select(Function(m) m.Value).ToList()
        End Function

        ''' <summary>Expires this object and everything downstream; recompute starts a new solution.</summary>
        Public Overrides Sub ExpireSolution(recompute As Boolean)
            ExpireDownstream(New HashSet(Of GH_ActiveObject)())
            If Not recompute Then Return
            Dim doc = OnPingDocument()
            If doc IsNot Nothing Then doc.NewSolution(False)
        End Sub

        ''' <summary>The object a document solves for this one: the owning component of a component's parameter.</summary>
        Friend Function TopLevelObject() As GH_ActiveObject
            If OwnerComponent IsNot Nothing Then Return OwnerComponent
            Return Me
        End Function

        Friend Shared Function TopLevelOf(param As IGH_Param) As GH_ActiveObject
            Dim obj = TryCast(param, GH_ActiveObject)
            Return If(obj Is Nothing, Nothing, obj.TopLevelObject())
        End Function

        Friend Sub ExpireDownstream(visited As HashSet(Of GH_ActiveObject))
            Dim top = TopLevelObject()
            If Not visited.Add(top) Then Return
            top.Expired = True
            For Each downstream In top.DownstreamObjects()
                downstream.ExpireDownstream(visited)
            Next
        End Sub

        ''' <summary>Top-level objects whose outputs this object reads.</summary>
        Friend Overridable Function UpstreamObjects() As List(Of GH_ActiveObject)
            Return New List(Of GH_ActiveObject)()
        End Function

        ''' <summary>Top-level objects that read this object's outputs.</summary>
        Friend Overridable Function DownstreamObjects() As List(Of GH_ActiveObject)
            Return New List(Of GH_ActiveObject)()
        End Function

        ''' <summary>Solves this object once; the document calls it in wire order.</summary>
        Friend Overridable Sub ComputeData()
        End Sub

        Friend Shared Function TopLevelsOf(params As IEnumerable(Of IGH_Param)) As List(Of GH_ActiveObject)
            Return params.Select(Function(p) TopLevelOf(p)).Where(Function(o) o IsNot Nothing).ToList()
        End Function

    End Class

    ''' <summary>A component: input and output parameters and a SolveInstance run once per iteration.</summary>
    Public MustInherit Class GH_Component
        Inherits GH_ActiveObject
        Implements IGH_Component

        Public Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            MyBase.New(New GH_InstanceDescription(name, nickname, description, category, subCategory))
            Params = New GH_ComponentParamServer(Me)
            RegisterInputParams(New GH_InputParamManager(Me))
            RegisterOutputParams(New GH_OutputParamManager(Me))
        End Sub

        Public ReadOnly Property Params As GH_ComponentParamServer Implements IGH_Component.Params

        Public Property Message As String

        Public Property Hidden As Boolean

        Public Overridable ReadOnly Property IsPreviewCapable As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ComponentAttributes(Me)
        End Sub

        Protected MustOverride Sub RegisterInputParams(pManager As GH_InputParamManager)

        Protected MustOverride Sub RegisterOutputParams(pManager As GH_OutputParamManager)

        Protected MustOverride Sub SolveInstance(DA As IGH_DataAccess)

        Protected Overridable Sub BeforeSolveInstance()
        End Sub

        Protected Overridable Sub AfterSolveInstance()
        End Sub

        Protected Overridable Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        End Sub

        ''' <summary>Host side: fills a context menu the way a right-click on the component does.</summary>
        Public Sub AppendMenuItems(menu As ToolStripDropDown)
            AppendAdditionalComponentMenuItems(menu)
        End Sub

        ''' <summary>
        ''' Collects the inputs, then runs SolveInstance once per item iteration: as many times as the
        ''' largest item count among item-access inputs, at least once. A locked component only clears
        ''' its outputs.
        ''' </summary>
        Friend Overrides Sub ComputeData()
            ClearRuntimeMessages()
            For Each p In Params.Output
                DirectCast(p, IGH_ParamData).ClearData()
            Next
            If Locked Then Return
            For Each p In Params.Input
                DirectCast(p, IGH_ParamData).CollectData()
            Next
            BeforeSolveInstance()
            ' The iteration count is the largest flat item count over the item-access inputs, with
            ' branches ignored. Grasshopper instead matches inputs branch by branch along their
            ' data-tree paths. Example: inputs of 3 and 5 items run 5 times, and the shorter one
            ' repeats its third item.
            Dim iterations As Integer = 1
            For Each p In Params.Input
                If p.Access = GH_ParamAccess.item Then iterations = Math.Max(iterations, p.VolatileData.DataCount)
            Next
            Dim access As New GH_IterationDataAccess(Me)
            For i As Integer = 0 To iterations - 1
                access.Iteration = i
                SolveInstance(access)
            Next
            AfterSolveInstance()
        End Sub

        Friend Overrides Function UpstreamObjects() As List(Of GH_ActiveObject)
            Return TopLevelsOf(Params.Input.SelectMany(Function(p) p.Sources))
        End Function

        Friend Overrides Function DownstreamObjects() As List(Of GH_ActiveObject)
            Return TopLevelsOf(Params.Output.SelectMany(Function(p) p.Recipients))
        End Function

        Public Class GH_InputParamManager

            Private ReadOnly _owner As GH_Component

            Friend Sub New(owner As GH_Component)
                _owner = owner
            End Sub

            Public Function AddParameter(parameter As IGH_Param) As Integer
                _owner.Params.RegisterInputParam(parameter)
                Return _owner.Params.Input.Count - 1
            End Function

            Public Function AddIntegerParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, defaultValue As Integer) As Integer
                Dim p As New Param_Integer() With {.Name = name, .NickName = nickname, .Description = description, .Access = access}
                p.SetPersistentData(defaultValue)
                Return AddParameter(p)
            End Function

            Public Function AddBooleanParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, defaultValue As Boolean) As Integer
                Dim p As New Param_Boolean() With {.Name = name, .NickName = nickname, .Description = description, .Access = access}
                p.SetPersistentData(defaultValue)
                Return AddParameter(p)
            End Function

            Public Function Param(index As Integer) As IGH_Param
                Return _owner.Params.Input(index)
            End Function

        End Class

        Public Class GH_OutputParamManager

            Private ReadOnly _owner As GH_Component

            Friend Sub New(owner As GH_Component)
                _owner = owner
            End Sub

            Public Function AddParameter(parameter As IGH_Param) As Integer
                _owner.Params.RegisterOutputParam(parameter)
                Return _owner.Params.Output.Count - 1
            End Function

        End Class

    End Class

    ''' <summary>The input and output parameters of one component.</summary>
    Public Class GH_ComponentParamServer

        Private ReadOnly _owner As GH_Component

        Friend Sub New(owner As GH_Component)
            _owner = owner
        End Sub

        Public ReadOnly Property Input As New List(Of IGH_Param)()

        Public ReadOnly Property Output As New List(Of IGH_Param)()

        Public Sub RegisterInputParam(param As IGH_Param)
            RegisterInputParam(param, Input.Count)
        End Sub

        Public Sub RegisterInputParam(param As IGH_Param, index As Integer)
            Attach(param)
            Input.Insert(Math.Max(0, Math.Min(index, Input.Count)), param)
        End Sub

        Public Sub RegisterOutputParam(param As IGH_Param)
            RegisterOutputParam(param, Output.Count)
        End Sub

        Public Sub RegisterOutputParam(param As IGH_Param, index As Integer)
            Attach(param)
            Output.Insert(Math.Max(0, Math.Min(index, Output.Count)), param)
        End Sub

        ''' <summary>Removes the input and its wires.</summary>
        Public Function UnregisterInputParameter(param As IGH_Param) As Boolean
            If Not Input.Remove(param) Then Return False
            param.RemoveAllSources()
            Detach(param)
            Return True
        End Function

        ''' <summary>Removes the output and its wires.</summary>
        Public Function UnregisterOutputParameter(param As IGH_Param) As Boolean
            If Not Output.Remove(param) Then Return False
            For Each recipient In param.Recipients.ToList()
                recipient.RemoveSource(param)
            Next
            Detach(param)
            Return True
        End Function

        ''' <summary>Nothing in this host listens for parameter-list changes.</summary>
        Public Sub OnParametersChanged()
        End Sub

        Private Sub Attach(param As IGH_Param)
            DirectCast(param, GH_DocumentObject).OwnerComponent = _owner
            param.Attributes = New GH_LinkedParamAttributes(param, _owner)
        End Sub

        Private Sub Detach(param As IGH_Param)
            DirectCast(param, GH_DocumentObject).OwnerComponent = Nothing
            param.Attributes = Nothing
        End Sub

    End Class

    Public Interface IGH_DataAccess
        Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean
        Function GetDataTree(Of T As IGH_Goo)(index As Integer, ByRef tree As GH_Structure(Of T)) As Boolean
        Function SetData(index As Integer, data As Object) As Boolean
        Function SetDataTree(index As Integer, tree As IGH_Structure) As Boolean
    End Interface

    ''' <summary>
    ''' Data access for one iteration. Item reads take the iteration's item, a shorter input repeating its
    ''' last item; tree reads get all data; item writes append to path {0}.
    ''' </summary>
    Friend Class GH_IterationDataAccess
        Implements IGH_DataAccess

        Private ReadOnly _owner As GH_Component

        Friend Iteration As Integer

        Friend Sub New(owner As GH_Component)
            _owner = owner
        End Sub

        Public Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean Implements IGH_DataAccess.GetData
            If index < 0 OrElse index >= _owner.Params.Input.Count Then Return False
            Dim items = _owner.Params.Input(index).VolatileData.AllData(False).ToList()
            If items.Count = 0 Then Return False
            Dim value As T = Nothing
            If Not GooConversion.TryConvert(items(Math.Min(Iteration, items.Count - 1)), value) Then Return False
            destination = value
            Return True
        End Function

        Public Function GetDataTree(Of T As IGH_Goo)(index As Integer, ByRef tree As GH_Structure(Of T)) As Boolean Implements IGH_DataAccess.GetDataTree
            If index < 0 OrElse index >= _owner.Params.Input.Count Then Return False
            Dim source = _owner.Params.Input(index).VolatileData
            Dim result As New GH_Structure(Of T)()
            For Each path In source.Paths
                For Each item In source.Branch(path)
                    Dim value As T = Nothing
                    GooConversion.TryConvert(item, value)
                    result.Append(value, path)
                Next
            Next
            tree = result
            Return True
        End Function

        Public Function SetData(index As Integer, data As Object) As Boolean Implements IGH_DataAccess.SetData
            If index < 0 OrElse index >= _owner.Params.Output.Count Then Return False
            ' Every item written lands in path {0} in this stub, unlike Grasshopper, which gives
            ' each iteration's output a path taken from the matched input paths.
            DirectCast(_owner.Params.Output(index), IGH_ParamData).AppendData(data, New GH_Path(0))
            Return True
        End Function

        Public Function SetDataTree(index As Integer, tree As IGH_Structure) As Boolean Implements IGH_DataAccess.SetDataTree
            If index < 0 OrElse index >= _owner.Params.Output.Count OrElse tree Is Nothing Then Return False
            Dim target = DirectCast(_owner.Params.Output(index), IGH_ParamData)
            For Each path In tree.Paths
                For Each item In tree.Branch(path)
                    target.AppendData(item, path)
                Next
            Next
            Return True
        End Function

    End Class

    ''' <summary>Conversions between goo, geometry and model objects.</summary>
    Public NotInheritable Class GH_Convert

        Private Sub New()
        End Sub

        Public Shared Function ToGeometryBase(data As Object) As GeometryBase
            If TypeOf data Is GeometryBase Then Return DirectCast(data, GeometryBase)
            If TypeOf data Is ModelObject Then Return DirectCast(data, ModelObject).Geometry
            If TypeOf data Is GH_Point Then Return New Rhino.Geometry.Point(DirectCast(data, GH_Point).Value)
            If TypeOf data Is GH_Box Then Return Brep.CreateFromBox(DirectCast(data, GH_Box).Value)
            Dim geometry As GeometryBase = Nothing
            Dim goo = TryCast(data, IGH_Goo)
            If goo IsNot Nothing AndAlso goo.CastTo(geometry) Then Return geometry
            Return Nothing
        End Function

        ''' <summary>
        ''' Types not tested here give Nothing in this stub, whereas Grasshopper also wraps further
        ''' geometry such as surfaces and extrusions.
        ''' </summary>
        Public Shared Function ToGeometricGoo(data As Object) As IGH_GeometricGoo
            If TypeOf data Is IGH_GeometricGoo Then Return DirectCast(data, IGH_GeometricGoo)
            If TypeOf data Is ModelObject Then Return ToGeometricGoo(DirectCast(data, ModelObject).Geometry)
            If TypeOf data Is Rhino.Geometry.Point Then Return New GH_Point(DirectCast(data, Rhino.Geometry.Point).Location)
            If TypeOf data Is Curve Then Return New GH_Curve(DirectCast(data, Curve))
            If TypeOf data Is Brep Then Return New GH_Brep(DirectCast(data, Brep))
            If TypeOf data Is Mesh Then Return New GH_Mesh(DirectCast(data, Mesh))
            If TypeOf data Is InstanceReferenceGeometry Then Return New GH_InstanceReference(DirectCast(data, InstanceReferenceGeometry))
            If TypeOf data Is Point3d Then Return New GH_Point(DirectCast(data, Point3d))
            If TypeOf data Is Plane Then Return New GH_Plane(DirectCast(data, Plane))
            If TypeOf data Is Box Then Return New GH_Box(DirectCast(data, Box))
            Return Nothing
        End Function

        Public Shared Function ToGHInstanceReference_Primary(data As Object, ByRef target As GH_InstanceReference) As Boolean
            If TypeOf data Is ModelObject Then data = DirectCast(data, ModelObject).Geometry
            If TypeOf data Is GH_InstanceReference Then
                target = DirectCast(data, GH_InstanceReference)
                Return True
            End If
            If TypeOf data Is InstanceReferenceGeometry Then
                target = New GH_InstanceReference(DirectCast(data, InstanceReferenceGeometry))
                Return True
            End If
            Return False
        End Function

        Public Shared Function ToPoint3d(data As Object, ByRef target As Point3d, conversion As GH_Conversion) As Boolean
            If TypeOf data Is Point3d Then
                target = DirectCast(data, Point3d)
                Return True
            End If
            If TypeOf data Is Rhino.Geometry.Point Then
                target = DirectCast(data, Rhino.Geometry.Point).Location
                Return True
            End If
            ' The conversion argument is ignored in this stub, unlike Grasshopper, where it limits
            ' which conversions are tried.
            Dim goo = TryCast(data, IGH_Goo)
            Return goo IsNot Nothing AndAlso goo.CastTo(target)
        End Function

    End Class

End Namespace
