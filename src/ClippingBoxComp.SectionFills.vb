' Builds flat mesh fills for the section of scene geometry cut by one clipping-box face, plus
' related helpers for clipping and disposal. BuildFaceContainedPlaneFillMeshes drives the
' pipeline: CollectFullPlaneSectionCurves slices each geometry, CollectClosedSectionLoops joins
' the slices into closed loops, and each loop is clipped against the face rectangle.
' AppendMeshFillsFromClosedCurves then meshes the clipped loops, and IsThinPlanarMeshCap keeps
' only meshes lying flat on the plane. Rhino geometry is disposed explicitly by whichever method
' created it and does not hand it on, and Rhino exceptions are swallowed and treated as an empty
' result.
Imports System.Collections.Concurrent
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Runtime.InteropServices
Imports Eto.Forms
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.SpaceMorph
Imports Rhino.Geometry.Voronoi
Imports Rhino.Runtime

Partial Public Class ClippingBoxComp
    Inherits GH_Component
    Implements IGH_VariableParameterComponent, IZuiBulkHost

    ''' <summary>
    ''' Cuts the section of <paramref name="geoms"/> at the plane of the given <paramref name="face"/>,
    ''' keeps the closed section regions that fall inside the face rectangle, and fills them with
    ''' planar meshes that lie on the face plane.
    ''' </summary>
    Private Shared Function BuildFaceContainedPlaneFillMeshes( _
            ByVal geoms As List(Of GeometryBase), _
            ByVal slot As ClippingBoxSlot, _
            ByVal face As Integer, _
            ByVal plane As Plane, _
            ByVal tol As Double) As List(Of Mesh)

        ' The caller owns every mesh returned; a null geometry list gives an empty list rather
        ' than an error.
        Dim results As New List(Of Mesh)()
        If geoms Is Nothing Then Return results

        ' 1. Sample the cross-section of all geoms at the face plane
        Dim crvSet As New List(Of Curve)()
        Dim closedSectionCurves As New List(Of Curve)()
        Dim insideSectionCurves As New List(Of Curve)()
        Dim faceRectCurve As Curve = Nothing

        ' Try/Finally guarantees the intermediate curve lists are disposed even on the early
        ' return when no face rectangle can be made.
        Try
            For Each g As GeometryBase In geoms
                ' Each geometry appends raw, possibly open section segments to crvSet; loops
                ' spanning several objects are only joined in the next step.
                CollectFullPlaneSectionCurves(g, plane, tol, crvSet)
            Next
            ' Open chains are closed within a small gap or dropped, so only closed loops reach the
            ' clipping below.
            CollectClosedSectionLoops(crvSet, tol, closedSectionCurves)
            faceRectCurve = CreateFaceRectangleCurve(slot, face)
            ' Without a face rectangle nothing can be clipped, so an empty list is returned and
            ' the Finally block still frees crvSet and the loops.
            If faceRectCurve Is Nothing Then Return results

            For Each sectionCurve As Curve In closedSectionCurves
                ' Rechecked because the boolean and containment calls below require closed planar
                ' curves.
                If sectionCurve Is Nothing OrElse Not sectionCurve.IsClosed Then Continue For

                Dim inside() As Curve = Nothing
                Try
                    ' The region intersection keeps only the part of the section inside the face;
                    ' for example, a section half outside the box yields just the overlapping
                    ' half. An exception counts as no overlap.
                    inside = Curve.CreateBooleanIntersection(sectionCurve, faceRectCurve, tol)
                Catch
                    inside = Nothing
                End Try

                ' A non-empty intersection already covers this loop, so the containment fallback
                ' is skipped.
                If inside IsNot Nothing AndAlso inside.Length > 0 Then
                    For Each c As Curve In inside
                        If c IsNot Nothing AndAlso c.IsValid Then insideSectionCurves.Add(c)
                    Next
                    Continue For
                End If

                ' An empty intersection can still mean full containment either way, so the
                ' containment test decides; the Disjoint default makes a failure drop the loop.
                Dim relation As RegionContainment = RegionContainment.Disjoint
                Try
                    relation = Curve.PlanarClosedCurveRelationship(sectionCurve, faceRectCurve, plane, tol)
                Catch
                    relation = RegionContainment.Disjoint
                End Try

                ' Section entirely inside the face: a duplicate is kept because
                ' closedSectionCurves is disposed in the Finally block.
                If relation = RegionContainment.AInsideB Then
                    Dim clipped As Curve = sectionCurve.DuplicateCurve()
                    If clipped IsNot Nothing Then insideSectionCurves.Add(clipped)
                ElseIf relation = RegionContainment.BInsideA Then
                    Dim fullFace As Curve = faceRectCurve.DuplicateCurve()
                    If fullFace IsNot Nothing Then insideSectionCurves.Add(fullFace)
                End If
            Next

            ' 2. Build planar mesh patches from only the closed cross-section regions that
            '    actually fall inside the selected face.
            AppendMeshFillsFromClosedCurves(insideSectionCurves, tol, results)

            ' 3. Keep only the output meshes that are thin and lie on the face plane;
            '    dispose the discarded meshes.
            Dim planarResults As New List(Of Mesh)()
            ' Meshes that are not thin and on the plane are disposed here, since only
            ' planarResults leaves this method.
            For Each m As Mesh In results
                If m Is Nothing Then Continue For
                If IsThinPlanarMeshCap(m, plane, tol) Then
                    planarResults.Add(m)
                Else
                    Try
                        m.Dispose()
                    Catch
                    End Try
                End If
            Next
            ' The list is refilled in place so the returned object is the same one populated by
            ' AppendMeshFillsFromClosedCurves.
            results.Clear()
            results.AddRange(planarResults)
        Finally
            ' Dispose all intermediate curve objects to release unmanaged memory.
            For Each c As Curve In crvSet
                If c IsNot Nothing Then
                    Try
                        c.Dispose()
                    Catch
                    End Try
                End If
            Next
            For Each c As Curve In closedSectionCurves
                If c IsNot Nothing Then
                    Try
                        c.Dispose()
                    Catch
                    End Try
                End If
            Next
            ' These curves are new objects from the boolean call or duplicates, so disposing them
            ' does not touch curves in the other two lists.
            For Each c As Curve In insideSectionCurves
                If c IsNot Nothing Then
                    Try
                        c.Dispose()
                    Catch
                    End Try
                End If
            Next
            If faceRectCurve IsNot Nothing Then
                Try
                    faceRectCurve.Dispose()
                Catch
                End Try
            End If
        End Try

        ' Runs after the Finally block, which frees curves only, never the meshes returned here.
        Return results
    End Function

    ''' <summary>
    ''' Solid Breps, Extrusions and SubDs and closed Meshes give True; any other type, a null, or an
    ''' exception from a Rhino query gives False.
    ''' </summary>
    Private Shared Function IsClosedFillSource(ByVal geom As GeometryBase) As Boolean
        If geom Is Nothing Then Return False

        Try
            Dim brep As Brep = TryCast(geom, Brep)
            If brep IsNot Nothing Then Return brep.IsSolid

            Dim extr As Extrusion = TryCast(geom, Extrusion)
            If extr IsNot Nothing Then Return extr.IsSolid

            Dim subd As Rhino.Geometry.SubD = TryCast(geom, Rhino.Geometry.SubD)
            If subd IsNot Nothing Then Return subd.IsSolid

            Dim mesh As Mesh = TryCast(geom, Mesh)
            If mesh IsNot Nothing Then Return mesh.IsClosed
        Catch
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Booleanly intersects every brep in <paramref name="breps"/> with
    ''' <paramref name="cutter"/>, keeping all valid resulting pieces.
    ''' </summary>
    Private Shared Function BooleanIntersectBrepList( _
            ByVal breps As List(Of Brep), _
            ByVal cutter As Brep, _
            ByVal tol As Double) As List(Of Brep)

        Dim results As New List(Of Brep)()
        ' A null input list or cutter yields an empty result, and the input breps are never
        ' disposed; the caller keeps ownership of them.
        If breps Is Nothing OrElse cutter Is Nothing Then Return results

        For Each b As Brep In breps
            If b Is Nothing Then Continue For
            Dim pieces() As Brep = Nothing
            Try
                ' Each brep is intersected with the cutter separately; a null result or an
                ' exception contributes no pieces for that brep.
                pieces = Brep.CreateBooleanIntersection(b, cutter, tol)
            Catch
                pieces = Nothing
            End Try
            If pieces IsNot Nothing Then
                For Each p As Brep In pieces
                    ' Invalid pieces are disposed at once so only valid, caller-owned breps are
                    ' returned.
                    If p IsNot Nothing AndAlso p.IsValid Then
                        results.Add(p)
                    ElseIf p IsNot Nothing Then
                        Try
                            p.Dispose()
                        Catch
                        End Try
                    End If
                Next
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' Disposes each brep, ignoring Dispose errors, then clears the list so no disposed object
    ''' stays reachable through it.
    ''' </summary>
    Private Shared Sub DisposeBrepList(ByVal list As List(Of Brep))
        If list Is Nothing Then Return
        For Each b As Brep In list
            If b IsNot Nothing Then
                Try
                    b.Dispose()
                Catch
                End Try
            End If
        Next
        list.Clear()
    End Sub

    ''' <summary>
    ''' Mesh counterpart of DisposeBrepList: dispose each entry, ignore errors, then clear.
    ''' </summary>
    Private Shared Sub DisposeMeshList(ByVal list As List(Of Mesh))
        If list Is Nothing Then Return
        For Each m As Mesh In list
            If m IsNot Nothing Then
                Try
                    m.Dispose()
                Catch
                End Try
            End If
        Next
        list.Clear()
    End Sub

    ''' <summary>
    ''' Booleanly intersects every mesh in <paramref name="meshes"/> with
    ''' <paramref name="cutter"/>, keeping all valid resulting pieces.
    ''' </summary>
    Private Shared Function BooleanIntersectMeshList( _
            ByVal meshes As List(Of Mesh), _
            ByVal cutter As Mesh) As List(Of Mesh)

        Dim results As New List(Of Mesh)()
        If meshes Is Nothing OrElse cutter Is Nothing Then Return results

        For Each meshPiece As Mesh In meshes
            If meshPiece Is Nothing Then Continue For
            Dim pieces() As Mesh = Nothing
            Try
                ' Each mesh is wrapped in its own one-element array, so three input meshes mean
                ' three separate boolean calls against the same cutter.
                pieces = Mesh.CreateBooleanIntersection( _
                    New Mesh() {meshPiece}, New Mesh() {cutter})
            Catch
                pieces = Nothing
            End Try
            If pieces IsNot Nothing Then
                For Each p As Mesh In pieces
                    ' Valid pieces go to the caller; invalid ones are disposed, and the input
                    ' meshes and cutter are left untouched.
                    If p IsNot Nothing AndAlso p.IsValid Then
                        results.Add(p)
                    ElseIf p IsNot Nothing Then
                        Try
                            p.Dispose()
                        Catch
                        End Try
                    End If
                Next
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' Tests the corners of each geometry's bounding box, so the result is True when the boxes
    ''' straddle the plane, even if the geometry inside them does not.
    ''' </summary>
    Private Shared Function PlaneCutsThroughGeoms( _
            ByVal geoms As List(Of GeometryBase), _
            ByVal plane As Plane, _
            ByVal clearance As Double) As Boolean

        ' A null list or an invalid plane means no cut.
        If geoms Is Nothing OrElse Not plane.IsValid Then Return False
        Dim minSigned As Double = Double.PositiveInfinity
        Dim maxSigned As Double = Double.NegativeInfinity
        Dim hasBounds As Boolean = False

        For Each geom As GeometryBase In geoms
            If geom Is Nothing Then Continue For
            Try
                Dim bb As BoundingBox = geom.GetBoundingBox(True)
                If Not bb.IsValid Then Continue For
                For Each corner As Point3d In bb.GetCorners()
                    ' Signed distance along the plane normal; for example, corners at -5 and 3
                    ' with clearance 0.1 give True, while corners from 0.05 to 3 give False.
                    Dim s As Double = (corner - plane.Origin) * plane.Normal
                    If s < minSigned Then minSigned = s
                    If s > maxSigned Then maxSigned = s
                    hasBounds = True
                Next
            Catch
            End Try
        Next

        ' With no valid boxes at all there is nothing to cut.
        If Not hasBounds Then Return False
        Return minSigned < (-clearance) AndAlso maxSigned > clearance
    End Function

    ''' <summary>
    ''' Accepts a brep only if it is a near-zero-volume sheet lying on the plane, using the same
    ''' span and centre test as IsThinPlanarMeshCap.
    ''' </summary>
    Private Shared Function IsThinPlanarCap( _
            ByVal brep As Brep, _
            ByVal plane As Plane, _
            ByVal tol As Double) As Boolean

        If brep Is Nothing OrElse Not brep.IsValid Then Return False

        Try
            If brep.IsSolid Then
                Dim volume As Double = 0.0
                Try
                    volume = brep.GetVolume()
                Catch
                    volume = 0.0
                End Try
                ' Solids are rejected once their volume exceeds tol squared; with tol 0.001 that
                ' limit is 1e-6.
                If volume > (tol * tol) Then Return False
            End If

            ' The slab allowance is max(20·tol, 0.01): tol 0.001 gives 0.02 and tol 0.01 gives
            ' 0.2.
            Dim allowedHeight As Double = Math.Max(tol * 20.0, 0.01)
            Dim minSigned As Double = Double.PositiveInfinity
            Dim maxSigned As Double = Double.NegativeInfinity
            Dim hasVertices As Boolean = False

            If brep.Vertices IsNot Nothing Then
                For Each vertex As BrepVertex In brep.Vertices
                    If vertex Is Nothing Then Continue For
                    Dim s As Double = (vertex.Location - plane.Origin) * plane.Normal
                    If s < minSigned Then minSigned = s
                    If s > maxSigned Then maxSigned = s
                    hasVertices = True
                Next
            End If

            ' Falls back to bounding-box corners only when no vertex was read, for example a brep
            ' without vertices.
            If Not hasVertices Then
                Dim bb As BoundingBox = brep.GetBoundingBox(True)
                If Not bb.IsValid Then Return False
                For Each corner As Point3d In bb.GetCorners()
                    Dim s As Double = (corner - plane.Origin) * plane.Normal
                    If s < minSigned Then minSigned = s
                    If s > maxSigned Then maxSigned = s
                Next
            End If

            ' Span along the normal; a face 0.3 thick against an allowance of 0.02 is rejected
            ' here.
            If (maxSigned - minSigned) > allowedHeight Then Return False

            ' A cap lies on the face plane (signed distance ≈ 0); require it to be centred at 0.
            Dim planeCenter As Double = (minSigned + maxSigned) * 0.5
            ' Distances 0.005 to 0.015 give centre 0.01, within 0.02, so the brep is accepted;
            ' distances 0.5 to 0.51 are thin but centred at 0.505 and rejected.
            If Math.Abs(planeCenter) > allowedHeight Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when an output mesh is a thin slab lying at the face plane, meaning
    ''' all its vertices have a signed distance near zero (within tolerance). Slanted
    ''' geometry is rejected because its vertices span a wider signed-distance range.
    ''' </summary>
    Private Shared Function IsThinPlanarMeshCap( _
            ByVal mesh As Mesh, _
            ByVal plane As Plane, _
            ByVal tol As Double) As Boolean

        ' Fewer than three vertices cannot form a face, so such meshes are rejected before any
        ' distance work.
        If mesh Is Nothing OrElse Not mesh.IsValid OrElse mesh.Vertices Is Nothing _
            OrElse mesh.Vertices.Count < 3 Then Return False

        Try
            ' Same allowance as IsThinPlanarCap; with tol 0.001, vertices between -0.001 and 0.001
            ' pass and a tilted patch spanning 0.3 fails.
            Dim allowedHeight As Double = Math.Max(tol * 20.0, 0.01)
            Dim minSigned As Double = Double.PositiveInfinity
            Dim maxSigned As Double = Double.NegativeInfinity

            For vi As Integer = 0 To mesh.Vertices.Count - 1
                ' Mesh vertices are single-precision points and are widened to Point3d before
                ' taking the signed distance.
                Dim s As Double = (CType(mesh.Vertices(vi), Point3d) - plane.Origin) * plane.Normal
                If s < minSigned Then minSigned = s
                If s > maxSigned Then maxSigned = s
            Next

            ' Thin check : mesh height along the face normal must be tiny.
            If (maxSigned - minSigned) > allowedHeight Then Return False

            ' On-plane check: the mesh must be centred near signed distance zero.
            Dim planeCenter As Double = (minSigned + maxSigned) * 0.5
            If Math.Abs(planeCenter) > allowedHeight Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Breps, surfaces and extrusions are sliced as breps, meshes and SubDs as meshes; any other
    ''' type adds nothing. Every curve added to dest is a new object owned by the caller.
    ''' </summary>
    Private Shared Sub CollectFullPlaneSectionCurves( _
            ByVal geom As GeometryBase, _
            ByVal plane As Plane, _
            ByVal tol As Double, _
            ByVal dest As List(Of Curve))

        If geom Is Nothing OrElse dest Is Nothing Then Return

        Try
            Dim brep As Brep = TryCast(geom, Brep)
            Dim ownedBrep As Brep = Nothing
            If brep Is Nothing Then
                Dim surface As Surface = TryCast(geom, Surface)
                If surface IsNot Nothing Then
                    ' Converted breps are owned here and freed in the inner Finally; a brep passed
                    ' in directly is never disposed.
                    ownedBrep = surface.ToBrep()
                    brep = ownedBrep
                End If
            End If
            If brep Is Nothing Then
                Dim extrusion As Extrusion = TryCast(geom, Extrusion)
                If extrusion IsNot Nothing Then
                    ownedBrep = extrusion.ToBrep()
                    brep = ownedBrep
                End If
            End If
            If brep IsNot Nothing Then
                Try
                    Dim clipCurves() As Curve = Nothing
                    Dim clipPoints() As Point3d = Nothing
                    If Intersect.Intersection.BrepPlane(brep, plane, tol, clipCurves, clipPoints) _
                        AndAlso clipCurves IsNot Nothing Then
                        For Each clipCurve As Curve In clipCurves
                            If clipCurve IsNot Nothing AndAlso clipCurve.IsValid Then
                                ' A duplicate goes into dest and the intersection result is
                                ' disposed straight away.
                                dest.Add(clipCurve.DuplicateCurve())
                            End If
                            If clipCurve IsNot Nothing Then clipCurve.Dispose()
                        Next
                    End If
                Finally
                    If ownedBrep IsNot Nothing Then ownedBrep.Dispose()
                End Try
                Return
            End If

            Dim srcMesh As Mesh = TryCast(geom, Mesh)
            Dim ownedMesh As Mesh = Nothing
            If srcMesh Is Nothing Then
                Dim subd As Rhino.Geometry.SubD = TryCast(geom, Rhino.Geometry.SubD)
                ' SubD is meshed at density 2 for slicing only; that temporary mesh is disposed in
                ' the Finally block below.
                If subd IsNot Nothing Then ownedMesh = Mesh.CreateFromSubD(subd, 2) : srcMesh = ownedMesh
            End If
            If srcMesh Is Nothing Then Return

            Try
                ' Collect polylines from ALL planar segments. MeshPlane can return
                ' multiple Polyline results.
                Dim polys() As Polyline = Nothing
                Try
                    polys = Intersect.Intersection.MeshPlane(srcMesh, plane)
                Catch
                    polys = Nothing
                End Try
                If polys IsNot Nothing AndAlso polys.Length > 0 Then
                    For Each pl As Polyline In polys
                        ' Polylines with fewer than two points cannot form a curve and are
                        ' skipped.
                        If pl IsNot Nothing AndAlso pl.Count >= 2 Then
                            dest.Add(New PolylineCurve(pl))
                        End If
                    Next
                    ' Contour curves are used only as a fallback when the mesh-plane intersection
                    ' gives no polylines.
                    Return
                End If

                Dim contours() As Curve = Nothing
                Try
                    contours = Mesh.CreateContourCurves(srcMesh, plane, tol)
                Catch
                    contours = Nothing
                End Try
                If contours Is Nothing Then Return

                For Each contour As Curve In contours
                    If contour IsNot Nothing AndAlso contour.IsValid Then dest.Add(contour)
                Next
            Finally
                ' Only the temporary SubD mesh is disposed, never a mesh supplied by the caller.
                If ownedMesh IsNot Nothing Then ownedMesh.Dispose()
            End Try

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns loose section segments into closed loops, adding only new curves to dest and leaving
    ''' the input curves to their owner.
    ''' </summary>
    Private Shared Sub CollectClosedSectionLoops( _
            ByVal crvs As List(Of Curve), _
            ByVal tol As Double, _
            ByVal dest As List(Of Curve))

        If crvs Is Nothing OrElse dest Is Nothing OrElse crvs.Count = 0 Then Return

        Dim joined() As Curve = Nothing
        Try
            ' The join tolerance is the larger of twice tol and MinHalfExtent; with
            ' preserveDirection False, segments may be reversed to chain.
            joined = Curve.JoinCurves(crvs, Math.Max(tol * 2.0, MinHalfExtent), False)
        Catch
            joined = Nothing
        End Try

        Dim sourceCurves As IEnumerable(Of Curve)
        ' If joining throws, each input curve is tried on its own instead.
        If joined Is Nothing Then
            sourceCurves = crvs
        Else
            sourceCurves = joined
        End If

        For Each sourceCurve As Curve In sourceCurves
            If sourceCurve Is Nothing OrElse Not sourceCurve.IsValid Then Continue For
            Dim copy As Curve = Nothing
            Try
                ' Every kept curve is a duplicate, so dest stays valid after the joined curves are
                ' disposed below.
                copy = sourceCurve.DuplicateCurve()
                If copy Is Nothing Then Continue For
                If Not copy.IsClosed Then
                    Dim wasClosed As Boolean = False
                    Try
                        ' A gap up to tol·PlanarGripPickPixels may be closed; a curve that stays
                        ' open is disposed and dropped.
                        wasClosed = copy.MakeClosed(tol * PlanarGripPickPixels) AndAlso copy.IsClosed
                    Catch
                        wasClosed = False
                    End Try
                    If Not wasClosed Then
                        copy.Dispose()
                        Continue For
                    End If
                End If
                dest.Add(copy)
                ' Cleared after adding so the Catch block cannot dispose a curve dest now owns.
                copy = Nothing
            Catch
                If copy IsNot Nothing Then
                    Try
                        copy.Dispose()
                    Catch
                    End Try
                End If
            End Try
        Next

        ' Joined curves were created here and are freed; the input curves belong to the caller.
        If joined IsNot Nothing Then
            For Each curve As Curve In joined
                If curve IsNot Nothing Then
                    Try
                        curve.Dispose()
                    Catch
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Meshes each closed loop as a flat patch and appends valid meshes to dest, which the caller
    ''' then owns.
    ''' </summary>
    Private Shared Sub AppendMeshFillsFromClosedCurves( _
            ByVal crvs As List(Of Curve), _
            ByVal tol As Double, _
            ByVal dest As List(Of Mesh))

        If crvs Is Nothing OrElse dest Is Nothing OrElse crvs.Count = 0 Then Return

        Dim loopCurves As New List(Of Curve)()
        ' Joining again merges boolean pieces that together form one loop into a single boundary.
        CollectClosedSectionLoops(crvs, tol, loopCurves)

        Dim mp As MeshingParameters = MeshingParameters.FastRenderMesh

        For Each crv As Curve In loopCurves
            If crv Is Nothing OrElse Not crv.IsClosed Then Continue For
            Dim planarMesh As Mesh = Nothing
            Try
                ' Each loop is meshed on its own, so a loop nested inside another yields its own
                ' overlapping patch instead of a hole. Failures are skipped.
                planarMesh = Mesh.CreateFromPlanarBoundary(crv, mp, tol)
            Catch
                planarMesh = Nothing
            End Try
            If planarMesh IsNot Nothing AndAlso planarMesh.IsValid Then
                dest.Add(planarMesh)
            ElseIf planarMesh IsNot Nothing Then
                Try
                    planarMesh.Dispose()
                Catch
                End Try
            End If
        Next

        ' The loop copies exist only inside this method and are disposed, while crvs is left for
        ' the caller to free.
        For Each curve As Curve In loopCurves
            If curve IsNot Nothing Then
                Try
                    curve.Dispose()
                Catch
                End Try
            End If
        Next
    End Sub
End Class
