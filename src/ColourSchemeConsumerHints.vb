Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel

Module ColourSchemeConsumerHints

    ' ########################################################################
    '  Shared consumer-detection helper for Colour Scheme link issuance.
    '
    '   Answers two questions:
    '
    '       1. Which components consume the colour-scheme output of a given
    '          component?
    '       2. Which colour roles do those consumers accept?
    '
    ' ########################################################################

    Friend Enum ConsumerKind
        None = 0
        ButtonToggle
        TextTag
        Selector
        CurveSlider
        ClipBox
        ''' <summary>
        ''' Detection skips this kind, so it never appears in a consumer list.
        ''' </summary>
        Unknown          ' recipient is a Component but not an instance we recognise
    End Enum

    ''' <summary>
    ''' Each role is its own bit. All (32767) is the first 15 bits set, so a new role needs All
    ''' widened to include it.
    ''' </summary>
    <Flags>
    Friend Enum ZuiRoleFlags
        None = 0
        TextIdle = 1
        TextHover = 2
        TextClicked = 4
        EdgeIdle = 8
        EdgeHover = 16
        EdgeClicked = 32
        FillIdle = 64
        FillHover = 128
        FillClicked = 256
        CurveThickness = 512
        WireThickness = 1024
        HandleThickness = 2048
        BodyColour = 4096
        DashScale = 8192
        GeometryEdgeColour = 16384
        All = 32767
    End Enum

    ''' <summary>
    '''  Collect the distinct list of consumer kinds among the recipients of
    '''  the first output of <paramref name="comp"/>. Order: first recipient
    '''  wins. Unrecognised components and non-component owners are skipped.
    ''' </summary>
    Friend Function DetectConsumers(comp As IGH_Component) As List(Of ConsumerKind)
        DetectConsumers = New List(Of ConsumerKind)()
        ' With no outputs the result is an empty list, and callers then fall back to all roles.
        If comp Is Nothing OrElse comp.Params Is Nothing OrElse comp.Params.Output.Count = 0 Then Exit Function

        Dim seen As New HashSet(Of ConsumerKind)()
        ' Only the first output is inspected, so recipients of any other output are ignored.
        For Each rcpt As IGH_Param In comp.Params.Output(0).Recipients
            If rcpt Is Nothing OrElse rcpt.Attributes Is Nothing Then Continue For
            ' A recipient that is a component's input resolves to its owning component. A
            ' free-standing parameter resolves to itself and maps to None.
            Dim owner As IGH_DocumentObject = rcpt.Attributes.GetTopLevel.DocObject
            Dim kind As ConsumerKind = KindForOwner(owner)
            If kind = ConsumerKind.None OrElse kind = ConsumerKind.Unknown Then Continue For
            ' The HashSet keeps each kind once, and list order follows the first recipient of each
            ' kind.
            If seen.Add(kind) Then DetectConsumers.Add(kind)
        Next
    End Function

    ''' <summary>
    '''  Map a concrete owner object to its consumer kind.
    ''' </summary>
    Friend Function KindForOwner(owner As IGH_DocumentObject) As ConsumerKind
        If owner Is Nothing Then Return ConsumerKind.None
        If TypeOf owner Is ButtonToggleComp Then Return ConsumerKind.ButtonToggle
        If TypeOf owner Is TextTagComp Then Return ConsumerKind.TextTag
        If TypeOf owner Is GeometrySelectComp Then Return ConsumerKind.Selector
        If TypeOf owner Is CurveSliderComp Then Return ConsumerKind.CurveSlider
        If TypeOf owner Is ClippingBoxComp Then Return ConsumerKind.ClipBox
        ' Must stay after the specific checks so that it only catches components not matched
        ' above.
        If TypeOf owner Is IGH_Component Then Return ConsumerKind.Unknown
        Return ConsumerKind.None
    End Function

    ''' <summary>
    '''  Accepted-role mask per consumer kind.
    ''' </summary>
    Friend Function RolesForKind(kind As ConsumerKind) As ZuiRoleFlags
        Select Case kind
            Case ConsumerKind.ButtonToggle
                Return ZuiRoleFlags.TextIdle Or ZuiRoleFlags.TextHover Or ZuiRoleFlags.TextClicked _
                    Or ZuiRoleFlags.EdgeIdle Or ZuiRoleFlags.EdgeHover Or ZuiRoleFlags.EdgeClicked _
                    Or ZuiRoleFlags.FillIdle Or ZuiRoleFlags.FillHover Or ZuiRoleFlags.FillClicked _
                    Or ZuiRoleFlags.CurveThickness

            Case ConsumerKind.TextTag
                ' A text tag takes only idle and hover text colours.
                Return ZuiRoleFlags.TextIdle Or ZuiRoleFlags.TextHover

            Case ConsumerKind.Selector
                Return ZuiRoleFlags.EdgeIdle Or ZuiRoleFlags.EdgeHover Or ZuiRoleFlags.EdgeClicked _
                    Or ZuiRoleFlags.FillIdle Or ZuiRoleFlags.FillHover Or ZuiRoleFlags.FillClicked _
                    Or ZuiRoleFlags.CurveThickness

            Case ConsumerKind.CurveSlider
                Return ZuiRoleFlags.TextIdle Or ZuiRoleFlags.TextHover _
                    Or ZuiRoleFlags.EdgeIdle _
                    Or ZuiRoleFlags.FillIdle Or ZuiRoleFlags.FillHover _
                    Or ZuiRoleFlags.CurveThickness

            Case ConsumerKind.ClipBox
                Return ZuiRoleFlags.EdgeIdle Or ZuiRoleFlags.EdgeHover Or ZuiRoleFlags.EdgeClicked _
                    Or ZuiRoleFlags.FillIdle Or ZuiRoleFlags.FillHover _
                    Or ZuiRoleFlags.CurveThickness _
                    Or ZuiRoleFlags.WireThickness _
                    Or ZuiRoleFlags.HandleThickness _
                    Or ZuiRoleFlags.BodyColour _
                    Or ZuiRoleFlags.DashScale _
                    Or ZuiRoleFlags.GeometryEdgeColour

            Case Else
                ' None and Unknown fall through to All, so this function never returns None for
                ' them.
                Return ZuiRoleFlags.All
        End Select
    End Function

    ''' <summary>
    '''  Accepted-role mask for a list of consumer kinds. Returns
    '''  ZuiRoleFlags.All when the list is empty or holds anything other than
    '''  exactly one consumer, since consumers with differing role sets would
    '''  otherwise receive roles they do not use.
    ''' </summary>
    Friend Function UnionRoles(kinds As List(Of ConsumerKind)) As ZuiRoleFlags
        If kinds Is Nothing OrElse kinds.Count = 0 Then Return ZuiRoleFlags.All
        ' Two or more kinds get every role, because no single mask fits consumers with different
        ' role sets.
        If kinds.Count > 1 Then Return ZuiRoleFlags.All
        Dim result As ZuiRoleFlags = RolesForKind(kinds(0))
        If result = ZuiRoleFlags.None Then Return ZuiRoleFlags.All
        Return result
    End Function

    ''' <summary>Convenience: the single-consumer kind, or ConsumerKind.None for 0 or 2+.</summary>
    Friend Function PrimaryKind(kinds As List(Of ConsumerKind)) As ConsumerKind
        ' Matches UnionRoles and ConsumersSummary, which also give a specific answer only for
        ' exactly one kind.
        If kinds Is Nothing OrElse kinds.Count <> 1 Then Return ConsumerKind.None
        Return kinds(0)
    End Function

    Friend Function ConsumerLabel(kind As ConsumerKind) As String
        Select Case kind
            Case ConsumerKind.ButtonToggle : Return "Button/Toggle"
            Case ConsumerKind.TextTag : Return "Text Tag"
            Case ConsumerKind.Selector : Return "Selector"
            Case ConsumerKind.CurveSlider : Return "Curve Slider"
            Case ConsumerKind.ClipBox : Return "Clipping Box"
            ' None and Unknown have no label.
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    '''  Component-facing label for a kind list. Empty string when the list
    '''  contains multiple kinds or none.
    ''' </summary>
    Friend Function ConsumersSummary(kinds As List(Of ConsumerKind)) As String
        If kinds Is Nothing OrElse kinds.Count = 0 Then Return String.Empty
        If kinds.Count <> 1 Then Return String.Empty
        Return ConsumerLabel(kinds(0))
    End Function

End Module
