' Saves and restores the clipping box component's toggles, default half-size and per-slot boxes in
' the Grasshopper archive, and supplies the Rhino display conduit that draws them. Each slot is
' written as an origin, X and Y axis vectors, three extents and a key, all under per-index keys,
' and rebuilt in the same index order on read. The conduit draws from the component's live Slots,
' SlotClipDrawables, SectionCurves and SectionFills on every pass. It widens the scene bounds,
' draws each slot's geometry inside six clipping planes, adds section fills and curves, and draws
' the box UI in the foreground. SlotClipDrawables is paired with Slots by index.
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Linq
Partial Public Class ClippingBoxComp
  Inherits GH_Component
  Implements IGH_VariableParameterComponent,
             IZuiBulkHost

#Region "Component IO"
  ''' <summary>
  ''' Only the frame's origin, X axis and Y axis are stored; the Z axis is not written, and Read
  ''' rebuilds the plane from the other two. The component's own keys are written before the base
  ''' data.
  ''' </summary>
  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    writer.SetBoolean("CB_Active", Active)
    writer.SetBoolean("CB_LockUnselected", LockUnselected)
    writer.SetBoolean("CB_FillSections", FillSections)
    writer.SetBoolean("CB_ShowSectionCurves", ShowSectionCurves)
    writer.SetDouble("CB_DefaultHalf", DefaultHalfSize)
    writer.SetInt32("CB_Count", Slots.Count)
    For i As Integer = 0 To Slots.Count - 1
      Dim s As ClippingBoxSlot = Slots(i)
      writer.SetDouble("CB_Ox", i, s.Frame.Origin.X)
      writer.SetDouble("CB_Oy", i, s.Frame.Origin.Y)
      writer.SetDouble("CB_Oz", i, s.Frame.Origin.Z)
      writer.SetDouble("CB_Xx", i, s.Frame.XAxis.X)
      writer.SetDouble("CB_Xy", i, s.Frame.XAxis.Y)
      writer.SetDouble("CB_Xz", i, s.Frame.XAxis.Z)
      writer.SetDouble("CB_Yx", i, s.Frame.YAxis.X)
      writer.SetDouble("CB_Yy", i, s.Frame.YAxis.Y)
      writer.SetDouble("CB_Yz", i, s.Frame.YAxis.Z)
      writer.SetDouble("CB_X0", i, s.X.T0)
      writer.SetDouble("CB_X1", i, s.X.T1)
      writer.SetDouble("CB_Y0", i, s.Y.T0)
      writer.SetDouble("CB_Y1", i, s.Y.T1)
      writer.SetDouble("CB_Z0", i, s.Z.T0)
      writer.SetDouble("CB_Z1", i, s.Z.T1)
      ' A null SourceKey is written as an empty string, so the key always exists for each index,
      ' and Read maps it back to empty.
      writer.SetString("CB_Key", i, If(s.SourceKey, String.Empty))
    Next
    Return MyBase.Write(writer)
  End Function

  ''' <summary>
  ''' Each TryGet leaves its preset local unchanged when the key is missing. A missing key therefore
  ''' gives Active true, LockUnselected true, FillSections false and DefaultHalfSize 10.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Dim b As Boolean = True
    reader.TryGetBoolean("CB_Active", b)
    Active = b
    Dim lockUnsel As Boolean = True
    reader.TryGetBoolean("CB_LockUnselected", lockUnsel)
    LockUnselected = lockUnsel
    Dim fill As Boolean = False
    reader.TryGetBoolean("CB_FillSections", fill)
    FillSections = fill
    Dim showSec As Boolean = True
    ' Unlike the other flags, ShowSectionCurves is only assigned when its key is present, so a
    ' missing key keeps the property's current value.
    If reader.TryGetBoolean("CB_ShowSectionCurves", showSec) Then
      ShowSectionCurves = showSec
    End If

    Dim dh As Double = 10.0
    reader.TryGetDouble("CB_DefaultHalf", dh)
    DefaultHalfSize = dh
    ' Slots is cleared before reading, so a missing, zero or negative count leaves the component
    ' with no slots.
    Slots.Clear()
    Dim n As Integer = 0
    If reader.TryGetInt32("CB_Count", n) AndAlso n > 0 Then
      For i As Integer = 0 To n - 1
        Dim ox As Double = 0
        Dim oy As Double = 0
        Dim oz As Double = 0
        Dim xx As Double = 1
        Dim xy As Double = 0
        Dim xz As Double = 0
        Dim yx As Double = 0
        Dim yy As Double = 1
        Dim yz As Double = 0
        reader.TryGetDouble("CB_Ox", i, ox)
        reader.TryGetDouble("CB_Oy", i, oy)
        reader.TryGetDouble("CB_Oz", i, oz)
        reader.TryGetDouble("CB_Xx", i, xx)
        reader.TryGetDouble("CB_Xy", i, xy)
        reader.TryGetDouble("CB_Xz", i, xz)
        reader.TryGetDouble("CB_Yx", i, yx)
        reader.TryGetDouble("CB_Yy", i, yy)
        reader.TryGetDouble("CB_Yz", i, yz)
        ' If the axis keys are missing, the frame defaults to world X and Y axes at the world
        ' origin. The Plane constructor derives Z from the two given axes.
        Dim fr As New Plane(New Point3d(ox, oy, oz), New Vector3d(xx, xy, xz), New Vector3d(yx, yy, yz))
        ' Missing extents default to -1..1 on every axis, a 2-unit cube centred on the frame
        ' origin.
        Dim xa As Double = -1
        Dim xb As Double = 1
        Dim ya As Double = -1
        Dim yb As Double = 1
        Dim za As Double = -1
        Dim zb As Double = 1
        reader.TryGetDouble("CB_X0", i, xa)
        reader.TryGetDouble("CB_X1", i, xb)
        reader.TryGetDouble("CB_Y0", i, ya)
        reader.TryGetDouble("CB_Y1", i, yb)
        reader.TryGetDouble("CB_Z0", i, za)
        reader.TryGetDouble("CB_Z1", i, zb)
        Dim fk As String = String.Empty
        reader.TryGetString("CB_Key", i, fk)
        Slots.Add(New ClippingBoxSlot() With {
          .Frame = fr,
          .X = New Interval(xa, xb),
          .Y = New Interval(ya, yb),
          .Z = New Interval(za, zb),
          .SourceKey = If(fk, String.Empty)})
      Next
    End If

    Return MyBase.Read(reader)
  End Function

#End Region

#Region "Interaction"

  ''' <summary>
  ''' The six values pair the negative and positive side of each axis. This is the same 0..5 range
  ''' the conduit loops over for face centres and clip normals.
  ''' </summary>
  Private Enum FaceId
    NegX = 0
    PosX = 1
    NegY = 2
    PosY = 3
    NegZ = 4
    PosZ = 5
  End Enum

  ''' <summary>
  ''' A value of -1 means no optional input is selected.
  ''' </summary>
  Private Enum ZuiOptionalKind
    None = -1
    OrientPlane = 0
    Active = 1
    ColourScheme = 2
    SectionCurves = 3
    FillSections = 4
  End Enum

  Private Enum ZuiOptionalOutputKind
    None = -1
    Box = 0
    Planes = 1
  End Enum
#End Region

End Class

''' <summary>
''' Holds only a reference to the component and reads its state on each draw pass, so nothing drawn
''' here is cached between frames.
''' </summary>
Public Class ClippingBoxConduit
    Inherits DisplayConduit

    Private ReadOnly _comp As ClippingBoxComp

    Public Sub New(ByVal comp As ClippingBoxComp)
      _comp = comp
    End Sub

    ''' <summary>
    ''' Rhino's default bounds are always kept. The slot and clip extents are added only when the
    ''' box UI should be drawn, or when clipping is live for the matching document.
    ''' </summary>
    Protected Overrides Sub CalculateBoundingBox(ByVal e As CalculateBoundingBoxEventArgs)
      MyBase.CalculateBoundingBox(e)
      If _comp Is Nothing OrElse e Is Nothing Then Return
      ' For example, with the UI hidden and clipping live but in another document, the second
      ' condition is true and no extents are added.
      If Not _comp.ShouldDrawBoxUi(e.RhinoDoc) AndAlso
         (Not _comp.IsClippingLive() OrElse Not _comp.MatchesPreviewRhinoDoc(e.RhinoDoc)) Then
        Return
      End If
      For Each slot As ClippingBoxSlot In _comp.Slots
        If Not slot.IsValid() Then Continue For
        e.IncludeBoundingBox(slot.ToBox().BoundingBox)
      Next
      ' Include the bounds of the face-clipped pieces so the viewport extents cover them.
      For Each clipBucket As List(Of GeometryBase) In _comp.SlotClipDrawables
        If clipBucket Is Nothing Then Continue For
        For Each pieceGeo As GeometryBase In clipBucket
          If pieceGeo Is Nothing Then Continue For
          ' Each bounding-box query is guarded, so one bad piece cannot abort the whole extents
          ' pass.
          Try
            e.IncludeBoundingBox(pieceGeo.GetBoundingBox(True))
          Catch
          End Try
        Next
      Next
      For Each sc As Curve In _comp.SectionCurves
        If sc IsNot Nothing AndAlso sc.IsValid Then
          Try
            e.IncludeBoundingBox(sc.GetBoundingBox(True))
          Catch
          End Try
        End If
      Next
      For Each fm As Mesh In _comp.SectionFills
        If fm IsNot Nothing AndAlso fm.IsValid Then
          Try
            e.IncludeBoundingBox(fm.GetBoundingBox(True))
          Catch
          End Try
        End If
      Next
    End Sub

    Protected Overrides Sub PostDrawObjects(ByVal e As DrawEventArgs)
      MyBase.PostDrawObjects(e)
      ' Clipped geometry and sections appear only while clipping is live in the document this
      ' component previews.
      If _comp Is Nothing OrElse e Is Nothing OrElse Not _comp.IsClippingLive() OrElse Not _comp.MatchesPreviewRhinoDoc(e.RhinoDoc) Then Return

      For b As Integer = 0 To _comp.Slots.Count - 1
        Dim slot As ClippingBoxSlot = _comp.Slots(b)
        ' The count check skips any slot whose index has no matching drawables list.
        If Not slot.IsValid() OrElse b >= _comp.SlotClipDrawables.Count Then Continue For
        Dim geoms As List(Of GeometryBase) = _comp.SlotClipDrawables(b)
        If geoms Is Nothing OrElse geoms.Count = 0 Then Continue For

        ' The added plane ids are recorded so that Finally removes exactly those planes, even if
        ' adding one or drawing fails partway. Clipping is then switched off so the next slot and
        ' the section drawing are not cut by this slot's planes.
        Dim held As New List(Of Integer)(6)
        Try
          e.Display.EnableClippingPlanes(True)
          For f As Integer = 0 To 5
            held.Add(e.Display.AddClippingPlane(slot.FaceCenter(f), slot.FaceClipNormal(f)))
          Next
          _comp.DrawClipGeometry(e.Display, geoms, slot)
        Finally
          e.Display.EnableClippingPlanes(False)
          For idx As Integer = held.Count - 1 To 0 Step -1
            Try
              e.Display.RemoveClippingPlane(held(idx))
            Catch
            End Try
          Next
        End Try
      Next

      ' Fills and curves are drawn after clipping is disabled, and fills come first so the curves
      ' sit on top of them.
      _comp.DrawSectionFills(e.Display)
      _comp.DrawSectionCurves(e.Display)
    End Sub

    Protected Overrides Sub DrawForeground(ByVal e As DrawEventArgs)
      MyBase.DrawForeground(e)
      If _comp Is Nothing OrElse e Is Nothing OrElse Not _comp.ShouldDrawBoxUi(e.RhinoDoc) OrElse _comp.Slots.Count = 0 Then Return
      ' Clipping is turned off so the box UI handles are not hidden by any planes still active.
      Try
        e.Display.EnableClippingPlanes(False)
      Catch
      End Try
      Dim vp As Rhino.Display.RhinoViewport = Nothing
      Try
        ' If the viewport cannot be read, vp stays Nothing and DrawBoxUi receives Nothing.
        If e.Viewport IsNot Nothing Then vp = e.Viewport
      Catch
      End Try
      _comp.DrawBoxUi(e.Display, vp)
    End Sub
  End Class
