Imports System.ComponentModel
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry.Intersect
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.UI
Imports GH_IO.Serialization
Imports Rhino.Render
Imports Rhino.Geometry
Imports Rhino.Display
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Linq

Partial Public Class ClippingBoxComp
  Inherits GH_Component
  Implements IGH_VariableParameterComponent, IZuiBulkHost


#Region "Methods"
#Region "ClippingBox Methods"
#Region "Slot Helpers"

  'Constructs a ClippingBoxSlot from an orientation frame and a local-coordinate bounding box.
  'The local box is inflated slightly, then the slot frame origin is placed at the box center in local
  'frame coordinates and the intervals span the box extents. If the box collapses on any axis
  '(flat or zero-size planar selection) the extent on that axis falls back to the larger of a fifth of
  'the default half-size and the planar grip pick radius.
  Private Function SlotFromOrientedLocalBox(frame As Plane, localBb As BoundingBox, key As String) As ClippingBoxSlot
    Dim modelAbsTolerance As Double = ModelAbsoluteTolerance()
    ' An invalid frame or box yields a slot that holds only the key.
    If Not frame.IsValid OrElse Not localBb.IsValid Then
      Return New ClippingBoxSlot() With {.SourceKey = key}
    End If

    'Widen the local box for tolerance and planar-face source boxes before deriving clipping bounds.
    Dim inflatedLocalBb = localBb
    Dim localDiagonal As Double = localBb.Diagonal.Length
    ' Inflate by at least ten tolerances and never less than 0.001; large boxes use a
    ' ten-thousandth of the diagonal instead. Example: tolerance 0.001 and diagonal 500 give
    ' max(0.01, 0.05) = 0.05.
    Dim inflateDist As Double = Math.Max(modelAbsTolerance * PlanarGripPickPixels, 1.0E-3)
    If localDiagonal > 0 Then
      inflateDist = Math.Max(inflateDist, localDiagonal * 1.0E-4)
    End If
    inflatedLocalBb.Inflate(inflateDist)

    'Get all the Interval ranges.
    Dim minGrip As Double = modelAbsTolerance * PlanarGripPickPixels
    ' The full extent on each axis, floored at the tolerance; the intervals below take half of it
    ' on each side of the centered origin.
    Dim sizeX As Double = Math.Max(inflatedLocalBb.Max.X - inflatedLocalBb.Min.X, modelAbsTolerance)
    Dim sizeY As Double = Math.Max(inflatedLocalBb.Max.Y - inflatedLocalBb.Min.Y, modelAbsTolerance)
    Dim sizeZ As Double = Math.Max(inflatedLocalBb.Max.Z - inflatedLocalBb.Min.Z, modelAbsTolerance)
    If sizeX <= modelAbsTolerance Then sizeX = Math.Max(DefaultHalfSize * 0.2, minGrip)
    If sizeY <= modelAbsTolerance Then sizeY = Math.Max(DefaultHalfSize * 0.2, minGrip)
    If sizeZ <= modelAbsTolerance Then sizeZ = Math.Max(DefaultHalfSize * 0.2, minGrip)

    'Get the local center from the inflated local box.  Map into world coords for the slot frame.
    Dim localCx As Double = (inflatedLocalBb.Min.X + inflatedLocalBb.Max.X) * 0.5
    Dim localCy As Double = (inflatedLocalBb.Min.Y + inflatedLocalBb.Max.Y) * 0.5
    Dim localCz As Double = (inflatedLocalBb.Min.Z + inflatedLocalBb.Max.Z) * 0.5
    Dim worldPt As Point3d = frame.PointAt(localCx, localCy, localCz)
    ' Keep the frame's axes but move the origin to the box center, so the intervals can be
    ' symmetric about zero.
    Dim slotFrame = New Plane(worldPt, frame.XAxis, frame.YAxis)

    Return New ClippingBoxSlot() With {
      .Frame = slotFrame,
      .X = New Interval(-sizeX * 0.5, sizeX * 0.5),
      .Y = New Interval(-sizeY * 0.5, sizeY * 0.5),
      .Z = New Interval(-sizeZ * 0.5, sizeZ * 0.5),
      .SourceKey = key}
  End Function

  'Accumulates the bounds of a goo into localUnion, measured in the local space of the given frame.
  Private Shared Function TryAccumulateOrientedBounds(goo As IGH_GeometricGoo, frame As Plane, ByRef localUnion As BoundingBox) As Boolean
    If goo Is Nothing OrElse Not frame.IsValid Then
      Return False
    End If

    'Recurse into geometry groups so each non-empty member's local bounds get unioned.
    Dim groupMembers As New List(Of IGH_GeometricGoo)
    If TryEnumerateGeometryGroupMembers(goo, groupMembers) Then
      If groupMembers.Count > 0 Then
        Dim anyMember As Boolean = False
        For Each member As IGH_GeometricGoo In groupMembers
          If TryAccumulateOrientedBounds(member, frame, localUnion) Then
            anyMember = True
          End If
        Next
        ' If no member contributed, fall through and try the group goo itself.
        If anyMember Then
          Return True
        End If
      End If
    End If

    Dim unionTemp As BoundingBox = localUnion
    Dim unioned As Boolean = False

    Dim instRef As Types.GH_InstanceReference = TryGetInstanceGoo(goo)
    If instRef IsNot Nothing Then
      SelectorInstanceUtil.ForEachWorldPiece(SelectorInstanceUtil.CreateInstanceReferenceGeometry(instRef), instRef,
                        Sub(wpGeom)
                          ' VB lambdas cannot touch the ByRef localUnion, so the lambda fills the
                          ' local copy unionTemp, and localUnion is only overwritten once at least
                          ' one piece contributed.
                          unionTemp.Union(wpGeom.GetBoundingBox(frame))
                          unioned = True
                        End Sub)
      If unioned Then
        localUnion = unionTemp
        Return True
      End If
    End If

    Dim geom As GeometryBase = Nothing
    ' A failed conversion is treated the same as no geometry.
    Try
      geom = GH_Convert.ToGeometryBase(goo)
    Catch
      geom = Nothing
    End Try

    If geom IsNot Nothing Then
      Dim insRef As Rhino.Geometry.InstanceReferenceGeometry = TryCast(geom, Rhino.Geometry.InstanceReferenceGeometry)
      If insRef IsNot Nothing Then
        SelectorInstanceUtil.ForEachWorldPiece(insRef, Nothing,
                          Sub(wpGeom)
                            unionTemp.Union(wpGeom.GetBoundingBox(frame))
                            unioned = True
                          End Sub)
        If unioned Then
          localUnion = unionTemp
          Return True
        End If
      Else
        Try
          Dim gBb As BoundingBox = geom.GetBoundingBox(frame)
          If gBb.IsValid Then
            localUnion.Union(gBb)
            Return True
          End If
        Catch
        End Try
      End If
    End If

    ' Last resort: remap the eight world-box corners into the frame. The result encloses the world
    ' box and can be looser than a true oriented bound.
    Dim worldBb As BoundingBox = BoundingBox.Empty
    If TryGetWorldBounds(goo, worldBb) Then
      If worldBb.IsValid Then
        Dim corners As Point3d() = worldBb.GetCorners()
        If corners IsNot Nothing Then
          For Each c As Point3d In corners
            Dim lc As Point3d = Point3d.Unset
            ' Corners that fail to remap are skipped.
            If frame.RemapToPlaneSpace(c, lc) Then
              unionTemp.Union(lc)
              unioned = True
            End If
          Next
        End If
      End If
    End If

    If unioned Then
      localUnion = unionTemp
    End If
    Return unioned
  End Function

  'Build a stable string fragment for a plane identity, suitable for inclusion in a slot's SourceKey.
  Private Shared Function PlaneKeyFragment(pl As Plane) As String
    If Not pl.IsValid Then Return "Pl|"
    Return "Pl|" & pl.Origin.X.ToString("R") & "," & pl.Origin.Y.ToString("R") & "," & pl.Origin.Z.ToString("R") & "|" &
           pl.XAxis.X.ToString("R") & "," & pl.XAxis.Y.ToString("R") & "," & pl.XAxis.Z.ToString("R") & "|" &
           pl.YAxis.X.ToString("R") & "," & pl.YAxis.Y.ToString("R") & "," & pl.YAxis.Z.ToString("R")
  End Function

  'Resolve the current ZUI orient plane for the item at (Path pathIndex, Item itemIndex). Falls back to
  'a single plane in the tree, or to the plane branch at the same index when the path counts match.
  Private Shared Function TryResolveOrientPlane(planeTree As GH_Structure(Of GH_Plane), path As GH_Path, pathIndex As Integer, gPathCount As Integer, ByRef pl As Plane) As Boolean
    pl = Plane.Unset
    If planeTree Is Nothing OrElse planeTree.DataCount = 0 Then Return False
    ' Lookup order: exact path first, then a lone plane applied to every item, then the branch at
    ' the same index when both trees have equal path counts. Within a branch, the first valid
    ' plane wins.
    If path IsNot Nothing AndAlso planeTree.PathExists(path) Then
      Dim branchList = TryCast(planeTree.Branch(path), List(Of GH_Plane))
      If branchList IsNot Nothing Then
        For Each planeGoo In branchList
          If planeGoo IsNot Nothing AndAlso planeGoo.IsValid AndAlso planeGoo.Value.IsValid Then
            pl = planeGoo.Value
            Return True
          End If
        Next
      End If
    End If
    If planeTree.DataCount = 1 Then
      ' AllData(True) skips null entries.
      For Each planeGoo In planeTree.AllData(True)
        Dim ghPlane = TryCast(planeGoo, GH_Plane)
        If ghPlane IsNot Nothing AndAlso ghPlane.IsValid AndAlso ghPlane.Value.IsValid Then
          pl = ghPlane.Value
          Return True
        End If
      Next
    End If
    If gPathCount > 0 AndAlso planeTree.PathCount = gPathCount AndAlso pathIndex >= 0 AndAlso pathIndex < planeTree.PathCount Then
      Dim branchList = TryCast(planeTree.Branch(planeTree.Paths(pathIndex)), List(Of GH_Plane))
      If branchList IsNot Nothing Then
        For Each planeGoo In branchList
          If planeGoo IsNot Nothing AndAlso planeGoo.IsValid AndAlso planeGoo.Value.IsValid Then
            pl = planeGoo.Value
            Return True
          End If
        Next
      End If
    End If
    Return False
  End Function

  'Build a single ClippingBoxSlot from a list of geometry goos. A single plane without geometry yields
  'a default halfSize box; otherwise a slot is built from plane origins plus geometry bounds, in world
  'space or, when orientPlane is valid, in the local space of orientPlane.
  Private Function BuildSlotFromGoos(goos As IList(Of IGH_GeometricGoo), halfSize As Double, pathKey As String, Optional orientPlane As Plane = Nothing) As ClippingBoxSlot
    Dim planes As New List(Of Plane)()
    Dim bb As BoundingBox = BoundingBox.Empty
    Dim localBb As BoundingBox = BoundingBox.Empty
    Dim keyParts As New List(Of String)()
    Dim sawGeometry As Boolean = False
    ' A default Plane is not valid, so oriented mode is off unless a valid plane is passed.
    Dim orientActive As Boolean = orientPlane.IsValid

    If goos IsNot Nothing Then
      For Each goo As IGH_GeometricGoo In goos
        If goo Is Nothing Then
          Continue For
        End If

        'Try Parsing as a Plane:
        Dim pl As Plane = Nothing
        If TryParsePlane(goo, pl) Then
          planes.Add(pl)
          keyParts.Add("P|" & PlaneKeyFragment(pl))
          ' Planes never feed the geometry bounds in this loop; their origins are merged after it.
          Continue For
        End If

        'Oriented bounding box mode
        If orientActive Then
          ' Oriented mode adds no per-goo key part; the combined local box is appended to the key
          ' below.
          If TryAccumulateOrientedBounds(goo, orientPlane, localBb) Then
            sawGeometry = True
          End If

          'If orientPlane not active, then accumulate world bounds:
        Else
          Dim gooBounds As BoundingBox = BoundingBox.Empty
          If TryGetWorldBounds(goo, gooBounds) AndAlso gooBounds.IsValid Then
            bb.Union(gooBounds)
            sawGeometry = True
            keyParts.Add("B|" & gooBounds.Min.X.ToString("R") & "," & gooBounds.Min.Y.ToString("R") & "," & gooBounds.Min.Z.ToString("R") & "|" & gooBounds.Max.X.ToString("R") & "," & gooBounds.Max.Y.ToString("R") & "," & gooBounds.Max.Z.ToString("R"))
          End If
        End If
      Next
    End If

    'For OrientPlane case -- include the oriented BoundingBox results in the sourcekey:
    If orientActive AndAlso localBb.IsValid Then
      keyParts.Add("OB|" & localBb.Min.X.ToString("R") & "," & localBb.Min.Y.ToString("R") & "," & localBb.Min.Z.ToString("R") & "|" & localBb.Max.X.ToString("R") & "," & localBb.Max.Y.ToString("R") & "," & localBb.Max.Z.ToString("R"))
    End If

    ' Values are written with "R" round-trip formatting, so any change to an input bound, plane
    ' origin or halfSize changes the key.
    Dim key As String = pathKey & "|" & String.Join(";", keyParts) & "|S" & halfSize.ToString("R") & "|infl1"
    If orientActive Then
      key &= "|" & PlaneKeyFragment(orientPlane)
    End If

    'A single plane without geometry gives a default-sized slot on that plane:
    If Not sawGeometry AndAlso planes.Count = 1 Then
      Dim slotPlane As Plane = If(orientActive, orientPlane, planes(0))
      Return SlotFromPlane(slotPlane, halfSize, key)
    End If

    'Accumulate a bounding box for building a new clipping cube:
    If orientActive Then
      'Oriented path: accumulate plane-origin contributions into the local frame, then build a frame-
      'anchored slot and stamp the key onto SourceKey.
      For Each pl As Plane In planes
        If pl.Origin.IsValid Then
          Dim lp As Point3d = Point3d.Unset
          If orientPlane.RemapToPlaneSpace(pl.Origin, lp) Then localBb.Union(lp)
        End If
      Next

      'If after mapping, the LocalBB is a valid BoundingBox() type, use it:
      If localBb.IsValid Then
        Return SlotFromOrientedLocalBox(orientPlane, localBb, key)
      End If

    Else
      For Each pl As Plane In planes
        If pl.Origin.IsValid Then bb.Union(pl.Origin)
      Next

      'If the accumulated world BoundingBox is Valid, build new slot from it:
      If bb.IsValid Then
        Return SlotFromWorldBox(bb, key)
      End If

    End If

    'Fallback
    If planes.Count > 0 Then
      Dim fbPlane As Plane = If(orientActive, orientPlane, planes(0))
      Dim minDx As Double = 0.0
      Dim maxDx As Double = 0.0
      Dim minDy As Double = 0.0
      Dim maxDy As Double = 0.0
      Dim minDz As Double = 0.0
      Dim maxDz As Double = 0.0
      Dim first As Boolean = True
      For Each pl As Plane In planes
        Dim delta As Vector3d = pl.Origin - fbPlane.Origin
        Dim dx As Double = delta * fbPlane.XAxis
        Dim dy As Double = delta * fbPlane.YAxis
        Dim dz As Double = delta * fbPlane.ZAxis
        If first Then
          minDx = dx : maxDx = dx
          minDy = dy : maxDy = dy
          minDz = dz : maxDz = dz
          first = False
        Else
          minDx = Math.Min(minDx, dx) : maxDx = Math.Max(maxDx, dx)
          minDy = Math.Min(minDy, dy) : maxDy = Math.Max(maxDy, dy)
          minDz = Math.Min(minDz, dz) : maxDz = Math.Max(maxDz, dz)
        End If
      Next
      Dim pad As Double = Math.Max(halfSize, ModelAbsoluteTolerance())
      Return New ClippingBoxSlot() With {
        .Frame = fbPlane,
        .X = New Interval(minDx - pad, maxDx + pad),
        .Y = New Interval(minDy - pad, maxDy + pad),
        .Z = New Interval(minDz - pad, maxDz + pad),
        .SourceKey = key}
    End If

    ' With no planes and no usable geometry, the slot carries only its key.
    Return New ClippingBoxSlot() With {.SourceKey = key}
  End Function

  'Dispose all per-slot drawable lists held in SlotClipDrawables, then clear the container.
  Private Sub DisposeSlotClipDrawables()
    ' Dispose drawables regardless to prevent leaks before clearing.
    For Each slotList In SlotClipDrawables
      If slotList IsNot Nothing Then
        For Each geom As GeometryBase In slotList
          If geom Is Nothing Then Continue For
          ' Each Dispose is isolated so one failure does not stop the rest.
          Try
            geom.Dispose()
          Catch
          End Try
        Next
      End If
    Next
    ' Clear after disposing so the container never holds disposed geometry.
    SlotClipDrawables.Clear()
  End Sub

  'Dispose all cached curves in SectionCurves, then clear the container.
  Private Sub DisposeSectionCurves()
    For Each sc As Curve In SectionCurves
      If sc Is Nothing Then Continue For
      Try
        sc.Dispose()
      Catch
      End Try
    Next
    SectionCurves.Clear()
  End Sub

  'Dispose all cached meshes in SectionFills, then clear the container.
  Private Sub DisposeSectionFills()
    For Each sf As Mesh In SectionFills
      If sf Is Nothing Then Continue For
      Try
        sf.Dispose()
      Catch
      End Try
    Next
    SectionFills.Clear()
  End Sub

  'Build a flat list of drawable GeometryBase items for one slot from its input geoms. 
  Private Shared Function CollectBranchDrawables(goos As IList(Of IGH_GeometricGoo)) As List(Of GeometryBase)
    Dim drawables As New List(Of GeometryBase)()
    ' Never returns Nothing; null input gives an empty list.
    If goos Is Nothing Then
      Return drawables
    End If
    For Each goo As IGH_GeometricGoo In goos
      AppendDrawablesFromGoo(goo, drawables)
    Next
    Return drawables
  End Function

  'Rebuild the cached section curves for every slot by clipping its drawables against the slot's
  'planes; always falls through to RebuildSectionFills so caps refresh together with curves
  Friend Sub RebuildSectionCurves()
    ' Dispose first, so switching curves off leaves the cache empty.
    DisposeSectionCurves()
    If ShowSectionCurves Then
      Dim modelAbsTolerance As Double = ModelAbsoluteTolerance()
      For i As Integer = 0 To Slots.Count - 1
        Dim slot = Slots(i)
        ' SlotClipDrawables can be shorter than Slots; unmatched slots are skipped.
        If Not slot.IsValid() OrElse i >= SlotClipDrawables.Count Then Continue For
        Dim drawables As List(Of GeometryBase) = SlotClipDrawables(i)
        If drawables Is Nothing OrElse drawables.Count = 0 Then Continue For
        Dim slotBox As Box = slot.ToBox()
        If Not slotBox.IsValid Then Continue For
        Dim slotBrep As Brep = Nothing
        Try
          slotBrep = Brep.CreateFromBox(slotBox)
        Catch
          slotBrep = Nothing
        End Try
        Try
          For Each g As GeometryBase In drawables
            CollectIntersectionCurves(g, slotBox, slotBrep, slot, modelAbsTolerance, SectionCurves)
          Next
        Finally
          If slotBrep IsNot Nothing Then
            Try
              slotBrep.Dispose()
            Catch
            End Try
          End If
        End Try
      Next
    End If
    ' Fills are rebuilt even when curves are off, so both caches stay in step.
    RebuildSectionFills()
  End Sub

  'Rebuild the cached section fill meshes: for every slot face plane (0 to 5) that cuts through the
  'slot's closed source objects, build filled meshes, clip them to the other slots and keep the thin planar caps
  Friend Sub RebuildSectionFills()
    ' Dispose first, so switching fills off leaves the cache empty.
    DisposeSectionFills()
    If Not FillSections Then Exit Sub
    Dim modelAbsTolerance As Double = ModelAbsoluteTolerance()
    For i As Integer = 0 To Slots.Count - 1
      Dim slot = Slots(i)
      If Not slot.IsValid() OrElse i >= SlotClipDrawables.Count Then Continue For
      Dim drawables As List(Of GeometryBase) = SlotClipDrawables(i)
      If drawables Is Nothing OrElse drawables.Count = 0 Then Continue For
      Dim closed As New List(Of GeometryBase)()
      For Each g As GeometryBase In drawables
        ' Only closed sources can yield a cap, so open geometry is filtered out up front.
        If IsClosedFillSource(g) Then closed.Add(g)
      Next
      If closed.Count = 0 Then Continue For
      For fi As Integer = 0 To 5
        'Get the center CutPlane location and normal direction to Orient the planar cut mesh to
        Dim cutPlane As New Plane(slot.FaceCenter(fi), slot.FaceOutwardNormal(fi))
        ' The cut test uses ten tolerances, never less than 0.001.
        Dim tol As Double = Math.Max(modelAbsTolerance * PlanarGripPickPixels, 0.001)
        If Not PlaneCutsThroughGeoms(closed, cutPlane, tol) Then Continue For
        Dim cuttingMeshes As List(Of Mesh) = BuildFaceContainedPlaneFillMeshes(closed, slot, fi, cutPlane, modelAbsTolerance)
        If cuttingMeshes.Count = 0 Then Continue For
        'Clip the fill meshes to every other valid slot's box
        For oj As Integer = 0 To Slots.Count - 1
          If oj = i Then Continue For
          Dim other = Slots(oj)
          If Not other.IsValid() Then Continue For
          Dim otherMesh As Mesh = Nothing
          Try
            ' This is a box mesh with one face per side, used only as a clipping volume.
            otherMesh = Mesh.CreateFromBox(other.ToBox(), 1, 1, 1)
          Catch
            otherMesh = Nothing
          End Try
          If otherMesh Is Nothing Then Continue For
          Try
            Dim clipped As List(Of Mesh) = BooleanIntersectMeshList(cuttingMeshes, otherMesh)
            ' The previous list is disposed as soon as the clipped result replaces it, so each
            ' pass holds only the latest meshes.
            DisposeMeshList(cuttingMeshes)
            cuttingMeshes = clipped
          Finally
            otherMesh.Dispose()
          End Try
          ' Intersection can only shrink the set, so once it is empty no later slot can restore
          ' anything.
          If cuttingMeshes.Count = 0 Then Exit For
        Next
        For Each fm As Mesh In cuttingMeshes
          If fm Is Nothing Then Continue For
          ' Invalid and non-cap pieces never enter SectionFills, so they are disposed here.
          If Not fm.IsValid OrElse Not IsThinPlanarMeshCap(fm, cutPlane, modelAbsTolerance) Then
            Try
              fm.Dispose()
            Catch
            End Try
            Continue For
          End If
          'Offset the fill slightly along the face clip normal.
          Try
            ' Increase micro-offset proportional to slot size to avoid z-fighting vs strongly imprinted coplanar faces
            Dim fn As Vector3d = slot.FaceClipNormal(fi)
            Dim slotDiag As Double = 0.0
            Try
              Dim slotBb As BoundingBox = slot.ToBox().BoundingBox
              If slotBb.IsValid Then slotDiag = slotBb.Diagonal.Length
            Catch
            End Try
            ' The offset is at least twenty tolerances and at least 0.01, growing with slot size.
            ' Example: tolerance 0.001 and slot diagonal 200 give max(0.02, 0.04) = 0.04.
            Dim microOffset As Double = Math.Max(modelAbsTolerance * 20.0, 0.01)
            If slotDiag > 0 Then microOffset = Math.Max(microOffset, slotDiag * 2.0E-4)
            fm.Transform(Transform.Translation(fn * microOffset))
          Catch
          End Try
          ' SectionFills now owns this mesh and disposes it on the next rebuild.
          SectionFills.Add(fm)
        Next
        ' Only Clear here, never Dispose: kept meshes now belong to SectionFills, and rejected
        ' ones were already disposed.
        cuttingMeshes.Clear()
      Next
    Next
  End Sub

#End Region

#End Region
#End Region

End Class
