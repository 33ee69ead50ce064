' Cuts a polygon in two along a path between two outline points, walks the vertex ring between two
' indices, closes vertex lists, and offsets closed polygons and open polylines by a distance.
' AreaCut relies on VertizesBetween to collect the outline vertices on each side of the cut and on
' PolygonVertizesCorrection to close each result, and PolyOffset also closes its output with
' PolygonVertizesCorrection. Closed rings are expected to repeat the first vertex as their last
' entry, which is why index arithmetic wraps modulo Count - 1. AreaCut, VertizesBetween and
' PolyOffset trap runtime errors and return Nothing instead.
Option Strict Off
Option Explicit On

Imports System.Math

Namespace OOCKernel
Partial Public Module M_Math


#Region "Area Manipulation"
    ''' <summary>
    ''' Takes a cut inside an area defined by the vertices of the area and returns the resulting new areas
    ''' </summary>
    ''' <param name="tArea">The points defining the area</param>
    ''' <param name="tIPoint1">A point on the vertices on the vertices of the area</param>
    ''' <param name="tIPoint2">Another point on the vertices of the area, the cut goes from iPoint1 to iPoint2 inside the area</param>
    ''' <param name="tInLinePoints">Points describes the area defined between iPoint1 and iPoint2 when walking on the surface of the area in direction iPoint1 > iPoint2</param>
    Private Function AreaCut(ByRef tArea As TORTERIOArray, ByRef tIPoint1 As OOCGeom.OOCGeomBaseXYZR, ByRef tIPoint2 As OOCGeom.OOCGeomBaseXYZR, ByRef tInLinePoints As TORTERIOArray) As TORTERIOArray


        ' The code treats each cut point's TempDbl as the index of the outline segment it lies on,
        ' between vertex TempDbl and TempDbl + 1. Polygon A is built by walking the outline
        ' forward from one cut point to the other, and polygon B by walking backward. Both are
        ' then closed with the interior path. Any runtime error jumps to ErrorHandler and makes
        ' the result Nothing.
        On Error GoTo ErrorHandler
        Dim curAreaCut_1 As TORTERIOArray = Nothing
        Dim newPoly_A, newPoly_B, verticesBetween_Op1, GeomBack As TORTERIOArray
        Dim newXYZ As OOCGeom.OOCGeomBaseXYZR
        Dim iPoint1 As OOCGeom.OOCGeomBaseXYZR = tIPoint1
        Dim iPoint2 As OOCGeom.OOCGeomBaseXYZR = tIPoint2
        Dim direction As Boolean

        newPoly_A = New TORTERIOArray
        newPoly_B = New TORTERIOArray

        'select the direction wanted, get the vertex number and check for outstanding coords.
        If iPoint1.TempDbl < iPoint2.TempDbl Then
            ' Polygon A for i1 < i2 is iPoint1, then outline vertices i1 + 1 through i2 from a
            ' forward walk, then iPoint2. Example: cuts on segments 1 and 3 give iPoint1, vertices
            ' 2 and 3, iPoint2. The walk also sets TempStr to X on those vertices.
            If newPoly_A.Count = 0 Then newPoly_A.Add(iPoint1)

            verticesBetween_Op1 = VertizesBetween(tArea, iPoint1.TempDbl, iPoint2.TempDbl + 1, iPoint1.TempDbl + 1, True, True, False)
            If Not verticesBetween_Op1 Is Nothing Then
                For Each newXYZ In verticesBetween_Op1
                    newPoly_A.Add(newXYZ)
                Next
            End If
            If newPoly_A.Count > 1 Then
                ' Drops the leading cut point when it coincides with the first outline vertex, so
                ' a cut lying exactly on a vertex does not produce a zero-length edge.
                If CmpPoint(newPoly_A(0), newPoly_A(1)) Then
                    newPoly_A.Remove(newPoly_A(0))
                End If
            End If
            ' Appends the closing cut point only if it is not already the last or first entry,
            ' which happens when iPoint2 sits on vertex i2.
            If Not CmpPoint(newPoly_A(newPoly_A.Count - 1), iPoint2) Then
                If Not CmpPoint(newPoly_A(0), iPoint2) Then newPoly_A.Add(iPoint2)
            End If

        End If

        If iPoint1.TempDbl > iPoint2.TempDbl Then
            ' Mirror of the branch above with the roles swapped: A starts at iPoint2, takes
            ' vertices i2 + 1 through i1 and ends at iPoint1, so A always runs forward from the
            ' lower-indexed cut point.
            If newPoly_A.Count = 0 Then newPoly_A.Add(iPoint2)

            verticesBetween_Op1 = VertizesBetween(tArea, iPoint2.TempDbl, iPoint1.TempDbl + 1, iPoint2.TempDbl + 1, True, True, False)
            If Not verticesBetween_Op1 Is Nothing Then
                For Each newXYZ In verticesBetween_Op1
                    newPoly_A.Add(newXYZ)
                Next
            End If

            If newPoly_A.Count > 1 Then
                If CmpPoint(newPoly_A(0), newPoly_A(1)) Then
                    newPoly_A.Remove(newPoly_A(0))
                End If
            End If

            If Not CmpPoint(newPoly_A(newPoly_A.Count - 1), iPoint1) Then
                If Not CmpPoint(newPoly_A(0), iPoint1) Then newPoly_A.Add(iPoint1)
            End If

        End If

        If iPoint1.TempDbl = iPoint2.TempDbl Then
            ' Both cut points lie on the same segment i. direction is True when iPoint1 is nearer
            ' to vertex i than iPoint2 is.
            direction = (GetDist2d(iPoint1, tArea(CInt(iPoint1.TempDbl))) < GetDist2d(iPoint2, tArea(CInt(iPoint2.TempDbl))))
            If newPoly_A.Count = 0 Then newPoly_A.Add(iPoint1)

            ' From iPoint1, polygon A first steps to the segment end on iPoint1's side: vertex i
            ' when direction is True, vertex i + 1 otherwise. A then goes around the outline away
            ' from the piece between the two cut points.
            If direction Then
                newPoly_A.Add(tArea(CInt(iPoint1.TempDbl)))
            Else
                newPoly_A.Add(tArea(CInt(iPoint2.TempDbl) + 1))
            End If

            ' A forward walk from i to i + 1 has no vertices in between and returns Nothing. The
            ' retry on the next line passes a Dir below the start, which takes the backward branch
            ' and yields every vertex except i and i + 1. Example: 6 entries and i = 1 give
            ' vertices 0, 4, 3.
            verticesBetween_Op1 = VertizesBetween(tArea, iPoint1.TempDbl, iPoint2.TempDbl + 1, iPoint1.TempDbl + 1, False, True, False)
            If iPoint1.TempDbl = iPoint2.TempDbl AndAlso verticesBetween_Op1 Is Nothing Then verticesBetween_Op1 = VertizesBetween(tArea, iPoint1.TempDbl, iPoint2.TempDbl + 1, iPoint1.TempDbl - 1, False, True, False)
            If newPoly_B.Count > 0 Then
                If CmpPoint(verticesBetween_Op1(verticesBetween_Op1.Count - 1), newPoly_B(newPoly_B.Count - 1)) Then verticesBetween_Op1.Reverse()
            End If

            If Not verticesBetween_Op1 Is Nothing Then

                ' That walk runs downward from vertex i - 1. When direction is False, A stepped to
                ' vertex i + 1 instead, so the list is reversed to continue from i + 2 up to i -
                ' 1.
                If direction = False Then verticesBetween_Op1.Reverse()
                For Each newXYZ In verticesBetween_Op1
                    newPoly_A.Add(newXYZ)
                Next

            End If

            ' Adds the other segment end before iPoint2. For direction True, A becomes iPoint1,
            ' vertex i, the remaining outline downward, vertex i + 1, iPoint2.
            If direction Then
                newPoly_A.Add(tArea(CInt(iPoint2.TempDbl) + 1))
            Else
                newPoly_A.Add(tArea(CInt(iPoint1.TempDbl)))
            End If

            If newPoly_A.Count > 1 Then
                If CmpPoint(newPoly_A(0), newPoly_A(1)) Then
                    newPoly_A.Remove(newPoly_A(0))
                End If
            End If

            If Not CmpPoint(newPoly_A(newPoly_A.Count - 1), iPoint2) Then
                If Not CmpPoint(newPoly_A(0), iPoint2) Then newPoly_A.Add(iPoint2)
            End If

        End If

        ' Polygon B takes the remaining vertices by walking backward from vertex i1 to vertex i2 +
        ' 1, wrapping past vertex 0. Example: with 6 entries (5 distinct), cuts on segments 1 and
        ' 3 give vertices 1, 0, 4. When both cuts share a segment, B gets no outline vertices
        ' here. For i1 < i2 a walk starting at vertex i1 is reversed, so B runs from iPoint2
        ' forward to iPoint1.
        If iPoint1.TempDbl < iPoint2.TempDbl Then
            If newPoly_B.Count = 0 Then newPoly_B.Add(iPoint2)

            verticesBetween_Op1 = VertizesBetween(tArea, iPoint1.TempDbl + 1, iPoint2.TempDbl, iPoint1.TempDbl, False, True, False)
            If Not verticesBetween_Op1 Is Nothing Then
                If CmpPoint(verticesBetween_Op1(0), tArea(CInt(iPoint1.TempDbl))) Then verticesBetween_Op1.Reverse()
                For Each newXYZ In verticesBetween_Op1
                    newPoly_B.Add(newXYZ)
                Next
            End If
            If newPoly_B.Count > 1 Then
                If CmpPoint(newPoly_B(0), newPoly_B(1)) Then
                    newPoly_B.Remove(newPoly_B(0))
                End If
            End If


            ' B ends at iPoint1 unless that point is already its last or first entry. For i1 < i2,
            ' A ends at iPoint2 while B ends at iPoint1.
            If Not CmpPoint(newPoly_B(newPoly_B.Count - 1), iPoint1) Then
                If Not CmpPoint(newPoly_B(0), iPoint1) Then newPoly_B.Add(iPoint1)
            End If
        Else
            If iPoint2.TempDbl < iPoint1.TempDbl Then
                ' For i2 < i1 the backward walk goes from i2 down, wrapping past vertex 0, to i1 +
                ' 1. It already continues from iPoint2, so it is reversed only if its last vertex
                ' equals iPoint2. Both A and B then end at iPoint1.
                If newPoly_B.Count = 0 Then newPoly_B.Add(iPoint2)

                verticesBetween_Op1 = VertizesBetween(tArea, iPoint2.TempDbl + 1, iPoint1.TempDbl, iPoint2.TempDbl, False, True, False)
                If Not verticesBetween_Op1 Is Nothing Then
                    If CmpPoint(verticesBetween_Op1(verticesBetween_Op1.Count - 1), newPoly_B(newPoly_B.Count - 1)) Then verticesBetween_Op1.Reverse()
                    For Each newXYZ In verticesBetween_Op1
                        newPoly_B.Add(newXYZ)
                    Next
                End If
                If newPoly_B.Count > 1 Then
                    If CmpPoint(newPoly_B(0), newPoly_B(1)) Then
                        newPoly_B.Remove(newPoly_B(0))
                    End If
                End If


                If Not CmpPoint(newPoly_B(newPoly_B.Count - 1), iPoint1) Then
                    If Not CmpPoint(newPoly_B(0), iPoint1) Then newPoly_B.Add(iPoint1)
                End If
            End If
        End If


        ' The interior path is appended to each polygon without its two end entries (indices 1 to
        ' Count - 2), since those are the cut points already present. PolygonVertizesCorrection
        ' later closes the ring back to its start. The polygons can end at different cut points,
        ' so the path orientation is decided separately for each. Reverse reorders tInLinePoints
        ' itself, so the caller sees the last orientation chosen.
        If Not tInLinePoints Is Nothing Then
            Dim pointBack As OOCGeom.OOCGeomBaseXYZR = IIf(CmpPoint(tInLinePoints(0), tInLinePoints(tInLinePoints.Count - 1)), tInLinePoints(tInLinePoints.Count - 2), tInLinePoints(tInLinePoints.Count - 1))
            ' When both cuts share a segment, B has no outline vertices, so it starts at the first
            ' path point and otherwise consists of the path alone.
            If newPoly_B.Count = 0 Then newPoly_B.Add(tInLinePoints(0))

            ' The path should continue from B's current last point, so it is reversed if its first
            ' point is farther from B's last entry than from B's first. Otherwise a closed path
            ' (first point equal to last) is appended to a closed copy of B, and the path is
            ' reversed when Loop_Find returns True for that trial.
            If GetDist2d(newPoly_B(newPoly_B.Count - 1), tInLinePoints(0)) > GetDist2d(newPoly_B(0), tInLinePoints(0)) Then
                tInLinePoints.Reverse()
            Else
                If newPoly_B.Count > 1 AndAlso tInLinePoints.Count > 1 AndAlso CmpPoint(tInLinePoints(0), tInLinePoints(tInLinePoints.Count - 1)) Then
                    GeomBack = newPoly_B.ClonePAr
                    For A As Integer = 1 To tInLinePoints.Count - 2
                        GeomBack.Add(tInLinePoints(A))
                    Next
                    PolygonVertizesCorrection(GeomBack)
                    If Loop_Find(GeomBack) = True Then
                        tInLinePoints.Reverse()
                    End If
                End If
            End If

            For A As Integer = 1 To tInLinePoints.Count - 2
                newPoly_B.Add(tInLinePoints(A))
            Next

            pointBack = IIf(CmpPoint(tInLinePoints(0), tInLinePoints(tInLinePoints.Count - 1)), tInLinePoints(tInLinePoints.Count - 2), tInLinePoints(tInLinePoints.Count - 1))

            ' Same orientation test for A, starting from whatever orientation the B step left the
            ' path in.
            If GetDist2d(newPoly_A(newPoly_A.Count - 1), tInLinePoints(0)) > GetDist2d(newPoly_A(0), tInLinePoints(0)) Then
                tInLinePoints.Reverse()
            Else
                If newPoly_A.Count > 1 AndAlso tInLinePoints.Count > 1 AndAlso CmpPoint(tInLinePoints(0), tInLinePoints(tInLinePoints.Count - 1)) Then
                    GeomBack = newPoly_A.ClonePAr
                    For A As Integer = 1 To tInLinePoints.Count - 2
                        GeomBack.Add(tInLinePoints(A))
                    Next
                    PolygonVertizesCorrection(GeomBack)
                    If Loop_Find(GeomBack) = True Then
                        tInLinePoints.Reverse()
                    End If
                End If
            End If

            For A As Integer = 1 To tInLinePoints.Count - 2
                newPoly_A.Add(tInLinePoints(A))
            Next

        End If

        ' Both polygons are closed and passed through RemoveSpikesFromPoly. The result holds A at
        ' index 0 and B at index 1, and stays Nothing if either polygon is empty.
        If newPoly_A.Count <> 0 AndAlso newPoly_B.Count <> 0 Then
            curAreaCut_1 = New TORTERIOArray
            PolygonVertizesCorrection(newPoly_A)
            PolygonVertizesCorrection(newPoly_B)
            newPoly_A = RemoveSpikesFromPoly(newPoly_A, True)
            newPoly_B = RemoveSpikesFromPoly(newPoly_B, True)
            curAreaCut_1.Add(newPoly_A)
            curAreaCut_1.Add(newPoly_B)
        End If
ErrorHandler:
        ' A trapped runtime error discards any partial result, so callers receive Nothing, the
        ' same as for an incomplete cut.
        If Err.Number Then
            curAreaCut_1 = Nothing
            Err.Clear()
        End If
        On Error GoTo 0

        Return curAreaCut_1

    End Function

    ''' <summary>
    ''' Takes some Vertices of a defined polygon (Not neccesarily all) and returns an TORTERIOArray of the resulting Vertices in a walk from StartPoint to EndPoint
    ''' </summary>
    ''' <param name="Vertzizes">The vertices of the polygon to take the other AREAS from</param>
    ''' <param name="StartPoint">The starting point of the Area</param>
    ''' <param name="EndPoint">The end point of the area, if Startpoint = Endpoint, the walk goes one Full revolution around the polygon</param>
    ''' <param name="Dir">The direction of the walk to be taken (Behind the startpoint to avoid confusion)</param>
    ''' <param name="MarkEl">Wheather the TempStr property must be set to X on the element</param>
    ''' <param name="closed">if the polygon is closed (meaning 0 = Num Of Elements - 2)</param>
    Public Function VertizesBetween(ByRef Vertzizes As TORTERIOArray, ByVal StartPoint As Integer, ByVal EndPoint As Integer, ByVal Dir As Integer, Optional ByVal MarkEl As Boolean = False, Optional ByVal closed As Boolean = True, Optional ByVal WithIntPnts As Boolean = False) As TORTERIOArray

        ' Walk direction comes only from comparing Dir with StartPoint: Dir >= StartPoint walks
        ' upward, otherwise downward. Downward, Dir is also checked against EndPoint, and the walk
        ' returns nothing when they are equal. Both ends are excluded unless WithIntPnts is True,
        ' which starts the loop one step earlier and ends it one step later. The function returns
        ' Nothing when no vertex lies between the ends, or on error.
        Dim A As Integer
        Dim b As Integer
        Dim IntPts As Integer = 0
        Dim ReturnObject As TORTERIOArray = Nothing
        On Error GoTo ErrorHandler


        If WithIntPnts = True Then IntPts = 1

        ' The last entry of a closed ring duplicates vertex 0, so starting there is treated as
        ' starting at 0. This happens before the direction test.
        If StartPoint = Vertzizes.Count - 1 Then StartPoint = 0
        If Dir >= StartPoint Then
            ' Lifts an end that lies behind the start by one ring length so the loop can count
            ' upward. Example: 6 entries, StartPoint 3 and EndPoint 1 give EndPoint 6 and vertices
            ' 4 and 0 (5 mod 5). An equal start and end returns Nothing on this branch.
            If EndPoint < StartPoint Then EndPoint += Vertzizes.Count - 1
            For A = 1 - IntPts To EndPoint - StartPoint - 1 + IIf(closed, IntPts, IntPts)
                ' Indices wrap modulo Count - 1 for a closed ring, or Count for an open one.
                b = (StartPoint + A) Mod (Vertzizes.Count - IIf(closed, 1, 0))
                If ReturnObject Is Nothing Then ReturnObject = New TORTERIOArray
                ReturnObject.Add(Vertzizes(b))
                ' Only this upward branch records each returned vertex's index in its TempDbl.
                ReturnObject(ReturnObject.Count - 1).TempDbl = b
                If MarkEl Then CType(Vertzizes(b), OOCGeom.OOCGeomBaseXYZR).TempStr = "X"
            Next A
        Else
            ' Lifts StartPoint by one ring length so the downward loop stays above EndPoint.
            ' Example: 6 entries, StartPoint 1 and EndPoint 3 give StartPoint 6 and vertices 0 and
            ' 4. With closed True, an equal start and end is lifted too, yielding every vertex
            ' except EndPoint.
            If EndPoint > StartPoint Then
                StartPoint = StartPoint + (Vertzizes.Count - 1)
            End If
            If closed AndAlso EndPoint = StartPoint Then StartPoint += (Vertzizes.Count - 1)
            If StartPoint - EndPoint > 0 Then
                If Not EndPoint = Dir Then
                    For A = 1 - IntPts To StartPoint - EndPoint - 1 + IIf(closed, IntPts, IntPts)
                        ' The downward walk wraps modulo Count - 1 whatever closed is.
                        b = (StartPoint - A) Mod (Vertzizes.Count - 1)
                        If ReturnObject Is Nothing Then ReturnObject = New TORTERIOArray
                        ReturnObject.Add(Vertzizes(b))
                        If MarkEl Then CType(Vertzizes(b), OOCGeom.OOCGeomBaseXYZR).TempStr = "X"
                    Next A
                End If
            End If
        End If


ErrorHandler:
        If Err.Number Then
            ReturnObject = Nothing
            Err.Clear()
        End If
        On Error GoTo 0

        Return ReturnObject
    End Function

#End Region
    ''' <summary>
    ''' Closes a vertex ring by appending a new point at the first vertex's X, Y and Z when the
    ''' first and last entries are more than MABaseApp.GeomTolerance apart in 2D. Lists with fewer
    ''' than two entries, or lists already closed, are left unchanged. The shown callers use it only
    ''' for its effect on the list.
    ''' </summary>
    Function PolygonVertizesCorrection(ByRef tVertizes As TORTERIOArray) As Integer
        If tVertizes.Count > 1 Then
            If GetDist2d(tVertizes(0), tVertizes(tVertizes.Count - 1)) > MABaseApp.GeomTolerance Then
                tVertizes.Add(New OOCGeom.OOCGeomBaseXYZR(CType(tVertizes(0), OOCGeom.OOCGeomBaseXYZR).X, CType(tVertizes(0), OOCGeom.OOCGeomBaseXYZR).Y, CType(tVertizes(0), OOCGeom.OOCGeomBaseXYZR).Z))
            End If
        End If
    End Function
    ''' <summary>
    ''' Same closing rule for a generic List of points.
    ''' </summary>
    Function PolygonVertizesCorrection(ByRef tVertizes As List(Of OOCGeom.OOCGeomBaseXYZR)) As Integer
        If tVertizes.Count > 1 Then
            If GetDist2d(tVertizes(0), tVertizes(tVertizes.Count - 1)) > MABaseApp.GeomTolerance Then
                tVertizes.Add(New OOCGeom.OOCGeomBaseXYZR(tVertizes(0).X, tVertizes(0).Y, tVertizes(0).Z))
            End If
        End If
    End Function

    ''' <summary>
    ''' Offsets a closed ring whose last entry repeats the first, so vertex 0's predecessor is entry
    ''' Count - 2. Each corner is moved along its bisector via AngleSymetrale by Dist. The candidate
    ''' is kept when PointInArea returns orientation (0 for non-negative Dist, 1 for negative);
    ''' otherwise the -Dist candidate is taken. A second pass pulls back points that ended up nearer
    ''' an edge than the offset distance. The function returns Nothing when no point survives, or on
    ''' error.
    ''' </summary>
    Public Function PolyOffset(ByVal Vertizes As TORTERIOArray, ByVal Dist As Double, Optional ByVal Tolerance As Double = 0.0001) As TORTERIOArray
        Dim orientation As Integer
        Dim newPoly_A As TORTERIOArray = New TORTERIOArray
        Dim A As Integer
        Dim PointFrom As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim pointThru As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim an1 As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim an3 As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim an2 As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim p1 As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim newpoly As TORTERIOArray

        newpoly = Nothing

        On Error GoTo ErrorHandler
        If Dist < 0 Then
            orientation = 1
        End If
        ' The corner at vertex 0 falls back to -Dist without a second PointInArea check, so this
        ' point is added first in either case.
        p1 = AngleSymetrale(Vertizes(0), Vertizes(Vertizes.Count - 2), Vertizes(1), Dist, True)
        If PointInArea(p1, Vertizes, Nothing) = orientation Then

            newPoly_A.Add(p1)
        Else
            p1 = AngleSymetrale(Vertizes(0), Vertizes(Vertizes.Count - 2), Vertizes(1), -Dist, True)
            newPoly_A.Add(p1)
        End If
        For A = 1 To Vertizes.Count - 2

            ' Consecutive repeated vertices are skipped, and PointFrom and pointThru keep the last
            ' corner that was processed.
            If Not CmpPoint(CType(Vertizes(A), OOCGeom.OOCGeomBaseXYZR), CType(Vertizes(A + 1), OOCGeom.OOCGeomBaseXYZR)) Then
                p1 = AngleSymetrale(Vertizes(A), Vertizes(A - 1), Vertizes(A + 1), Dist, True)
                If PointInArea(p1, Vertizes, Nothing) <> orientation Then
                    p1 = AngleSymetrale(Vertizes(A), Vertizes(A - 1), Vertizes(A + 1), -Dist, True)
                End If
                ' From the second processed corner on (vertex 0 is never recorded as PointFrom),
                ' tests whether the previous vertex-to-offset connector crosses the current one.
                ' If it does, both offset points are replaced by one: the crossing of the lines
                ' through each offset point perpendicular to its own connector, built from
                ' GeomTolerance-long stubs. The previous output point is then removed.
                If Not PointFrom Is Nothing AndAlso Not pointThru Is Nothing Then
                    an3 = Nothing
                    an3 = IntersectionVector(PointFrom, pointThru, Vertizes(A), p1, False, False, True)
                    If Not an3 Is Nothing Then
                        an1 = Polarpoint(pointThru, AngleFromXAxis(PointFrom, pointThru) + PI / 2, MABaseApp.GeomTolerance)
                        an2 = Polarpoint(p1, AngleFromXAxis(Vertizes(A), p1) + PI / 2, MABaseApp.GeomTolerance)
                        p1 = IntersectionVector(pointThru, an1, p1, an2, True, False, True)
                        newPoly_A.RemoveAt(newPoly_A.Count - 1)
                    End If
                End If
                ' A fresh or merged point is added only if PointInArea still returns orientation.
                ' The connector is recorded either way.
                If Not p1 Is Nothing AndAlso PointInArea(p1, Vertizes, Nothing) = orientation Then
                    newPoly_A.Add(p1)
                End If
                PointFrom = Vertizes(A)
                pointThru = p1
            Else

            End If

        Next
        ' Second pass: each offset point is tested against each edge. A point whose NormalDist to
        ' an edge is non-negative but below |Dist| - Tolerance (for Dist 2, below 1.9999) is moved
        ' along the line from the preceding offset point. It goes to where that line meets one of
        ' the two lines parallel to the edge at distance Dist, whichever crossing is nearer the
        ' preceding point.
        If newPoly_A.Count > 0 Then
            For A = 0 To newPoly_A.Count - 1
                For B As Integer = 0 To Vertizes.Count - 2
                    ' The For bounds are fixed when each loop starts, while RemoveAt below can
                    ' shorten the list, so this guard skips indices past the new end.
                    If A < newPoly_A.Count Then
                        Dim pa1 As OOCGeom.OOCGeomBaseXYZR = Vertizes(B)
                        Dim pa2 As OOCGeom.OOCGeomBaseXYZR = Vertizes(B + 1)
                        Dim pp3 As OOCGeom.OOCGeomBaseXYZR
                        Dim pp As OOCGeom.OOCGeomBaseXYZR = newPoly_A(A)
                        Dim inter_p As OOCGeom.OOCGeomBaseXYZR = Nothing
                        Dim d As Double = NormalDist(pa1, pa2, pp, inter_p, False)
                        If d >= 0 AndAlso d < Abs(Abs(Dist) - Tolerance) Then
                            ' Point 0's predecessor is the last offset point, since the ring is
                            ' not closed yet.
                            If A = 0 Then
                                pp3 = newPoly_A(newPoly_A.Count - 1)
                            Else
                                pp3 = newPoly_A(A - 1)
                            End If

                            Dim pt1 As OOCGeom.OOCGeomBaseXYZR = Polarpoint(pa1, AngleFromXAxis(pa1, pa2) + PI / 2, Dist)
                            Dim pt3 As OOCGeom.OOCGeomBaseXYZR = Polarpoint(pa2, AngleFromXAxis(pa1, pa2) + PI / 2, Dist)

                            Dim pt0 As OOCGeom.OOCGeomBaseXYZR = Polarpoint(pa1, AngleFromXAxis(pa1, pa2) - PI / 2, Dist)
                            Dim pt2 As OOCGeom.OOCGeomBaseXYZR = Polarpoint(pa2, AngleFromXAxis(pa1, pa2) - PI / 2, Dist)

                            Dim i1 As OOCGeom.OOCGeomBaseXYZR = Intersection2(pt1, pt3, pp3, pp, True)
                            Dim i2 As OOCGeom.OOCGeomBaseXYZR = Intersection2(pt0, pt2, pp3, pp, True)
                            If GetDist2d(pp3, i1) < GetDist2d(pp3, i2) Then
                                newPoly_A(A) = i1
                            Else
                                newPoly_A(A) = i2
                            End If
                            If A > 0 Then
                                ' A moved point that now lies within Tolerance of its predecessor
                                ' is dropped.
                                If GetDist2d(newPoly_A(A), newPoly_A(A - 1)) < Tolerance Then
                                    newPoly_A.RemoveAt(A)
                                End If
                            End If
                        End If

                    End If
                Next B

            Next A
            newpoly = New TORTERIOArray
            ' Closes the ring. newpoly then refers to newPoly_A itself, not to the empty array
            ' created just above.
            PolygonVertizesCorrection(newPoly_A)
            newpoly = newPoly_A
        End If

ErrorHandler:
        If Err.Number Then
            newpoly = Nothing
            Err.Clear()
        End If
        On Error GoTo 0

        Return newpoly
    End Function

    ''' <summary>
    ''' Offsets an open polyline. Unlike PolyOffset it has no error trap, so fewer than two vertices
    ''' raise an exception to the caller. Both end points are offset by |Dist| perpendicular to the
    ''' first and last segments, rotated -PI/2 from the segment direction for non-negative Dist and
    ''' +PI/2 for negative Dist. Each interior vertex uses the bisector at Dist, switching to -Dist
    ''' when GetPointPosition of the candidate against the incoming segment does not equal
    ''' orientation.
    ''' </summary>
    Function LineOffset(Vertizes As TORTERIOArray, Dist As Double) As TORTERIOArray

        Dim NewVertice As OOCGeom.OOCGeomBaseXYZR
        Dim newPoly_A As New TORTERIOArray
        Dim lastpoint As OOCGeom.OOCGeomBaseXYZR
        Dim orientation As Integer = 0
        Dim newPoly As TORTERIOArray = Nothing

        Dim th1 As Double
        Dim an1 As Double

        If Dist < 0 Then orientation = 1

        th1 = AngleFromXAxis(Vertizes(0), Vertizes(1))

        If orientation = 0 Then
            an1 = -PI / 2
            newPoly_A.Add(Polarpoint(Vertizes(0), th1 + an1, Math.Abs(Dist)))
            th1 = AngleFromXAxis(Vertizes(Vertizes.Count - 2), Vertizes(Vertizes.Count - 1))
            lastpoint = Polarpoint(Vertizes(Vertizes.Count - 1), th1 + an1, Math.Abs(Dist))
        Else
            an1 = PI / 2
            newPoly_A.Add(Polarpoint(Vertizes(0), th1 + an1, Math.Abs(Dist)))
            th1 = AngleFromXAxis(Vertizes(Vertizes.Count - 2), Vertizes(Vertizes.Count - 1))
            lastpoint = Polarpoint(Vertizes(Vertizes.Count - 1), th1 + an1, Math.Abs(Dist))
        End If

        For A As Integer = 1 To Vertizes.Count - 2
            NewVertice = AngleSymetrale(Vertizes(A), Vertizes(A - 1), Vertizes(A + 1), Dist, True)
            If GetPointPosition(Vertizes(A - 1), Vertizes(A), NewVertice) <> orientation Then
                NewVertice = AngleSymetrale(Vertizes(A), Vertizes(A - 1), Vertizes(A + 1), -Dist, True)
            End If
            newPoly_A.Add(NewVertice)
        Next
        newPoly_A.Add(lastpoint)
        ' newPoly_A holds at least the two end points here, so the result is never Nothing.
        If newPoly_A.Count > 0 Then
            newPoly = New TORTERIOArray
            newPoly = newPoly_A
        End If
        Return newPoly
    End Function
End Module
End Namespace
