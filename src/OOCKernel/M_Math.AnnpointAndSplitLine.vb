' Finds a representative interior point of a polygon that may have holes. It lays 101 vertical and
' 101 horizontal scan lines across the polygon's extents and clips them to the polygon and the
' holes. It then rates the midpoints of the remaining pieces by their distance to the nearest
' boundary, and breaks near-ties with a radial centring test. The file also holds the
' line-splitting and nearest-intersection helpers those steps rely on. Theme-level searches report
' duplicate polygon pairs, using a TempStr marker, and overlapping polygons, found by probing an
' interior point from GetPointInPoly.
#Region "Imports"

Imports System.Math

Imports TORTERIO.OOC.OOCKernel.OOCGeom

#End Region

Namespace OOCKernel
Partial Public Module M_Math



    ''' <summary>
    ''' Marker written into TempStr by SearchDoublePolys so a polygon already placed in a pair is
    ''' not used to start another search.
    ''' </summary>
    Private Const tWasDbl As String = "DBL"

    ''' <summary>
    ''' Childs are read as OOCGeomPoly holes. Returns Nothing when no candidate survives the filters
    ''' or when no finalist scores above zero in GetPntBewertung3.
    ''' </summary>
    Public Function GetPolyAnnpoint(tPoly As TORTERIOArray, Optional Childs As TORTERIOArray = Nothing) As OOCGeom.OOCGeomBaseXYZR
        If Childs Is Nothing Then Childs = New TORTERIOArray

        Dim tLine As New TORTERIOArray
        Dim Dist As Double
        Dim Ang As Double
        ' The code uses (tExtents(0), tExtents(1)) and (tExtents(2), tExtents(3)) as opposite
        ' corners of the extents.
        Dim tExtents As Double() = GetAreaExtents(tPoly)

        ' Baseline runs along the lower extents edge, and Dist is the extents height, so each scan
        ' line built from it spans the full height.
        tLine.Add(New OOCGeomBaseXYZR(tExtents(0), tExtents(1), 0))
        tLine.Add(New OOCGeomBaseXYZR(tExtents(2), tExtents(1), 0))

        Dist = tExtents(3) - tExtents(1)
        Ang = 0

        Dim dX As Double
        ' Dividing by 100 with ti running 0..100 gives 101 lines that include both extents edges;
        ' for a width of 50, lines fall at x0, x0+0.5, …, x0+50.
        dX = GetDist2d(tLine(0), tLine(1))
        dX = dX / 100


        Dim ti As Integer

        Dim tPP As OOCGeomBaseXYZR
        Dim tStart As OOCGeomBaseXYZR
        Dim tEnd As OOCGeomBaseXYZR
        Dim lines As New TORTERIOArray
        Dim tNewLine As TORTERIOArray
        Dim tres As TORTERIOArray

        For ti = 0 To 100

            ' With Ang = 0 the start points step along X. tEnd swaps Sin and Cos, so it adds
            ' Dist*Sin(0) = 0 to X and Dist to Y, which makes each line vertical.
            tPP = New OOCGeomBaseXYZR(tLine(0).X + (dX * ti) * Cos(Ang), tLine(0).Y + (dX * ti) * Sin(Ang), 0)

            tStart = New OOCGeomBaseXYZR(tPP.X, tPP.Y, 0)
            tEnd = New OOCGeomBaseXYZR(tStart.X + (Dist * Sin(Ang)), tStart.Y + (Dist * Cos(Ang)), 0)

            tNewLine = New TORTERIOArray
            tNewLine.Add(tStart)
            tNewLine.Add(tEnd)

            lines.Add(tNewLine)


        Next

        tLine = New TORTERIOArray()
        tLine.Add(New OOCGeomBaseXYZR(tExtents(0), tExtents(1), 0))
        tLine.Add(New OOCGeomBaseXYZR(tExtents(0), tExtents(3), 0))

        Dist = tExtents(2) - tExtents(0)
        ' With Ang = PI/2 the start points step along Y and tEnd adds the width to X, which gives
        ' horizontal lines. Cos(PI/2) is not exactly zero in floating point, so the Y offsets
        ' differ from zero only by rounding noise.
        Ang = PI / 2

        dX = GetDist2d(tLine(0), tLine(1))
        dX = dX / 100

        For ti = 0 To 100

            tPP = New OOCGeomBaseXYZR(tLine(0).X + (dX * ti) * Cos(Ang), tLine(0).Y + (dX * ti) * Sin(Ang), 0)

            tStart = New OOCGeomBaseXYZR(tPP.X, tPP.Y, 0)
            tEnd = New OOCGeomBaseXYZR(tStart.X + (Dist * Sin(Ang)), tStart.Y + (Dist * Cos(Ang)), 0)

            tNewLine = New TORTERIOArray
            tNewLine.Add(tStart)
            tNewLine.Add(tEnd)

            lines.Add(tNewLine)

        Next

        Dim tAllLines As New TORTERIOArray

        ' Each scan line is cut at every crossing with the outer ring, and only pieces that
        ' IsInOnArea accepts as inside or on the polygon are kept.
        For Each tLP As TORTERIOArray In lines
            tres = SplitLine(tLP, tPoly)
            If tres IsNot Nothing AndAlso tres.Count > 0 Then
                For Each tline2 As TORTERIOArray In tres
                    If IsInOnArea(tPoly, tline2, Nothing) Then tAllLines.Add(tline2)
                Next
            End If
        Next


        Dim tSubAr As TORTERIOArray
        Dim nlines As New TORTERIOArray
        ' Surviving pieces are cut again at every hole edge so that no piece straddles a hole
        ' boundary.
        For Each tPartLine As TORTERIOArray In tAllLines
            tSubAr = SplitLineMulti(tPartLine, Childs)

            For Each tnLine As TORTERIOArray In tSubAr
                nlines.Add(tnLine)
            Next
        Next

        tSubAr = New TORTERIOArray

        ' A piece whose midpoint lies in any hole (PointInArea nonzero) lies inside that hole,
        ' because it was already cut at hole edges, so it is dropped.
        For Each tTestLine As TORTERIOArray In nlines
            Dim st As OOCGeomBaseXYZR = tTestLine(0)
            Dim en As OOCGeomBaseXYZR = tTestLine(1)

            Dim tMidPoint As OOCGeomBaseXYZR = GetMidPoint(st, en)

            Dim ChildMacht As Boolean = False

            For Each tChild As OOCGeomPoly In Childs

                If PointInArea(tMidPoint, tChild.Vertizes, Nothing) <> 0 Then
                    ChildMacht = True
                    Exit For
                End If

            Next


            If ChildMacht = False Then tSubAr.Add(tTestLine)


        Next

        nlines = tSubAr

        Dim tRetPoint As OOCGeomBaseXYZR = Nothing
        Dim tMidPoint2 As OOCGeomBaseXYZR
        Dim nVal As Double = 0

        Dim CheckPnts As New TORTERIOArray

        ' Candidates are kept while within 10% of the running best rating. For ratings 2, 5 and
        ' 4.6, all three are kept: 2 > 0, 5 > 1.8, 4.6 > 4.5. An early low value can therefore
        ' stay in the list, and the filter is applied again below.
        For Each tEvalLine As TORTERIOArray In nlines

            Dim st As OOCGeomBaseXYZR = tEvalLine(0)
            Dim en As OOCGeomBaseXYZR = tEvalLine(1)

            tMidPoint2 = GetMidPoint(st, en)


            Dim V2 As Double = GetPntBewertung(tMidPoint2, tPoly, Childs)

            If V2 > nVal - (nVal * 0.1) Then
                If V2 > nVal Then nVal = V2

                Dim tt As OOCGeomBaseXYZR = tMidPoint2.Clone
                tt.TempDbl = V2
                CheckPnts.Add(tt)
            End If
        Next

        ' Exactly one candidate is returned directly. With zero candidates the loop below does not
        ' run and Nothing is returned.
        If CheckPnts.Count = 1 Then
            tRetPoint = CheckPnts(0)
        Else
            Dim BestRating As Double = 0
            Dim V2 As Double
            For Each tCP As OOCGeomBaseXYZR In CheckPnts
                ' Re-filters against the final maximum, then picks the finalist with the most
                ' centred directions out of 40. The strict > keeps the first finalist on ties.
                If tCP.TempDbl > nVal - (nVal * 0.1) Then
                    MABaseApp.EventStarter_DebugDrawPoints(tCP, 6)
                    V2 = GetPntBewertung3(tCP, tPoly, 40)
                    If V2 > BestRating Then
                        tRetPoint = tCP
                        BestRating = V2
                    End If
                End If
            Next
        End If

        Return tRetPoint
    End Function

    ''' <summary>
    ''' Counts the directions in which tPnt sits near the middle of the chord through it. The chord
    ''' is cut from the outer ring only, because holes are not passed in. The radius is the extents
    ''' diagonal, so every ray reaches past the polygon.
    ''' </summary>
    Private Function GetPntBewertung3(tPnt As OOCGeomBaseXYZR, tVerts As TORTERIOArray, tAngCount As Integer) As Integer

        Dim nSectR As Integer = 0

        Dim tExtents As Double() = GetAreaExtents(tVerts)


        Dim tRadius As Double = GetDist2d(New OOCGeomBaseXYZR(tExtents(0), tExtents(1), 0), New OOCGeomBaseXYZR(tExtents(2), tExtents(3), 0))

        ' The count is rounded up to even so that tAngCount / 2 is a whole number of steps. For
        ' 40, j runs 0..20, giving 21 paired directions.
        If (tAngCount Mod 2) <> 0 Then tAngCount = tAngCount + 1
        Dim param As Double = PI2 / tAngCount

        Dim RP As New OOCGeomBaseXYZR(tPnt.X + tRadius, tPnt.Y, tPnt.Z)
        Dim LP As New OOCGeomBaseXYZR(tPnt.X - tRadius, tPnt.Y, tPnt.Z)

        Dim tRes As TORTERIOArray
        Dim tRes2 As TORTERIOArray
        Dim RPP As OOCGeomBaseXYZR
        Dim LPP As OOCGeomBaseXYZR

        For j As Integer = 0 To tAngCount / 2
            ' RP and LP point in opposite directions, so each rotation step produces two opposite
            ' rays from tPnt.
            RPP = RotateVector(tPnt.Clone, RP.Clone, j * param)
            LPP = RotateVector(tPnt.Clone, LP.Clone, j * param)

            tRes = New TORTERIOArray
            tRes.Add(tPnt.Clone)
            tRes.Add(RPP)
            tRes2 = New TORTERIOArray
            tRes2.Add(tPnt.Clone)
            tRes2.Add(LPP)

            ' IntersectionWithArea returns the boundary hit nearest tPnt on each ray. If either
            ' side has no hit, the direction is not counted.
            RPP = IntersectionWithArea(tRes, tVerts)
            LPP = IntersectionWithArea(tRes2, tVerts)

            If LPP IsNot Nothing AndAlso RPP IsNot Nothing Then
                Dim akRadius As Double = GetDist2d(LPP, RPP)
                Dim akDist1 As Double = GetDist2d(tPnt, LPP)

                ' The point counts as centred when its distance to the left hit is 46–54% of the
                ' chord. For a chord of 10, a distance of 5 counts and a distance of 4 does not.
                If akDist1 > (akRadius * 0.46) AndAlso akDist1 < (akRadius * 0.54) Then nSectR += 1

            End If

        Next


        Return nSectR

    End Function

    ''' <summary>
    ''' Returns the smallest distance from tPnt to the outer ring or to any child ring, with
    ''' children checked one level deep because they are passed Nothing. An empty or single-vertex
    ''' ring leaves Double.MaxValue.
    ''' </summary>
    Private Function GetPntBewertung(tPnt As OOCGeomBaseXYZR, tVerts As TORTERIOArray, tchilds As TORTERIOArray) As Double
        Dim DistValHelp As Double = Double.MaxValue

        For i As Integer = 0 To tVerts.Count - 2
            ' The distance to the segment's start vertex is the fallback. The perpendicular
            ' distance replaces it only when the foot point lies on the segment and is shorter.
            Dim Dist1 As Double = GetDist2d(tPnt, tVerts(i))
            Dim Rotpnt As New OOCGeomBaseXYZR(0, 0, 0)
            Dim Dist2 As Double = NormalDist(tVerts(i), tVerts(i + 1), tPnt, Rotpnt, False)
            If Rotpnt IsNot Nothing Then
                If PointOnLine(tVerts(i), tVerts(i + 1), Rotpnt) Then
                    If Dist2 < Dist1 Then Dist1 = Dist2
                End If
            End If
            If Dist1 < DistValHelp Then DistValHelp = Dist1
        Next

        Dim nReturn As Double = DistValHelp

        Dim nReturnHelp As Double

        If tchilds IsNot Nothing AndAlso tchilds.Count > 0 Then
            For Each tChild As OOCGeomPoly In tchilds
                nReturnHelp = GetPntBewertung(tPnt, tChild.Vertizes, Nothing)
                If nReturnHelp < nReturn Then
                    nReturn = nReturnHelp
                End If
            Next
        End If

        Return nReturn

    End Function

    ''' <summary>
    ''' Works in two passes: the first builds averages and the second measures deviations from them.
    ''' DistVal receives the mean absolute deviation of perpendicular distances, counting only
    ''' segments whose foot lies on them. The return value scores midpoint distances of edges whose
    ''' start vertex is visible from tPnt.
    ''' </summary>
    Private Function GetMinDist(tPnt As OOCGeomBaseXYZR, tVerts As TORTERIOArray, ByRef DistVal As Double) As Double

        Dim orgval As Double = 0
        Dim Dist2 As Double
        Dim NearPnt As OOCGeomBaseXYZR = Nothing
        Dim nCnt As Integer = 0
        Dim nCntInner As Integer = 0
        DistVal = 0

        Dim testline As TORTERIOArray

        Dim maxval As Double = 0
        Dim maxvalInner As Double = 0

        For i As Integer = 0 To tVerts.Count - 2
            Dist2 = NormalDist(tVerts(i), tVerts(i + 1), tPnt, NearPnt, False)
            If NearPnt IsNot Nothing Then
                If PointOnLine(tVerts(i), tVerts(i + 1), NearPnt) Then
                    If Dist2 > 0 Then
                        nCnt += 1
                        maxval = maxval + Dist2
                    End If
                End If
            End If
            testline = New TORTERIOArray
            testline.Add(tPnt.Clone)
            testline.Add(tVerts(i))

            ' SplitLine returns one piece when the segment from tPnt to the vertex crosses no
            ' edge, so Count < 2 means the vertex is visible.
            If SplitLine(testline, tVerts, False).Count < 2 Then
                Dist2 = GetDist2d(tPnt, GetMidPoint(tVerts(i), tVerts(i + 1)))
                maxvalInner = maxvalInner + Dist2
                nCntInner += 1
            End If
        Next

        ' If no segment qualifies, a count stays zero and Double division yields NaN or infinity
        ' rather than an exception.
        maxval = maxval / nCnt
        maxvalInner = maxvalInner / nCntInner
        nCnt = 0
        nCntInner = 0

        For i As Integer = 0 To tVerts.Count - 2
            Dist2 = NormalDist(tVerts(i), tVerts(i + 1), tPnt, NearPnt, False)
            If NearPnt IsNot Nothing Then
                If PointOnLine(tVerts(i), tVerts(i + 1), NearPnt) Then
                    If Dist2 > 0 Then

                        nCnt += 1
                        Dist2 = Dist2 - maxval 'distance to average distance of all values in exterior ring
                        If Dist2 < 0 Then
                            DistVal = DistVal - Dist2
                        Else
                            DistVal = DistVal + Dist2
                        End If

                    End If
                End If
            End If
            testline = New TORTERIOArray
            testline.Add(tPnt.Clone)
            testline.Add(tVerts(i))

            If SplitLine(testline, tVerts, False).Count < 2 Then
                Dist2 = GetDist2d(tPnt, GetMidPoint(tVerts(i), tVerts(i + 1)))
                Dist2 -= maxvalInner

                ' Below-average distances subtract their square and above-average ones add their
                ' square root, so near edges weigh more heavily than far ones.
                If Dist2 < 0 Then
                    orgval = orgval - (Dist2 * Dist2)
                Else
                    orgval = orgval + (Sqrt(Dist2))
                End If
                nCntInner += 1
            End If


        Next
        orgval = orgval / nCntInner
        DistVal = DistVal / nCnt
        DistVal = Abs(DistVal)


        Return Abs(orgval)

    End Function
    ''' <summary>
    ''' splits a line with many split lines
    ''' </summary>
    ''' <param name="tLine"></param>
    ''' <param name="tSplitLines"></param>
    ''' <returns></returns>
    Public Function SplitLineMulti(tLine As TORTERIOArray, tSplitLines As TORTERIOArray) As TORTERIOArray
        ' Each hole polygon in turn splits every current piece. Split pieces are removed from
        ' treta, their parts are added, and the list is passed through KillDoubleAreasVert. If
        ' nothing splits, the result is a list holding only the original line.
        Dim tRetAreas As TORTERIOArray
        Dim TestLines As New TORTERIOArray
        TestLines.Add(tLine)
        Dim tlines As TORTERIOArray
        Dim treta As New TORTERIOArray
        treta.Add(tLine)

        tRetAreas = New TORTERIOArray

        For Each tLin As OOCGeomPoly In tSplitLines
            For Each tInner As TORTERIOArray In TestLines
                tlines = SplitLine(tInner, tLin.Vertizes)
                If tlines IsNot Nothing AndAlso tlines.Count > 1 Then
                    treta.Remove(tInner)
                    For Each tpoly As TORTERIOArray In tlines

                        treta.Add(tpoly)
                    Next
                    Dim t As TORTERIOArray = Nothing
                    treta = KillDoubleAreasVert(treta, t, Nothing)

                End If
            Next
            ' TestLines is rebuilt from treta after each polygon so the next polygon splits the
            ' newest pieces. This also keeps the enumerated list separate from the one being
            ' modified.
            TestLines = New TORTERIOArray
            TORTERIOArray.ArrayAdd(TestLines, treta)
        Next

        tRetAreas = treta
        Return tRetAreas
    End Function

    ''' <summary>
    ''' Returns the crossing with Area's edges nearest to tLine(0), or Nothing. Crossings at the
    ''' line's own endpoints are ignored, so a ray is not reported as hitting its own start point.
    ''' </summary>
    Public Function IntersectionWithArea(tLine As TORTERIOArray, Area As TORTERIOArray) As OOCGeomBaseXYZR
        Dim tIntersection As OOCGeomBaseXYZR
        Dim retPnt As OOCGeomBaseXYZR = Nothing
        Dim minDist As Double = Double.MaxValue

        Dim nDist As Double
        For i As Integer = 0 To Area.Count - 2
            tIntersection = IntersectionVector(tLine(0), tLine(1), Area(i), Area(i + 1), False, False, False)
            If tIntersection IsNot Nothing AndAlso PointOnPolyVertize(tLine, tIntersection) = False Then
                If PointOnLine(tLine(0), tLine(1), tIntersection) Then
                    nDist = GetDist2d(tLine(0), tIntersection)
                    If nDist < minDist Then
                        minDist = nDist
                        retPnt = tIntersection
                    End If
                End If
            End If
        Next
        Return retPnt

    End Function

    ''' <summary>
    ''' Splits tLine at the first interior crossing with tSplitLine. With doRek it then splits each
    ''' half recursively. A line that crosses a square twice comes back as three pieces. An unsplit
    ''' line comes back as a one-element list holding a clone.
    ''' </summary>
    Public Function SplitLine(tLine As TORTERIOArray, tSplitLine As TORTERIOArray, Optional doRek As Boolean = True) As TORTERIOArray
        Dim tPoints As New TORTERIOArray
        Dim tinter As OOCGeomBaseXYZR
        Dim tmpPoint As TORTERIOArray

        For i As Integer = 0 To tSplitLine.Count - 2
            tinter = IntersectionVector(tLine(0), tLine(1), tSplitLine(i), tSplitLine(i + 1), False, False, False)
            If tinter IsNot Nothing AndAlso PointOnPolyVertize(tLine, tinter) = False Then
                If PointOnLine(tLine(0), tLine(1), tinter) Then
                    tmpPoint = New TORTERIOArray
                    tmpPoint.Add(CType(tLine(0), OOCGeomBaseXYZR).Clone)
                    tmpPoint.Add(tinter.Clone)
                    tPoints.Add(tmpPoint)
                    tmpPoint = New TORTERIOArray
                    tmpPoint.Add(tinter.Clone)
                    tmpPoint.Add(CType(tLine(1), OOCGeomBaseXYZR).Clone)
                    tPoints.Add(tmpPoint)

                    ' If a crossing leaves a piece no longer than GeomTolerance, that piece is
                    ' dropped, the count falls below 2, and the pair is discarded so that the
                    ' search moves on to the next edge.
                    tPoints = killZeroLines(tPoints)

                    If tPoints.Count = 2 Then Exit For
                    tPoints = New TORTERIOArray
                End If
            End If
        Next


        If tPoints IsNot Nothing AndAlso tPoints.Count = 2 Then
            Dim tchilds As TORTERIOArray = Nothing
            Dim tRet As New TORTERIOArray

            ' The recursion ends because each half has the crossing as an endpoint, and endpoint
            ' crossings are excluded by PointOnPolyVertize.
            If doRek = True Then tchilds = SplitLine(tPoints(0), tSplitLine, True)

            If tchilds IsNot Nothing AndAlso tchilds.Count > 0 Then
                For Each ttpoints As TORTERIOArray In tchilds
                    tRet.Add(ttpoints)
                Next
            Else
                tRet.Add(tPoints(0))
            End If

            If doRek = True Then tchilds = SplitLine(tPoints(1), tSplitLine, True)

            If tchilds IsNot Nothing AndAlso tchilds.Count > 0 Then
                For Each ttpoints As TORTERIOArray In tchilds
                    tRet.Add(ttpoints)
                Next
            Else
                tRet.Add(tPoints(1))
            End If

            tPoints = tRet

        Else
            tPoints.Add(tLine.ClonePAr())
        End If

        Return tPoints
    End Function

    ''' <summary>
    ''' kills all lines with zero length
    ''' </summary>
    ''' <param name="tLines"></param>
    ''' <returns></returns>
    Private Function killZeroLines(tLines As TORTERIOArray) As TORTERIOArray
        ' Keeps only lines longer than MABaseApp.GeomTolerance. Lines at or below the tolerance
        ' count as zero length.
        Dim tban As New TORTERIOArray
        For Each tline As TORTERIOArray In tLines

            If GetDist2d(tline(0), tline(1)) > MABaseApp.GeomTolerance Then
                tban.Add(tline)
            End If
        Next

        Return tban

    End Function

    ''' <summary>
    ''' Each result element is a two-item array of the partner and the polygon. Markers stay set
    ''' after return, so marked polygons start no new search on a later call. The partner search
    ''' itself does not skip marked polygons.
    ''' </summary>
    Public Function SearchDoublePolys(tTheme As cOOCTheme) As TORTERIOArray
        Dim tret As New TORTERIOArray
        Dim tResPoly As OOCGeomPoly
        Dim tarr As TORTERIOArray
        For Each tPoly As OOCGeomPoly In tTheme.GeomObjects
            If tPoly.TempStr <> tWasDbl Then
                tResPoly = findDoublePoly(tPoly, tTheme.GeomObjects)
                If tResPoly IsNot Nothing Then
                    tPoly.TempStr = tWasDbl
                    tResPoly.TempStr = tWasDbl
                    tarr = New TORTERIOArray
                    tarr.Add(tResPoly)
                    tarr.Add(tPoly)
                    tret.Add(tarr)
                End If
            End If

        Next

        Return tret

    End Function

    ''' <summary>
    ''' Returns the first polygon with a different ExternalID whose vertices CmpAreaSoft accepts as
    ''' equal. A Nothing list gives Nothing.
    ''' </summary>
    Public Function findDoublePoly(ByVal oriPoly As OOCGeomPoly, ByVal CheckAreas As TORTERIOArray) As OOCGeomPoly
        Dim tRes As OOCGeomPoly = Nothing
        If CheckAreas IsNot Nothing Then
            For Each tPoly As OOCGeomPoly In CheckAreas
                If tPoly.ExternalID <> oriPoly.ExternalID Then
                    If CmpAreaSoft(tPoly.Vertizes, oriPoly.Vertizes) Then Return tPoly
                End If
            Next
        End If
        Return tRes
    End Function

    ''' <summary>
    ''' Each group is either a lone polygon that has no interior point or the elements hit at a
    ''' polygon's interior point when there is more than one hit. For polygons that have parents,
    ''' hits on itself and on its parents are filtered out first.
    ''' </summary>
    Public Function FindUeberlappendePolys(ttheme As cOOCTheme) As TORTERIOArray
        Dim tRepArr As New TORTERIOArray
        Dim tGeom As TORTERIOArray

        Dim tpnt As OOCGeomBaseXYZR
        For Each tPoly As OOCGeomPoly In ttheme.GeomObjects
            tpnt = GetPointInPoly(tPoly.Vertizes)
            If tpnt Is Nothing Then
                Dim tar As New TORTERIOArray : tar.Add(tPoly) : tRepArr.Add(tar)
                Continue For
            End If

            tGeom = tPoly.Theme.GeomObjects.GetAllElementsByPoint(tPoly.Theme, tpnt, False)
            If tGeom.Count > 1 Then
                If tPoly.ParentObjects IsNot Nothing AndAlso tPoly.ParentObjects.Count > 0 Then
                    tGeom = FilterNotParPolys(tPoly.ExternalID, tPoly.ParentObjects, tGeom)
                    If tGeom IsNot Nothing AndAlso tGeom.Count > 0 Then
                        tRepArr.Add(tGeom)
                    End If
                Else
                    tRepArr.Add(tGeom)
                End If
            End If

        Next

        Return tRepArr
    End Function

    ''' <summary>
    ''' Drops the polygon with SearchExtID and every polygon whose ExternalID matches a parent,
    ''' matching by ExternalID rather than by reference.
    ''' </summary>
    Private Function FilterNotParPolys(SearchExtID As Long, ParPolys As TORTERIOArray, FoundPolys As TORTERIOArray) As TORTERIOArray

        Dim tnRet As New TORTERIOArray

        Dim fnInParents As Boolean

        For Each tPoly As OOCGeomPoly In FoundPolys
            If tPoly.ExternalID = SearchExtID Then
                Continue For
            End If
            fnInParents = False
            For Each tparPol As OOCGeomPoly In ParPolys
                If tparPol.ExternalID = tPoly.ExternalID Then fnInParents = True
            Next

            If fnInParents = False Then tnRet.Add(tPoly)
        Next


        Return tnRet

    End Function

    ''' <summary>
    ''' Tries the midpoint of the edge at Offset, moved by GeomTolerance first to one side of the
    ''' edge and then to the other. Only a PointInArea result of exactly 1 is accepted. If both
    ''' sides fail, the next edge is tried, and Nothing is returned once the last edge fails.
    ''' </summary>
    Public Function GetPointInPoly(tpoly As TORTERIOArray, Optional Offset As Integer = 0) As OOCGeomBaseXYZR
        'first line
        'second line
        'calculate midpnt
        'calculate angle from one point to another
        'create a small vector in the center of the first line

        Dim tpnt1 As OOCGeomBaseXYZR = tpoly(0 + Offset)
        Dim tpnt2 As OOCGeomBaseXYZR = tpoly(1 + Offset)


        Dim tMid As OOCGeomBaseXYZR
        tMid = GetMidPoint(tpnt1, tpnt2)
        ' The edge angle is stored in Rotation before calling PointNormalDist, so the offset
        ' direction follows the edge.
        tMid.Rotation = AngleFromXAxis(tpnt1, tpnt2)


        Dim tMidN As OOCGeomBaseXYZR
        tMidN = PointNormalDist(tMid, MABaseApp.GeomTolerance)

        If PointInArea(tMidN, tpoly, Nothing) = 1 Then Return tMidN

        tMidN = PointNormalDist(tMid, -1 * MABaseApp.GeomTolerance)

        If PointInArea(tMidN, tpoly, Nothing) = 1 Then Return tMidN


        ' Offset stops at Count - 2 because the edge is read from Offset and Offset + 1.
        If Offset < tpoly.Count - 2 Then
            Return GetPointInPoly(tpoly, Offset + 1)
        End If

        Return Nothing

    End Function

End Module
End Namespace
