' Stand-in for RhinoCommon (the CAD host is not available here): only the members GumballGH calls, with plain behaviour.
' This file: viewport mouse callbacks, fed by the mouse events the host sends to a RhinoView.

Imports Rhino.Display

Namespace Rhino.UI

    ''' <summary>Receives viewport mouse events while enabled; enabled callbacks are called in the order they were enabled.</summary>
    Public MustInherit Class MouseCallback

        Friend Enum MouseEventKind
            Down
            Move
            Up
        End Enum

        Private Shared ReadOnly EnabledCallbacks As New List(Of MouseCallback)()

        Public Property Enabled As Boolean
            Get
                Return EnabledCallbacks.Contains(Me)
            End Get
            Set(value As Boolean)
                If value AndAlso Not EnabledCallbacks.Contains(Me) Then
                    EnabledCallbacks.Add(Me)
                ElseIf Not value Then
                    EnabledCallbacks.Remove(Me)
                End If
            End Set
        End Property

        Protected Overridable Sub OnMouseDown(e As MouseCallbackEventArgs)
        End Sub

        Protected Overridable Sub OnMouseMove(e As MouseCallbackEventArgs)
        End Sub

        Protected Overridable Sub OnMouseUp(e As MouseCallbackEventArgs)
        End Sub

        ''' <summary>One event args passed to every enabled callback (one disabled meanwhile is skipped); returns Cancel.</summary>
        Friend Shared Function Send(kind As MouseEventKind, view As RhinoView, button As MouseButtons, clientPoint As System.Drawing.Point) As Boolean
            Dim e As New MouseCallbackEventArgs(view, clientPoint, button)
            For Each callback As MouseCallback In EnabledCallbacks.ToArray()
                If Not callback.Enabled Then Continue For
                Select Case kind
                    Case MouseEventKind.Down : callback.OnMouseDown(e)
                    Case MouseEventKind.Move : callback.OnMouseMove(e)
                    Case Else : callback.OnMouseUp(e)
                End Select
            Next
            Return e.Cancel
        End Function

    End Class

    Public Class MouseCallbackEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Friend Sub New(view As RhinoView, viewportPoint As System.Drawing.Point, button As MouseButtons)
            Me.View = view
            Me.ViewportPoint = viewportPoint
            Me.Button = button
        End Sub

        Public ReadOnly Property View As RhinoView

        ''' <summary>The mouse position in the view's client coordinates.</summary>
        Public ReadOnly Property ViewportPoint As System.Drawing.Point

        Public ReadOnly Property Button As MouseButtons

    End Class

End Namespace
