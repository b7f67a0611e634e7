Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

''' <summary>
''' A <see cref="SlotCacheSnapshot" /> captures what the remap layer needs to
''' know about a single cache slot set. It carries no payload; payloads are
''' addressed by slot index and travel alongside the snapshot.
'''
''' <para>
''' Invariants carried here:
''' <list type="bullet">
'''   <item><description>Output order = original geometry order. Slot index is
'''     the position in the geometry list.</description></item>
'''   <item><description><see cref="TreeKeys" /> is a per-slot label built from
'''     path, stable key and branch index.</description></item>
'''   <item><description><see cref="Paths" /> and <see cref="BranchIndices" />
'''     are parallel to <see cref="Keys" /> and are passed to the matcher.</description></item>
''' </list>
''' </para>
''' </summary>
Friend Class SlotCacheSnapshot
    ''' <summary>
    ''' One entry per slot, aligned by index with the source geometry list.
    ''' Never reordered.
    ''' </summary>
    Public Keys As GeometryProximityKey() = Array.Empty(Of GeometryProximityKey)()

    ''' <summary>Parallel to <see cref="Keys" />.</summary>
    Public Paths As List(Of GH_Path)

    ''' <summary>Parallel to <see cref="Keys" />.</summary>
    Public BranchIndices As List(Of Integer)

    ''' <summary>Parallel to <see cref="Keys" />. One stable key per geometry slot.</summary>
    Public StableKeys As List(Of String)

    ''' <summary>
    ''' Parallel to <see cref="Keys" />. Label built from path, stable key and
    ''' branch index; compared to detect tree changes.
    ''' </summary>
    Public TreeKeys As List(Of String)

    ''' <summary>Number of slots in this snapshot.</summary>
    Friend ReadOnly Property Count As Integer
        Get
            ' Count follows Keys only, so a snapshot whose fields are assigned directly must keep
            ' Paths, BranchIndices, StableKeys and TreeKeys at this length. A Nothing Keys array
            ' counts as zero slots.
            Return If(Keys IsNot Nothing, Keys.Length, 0)
        End Get
    End Property

    ''' <summary>Empty snapshot with no slots.</summary>
    Friend Shared Function Empty() As SlotCacheSnapshot
        ' Every list is non-Nothing, so Decide can read StableKeys and TreeKeys of a substituted
        ' empty snapshot without null checks.
        Return New SlotCacheSnapshot() With {
            .Keys = Array.Empty(Of GeometryProximityKey)(),
            .Paths = New List(Of GH_Path)(),
            .BranchIndices = New List(Of Integer)(),
            .StableKeys = New List(Of String)(),
            .TreeKeys = New List(Of String)()
        }
    End Function

    ''' <summary>
    ''' Build a snapshot from a geometry list plus parallel stable-key list.
    ''' Slots are in input order; a missing geometry or one without a readable
    ''' key still yields an empty key, so no slot is omitted.
    ''' </summary>
    Friend Shared Function FromGeometries(
        ByVal geoms As IList(Of GeometryBase),
        ByVal paths As IList(Of GH_Path),
        ByVal branch As IList(Of Integer),
        ByVal stableKeys As IList(Of String)) As SlotCacheSnapshot

        Dim n = If(geoms Is Nothing, 0, geoms.Count)
        ' An upper bound of n - 1 gives a zero-length array when n is 0, and the loop below then
        ' runs zero times.
        Dim keys(Math.Max(0, n) - 1) As GeometryProximityKey
        Dim skList As New List(Of String)(n)
        For i = 0 To n - 1
            ' The stable key is recorded for every slot, including slots whose geometry is
            ' missing, so skList stays parallel to keys.
            Dim sk = ProximityMatching.StableKeyAt(stableKeys, i)
            skList.Add(sk)

            Dim k As New GeometryProximityKey()
            ' OrElse short-circuits, so TryGetProximityKey never receives a Nothing geometry.
            If geoms(i) Is Nothing OrElse
               Not ProximityMatching.TryGetProximityKey(geoms(i), k, sk) Then
                ' The fallback key fills the slot instead of skipping it, so slot i still lines up
                ' with geometry i. It keeps the slot's stable key but has no type, no center and
                ' no size.
                keys(i) = New GeometryProximityKey With {
                    .ObjectType = 0,
                    .Center = Point3d.Unset,
                    .Diagonal = 0.0,
                    .InstanceDefId = Guid.Empty,
                    .ReferenceId = Guid.Empty,
                    .StableKey = sk
                }
            Else
                ' Each pass creates a fresh k, so a key from an earlier slot cannot carry over
                ' into this one.
                keys(i) = k
            End If
        Next

        Return Finish(keys, paths, branch, skList)
    End Function

    ''' <summary>
    ''' Build a snapshot from point lists (center-only). Object types are
    ''' optional; invalid centers become unset.
    ''' </summary>
    Friend Shared Function FromCenters(
        ByVal centers As IList(Of Point3d),
        ByVal paths As IList(Of GH_Path),
        ByVal branch As IList(Of Integer),
        ByVal stableKeys As IList(Of String),
        Optional ByVal objectTypes As IList(Of Integer) = Nothing) As SlotCacheSnapshot

        Dim n = If(centers Is Nothing, 0, centers.Count)
        Dim keys(Math.Max(0, n) - 1) As GeometryProximityKey
        Dim skList As New List(Of String)(n)
        For i = 0 To n - 1
            Dim sk = ProximityMatching.StableKeyAt(stableKeys, i)
            skList.Add(sk)
            Dim ot As Integer = 0
            ' A shorter objectTypes list leaves the remaining slots at type 0. For example, 5
            ' centers with 3 types give types t0, t1, t2, 0, 0.
            If objectTypes IsNot Nothing AndAlso i < objectTypes.Count Then
                ot = objectTypes(i)
            End If
            ' These slots hold only points, so Diagonal stays 0.
            keys(i) = New GeometryProximityKey With {
                .ObjectType = ot,
                .Center = If(centers(i).IsValid, centers(i), Point3d.Unset),
                .Diagonal = 0.0,
                .InstanceDefId = Guid.Empty,
                .ReferenceId = Guid.Empty,
                .StableKey = sk
            }
        Next

        Return Finish(keys, paths, branch, skList)
    End Function

    Private Shared Function Finish(
        ByVal keys As GeometryProximityKey(),
        ByVal paths As IList(Of GH_Path),
        ByVal branch As IList(Of Integer),
        ByVal skList As List(Of String)) As SlotCacheSnapshot

        Dim pathList As New List(Of GH_Path)
        Dim brList As New List(Of Integer)
        ' Paths and branch indices are padded or cut to the key count. A missing path becomes
        ' Nothing, and a missing branch index falls back to the slot position. For example, 3 keys
        ' with branch {5} give {5, 1, 2}.
        For i = 0 To keys.Length - 1
            pathList.Add(If(paths IsNot Nothing AndAlso i < paths.Count,
                            paths(i), Nothing))
            brList.Add(If(branch IsNot Nothing AndAlso i < branch.Count,
                          branch(i), i))
        Next

        ' Tree keys are built only after padding, so all three inputs have one entry per slot.
        Dim treeKeys = StableKeyHelpers.BuildTreeKeys(pathList, brList, skList)

        Return New SlotCacheSnapshot() With {
            .Keys = keys,
            .Paths = pathList,
            .BranchIndices = brList,
            .StableKeys = skList,
            .TreeKeys = treeKeys
        }
    End Function

    ''' <summary>
    ''' Diagnostic only: materialize one point per slot from the stored center
    ''' so the snapshot can be projected back onto the output for inspection.
    ''' </summary>
    Friend Function ToPointGeoms() As GeometryBase()
        Dim n = Count
        Dim arr(Math.Max(0, n) - 1) As GeometryBase
        For i = 0 To n - 1
            ' Slots with an invalid center stay Nothing rather than being dropped, so the result
            ' remains index-aligned with Count.
            If Keys(i).Center.IsValid Then
                arr(i) = New Point(Keys(i).Center)
            End If
        Next
        Return arr
    End Function
End Class

''' <summary>
''' Predicate that consumes two <see cref="SlotCacheSnapshot" /> instances and
''' decides whether cached data is left alone, kept by index, remapped by
''' proximity or cleared. No cache is touched here.
'''
''' <para>
''' The caller is responsible for deciding whether the target cache is alive;
''' a missing old snapshot always yields Noop.
''' </para>
''' </summary>
Friend Module SlotCachePolicy
    ''' <summary>Ordinal element-wise comparison; Nothing never compares equal.</summary>
    Private Function TreeKeysEqual(
        ByVal a As List(Of String),
        ByVal b As List(Of String)) As Boolean

        ' Nothing on either side reads as unequal, which Decide treats as a tree change.
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.Count <> b.Count Then Return False
        For i = 0 To a.Count - 1
            If Not String.Equals(a(i), b(i), StringComparison.Ordinal) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function BuildIndexSlotMap(
        ByVal newCount As Integer,
        ByVal oldCount As Integer) As Integer()

        Dim map(Math.Max(0, newCount) - 1) As Integer
        For i = 0 To newCount - 1
            ' New slots beyond the old count map to -1. For example, newCount 4 and oldCount 2
            ' give {0, 1, -1, -1}.
            map(i) = If(i < oldCount, i, -1)
        Next
        Return map
    End Function

    ''' <summary>
    ''' Decide how cached data moves from the old snapshot to the new one.
    ''' </summary>
    Friend Function Decide(
        ByVal oldSnap As SlotCacheSnapshot,
        ByVal newSnap As SlotCacheSnapshot,
        ByVal listCache As Boolean,
        ByVal proximityCache As Boolean,
        Optional ByVal geometryEqual As Boolean = False) As SlotCacheDecision

        Dim d As New SlotCacheDecision()
        d.Kind = SlotCacheDecisionKind.Noop
        d.SlotMap = Nothing
        d.TreeChanged = False

        ' A Nothing new snapshot is treated as empty, so the steps below can read its Count and
        ' lists.
        If newSnap Is Nothing Then
            newSnap = SlotCacheSnapshot.Empty()
        End If

        ' Snapshots from Empty and Finish always set TreeKeys, so this only catches a missing
        ' snapshot or one assembled by hand.
        If oldSnap Is Nothing OrElse oldSnap.TreeKeys Is Nothing Then
            d.Kind = SlotCacheDecisionKind.Noop
            Return d
        End If

        Dim treeChanged = Not TreeKeysEqual(oldSnap.TreeKeys, newSnap.TreeKeys)
        d.TreeChanged = treeChanged

        ' Equal geometry alone is not enough to skip; the tree labels must also match.
        If Not treeChanged AndAlso geometryEqual Then
            d.Kind = SlotCacheDecisionKind.Noop
            Return d
        End If

        ' Empty new snapshot with non-empty old: remap to nothing when the
        ' proximity cache is on, otherwise clear.
        If newSnap.Count = 0 AndAlso oldSnap.Count > 0 Then
            If proximityCache Then
                d.Kind = SlotCacheDecisionKind.RemapProximity
                ' An empty map leaves no new slot to receive payload, which differs from Clear
                ' only in the kind reported.
                d.SlotMap = Array.Empty(Of Integer)()
            Else
                d.Kind = SlotCacheDecisionKind.Clear
            End If
            Return d
        End If

        Dim map As Integer() = Nothing
        ' When the proximity cache is off, map stays Nothing. The OrElse below then short-circuits
        ' to identity, so SlotMapIsIndexIdentity never sees that Nothing.
        If proximityCache Then map = SlotRemapper.BuildSlotMap(oldSnap, newSnap)

        Dim identity = (Not proximityCache) OrElse
                       ProximityMatching.SlotMapIsIndexIdentity(map)

        Dim stableCompat = StableKeyHelpers.StableKeyPrefixCompatibleForIndexKeep(
            oldSnap.StableKeys, newSnap.StableKeys)

        ' Index keep requires an identity map, compatible stable keys and either
        ' an unchanged tree or the proximity cache.
        If listCache AndAlso identity AndAlso stableCompat AndAlso
           (Not treeChanged OrElse proximityCache) Then
            d.Kind = SlotCacheDecisionKind.IndexKeep
            ' The index map is rebuilt by position instead of using the matcher map. When the list
            ' grows, the extra slots get -1.
            d.SlotMap = BuildIndexSlotMap(newSnap.Count, oldSnap.Count)
            Return d
        End If

        If proximityCache Then
            ' RemapProximity applies regardless of TreeChanged.
            d.Kind = SlotCacheDecisionKind.RemapProximity
            ' The matcher map is passed through unchanged, and any -1 entries in it mean no old
            ' payload.
            d.SlotMap = map
            Return d
        End If

        ' No cache can carry the data forward. Let the outer dispatcher clear.
        d.Kind = SlotCacheDecisionKind.Clear
        d.SlotMap = Nothing
        Return d
    End Function
End Module
