''' <summary>
''' Consumer kind that ColourSchemeConsumerHints recognises; its component is not part of this program.
''' </summary>
Public Class CurveSliderComp
End Class
