''' <summary>
''' Tests for how ColourSchemeApply resolves colours, thicknesses, dash scales and fill materials
''' from a ColourSchemeData, and how it copies a scheme into a button slot. Every channel gets its
''' own red value, so any resolved colour shows which channel it came from, and Only builds schemes
''' through reflection by setting a channel field and its matching Has flag. The theory rows trace
''' each resolver's fallback within one state: fill tries fill, edge, then text; edge tries edge,
''' then text; text tries text, then edge; otherwise the caller's fallback is returned.
''' </summary>
Public Class ColourSchemeApplyTests

    ''' <summary>
    ''' Grey, so it differs from every channel colour, each of which has a green value of 0.
    ''' </summary>
    Private Shared ReadOnly Fallback As Color = Color.FromArgb(255, 9, 9, 9)

    Private Shared ReadOnly Channels As String() = {
        "TextDefault", "TextHover", "TextClicked", "EdgeDefault", "EdgeHover", "EdgeClicked", "FillDefault", "FillHover", "FillClicked"}

    ''' <summary>Each channel has its own colour, so a resolved colour names the channel it came from.</summary>
    Private Shared Function ChannelColour(name As String) As Color
        ' Red runs 20, 40, ... 180 by position in Channels, so no two channels share a colour.
        Return Color.FromArgb(255, 20 * (Array.IndexOf(Channels, name) + 1), 0, 0)
    End Function

    ''' <summary>A scheme that sets only the named channels (comma separated).</summary>
    Private Shared Function Only(names As String) As ColourSchemeData
        ' Typed ValueType, not Object, so Visual Basic hands SetValue the box itself rather than a copy.
        Dim boxed As ValueType = New ColourSchemeData()
        ' Each channel field has a flag named "Has" plus the channel name, which is what marks it
        ' as set.
        For Each name In names.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            GetType(ColourSchemeData).GetField(name).SetValue(boxed, ChannelColour(name))
            GetType(ColourSchemeData).GetField("Has" & name).SetValue(boxed, True)
        Next
        Return DirectCast(boxed, ColourSchemeData)
    End Function

    ''' <summary>States: 0 default, 1 hover, 2 clicked. An empty expectation means the fallback.</summary>
    <Theory>
    <InlineData("Fill", 0, "EdgeDefault,TextDefault", "EdgeDefault")>
    <InlineData("Fill", 1, "FillHover,EdgeHover,TextHover", "FillHover")>
    <InlineData("Fill", 2, "EdgeClicked,TextClicked", "EdgeClicked")>
    <InlineData("Fill", 2, "TextClicked,FillDefault,EdgeHover", "TextClicked")>
    <InlineData("Fill", 0, "FillHover,EdgeClicked,TextHover", "")>
    <InlineData("Edge", 1, "EdgeHover,TextHover", "EdgeHover")>
    <InlineData("Edge", 2, "TextClicked,FillClicked", "TextClicked")>
    <InlineData("Edge", 0, "FillDefault,EdgeHover", "")>
    <InlineData("Edge", 7, "EdgeDefault,EdgeHover", "EdgeDefault")>
    <InlineData("Text", 0, "EdgeDefault,FillDefault", "EdgeDefault")>
    <InlineData("Text", 1, "TextHover,EdgeHover", "TextHover")>
    <InlineData("Text", 2, "FillClicked,TextDefault", "")>
    Public Sub ColoursFallBackWithinTheirState(resolver As String, state As Integer, channelsSet As String, expected As String)
        ' State 7 is outside 0..2 and resolves as the default state.
        Dim s = Only(channelsSet)
        Dim result As Color
        Select Case resolver
            Case "Fill" : result = ColourSchemeApply.ResolveFillColour(s, state, Fallback)
            Case "Edge" : result = ColourSchemeApply.ResolveEdgeColour(s, state, Fallback)
            Case Else : result = ColourSchemeApply.ResolveTextColour(s, state, Fallback)
        End Select
        ' An empty expectation means the scheme had no usable channel for that state.
        Assert.Equal(If(expected = "", Fallback, ChannelColour(expected)), result)
    End Sub

    <Fact>
    Public Sub ThicknessesBumpWithState()
        Dim s As New ColourSchemeData() With {.CurveThickness = 3, .HasCurveThickness = True, .HandleThickness = 2, .HasHandleThickness = True}
        ' Default, hover, clicked, hover and clicked stacked.
        Assert.Equal({3, 5, 4, 5}, Enumerable.Range(0, 4).Select(Function(state) ColourSchemeApply.ResolveCurveThickness(s, state, 9)))
        ' The handle bumps by 1 when active: 2 becomes 3.
        Assert.Equal({2, 3}, {ColourSchemeApply.ResolveHandleThickness(s, False, 7), ColourSchemeApply.ResolveHandleThickness(s, True, 7)})

        Dim unset As New ColourSchemeData()
        ' An unset curve thickness returns the fallback 9 without the hover bump.
        Assert.Equal(9, ColourSchemeApply.ResolveCurveThickness(unset, 1, 9))
        ' An unset handle thickness still bumps: fallback 7 + 1 = 8.
        Assert.Equal(8, ColourSchemeApply.ResolveHandleThickness(unset, True, 7))
        s.CurveThickness = 0
        ' 0 is raised to the minimum 1, then the clicked bump gives 2.
        Assert.Equal(2, ColourSchemeApply.ResolveCurveThickness(s, 2, 9))
    End Sub

    ''' <summary>inScheme: the value is the scheme's dash scale (fallback 3), else it is the fallback itself.</summary>
    <Theory>
    <InlineData(2.5, True, 2.5)>
    <InlineData(0.0, True, 1.0)>
    <InlineData(-1.0, True, 1.0)>
    <InlineData(Double.NaN, True, 1.0)>
    <InlineData(Double.PositiveInfinity, True, 1.0)>
    <InlineData(-4.0, False, 1.0)>
    <InlineData(0.5, False, 0.5)>
    Public Sub DashScaleFallsBackToOneForBadValues(value As Double, inScheme As Boolean, expected As Double)
        Dim s As New ColourSchemeData() With {.DashScale = value, .HasDashScale = inScheme}
        ' Non-positive, NaN or infinite values give 1, and the fallback is checked the same way:
        ' -4 becomes 1 while 0.5 stays.
        Assert.Equal(expected, ColourSchemeApply.ResolveDashScale(s, If(inScheme, 3.0, value)))
    End Sub

    <Theory>
    <InlineData(255, 0.0)>
    <InlineData(128, 0.498)>
    <InlineData(0, 1.0)>
    Public Sub FillMaterialTakesTransparencyFromAlpha(alpha As Integer, transparency As Double)
        Dim opaque = Color.FromArgb(255, 10, 20, 30)
        ' Transparency is 1 - alpha / 255; 128 gives about 0.498.
        Dim mat = ColourSchemeApply.MakeFillMaterial(Color.FromArgb(alpha, opaque), True)
        Assert.Equal(transparency, mat.Transparency, 3)
        ' The diffuse colour drops the alpha.
        Assert.Equal(opaque, mat.Diffuse)
        Assert.True(mat.IsTwoSided)
        Assert.Equal(opaque, mat.BackDiffuse)
        Assert.Equal(mat.Transparency, mat.BackTransparency)
        ' Without the second argument the material is one sided.
        Assert.False(ColourSchemeApply.MakeFillMaterial(opaque).IsTwoSided)
    End Sub

    <Fact>
    Public Sub ButtonSlotTakesOnlyTheChannelsTheSchemeSets()
        ' TextHover holds a colour but no Has flag, so it counts as unset.
        Dim slot As New ButtonToggleComp.ButtonToggleSlotSettings() With {
            .EdgeDefault = Color.Red, .HasEdgeDefault = True, .TextHover = Color.Red, .CurveThickness = 6, .HasCurveThickness = True,
            .DrawOnTop = True, .HasDrawOnTop = True}
        Dim s = Only("TextHover,FillClicked")

        ' Only the channels the scheme flags are copied; the slot's own EdgeDefault and thickness
        ' stay.
        ColourSchemeApply.ApplyToButtonSlot(slot, s)
        Assert.Equal({ChannelColour("TextHover"), ChannelColour("FillClicked"), Color.Red}, {slot.TextHover, slot.FillClicked, slot.EdgeDefault})
        ' Order: TextHover, FillClicked, EdgeDefault, TextDefault.
        Assert.Equal({True, True, True, False}, {slot.HasTextHover, slot.HasFillClicked, slot.HasEdgeDefault, slot.HasTextDefault})
        Assert.Equal(6, slot.CurveThickness)
        Assert.True(slot.HasDrawOnTop AndAlso slot.DrawOnTop)

        s.CurveThickness = 0
        s.HasCurveThickness = True
        ColourSchemeApply.ApplyToButtonSlot(slot, s)
        ' A scheme thickness of 0 reaches the slot as 1.
        Assert.Equal(1, slot.CurveThickness)
    End Sub

End Class
