''' <summary>
''' Consumer kind that ColourSchemeConsumerHints recognises; its component is not part of this program.
''' </summary>
Public Class ButtonToggleComp

    ''' <summary>Per-slot look that ColourSchemeApply.ApplyToButtonSlot fills from a scheme.</summary>
    Friend Structure ButtonToggleSlotSettings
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
        Public CurveThickness As Integer
        Public HasCurveThickness As Boolean
        Public DrawOnTop As Boolean
        Public HasDrawOnTop As Boolean
    End Structure

End Class
