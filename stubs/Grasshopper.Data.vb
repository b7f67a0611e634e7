' Stand-in for Grasshopper (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. Data trees: paths and branches of goo, kept in the order they were added.

Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Data

    ''' <summary>A branch address such as {0;1}. Paths with the same indices are equal.</summary>
    Public NotInheritable Class GH_Path

        Private ReadOnly _indices As Integer()

        ''' <summary>With no indices the path is {0}.</summary>
        Public Sub New(ParamArray indices As Integer())
            _indices = If(indices Is Nothing OrElse indices.Length = 0, New Integer() {0}, DirectCast(indices.Clone(), Integer()))
        End Sub

        Public Overrides Function ToString() As String
            Return "{" & String.Join(";", _indices) & "}"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, GH_Path)
            Return other IsNot Nothing AndAlso _indices.SequenceEqual(other._indices)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

    End Class

    Public Interface IGH_Structure
        ReadOnly Property Paths As IList(Of GH_Path)
        ReadOnly Property PathCount As Integer
        ReadOnly Property DataCount As Integer
        ReadOnly Property Branch(path As GH_Path) As IList
        Function AllData(skipNulls As Boolean) As IEnumerable(Of IGH_Goo)
    End Interface

    Public Class GH_Structure(Of T As IGH_Goo)
        Implements IGH_Structure

        ''' <summary>
        ''' Paths keep the order in which their branches were first appended, so Paths and AllData
        ''' follow insertion order; the real GH_Structure keeps its branches sorted by path.
        ''' </summary>
        Private ReadOnly _paths As New List(Of GH_Path)()
        Private ReadOnly _branches As New Dictionary(Of GH_Path, List(Of T))()

        Public ReadOnly Property Paths As IList(Of GH_Path) Implements IGH_Structure.Paths
            Get
                Return _paths.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property PathCount As Integer Implements IGH_Structure.PathCount
            Get
                Return _paths.Count
            End Get
        End Property

        Public ReadOnly Property DataCount As Integer Implements IGH_Structure.DataCount
            Get
                Return _branches.Values.Sum(Function(b) b.Count)
            End Get
        End Property

        ''' <summary>The branch at path, or Nothing when there is none.</summary>
        Public ReadOnly Property Branch(path As GH_Path) As List(Of T)
            Get
                Dim items As List(Of T) = Nothing
                _branches.TryGetValue(path, items)
                Return items
            End Get
        End Property

        Private ReadOnly Property UntypedBranch(path As GH_Path) As IList Implements IGH_Structure.Branch
            Get
                Return Branch(path)
            End Get
        End Property

        Public Function PathExists(path As GH_Path) As Boolean
            Return path IsNot Nothing AndAlso _branches.ContainsKey(path)
        End Function

        Public Sub Append(data As T, path As GH_Path)
            Dim items As List(Of T) = Nothing
            If Not _branches.TryGetValue(path, items) Then
                items = New List(Of T)()
                _branches.Add(path, items)
                _paths.Add(path)
            End If
            items.Add(data)
        End Sub

        ''' <summary>All items, branch after branch.</summary>
        Public Function AllData(skipNulls As Boolean) As IEnumerable(Of T)
            Return _paths.SelectMany(Function(p) _branches(p)).Where(Function(item) Not skipNulls OrElse item IsNot Nothing).ToList()
        End Function

        Private Function UntypedAllData(skipNulls As Boolean) As IEnumerable(Of IGH_Goo) Implements IGH_Structure.AllData
            Return AllData(skipNulls).Cast(Of IGH_Goo)().ToList()
        End Function

        ''' <summary>
        ''' Clear is Friend here, whereas the real GH_Structure exposes it publicly.
        ''' </summary>
        Friend Sub Clear()
            _paths.Clear()
            _branches.Clear()
        End Sub

    End Class

End Namespace
