Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Public Class ColourSchemeTests

    ''' <summary>
    ''' Reads the one item on the first output, taking data from all branches. Single throws if the
    ''' solution produced no item or several, so every caller also checks that exactly one scheme
    ''' came out.
    ''' </summary>
    Friend Shared Function Scheme(cs As ColourSchemeComp) As ColourSchemeData
        Return DirectCast(cs.Params.Output(0).VolatileData.AllData(True).Single(), GH_ColourScheme).Value
    End Function

    ''' <summary>
    ''' FreshPresets runs before the host is built, with no text, so it deletes the user presets
    ''' file and the next preset read parses the disk again. The host goes back through ByRef
    ''' because callers need both it and the 10 by 10 by 4 box.
    ''' </summary>
    Private Shared Function ClipBoxScene(ByRef host As HostScene) As ClippingBoxComp
        HostScene.FreshPresets()
        host = New HostScene()
        Return host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)})
    End Function

    <Fact>
    Public Sub BuiltInPresetReachesTheClippingBoxCs()
        Dim host As HostScene = Nothing
        Dim clip = ClipBoxScene(host)
        Dim cs = host.ColourScheme(3, clip)

        Dim amber As ColourSchemeData = Nothing
        ' The expected scheme comes from the presets module itself, so this test checks the
        ' wiring, not the colour values. The lookup must succeed for index 3.
        Assert.True(ColourSchemePresets.TryGetPreset(3, amber))
        Assert.IsType(Of Param_ColourScheme)(cs.Params.Output(0))
        Assert.Equal(amber, Scheme(cs))
        ' The message is expected to name the preset and the component it feeds, joined by a
        ' middle dot.
        Assert.Equal("Amber · Clipping Box", cs.Message)
        ' The Clipping Box must get the same scheme over the Cs wire, not just report that it has
        ' one.
        Assert.True(clip.HasScheme)
        Assert.Equal(amber, clip.Scheme)
        Assert.Empty(cs.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
    End Sub

    ''' <summary>Ct, Wt and Ht all get the thickness; dashTaken says whether Ds replaces the preset's dash scale.</summary>
    <Theory>
    <InlineData(0, 0.0, 1, False)>
    <InlineData(-3, -2.0, 1, False)>
    <InlineData(4, Double.NaN, 4, False)>
    <InlineData(2, 2.5, 2, True)>
    Public Sub OverridesReplaceThePresetWithinClamps(thickness As Integer, dash As Double, expectThickness As Integer, dashTaken As Boolean)
        ' The rows show the clamps. Thickness 0 and -3 both become 1, while 4 and 2 pass
        ' unchanged. Dash 0, -2 and NaN leave the preset's dash scale in place; only 2.5 replaces
        ' it.
        Dim host As HostScene = Nothing
        Dim clip = ClipBoxScene(host)
        Dim cs = host.ColourScheme(10, clip)
        ' An alpha of 200 is asserted below, so partial transparency must pass through the
        ' override.
        host.Feed(cs, "Ed", Color.FromArgb(200, 1, 2, 3))
        host.Feed(cs, "Fh", Color.FromArgb(255, 4, 5, 6))
        ' The same value goes to all three thickness inputs, so one expected value can be compared
        ' as a triple.
        For Each nick In {"Ct", "Wt", "Ht"}
            host.Feed(cs, nick, thickness)
        Next
        host.Feed(cs, "Ds", dash)
        host.Feed(cs, "Ot", True)
        ' Feed only wires sources, so a new solution is needed before the output holds the
        ' overridden scheme.
        host.Doc.NewSolution(False)

        Dim contrast As ColourSchemeData = Nothing
        ColourSchemePresets.TryGetPreset(10, contrast)
        Dim s = Scheme(cs)
        Assert.Equal(Color.FromArgb(200, 1, 2, 3), s.EdgeDefault)
        Assert.Equal(Color.FromArgb(255, 4, 5, 6), s.FillHover)
        ' EdgeHover is not fed, so it must still equal preset 10's value. This shows that
        ' overrides replace single fields.
        Assert.Equal(contrast.EdgeHover, s.EdgeHover)
        Assert.Equal({expectThickness, expectThickness, expectThickness}, {s.CurveThickness, s.WireThickness, s.HandleThickness})
        Assert.Equal(If(dashTaken, dash, contrast.DashScale), s.DashScale)
        Assert.True(s.DrawOnTop)
        ' Preset 10 is False here, which proves the True came from Ot.
        Assert.False(contrast.DrawOnTop)
        ' The Clipping Box must see the overridden scheme, not the raw preset.
        Assert.Equal(s, clip.Scheme)
    End Sub

    <Theory>
    <InlineData(1000, True, "Custom")>
    <InlineData(-1, True, "Custom")>
    <InlineData(15, False, "User 15")>
    <InlineData(0, False, "Custom")>
    Public Sub OnlyPresetsOutsideTheRangeWarn(preset As Integer, warns As Boolean, message As String)
        HostScene.FreshPresets()
        Dim host As New HostScene()
        Dim cs = host.ColourScheme(preset)

        Dim warnings = cs.RuntimeMessages(GH_RuntimeMessageLevel.Warning)
        If warns Then
            ' Assert.Single demands exactly one warning, and its text must begin with the
            ' requested number, such as "Unknown preset -1.".
            Assert.StartsWith("Unknown preset " & preset.ToString() & ".", Assert.Single(warnings))
        Else
            Assert.Empty(warnings)
        End If
        Assert.Equal(message, cs.Message)
        ' In every row the scheme has no colour, even for 15, which reports "User 15" without a
        ' presets file.
        Assert.False(Scheme(cs).HasAnyColour())
    End Sub

    <Fact>
    Public Sub InputsAdaptToAClippingBoxOnCs()
        Dim host As New HostScene()
        Dim cs = host.ColourScheme(0)
        ' With no consumer, only the three base inputs exist.
        Assert.Equal("P,Ot,Sp", HostScene.InputNicks(cs))

        Dim clip = host.ClippingBox({HostScene.MeshBox(0, 0, 0, 10, 10, 4)})
        clip.ShowAllZui()
        HostScene.Input(clip, "Cs").AddSource(cs.Params.Output(0))
        ' The solve after wiring Cs is what makes the scheme add inputs suited to the Clipping
        ' Box, after the base three.
        host.Doc.NewSolution(False)

        Assert.Equal("P,Ot,Sp,Ed,Eh,Ec,Gb,Ge,Fd,Fh,Ct,Wt,Ds,Ht", HostScene.InputNicks(cs))
        Assert.Equal({"Box wire colour", "Handle hover", "Section colour", "Fill colour", "Handle default", "Section thickness"},
                     {"Ed", "Eh", "Ec", "Fd", "Fh", "Ct"}.Select(Function(n) HostScene.Input(cs, n).Name))
        Assert.IsType(Of Param_Colour)(HostScene.Input(cs, "Gb"))
        Assert.IsType(Of Param_Integer)(HostScene.Input(cs, "Wt"))
        Assert.IsType(Of Param_Number)(HostScene.Input(cs, "Ds"))
    End Sub

    <Fact>
    Public Sub SpIsEnsuredAndLegacyLookInputsAreStripped()
        Dim host As New HostScene()
        ' The component is built directly, so its inputs can be changed before it joins the
        ' document.
        Dim cs As New ColourSchemeComp()
        cs.Params.UnregisterInputParameter(HostScene.Input(cs, "Sp"))
        cs.Params.RegisterInputParam(New Param_Number() With {.NickName = "pt"}, 0)
        cs.Params.RegisterInputParam(New Param_Number() With {.NickName = "Ps"})
        ' Adding it to the document is expected to drop pt and Ps and restore Sp.
        host.Doc.AddObject(cs, False)
        Assert.Equal("P,Ot,Sp", HostScene.InputNicks(cs))

        cs.Params.UnregisterInputParameter(HostScene.Input(cs, "Sp"))
        cs.Params.RegisterInputParam(New Param_Number() With {.NickName = "Pp"}, 1)
        ' The second round shows that maintenance alone repairs the inputs, here with Pp at index
        ' 1.
        cs.VariableParameterMaintenance()
        Assert.Equal("P,Ot,Sp", HostScene.InputNicks(cs))
        ' The restored Sp must be a boolean parameter.
        Assert.IsType(Of Param_Boolean)(HostScene.Input(cs, "Sp"))

        host.Doc.NewSolution(False)
        Assert.Empty(cs.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
    End Sub

End Class
