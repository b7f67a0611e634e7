''' <summary>
''' Viewport-plane curve hit test (screen distance from cursor to rendered polyline).
''' </summary>
Friend Module ViewportCurvePick

    ''' <summary>
    ''' Transforms the point into camera coordinates, where the camera looks down negative Z, so Z
    ''' &lt;= 0 counts as in front. A missing viewport or invalid point returns False. An invalid
    ''' transform or a thrown exception returns True, so the point is kept rather than dropped.
    ''' </summary>
    Friend Function IsInFrontOfCamera(vp As Rhino.Display.RhinoViewport, pt As Rhino.Geometry.Point3d) As Boolean
        If vp Is Nothing OrElse Not pt.IsValid Then
            Return False
        End If
        Try
            Dim T = vp.GetTransform(Rhino.DocObjects.CoordinateSystem.World, Rhino.DocObjects.CoordinateSystem.Camera)
            If Not T.IsValid Then
                Return True
            End If
            Dim q = pt
            q.Transform(T)
            Return q.Z <= 0.0
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Nearest point on <paramref name="crv"/> to the cursor in <paramref name="vp"/> screen space,
    ''' only if within <paramref name="radiusPx"/> pixels (screen distance). Returns World-space <paramref name="hit"/> on the curve.
    ''' Per-segment closest points for linear runs; adaptive subdivision (screen-based split test)
    ''' for nonlinear curves, with a ray/curve seed so we never skip far above/below the finest sample.
    ''' </summary>
    Friend Function TryHitCurve(crv As Rhino.Geometry.Curve, vp As Rhino.Display.RhinoViewport,
                                cursorX As Double, cursorY As Double,
                                radiusPx As Double, ByRef hit As Rhino.Geometry.Point3d) As Boolean
        ' Reset first so that every False return leaves the caller's hit unset.
        hit = Rhino.Geometry.Point3d.Unset
        If crv Is Nothing OrElse vp Is Nothing OrElse radiusPx <= 0.0 Then
            Return False
        End If

        Dim cp As New Rhino.Geometry.Point2d(cursorX, cursorY)
        ' Distances are compared squared throughout, so a 5 px radius becomes 25 and no square
        ' roots are needed.
        Dim maxD2 = radiusPx * radiusPx
        Dim bestD As Double = Double.PositiveInfinity
        Dim best As Rhino.Geometry.Point3d = Rhino.Geometry.Point3d.Unset

        Dim polyOut As Rhino.Geometry.Polyline = Nothing
        ' A curve that is a polyline is tested span by span, and each span offers its own
        ' screen-closest point.
        If crv.TryGetPolyline(polyOut) AndAlso polyOut IsNot Nothing AndAlso polyOut.Count >= 2 Then
            For i = 0 To polyOut.Count - 2
                ConsiderScreenSegment(vp, cp, polyOut(i), polyOut(i + 1), bestD, best)
            Next
        ElseIf crv.IsLinear() Then
            ConsiderScreenSegment(vp, cp, crv.PointAtStart, crv.PointAtEnd, bestD, best)
        Else
            Dim t0 = crv.Domain.T0
            Dim t1 = crv.Domain.T1
            ' The whole domain is sampled recursively from depth 0, with both ends evaluated once
            ' up front.
            SubdivideCurveScreen(crv, vp, cp, t0, t1, crv.PointAt(t0), crv.PointAt(t1), 0, bestD, best)

            Dim frustumLine As New Rhino.Geometry.Line()
            ' Sampling can land between samples near the cursor, so the closest point between the
            ' curve and the line through the cursor pixel adds one more candidate.
            If vp.GetFrustumLine(cursorX, cursorY, frustumLine) AndAlso frustumLine.IsValid Then
                Dim cpLine As Rhino.Geometry.Point3d = Nothing
                Dim cpRay As Rhino.Geometry.Point3d = Nothing
                Using lineCrv As New Rhino.Geometry.LineCurve(frustumLine)
                    If crv.ClosestPoints(lineCrv, cpLine, cpRay) AndAlso cpLine.IsValid Then
                        ConsiderPoint(vp, cp, cpLine, bestD, best)
                    End If
                End Using
            End If
        End If

        ' best stays Unset when every candidate was invalid or behind the camera.
        If Not best.IsValid OrElse bestD > maxD2 Then
            Return False
        End If
        hit = best
        Return True
    End Function

    Private Sub ConsiderPoint(vp As Rhino.Display.RhinoViewport, cursor As Rhino.Geometry.Point2d, pt As Rhino.Geometry.Point3d,
                              ByRef bestD As Double, ByRef best As Rhino.Geometry.Point3d)
        If Not pt.IsValid OrElse Not IsInFrontOfCamera(vp, pt) Then
            Return
        End If
        Dim s = vp.WorldToClient(pt)
        Dim dx = s.X - cursor.X
        Dim dy = s.Y - cursor.Y
        Dim d2 = dx * dx + dy * dy
        ' Only a strictly smaller distance replaces the current best, so on a tie the earlier
        ' candidate wins.
        If d2 < bestD Then
            bestD = d2
            best = pt
        End If
    End Sub

    Private Sub ConsiderScreenSegment(vp As Rhino.Display.RhinoViewport, cursor As Rhino.Geometry.Point2d,
                                      a As Rhino.Geometry.Point3d, b As Rhino.Geometry.Point3d,
                                      ByRef bestD As Double, ByRef best As Rhino.Geometry.Point3d)
        If Not a.IsValid OrElse Not b.IsValid Then
            Return
        End If
        Dim sa = vp.WorldToClient(a)
        Dim sb = vp.WorldToClient(b)
        Dim dx = sb.X - sa.X
        Dim dy = sb.Y - sa.Y
        Dim len2 = dx * dx + dy * dy

        Dim u As Double
        ' A span shorter than 0.001 px on screen uses its midpoint.
        If len2 < 0.000001 Then
            u = 0.5
        Else
            ' Projects the cursor onto the screen span and clamps the result to [0,1]. For
            ' example, sa=(0,0), sb=(10,0) and a cursor at (4,3) give u=0.4, a screen point at
            ' (4,0) and d2=9.
            u = ((cursor.X - sa.X) * dx + (cursor.Y - sa.Y) * dy) / len2
            If u < 0.0 Then
                u = 0.0
            ElseIf u > 1.0 Then
                u = 1.0
            End If
        End If

        ' The same screen fraction u is applied to the world-space span to get the 3D candidate.
        Dim hit3 = a + (b - a) * u
        Dim hitScreen As New Rhino.Geometry.Point2d(sa.X + u * dx, sa.Y + u * dy)
        Dim d2 = (hitScreen.X - cursor.X) * (hitScreen.X - cursor.X) + (hitScreen.Y - cursor.Y) * (hitScreen.Y - cursor.Y)
        ' Rejecting on distance first skips the camera tests for spans that cannot improve the
        ' best result.
        If d2 >= bestD Then
            Return
        End If

        ' If the point is behind the camera, an endpoint in front is considered instead, with its
        ' own distance.
        If Not IsInFrontOfCamera(vp, hit3) Then
            If IsInFrontOfCamera(vp, a) Then
                ConsiderPoint(vp, cursor, a, bestD, best)
            ElseIf IsInFrontOfCamera(vp, b) Then
                ConsiderPoint(vp, cursor, b, bestD, best)
            End If
            Return
        End If

        ' Both values are updated together, so bestD always matches best.
        bestD = d2
        best = hit3
    End Sub

    Private Sub SubdivideCurveScreen(crv As Rhino.Geometry.Curve, vp As Rhino.Display.RhinoViewport,
                                     cursor As Rhino.Geometry.Point2d, t0 As Double, t1 As Double,
                                     p0 As Rhino.Geometry.Point3d, p1 As Rhino.Geometry.Point3d, depth As Integer,
                                     ByRef bestD As Double, ByRef best As Rhino.Geometry.Point3d)
        ' Splitting stops once a span projects to 25 px or less (len2 <= 625), or at depth 10,
        ' which allows at most 1024 leaf spans. If either end is invalid, the span keeps splitting
        ' until depth 10 and is then dropped.
        If p0.IsValid AndAlso p1.IsValid Then
            Dim s0 = vp.WorldToClient(p0)
            Dim s1 = vp.WorldToClient(p1)
            Dim dx = s1.X - s0.X
            Dim dy = s1.Y - s0.Y
            Dim len2 = dx * dx + dy * dy
            If depth >= 10 OrElse len2 <= 625.0 Then
                ConsiderScreenSegment(vp, cursor, p0, p1, bestD, best)
                Return
            End If
        ElseIf depth >= 10 Then
            Return
        End If

        ' The midpoint is evaluated once and shared as the end of the left half and the start of
        ' the right half.
        Dim tm = 0.5 * (t0 + t1)
        Dim pm = crv.PointAt(tm)
        SubdivideCurveScreen(crv, vp, cursor, t0, tm, p0, pm, depth + 1, bestD, best)
        SubdivideCurveScreen(crv, vp, cursor, tm, t1, pm, p1, depth + 1, bestD, best)
    End Sub

End Module
