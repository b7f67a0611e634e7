' Builds a Grasshopper component that turns each branch of a geometry tree into an oriented
' clipping volume and shows it in Rhino viewports with interactive handles. Lifecycle hooks
' (added, removed, unloaded, lock change, after solve, preview expiry) all lead to
' SyncInteraction, which switches the mouse handler and the display conduit on or off and redraws
' open Rhino documents only when one of them changes. The per-slot lists and caches are shared
' state read by those helpers, which the constructor creates with a reference back to this
' component; ShutDownInteraction disables the helpers and disposes the caches. Optional inputs and
' outputs are recognised purely by nickname and kept in a fixed canonical order, so insert and
' remove indices are computed from which nicknames are present. The icon is an embedded image
' resampled to 24x24, with a drawn fallback.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry

Partial Public Class ClippingBoxComp
    Inherits GH_Component
    Implements IGH_VariableParameterComponent, IZuiBulkHost

    ''' <summary>
    ''' Only G is a fixed input, so optional inputs start at index 1; every output is optional, so
    ''' output positions start at 0.
    ''' </summary>
    Private Const BaseInputCount As Integer = 1
    Private Const BaseOutputCount As Integer = 0

    'One entry per output slot (0-based); each slot defines a clipping volume.
    Friend Slots As New List(Of ClippingBoxSlot)

    Friend SlotPaths As New List(Of GH_Path)
    'Per-slot list of drawable geometry to clip.
    Friend SlotClipDrawables As New List(Of List(Of GeometryBase))
    'Cached section curves of all slots.
    Friend SectionCurves As New List(Of Curve)
    'Cached section fill meshes of all slots.
    Friend SectionFills As New List(Of Mesh)

    ''' <summary>Slot index currently under the mouse; -1 when none.</summary>
    Friend HoverSlot As Integer = -1

    ''' <summary>
    ''' Starts at -1, the same value HoverSlot uses for none.
    ''' </summary>
    Friend HoverFace As Integer = -1

    Friend HoverCorner As Integer = -1

    ''' <summary>
    ''' IsClippingLive returns False while this is off; SyncInteraction's conduit decision does not
    ''' read it.
    ''' </summary>
    Friend Active As Boolean = True
    ''' <summary>
    ''' When True, IsSelectionAllowedForViewport requires the component to be selected before the
    ''' mouse handler is enabled; the clipping conduit ignores this flag.
    ''' </summary>
    Friend LockUnselected As Boolean = True
    'Current default halfsize of slots
    Friend DefaultHalfSize As Double = ClippingBoxComp.PlanarGripPickPixels
    Friend Scheme As ColourSchemeData
    Friend HasScheme As Boolean = False
    'Flag for the overall 'Fill Sections' function being enabled by the Right-Click menu
    Friend FillSections As Boolean = False
    'Flag for the overall 'Show Section Curves' function being enabled by the Right-Click menu
    Friend ShowSectionCurves As Boolean = True

    ''' <summary>
    ''' Read-only to callers; written by SetPreviewRhinoDoc and cleared in RemovedFromDocument.
    ''' MatchesPreviewRhinoDoc falls back to the Grasshopper document's Rhino document when this is
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property PreviewRhinoDoc As RhinoDoc
        Get
            Return _previewRhinoDoc
        End Get
    End Property
    Friend BoxMouse As ClippingBoxMouse
    Friend ClipConduit As ClippingBoxConduit
    ''' <summary>
    ''' While this is non-Nothing, SyncInteraction keeps hover polling off even if interaction is
    ''' otherwise wanted.
    ''' </summary>
    Friend FaceTextBox As FormClippingBoxFaceBox = Nothing
    Private _previewRhinoDoc As RhinoDoc = Nothing

    Private Const HandlePixels As Double = 14.0
    Private Const CornerHandlePixels As Double = 9.0
    Private Const PlanarGripPixels As Double = 18.0
    'Base pick radius of planar grips
    Private Const PlanarGripPickPixels As Double = 10.0
    Private Const MinBoxScreenPixelsForHandles As Double = 56.0
    Private Const MinHalfExtent As Double = 0.000001

    ''' <summary>
    ''' Arguments are alpha, red, green, blue; WireOrange and SectionCurveColor hold the same value,
    ''' and alpha below 255 makes HandleFill, CornerFill and ClipGeomColor slightly translucent.
    ''' </summary>
    Friend Shared ReadOnly WireOrange As Color = Color.FromArgb(255, 255, 140, 0)
    Friend Shared ReadOnly HandleFill As Color = Color.FromArgb(230, 255, 140, 0)
    Friend Shared ReadOnly HandleHoverFill As Color = Color.FromArgb(255, 255, 196, 0)
    Friend Shared ReadOnly HandleEdge As Color = Color.FromArgb(255, 120, 53, 0)
    Friend Shared ReadOnly CornerFill As Color = Color.FromArgb(240, 255, 170, 40)
    Friend Shared ReadOnly CornerHoverFill As Color = Color.FromArgb(255, 255, 220, 80)
    Friend Shared ReadOnly SectionCurveColor As Color = Color.FromArgb(255, 255, 140, 0)
    Friend Shared ReadOnly ClipGeomColor As Color = Color.FromArgb(220, 90, 160, 200)

    Friend Sub SetPreviewRhinoDoc(doc As RhinoDoc)
        _previewRhinoDoc = doc
    End Sub

    ''' <summary>
    ''' Registers the component under Params &gt; Util; the mouse handler and conduit are created
    ''' here with a reference to this instance, so they exist before any document hook calls
    ''' SyncInteraction.
    ''' </summary>
    Public Sub New()
        MyBase.New("Clipping Box", "ClipBox",
                   "Oriented clipping boxes from geometry or planes (one per G tree branch). Optional Pl sets the plane used to build each branch bounding box. Draws clipped G plus optional section curves/fills; zoom for Pl, Active, Cs, Sc, Fs, Box, and Planes.",
                   "Params", "Util")
        BoxMouse = New ClippingBoxMouse(Me)
        ClipConduit = New ClippingBoxConduit(Me)
    End Sub

    Public Overrides Sub CreateAttributes()
        ' Replaces the default attributes with the component-specific ones.
        m_attributes = New ClippingBoxCompAtt(Me)
    End Sub

#Region "Icon"

    ''' <summary>
    ''' Manifest resource names carry the assembly's root namespace prefix, so a renamed namespace
    ''' or file makes the lookup return Nothing and the fallback icon is used.
    ''' </summary>
    Private Shared ReadOnly IconResourceName As String = "GumballGH.ClippingBoxIcon.png"

    Private Shared _icon As Bitmap

    Private Shared Function LoadEmbeddedIcon() As Bitmap
        Try
            ' A missing resource yields a Nothing stream and the drawn fallback; any exception
            ' while decoding the image is also caught and falls back.
            Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(IconResourceName)
                If stream Is Nothing Then Return BuildFallbackIcon24x24()
                Using src As Image = Image.FromStream(stream)
                    ' The source is resampled into a fresh 24x24 ARGB bitmap, so any source size
                    ' works; only this copy is returned, and the source image is disposed with its
                    ' Using block.
                    Dim bmp As New Bitmap(24, 24, PixelFormat.Format32bppArgb)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.Transparent)
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                        g.DrawImage(src, New Rectangle(0, 0, 24, 24))
                    End Using
                    Return bmp
                End Using
            End Using
        Catch
            Return BuildFallbackIcon24x24()
        End Try
    End Function

    ''' <summary>
    ''' Fallback Icon. Drawn in 24x24 space.
    ''' </summary>
    Private Shared Function BuildFallbackIcon24x24() As Bitmap
        ' Draws a translucent box front face from (4,5) to (18,17), back edges offset by (+3,-2)
        ' for depth, and four dots centred on the face's edge midpoints, e.g. the ellipse at (9,3)
        ' size 4 is centred at (11,5), the middle of the top edge.
        Dim bmp As New Bitmap(24, 24, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using fill As New SolidBrush(Color.FromArgb(60, 56, 189, 248))
                g.FillRectangle(fill, 4, 5, 14, 12)
            End Using
            Using pen As New Pen(Color.FromArgb(255, 14, 116, 144), 1.5F)
                g.DrawRectangle(pen, 4, 5, 14, 12)
            End Using
            Using pen As New Pen(Color.FromArgb(200, 14, 116, 144), 1.0F)
                g.DrawLine(pen, 18, 5, 21, 3)
                g.DrawLine(pen, 18, 17, 21, 15)
                g.DrawLine(pen, 4, 5, 7, 3)
                g.DrawLine(pen, 7, 3, 21, 3)
                g.DrawLine(pen, 21, 3, 21, 15)
            End Using
            Using fill As New SolidBrush(Color.FromArgb(255, 251, 191, 36))
                g.FillEllipse(fill, 9, 3, 4, 4)
                g.FillEllipse(fill, 9, 15, 4, 4)
                g.FillEllipse(fill, 2, 9, 4, 4)
                g.FillEllipse(fill, 16, 9, 4, 4)
            End Using
        End Using
        Return bmp
    End Function

    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            ' Loaded once into a Shared field, so all instances reuse the same bitmap after the
            ' first request.
            If _icon Is Nothing Then _icon = LoadEmbeddedIcon()
            Return _icon
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            ' Grasshopper identifies this component type in saved definitions by this GUID;
            ' changing it stops existing files from resolving the component.
            Return New Guid("{b3e7a1c9-4f2d-4a8e-9c1b-7d5e6f0a2b84}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

#End Region

    ' Parameters
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        ' Tree access lets each branch become one slot; the input is required, and an unwired G
        ' disables both the box UI and clipping.
        pManager.AddParameter(New Param_Geometry() With {
            .Name = "Geometry",
            .NickName = "G",
            .Description = "Geometry, planes, blocks, or Mimic/Objectify-style objects. One clipping box per tree branch (list).",
            .Access = GH_ParamAccess.tree,
            .Optional = False})
    End Sub

    ''' <summary>
    ''' No fixed outputs; B and P are added only through the variable-parameter logic below.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    End Sub

    Public Overrides ReadOnly Property IsPreviewCapable As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Property Locked As Boolean
        Get
            Return MyBase.Locked
        End Get
        Set(value As Boolean)
            ' SyncInteraction runs right after the base setter so locking turns the mouse handler
            ' and conduit off at once instead of waiting for the next solve.
            MyBase.Locked = value
            SyncInteraction()
        End Set
    End Property

    Public Overrides Sub AddedToDocument(document As GH_Document)
        MyBase.AddedToDocument(document)
        ' Runs after the base call and before the document hooks and the first SyncInteraction, so
        ' the first sync sees the final inputs.
        StripObsoleteSizeInput()
        ViewportPreview.EnsureGrasshopperDocumentHooks(document)
        SyncInteraction()
    End Sub

    Public Overrides Sub RemovedFromDocument(document As GH_Document)
        ' Shuts interaction down before the preview document reference is cleared and before the
        ' base removal.
        ShutDownInteraction()
        _previewRhinoDoc = Nothing
        MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext)
        MyBase.DocumentContextChanged(document, context)
        ' Only the Unloaded context shuts down; later SyncInteraction calls, such as the one after
        ' a solve, turn interaction back on.
        If context = GH_DocumentContext.Unloaded Then
            ShutDownInteraction()
        End If
    End Sub

    Private Sub ShutDownInteraction()
        ' The face text box is closed first so no open editor outlives the disabled mouse handler.
        CloseFaceTextBoxIfAny()
        If BoxMouse IsNot Nothing Then
            BoxMouse.Enabled = False
            BoxMouse.SetHoverPollActive(False)
        End If
        ' Captured before disabling so the redraw below happens only when clipped geometry was
        ' actually on screen; redraw exceptions are swallowed so teardown always completes.
        Dim wasClipOn As Boolean = ClipConduit IsNot Nothing AndAlso ClipConduit.Enabled
        If ClipConduit IsNot Nothing Then ClipConduit.Enabled = False
        DisposeSlotClipDrawables()
        DisposeSectionCurves()
        DisposeSectionFills()
        If wasClipOn Then
            Try
                ViewportPreview.RedrawAllOpenRhinoDocuments()
            Catch
            End Try
        End If
    End Sub

    Protected Overrides Sub AfterSolveInstance()
        MyBase.AfterSolveInstance()
        ' Slot validity and input wiring can change with each solution, so interaction is
        ' re-evaluated after every solve.
        SyncInteraction()
    End Sub

    Public Overrides Sub ExpirePreview(redraw As Boolean)
        MyBase.ExpirePreview(redraw)
        ' Preview toggles change IsEffectivelyPreviewed, which both the mouse and conduit
        ' decisions depend on.
        SyncInteraction()
    End Sub

    ''' <summary>
    ''' Stricter than SyncInteraction's conduit check: it also requires Active and an enabled
    ''' Grasshopper document. Cheap field checks run before the document and viewport queries.
    ''' </summary>
    Friend Function IsClippingLive() As Boolean
        If Locked OrElse Not Active Then Return False
        If Not AnySlotValid() Then Return False
        If Params.Input.Count = 0 OrElse Params.Input(0).SourceCount = 0 Then Return False
        Dim doc = OnPingDocument()
        If doc Is Nothing OrElse Not doc.Enabled Then Return False
        If Not ViewportPreview.IsLinkedRhinoDocumentActive(Me) Then Return False
        Return ViewportPreview.IsEffectivelyPreviewed(Me)
    End Function

    Friend Function MatchesPreviewRhinoDoc(doc As RhinoDoc) As Boolean
        If doc Is Nothing Then Return False
        Dim compDoc = PreviewRhinoDoc
        If compDoc Is Nothing Then
            Dim ghDoc = OnPingDocument()
            If ghDoc IsNot Nothing Then compDoc = ghDoc.RhinoDocument
        End If
        If compDoc Is Nothing Then Return False
        ' Reference equality: only the same RhinoDoc instance matches, never an equal-looking one.
        Return Object.ReferenceEquals(compDoc, doc)
    End Function

    ''' <summary>
    ''' Per Rhino document: the box UI appears only for the document linked to this component, and
    ''' only while its Grasshopper document is the active canvas document.
    ''' </summary>
    Friend Function ShouldDrawBoxUi(doc As RhinoDoc) As Boolean
        If Locked Then Return False
        If Not AnySlotValid() Then Return False
        If Params.Input.Count = 0 OrElse Params.Input(0).SourceCount = 0 Then Return False
        Dim ghDoc = OnPingDocument()
        If ghDoc Is Nothing OrElse Not ghDoc.Enabled Then Return False
        If Not ViewportPreview.IsActiveGrasshopperCanvasDocument(ghDoc) Then Return False
        If Not ViewportPreview.IsEffectivelyPreviewed(Me) Then Return False
        Return MatchesPreviewRhinoDoc(doc)
    End Function

    Friend Sub SyncInteraction()
        ' Runs first so the linked-document check below sees the current preview document.
        ViewportPreview.EnsurePreviewRhinoDoc(Me)
        Dim ep = ViewportPreview.IsEffectivelyPreviewed(Me)
        Dim linkOk = ViewportPreview.IsLinkedRhinoDocumentActive(Me)
        Dim slotsOk = AnySlotValid()
        ' Differs from wantClip only by the selection rule. Example: LockUnselected True and the
        ' component unselected gives wantBox False but wantClip True, so clipping stays visible
        ' while the handles are inert.
        Dim wantBox = Not Locked AndAlso
                      IsSelectionAllowedForViewport() AndAlso
                      ep AndAlso
                      linkOk AndAlso
                      slotsOk AndAlso
                      Params.Input.Count > 0 AndAlso
                      Params.Input(0).SourceCount > 0

        If Not wantBox Then
            ' Whenever interaction is not wanted, an open face editor is closed so it cannot act
            ' on a box that is no longer interactive.
            CloseFaceTextBoxIfAny()
        End If

        Dim mouseToggled As Boolean = False
        If BoxMouse IsNot Nothing Then
            ' Enabled is written only on an actual change, and mouseToggled records it so the
            ' redraw below can also cover handle appearance changes.
            If BoxMouse.Enabled <> wantBox Then
                BoxMouse.Enabled = wantBox
                mouseToggled = True
            End If
        End If
        If BoxMouse IsNot Nothing Then
            ' Hover polling pauses while the face text box is open, so hover state stays fixed
            ' during editing.
            BoxMouse.SetHoverPollActive(wantBox AndAlso FaceTextBox Is Nothing)
        End If

        Dim wantClip = Not Locked AndAlso
                       ep AndAlso
                       linkOk AndAlso
                       slotsOk AndAlso
                       Params.Input.Count > 0 AndAlso
                       Params.Input(0).SourceCount > 0
        If ClipConduit IsNot Nothing Then
            Dim clipChanged = ClipConduit.Enabled <> wantClip
            If clipChanged Then
                ClipConduit.Enabled = wantClip
            End If
            ' Redrawing only when the conduit or mouse state flipped avoids a full redraw on every
            ' solve; redraw exceptions are swallowed.
            If clipChanged OrElse mouseToggled Then
                Try
                    ViewportPreview.RedrawAllOpenRhinoDocuments()
                Catch
                End Try
            End If
        End If
    End Sub

    Private Function IsSelectionAllowedForViewport() As Boolean
        If Locked Then Return False
        If Not LockUnselected Then Return True
        ' Without attributes the selection cannot be read, so interaction is refused.
        Return Attributes IsNot Nothing AndAlso Attributes.Selected
    End Function

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)
        ' The checked state mirrors the current field; the menu only toggles the field, and per
        ' the tooltips the Sc and Fs inputs take precedence when wired.
        With GH_DocumentObject.Menu_AppendItem(menu, "Section curves", AddressOf Menu_SectionCurves, True, ShowSectionCurves)
            .ToolTipText = "Compute and draw box ∩ G section curves. Turn off to skip BrepBrep intersections (fastest). Same as optional Sc input when that is not wired."
        End With
        With GH_DocumentObject.Menu_AppendItem(menu, "Fill sections", AddressOf Menu_FillSections, True, FillSections)
            .ToolTipText = "Fill clipped cross-sections (planar caps). Same as optional Fs input when that is not wired."
        End With

        GH_DocumentObject.Menu_AppendItem(menu, "Lock unselected", AddressOf Menu_LockUnselected, True, LockUnselected)

        ZuiBulkOps.AppendMenu(menu, Me)
    End Sub

    Private Sub Menu_SectionCurves()
        ' The undo record is taken before the toggle so undo restores the previous value; the full
        ' solution is expired because section curves are computed during solving.
        RecordUndoEvent("Section curves")
        ShowSectionCurves = Not ShowSectionCurves
        ExpireSolution(True)
    End Sub

    Private Sub Menu_FillSections()
        RecordUndoEvent("Fill sections")
        FillSections = Not FillSections
        ExpireSolution(True)
    End Sub

    Private Sub Menu_LockUnselected()
        RecordUndoEvent("Lock unselected")
        LockUnselected = Not LockUnselected
        ' Synced before expiring so mouse enablement follows the new setting immediately, even
        ' before the solution finishes.
        SyncInteraction()
        ExpireSolution(True)
    End Sub

    ' Optional parameters
    ' Order: Pl, A, Cs, Sc, Fs (plane, active, colour scheme, section curves, fill sections). Nick-based
    ' positions are derived from that canonical list.

    Private Shared ReadOnly ZuiCanonicalOrder() As ZuiOptionalKind = {
        ZuiOptionalKind.OrientPlane,
        ZuiOptionalKind.Active,
        ZuiOptionalKind.ColourScheme,
        ZuiOptionalKind.SectionCurves,
        ZuiOptionalKind.FillSections
    }

    ''' <summary>
    ''' B precedes P; with BaseOutputCount 0 the first optional output sits at index 0.
    ''' </summary>
    Private Shared ReadOnly ZuiOutputOrder() As ZuiOptionalOutputKind = {
        ZuiOptionalOutputKind.Box,
        ZuiOptionalOutputKind.Planes
    }

    ''' <summary>
    ''' Case-insensitive and first match wins; renaming a parameter's nickname changes whether it is
    ''' recognised as an optional input. Returns -1 when absent.
    ''' </summary>
    Private Function FindInputIndexByNick(nick As String) As Integer
        For i = 0 To Params.Input.Count - 1
            If String.Equals(Params.Input(i).NickName, nick, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Function FindOutputIndexByNick(nick As String) As Integer
        For i = 0 To Params.Output.Count - 1
            If String.Equals(Params.Output(i).NickName, nick, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Shared Function NickNameForZuiKind(kind As ZuiOptionalKind) As String
        Select Case kind
            Case ZuiOptionalKind.OrientPlane : Return "Pl"
            Case ZuiOptionalKind.Active : Return "A"
            Case ZuiOptionalKind.ColourScheme : Return "Cs"
            Case ZuiOptionalKind.SectionCurves : Return "Sc"
            Case ZuiOptionalKind.FillSections : Return "Fs"
            Case Else : Return String.Empty
        End Select
    End Function

    Private Shared Function NickNameForZuiOutput(kind As ZuiOptionalOutputKind) As String
        Select Case kind
            Case ZuiOptionalOutputKind.Box : Return "B"
            Case ZuiOptionalOutputKind.Planes : Return "P"
            Case Else : Return String.Empty
        End Select
    End Function

    Private Function HasZuiInput(kind As ZuiOptionalKind) As Boolean
        ' None is excluded because its nickname maps to an empty string.
        If kind = ZuiOptionalKind.None Then Return False
        Return FindInputIndexByNick(NickNameForZuiKind(kind)) >= 0
    End Function

    Private Function HasZuiOutput(kind As ZuiOptionalOutputKind) As Boolean
        If kind = ZuiOptionalOutputKind.None Then Return False
        Return FindOutputIndexByNick(NickNameForZuiOutput(kind)) >= 0
    End Function

    ''' <summary>
    ''' Returns the first canonical kind not yet present. Example: with Pl and Cs present it returns
    ''' Active; with all five present it returns None.
    ''' </summary>
    Private Function NextZuiKindToInsert() As ZuiOptionalKind
        For Each k In ZuiCanonicalOrder
            If Not HasZuiInput(k) Then Return k
        Next
        Return ZuiOptionalKind.None
    End Function

    Private Function NextZuiOutputToInsert() As ZuiOptionalOutputKind
        For Each k In ZuiOutputOrder
            If Not HasZuiOutput(k) Then Return k
        Next
        Return ZuiOptionalOutputKind.None
    End Function

    ''' <summary>
    ''' Counts present kinds that precede the requested one. Example: Pl and Sc present, inserting
    ''' Cs: idx starts at 1, Pl adds 1 to reach 2, Active is absent, then Cs returns 2, landing
    ''' between Pl and Sc. A kind outside the list appends at the end.
    ''' </summary>
    Private Function CanonicalInsertIndex(kind As ZuiOptionalKind) As Integer
        Dim idx = BaseInputCount
        For Each k In ZuiCanonicalOrder
            If k = kind Then Return idx
            If HasZuiInput(k) Then idx += 1
        Next
        Return Math.Max(BaseInputCount, Params.Input.Count)
    End Function

    Private Function CanonicalOutputInsertIndex(kind As ZuiOptionalOutputKind) As Integer
        Dim idx = BaseOutputCount
        For Each k In ZuiOutputOrder
            If k = kind Then Return idx
            If HasZuiOutput(k) Then idx += 1
        Next
        Return Math.Max(BaseOutputCount, Params.Output.Count)
    End Function

    ''' <summary>
    ''' Appending at the end inserts the next missing kind; any other index maps to the canonical
    ''' kind at that fixed ordinal, whatever is present. Example: inputs G and Cs, index 1 gives
    ''' ordinal 0, Pl is missing, so Pl is returned.
    ''' </summary>
    Private Function KindToInsertAt(index As Integer) As ZuiOptionalKind
        ' Index 0 (the fixed G input) and indices past the end never accept an insertion.
        If index < BaseInputCount OrElse index > Params.Input.Count Then Return ZuiOptionalKind.None
        If index = Params.Input.Count Then Return NextZuiKindToInsert()
        Dim optI = index - BaseInputCount
        Dim oi As Integer = 0
        For Each k In ZuiCanonicalOrder
            If oi = optI Then
                If Not HasZuiInput(k) Then Return k
                Return ZuiOptionalKind.None
            End If
            oi += 1
        Next
        Return ZuiOptionalKind.None
    End Function

    ''' <summary>
    ''' Same mapping for outputs. Example: no outputs, index 0 equals the count, so Box is returned;
    ''' then index 1 gives Planes.
    ''' </summary>
    Private Function KindToInsertOutputAt(index As Integer) As ZuiOptionalOutputKind
        If index < BaseOutputCount OrElse index > Params.Output.Count Then Return ZuiOptionalOutputKind.None
        If index = Params.Output.Count Then Return NextZuiOutputToInsert()
        Dim optA = index - BaseOutputCount
        Dim oi As Integer = 0
        For Each k In ZuiOutputOrder
            If oi = optA Then
                If Not HasZuiOutput(k) Then Return k
                Return ZuiOptionalOutputKind.None
            End If
            oi += 1
        Next
        Return ZuiOptionalOutputKind.None
    End Function

    ''' <summary>
    ''' Only parameters at index 1 or later whose nickname matches one of the five optional
    ''' nicknames can be removed, so G is never removable.
    ''' </summary>
    Private Function IsRemovableZuiInput(index As Integer) As Boolean
        If index < BaseInputCount OrElse index >= Params.Input.Count Then Return False
        Dim nick = Params.Input(index).NickName
        For Each k In ZuiCanonicalOrder
            If String.Equals(nick, NickNameForZuiKind(k), StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Function IsRemovableZuiOutput(index As Integer) As Boolean
        If index < BaseOutputCount OrElse index >= Params.Output.Count Then Return False
        Dim nick = Params.Output(index).NickName
        For Each k In ZuiOutputOrder
            If String.Equals(nick, NickNameForZuiOutput(k), StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nicknames here must match NickNameForZuiKind, because the lookup functions identify
    ''' parameters only by nickname.
    ''' </summary>
    Private Function CreateZuiParam(kind As ZuiOptionalKind) As IGH_Param
        Select Case kind
            Case ZuiOptionalKind.OrientPlane
                Dim p As New Param_Plane()
                p.Optional = True
                p.Name = "Plane"
                p.NickName = "Pl"
                p.Description = "Orientation plane for each clipping box. Bounding boxes are built aligned to this plane (one plane per G branch; a single plane broadcasts to all branches). When unset, boxes are world-axis aligned."
                ' Tree access so planes can follow G's branch structure; per the description, a
                ' single plane is broadcast to all branches.
                p.Access = GH_ParamAccess.tree
                Return p
            Case ZuiOptionalKind.Active
                Dim p As New Param_Boolean()
                p.Optional = True
                p.Name = "Active"
                p.NickName = "A"
                p.Description = "When true, draw intersection curves / fills of the box with connected G."
                p.Access = GH_ParamAccess.item
                ' Persistent True means adding A, Sc or Fs starts with the feature on until a wire
                ' or a user value overrides it.
                p.SetPersistentData(True)
                Return p
            Case ZuiOptionalKind.ColourScheme
                Return New Param_ColourScheme() With {
                    .Optional = True,
                    .Name = "Colour Scheme",
                    .NickName = "Cs",
                    .Description = "Colour scheme from the Colour Scheme component. Ed: box dashed wire. Fh: handle default (triangles + corners). Eh: handle hover (triangles + corners). Ec: section curves. Gb/Ge: clipped body/edge. Fd: section fills. Ct/Wt/Ds/Ht and Draw on top are honoured.",
                    .Access = GH_ParamAccess.item}
            Case ZuiOptionalKind.SectionCurves
                Dim p As New Param_Boolean()
                p.Optional = True
                p.Name = "Section Curves"
                p.NickName = "Sc"
                p.Description = "When true, compute and draw box ∩ G section curves (expensive BrepBrep). When false, skip that intersection for the fastest preview (clipped body / fills only)."
                p.Access = GH_ParamAccess.item
                p.SetPersistentData(True)
                Return p
            Case ZuiOptionalKind.FillSections
                Dim p As New Param_Boolean()
                p.Optional = True
                p.Name = "Fill Sections"
                p.NickName = "Fs"
                p.Description = "When true, fill clipped cross-sections (planar caps from box ∩ G) using the colour scheme fill colour when Cs is set."
                p.Access = GH_ParamAccess.item
                p.SetPersistentData(True)
                Return p
            Case Else
                ' None or any unknown kind produces no parameter.
                Return Nothing
        End Select
    End Function

End Class
