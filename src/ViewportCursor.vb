Imports Grasshopper
Imports Rhino
Imports Rhino.Display

''' <summary>
''' Where the mouse is in the Rhino views: the last pick Rhino reported, and the screen cursor mapped
''' into a view.
''' </summary>
Friend Module ViewportCursor

    ''' <summary>How long a reported pick counts as recent, in milliseconds.</summary>
    Private Const RecentCallbackMs As Integer = 250

    Private _lastView As RhinoView
    Private _lastPoint As Point
    Private _lastTick As Integer
    Private _hasPick As Boolean

    Friend Sub NotifyRhinoClientPick(view As RhinoView, viewportPoint As Point)
        _lastView = view
        _lastPoint = viewportPoint
        _lastTick = Environment.TickCount
        _hasPick = view IsNot Nothing
    End Sub

    Friend Function HasRecentRhinoCallback() As Boolean
        Return _hasPick AndAlso Environment.TickCount - _lastTick < RecentCallbackMs
    End Function

    Friend Function IsCursorOverGrasshopperUi() As Boolean
        Dim editor = Instances.DocumentEditor
        Return editor IsNot Nothing AndAlso editor.Visible AndAlso editor.Bounds.Contains(Control.MousePosition)
    End Function

    ''' <summary>Maps the screen cursor into the view of doc that contains it.</summary>
    Friend Function TryMapToView(doc As RhinoDoc, ByRef view As RhinoView, ByRef clientPoint As Point, ByRef viewport As RhinoViewport) As Boolean
        view = Nothing
        viewport = Nothing
        If doc Is Nothing Then Return False
        Dim cursor = Control.MousePosition
        For Each v As RhinoView In doc.Views
            If v Is Nothing OrElse Not v.ScreenRectangle.Contains(cursor) Then Continue For
            view = v
            clientPoint = v.ScreenToClient(cursor)
            viewport = v.ActiveViewport
            Return viewport IsNot Nothing
        Next
        Return False
    End Function

End Module
