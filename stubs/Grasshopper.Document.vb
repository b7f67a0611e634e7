' Stand-in for Grasshopper (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. The document holds components and parameters, solves them in wire order and keeps undo records.

Imports GH_IO.Serialization
Imports Rhino

Namespace Grasshopper.Kernel

    Public Class GH_Document

        Private ReadOnly _objects As New List(Of IGH_DocumentObject)()
        Private _enabled As Boolean = True
        Private _solving As Boolean
        Private _solvePending As Boolean

        Public Event EnabledChanged As EventHandler

        Public Event SolutionEnd(sender As Object, e As GH_SolutionEventArgs)

        Public ReadOnly Property Objects As IList(Of IGH_DocumentObject)
            Get
                Return _objects.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property UndoServer As New GH_UndoServer()

        Public Property RhinoDocument As RhinoDoc

        ''' <summary>A disabled document does not solve; enabling it again starts a new solution.</summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If _enabled = value Then Return
                _enabled = value
                RaiseEvent EnabledChanged(Me, EventArgs.Empty)
                If value Then NewSolution(False)
            End Set
        End Property

        ''' <summary>Adds the object (creating its attributes when missing) and expires it; update also solves.</summary>
        Public Function AddObject(docObject As IGH_DocumentObject, update As Boolean) As Boolean
            If docObject Is Nothing OrElse _objects.Contains(docObject) Then Return False
            If docObject.Attributes Is Nothing Then docObject.CreateAttributes()
            _objects.Add(docObject)
            Dim obj = TryCast(docObject, GH_DocumentObject)
            If obj IsNot Nothing Then obj.OwnerDocument = Me
            docObject.AddedToDocument(Me)
            docObject.ExpireSolution(False)
            If update Then NewSolution(False)
            Return True
        End Function

        ''' <summary>
        ''' Solves every expired object, upstream objects first, then raises SolutionEnd. A call made while a
        ''' solution runs is remembered and solved once after it ends.
        ''' </summary>
        Public Sub NewSolution(expireAllObjects As Boolean)
            If _solving Then
                _solvePending = True
                Return
            End If
            If expireAllObjects Then
                For Each obj In _objects.OfType(Of GH_ActiveObject)()
                    obj.Expired = True
                Next
            End If
            If Not Enabled Then Return
            _solving = True
            Try
                Dim visited As New HashSet(Of GH_ActiveObject)()
                For Each obj In _objects.OfType(Of GH_ActiveObject)().ToList()
                    Solve(obj, visited)
                Next
            Finally
                _solving = False
            End Try
            RaiseEvent SolutionEnd(Me, New GH_SolutionEventArgs())
            If _solvePending Then
                _solvePending = False
                NewSolution(False)
            End If
        End Sub

        Private Shared Sub Solve(obj As GH_ActiveObject, visited As HashSet(Of GH_ActiveObject))
            If Not obj.Expired OrElse Not visited.Add(obj) Then Return
            For Each upstream In obj.UpstreamObjects()
                Solve(upstream, visited)
            Next
            obj.Expired = False
            obj.ComputeData()
        End Sub

    End Class

    ''' <summary>
    ''' Undo records: each keeps an in-memory Write snapshot of one object. Undo reads the newest one back
    ''' into its object and solves again.
    ''' </summary>
    Public Class GH_UndoServer

        Private Class UndoRecord
            Public Name As String
            Public Target As GH_DocumentObject
            Public Snapshot As GH_LooseChunk
        End Class

        Private ReadOnly _records As New List(Of UndoRecord)()

        Public ReadOnly Property UndoCount As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>Record names, oldest first.</summary>
        Public ReadOnly Property UndoNames As List(Of String)
            Get
                Return _records.Select(Function(r) r.Name).ToList()
            End Get
        End Property

        Friend Sub PushUndoRecord(undoName As String, target As GH_DocumentObject)
            Dim snapshot As New GH_LooseChunk(undoName)
            target.Write(snapshot)
            _records.Add(New UndoRecord With {.Name = undoName, .Target = target, .Snapshot = snapshot})
        End Sub

        ''' <summary>Host side: restores the newest record. False when there is none.</summary>
        Public Function Undo() As Boolean
            If _records.Count = 0 Then Return False
            Dim record = _records(_records.Count - 1)
            _records.RemoveAt(_records.Count - 1)
            record.Target.Read(record.Snapshot)
            record.Target.ExpireSolution(True)
            Return True
        End Function

    End Class

End Namespace
