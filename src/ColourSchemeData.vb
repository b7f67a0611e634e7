''' <summary>
''' Reusable colour package: text / edge / fill / body colours and width metrics that can override gumball defaults.
''' Any category may be omitted; omitted categories defer to the next level down the theme chain.
''' </summary>
Public Structure ColourSchemeData
    ''' <summary>
    ''' Each colour or metric is paired with a Has flag, and the value counts only when that flag is
    ''' True; a default structure has every flag False, so it overrides nothing.
    ''' </summary>
    Public TextDefault As Color
    Public HasTextDefault As Boolean
    Public TextHover As Color
    Public HasTextHover As Boolean
    Public TextClicked As Color
    Public HasTextClicked As Boolean

    Public EdgeDefault As Color
    Public HasEdgeDefault As Boolean
    Public EdgeHover As Color
    Public HasEdgeHover As Boolean
    Public EdgeClicked As Color
    Public HasEdgeClicked As Boolean

    Public FillDefault As Color
    Public HasFillDefault As Boolean
    Public FillHover As Color
    Public HasFillHover As Boolean
    Public FillClicked As Color
    Public HasFillClicked As Boolean

    Public BodyColour As Color
    Public HasBodyColour As Boolean
    Public GeometryEdgeColour As Color
    Public HasGeometryEdgeColour As Boolean

    Public CurveThickness As Integer
    Public HasCurveThickness As Boolean
    Public WireThickness As Integer
    Public HasWireThickness As Boolean
    Public DashScale As Double
    Public HasDashScale As Boolean
    Public HandleThickness As Integer
    Public HasHandleThickness As Boolean
    ''' <summary>
    ''' DrawOnTop is itself a Boolean, so HasDrawOnTop is what tells an explicit False apart from no
    ''' override at all.
    ''' </summary>
    Public DrawOnTop As Boolean
    Public HasDrawOnTop As Boolean

    ''' <summary>
    ''' Checks only the eleven colour flags (three each for text, edge and fill, plus body and
    ''' geometry edge); the thickness, dash scale and draw-on-top flags are ignored here.
    ''' </summary>
    Public Function HasAnyColour() As Boolean
        Return HasTextDefault OrElse HasTextHover OrElse HasTextClicked OrElse
            HasEdgeDefault OrElse HasEdgeHover OrElse HasEdgeClicked OrElse
            HasFillDefault OrElse HasFillHover OrElse HasFillClicked OrElse
            HasBodyColour OrElse HasGeometryEdgeColour
    End Function

    ''' <summary>
    ''' Widens HasAnyColour with the five metric flags, so it is True when any one of the sixteen
    ''' categories is set.
    ''' </summary>
    Public Function HasAny() As Boolean
        Return HasAnyColour() OrElse HasCurveThickness OrElse HasWireThickness OrElse HasDashScale OrElse
            HasHandleThickness OrElse HasDrawOnTop
    End Function

    ''' <summary>
    ''' Returning Me from a structure gives the caller a value copy, so changing the result leaves
    ''' the original untouched.
    ''' </summary>
    Public Function Duplicate() As ColourSchemeData
        Return Me
    End Function

    ''' <summary>
    ''' Counts set flags rather than values; for example, with only TextDefault and HasDrawOnTop set
    ''' (DrawOnTop False), the result is "Colour Scheme (2 set)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim n As Integer = 0
        If HasTextDefault Then n += 1
        If HasTextHover Then n += 1
        If HasTextClicked Then n += 1
        If HasEdgeDefault Then n += 1
        If HasEdgeHover Then n += 1
        If HasEdgeClicked Then n += 1
        If HasFillDefault Then n += 1
        If HasFillHover Then n += 1
        If HasFillClicked Then n += 1
        If HasBodyColour Then n += 1
        If HasGeometryEdgeColour Then n += 1
        If HasCurveThickness Then n += 1
        If HasWireThickness Then n += 1
        If HasDashScale Then n += 1
        If HasHandleThickness Then n += 1
        If HasDrawOnTop Then n += 1
        Return "Colour Scheme (" & n.ToString() & " set)"
    End Function
End Structure
