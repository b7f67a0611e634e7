' Stand-in for GH_IO (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. The archive is in memory.

Namespace GH_IO.Serialization

    ''' <summary>
    ''' Only the setters this program calls are declared here; the real GH_IWriter has many more,
    ''' including SetString without an index and methods that create child chunks.
    ''' </summary>
    Public Interface GH_IWriter
        Sub SetBoolean(name As String, value As Boolean)
        Sub SetBoolean(name As String, index As Integer, value As Boolean)
        Sub SetInt32(name As String, value As Integer)
        Sub SetInt32(name As String, index As Integer, value As Integer)
        Sub SetDouble(name As String, value As Double)
        Sub SetDouble(name As String, index As Integer, value As Double)
        Sub SetString(name As String, index As Integer, value As String)
    End Interface

    Public Interface GH_IReader
        Function TryGetBoolean(name As String, ByRef value As Boolean) As Boolean
        Function TryGetBoolean(name As String, index As Integer, ByRef value As Boolean) As Boolean
        Function TryGetInt32(name As String, ByRef value As Integer) As Boolean
        Function TryGetInt32(name As String, index As Integer, ByRef value As Integer) As Boolean
        Function TryGetDouble(name As String, ByRef value As Double) As Boolean
        Function TryGetDouble(name As String, index As Integer, ByRef value As Double) As Boolean
        Function TryGetString(name As String, index As Integer, ByRef value As String) As Boolean
    End Interface

    ''' <summary>An in-memory archive: values are kept by name and index, and read back as written.</summary>
    Public Class GH_LooseChunk
        Implements GH_IWriter, GH_IReader

        ''' <summary>
        ''' Values live only in this dictionary, keyed by name and index; unlike the real
        ''' GH_LooseChunk, the stub cannot serialise them to XML or binary.
        ''' </summary>
        Private ReadOnly _items As New Dictionary(Of String, Object)()

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Private Shared Function Key(name As String, index As Integer) As String
            Return name & "|" & index.ToString()
        End Function

        Private Sub SetItem(name As String, index As Integer, value As Object)
            _items(Key(name, index)) = value
        End Sub

        Private Function TryGetItem(Of T)(name As String, index As Integer, ByRef value As T) As Boolean
            Dim stored As Object = Nothing
            If Not _items.TryGetValue(Key(name, index), stored) OrElse Not TypeOf stored Is T Then Return False
            value = DirectCast(stored, T)
            Return True
        End Function

        Public Sub SetBoolean(name As String, value As Boolean) Implements GH_IWriter.SetBoolean
            SetItem(name, -1, value)
        End Sub

        Public Sub SetBoolean(name As String, index As Integer, value As Boolean) Implements GH_IWriter.SetBoolean
            SetItem(name, index, value)
        End Sub

        Public Sub SetInt32(name As String, value As Integer) Implements GH_IWriter.SetInt32
            SetItem(name, -1, value)
        End Sub

        Public Sub SetInt32(name As String, index As Integer, value As Integer) Implements GH_IWriter.SetInt32
            SetItem(name, index, value)
        End Sub

        Public Sub SetDouble(name As String, value As Double) Implements GH_IWriter.SetDouble
            SetItem(name, -1, value)
        End Sub

        Public Sub SetDouble(name As String, index As Integer, value As Double) Implements GH_IWriter.SetDouble
            SetItem(name, index, value)
        End Sub

        Public Sub SetString(name As String, index As Integer, value As String) Implements GH_IWriter.SetString
            SetItem(name, index, value)
        End Sub

        Public Function TryGetBoolean(name As String, ByRef value As Boolean) As Boolean Implements GH_IReader.TryGetBoolean
            Return TryGetItem(name, -1, value)
        End Function

        Public Function TryGetBoolean(name As String, index As Integer, ByRef value As Boolean) As Boolean Implements GH_IReader.TryGetBoolean
            Return TryGetItem(name, index, value)
        End Function

        Public Function TryGetInt32(name As String, ByRef value As Integer) As Boolean Implements GH_IReader.TryGetInt32
            Return TryGetItem(name, -1, value)
        End Function

        Public Function TryGetInt32(name As String, index As Integer, ByRef value As Integer) As Boolean Implements GH_IReader.TryGetInt32
            Return TryGetItem(name, index, value)
        End Function

        Public Function TryGetDouble(name As String, ByRef value As Double) As Boolean Implements GH_IReader.TryGetDouble
            Return TryGetItem(name, -1, value)
        End Function

        Public Function TryGetDouble(name As String, index As Integer, ByRef value As Double) As Boolean Implements GH_IReader.TryGetDouble
            Return TryGetItem(name, index, value)
        End Function

        Public Function TryGetString(name As String, index As Integer, ByRef value As String) As Boolean Implements GH_IReader.TryGetString
            Return TryGetItem(name, index, value)
        End Function

    End Class

End Namespace
