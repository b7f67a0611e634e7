''' <summary>
''' Consumer kind that ColourSchemeConsumerHints recognises; its component is not part of this program.
''' </summary>
Public Class TextTagComp
End Class
