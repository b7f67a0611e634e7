' Builds section geometry where input objects meet the faces of a clipping box described by a
' ClippingBoxSlot: trimmed section curves per face, planar fill Breps made from closed loops, and
' Boolean face fills meshed into SectionFills. Faces are indexed 0 to 5 as X min, X max, Y min, Y
' max, Z min and Z max of the slot's frame, and cutting planes and rectangles come from the slot's
' face center, outward normal and extents. Brep, Surface and Extrusion inputs go through Brep
' intersection, while Mesh and SubD inputs are sliced as meshes, with a SubD first turned into a
' temporary mesh. Cut curves are passed to AppendTrimmedToFace with their face index. Library
' exceptions are caught and skipped, so a failing object yields fewer results instead of stopping
' the whole pass.
Option Strict On

Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

Partial Public Class ClippingBoxComp
    Inherits GH_Component
    Implements IGH_VariableParameterComponent, IZuiBulkHost

    ''' <summary>
    ''' Adds planar Breps for closed loops among <paramref name="crvs"/> (section cuts at boundary faces).
    ''' </summary>
    Private Shared Sub AppendPlanarFillsFromClosedCurves(crvs As List(Of Curve), tol As Double, dest As List(Of Brep))
        ' An empty or missing list, or a missing destination, adds nothing.
        If crvs Is Nothing OrElse dest Is Nothing OrElse crvs.Count = 0 Then Return
        Dim closedLoops As New List(Of Curve)()
        ' CollectClosedSectionLoops fills closedLoops. Every curve it adds there is disposed at
        ' the end of this method, so those curves belong to this method and must not be shared
        ' with the caller's list.
        ClippingBoxComp.CollectClosedSectionLoops(crvs, tol, closedLoops)
        If closedLoops.Count = 0 Then Return
        Try
            ' All loops go to CreatePlanarBreps in a single call. Only valid Breps are passed on,
            ' and an exception from the library is swallowed, so nothing is added in that case.
            Dim planarBreps As Brep() = Brep.CreatePlanarBreps(closedLoops, tol)
            If planarBreps IsNot Nothing Then
                For Each wb As Brep In planarBreps
                    If wb IsNot Nothing AndAlso wb.IsValid Then dest.Add(wb)
                Next
            End If
        Catch
        End Try
        ' The dispose loop sits outside the Try, so the loops are released even when Brep creation
        ' throws.
        For Each c As Curve In closedLoops
            Try
                c.Dispose()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The four corners of a box face rectangle (world space).
    ''' </summary>
    Private Shared Function FaceRectangleCorners(slot As ClippingBoxSlot, face As Integer) As Point3d()
        ' The face center is the middle of the rectangle, and u and v are the two frame axes that
        ' lie in that face. Faces 0 and 1 span Y and Z, faces 2 and 3 span X and Z, and every
        ' other index falls to the X and Y case used for faces 4 and 5.
        Dim p As Point3d = slot.FaceCenter(face)
        Dim u As Vector3d
        Dim v As Vector3d
        Dim du As Double
        Dim dv As Double

        Select Case face
            Case 0, 1
                u = slot.Frame.YAxis
                v = slot.Frame.ZAxis
                ' Half extents measure outward from the center. For example, a slot whose Y extent
                ' has length 2 and whose Z extent has length 6 gives du = 1 and dv = 3 on face 0.
                du = slot.Y.Length * 0.5
                dv = slot.Z.Length * 0.5
            Case 2, 3
                u = slot.Frame.XAxis
                v = slot.Frame.ZAxis
                du = slot.X.Length * 0.5
                dv = slot.Z.Length * 0.5
            Case Else
                u = slot.Frame.XAxis
                v = slot.Frame.YAxis
                du = slot.X.Length * 0.5
                dv = slot.Y.Length * 0.5
        End Select

        ' Unitizing keeps du and dv as true distances whatever length the frame axes have.
        ' Vector3d is a structure, so this changes only the local copies and leaves slot.Frame as
        ' it was.
        u.Unitize()
        v.Unitize()
        ' The corners run around the rectangle in order (-u-v, +u-v, +u+v, -u+v). With du = 1 and
        ' dv = 3 they are p-u-3v, p+u-3v, p+u+3v and p-u+3v, which gives an untwisted quad for
        ' CreateFromCornerPoints and a non-crossing polyline.
        Return New Point3d() {
            p - u * du - v * dv,
            p + u * du - v * dv,
            p + u * du + v * dv,
            p - u * du + v * dv
        }
    End Function

    ''' <summary>
    ''' Builds a single-face Brep covering the whole face rectangle. It returns Nothing when the
    ''' library throws, so callers must check for Nothing.
    ''' </summary>
    Private Shared Function CreateFaceRectangleBrep(slot As ClippingBoxSlot, face As Integer, tol As Double) As Brep
        Dim pts As Point3d() = FaceRectangleCorners(slot, face)
        If pts Is Nothing OrElse pts.Length < 4 Then Return Nothing

        Try
            Return Brep.CreateFromCornerPoints(pts(0), pts(1), pts(2), pts(3), tol)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the face outline as a closed five-point polyline whose last point repeats the first.
    ''' </summary>
    Private Shared Function CreateFaceRectangleCurve(slot As ClippingBoxSlot, face As Integer) As Curve
        Dim pts As Point3d() = FaceRectangleCorners(slot, face)
        If pts Is Nothing OrElse pts.Length < 4 Then Return Nothing

        Try
            Return New PolylineCurve(New Point3d() {pts(0), pts(1), pts(2), pts(3), pts(0)})
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Intersects a Mesh or SubD with the exact face plane; yields polyline loops (no mesh contour sampling).
    ''' </summary>
    Private Shared Sub AppendMeshPlaneFaceCurves(slot As ClippingBoxSlot, face As Integer, geoms As List(Of GeometryBase), tol As Double, dest As List(Of Curve))
        ' A Nothing geometry list or destination adds nothing. Entries in geoms that are neither
        ' Mesh nor SubD are skipped silently.
        If geoms Is Nothing OrElse dest Is Nothing Then Return

        ' The cutting plane passes through the face center and uses the outward normal. It is
        ' built once because every object is cut against the same face.
        Dim cplane As New Plane(slot.FaceCenter(face), slot.FaceOutwardNormal(face))
        For Each go As GeometryBase In geoms
            If go Is Nothing Then Continue For
            Dim mf As Mesh = TryCast(go, Mesh)
            Dim triangulatedFromSubD As Mesh = Nothing
            If mf Is Nothing Then
                Dim sd As SubD = TryCast(go, SubD)
                If sd IsNot Nothing Then
                    ' The SubD is converted to a temporary mesh using the argument 2. The mesh is
                    ' owned here and is disposed in the Finally block. The input mesh is never
                    ' disposed, because it belongs to the caller.
                    triangulatedFromSubD = Mesh.CreateFromSubD(sd, 2)
                    mf = triangulatedFromSubD
                End If
            End If
            If mf Is Nothing Then Continue For
            Try
                Dim pls As Polyline() = Nothing
                Try
                    ' Uses an exact mesh and plane intersection, which returns polylines. A
                    ' failure counts as no intersection for this object only.
                    pls = Intersection.MeshPlane(mf, cplane)
                Catch
                    pls = Nothing
                End Try
                ' Continue For inside the Try still runs the Finally block, so the temporary SubD
                ' mesh is released on this path as well.
                If pls Is Nothing Then Continue For
                For Each pl As Polyline In pls
                    ' A polyline with fewer than two points cannot form a curve segment, so it is
                    ' dropped.
                    If pl Is Nothing OrElse pl.Count < 2 Then Continue For
                    Try
                        ClippingBoxComp.AppendTrimmedToFace(New PolylineCurve(pl), slot, face, tol, dest)
                    Catch
                    End Try
                Next
            Finally
                If triangulatedFromSubD IsNot Nothing Then triangulatedFromSubD.Dispose()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Instance method because it writes to SectionFills. It returns True only when at least one
    ''' valid mesh was added. It returns False when the face rectangle Brep cannot be built or when
    ''' no Boolean result could be meshed.
    ''' </summary>
    Private Function TryAddBooleanFaceFills(slot As ClippingBoxSlot, face As Integer, geoms As List(Of GeometryBase), tol As Double) As Boolean
        Dim faceBrep As Brep = CreateFaceRectangleBrep(slot, face, tol)
        If faceBrep Is Nothing Then Return False

        Dim added As Boolean = False
        Try
            For Each geom As GeometryBase In geoms
                ' Brep input is used directly and is not disposed. Surface and Extrusion inputs
                ' are converted into tempBrep, which this method owns and disposes after the
                ' object is processed.
                Dim solidBrep As Brep = TryCast(geom, Brep)
                Dim tempBrep As Brep = Nothing
                If solidBrep Is Nothing Then
                    Dim surface As Surface = TryCast(geom, Surface)
                    If surface IsNot Nothing Then
                        tempBrep = surface.ToBrep()
                        solidBrep = tempBrep
                    End If
                End If
                If solidBrep Is Nothing Then
                    Dim extrusion As Extrusion = TryCast(geom, Extrusion)
                    If extrusion IsNot Nothing Then
                        tempBrep = extrusion.ToBrep()
                        solidBrep = tempBrep
                    End If
                End If

                ' Meshes, SubDs, curves and other types have no Boolean path here and are skipped.
                If solidBrep Is Nothing Then Continue For

                Try
                    Dim fills As Brep() = Nothing
                    Try
                        ' Intersecting the face rectangle with the solid leaves the part of the
                        ' face that lies inside the object, which is the section region. An
                        ' exception is treated as no result for this object only.
                        fills = Brep.CreateBooleanIntersection(faceBrep, solidBrep, tol)
                    Catch
                        fills = Nothing
                    End Try

                    If fills Is Nothing Then Continue For
                    For Each fillBrep As Brep In fills
                        If fillBrep IsNot Nothing AndAlso fillBrep.IsValid Then
                            Dim fillMeshes As Mesh() = Nothing
                            Try
                                ' Each fill Brep is meshed with fast render settings, and the Brep
                                ' is disposed straight away, so only meshes are kept.
                                fillMeshes = Mesh.CreateFromBrep(fillBrep, MeshingParameters.FastRenderMesh)
                            Catch
                                fillMeshes = Nothing
                            End Try

                            fillBrep.Dispose()
                            If fillMeshes IsNot Nothing Then
                                For Each fillMesh As Mesh In fillMeshes
                                    If fillMesh IsNot Nothing AndAlso fillMesh.IsValid Then
                                        ' Valid meshes are handed over to SectionFills and stay
                                        ' alive. Invalid meshes are disposed here so they do not
                                        ' leak.
                                        SectionFills.Add(fillMesh)
                                        added = True
                                    ElseIf fillMesh IsNot Nothing Then
                                        fillMesh.Dispose()
                                    End If
                                Next
                            End If
                        ElseIf fillBrep IsNot Nothing Then
                            fillBrep.Dispose()
                        End If
                    Next
                Finally
                    ' This runs for every object, including the Continue For path at a Nothing
                    ' result, so converted temporary Breps are always released.
                    If tempBrep IsNot Nothing Then tempBrep.Dispose()
                End Try
            Next
        Finally
            ' The face Brep is shared by all objects and is disposed once, after the loop
            ' finishes.
            faceBrep.Dispose()
        End Try

        Return added
    End Function

    ''' <summary>
    ''' Intersects the geometry with the real face plane and trims the section curves to the face.
    ''' </summary>
    Private Shared Sub CollectFaceSectionCurves(
            geom As GeometryBase, slot As ClippingBoxSlot, face As Integer, tol As Double, dest As List(Of Curve))
        ' Handles one object at a time. Results are appended to dest, and earlier contents are
        ' left untouched.
        If geom Is Nothing OrElse dest Is Nothing Then Return

        ' The plane lies exactly on the face, so the cut runs along the face itself rather than at
        ' an offset inside the box.
        Dim planeAtFace As New Plane(slot.FaceCenter(face), slot.FaceOutwardNormal(face))
        Try
            Dim br As Brep = TryCast(geom, Brep)
            Dim tempBrepFace As Brep = Nothing
            If br Is Nothing Then
                Dim s As Surface = TryCast(geom, Surface)
                If s IsNot Nothing Then
                    tempBrepFace = s.ToBrep()
                    br = tempBrepFace
                End If
            End If
            If br Is Nothing Then
                Dim ex As Extrusion = TryCast(geom, Extrusion)
                If ex IsNot Nothing Then
                    tempBrepFace = ex.ToBrep()
                    br = tempBrepFace
                End If
            End If
            If br IsNot Nothing Then
                Try
                    Dim ccs As Curve() = Nothing
                    Dim pts As Point3d() = Nothing
                    ' BrepPlane returns curves and isolated points. The points are ignored,
                    ' because only curves can be trimmed to the face.
                    If Intersection.BrepPlane(br, planeAtFace, tol, ccs, pts) Then
                        If ccs IsNot Nothing Then
                            For Each seg As Curve In ccs
                                If seg IsNot Nothing Then
                                    Try
                                        ' Each segment is disposed right after this call returns.
                                        ' AppendTrimmedToFace must therefore store copies or
                                        ' pieces in dest, never the segment object itself.
                                        ClippingBoxComp.AppendTrimmedToFace(seg, slot, face, tol, dest)
                                    Finally
                                        Try
                                            seg.Dispose()
                                        Catch
                                        End Try
                                    End Try
                                End If
                            Next
                        End If
                    End If
                Finally
                    If tempBrepFace IsNot Nothing Then tempBrepFace.Dispose()
                End Try
            Else
                ' Reached for any type that is not Brep, Surface or Extrusion. Types that are also
                ' not Mesh or SubD leave through the Return below with nothing added.
                Dim mf As Mesh = TryCast(geom, Mesh)
                Dim triangulatedFromSubD As Mesh = Nothing
                If mf Is Nothing Then
                    Dim sd As SubD = TryCast(geom, SubD)
                    If sd IsNot Nothing Then
                        triangulatedFromSubD = Mesh.CreateFromSubD(sd, 2)
                        mf = triangulatedFromSubD
                    End If
                End If
                If mf Is Nothing Then Return
                Try
                    Dim contours As Curve() = Nothing
                    Try
                        ' Mesh contouring against a single plane, using tol, yields the section
                        ' curves. A failure leaves dest unchanged for this object.
                        contours = Mesh.CreateContourCurves(mf, planeAtFace, tol)
                    Catch
                        contours = Nothing
                    End Try
                    ' Return inside the Try still runs the Finally block, so the temporary SubD
                    ' mesh is disposed.
                    If contours Is Nothing Then Return
                    For Each x As Curve In contours
                        If x Is Nothing Then Continue For
                        Try
                            ClippingBoxComp.AppendTrimmedToFace(x, slot, face, tol, dest)
                        Finally
                            Try
                                x.Dispose()
                            Catch
                            End Try
                        End Try
                    Next
                Finally
                    If triangulatedFromSubD IsNot Nothing Then triangulatedFromSubD.Dispose()
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Joins the face curves, closes open ones on the face where possible and adds the resulting
    ''' planar Breps (hatch / section look).
    ''' </summary>
    Private Shared Sub AppendPlanarFillsFromFaceCurves(
            faceCrvs As List(Of Curve), slot As ClippingBoxSlot, face As Integer, tol As Double, dest As List(Of Brep))
        ' faceCrvs are only read and duplicated here, never disposed, so the caller keeps
        ' ownership of them.
        If faceCrvs Is Nothing OrElse faceCrvs.Count = 0 OrElse dest Is Nothing Then Return

        ' Join connected short fragments so the region does not sit as tiny dash pieces.
        Dim closedLoops As New List(Of Curve)()
        Dim joined As Curve() = Nothing
        Try
            ' The join tolerance is never below MinHalfExtent, so small gaps between fragments
            ' still connect when tol is very small. If joining throws, the raw curves are used
            ' instead.
            joined = Curve.JoinCurves(faceCrvs, Math.Max(tol * 2.0, MinHalfExtent), False)
        Catch
            joined = Nothing
        End Try

        Dim fillCurves As IEnumerable(Of Curve)
        If joined Is Nothing Then
            fillCurves = faceCrvs
        Else
            fillCurves = joined
        End If

        For Each c As Curve In fillCurves
            If c Is Nothing OrElse Not c.IsValid Then Continue For

            Dim work As Curve = Nothing
            Try
                ' The curve is duplicated so that closing and disposing never touch the caller's
                ' curves or the joined array, which is released later.
                work = c.DuplicateCurve()
                If work Is Nothing Then
                    Continue For
                End If

                If Not work.IsClosed Then
                    Dim shut As Boolean = False
                    Try
                        ' The first closing attempt bridges a gap up to tol times
                        ' PlanarGripPickPixels. It succeeds only if the curve really reports
                        ' closed afterwards.
                        shut = work.MakeClosed(tol * PlanarGripPickPixels) AndAlso work.IsClosed
                    Catch
                        shut = False
                    End Try

                    If Not shut Then
                        ' The second attempt tries to close the curve along the face boundary. On
                        ' success, the original work copy is disposed and replaced by the result.
                        Dim edgeFill As Curve = ClippingBoxComp.TryCloseCurveOnFaceBoundary(work, slot, face, tol)
                        If edgeFill IsNot Nothing Then
                            work.Dispose()
                            work = edgeFill
                        Else
                            Dim st As Point3d = work.PointAtStart
                            Dim en As Point3d = work.PointAtEnd
                            ' The last resort is a straight chord from end to start. It is used
                            ' only when both ends lie on the face rectangle and are more than tol
                            ' apart. An open curve that fails all three attempts is dropped.
                            If PointInFaceRect(slot, face, st, tol) AndAlso PointInFaceRect(slot, face, en, tol) _
                                    AndAlso st.DistanceTo(en) > tol Then
                                Dim chord As New LineCurve(en, st)
                                Dim seq As Curve() = New Curve() {work, chord}
                                Dim jj As Curve() = Nothing
                                Try
                                    jj = Curve.JoinCurves(seq, tol * 2.0, False)
                                Catch
                                    jj = Nothing
                                End Try

                                ' Success requires the first joined piece to be closed. The other
                                ' pieces are disposed, and on failure all pieces, the chord and
                                ' the work copy are released before the curve is skipped.
                                If jj IsNot Nothing AndAlso jj.Length >= 1 AndAlso jj(0) IsNot Nothing AndAlso jj(0).IsClosed Then
                                    work.Dispose()
                                    work = jj(0)
                                    For jDisp As Integer = 1 To jj.Length - 1
                                        If jj(jDisp) IsNot Nothing Then
                                            jj(jDisp).Dispose()
                                        End If
                                    Next
                                Else
                                    If jj IsNot Nothing Then
                                        For Each jseg As Curve In jj
                                            If jseg IsNot Nothing Then
                                                jseg.Dispose()
                                            End If
                                        Next
                                    End If
                                    chord.Dispose()
                                    work.Dispose()
                                    work = Nothing
                                    Continue For
                                End If
                            Else
                                work.Dispose()
                                work = Nothing
                                Continue For
                            End If
                        End If
                    End If
                End If

                ' Only closed curves reach closedLoops. Ownership moves there, and work is set to
                ' Nothing so the later dispose paths skip it.
                If work IsNot Nothing AndAlso work.IsClosed Then
                    closedLoops.Add(work)
                    work = Nothing
                ElseIf work IsNot Nothing Then
                    work.Dispose()
                End If
            Catch
                ' Any exception while closing drops this one curve and disposes its copy, so the
                ' loop continues with the next curve.
                If work IsNot Nothing Then
                    Try
                        work.Dispose()
                    Catch
                    End Try
                End If
            End Try
        Next

        ' Joined curves are disposed only after the loop has read them. Everything kept in closedLoops
        ' is an independent duplicate.
        If joined IsNot Nothing Then
            ' The joined curves can be released now, because every kept loop is a duplicate that
            ' no longer depends on them.
            For Each x As Curve In joined
                If x IsNot Nothing Then
                    Try
                        x.Dispose()
                    Catch
                    End Try
                End If
            Next
        End If

        If closedLoops.Count = 0 Then Return
        Try
            ' An exception from CreatePlanarBreps is swallowed and adds nothing. The loop below
            ' still disposes every closed loop either way.
            Dim planarBreps As Brep() = Brep.CreatePlanarBreps(closedLoops, tol)
            If planarBreps IsNot Nothing Then
                For Each b As Brep In planarBreps
                    If b IsNot Nothing AndAlso b.IsValid Then dest.Add(b)
                Next
            End If
        Catch
        End Try

        For Each cc As Curve In closedLoops
            Try
                cc.Dispose()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Collects the intersection of the box with <paramref name="geom"/>.
    ''' </summary>
    Private Shared Sub CollectIntersectionCurves(
            geom As GeometryBase, box As Box, boxBrep As Brep,
            slot As ClippingBoxSlot, tol As Double, dest As List(Of Curve))
        ' Curves added to dest by this method are never disposed here, so they belong to the
        ' caller's list.
        If geom Is Nothing OrElse dest Is Nothing Then Return
        Try
            Dim c0 As Curve = TryCast(geom, Curve)
            If c0 IsNot Nothing Then
                If boxBrep IsNot Nothing Then
                    Dim xs As Curve() = Nothing
                    Dim ps As Point3d() = Nothing
                    ' A curve input is intersected with the box Brep. The overlap curves the
                    ' intersection returns are kept, and the intersection points are discarded.
                    ' With no box Brep, a curve input adds nothing.
                    If Intersection.CurveBrep(c0, boxBrep, tol, xs, ps) Then
                        If xs IsNot Nothing Then
                            For Each e As Curve In xs
                                If e IsNot Nothing AndAlso e.IsValid Then dest.Add(e)
                            Next
                        End If
                    End If
                End If
                Return
            End If

            Dim b0 As Brep = TryCast(geom, Brep)
            Dim tempBrepBoundary As Brep = Nothing
            If b0 Is Nothing Then
                Dim s As Surface = TryCast(geom, Surface)
                If s IsNot Nothing Then
                    tempBrepBoundary = s.ToBrep()
                    b0 = tempBrepBoundary
                End If
            End If
            If b0 Is Nothing Then
                Dim ex As Extrusion = TryCast(geom, Extrusion)
                If ex IsNot Nothing Then
                    tempBrepBoundary = ex.ToBrep()
                    b0 = tempBrepBoundary
                End If
            End If
            ' Brep-like inputs need boxBrep. Without it, the path falls through, the converted
            ' temporary is disposed at the line below, and the mesh casts that follow fail, so
            ' nothing is added.
            If b0 IsNot Nothing AndAlso boxBrep IsNot Nothing Then
                Try
                    Dim xs As Curve() = Nothing
                    Dim pts As Point3d() = Nothing
                    ' Brep and Brep intersection between the box and the object gives curves on
                    ' the box surface, with no per-face trimming.
                    If Intersection.BrepBrep(
                                boxBrep, b0, tol, xs, pts) Then
                        If xs IsNot Nothing Then
                            For Each e As Curve In xs
                                If e IsNot Nothing AndAlso e.IsValid Then dest.Add(e)
                            Next
                        End If
                    End If
                Finally
                    If tempBrepBoundary IsNot Nothing Then tempBrepBoundary.Dispose()
                End Try
                Return
            End If
            If tempBrepBoundary IsNot Nothing Then tempBrepBoundary.Dispose()

            Dim mh As Mesh = TryCast(geom, Mesh)
            Dim triangulatedFromSubD As Mesh = Nothing
            If mh Is Nothing Then
                Dim sd As SubD = TryCast(geom, SubD)
                If sd IsNot Nothing Then
                    triangulatedFromSubD = Mesh.CreateFromSubD(sd, 2)
                    mh = triangulatedFromSubD
                End If
            End If
            If mh IsNot Nothing Then
                Try
                    ' A mesh cannot go through the Brep intersection, so it is contoured against
                    ' each of the six face planes in turn. Each contour is trimmed to its own
                    ' face, for example face 3 uses the Y max plane and the rectangle spanned by X
                    ' and Z.
                    For i As Integer = 0 To 5
                        Dim fp As New Plane(slot.FaceCenter(i), slot.FaceOutwardNormal(i))
                        Dim cc As Curve() = Nothing
                        Try
                            cc = Mesh.CreateContourCurves(mh, fp, tol)
                        Catch
                            cc = Nothing
                        End Try
                        If cc IsNot Nothing Then
                            For Each ccm As Curve In cc
                                If Not ccm Is Nothing Then
                                    Try
                                        ' The contour is disposed after this call, so
                                        ' AppendTrimmedToFace must add new curves to dest rather
                                        ' than this instance.
                                        ClippingBoxComp.AppendTrimmedToFace(
                                                ccm, slot, i, tol, dest)
                                    Finally
                                        Try
                                            ccm.Dispose()
                                        Catch
                                        End Try
                                    End Try
                                End If
                            Next
                        End If
                    Next
                Finally
                    If triangulatedFromSubD IsNot Nothing Then triangulatedFromSubD.Dispose()
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True when <paramref name="pt"/> lies on the given face rectangle, within a small slack.
    ''' </summary>
    Private Shared Function PointInFaceRect(slot As ClippingBoxSlot, face As Integer, pt As Point3d, tol As Double) As Boolean
        ' Projects the point onto the frame axes with dot products, which gives coordinates
        ' comparable with the slot's X, Y and Z extents.
        Dim rel As Vector3d = pt - slot.Frame.Origin
        Dim x As Double = rel * slot.Frame.XAxis
        Dim y As Double = rel * slot.Frame.YAxis
        Dim z As Double = rel * slot.Frame.ZAxis
        ' The slack is never smaller than MinHalfExtent. For example, with a slack of 0.01 on face
        ' 1 where X.Max is 5, a point at x = 5.008 passes the plane test, while one at x = 5.02
        ' fails.
        Dim slack As Double = Math.Max(tol * PlanarGripPickPixels, MinHalfExtent)

        ' The face index picks which coordinate must lie on a bound (Min for even faces, Max for
        ' odd faces). The other two coordinates must fall inside their extents widened by the
        ' slack. Any index above 4 is tested as the Z max face.
        Select Case face
            Case 0
                Return Math.Abs(x - slot.X.Min) <= slack AndAlso y >= slot.Y.Min - slack AndAlso y <= slot.Y.Max + slack _
                    AndAlso z >= slot.Z.Min - slack AndAlso z <= slot.Z.Max + slack
            Case 1
                Return Math.Abs(x - slot.X.Max) <= slack AndAlso y >= slot.Y.Min - slack AndAlso y <= slot.Y.Max + slack _
                    AndAlso z >= slot.Z.Min - slack AndAlso z <= slot.Z.Max + slack
            Case 2
                Return Math.Abs(y - slot.Y.Min) <= slack AndAlso x >= slot.X.Min - slack AndAlso x <= slot.X.Max + slack _
                    AndAlso z >= slot.Z.Min - slack AndAlso z <= slot.Z.Max + slack
            Case 3
                Return Math.Abs(y - slot.Y.Max) <= slack AndAlso x >= slot.X.Min - slack AndAlso x <= slot.X.Max + slack _
                    AndAlso z >= slot.Z.Min - slack AndAlso z <= slot.Z.Max + slack
            Case 4
                Return Math.Abs(z - slot.Z.Min) <= slack AndAlso x >= slot.X.Min - slack AndAlso x <= slot.X.Max + slack _
                    AndAlso y >= slot.Y.Min - slack AndAlso y <= slot.Y.Max + slack
            Case Else
                Return Math.Abs(z - slot.Z.Max) <= slack AndAlso x >= slot.X.Min - slack AndAlso x <= slot.X.Max + slack _
                    AndAlso y >= slot.Y.Min - slack AndAlso y <= slot.Y.Max + slack
        End Select
    End Function

End Class
