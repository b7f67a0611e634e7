' Declares a hidden Grasshopper parameter that holds GH_ColourScheme values, identified by a fixed
' GUID. Its icon is drawn in code on first request and cached in a shared field.
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Grasshopper.Kernel

Public Class Param_ColourScheme
    Inherits GH_Param(Of GH_ColourScheme)

    ''' <summary>
    ''' Shared by all instances of the parameter; stays Nothing until the Icon getter first runs.
    ''' </summary>
    Private Shared _icon As Bitmap

    Public Sub New()
        MyBase.New(New GH_InstanceDescription("Colour Scheme", "Cs", "Colour scheme (text / edge / surface × idle / hover / clicked).", "Params", "Util"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            ' Grasshopper identifies the parameter type by this GUID in saved documents, so
            ' changing it stops existing files from resolving it.
            Return New Guid("{c4e8a1f2-9b3d-4e7a-8c1f-2d6a5b9e4f70}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Hidden exposure keeps the parameter off the component tabs.
            Return GH_Exposure.hidden
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            If _icon Is Nothing Then _icon = BuildParamIcon24x24()
            Return _icon
        End Get
    End Property

    Private Shared Function BuildParamIcon24x24() As Bitmap
        Dim bmp As New Bitmap(24, 24, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Dim cFill() As Color = {
                Color.FromArgb(255, 38, 38, 38),
                Color.FromArgb(255, 245, 82, 0),
                Color.FromArgb(180, 55, 165, 255)
            }
            ' Three bars stacked with a 7-pixel step: tops at y = 3, 10 and 17, each 6 pixels
            ' tall, leaving 1-pixel gaps. The third colour has alpha 180, so it is drawn partly
            ' transparent.
            For i As Integer = 0 To 2
                Using sb As New SolidBrush(cFill(i))
                    g.FillRectangle(sb, 3, 3 + i * 7, 18, 6)
                End Using
            Next
            Using pen As New Pen(Color.FromArgb(255, 50, 50, 50), 1.0F)
                g.DrawRectangle(pen, 2, 2, 19, 19)
            End Using
        End Using
        Return bmp
    End Function

End Class
