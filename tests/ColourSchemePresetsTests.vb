Imports System.IO
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Public Class ColourSchemePresetsTests

    <Fact>
    Public Sub SpSavesOncePerRisingEdge()
        ' FreshPresets returns the presets file's path.
        Dim file = HostScene.FreshPresets()
        Dim host As New HostScene()
        Dim cs = host.ColourScheme(12)
        host.Feed(cs, "Ot", True)
        Dim sp = host.Feed(cs, "Sp", True)
        host.Doc.NewSolution(False)
        ' Ot was the only input fed, so the scheme holds one setting, enough to save.
        Assert.Equal("Saved → User 12 (saved)", cs.Message)
        Assert.True(IO.File.Exists(file))

        ' Holding Sp at True solves again without writing.
        Dim text = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        cs.ExpireSolution(True)
        ' Sp still reads True, so no new rising edge occurs and nothing is written; the message
        ' drops the "Saved" prefix.
        Assert.False(IO.File.Exists(file))
        Assert.Equal("User 12 (saved)", cs.Message)

        sp.SetPersistentData(False)
        sp.ExpireSolution(True)
        Assert.False(IO.File.Exists(file))
        sp.SetPersistentData(True)
        sp.ExpireSolution(True)
        ' False then True is a fresh rising edge, which writes the same text again.
        Assert.Equal(text, IO.File.ReadAllText(file))

        ' What was written reads back as the slot's preset.
        HostScene.FreshPresets(text)
        Dim saved As ColourSchemeData = Nothing
        Assert.True(ColourSchemePresets.TryGetPreset(12, saved))
        Assert.True(saved.HasDrawOnTop AndAlso saved.DrawOnTop)
        ' Only DrawOnTop was fed, so the saved preset carries no colours.
        Assert.False(saved.HasAnyColour())
    End Sub

    <Theory>
    <InlineData(0, "Save preset needs P 1–10")>
    <InlineData(1000, "Save preset needs P 1–10")>
    <InlineData(12, "Nothing to save")>
    Public Sub RefusedSavesWarnAndWriteNothing(preset As Integer, warning As String)
        Dim file = HostScene.FreshPresets()
        Dim host As New HostScene()
        Dim cs = host.ColourScheme(preset)
        ' Ot wired to an empty parameter has no value, so the scheme sets nothing at all.
        Dim empty As New Param_Boolean()
        host.Doc.AddObject(empty, False)
        HostScene.Input(cs, "Ot").AddSource(empty)
        host.Feed(cs, "Sp", True)
        host.Doc.NewSolution(False)

        Assert.Contains(cs.RuntimeMessages(GH_RuntimeMessageLevel.Warning), Function(m) m.StartsWith(warning))
        Assert.False(IO.File.Exists(file))
        ' P 12 is a valid slot in the other case, so its refusal comes from the empty scheme.
        Assert.False(ColourSchemePresets.IsUserSaved(preset))
    End Sub

    <Fact>
    Public Sub MenuResetsTheCurrentSlotThenAll()
        Dim file = HostScene.FreshPresets()
        Dim signal As ColourSchemeData = Nothing
        ' Slot 1's built-in data is the content saved to slots 3 and 12.
        ColourSchemePresets.TryGetPreset(1, signal)
        Assert.True(ColourSchemePresets.SaveUserPreset(3, signal))
        Assert.True(ColourSchemePresets.SaveUserPreset(12, signal))
        Dim host As New HostScene()
        Dim cs = host.ColourScheme(3)
        ' A built-in slot with a saved copy shows its name with "(saved)" and uses the saved data.
        Assert.Equal("Amber (saved)", cs.Message)
        Assert.Equal(signal, ColourSchemeTests.Scheme(cs))

        HostScene.ClickMenu(cs, "Reset saved preset (P)")
        Assert.Equal("Amber", cs.Message)
        Assert.NotEqual(signal, ColourSchemeTests.Scheme(cs))
        Assert.False(ColourSchemePresets.IsUserSaved(3))
        Assert.True(ColourSchemePresets.IsUserSaved(12))
        ' Resetting slot 3 rewrites the file without its block and leaves slot 12 alone.
        Assert.DoesNotContain("PRESET 3", IO.File.ReadAllText(file))
        Assert.Contains("PRESET 12", IO.File.ReadAllText(file))

        HostScene.ClickMenu(cs, "Reset all saved presets")
        Assert.False(ColourSchemePresets.IsUserSaved(12))
        Assert.DoesNotContain("PRESET", IO.File.ReadAllText(file))
        ' Only the two menu resets leave undo records; the solves and the direct saves add none.
        Assert.Equal({"Reset saved preset", "Reset all saved presets"}, host.Doc.UndoServer.UndoNames)
    End Sub

    <Fact>
    Public Sub AFailedLoadIsRetriedBeforeASaveRewritesTheFile()
        Dim file = HostScene.FreshPresets(String.Join(vbLf, {"PRESET 12", "Td 1", "END"}))
        ' The file is locked while the store first loads, so that load fails.
        Using IO.File.Open(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.False(ColourSchemePresets.IsUserSaved(12))
        End Using
        Dim signal As ColourSchemeData = Nothing
        ColourSchemePresets.TryGetPreset(1, signal)

        Assert.True(ColourSchemePresets.SaveUserPreset(3, signal))
        ' The save reloads the file before rewriting it, so slot 12's block survives and is known
        ' again.
        Assert.Contains("PRESET 12", IO.File.ReadAllText(file))
        Assert.True(ColourSchemePresets.IsUserSaved(12))
    End Sub

    <Fact>
    Public Sub RevealCreatesThePresetsFolder()
        HostScene.FreshPresets()
        Dim dir = ColourSchemePresets.UserPresetsDirectory()
        ' The folder is removed first so the menu must create it.
        Directory.Delete(dir, True)
        Dim host As New HostScene()
        Dim cs = host.ColourScheme(0)

        HostScene.ClickMenu(cs, "Reveal presets folder")
        Assert.True(Directory.Exists(dir))
        ' Opening a file browser may fail here; that is reported, not thrown.
        Assert.All(cs.RuntimeMessages(GH_RuntimeMessageLevel.Warning), Sub(m) Assert.StartsWith("Could not open presets folder", m))
    End Sub

    <Fact>
    Public Sub FileBlocksParseAndBadOnesAreSkipped()
        ' Slots 0, abc and 15 are skipped; slot 12 mixes a lower-case key, an unknown key and an
        ' out-of-range thickness; slot 13 has no END.
        HostScene.FreshPresets(String.Join(vbLf, {
            "# comment",
            "PRESET 0", "Td 1", "END",
            "PRESET abc", "Td 2", "PRESET 15", "Td 3", "END",
            "PRESET 12", "Td -16776961", "ot TRUE", "Colour 5", "Ct 0", "Ds 2.5", "END",
            "PRESET 4", "Ed 3", "END",
            "PRESET 13", "Ot 1", "Ds 0", "Wt x",
            "PRESET 14", "Td 5"}))

        Dim s As ColourSchemeData = Nothing
        Assert.True(ColourSchemePresets.TryGetPreset(12, s))
        ' The Td value is read as a packed ARGB integer, since the assertion compares ToArgb
        ' results.
        Assert.Equal(Color.FromArgb(255, 0, 0, 255).ToArgb(), s.TextDefault.ToArgb())
        Assert.True(s.HasDrawOnTop AndAlso s.DrawOnTop)
        ' The Ct value of 0 is raised to 1.
        Assert.Equal(1, s.CurveThickness)
        Assert.Equal(2.5, s.DashScale)
        Assert.False(s.HasEdgeDefault OrElse s.HasWireThickness)
        Assert.Equal("User 12 (saved)", ColourSchemePresets.PresetName(12))

        ' A saved built-in replaces the whole palette with what the block sets.
        Assert.True(ColourSchemePresets.TryGetPreset(4, s))
        Assert.Equal({True, False}, {s.HasEdgeDefault, s.HasTextDefault})
        Assert.Equal("Teal (saved)", ColourSchemePresets.PresetName(4))

        ' The block without END runs to the end of the file: PRESET 14 is ignored and its Td lands in 13.
        Assert.True(ColourSchemePresets.TryGetPreset(13, s))
        Assert.True(s.HasDrawOnTop AndAlso s.DrawOnTop)
        ' Ds 0 is invalid and a non-number for Wt is unreadable, so neither entry is kept.
        Assert.False(s.HasDashScale OrElse s.HasWireThickness)
        Assert.Equal(5, s.TextDefault.ToArgb())
        Assert.False(ColourSchemePresets.IsUserSaved(14))

        ' A block with a bad slot is skipped up to its END, PRESET lines inside it included.
        Assert.False(ColourSchemePresets.IsUserSaved(15))
        ' Slot 0 is outside the valid range, so no preset is found.
        Assert.False(ColourSchemePresets.TryGetPreset(0, s))
    End Sub

End Class
