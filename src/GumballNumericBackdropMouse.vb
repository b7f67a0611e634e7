Imports System.ComponentModel
Imports Rhino.UI

''' <summary>
''' Shared mouse-down tap for Gumball forms (text boxes, attributes, sliders, tag boxes, clipping box faces).
''' If any of them consumes the backdrop click, the mouse-down is cancelled.
''' </summary>
Friend NotInheritable Class GumballNumericBackdropMouse
    Inherits MouseCallback

    ''' <summary>
    ''' Single shared instance; the private constructor prevents a second callback from being
    ''' registered.
    ''' </summary>
    Friend Shared ReadOnly Instance As New GumballNumericBackdropMouse()

    Private Sub New()
    End Sub

    Friend Sub EnsureEnabled()
        If Not [Enabled] Then
            [Enabled] = True
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
        ' OrElse stops at the first form that consumes the click, so the forms after it are not
        ' asked on that mouse-down.
        If FormTextBox.ConsumeBackdropMouseDown() OrElse FormAttributes.ConsumeBackdropMouseDown() OrElse
               FormTextTagBox.ConsumeBackdropMouseDown() OrElse FormCurveSliderBox.ConsumeBackdropMouseDown() OrElse
               FormClippingBoxFaceBox.ConsumeBackdropMouseDown() Then
            ' Cancelling keeps the click from reaching the viewport and the model.
            e.Cancel = True
        End If
    End Sub

End Class
