Imports System.Collections.Generic
Imports System.Drawing
Imports System.Reflection
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.UI
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Central colour scheme: comp title "Colour Scheme", nickname ColScheme, category Params / Util.
''' Preset is an integer input. <c>Draw on top</c> (<c>Ot</c>) is always present. Remaining optional
''' inputs are <b>owned automatically</b>: the component inspects what it is connected to
''' (Button/Toggle, Selector, Curve Slider, Text Tag, Clipping Box) and SHOWS only the params that consumer reads.
''' With nothing connected, only the base inputs (<c>P</c>, <c>Ot</c>, <c>Sp</c>) are shown. There is deliberately no manual menu for
''' showing/hiding parameters — the layout is derived from the live document each solve.
'''
''' "Show more parameters" / "Hide unused parameters" are provided as the SHARED right-click
''' operation (<see cref="IZuiBulkHost"/> + <c>ZuiBulkOps.AppendMenu</c>): they only add/remove the
''' CC consumer-role inputs that are <b>absent / unused</b>. The base inputs and any other non-colour inputs
''' are NEVER removed — those are not CC consumer roles and don't belong to the bulk operation.
''' </summary>
Public Class ColourSchemeComp
  Inherits GH_Component
  Implements IGH_VariableParameterComponent, IZuiBulkHost

  ''' <summary>
  ''' Count of base inputs P, Ot and Sp. Indices below it are never removed by sync or bulk hide,
  ''' and zui inputs are inserted from it onward.
  ''' </summary>
  Private Const BaseInputCount As Integer = 3

  Private Enum ZuiOptionalKind
    None = -1
    TextDefault
    TextHover
    TextClicked
    EdgeDefault
    EdgeHover
    EdgeClicked
    BodyColour
    GeometryEdgeColour
    FillDefault
    FillHover
    FillClicked
    CurveThickness
    WireThickness
    DashScale
    HandleThickness
  End Enum

  ''' <summary>
  ''' This order drives layout, insertion index and nickname reverse lookup. A kind left out here
  ''' is never added, removed or re-described, even if it has a nickname and a role.
  ''' </summary>
  Private Shared ReadOnly ZuiCanonicalOrder As ZuiOptionalKind() = {
    ZuiOptionalKind.TextDefault,
    ZuiOptionalKind.TextHover,
    ZuiOptionalKind.TextClicked,
    ZuiOptionalKind.EdgeDefault,
    ZuiOptionalKind.EdgeHover,
    ZuiOptionalKind.EdgeClicked,
    ZuiOptionalKind.BodyColour,
    ZuiOptionalKind.GeometryEdgeColour,
    ZuiOptionalKind.FillDefault,
    ZuiOptionalKind.FillHover,
    ZuiOptionalKind.FillClicked,
    ZuiOptionalKind.CurveThickness,
    ZuiOptionalKind.WireThickness,
    ZuiOptionalKind.DashScale,
    ZuiOptionalKind.HandleThickness
  }

  ''' <summary>
  ''' Remembers the P used in the last solve. Menu actions run outside a solve and have no data
  ''' access to read P.
  ''' </summary>
  Private _lastPresetIndex As Integer = 0
  ''' <summary>
  ''' Last Sp value seen, for edge detection. It is written to the file, so a document saved while
  ''' Sp was True does not save again on load.
  ''' </summary>
  Private _prevSavePulse As Boolean = False

  ' Fingerprint of the last applied consumer-role layout (kind + union + summary).
  ' When the active consumers change in a way that alters the parameter set, the inputs re-sync.
  ' Click/hover state changes do NOT alter the roles, so they never expire the solution.
  ' Empty string until first sync.
  Private _adaptiveFingerprint As String = String.Empty

  ' Guards against duplicate subscription to this component's output-changed events.
  Private _csOutputHooked As Boolean = False

  Public Sub New()
    MyBase.New(
      "Colour Scheme",
      "ColScheme",
      "Pack text, edge, and surface colours into one scheme. P 0 = Custom, 1–10 = built-in (overridable), 11+ = user presets on disk. Pulse Save preset (Sp) to store the current look for P ≥ 1.",
      "Params",
      "Util")
  End Sub

  Public Overrides Sub CreateAttributes()
    m_attributes = New ColourSchemeCompAtt(Me)
  End Sub

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{d7b2e9c4-1a5f-4c8d-9e3b-6f0a8d2c4e91}")
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Private Shared _icon As Bitmap

  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      ' Built once and shared by every instance.
      If _icon Is Nothing Then _icon = BuildIcon24x24()
      Return _icon
    End Get
  End Property

  ''' <summary>
  ''' Draws a 3x3 grid of 6 px cells with a 1 px gap from a 2 px margin: cells start at 2, 9 and
  ''' 16, and the last ends at 22. The 1 px frame from 1 to 22 encloses them inside the 24 px
  ''' icon.
  ''' </summary>
  Private Shared Function BuildIcon24x24() As Bitmap
    Const cellPx As Integer = 6
    Const gap As Integer = 1
    Const margin As Integer = 2
    Dim bmp As New Bitmap(24, 24, PixelFormat.Format32bppArgb)
    Using g As Graphics = Graphics.FromImage(bmp)
      g.SmoothingMode = SmoothingMode.AntiAlias
      g.Clear(System.Drawing.Color.Transparent)
      Dim c As System.Drawing.Color() = {
        System.Drawing.Color.FromArgb(255, 51, 65, 85),
        System.Drawing.Color.FromArgb(255, 59, 130, 246),
        System.Drawing.Color.FromArgb(255, 245, 158, 11),
        System.Drawing.Color.FromArgb(255, 10, 147, 150),
        System.Drawing.Color.FromArgb(255, 202, 103, 2),
        System.Drawing.Color.FromArgb(255, 16, 185, 129),
        System.Drawing.Color.FromArgb(255, 139, 92, 246),
        System.Drawing.Color.FromArgb(255, 0, 95, 115),
        System.Drawing.Color.FromArgb(255, 233, 216, 166)
      }
      Dim idx As Integer = 0
      For row As Integer = 0 To 2
        For col As Integer = 0 To 2
          Using br As New SolidBrush(c(idx))
            g.FillRectangle(br, margin + col * (cellPx + gap), margin + row * (cellPx + gap), cellPx, cellPx)
          End Using
          idx += 1
        Next
      Next
      Using pen As New Pen(Color.FromArgb(255, 40, 40, 40), 1.0F)
        g.DrawRectangle(pen, 1, 1, 21, 21)
      End Using
    End Using
    Return bmp
  End Function

  Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    pManager.AddIntegerParameter(
      "Preset",
      "P",
      ColourSchemePresets.PresetListDescription(),
      GH_ParamAccess.item,
      0)
    ' P, Ot and Sp are registered in this order. BaseInputCount and the default Sp position
    ' after Ot rely on it.
    pManager.Param(0).Optional = True

    pManager.AddBooleanParameter(
      "Draw on top",
      "Ot",
      "When true, preview edges and fills draw on top of other viewport geometry (ignores depth occlusion).",
      GH_ParamAccess.item,
      False)
    pManager.Param(1).Optional = True

    pManager.AddBooleanParameter(
      "Save preset",
      "Sp",
      "Boolean button: pulse True to save the current scheme into preset slot P (1–10 overrides that built-in; ≥ 11 is a user slot). Saved on disk (shared across documents), not in the .gh file. Right-click → Set as Button.",
      GH_ParamAccess.item,
      False)
    pManager.Param(2).Optional = True
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    pManager.AddParameter(New Param_ColourScheme() With {
      .Name = "Colour Scheme",
      .NickName = "Cs",
      .Description = "Colour scheme for Button, Toggle, Text Tag, Selector, Curve Slider, or Clipping Box. Zoom ColScheme for consumer-specific overrides.",
      .Access = GH_ParamAccess.item
    })
  End Sub

  ''' <summary>
  ''' Case-insensitive, and the first match wins. Returns -1 when absent, and every caller checks
  ''' for that before reading.
  ''' </summary>
  Private Function FindInputIndexByNick(nick As String) As Integer
    For i As Integer = 0 To Params.Input.Count - 1
      If String.Equals(Params.Input(i).NickName, nick, StringComparison.OrdinalIgnoreCase) Then Return i
    Next
    Return -1
  End Function

#Region "Consumer-driven automatic UI (adaptive, deterministic)"

  ''' <summary>Canonical short nickname for a consumer-derived input slot.</summary>
  Private Shared Function NickNameForZuiKind(kind As ZuiOptionalKind) As String
    ' Nicknames are the only identity of a zui input. Sync, removal gating, bulk hide and
    ' SolveInstance all find inputs by nickname, so renaming one leaves inputs from saved files
    ' unrecognised and never removed. Each must stay unique and must not clash with P, Ot, Sp,
    ' Ps, Pt or Pp.
    Select Case kind
      Case ZuiOptionalKind.TextDefault : Return "Td"
      Case ZuiOptionalKind.TextHover : Return "Th"
      Case ZuiOptionalKind.TextClicked : Return "Tc"
      Case ZuiOptionalKind.EdgeDefault : Return "Ed"
      Case ZuiOptionalKind.EdgeHover : Return "Eh"
      Case ZuiOptionalKind.EdgeClicked : Return "Ec"
      Case ZuiOptionalKind.BodyColour : Return "Gb"
      Case ZuiOptionalKind.GeometryEdgeColour : Return "Ge"
      Case ZuiOptionalKind.FillDefault : Return "Fd"
      Case ZuiOptionalKind.FillHover : Return "Fh"
      Case ZuiOptionalKind.FillClicked : Return "Fc"
      Case ZuiOptionalKind.CurveThickness : Return "Ct"
      Case ZuiOptionalKind.WireThickness : Return "Wt"
      Case ZuiOptionalKind.DashScale : Return "Ds"
      Case ZuiOptionalKind.HandleThickness : Return "Ht"
      Case Else : Return String.Empty
    End Select
  End Function

  Private Shared Function RoleForZuiKind(kind As ZuiOptionalKind) As ColourSchemeConsumerHints.ZuiRoleFlags
    Select Case kind
      Case ZuiOptionalKind.TextDefault : Return ColourSchemeConsumerHints.ZuiRoleFlags.TextIdle
      Case ZuiOptionalKind.TextHover : Return ColourSchemeConsumerHints.ZuiRoleFlags.TextHover
      Case ZuiOptionalKind.TextClicked : Return ColourSchemeConsumerHints.ZuiRoleFlags.TextClicked
      Case ZuiOptionalKind.EdgeDefault : Return ColourSchemeConsumerHints.ZuiRoleFlags.EdgeIdle
      Case ZuiOptionalKind.EdgeHover : Return ColourSchemeConsumerHints.ZuiRoleFlags.EdgeHover
      Case ZuiOptionalKind.EdgeClicked : Return ColourSchemeConsumerHints.ZuiRoleFlags.EdgeClicked
      Case ZuiOptionalKind.BodyColour : Return ColourSchemeConsumerHints.ZuiRoleFlags.BodyColour
      Case ZuiOptionalKind.GeometryEdgeColour : Return ColourSchemeConsumerHints.ZuiRoleFlags.GeometryEdgeColour
      Case ZuiOptionalKind.FillDefault : Return ColourSchemeConsumerHints.ZuiRoleFlags.FillIdle
      Case ZuiOptionalKind.FillHover : Return ColourSchemeConsumerHints.ZuiRoleFlags.FillHover
      Case ZuiOptionalKind.FillClicked : Return ColourSchemeConsumerHints.ZuiRoleFlags.FillClicked
      Case ZuiOptionalKind.CurveThickness : Return ColourSchemeConsumerHints.ZuiRoleFlags.CurveThickness
      Case ZuiOptionalKind.WireThickness : Return ColourSchemeConsumerHints.ZuiRoleFlags.WireThickness
      Case ZuiOptionalKind.DashScale : Return ColourSchemeConsumerHints.ZuiRoleFlags.DashScale
      Case ZuiOptionalKind.HandleThickness : Return ColourSchemeConsumerHints.ZuiRoleFlags.HandleThickness
      Case Else : Return ColourSchemeConsumerHints.ZuiRoleFlags.None
    End Select
  End Function

  ''' <summary>Optional consumer-role inputs needed by the active consumers, in the canonical order.</summary>
  Private Function ActiveZuiOrder() As List(Of ZuiOptionalKind)
    Dim roles As ColourSchemeConsumerHints.ZuiRoleFlags =
      ColourSchemeConsumerHints.UnionRoles(ColourSchemeConsumerHints.DetectConsumers(Me))
    Dim list As New List(Of ZuiOptionalKind)()
    For Each k As ZuiOptionalKind In ZuiCanonicalOrder
      ' A kind whose role is None never matches, so it is never requested.
      If (roles And RoleForZuiKind(k)) <> 0 Then list.Add(k)
    Next
    Return list
  End Function

  Private Function HasZuiInput(kind As ZuiOptionalKind) As Boolean
    If kind = ZuiOptionalKind.None Then Return False
    Return FindInputIndexByNick(NickNameForZuiKind(kind)) >= 0
  End Function

  ''' <summary>Map an input nickname back to its consumer-role kind; None when it isn't a zui role.</summary>
  Private Shared Function ZuiKindFromNick(nick As String) As ZuiOptionalKind
    If String.IsNullOrEmpty(nick) Then Return ZuiOptionalKind.None
    For Each k As ZuiOptionalKind In ZuiCanonicalOrder
      If String.Equals(nick, NickNameForZuiKind(k), StringComparison.OrdinalIgnoreCase) Then Return k
    Next
    Return ZuiOptionalKind.None
  End Function

  ''' <summary>
  ''' Delete every consumer-role input whose role is no longer needed by the active consumers,
  ''' and add any needed-but-missing ones. ONLY manipulates the CC consumer-zui inputs (derived from
  ''' <see cref="ColourSchemeConsumerHints.UnionRoles"/> through the canonical order):
  ''' the base inputs and every other non-zui input are READ-ONLY here.
  ''' Extras are removed in place first so new params append in canonical order after the base inputs.
  ''' </summary>
  Private Function SyncZuiInputsToActiveRoles() As Boolean
    Dim consumers As List(Of ColourSchemeConsumerHints.ConsumerKind) =
      ColourSchemeConsumerHints.DetectConsumers(Me)

    ' No consumer or mixed consumers → do NOT sync extras.
    ' (Consumer-specific colour params come only from a single connected consumer.)
    If consumers Is Nothing OrElse consumers.Count <> 1 Then Return False

    Dim needed As List(Of ZuiOptionalKind) = ActiveZuiOrder()
    Dim neededSet As New HashSet(Of ZuiOptionalKind)(needed)
    Dim changed As Boolean = False

    ' Remove consumer-zui inputs no longer needed — but NEVER the legacy Ps / Pt / Pp.
    For i As Integer = Params.Input.Count - 1 To BaseInputCount Step -1
      Dim kind As ZuiOptionalKind = ZuiKindFromNick(Params.Input(i).NickName)
      ' Non-zui inputs map to None and are kept. Only roles the current consumer does not read
      ' are removed.
      If kind = ZuiOptionalKind.None OrElse neededSet.Contains(kind) Then Continue For

      Dim p As IGH_Param = Params.Input(i)
      ' A failure to disconnect is ignored, and the input is still unregistered.
      Try
        p.RemoveAllSources()
      Catch
      End Try
      Params.UnregisterInputParameter(p)
      changed = True
    Next

    ' Add needed consumer-zui inputs that aren't present, canonical order.
    For Each k As ZuiOptionalKind In needed
      If HasZuiInput(k) Then Continue For
      Dim p As IGH_Param = CreateZuiParam(k)
      If p Is Nothing Then Continue For
      Params.RegisterInputParam(p, CanonicalInsertIndex(k))
      changed = True
    Next

    Return changed
  End Function

  ''' <summary>Next not-yet-present consumer-zui role (canonical order), or None when all present.</summary>
  Private Function NextZuiKindToInsert() As ZuiOptionalKind
    For Each k As ZuiOptionalKind In ActiveZuiOrder()
      If Not HasZuiInput(k) Then Return k
    Next
    Return ZuiOptionalKind.None
  End Function

  ''' <summary>
  ''' Index an input should occupy given the current canonical contents (zui roles in canonical order
  ''' right after the base inputs): the base input count + every canonical role before <paramref name="kind"/> that is
  ''' already present — so newly added params land in canonical position on a mixed rebuild, yet simply
  ''' get appended when inserted one at a time.
  ''' </summary>
  Private Function CanonicalInsertIndex(kind As ZuiOptionalKind) As Integer
    ' Example: with Td and Ed present, Th goes to 3 + 1 = 4, because only Td comes before it. Fd
    ' with Td, Th and Ed present goes to 3 + 3 = 6. The result is only right while the zui
    ' inputs sit together, in canonical order, right after the base inputs.
    Dim idx As Integer = BaseInputCount
    For Each k As ZuiOptionalKind In ZuiCanonicalOrder
      If k = kind Then Return idx
      If HasZuiInput(k) Then idx += 1
    Next
    ' Only reached for a kind missing from the canonical order. Such a kind is appended at the
    ' end, but never before index BaseInputCount.
    Return Math.Max(BaseInputCount, Params.Input.Count)
  End Function

  ''' <summary>
  ''' Build one optional input parameter for a consumer role (no ZUI context menu). Names and
  ''' descriptions cluster around the single ACTIVE consumer so colour meaning is unambiguous.
  ''' </summary>
  Private Function CreateZuiParam(kind As ZuiOptionalKind) As IGH_Param
    ' The primary consumer only decides naming. The param type depends on the kind alone.
    Dim primary As ColourSchemeConsumerHints.ConsumerKind =
      ColourSchemeConsumerHints.PrimaryKind(ColourSchemeConsumerHints.DetectConsumers(Me))

    Dim pName As String = Nothing, pNick As String = Nothing, pDesc As String = Nothing
    DescribeZuiKind(kind, primary, pName, pNick, pDesc)

    Select Case kind
      ' DashScale is the only real-number role. Thicknesses use integer params and the rest use
      ' colour params. These types must match the TryGet helpers SolveInstance uses for each
      ' nickname.
      Case ZuiOptionalKind.DashScale
        Dim pnNum As New Param_Number()
        pnNum.Optional = True
        pnNum.Name = pName
        pnNum.NickName = pNick
        pnNum.Description = pDesc
        pnNum.Access = GH_ParamAccess.item
        Return pnNum

      Case ZuiOptionalKind.TextDefault, ZuiOptionalKind.TextHover, ZuiOptionalKind.TextClicked,
           ZuiOptionalKind.EdgeDefault, ZuiOptionalKind.EdgeHover, ZuiOptionalKind.EdgeClicked,
           ZuiOptionalKind.BodyColour, ZuiOptionalKind.GeometryEdgeColour,
           ZuiOptionalKind.FillDefault, ZuiOptionalKind.FillHover, ZuiOptionalKind.FillClicked
        Return CreateColourZuiParam(pName, pNick, pDesc)

      Case ZuiOptionalKind.CurveThickness, ZuiOptionalKind.WireThickness, ZuiOptionalKind.HandleThickness
        Dim pnInt As New Param_Integer()
        pnInt.Optional = True
        pnInt.Name = pName
        pnInt.NickName = pNick
        pnInt.Description = pDesc
        pnInt.Access = GH_ParamAccess.item
        Return pnInt

      Case Else
        Return Nothing
    End Select
  End Function

  Private Shared Function CreateColourZuiParam(name As String, nick As String, description As String) As Param_Colour
    Dim pc As New Param_Colour()
    pc.Optional = True
    pc.Name = name
    pc.NickName = nick
    pc.Description = description
    pc.Access = GH_ParamAccess.item
    Return pc
  End Function

  ''' <summary>
  ''' Per-consumer naming/description for a zui input role. The basic params ("Text default",
  ''' "Edge default", "Surface default", "Curve thickness", …) keep their plain colour-role names for
  ''' the Button / Toggle consumer, while the other consumers get explicit names for the roles
  ''' they use so colour meaning is unambiguous.
  ''' </summary>
  Private Shared Sub DescribeZuiKind(kind As ZuiOptionalKind,
                                     primary As ColourSchemeConsumerHints.ConsumerKind,
                                     ByRef name As String, ByRef nick As String, ByRef desc As String)
    nick = NickNameForZuiKind(kind)

    ' Sensible generic defaults (ButtonToggle is the implicit fallback / default consumer).
    Select Case kind
      Case ZuiOptionalKind.TextDefault : name = "Text default" : desc = "Point and text colour when idle. Overrides preset when set."
      Case ZuiOptionalKind.TextHover : name = "Text hover" : desc = "Point and text colour while hovered. Overrides preset when set."
      Case ZuiOptionalKind.TextClicked : name = "Text clicked" : desc = "Point and text colour when on / pressed. Overrides preset when set."
      Case ZuiOptionalKind.EdgeDefault : name = "Edge default" : desc = "Clickable-area edge colour when idle. Overrides preset when set."
      Case ZuiOptionalKind.EdgeHover : name = "Edge hover" : desc = "Clickable-area edge colour while hovered. Overrides preset when set."
      Case ZuiOptionalKind.EdgeClicked : name = "Edge clicked" : desc = "Clickable-area edge colour when on / pressed. Overrides preset when set."
      Case ZuiOptionalKind.BodyColour : name = "Geometry body" : desc = "Clipping Box shaded colour for clipped G (body tint inside the box). Overrides preset when set."
      Case ZuiOptionalKind.GeometryEdgeColour : name = "Geometry edge" : desc = "Clipping Box edge / wire colour for clipped G. Separate from the box dashed wireframe. Overrides preset when set."
      Case ZuiOptionalKind.FillDefault : name = "Surface default" : desc = "Clickable-area surface fill when idle. Alpha controls opacity. Overrides preset when set."
      Case ZuiOptionalKind.FillHover : name = "Surface hover" : desc = "Clickable-area surface fill while hovered. Overrides preset when set."
      Case ZuiOptionalKind.FillClicked : name = "Surface clicked" : desc = "Clickable-area surface fill when on / pressed. Overrides preset when set."
      Case ZuiOptionalKind.CurveThickness : name = "Curve thickness" : desc = "Base edge / curve thickness in pixels when idle (min 1). Hover and selected states draw thicker. Overrides preset when set."
      Case ZuiOptionalKind.WireThickness : name = "Wire thickness" : desc = "Clipping Box dashed wireframe thickness in pixels (min 1)."
      Case ZuiOptionalKind.DashScale : name = "Dash scale" : desc = "Clipping Box dashed wireframe pattern scale. 1 = default; larger = longer dashes/gaps; smaller = finer dashes."
      Case ZuiOptionalKind.HandleThickness : name = "Handle thickness" : desc = "Clipping Box face-outline and corner-grip thickness in pixels (min 1)."
      Case Else : name = nick : desc = String.Empty
    End Select

    ' Overrides the generic names for the primary consumer. Kinds not listed under a consumer
    ' keep the generic text from the first Select.
    Select Case primary
      Case ColourSchemeConsumerHints.ConsumerKind.ClipBox
        Select Case kind
          Case ZuiOptionalKind.EdgeDefault : name = "Box wire colour" : desc = "Clipping Box dashed wireframe colour only (not handles). Overrides preset when set."
          Case ZuiOptionalKind.EdgeHover : name = "Handle hover" : desc = "Colour for face triangles and corner grips while hovered. Overrides preset when set."
          Case ZuiOptionalKind.EdgeClicked : name = "Section colour" : desc = "Clipping Box section-curve colour (box ∩ G). Overrides preset when set."
          Case ZuiOptionalKind.BodyColour : name = "Geometry body" : desc = "Colour of clipped G inside the box (the shaded body). Overrides preset when set."
          Case ZuiOptionalKind.GeometryEdgeColour : name = "Geometry edge" : desc = "Edge / wire colour of clipped G inside the box. Independent of Box wire colour. Overrides preset when set."
          Case ZuiOptionalKind.FillDefault : name = "Fill colour" : desc = "Clipping Box section fills only (planar caps). Does not tint the clipped geometry body — use Geometry body (Gb) for that. Overrides preset when set."
          Case ZuiOptionalKind.FillHover : name = "Handle default" : desc = "Colour for face triangles and corner grips when idle. Overrides preset when set."
          Case ZuiOptionalKind.CurveThickness : name = "Section thickness" : desc = "Clipping Box section-curve thickness in pixels (min 1)."
        End Select
      Case ColourSchemeConsumerHints.ConsumerKind.TextTag
        Select Case kind
          Case ZuiOptionalKind.TextDefault : name = "Tag colour" : desc = "Text Tag colour when idle. Overrides preset when set."
          Case ZuiOptionalKind.TextHover : name = "Tag hover" : desc = "Text Tag colour while hovered. Overrides preset when set."
        End Select
      Case ColourSchemeConsumerHints.ConsumerKind.Selector
        Select Case kind
          Case ZuiOptionalKind.EdgeDefault : name = "Wire default" : desc = "Selector wire colour when idle. Overrides preset when set."
          Case ZuiOptionalKind.EdgeHover : name = "Wire hover" : desc = "Selector wire colour while hovered. Overrides preset when set."
          Case ZuiOptionalKind.EdgeClicked : name = "Wire selected" : desc = "Selector wire colour when selected. Overrides preset when set."
          Case ZuiOptionalKind.FillDefault : name = "Shade default" : desc = "Selector shade fill when idle. Alpha controls opacity. Overrides preset when set."
          Case ZuiOptionalKind.FillHover : name = "Shade hover" : desc = "Selector shade fill while hovered. Overrides preset when set."
          Case ZuiOptionalKind.FillClicked : name = "Shade selected" : desc = "Selector shade fill when selected. Overrides preset when set."
          Case ZuiOptionalKind.CurveThickness : name = "Wire thickness" : desc = "Selector wire thickness in pixels (min 1). Hover/selected draw thicker."
        End Select
      Case ColourSchemeConsumerHints.ConsumerKind.CurveSlider
        Select Case kind
          Case ZuiOptionalKind.TextDefault : name = "Label default" : desc = "Curve Slider label colour when idle. Overrides preset when set."
          Case ZuiOptionalKind.TextHover : name = "Label hover" : desc = "Curve Slider label colour while hovered. Overrides preset when set."
          Case ZuiOptionalKind.EdgeDefault : name = "Curve colour" : desc = "Curve Slider curve / tick colour. Overrides preset when set."
          Case ZuiOptionalKind.FillDefault : name = "Handle default" : desc = "Curve Slider handle fill when idle. Overrides preset when set."
          Case ZuiOptionalKind.FillHover : name = "Handle hover" : desc = "Curve Slider handle fill while hovered. Overrides preset when set."
          Case ZuiOptionalKind.CurveThickness : name = "Curve thickness" : desc = "Curve Slider curve thickness in pixels (min 1)."
        End Select
    End Select
  End Sub

  ''' <summary>Describe the always-present <c>Ot</c> opacity-bypass input for the active consumer.</summary>
  Private Shared Sub DescribeDrawOnTop(primary As ColourSchemeConsumerHints.ConsumerKind,
                                       ByRef name As String, ByRef desc As String)
    name = "Draw on top"
    desc = "When true, preview edges and fills draw on top of other viewport geometry (ignores depth occlusion)."
    Select Case primary
      Case ColourSchemeConsumerHints.ConsumerKind.ClipBox
        desc = "When true, Clipping Box UI, section curves, and fills draw on top of other viewport geometry."
      Case ColourSchemeConsumerHints.ConsumerKind.Selector
        desc = "When true, Selector wires and shades draw on top of other viewport geometry."
      Case ColourSchemeConsumerHints.ConsumerKind.CurveSlider
        desc = "When true, Curve Slider curve and handle draw on top of other viewport geometry."
      Case ColourSchemeConsumerHints.ConsumerKind.ButtonToggle
        desc = "When true, Button/Toggle edges and fills draw on top of other viewport geometry."
    End Select
  End Sub

  Private Function KindToInsertAt(index As Integer) As ZuiOptionalKind
    ' A power user may drop a consumer-zui param onto any input slot (base region, the very end, or
    ' a slot within the zui block). Map that slot to the consumer role that belongs AT that slot —
    ' or None (no-op) when it lands in the base region, exceeds the role count, or the role is already present.
    If index < BaseInputCount OrElse index > Params.Input.Count Then Return ZuiOptionalKind.None
    If index = Params.Input.Count Then Return NextZuiKindToInsert() ' appended at the end
    Dim needed As List(Of ZuiOptionalKind) = ActiveZuiOrder()
    Dim pos As Integer = index - BaseInputCount
    Dim cursor As Integer = 0
    For Each k As ZuiOptionalKind In needed
      ' Counts positions in the needed list, not in the current inputs. A role already present
      ' at that position makes the slot a no-op.
      If cursor = pos Then
        If Not HasZuiInput(k) Then Return k
        Return ZuiOptionalKind.None
      End If
      cursor += 1
    Next
    Return ZuiOptionalKind.None
  End Function

  Private Function IsRemovableZuiInput(index As Integer) As Boolean
    ' Only consumer-zui params (matched by nickname to a canonical kind) may be deleted.
    ' P / Ot / Sp base inputs and any non-zui inputs are protected.
    If index < BaseInputCount OrElse index >= Params.Input.Count Then Return False
    Dim nick As String = Params.Input(index).NickName
    For Each k As ZuiOptionalKind In ZuiCanonicalOrder
      If String.Equals(nick, NickNameForZuiKind(k), StringComparison.OrdinalIgnoreCase) Then Return True
    Next
    Return False
  End Function

  ''' <summary>GH context-menu entry gating for dropping a consumer-zui param onto a given slot.</summary>
  Public Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
    If side <> GH_ParameterSide.Input Then Return False
    ' The insert entry is offered only where a missing role maps to the slot.
    Return Not KindToInsertAt(index) = ZuiOptionalKind.None
  End Function

  ''' <summary>GH context-menu entry gating for deleting an input.</summary>
  Public Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
    If side <> GH_ParameterSide.Input Then Return False
    Return IsRemovableZuiInput(index)
  End Function

  ''' <summary>
  ''' Create the param for the slot being targeted by the context menu. Returns Nothing for outputs
  ''' and for slots that map to no missing consumer role.
  ''' </summary>
  Public Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
    If side <> GH_ParameterSide.Input Then Return Nothing
    Dim kind As ZuiOptionalKind = KindToInsertAt(index)
    If kind = ZuiOptionalKind.None Then Return Nothing
    Return CreateZuiParam(kind)
  End Function

  ''' <summary>No-op confirm hook.</summary>
  Public Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
    ' Always allows the removal. HideUnused gets it as its per-input callback.
    Return True
  End Function

  ' ── Shared "Hide unused" / "Show more parameters" (same ZuiBulkOps code path as Clipping Box) ──
  Friend Function CanHideUnusedZui() As Boolean
    Return ZuiBulkOps.CanHide(Me, AddressOf IsRemovableZuiInput, Nothing)
  End Function

  Private Function IZuiBulkHost_CanHideUnusedZui() As Boolean Implements IZuiBulkHost.CanHideUnusedZui
    Return CanHideUnusedZui()
  End Function

  Friend Function CanShowMoreZui() As Boolean
    Return NextZuiKindToInsert() <> ZuiOptionalKind.None
  End Function

  Private Function IZuiBulkHost_CanShowMoreZui() As Boolean Implements IZuiBulkHost.CanShowMoreZui
    Return CanShowMoreZui()
  End Function

  ''' <summary>Right-click "Hide unused parameters" → the shared <see cref="ZuiBulkOps"/> path.</summary>
  Friend Sub HideUnusedZui()
    If Not CanHideUnusedZui() Then Return
    ' The undo event is recorded before any input changes, so undo restores the earlier layout.
    RecordUndoEvent("Hide unused parameters")
    If ZuiBulkOps.HideUnused(Me, AddressOf IsRemovableZuiInput, Nothing, AddressOf DestroyParameter) Then
      ' Runs after a bulk change to restore Sp, strip legacy inputs and re-describe the
      ' remaining ones.
      VariableParameterMaintenance()
      ZuiBulkOps.Finish(Me)
    End If
  End Sub

  Private Sub IZuiBulkHost_HideUnusedZui() Implements IZuiBulkHost.HideUnusedZui
    HideUnusedZui()
  End Sub

  ''' <summary>Right-click "Show more parameters" → add all missing consumer-zui inputs in canonical order.</summary>
  Friend Sub ShowAllZui()
    If Not CanShowMoreZui() Then Return
    RecordUndoEvent("Show more parameters")
    Dim changed As Boolean = False
    For Each kind As ZuiOptionalKind In ActiveZuiOrder()
      If HasZuiInput(kind) Then Continue For
      Dim p As IGH_Param = CreateZuiParam(kind)
      If p Is Nothing Then Continue For
      Params.RegisterInputParam(p, CanonicalInsertIndex(kind))
      changed = True
    Next
    If changed Then
      VariableParameterMaintenance()
      ZuiBulkOps.Finish(Me)
    End If
  End Sub

  Private Sub IZuiBulkHost_ShowAllZui() Implements IZuiBulkHost.ShowAllZui
    ShowAllZui()
  End Sub

#End Region

  Public Overrides Sub AddedToDocument(document As GH_Document)
    MyBase.AddedToDocument(document)
    ' Sp is ensured before the legacy strip and the adaptive refresh, so older files without Sp
    ' gain it after Ot.
    EnsureSavePresetInput()
    StripObsoleteLookInputs()
    HookCsOutputEvents()
    ' Must be removed in RemovedFromDocument with the same delegate, or a removed component
    ' keeps refreshing at every solution end.
    If document IsNot Nothing Then AddHandler document.SolutionEnd, AddressOf OnDocumentSolutionEnd
    ' Forced so names and the layout are set up once on adding, whatever the stored fingerprint.
    RefreshAdaptiveUi(True)
  End Sub

  Public Overrides Sub RemovedFromDocument(document As GH_Document)
    If document IsNot Nothing Then RemoveHandler document.SolutionEnd, AddressOf OnDocumentSolutionEnd
    UnhookCsOutputEvents()
    MyBase.RemovedFromDocument(document)
  End Sub

  Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
    EnsureSavePresetInput()
    StripObsoleteLookInputs()
    HookCsOutputEvents()
    RefreshAdaptiveUi(False)
  End Sub

  ''' <summary>Remove the obsolete legacy look-block inputs (nicks <c>Ps</c> / <c>Pt</c> / <c>Pp</c>).</summary>
  Private Function StripObsoleteLookInputs() As Boolean
    Dim changed As Boolean = False
    ' Scans every index, base ones included, because the legacy inputs could sit anywhere.
    For i As Integer = Params.Input.Count - 1 To 0 Step -1
      Dim nick As String = Params.Input(i).NickName
      If String.Equals(nick, "Ps", StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(nick, "Pt", StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(nick, "Pp", StringComparison.OrdinalIgnoreCase) Then
        Dim p As IGH_Param = Params.Input(i)
        ' A failure to disconnect is ignored, and the input is unregistered anyway.
        Try
          p.RemoveAllSources()
        Catch
        End Try
        Params.UnregisterInputParameter(p)
        changed = True
      End If
    Next
    Return changed
  End Function

  Private Sub HookCsOutputEvents()
    ' Called from AddedToDocument, VariableParameterMaintenance and BeforeSolveInstance. Without
    ' the flag, each call would add one more handler.
    If _csOutputHooked OrElse Params.Output.Count = 0 Then Return
    AddHandler Params.Output(0).ObjectChanged, AddressOf OnCsOutputChanged
    _csOutputHooked = True
  End Sub

  Private Sub UnhookCsOutputEvents()
    If Not _csOutputHooked OrElse Params.Output.Count = 0 Then Return
    RemoveHandler Params.Output(0).ObjectChanged, AddressOf OnCsOutputChanged
    _csOutputHooked = False
  End Sub

  Private Sub OnCsOutputChanged(sender As IGH_DocumentObject, e As GH_ObjectChangedEventArgs)
    ' A change on the Cs output forces a layout refresh, so consumer detection runs again even
    ' when the fingerprint matches.
    RefreshAdaptiveUi(True)
  End Sub

  Private Sub OnDocumentSolutionEnd(sender As Object, e As GH_SolutionEventArgs)
    RefreshAdaptiveUi(False)
  End Sub

  ''' <summary>
  ''' Recompute the active consumers and, ONLY when forced or when the consumer-role set or union changes, re-sync
  ''' the zui inputs (to exactly what's needed) and the <c>Ot</c> names/descriptions. Click,
  ''' hover, and parameter-value changes alter neither roles nor layout, so they never expire the
  ''' solution and cannot loop. Non-colour inputs (<c>Ot</c> names, <c>Sp</c>) are not touched by
  ''' removals/additions.
  ''' </summary>
  Private Sub RefreshAdaptiveUi(forceLayout As Boolean)
    Dim consumers As List(Of ColourSchemeConsumerHints.ConsumerKind) =
      ColourSchemeConsumerHints.DetectConsumers(Me)

    Dim primary As ColourSchemeConsumerHints.ConsumerKind =
      ColourSchemeConsumerHints.PrimaryKind(consumers)
    Dim roles As ColourSchemeConsumerHints.ZuiRoleFlags =
      ColourSchemeConsumerHints.UnionRoles(consumers)

    ' Example: a primary kind of 2 and role bits 7 give "2|7|" followed by the consumer summary.
    ' Any change to kind, roles or summary forces a re-sync.
    Dim fp As String = CType(primary, Integer).ToString() & "|" &
                      CType(roles, Integer).ToString() & "|" &
                      ColourSchemeConsumerHints.ConsumersSummary(consumers)

    Dim changed As Boolean =
      forceLayout OrElse Not String.Equals(fp, _adaptiveFingerprint, StringComparison.Ordinal)

    ' When the consumers are unchanged, nothing below runs. No parameter-changed or
    ' display-expired event is raised, which keeps a solve-end refresh from starting another
    ' solve.
    If Not changed Then Return

    ' Stored before syncing. If the sync does nothing, for example with mixed consumers, it is
    ' not retried until the fingerprint changes or a refresh is forced.
    _adaptiveFingerprint = fp

    ' Remove the obsolete legacy look inputs (Ps / Pt / Pp).
    Dim stripChanged As Boolean = StripObsoleteLookInputs()

    ' Re-sync the consumer-role optional inputs to exactly what's needed.
    If changed OrElse forceLayout Then
      stripChanged = If(SyncZuiInputsToActiveRoles(), True, stripChanged)
    End If

    ' Always-present Ot (opacity bypass) name and description.
    Dim otName As String = Nothing, otDesc As String = Nothing
    DescribeDrawOnTop(primary, otName, otDesc)
    ' Only the name and description change. The nickname stays "Ot" so lookups by nickname keep
    ' working.
    Dim otIdx As Integer = FindInputIndexByNick("Ot")
    If otIdx >= 0 Then
      Params.Input(otIdx).Name = otName
      Params.Input(otIdx).Description = otDesc
    End If

    ' Re-describe existing consumer-zui params from their nickname so names/inspectors stay accurate.
    For Each k As ZuiOptionalKind In ZuiCanonicalOrder
      Dim idx As Integer = FindInputIndexByNick(NickNameForZuiKind(k))
      If idx < 0 Then Continue For
      Dim pName As String = Nothing, pNick As String = Nothing, pDesc As String = Nothing
      DescribeZuiKind(k, primary, pName, pNick, pDesc)
      Params.Input(idx).Name = pName
      Params.Input(idx).Description = pDesc
    Next

    If changed OrElse forceLayout OrElse stripChanged Then
      Params.OnParametersChanged()
      If Attributes IsNot Nothing Then Attributes.ExpireLayout()
      OnDisplayExpired(True)
    End If
  End Sub

  ''' <summary>
  ''' Ensure the boolean Save pulse is present (<c>Sp</c>) the exact same way everywhere: a
  ''' <c>Param_Boolean</c> (not a push button) named "Save preset", inserted
  ''' immediately after <c>Ot</c>.
  ''' </summary>
  Private Sub EnsureSavePresetInput()
    ' Runs on every maintenance pass, so it must be idempotent: an existing Sp is left as it is.
    If FindInputIndexByNick("Sp") >= 0 Then Return
    Dim sp As New Param_Boolean()
    sp.Optional = True
    sp.Name = "Save preset"
    sp.NickName = "Sp"
    sp.Description = "Boolean button: pulse True to save the current scheme into preset slot P (1–10 overrides that built-in; ≥ 11 is a user slot). Saved on disk, not in the .gh file. Right-click → Set as Button."
    sp.Access = GH_ParamAccess.item
    ' Persistent False keeps an unconnected Sp from ever triggering a save.
    sp.SetPersistentData(False)
    Dim otIdx As Integer = FindInputIndexByNick("Ot")
    ' Without Ot, Sp goes to index 2, or to the end of a shorter list: with only P present it
    ' lands at 1.
    Dim insertAt As Integer = If(otIdx >= 0, otIdx + 1, Math.Min(BaseInputCount - 1, Params.Input.Count))
    Params.RegisterInputParam(sp, insertAt)
  End Sub

  Private Function TryGetColourOverride(DA As IGH_DataAccess, nick As String, ByRef col As System.Drawing.Color) As Boolean
    Dim idx As Integer = FindInputIndexByNick(nick)
    If idx < 0 Then Return False
    ' GetData fails when the optional input has no data. The field then keeps its preset value
    ' and its Has flag is left unset.
    Return DA.GetData(idx, col)
  End Function

  Private Function TryGetThicknessOverride(DA As IGH_DataAccess, nick As String, ByRef thick As Integer) As Boolean
    Dim idx As Integer = FindInputIndexByNick(nick)
    If idx < 0 Then Return False
    Return DA.GetData(idx, thick)
  End Function

  Private Function TryGetNumberOverride(DA As IGH_DataAccess, nick As String, ByRef value As Double) As Boolean
    Dim idx As Integer = FindInputIndexByNick(nick)
    If idx < 0 Then Return False
    Return DA.GetData(idx, value)
  End Function

  Protected Overrides Sub BeforeSolveInstance()
    MyBase.BeforeSolveInstance()
    ' Refreshing here keeps the inputs SolveInstance then reads by nickname in step with the
    ' consumers detected at the start of the solve.
    HookCsOutputEvents()
    RefreshAdaptiveUi(False)
  End Sub

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    Dim presetIndex As Integer = 0
    ' P is looked up by nickname rather than index 0 because the input list is variable.
    Dim pi As Integer = FindInputIndexByNick("P")
    If pi >= 0 Then DA.GetData(pi, presetIndex)
    _lastPresetIndex = presetIndex

    ' Built-ins → factory (or user override). Slots without a preset start EMPTY and inherit the
    ' global theme until saved. Only an out-of-range index (< 0 or > 999) is reported.
    Dim scheme As ColourSchemeData = Nothing
    Dim ok As Boolean = ColourSchemePresets.TryGetPreset(presetIndex, scheme)
    If Not ok AndAlso presetIndex <> 0 Then
      If ColourSchemePresets.IsUserPresetSlot(presetIndex) Then
        ' Unused (or reset) user slot → start BLANK.
        scheme = Nothing
      ElseIf presetIndex > ColourSchemePresets.MaxUserPresetIndex OrElse presetIndex < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                          "Unknown preset " & presetIndex.ToString() & ". Use 0 (Custom), 1–10 (built-in), or 11–999 (user on disk).")
        scheme = Nothing
      Else
        ' Slots between the last built-in and the first user slot: unused/non-built-in → BLANK.
        scheme = Nothing
      End If
    End If

    Dim col As Color = Nothing
    ' Each override sets both the value and its Has flag. col is reused, so it only holds a
    ' value when the call just returned True.
    If TryGetColourOverride(DA, "Td", col) Then
      scheme.TextDefault = col
      scheme.HasTextDefault = True
    End If
    If TryGetColourOverride(DA, "Th", col) Then
      scheme.TextHover = col
      scheme.HasTextHover = True
    End If
    If TryGetColourOverride(DA, "Tc", col) Then
      scheme.TextClicked = col
      scheme.HasTextClicked = True
    End If
    If TryGetColourOverride(DA, "Ed", col) Then
      scheme.EdgeDefault = col
      scheme.HasEdgeDefault = True
    End If
    If TryGetColourOverride(DA, "Eh", col) Then
      scheme.EdgeHover = col
      scheme.HasEdgeHover = True
    End If
    If TryGetColourOverride(DA, "Ec", col) Then
      scheme.EdgeClicked = col
      scheme.HasEdgeClicked = True
    End If
    If TryGetColourOverride(DA, "Gb", col) Then
      scheme.BodyColour = col
      scheme.HasBodyColour = True
    End If
    If TryGetColourOverride(DA, "Ge", col) Then
      scheme.GeometryEdgeColour = col
      scheme.HasGeometryEdgeColour = True
    End If
    If TryGetColourOverride(DA, "Fd", col) Then
      scheme.FillDefault = col
      scheme.HasFillDefault = True
    End If
    If TryGetColourOverride(DA, "Fh", col) Then
      scheme.FillHover = col
      scheme.HasFillHover = True
    End If
    If TryGetColourOverride(DA, "Fc", col) Then
      scheme.FillClicked = col
      scheme.HasFillClicked = True
    End If

    Dim intVal As Integer = 1
    If TryGetThicknessOverride(DA, "Ct", intVal) Then
      ' Clamped to at least 1, so 0 or -3 becomes 1.
      scheme.CurveThickness = Math.Max(1, intVal)
      scheme.HasCurveThickness = True
    End If
    If TryGetThicknessOverride(DA, "Wt", intVal) Then
      scheme.WireThickness = Math.Max(1, intVal)
      scheme.HasWireThickness = True
    End If
    Dim dVal As Double = 1.0R
    ' A scale of 0 or below, NaN or infinity is ignored without a warning, and the preset dash
    ' scale stays.
    If TryGetNumberOverride(DA, "Ds", dVal) AndAlso dVal > 0 AndAlso Not Double.IsNaN(dVal) AndAlso Not Double.IsInfinity(dVal) Then
      scheme.DashScale = dVal
      scheme.HasDashScale = True
    End If
    If TryGetThicknessOverride(DA, "Ht", intVal) Then
      scheme.HandleThickness = Math.Max(1, intVal)
      scheme.HasHandleThickness = True
    End If

    ' Ot — always-present opacity bypass.
    Dim drawOnTop As Boolean = False
    Dim otIdx As Integer = FindInputIndexByNick("Ot")
    If otIdx >= 0 AndAlso DA.GetData(otIdx, drawOnTop) Then
      scheme.DrawOnTop = drawOnTop
      scheme.HasDrawOnTop = True
    End If

    ' Boolean save pulse (False→True). Persists the current scheme to the disk file so it survives
    ' across documents — this component's .gh state is NOT where it lives. P 1–10 overrides a
    ' built-in, P ≥ 11 is a user slot; P 0 (Custom) cannot be saved.
    Dim saveTrig As Boolean = False
    Dim spIdx As Integer = FindInputIndexByNick("Sp")
    If spIdx >= 0 Then DA.GetData(spIdx, saveTrig)
    Dim saved As Boolean = False
    ' Saves only on a False to True edge. Holding Sp at True re-solves without writing again.
    If saveTrig AndAlso Not _prevSavePulse Then
      ' Checks run in order: savable slot, then some override or preset value to save, then the
      ' disk write. Only one warning is shown per pulse.
      If Not ColourSchemePresets.IsSavablePresetSlot(presetIndex) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Save preset needs P 1–10 (override built-in) or P ≥ 11 (user slot). P 0 is Custom and cannot be saved.")
      ElseIf Not scheme.HasAny() Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Nothing to save — set colours / look overrides first.")
      ElseIf ColourSchemePresets.SaveUserPreset(presetIndex, scheme) Then
        saved = True
      Else
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Could not write presets file: " & ColourSchemePresets.UserPresetsFilePath())
      End If
    End If
    ' Updated whatever the outcome, so after a refused or failed save Sp must go back to False
    ' before another pulse counts.
    _prevSavePulse = saveTrig

    Dim roleSummary As String = ColourSchemeConsumerHints.ConsumersSummary(
      ColourSchemeConsumerHints.DetectConsumers(Me))
    If saved Then
      Message = "Saved → " & ColourSchemePresets.PresetName(presetIndex)
    ElseIf ok Then
      Message = ColourSchemePresets.PresetName(presetIndex)
    ElseIf ColourSchemePresets.IsUserPresetSlot(presetIndex) Then
      Message = ColourSchemePresets.PresetName(presetIndex)
    Else
      Message = If(scheme.HasAny(), "Custom", String.Empty)
    End If
    ' After a save, the consumer summary is left off so the save confirmation stands alone.
    If roleSummary.Length > 0 AndAlso Not saved Then
      Message = If(Message.Length > 0, Message & " · " & roleSummary, roleSummary)
    End If

    ' The scheme always goes to output 0, the only output registered.
    DA.SetData(0, New GH_ColourScheme(scheme))
  End Sub

  ' ════════════════════════ Right-click menu ════════════════════════

  Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
    MyBase.AppendAdditionalComponentMenuItems(menu)

    Menu_AppendSeparator(menu)
    Dim resetPreset = Menu_AppendItem(menu, "Reset saved preset (P)",
                                      Sub() Menu_ResetSavedPreset())
    resetPreset.ToolTipText = "Delete the disk-saved override for the current P (built-in 1–10 restore factory; user ≥ 11 clears the slot)."

    Dim resetAll = Menu_AppendItem(menu, "Reset all saved presets",
                                   Sub() Menu_ResetAllSavedPresets())
    resetAll.ToolTipText = "Clear every disk-saved preset/override (" & ColourSchemePresets.UserPresetsFilePath() & ")."

    Dim reveal = Menu_AppendItem(menu, "Reveal presets folder",
                                 Sub() Menu_RevealPresetsFolder())
    reveal.ToolTipText = "Open the folder that stores ColourSchemeUserPresets.txt."

    ' Shared Hide unused / Show more parameters items, same as Clipping Box.
    ZuiBulkOps.AppendMenu(menu, Me)
  End Sub

  Private Sub Menu_ResetSavedPreset()
    ' Acts on the P from the last solve, not on any value connected since.
    Dim idx As Integer = _lastPresetIndex
    If Not ColourSchemePresets.IsUserSaved(idx) Then
      ' Expires the solution even though nothing was cleared, so the component solves again. The
      ' notice is added after that solve, which would otherwise clear it.
      ExpireSolution(True)
      AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, "No disk-saved override for the current P (save with Sp on P 1–10 or ≥ 11 first).")
      Return
    End If
    RecordUndoEvent("Reset saved preset")
    ColourSchemePresets.ClearUserPreset(idx)
    ' Expiring makes the next solve read the factory or blank slot instead of the removed
    ' override.
    ExpireSolution(True)
  End Sub

  Private Sub Menu_ResetAllSavedPresets()
    RecordUndoEvent("Reset all saved presets")
    ColourSchemePresets.ClearAllUserPresets()
    ExpireSolution(True)
  End Sub

  Private Sub Menu_RevealPresetsFolder()
    Try
      Dim dir As String = ColourSchemePresets.UserPresetsDirectory()
      ' The folder is created first so the file browser has something to open before any preset
      ' is saved.
      If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
      ' Chooses the platform's own folder opener. Any failure is reported as a warning rather
      ' than thrown.
      If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
        Process.Start(New ProcessStartInfo("explorer.exe", dir) With {.UseShellExecute = True})
      ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.OSX) Then
        Process.Start(New ProcessStartInfo("open", dir) With {.UseShellExecute = True})
      Else
        Process.Start(New ProcessStartInfo("xdg-open", dir) With {.UseShellExecute = True})
      End If
    Catch ex As Exception
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Could not open presets folder: " & ex.Message)
    End Try
  End Sub

  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    writer.SetBoolean("CS_PrevSavePulse", _prevSavePulse)
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(reader As GH_IReader) As Boolean
    ' Files without this key keep the default False.
    reader.TryGetBoolean("CS_PrevSavePulse", _prevSavePulse)
    Return MyBase.Read(reader)
  End Function

End Class
