' Stand-in for Grasshopper (the CAD host is not available here): only the members GumballGH calls, with plain
' behaviour. GUI: the canvas (a WinForms control), its mouse and tooltip events, the zoom fade, and the
' attributes that place document objects on the canvas.

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper

    ''' <summary>The editor and canvas in use; the host sets them.</summary>
    Public NotInheritable Class Instances

        Private Sub New()
        End Sub

        Public Shared Property ActiveCanvas As GH_Canvas

        Public Shared Property DocumentEditor As GH_DocumentEditor

    End Class

    Public NotInheritable Class CentralSettings

        Private Sub New()
        End Sub

        ''' <summary>Canvas zoom from which zoomable (ZUI) details show.</summary>
        Public Shared Property CanvasZuiZoomLevel As Single = 1.5F

    End Class

End Namespace

Namespace Grasshopper.GUI

    Public Class GH_DocumentEditor
        Inherits Form
    End Class

    Public Class GH_CanvasMouseEvent
        Inherits EventArgs

        Public Sub New(canvasLocation As PointF, button As MouseButtons)
            Me.CanvasLocation = canvasLocation
            Me.Button = button
        End Sub

        Public ReadOnly Property CanvasLocation As PointF

        Public ReadOnly Property Button As MouseButtons

    End Class

    Public Class GH_TooltipDisplayEventArgs
        Inherits EventArgs

        Public Property Title As String

        Public Property Text As String

        Public Property Description As String

    End Class

End Namespace

Namespace Grasshopper.GUI.Canvas

    Public Enum GH_CanvasChannel
        Wires
        Objects
    End Enum

    Public Enum GH_ObjectResponse
        Ignore
        Handled
    End Enum

    Public Enum GH_FadePhase
        Rest
        From
    End Enum

    Public Class GH_Viewport

        Public Property Zoom As Single = 1.0F

    End Class

    ''' <summary>The canvas: a WinForms control showing one document through a viewport.</summary>
    Public Class GH_Canvas
        Inherits Control

        Public Property Document As GH_Document

        Public ReadOnly Property Viewport As New GH_Viewport()

    End Class

    ''' <summary>
    ''' Fades in at a canvas zoom level. The fade is immediate: after Evaluate, FadeAlpha is 255 when the
    ''' canvas zoom reaches the level and 0 below it, and the phase stays at rest.
    ''' </summary>
    Public Class GH_FadeAnimation

        Private ReadOnly _zoomLevel As Single

        Public Sub New(zoomLevel As Single, duration As Integer)
            _zoomLevel = zoomLevel
            Me.Duration = duration
        End Sub

        Public Property Duration As Integer

        Public ReadOnly Property Phase As GH_FadePhase = GH_FadePhase.Rest

        Public ReadOnly Property FadeAlpha As Integer

        Public Sub Evaluate(canvas As GH_Canvas)
            _FadeAlpha = If(canvas IsNot Nothing AndAlso canvas.Viewport.Zoom >= _zoomLevel, 255, 0)
        End Sub

    End Class

End Namespace

Namespace Grasshopper.Kernel.Attributes

    ''' <summary>Where an object sits on the canvas and how it answers the mouse; the base answers nothing.</summary>
    Public MustInherit Class GH_Attributes(Of T As IGH_DocumentObject)
        Implements IGH_Attributes

        Protected Sub New(owner As T)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Owner As T

        Public ReadOnly Property DocObject As IGH_DocumentObject Implements IGH_Attributes.DocObject
            Get
                Return Owner
            End Get
        End Property

        Public Overridable ReadOnly Property Parent As IGH_Attributes Implements IGH_Attributes.Parent
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property GetTopLevel As IGH_Attributes Implements IGH_Attributes.GetTopLevel
            Get
                If Parent Is Nothing Then Return Me
                Return Parent.GetTopLevel
            End Get
        End Property

        Public Property Bounds As RectangleF Implements IGH_Attributes.Bounds

        Public Overridable Property Selected As Boolean Implements IGH_Attributes.Selected

        Public Overridable Sub ExpireLayout() Implements IGH_Attributes.ExpireLayout
        End Sub

        Public Overridable Function IsPickRegion(point As PointF) As Boolean
            Return Bounds.Contains(point)
        End Function

        Public Overridable Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean
            Return False
        End Function

        Public Overridable Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

        Public Overridable Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
            e.Title = Owner.Name
            e.Text = Owner.Description
        End Sub

        Protected Overridable Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
        End Sub

        ''' <summary>Host side: draws one channel, as the canvas does when it paints.</summary>
        Public Sub RenderToCanvas(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            Render(canvas, graphics, channel)
        End Sub

    End Class

    ''' <summary>A component on the canvas: a box one row high per parameter, outlined on the Objects channel.</summary>
    Public Class GH_ComponentAttributes
        Inherits GH_Attributes(Of IGH_Component)

        Private Const RowHeight As Single = 20.0F
        Private Const Width As Single = 100.0F

        Public Sub New(component As IGH_Component)
            MyBase.New(component)
            Layout()
        End Sub

        Public Overrides Sub ExpireLayout()
            Layout()
        End Sub

        Private Sub Layout()
            Dim rows = Math.Max(1, Math.Max(Owner.Params.Input.Count, Owner.Params.Output.Count))
            Bounds = New RectangleF(Bounds.X, Bounds.Y, Width, RowHeight * rows)
        End Sub

        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            If channel <> GH_CanvasChannel.Objects OrElse graphics Is Nothing Then Return
            graphics.DrawRectangle(Pens.Black, Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height)
            graphics.DrawString(Owner.NickName, SystemFonts.DefaultFont, Brushes.Black, Bounds.Location)
        End Sub

    End Class

    ''' <summary>A parameter registered on a component: its parent is the component's attributes.</summary>
    Public Class GH_LinkedParamAttributes
        Inherits GH_Attributes(Of IGH_Param)

        Private ReadOnly _component As IGH_Component

        Friend Sub New(param As IGH_Param, component As IGH_Component)
            MyBase.New(param)
            _component = component
        End Sub

        Public Overrides ReadOnly Property Parent As IGH_Attributes
            Get
                Return _component.Attributes
            End Get
        End Property

    End Class

    ''' <summary>A parameter placed on its own.</summary>
    Public Class GH_FloatingParamAttributes
        Inherits GH_Attributes(Of IGH_Param)

        Public Sub New(param As IGH_Param)
            MyBase.New(param)
        End Sub

    End Class

End Namespace
