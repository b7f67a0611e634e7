' Wraps ColourSchemeData as a Grasshopper goo value so colour schemes can pass between parameters.
' Duplicate and CastFrom both route the inner data through ColourSchemeData.Duplicate before
' wrapping or assigning it. CastTo answers two shapes of request: the bare ColourSchemeData or the
' wrapper itself.
Imports Grasshopper.Kernel.Types

Public Class GH_ColourScheme
    Inherits GH_Goo(Of ColourSchemeData)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal data As ColourSchemeData)
        MyBase.New(data)
    End Sub

    ''' <summary>
    ''' The new wrapper is built around Value.Duplicate(), not around Value itself.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
        Return New GH_ColourScheme(Value.Duplicate())
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "Colour Scheme"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
        Get
            Return "Idle / hover / clicked colours for text, edges, and surfaces."
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Value.ToString()
    End Function

    ''' <summary>
    ''' Only another GH_ColourScheme is accepted, and its value passes through Duplicate before
    ''' assignment.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
        If source Is Nothing Then Return False
        Dim cs = TryCast(source, GH_ColourScheme)
        If cs IsNot Nothing Then
            Value = cs.Value.Duplicate()
            Return True
        End If
        Return False
    End Function

    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
        ' The data type is tested first, so a target of type Object receives the inner
        ' ColourSchemeData rather than this wrapper.
        If GetType(Q).IsAssignableFrom(GetType(ColourSchemeData)) Then
            target = CType(CType(Value, Object), Q) : Return True
        ElseIf GetType(Q).IsAssignableFrom(GetType(GH_ColourScheme)) Then
            target = CType(CType(Me, Object), Q) : Return True
        Else : Return False
        End If
    End Function

End Class
