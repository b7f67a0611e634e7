Imports Rhino.Geometry

''' <summary>
''' Gumball state behind a FormTextBox: the typed value, and the transform a typed number moves
''' along the gumball axis.
''' </summary>
Public Class GhGumball
    ''' <summary>The text typed into the box.</summary>
    Public ValueString As String = String.Empty
    Public Axis As Vector3d = Vector3d.XAxis
    Public Xform As Transform = Transform.Identity
    ''' <summary>The open value box, if any.</summary>
    Public TextBoxForm As FormTextBox

    ''' <summary>A typed number moves the transform that far along the axis; other text changes nothing.</summary>
    Public Sub TransformFromTextBox()
        Dim distance As Double
        If Not Double.TryParse(ValueString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, distance) Then Return
        Xform = Transform.Translation(Axis * distance) * Xform
        ValueString = String.Empty
    End Sub

    Public Sub CancelPendingNumericInput()
        ValueString = String.Empty
    End Sub

    Public Sub ForgetFloatingTextBox()
        TextBoxForm = Nothing
    End Sub

    Public Sub DetachTextBoxForm()
        TextBoxForm = Nothing
    End Sub
End Class
