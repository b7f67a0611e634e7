' Manages colour-scheme presets: ten built-in palettes (indices 1–10) built in code, plus a
' per-user text file holding overrides of those built-ins and extra slots 11–999. The file is read
' lazily into an in-memory dictionary on first access. Lookups go through TryGetPreset, which
' prefers a saved entry over the built-in palette. Saving or clearing updates the dictionary,
' invalidates the cached default scheme and rewrites the whole file. ApplyLook post-processes a
' scheme's colours through an HSL round trip for saturation, pastel softening and role-dependent
' alpha. Further helpers map one scheme to and from indexed GH_IO keys.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Globalization
Imports System.Drawing
Imports GH_IO.Serialization

Friend Module ColourSchemePresets

    ' 0 = Custom (add / clear colours manually).
    ' 1–10 = built-in palettes (never deletable); Save writes a user override to disk.
    ' 11+ = user-saved slots (persisted in ColourSchemeUserPresets.txt, not in .gh).
    Friend Const PresetCount As Integer = 10
    ''' <summary>
    ''' User slots start directly after the last built-in index, so 0, 1–10 and 11–999 never
    ''' overlap; any index outside 0–999 is neither built-in nor savable.
    ''' </summary>
    Friend Const FirstUserPresetIndex As Integer = 11
    Friend Const MaxUserPresetIndex As Integer = 999
    ''' <summary>
    ''' The default scheme is the built-in at this index, or the saved override at that index if one
    ''' exists on disk.
    ''' </summary>
    Friend Const DefaultPresetIndex As Integer = 10
    ''' <summary>
    ''' These three defaults are neutral inputs to ApplyLook: saturation 1 and pastel 0 change
    ''' nothing, and with remapping off the transparency is not used, so ApplyLook returns the
    ''' scheme untouched.
    ''' </summary>
    Friend Const DefaultSaturation As Double = 1.0
    Friend Const DefaultTransparency As Double = 0.0
    Friend Const DefaultPastel As Double = 0.0

    ''' <summary>
    ''' Fully opaque ARGB constants, built with explicit alpha 255 rather than taken from named
    ''' system colours.
    ''' </summary>
    Friend ReadOnly ColourIdleBlack As Color = Color.FromArgb(255, 0, 0, 0)
    Friend ReadOnly ColourHoverWhite As Color = Color.FromArgb(255, 255, 255, 255)
    Friend ReadOnly ColourSelectYellow As Color = Color.FromArgb(255, 255, 255, 0)

    ''' <summary>
    ''' Only valid while _defaultSchemeReady is True; GetDefaultScheme rebuilds it otherwise.
    ''' </summary>
    Private _defaultSchemeCache As ColourSchemeData
    ''' <summary>
    ''' Keyed by preset index and shared by built-in overrides (1–10) and user slots (11–999);
    ''' filled only by LoadFromDisk and SaveUserPreset, and mirrors the file after each successful
    ''' write.
    ''' </summary>
    Private ReadOnly UserPresets As New Dictionary(Of Integer, ColourSchemeData)
    ''' <summary>
    ''' True once a load has been started without throwing; PersistToDisk refuses to write while it
    ''' is False, so a failed read never overwrites the file with an empty dictionary.
    ''' </summary>
    Private _diskLoaded As Boolean = False
    ''' <summary>
    ''' Cleared by every save, clear and load so the next GetDefaultScheme call rebuilds its cache
    ''' from current data.
    ''' </summary>
    Private _defaultSchemeReady As Boolean = False

    ''' <summary>
    ''' Selects which alpha curve AdjustColour applies when transparency remapping is on.
    ''' </summary>
    Private Enum ColourRole
        Text
        Edge
        Fill
    End Enum

    ''' <summary>
    ''' Index 0 (Custom) is deliberately excluded, so it can never be saved, overridden or loaded
    ''' from the file.
    ''' </summary>
    Friend Function IsBuiltInPreset(index As Integer) As Boolean
        Return index >= 1 AndAlso index <= PresetCount
    End Function

    Friend Function IsUserPresetSlot(index As Integer) As Boolean
        Return index >= FirstUserPresetIndex AndAlso index <= MaxUserPresetIndex
    End Function

    Friend Function IsSavablePresetSlot(index As Integer) As Boolean
        Return IsBuiltInPreset(index) OrElse IsUserPresetSlot(index)
    End Function

    ''' <summary>
    ''' Indices outside 0–10, including user slots, fall back to "Custom"; PresetName handles user
    ''' slots before reaching this.
    ''' </summary>
    Friend Function BuiltInBaseName(index As Integer) As String
        Select Case index
            Case 0 : Return "Custom"
            Case 1 : Return "Signal"
            Case 2 : Return "Azure"
            Case 3 : Return "Amber"
            Case 4 : Return "Teal"
            Case 5 : Return "Coral"
            Case 6 : Return "Forest"
            Case 7 : Return "Violet"
            Case 8 : Return "Pacific"
            Case 9 : Return "Ink"
            Case 10 : Return "Contrast"
            Case Else : Return "Custom"
        End Select
    End Function

    ''' <summary>
    ''' Triggers the lazy disk load so the "(saved)" suffix reflects the file. For example, index 12
    ''' with a stored entry gives "User 12 (saved)", index 3 without one gives "Amber", and index 0
    ''' or 1000 gives "Custom".
    ''' </summary>
    Friend Function PresetName(index As Integer) As String
        EnsureLoadedFromDisk()
        If IsUserPresetSlot(index) Then
            Return If(UserPresets.ContainsKey(index),
                      "User " & index.ToString & " (saved)",
                      "User " & index.ToString)
        End If
        If IsBuiltInPreset(index) Then
            Dim n = BuiltInBaseName(index)
            Return If(UserPresets.ContainsKey(index), n & " (saved)", n)
        End If
        Return BuiltInBaseName(index)
    End Function

    ''' <summary>
    ''' Builds the help text listing indices 0–10 with their current names. Each PresetName call may
    ''' trigger the disk load, so the suffixes are current when the text is built.
    ''' </summary>
    Friend Function PresetListDescription() As String
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("Colour scheme preset. 0 = Custom (empty). 1–10 = built-in (overridable on disk). 11+ = user presets on disk.")
        sb.AppendLine("Pulse Save preset (Sp) with P 1–10 to override that built-in, or P ≥ 11 for a user slot.")
        sb.AppendLine("File: " & UserPresetsFilePath())
        For i As Integer = 0 To PresetCount
            sb.Append(i.ToString).Append(" ").AppendLine(PresetName(i))
        Next
        sb.AppendLine("11+ User (saved on disk)")
        Return sb.ToString.TrimEnd()
    End Function

    ''' <summary>
    ''' The range test runs first, so out-of-range indices answer False without touching the disk.
    ''' </summary>
    Friend Function IsUserSaved(index As Integer) As Boolean
        If Not IsSavablePresetSlot(index) Then Return False
        EnsureLoadedFromDisk()
        Return UserPresets.ContainsKey(index)
    End Function

    ''' <summary>
    ''' Rejects index 0, out-of-range indices and schemes with nothing set. The in-memory entry is
    ''' replaced before the write, so a False result from PersistToDisk still leaves the new scheme
    ''' visible to lookups until the next reload.
    ''' </summary>
    Friend Function SaveUserPreset(index As Integer, scheme As ColourSchemeData) As Boolean
        If Not IsSavablePresetSlot(index) OrElse Not scheme.HasAny() Then Return False
        EnsureLoadedFromDisk()
        UserPresets(index) = scheme.Duplicate()
        ' Saving over the default slot changes what GetDefaultScheme must return, so its cache is
        ' dropped on every save.
        _defaultSchemeReady = False
        Return PersistToDisk()
    End Function

    Friend Sub ClearUserPreset(index As Integer)
        If Not IsSavablePresetSlot(index) Then Return
        EnsureLoadedFromDisk()
        ' Remove returns False when the slot was empty, so clearing an unsaved slot neither
        ' touches the cache nor rewrites the file.
        If UserPresets.Remove(index) Then
            _defaultSchemeReady = False
            PersistToDisk()
        End If
    End Sub

    ''' <summary>
    ''' Returns early when nothing is stored, so an empty store never causes a file write.
    ''' </summary>
    Friend Sub ClearAllUserPresets()
        EnsureLoadedFromDisk()
        If UserPresets.Count = 0 Then Return
        UserPresets.Clear()
        _defaultSchemeReady = False
        PersistToDisk()
    End Sub

    ''' <summary>
    ''' Resolution order: a saved entry at a savable index wins, then the built-in palette for 1–10.
    ''' Index 0, empty user slots and out-of-range indices return False with scheme set to Nothing,
    ''' so callers must check the result before using scheme.
    ''' </summary>
    Friend Function TryGetPreset(index As Integer, ByRef scheme As ColourSchemeData) As Boolean
        scheme = Nothing
        EnsureLoadedFromDisk()
        ' The instance created here is replaced by TryGetValue whenever the key is present.
        Dim saved As New ColourSchemeData
        If IsSavablePresetSlot(index) AndAlso UserPresets.TryGetValue(index, saved) Then
            scheme = saved.Duplicate()
            Return True
        End If
        If IsBuiltInPreset(index) Then
            ' BuildPreset constructs a fresh palette on every call, so callers never share a
            ' built-in instance.
            scheme = BuildPreset(index)
            Return True
        End If
        If IsUserPresetSlot(index) Then Return False
        Return False
    End Function

    Friend Function GetDefaultScheme() As ColourSchemeData
        If Not _defaultSchemeReady Then
            Dim s As New ColourSchemeData
            If Not TryGetPreset(DefaultPresetIndex, s) Then
                s = BuildPreset(DefaultPresetIndex)
            End If
            ' A saved override is returned exactly as stored. Otherwise ApplyLook runs with the
            ' neutral defaults and remapping off, which makes it return at its early-exit check
            ' and leaves the built-in unchanged.
            If Not IsUserSaved(DefaultPresetIndex) Then
                ApplyLook(s, DefaultSaturation, DefaultTransparency, DefaultPastel, False)
            End If
            _defaultSchemeCache = s
            ' Set only after the cache is assigned. The load triggered inside TryGetPreset resets
            ' the flag earlier in this call, so the flag is not undone.
            _defaultSchemeReady = True
        End If
        Return _defaultSchemeCache.Duplicate()
    End Function

    ''' <summary>
    ''' On macOS the folder goes under Library/Application Support, on Windows under the roaming
    ''' application-data folder; any other platform falls back to a .config folder in the user's
    ''' home directory.
    ''' </summary>
    Friend Function UserPresetsDirectory() As String
        Dim home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        If RuntimeInformation.IsOSPlatform(OSPlatform.OSX) Then
            Return Path.Combine(home, "Library", "Application Support", "GumballGH")
        ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GumballGH")
        End If
        Return Path.Combine(home, ".config", "GumballGH")
    End Function

    Friend Function UserPresetsFilePath() As String
        Return Path.Combine(UserPresetsDirectory(), "ColourSchemeUserPresets.txt")
    End Function

    Private Sub EnsureLoadedFromDisk()
        If _diskLoaded Then Return
        ' The flag is set before loading and cleared again when the load throws, so a failed load
        ' (file locked or unreadable) is retried on the next access. The error is swallowed.
        _diskLoaded = True
        Try
            LoadFromDisk()
        Catch
            _diskLoaded = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file and rebuilds the dictionary from scratch. A missing file leaves it
    ''' empty, and that is not an error. Each block starts with a "PRESET n" line and runs to a line
    ''' reading "END". Blank lines and lines starting with "#" are skipped both inside and outside
    ''' blocks. Text outside a block that is not a header is ignored.
    ''' </summary>
    Private Sub LoadFromDisk()
        UserPresets.Clear()
        Dim filePath = UserPresetsFilePath()
        If Not File.Exists(filePath) Then Return
        Dim lines = File.ReadAllLines(filePath, System.Text.Encoding.UTF8)
        Dim i As Integer = 0
        While i < lines.Length
            Dim raw = lines(i).Trim()
            i += 1
            If raw.Length = 0 OrElse raw.StartsWith("#", StringComparison.Ordinal) Then Continue While
            If Not raw.StartsWith("PRESET ", StringComparison.OrdinalIgnoreCase) Then Continue While
            ' Seven characters is the length of "PRESET " including its trailing space; the header
            ' match ignores case, so "preset 12" is accepted too.
            Dim indexText = raw.Substring(7).Trim()
            Dim index As Integer = 0
            ' A non-numeric index, index 0 or an index above 999 makes the loader skip forward
            ' past the matching END. Without that, the block's field lines would be scanned as if
            ' they were outside any block.
            If Not Integer.TryParse(indexText, index) OrElse Not IsSavablePresetSlot(index) Then
                While i < lines.Length AndAlso Not lines(i).Trim().Equals("END", StringComparison.OrdinalIgnoreCase)
                    i += 1
                End While
                ' Steps over the END line itself; if the file ended without one, the outer loop
                ' simply stops.
                If i < lines.Length Then i += 1
                Continue While
            End If
            Dim s As New ColourSchemeData
            ' A block missing its END consumes every remaining line as fields, so any later PRESET
            ' header is treated as an unknown field and ignored.
            While i < lines.Length
                Dim line = lines(i).Trim()
                i += 1
                If line.Equals("END", StringComparison.OrdinalIgnoreCase) Then Exit While
                If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue While
                ParsePresetField(line, s)
            End While
            ' Blocks with no recognised field are dropped. A repeated index overwrites the earlier
            ' entry, so the last block in the file wins.
            If s.HasAny() Then
                UserPresets(index) = s
            End If
        End While
        _defaultSchemeReady = False
    End Sub

    ''' <summary>
    ''' Each line is "KEY value" split at the first space. The key is matched case-insensitively, so
    ''' the mixed-case keys PersistToDisk writes ("Td", "Ct", …) match these upper-case cases. A
    ''' line without a space, an unknown key or an unparsable value leaves the scheme unchanged, and
    ''' its Has flag stays False.
    ''' </summary>
    Private Sub ParsePresetField(line As String, ByRef s As ColourSchemeData)
        Dim sp = line.IndexOf(" "c)
        If sp <= 0 Then Return
        Dim key = line.Substring(0, sp).Trim()
        Dim val = line.Substring(sp + 1).Trim()
        Dim col As Integer = 0
        Dim n As Integer = 0
        Select Case key.ToUpperInvariant()
            Case "TD"
                ' Colours are stored as the signed 32-bit value from Color.ToArgb. For example,
                ' opaque black (255,0,0,0) is written as -16777216, and Color.FromArgb(-16777216)
                ' restores it exactly.
                If Integer.TryParse(val, col) Then
                    s.TextDefault = Color.FromArgb(col)
                    s.HasTextDefault = True
                End If
            Case "TH"
                If Integer.TryParse(val, col) Then
                    s.TextHover = Color.FromArgb(col)
                    s.HasTextHover = True
                End If
            Case "TC"
                If Integer.TryParse(val, col) Then
                    s.TextClicked = Color.FromArgb(col)
                    s.HasTextClicked = True
                End If
            Case "ED"
                If Integer.TryParse(val, col) Then
                    s.EdgeDefault = Color.FromArgb(col)
                    s.HasEdgeDefault = True
                End If
            Case "EH"
                If Integer.TryParse(val, col) Then
                    s.EdgeHover = Color.FromArgb(col)
                    s.HasEdgeHover = True
                End If
            Case "EC"
                If Integer.TryParse(val, col) Then
                    s.EdgeClicked = Color.FromArgb(col)
                    s.HasEdgeClicked = True
                End If
            Case "FD"
                If Integer.TryParse(val, col) Then
                    s.FillDefault = Color.FromArgb(col)
                    s.HasFillDefault = True
                End If
            Case "FH"
                If Integer.TryParse(val, col) Then
                    s.FillHover = Color.FromArgb(col)
                    s.HasFillHover = True
                End If
            Case "FC"
                If Integer.TryParse(val, col) Then
                    s.FillClicked = Color.FromArgb(col)
                    s.HasFillClicked = True
                End If
            Case "GB"
                If Integer.TryParse(val, col) Then
                    s.BodyColour = Color.FromArgb(col)
                    s.HasBodyColour = True
                End If
            Case "GE"
                If Integer.TryParse(val, col) Then
                    s.GeometryEdgeColour = Color.FromArgb(col)
                    s.HasGeometryEdgeColour = True
                End If
            Case "CT"
                If Integer.TryParse(val, n) Then
                    ' Thicknesses below 1 are raised to 1, so "Ct 0" or "Ct -3" load as 1.
                    s.CurveThickness = Math.Max(1, n)
                    s.HasCurveThickness = True
                End If
            Case "WT"
                If Integer.TryParse(val, n) Then
                    s.WireThickness = Math.Max(1, n)
                    s.HasWireThickness = True
                End If
            Case "DS"
                Dim ds As Double = 1.0
                ' Parsing is tried with the invariant culture first, matching the "R" format
                ' PersistToDisk writes. The current culture is the fallback. Zero, negative, NaN
                ' and infinite values are rejected and leave HasDashScale False.
                If (Double.TryParse(val, NumberStyles.Float, CultureInfo.InvariantCulture, ds) OrElse
                    Double.TryParse(val, ds)) AndAlso
                   ds > 0 AndAlso Not Double.IsNaN(ds) AndAlso Not Double.IsInfinity(ds) Then
                    s.DashScale = ds
                    s.HasDashScale = True
                End If
            Case "HT"
                If Integer.TryParse(val, n) Then
                    s.HandleThickness = Math.Max(1, n)
                    s.HasHandleThickness = True
                End If
            Case "OT"
                Dim ot As Boolean = False
                ' Accepts "True"/"False" in any case, or an integer where any non-zero value means
                ' True. PersistToDisk writes "1" or "0".
                If Boolean.TryParse(val, ot) Then
                    s.DrawOnTop = ot
                    s.HasDrawOnTop = True
                ElseIf Integer.TryParse(val, n) Then
                    s.DrawOnTop = (n <> 0)
                    s.HasDrawOnTop = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the whole file from memory in ascending slot order, so comments or unknown lines in
    ''' the existing file are lost. Returns False on any I/O failure, or without writing when the
    ''' file could not be loaded; memory then already holds the change while the file does not.
    ''' </summary>
    Private Function PersistToDisk() As Boolean
        If Not _diskLoaded Then Return False
        Try
            Dim dir = UserPresetsDirectory()
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("# GumballGH Colour Scheme presets on disk (built-in overrides 1–10 and user slots P ≥ 11)")
            sb.AppendLine("# Not stored in .gh files — shared across documents.")
            ' Dictionary enumeration order is not guaranteed, so the keys are copied and sorted to
            ' make the file list slots in ascending order.
            Dim keys As New List(Of Integer)(UserPresets.Keys)
            keys.Sort()
            For Each idx In keys
                Dim s = UserPresets(idx)
                ' Mirrors the loader, which drops blocks with no fields, so an empty scheme is
                ' never written.
                If Not s.HasAny() Then Continue For
                sb.Append("PRESET ").AppendLine(idx.ToString)
                If s.HasTextDefault Then sb.Append("Td ").AppendLine(s.TextDefault.ToArgb().ToString)
                If s.HasTextHover Then sb.Append("Th ").AppendLine(s.TextHover.ToArgb().ToString)
                If s.HasTextClicked Then sb.Append("Tc ").AppendLine(s.TextClicked.ToArgb().ToString)
                If s.HasEdgeDefault Then sb.Append("Ed ").AppendLine(s.EdgeDefault.ToArgb().ToString)
                If s.HasEdgeHover Then sb.Append("Eh ").AppendLine(s.EdgeHover.ToArgb().ToString)
                If s.HasEdgeClicked Then sb.Append("Ec ").AppendLine(s.EdgeClicked.ToArgb().ToString)
                If s.HasFillDefault Then sb.Append("Fd ").AppendLine(s.FillDefault.ToArgb().ToString)
                If s.HasFillHover Then sb.Append("Fh ").AppendLine(s.FillHover.ToArgb().ToString)
                If s.HasFillClicked Then sb.Append("Fc ").AppendLine(s.FillClicked.ToArgb().ToString)
                If s.HasBodyColour Then sb.Append("Gb ").AppendLine(s.BodyColour.ToArgb().ToString)
                If s.HasGeometryEdgeColour Then sb.Append("Ge ").AppendLine(s.GeometryEdgeColour.ToArgb().ToString)
                If s.HasCurveThickness Then sb.Append("Ct ").AppendLine(s.CurveThickness.ToString)
                If s.HasWireThickness Then sb.Append("Wt ").AppendLine(s.WireThickness.ToString)
                ' The "R" round-trip format with the invariant culture keeps the double exact and
                ' always uses "." as the decimal separator, whatever the machine's locale.
                If s.HasDashScale Then sb.Append("Ds ").AppendLine(s.DashScale.ToString("R", CultureInfo.InvariantCulture))
                If s.HasHandleThickness Then sb.Append("Ht ").AppendLine(s.HandleThickness.ToString)
                If s.HasDrawOnTop Then sb.Append("Ot ").AppendLine(If(s.DrawOnTop, "1", "0"))
                sb.AppendLine("END")
            Next
            ' WriteAllText replaces the file's previous contents in full.
            File.WriteAllText(UserPresetsFilePath(), sb.ToString(), System.Text.Encoding.UTF8)
            Return True
        Catch
            Return False
        End Try
    End Function

    ' User presets are persisted on disk, not in canvas .gh files.

    Friend Sub WriteUserPresets(writer As GH_IO.Serialization.GH_IWriter)
        ' Disk-backed only; intentionally no-op for document serialization.
    End Sub

    Friend Sub ReadUserPresets(reader As GH_IO.Serialization.GH_IReader)
        ' Disk-backed only; intentionally no-op for document serialization.
    End Sub

    ''' <summary>
    ''' Writes one scheme under keys formed from prefix, a field suffix and the item index i. Each
    ''' optional value gets a Boolean presence key first, and the value key is written only when the
    ''' flag is set, which is the layout TryReadSchemeChunk expects.
    ''' </summary>
    Private Sub WriteSchemeChunk(writer As GH_IWriter, prefix As String, i As Integer, s As ColourSchemeData)
        WriteColour(writer, prefix & "_Td", i, s.HasTextDefault, s.TextDefault)
        WriteColour(writer, prefix & "_Th", i, s.HasTextHover, s.TextHover)
        WriteColour(writer, prefix & "_Tc", i, s.HasTextClicked, s.TextClicked)
        WriteColour(writer, prefix & "_Ed", i, s.HasEdgeDefault, s.EdgeDefault)
        WriteColour(writer, prefix & "_Eh", i, s.HasEdgeHover, s.EdgeHover)
        WriteColour(writer, prefix & "_Ec", i, s.HasEdgeClicked, s.EdgeClicked)
        WriteColour(writer, prefix & "_Fd", i, s.HasFillDefault, s.FillDefault)
        WriteColour(writer, prefix & "_Fh", i, s.HasFillHover, s.FillHover)
        WriteColour(writer, prefix & "_Fc", i, s.HasFillClicked, s.FillClicked)
        WriteColour(writer, prefix & "_Gb", i, s.HasBodyColour, s.BodyColour)
        WriteColour(writer, prefix & "_Ge", i, s.HasGeometryEdgeColour, s.GeometryEdgeColour)
        writer.SetBoolean(prefix & "_HasCt", i, s.HasCurveThickness)
        If s.HasCurveThickness Then writer.SetInt32(prefix & "_Ct", i, s.CurveThickness)
        writer.SetBoolean(prefix & "_HasWt", i, s.HasWireThickness)
        If s.HasWireThickness Then writer.SetInt32(prefix & "_Wt", i, s.WireThickness)
        writer.SetBoolean(prefix & "_HasDs", i, s.HasDashScale)
        If s.HasDashScale Then writer.SetDouble(prefix & "_Ds", i, s.DashScale)
        writer.SetBoolean(prefix & "_HasHt", i, s.HasHandleThickness)
        If s.HasHandleThickness Then writer.SetInt32(prefix & "_Ht", i, s.HandleThickness)
        writer.SetBoolean(prefix & "_HasOt", i, s.HasDrawOnTop)
        If s.HasDrawOnTop Then writer.SetBoolean(prefix & "_Ot", i, s.DrawOnTop)
    End Sub

    ''' <summary>
    ''' Inverse of WriteSchemeChunk: s is replaced by a new scheme and filled only from keys found
    ''' under prefix and index i. Returns False when nothing was present, so callers can tell an
    ''' absent chunk from a real one.
    ''' </summary>
    Private Function TryReadSchemeChunk(reader As GH_IReader, prefix As String, i As Integer, ByRef s As ColourSchemeData) As Boolean
        s = New ColourSchemeData()
        ReadColour(reader, prefix & "_Td", i, s.HasTextDefault, s.TextDefault)
        ReadColour(reader, prefix & "_Th", i, s.HasTextHover, s.TextHover)
        ReadColour(reader, prefix & "_Tc", i, s.HasTextClicked, s.TextClicked)
        ReadColour(reader, prefix & "_Ed", i, s.HasEdgeDefault, s.EdgeDefault)
        ReadColour(reader, prefix & "_Eh", i, s.HasEdgeHover, s.EdgeHover)
        ReadColour(reader, prefix & "_Ec", i, s.HasEdgeClicked, s.EdgeClicked)
        ReadColour(reader, prefix & "_Fd", i, s.HasFillDefault, s.FillDefault)
        ReadColour(reader, prefix & "_Fh", i, s.HasFillHover, s.FillHover)
        ReadColour(reader, prefix & "_Fc", i, s.HasFillClicked, s.FillClicked)
        ReadColour(reader, prefix & "_Gb", i, s.HasBodyColour, s.BodyColour)
        ReadColour(reader, prefix & "_Ge", i, s.HasGeometryEdgeColour, s.GeometryEdgeColour)
        Dim hasCt As Boolean = False
        ' A missing presence key leaves the flag False, and the value is skipped. If the flag is
        ' set but the value key is missing, the default 1 is kept and still flagged as present.
        reader.TryGetBoolean(prefix & "_HasCt", i, hasCt)
        If hasCt Then
            Dim ct As Integer = 1
            reader.TryGetInt32(prefix & "_Ct", i, ct)
            s.CurveThickness = Math.Max(1, ct)
            s.HasCurveThickness = True
        End If
        Dim hasWt As Boolean = False
        reader.TryGetBoolean(prefix & "_HasWt", i, hasWt)
        If hasWt Then
            Dim wt As Integer = 1
            reader.TryGetInt32(prefix & "_Wt", i, wt)
            s.WireThickness = Math.Max(1, wt)
            s.HasWireThickness = True
        End If
        Dim hasDs As Boolean = False
        reader.TryGetBoolean(prefix & "_HasDs", i, hasDs)
        If hasDs Then
            Dim ds As Double = 1.0
            ' If the flag is set but the value is missing, ds stays 1.0 and passes the check, so
            ' the scheme gets dash scale 1.0. A stored zero, negative, NaN or infinite value is
            ' dropped instead.
            reader.TryGetDouble(prefix & "_Ds", i, ds)
            If ds > 0 AndAlso Not Double.IsNaN(ds) AndAlso Not Double.IsInfinity(ds) Then
                s.DashScale = ds
                s.HasDashScale = True
            End If
        End If
        Dim hasHt As Boolean = False
        reader.TryGetBoolean(prefix & "_HasHt", i, hasHt)
        If hasHt Then
            Dim ht As Integer = 1
            reader.TryGetInt32(prefix & "_Ht", i, ht)
            s.HandleThickness = Math.Max(1, ht)
            s.HasHandleThickness = True
        End If
        Dim hasOt As Boolean = False
        reader.TryGetBoolean(prefix & "_HasOt", i, hasOt)
        If hasOt Then
            Dim ot As Boolean = False
            ' A missing value key leaves DrawOnTop False while still marking it present.
            reader.TryGetBoolean(prefix & "_Ot", i, ot)
            s.DrawOnTop = ot
            s.HasDrawOnTop = True
        End If
        Return s.HasAny()
    End Function

    ''' <summary>
    ''' The presence flag's key is the value key with "H" appended, for example "P_Td" and "P_TdH".
    ''' The colour is stored as its signed ARGB integer.
    ''' </summary>
    Private Sub WriteColour(writer As GH_IWriter, key As String, i As Integer, has As Boolean, col As Color)
        writer.SetBoolean(key & "H", i, has)
        If has Then writer.SetInt32(key, i, col.ToArgb())
    End Sub

    ''' <summary>
    ''' Outputs are reset first, so a missing flag, a False flag or a missing value always leaves
    ''' has False and col as Color.Empty, never a stale colour.
    ''' </summary>
    Private Sub ReadColour(reader As GH_IReader, key As String, i As Integer, ByRef has As Boolean, ByRef col As Color)
        has = False
        col = Color.Empty
        Dim flag As Boolean = False
        If Not reader.TryGetBoolean(key & "H", i, flag) Then Exit Sub
        If Not flag Then Exit Sub
        Dim n As Integer = 0
        If reader.TryGetInt32(key, i, n) Then
            col = Color.FromArgb(n)
            has = True
        End If
    End Sub

    Private Function C(a As Integer, r As Integer, g As Integer, b As Integer) As Color
        Return Color.FromArgb(a, r, g, b)
    End Function

    ''' <summary>
    ''' Each palette passes Full its arguments in order: text default, hover and clicked; edge
    ''' default, hover and clicked; fill default, hover and clicked; curve thickness, wire
    ''' thickness, dash scale and handle thickness; then body colour, geometry-edge colour and
    ''' draw-on-top.
    ''' </summary>
    Private Function BuildPreset(index As Integer) As ColourSchemeData
        Select Case index
            Case 1 ' Signal
                Return Full(C(255, 51, 65, 85),
                            C(255, 56, 189, 248),
                            C(255, 251, 191, 36),
                            C(255, 255, 120, 120),
                            C(255, 183, 120, 255),
                            C(255, 0, 0, 0),
                            C(255, 255, 120, 120),
                            C(255, 255, 255, 255),
                            C(150, 251, 191, 36),
                            2, 1, 3.23, 1,
                            C(255, 214, 214, 214),
                            C(255, 0, 0, 0),
                            False)
            Case 2 ' Azure
                Return Full(C(255, 147, 197, 253),
                            C(255, 59, 130, 246),
                            C(255, 29, 78, 216),
                            C(250, 120, 147, 255),
                            C(250, 71, 108, 255),
                            C(255, 148, 148, 148),
                            C(250, 120, 147, 255),
                            C(255, 255, 255, 255),
                            C(150, 37, 99, 235),
                            2, 2, 3.23, 7,
                            C(255, 89, 89, 89),
                            C(255, 148, 148, 148),
                            False)
            Case 3 ' Amber
                Return Full(C(255, 252, 211, 77),
                            C(255, 245, 158, 11),
                            C(255, 180, 83, 9),
                            C(255, 255, 116, 36),
                            C(250, 71, 108, 255),
                            C(255, 148, 148, 148),
                            C(149, 255, 255, 255),
                            C(255, 255, 255, 255),
                            C(155, 217, 119, 6),
                            2, 2, 3.23, 7,
                            C(123, 255, 116, 36),
                            C(255, 148, 148, 148),
                            False)
            Case 4 ' Teal
                Return Full(C(255, 148, 210, 189),
                            C(255, 10, 147, 150),
                            C(255, 0, 95, 115),
                            C(250, 120, 255, 221),
                            C(255, 153, 153, 153),
                            C(255, 148, 148, 148),
                            C(250, 120, 255, 221),
                            C(255, 255, 255, 255),
                            C(150, 10, 147, 150),
                            2, 2, 3.23, 7,
                            C(255, 222, 255, 235),
                            C(255, 148, 148, 148),
                            False)
            Case 5 ' Coral
                Return Full(C(255, 238, 155, 0),
                            C(255, 202, 103, 2),
                            C(255, 174, 32, 18),
                            C(255, 149, 79, 214),
                            C(255, 255, 255, 255),
                            C(255, 255, 82, 82),
                            C(255, 176, 92, 255),
                            C(255, 255, 92, 92),
                            C(155, 202, 103, 2),
                            4, 2, 2.82, 5,
                            C(255, 255, 82, 82),
                            C(255, 176, 92, 255),
                            False)
            Case 6 ' Forest
                Return Full(C(255, 167, 243, 208),
                            C(255, 16, 185, 129),
                            C(255, 4, 120, 87),
                            C(255, 34, 145, 0),
                            C(250, 214, 200, 45),
                            C(255, 255, 255, 255),
                            C(149, 29, 48, 33),
                            C(142, 158, 100, 100),
                            C(150, 16, 185, 129),
                            2, 2, 3.23, 4,
                            C(123, 5, 103, 122),
                            C(255, 255, 255, 255),
                            False)
            Case 7 ' Violet
                Return Full(C(255, 196, 181, 253),
                            C(255, 139, 92, 246),
                            C(255, 109, 40, 217),
                            C(255, 133, 160, 255),
                            C(255, 84, 255, 25),
                            C(255, 255, 255, 255),
                            C(255, 160, 179, 245),
                            C(255, 215, 114, 245),
                            C(150, 139, 92, 246),
                            2, 1, 1.04, 2,
                            C(255, 215, 114, 245),
                            C(255, 255, 255, 255),
                            False)
            Case 8 ' Pacific
                Return Full(C(255, 0, 95, 115),
                            C(255, 10, 147, 150),
                            C(255, 238, 155, 0),
                            C(255, 133, 160, 255),
                            C(255, 245, 245, 245),
                            C(255, 255, 255, 255),
                            C(255, 41, 14, 138),
                            C(255, 100, 124, 222),
                            C(140, 238, 155, 0),
                            2, 4, 1.04, 10,
                            C(255, 100, 124, 222),
                            C(255, 255, 255, 255),
                            False)
            Case 9 ' Ink
                Return Full(C(255, 15, 40, 90),
                            C(255, 34, 211, 238),
                            C(255, 233, 216, 166),
                            C(255, 255, 255, 255),
                            C(255, 0, 0, 0),
                            C(165, 217, 217, 217),
                            C(154, 84, 84, 84),
                            C(255, 102, 102, 102),
                            C(140, 233, 216, 166),
                            4, 2, 2.82, 5,
                            C(165, 217, 217, 217),
                            C(154, 84, 84, 84),
                            False)
            Case 10 ' Contrast
                Return Full(C(255, 0, 0, 0),
                            C(255, 255, 255, 255),
                            C(255, 255, 255, 0),
                            C(255, 255, 255, 255),
                            C(255, 202, 0, 122),
                            C(255, 255, 255, 0),
                            C(255, 125, 125, 125),
                            C(255, 255, 255, 255),
                            C(160, 255, 255, 0),
                            1, 1, 8.76, 8,
                            C(255, 255, 255, 255),
                            C(255, 255, 255, 255),
                            False)
            ' Index 0 and anything outside 1–10 get a new, unfilled scheme; TryGetPreset only
            ' calls this for 1–10.
            Case Else
                Return New ColourSchemeData()
        End Select
    End Function

    ''' <summary>
    ''' Builds a scheme with every Has flag set, so each built-in palette defines every field,
    ''' unlike parsed or saved schemes, which may set only some.
    ''' </summary>
    Private Function Full(td As Color, th As Color, tc As Color,
                          ed As Color, eh As Color, ec As Color,
                          fd As Color, fh As Color, fc As Color,
                          curveThickness As Integer, wireThickness As Integer, dashScale As Double, handleThickness As Integer,
                          bodyColour As Color, geometryEdgeColour As Color, Optional drawOnTop As Boolean = False) As ColourSchemeData
        Return New ColourSchemeData() With {
            .TextDefault = td, .HasTextDefault = True,
            .TextHover = th, .HasTextHover = True,
            .TextClicked = tc, .HasTextClicked = True,
            .EdgeDefault = ed, .HasEdgeDefault = True,
            .EdgeHover = eh, .HasEdgeHover = True,
            .EdgeClicked = ec, .HasEdgeClicked = True,
            .FillDefault = fd, .HasFillDefault = True,
            .FillHover = fh, .HasFillHover = True,
            .FillClicked = fc, .HasFillClicked = True,
            .BodyColour = bodyColour, .HasBodyColour = True,
            .GeometryEdgeColour = geometryEdgeColour, .HasGeometryEdgeColour = True,
            .CurveThickness = Math.Max(1, curveThickness), .HasCurveThickness = True,
            .WireThickness = Math.Max(1, wireThickness), .HasWireThickness = True,
            .DashScale = If(dashScale > 0 AndAlso Not Double.IsNaN(dashScale) AndAlso Not Double.IsInfinity(dashScale), dashScale, 1.0), .HasDashScale = True,
            .HandleThickness = Math.Max(1, handleThickness), .HasHandleThickness = True,
            .DrawOnTop = drawOnTop, .HasDrawOnTop = True
        }
    End Function

    ''' <summary>
    ''' Adjusts every colour present in the scheme in place, with the scheme passed ByRef. Inputs
    ''' are clamped: saturation to 0–3, transparency and pastel to 0–1. Text colours use the Text
    ''' alpha curve, edge and geometry-edge colours use Edge, and fill and body colours use Fill.
    ''' </summary>
    Friend Sub ApplyLook(ByRef scheme As ColourSchemeData, saturation As Double, transparency As Double, pastel As Double, Optional remapTransparency As Boolean = True)
        If Not scheme.HasAnyColour() Then Return
        Dim sat = Clamp(saturation, 0, 3)
        Dim tr = Clamp(transparency, 0, 1)
        Dim ps = Clamp(pastel, 0, 1)
        Dim satChanged = Math.Abs(sat - 1.0) >= 0.0001
        Dim pastelOn = ps > 0.0001
        ' Returns without touching any colour when the call would be a no-op. For example,
        ' saturation 1.00005, pastel 0 and remapping off falls inside the tolerances and skips the
        ' HSL round trip and its rounding.
        If Not satChanged AndAlso Not pastelOn AndAlso Not remapTransparency Then Return
        If scheme.HasTextDefault Then scheme.TextDefault = AdjustColour(scheme.TextDefault, sat, tr, ps, ColourRole.Text, remapTransparency)
        If scheme.HasTextHover Then scheme.TextHover = AdjustColour(scheme.TextHover, sat, tr, ps, ColourRole.Text, remapTransparency)
        If scheme.HasTextClicked Then scheme.TextClicked = AdjustColour(scheme.TextClicked, sat, tr, ps, ColourRole.Text, remapTransparency)
        If scheme.HasEdgeDefault Then scheme.EdgeDefault = AdjustColour(scheme.EdgeDefault, sat, tr, ps, ColourRole.Edge, remapTransparency)
        If scheme.HasEdgeHover Then scheme.EdgeHover = AdjustColour(scheme.EdgeHover, sat, tr, ps, ColourRole.Edge, remapTransparency)
        If scheme.HasEdgeClicked Then scheme.EdgeClicked = AdjustColour(scheme.EdgeClicked, sat, tr, ps, ColourRole.Edge, remapTransparency)
        If scheme.HasFillDefault Then scheme.FillDefault = AdjustColour(scheme.FillDefault, sat, tr, ps, ColourRole.Fill, remapTransparency)
        If scheme.HasFillHover Then scheme.FillHover = AdjustColour(scheme.FillHover, sat, tr, ps, ColourRole.Fill, remapTransparency)
        If scheme.HasFillClicked Then scheme.FillClicked = AdjustColour(scheme.FillClicked, sat, tr, ps, ColourRole.Fill, remapTransparency)
        If scheme.HasBodyColour Then scheme.BodyColour = AdjustColour(scheme.BodyColour, sat, tr, ps, ColourRole.Fill, remapTransparency)
        If scheme.HasGeometryEdgeColour Then scheme.GeometryEdgeColour = AdjustColour(scheme.GeometryEdgeColour, sat, tr, ps, ColourRole.Edge, remapTransparency)
    End Sub

    Private Function Clamp(v As Double, lo As Double, hi As Double) As Double
        If v < lo Then Return lo
        If v > hi Then Return hi
        Return v
    End Function

    ''' <summary>
    ''' Scales HSL saturation, optionally softens towards pastel, then either keeps the source alpha
    ''' or replaces it with a role-based alpha. Even with saturation 1 the HSL round trip can move a
    ''' channel by one through rounding.
    ''' </summary>
    Private Function AdjustColour(colour As Color, saturation As Double, transparency As Double, pastel As Double, role As ColourRole, remapTransparency As Boolean) As Color
        Dim h As Double, s As Double, l As Double
        RgbToHsl(colour.R, colour.G, colour.B, h, s, l)
        s = Clamp(s * saturation, 0, 1)
        If pastel > 0.0001 Then
            ' Pastel both desaturates and lightens. At pastel 1 saturation falls to 35% of its
            ' value, and lightness moves 85% of the way to 0.78, so l = 0.5 becomes 0.5 + 0.28 ×
            ' 0.85 = 0.738.
            s = Clamp(s * (1.0 - 0.65 * pastel), 0, 1)
            l = Clamp(l + (0.78 - l) * pastel * 0.85, 0, 1)
            Dim pastelCol = HslToColor(colour.A, h, s, l)
            ' Then each channel is pushed a further 45% × pastel towards white. At pastel 1 a
            ' channel of 100 becomes 100 + 155 × 0.45 = 169.75, which CInt rounds to 170.
            Dim rr As Integer = CInt(pastelCol.R + (255 - pastelCol.R) * pastel * 0.45)
            Dim gg As Integer = CInt(pastelCol.G + (255 - pastelCol.G) * pastel * 0.45)
            Dim bb As Integer = CInt(pastelCol.B + (255 - pastelCol.B) * pastel * 0.45)
            colour = Color.FromArgb(colour.A, ClampByte(rr), ClampByte(gg), ClampByte(bb))
            ' Re-derives h, s and l from the blended colour; they are not used again in this call.
            RgbToHsl(colour.R, colour.G, colour.B, h, s, l)
        Else
            colour = HslToColor(colour.A, h, s, l)
        End If
        If Not remapTransparency Then
            ' Without remapping, the source alpha is kept, so built-in translucent colours keep
            ' their authored opacity.
            Return Color.FromArgb(colour.A, colour.R, colour.G, colour.B)
        End If
        Dim alpha As Integer
        Select Case role
            Case ColourRole.Text
                ' Text fades least, keeping at least 75% of full alpha. At transparency 0.5 the
                ' result is 255 × (1 − 0.125) = 223.125, which CInt makes 223.
                alpha = ClampByte(CInt(255 * (1.0 - transparency * 0.25)))
                If alpha < 180 AndAlso transparency < 0.9 Then
                    alpha = Math.Max(alpha, 180)
                End If
            Case ColourRole.Edge
                ' Edges fade at 75% of the transparency rate. At transparency 0.5 the result is
                ' 255 × (1 − 0.375) = 159.375, which becomes 159.
                alpha = ClampByte(CInt(255 * (1.0 - transparency * 0.75)))
                If alpha < 40 AndAlso transparency < 0.95 Then
                    alpha = 40
                End If
            Case Else
                ' Fill and body colours fade linearly to fully clear at transparency 1. At 0.5 the
                ' result is 127.5, which CInt rounds to even: 128.
                alpha = ClampByte(CInt(255 * (1.0 - transparency)))
        End Select
        Return Color.FromArgb(alpha, colour.R, colour.G, colour.B)
    End Function

    Private Function ClampByte(v As Integer) As Integer
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return v
    End Function

    ''' <summary>
    ''' Standard RGB→HSL with h, s and l each in 0–1. Greys (max equals min within 1e-6) get hue and
    ''' saturation 0. Pure red (255,0,0) gives l = 0.5, s = 1, h = 0. Pure green (0,255,0) takes the
    ''' second branch, giving (0 − 0)/1 + 2 = 2, and dividing by 6 gives h ≈ 0.333.
    ''' </summary>
    Private Sub RgbToHsl(r As Integer, g As Integer, b As Integer, ByRef h As Double, ByRef s As Double, ByRef l As Double)
        Dim rd = r / 255.0, gd = g / 255.0, bd = b / 255.0
        Dim mx = Math.Max(rd, Math.Max(gd, bd))
        Dim mn = Math.Min(rd, Math.Min(gd, bd))
        l = (mx + mn) * 0.5
        If Math.Abs(mx - mn) < 0.000001 Then
            h = 0 : s = 0
        Else
            Dim d = mx - mn
            s = If(l > 0.5, d / (2.0 - mx - mn), d / (mx + mn))
            If mx = rd Then
                ' Adding 6 keeps the red-sector hue non-negative before the division by 6. For
                ' example, magenta-leaning (255,0,128) would otherwise give a negative value.
                h = (gd - bd) / d + (If(gd < bd, 6.0, 0.0))
            ElseIf mx = gd Then
                h = (bd - rd) / d + 2.0
            Else
                h = (rd - gd) / d + 4.0
            End If
            h = h / 6.0
        End If
    End Sub

    ''' <summary>
    ''' Inverse of RgbToHsl. Zero saturation gives a grey of lightness l. Otherwise each channel
    ''' samples HueToRgb at the hue shifted by +1/3, 0 and −1/3. Channels are scaled to 0–255 with
    ''' CInt, which rounds, and clamped, and the alpha is clamped too.
    ''' </summary>
    Private Function HslToColor(a As Integer, h As Double, s As Double, l As Double) As Color
        Dim r As Double, g As Double, b As Double
        If s <= 0.000001 Then
            r = l : g = l : b = l
        Else
            Dim q = If(l < 0.5, l * (1.0 + s), l + s - l * s)
            Dim p = 2.0 * l - q
            r = HueToRgb(p, q, h + 1.0 / 3.0)
            g = HueToRgb(p, q, h)
            b = HueToRgb(p, q, h - 1.0 / 3.0)
        End If
        Return Color.FromArgb(ClampByte(a), ClampByte(CInt(r * 255.0)), ClampByte(CInt(g * 255.0)), ClampByte(CInt(b * 255.0)))
    End Function

    ''' <summary>
    ''' Piecewise linear hue ramp. t is wrapped once into 0–1, which covers the ±1/3 offsets for any
    ''' h in 0–1. It rises from p to q over the first sixth, holds q until 1/2, falls back to p by
    ''' 2/3 and stays at p after that.
    ''' </summary>
    Private Function HueToRgb(p As Double, q As Double, t As Double) As Double
        Dim tt = t
        If tt < 0 Then tt += 1
        If tt > 1 Then tt -= 1
        If tt < 1.0 / 6.0 Then Return p + (q - p) * 6.0 * tt
        If tt < 0.5 Then Return q
        If tt < 2.0 / 3.0 Then Return p + (q - p) * (2.0 / 3.0 - tt) * 6.0
        Return p
    End Function

End Module
