Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

''' <summary>
''' Pure snapshot-to-snapshot layer: no knowledge of concrete payload types.
''' Caches consume the returned slot map to carry their own payload lists forward.
'''
''' <para>
''' The map convention is slot-to-slot: for new slot <c>i</c>, <c>map(i)</c> is the old slot index
''' whose payload should be adopted, or -1 if the slot is new or no old payload was assigned.
''' </para>
''' </summary>
Friend Module SlotRemapper

    ''' <summary>
    ''' Build a slot-to-slot map from the old snapshot to the new.
    ''' A missing snapshot yields an empty map. <paramref name="requireMatchingPaths" /> is
    ''' forwarded to the underlying matcher.
    ''' </summary>
    Friend Function BuildSlotMap(
        ByVal oldSnap As SlotCacheSnapshot,
        ByVal newSnap As SlotCacheSnapshot,
        Optional ByVal requireMatchingPaths As Boolean = False) As Integer()

        ' An empty map leads RemapPayloads to return all-default payloads.
        If oldSnap Is Nothing OrElse newSnap Is Nothing Then
            Return Array.Empty(Of Integer)()
        End If
        Return ProximityMatching.BuildTransformSlotMapFromKeys(
            oldSnap.Keys,
            newSnap.Keys,
            oldSnap.Paths, oldSnap.BranchIndices,
            newSnap.Paths, newSnap.BranchIndices,
            requireMatchingPaths,
            oldSnap.StableKeys, newSnap.StableKeys)
    End Function

    ''' <summary>
    ''' Generic payload remap. Allocates a new payload list of size <c>newSnap.Count</c>,
    ''' assigning each new slot <paramref name="defaultPayload" /> initially and carrying the
    ''' old payload forward when <c>slotMap(i)</c> is valid and the optional
    ''' <paramref name="hasPayload" /> predicate returns true for the old slot.
    ''' </summary>
    ''' <typeparam name="TPayload">The payload value type carried in the list.</typeparam>
    ''' <param name="oldSnap">Snapshot the old payload was indexed under.</param>
    ''' <param name="newSnap">Snapshot the payload is being carried forward to.</param>
    ''' <param name="oldPayloads">Old payload list indexed by old slot.</param>
    ''' <param name="defaultPayload">Default payload for new slots with no old predecessor.</param>
    ''' <param name="hasPayload">Optional test on an old slot. When Nothing, every valid
    ''' mapping carries its payload forward.</param>
    ''' <param name="slotMap">Optional pre-computed slot map. If Nothing, it is built with
    ''' BuildMaskedSlotMap.</param>
    ''' <param name="requireMatchingPaths">Forwarded to the matcher when building the slot map
    ''' (ignored when slotMap is supplied).</param>
    Friend Function RemapPayloads(Of TPayload)(
        ByVal oldSnap As SlotCacheSnapshot,
        ByVal newSnap As SlotCacheSnapshot,
        ByVal oldPayloads As IList(Of TPayload),
        ByVal defaultPayload As TPayload,
        ByVal hasPayload As Func(Of Integer, Boolean),
        Optional ByVal slotMap As Integer() = Nothing,
        Optional ByVal requireMatchingPaths As Boolean = False) As List(Of TPayload)

        Dim nCount = If(newSnap Is Nothing, 0, newSnap.Count)
        ' The result always has newSnap.Count entries filled with the default, even on the early
        ' return below.
        Dim result As New List(Of TPayload)(nCount)
        For i = 0 To nCount - 1
            result.Add(defaultPayload)
        Next

        If oldSnap Is Nothing OrElse oldPayloads Is Nothing OrElse nCount = 0 Then
            Return result
        End If

        ' A supplied map is used as given. Masking by hasPayload then happens only in the loop
        ' check.
        Dim map = slotMap
        If map Is Nothing Then
            ' Build a masked slot map so that old slots without a payload are not
            ' matched to new slots.
            map = BuildMaskedSlotMap(oldSnap, newSnap, hasPayload, requireMatchingPaths)
        End If

        ' Taking the smaller of the two counts means a payload list shorter than the snapshot
        ' cannot be indexed past its end.
        Dim oldCount = Math.Min(oldSnap.Count, oldPayloads.Count)
        ' If the map is shorter than the new count, the trailing slots keep the default.
        For i = 0 To Math.Min(nCount, map.Length) - 1
            Dim src = map(i)
            If src < 0 OrElse src >= oldCount Then Continue For
            ' This check still runs when a caller supplied the map, which is never masked.
            If hasPayload IsNot Nothing AndAlso Not hasPayload(src) Then Continue For
            result(i) = oldPayloads(src)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Like <see cref="BuildSlotMap"/>, but old slots that <paramref name="hasPayload"/>
    ''' reports as lacking a payload are replaced by empty keys before matching, so the
    ''' matcher does not forward them to a new slot. When <paramref name="hasPayload"/>
    ''' is Nothing, equivalent to <see cref="BuildSlotMap"/>.
    ''' </summary>
    Friend Function BuildMaskedSlotMap(
        ByVal oldSnap As SlotCacheSnapshot,
        ByVal newSnap As SlotCacheSnapshot,
        ByVal hasPayload As Func(Of Integer, Boolean),
        Optional ByVal requireMatchingPaths As Boolean = False) As Integer()

        Dim m = BuildSlotMap(oldSnap, newSnap, requireMatchingPaths)
        ' With no predicate, the plain matcher map is returned unchanged.
        If hasPayload Is Nothing OrElse m Is Nothing Then Return m

        For i = 0 To m.Length - 1
            Dim src = m(i)
            If src >= 0 AndAlso Not hasPayload(src) Then
                m(i) = -1
            End If
        Next

        Dim oldCount = oldSnap.Count
        ' The keys are copied so that masking never alters oldSnap.Keys.
        Dim oldKeys(oldCount - 1) As GeometryProximityKey
        Array.Copy(oldSnap.Keys, oldKeys, oldCount)
        Dim oldStableKeys As New List(Of String)(oldCount)
        For i = 0 To oldCount - 1
            ' Old slots without a payload get an empty key (no object type, unset
            ' center, empty stable key) so they are not matched to new slots.
            If hasPayload IsNot Nothing AndAlso Not hasPayload(i) Then
                oldKeys(i) = New GeometryProximityKey With {
                    .ObjectType = 0,
                    .Center = Point3d.Unset,
                    .Diagonal = 0.0,
                    .InstanceDefId = Guid.Empty,
                    .ReferenceId = Guid.Empty,
                    .StableKey = String.Empty
                }
                ' The stable key is blanked as well as the geometry fields, so the masked slot
                ' keeps no label it could be paired by.
                oldStableKeys.Add(String.Empty)
            Else
                oldStableKeys.Add(ProximityMatching.StableKeyAt(oldSnap.StableKeys, i))
            End If
        Next

        ' Paths, branch indices and tree keys are shared by reference with oldSnap. Only keys and
        ' stable keys differ.
        Dim maskedOld As New SlotCacheSnapshot() With {
            .Keys = oldKeys,
            .Paths = oldSnap.Paths,
            .BranchIndices = oldSnap.BranchIndices,
            .StableKeys = oldStableKeys,
            .TreeKeys = oldSnap.TreeKeys
        }
        Return BuildSlotMap(maskedOld, newSnap, requireMatchingPaths)
    End Function
End Module
