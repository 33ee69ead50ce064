' Cuts a polygon area into strips along a guide line, and merges polygons that share attribute
' values. SegmentPoly places points along Line using two spacings in turn. Each point becomes a
' cut line across Area, perpendicular to Line, and each cut peels one strip off a shrinking
' remainder. SegmentPolyWithIslands anchors a repeating spacing pattern to the coordinate origin,
' builds bands between consecutive cut lines, clips the bands to the polygon and subtracts its
' child polygons. CreateDissolvedPolys hands the first remaining polygon to DisolveOutline,
' removes every polygon whose external ID the result lists, then adds the results and any virtual
' children to the theme, deletes the originals and redraws.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Collections.Generic
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace OOCKernel
Partial Public Module M_Math

    ''' <summary>
    ''' Segmentiert eine Polygon-Kante (Area) indem Koordinaten-Punkte Entlang des Polygon-Randes erzeugt werden.
    ''' Damit können weitere Geometry-Objekt an diesen Punkten erstellt werden. (Z.b. Zaunstützen).
    ''' </summary>
    ''' <param name="Line">Polygon-TORTERIOArray (Vertizes)</param>
    ''' <param name="Area">Polygon-Rand (Vertizes)</param>
    ''' <param name="Distances">Distanzen für jeden Punkt (Distances[0] = Abstand zum Start, [1] = Abstand bis zum nächsten Punkt, Haupts. für Kreuzungen)
    ''' </param>
    ''' <returns>TORTERIOArray von Punkten welche als Basiswerte für PlaceCircle-Punkte verwendet werden können</returns>
    Public Function SegmentPoly(ByVal Line As TORTERIOArray, ByVal Area As TORTERIOArray, ByVal Distances As TORTERIOArray) As TORTERIOArray
        ' tsegmenty collects the cut points. Each point gets a Rotation perpendicular to its Line
        ' segment, its own index in TempDbl, and "0" or "1" in TempStr for the spacing that
        ' produced it.
        Dim tsegmenty As New TORTERIOArray()
        Dim tINTs As New TORTERIOArray()
        Dim i As Integer
        Dim re As OOCGeom.OOCGeomBaseXYZR
        Dim entfernung As Double
        ' vorhanden is the length walked since the last cut point, carried across Line vertices.
        ' pntoffset is the offset of the next point from the current segment's start.
        Dim vorhanden As Double
        Dim num As Double
        Dim pntoffset As Double
        Dim abstand As Double
        Dim p2 As OOCGeom.OOCGeomBaseXYZR
        Dim angl1, angl2 As Double
        Dim intvectvorn, intvectvorn2Plus, intvectvorn2Minus As OOCGeom.OOCGeomBaseXYZR
        Dim k As Integer
        Dim polyX2 As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim CirclePointDistanceMax, CirclePointDistanceMin, CirclePointDistance As Double
        Dim areaminmaxpoint(4) As Double
        Dim areamin As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim areamax As OOCGeom.OOCGeomBaseXYZR = Nothing
        ' cutied1 picks the spacing for the next point: 0 uses Distances(0) and 1 uses
        ' Distances(1). It flips after every point.
        Dim cutied1 As Integer
        Dim cutied2 As Integer = -1
        Dim maxgeomdist As Double


        Dim ResultPoly As New TORTERIOArray
        Dim CircleSegment As New TORTERIOArray
        Dim PolyMinusCircles As New TORTERIOArray

        abstand = CDbl(Distances(0))
        num = CDbl(Distances(1))


        ' Walks Line segment by segment. Example with Distances 2 and 3 and one segment of length
        ' 10: points land at offsets 2, 5 and 7. The last 3 units do not qualify because the test
        ' is strictly greater, so vorhanden = 3 carries on, and the next point sits num -
        ' vorhanden = 0 units into the next segment.
        For i = 0 To Line.Count - 2
            polyX2 = CType(Line(i), OOCGeom.OOCGeomBaseXYZR)
            intvectvorn = CType(Line(i + 1), OOCGeom.OOCGeomBaseXYZR)

            entfernung = GetDist2d(polyX2, intvectvorn)
            angl1 = AngleFromXAxis(polyX2, intvectvorn)

            'wenn Distanz größer als einheit
            If (entfernung + vorhanden > abstand And cutied1 = 0) Or (entfernung + vorhanden > num And cutied1 = 1) Then
                'Wiederhole bis Distanz kleiner als Einheit
                While (entfernung + vorhanden > abstand And cutied1 = 0) Or (entfernung + vorhanden > num And cutied1 = 1)
                    ' Subtracting the carried length places a segment's first point so that
                    ' spacing is measured across the vertex, not from the segment start. vorhanden
                    ' is then cleared, so later points on the same segment use the full spacing.
                    If cutied1 = 0 Then
                        entfernung -= abstand - vorhanden
                        pntoffset += abstand - vorhanden
                        If vorhanden > 0.0 Then vorhanden = 0.0
                        p2 = Polarpoint(polyX2, angl1, pntoffset)
                        p2.Rotation = angl1 + PI / 2.0#
                        p2.TempDbl = tsegmenty.Count
                        p2.TempStr = cutied1.ToString
                        tsegmenty.Add(p2)
                        cutied1 = 1
                    Else
                        ' This loop runs at most once per pass, because it flips cutied1 back to 0
                        ' at once and hands the next point to the outer loop.
                        While (entfernung + vorhanden > num And cutied1 = 1)
                            entfernung -= num - vorhanden
                            pntoffset += num - vorhanden
                            If vorhanden > 0.0 Then vorhanden = 0.0
                            p2 = Polarpoint(polyX2, angl1, pntoffset)
                            p2.Rotation = angl1 + PI / 2.0#
                            p2.TempDbl = tsegmenty.Count
                            p2.TempStr = cutied1.ToString
                            tsegmenty.Add(p2)
                            cutied1 = 0
                        End While
                    End If
                End While
                ' Whatever is left of this segment after its last point becomes the carried
                ' length, and offsets restart at the next segment's start.
                vorhanden = Math.Abs(entfernung)
                pntoffset = 0
            Else
                'Else Distanz verringern
                vorhanden += entfernung
            End If
        Next

        ' Extents are read as min X, min Y, max X and max Y from indices 0 to 3.
        areaminmaxpoint = GetAreaExtents(Area)

        areamin = New OOCGeom.OOCGeomBaseXYZR(areaminmaxpoint(0), areaminmaxpoint(1), 0.0#)
        areamax = New OOCGeom.OOCGeomBaseXYZR(areaminmaxpoint(2), areaminmaxpoint(3), 0.0#)

        ' The corner (min X, max Y) gives the area's height measured from areamin and its width
        ' measured from areamax. maxgeomdist is the larger of the two and serves as the
        ' half-length of the probe line through the next cut point.
        intvectvorn2Minus = New OOCGeom.OOCGeomBaseXYZR(areamin.X, areamax.Y, 0.0#)

        maxgeomdist = GetDist2d(areamin, intvectvorn2Minus)
        CirclePointDistanceMin = GetDist2d(areamax, intvectvorn2Minus)

        If CirclePointDistanceMin > maxgeomdist Then
            maxgeomdist = CirclePointDistanceMin
        End If

        ' CircleSegment is the remainder still to be cut. Each pass splits it and keeps one piece
        ' as the new remainder.
        CircleSegment = Area.ClonePAr

        ' Divisor for the rotation-smoothing threshold. With SegmentPolyAngleSpeed 0.5 it is
        ' 50.01, so turns above about 0.063 rad from the previous point are damped to half. With
        ' 1.0 it is 0.01, the threshold PI / 0.01 is never reached, and no smoothing happens.
        Dim tmpPIv As Double = (1.0001 - MABaseApp.SegmentPolyAngleSpeed) * 100

        For i = 0 To tsegmenty.Count - 1
            re = CType(tsegmenty(i), OOCGeom.OOCGeomBaseXYZR)

            ' A rotation beyond one full turn is brought back by a single 2π.
            If Math.Abs(re.Rotation) > PI2 Then
                If re.Rotation > 0 Then
                    re.Rotation -= PI2
                Else
                    re.Rotation += PI2
                End If
            End If

            ' Each rotation is compared with the previous point after that point has already been
            ' smoothed, so damping carries along the sequence. The difference is wrapped into
            ' -π..π before the threshold check.
            If i > 0 Then
                'Drehung der Kreuzung abgleichen
                CirclePointDistance = re.Rotation - TryCast(tsegmenty(i - 1), OOCGeom.OOCGeomBaseXYZR).Rotation

                If Math.Abs(CirclePointDistance) > PI Then
                    If CirclePointDistance > 0 Then
                        CirclePointDistance -= PI2
                    Else
                        CirclePointDistance += PI2
                    End If
                End If
                If Math.Abs(CirclePointDistance) > PI2 Then
                    CirclePointDistance = CDbl(IIf(CirclePointDistance > 0, CirclePointDistance - PI2, CirclePointDistance + PI2))
                End If
                If Math.Abs(CirclePointDistance) > PI / tmpPIv Then
                    re.Rotation = TryCast(tsegmenty(i - 1), OOCGeom.OOCGeomBaseXYZR).Rotation + CirclePointDistance * MABaseApp.SegmentPolyAngleSpeed
                End If
            End If

            ' FarEnd is the starting value for the nearest boundary hit on each side.
            CirclePointDistanceMin = FarEnd
            CirclePointDistanceMax = FarEnd

            ' Casts a ray from the point along its rotation, and one the opposite way, against
            ' each Area edge. The angle check keeps only hits on that ray's own side. The nearest
            ' hit each way is pushed 4 units further out, so the cut line from polyX2 to
            ' intvectvorn crosses the boundary on both sides. If a side has no hit, polyX2 or
            ' intvectvorn keeps the value it last held.
            For k = 0 To Area.Count - 2
                p2 = Polarpoint(re, re.Rotation, 1.0#)
                angl1 = AngleFromXAxis(re, p2)

                intvectvorn2Plus = IntersectionVector(CType(Area(k), OOCGeom.OOCGeomBaseXYZR), CType(Area(k + 1), OOCGeom.OOCGeomBaseXYZR), re, p2, False, True, True)
                If intvectvorn2Plus IsNot Nothing Then
                    If CmpVal(angl1, AngleFromXAxis(re, intvectvorn2Plus)) = True Then
                        CirclePointDistance = GetDist2d(re, intvectvorn2Plus)
                        If CirclePointDistanceMin > CirclePointDistance Then
                            polyX2 = Polarpoint(re, re.Rotation, CirclePointDistance + 4.0#)
                            CirclePointDistanceMin = CirclePointDistance
                        End If
                    End If
                End If

                p2 = Polarpoint(re, re.Rotation, -1.0#)
                angl2 = AngleFromXAxis(re, p2)

                intvectvorn2Minus = IntersectionVector(CType(Area(k), OOCGeom.OOCGeomBaseXYZR), CType(Area(k + 1), OOCGeom.OOCGeomBaseXYZR), re, p2, False, True, True)
                If intvectvorn2Minus IsNot Nothing Then
                    If CmpVal(angl2, AngleFromXAxis(re, intvectvorn2Minus)) = True Then
                        CirclePointDistance = GetDist2d(re, intvectvorn2Minus)
                        If CirclePointDistanceMax > CirclePointDistance Then
                            intvectvorn = Polarpoint(re, re.Rotation, -(CirclePointDistance + 4.0#))
                            CirclePointDistanceMax = CirclePointDistance
                        End If
                    End If
                End If
            Next

            tINTs.Clear()
            tINTs.Add(polyX2)
            tINTs.Add(intvectvorn)

            ' The cut line and the remainder go through AddAlignmentPoints before AreaCut splits
            ' the remainder along that line.
            Call AddAlignmentPoints(CircleSegment, tINTs, False)

            PolyMinusCircles = AreaCut(CircleSegment, tINTs, Nothing, False, False, 0)

            ' When AreaCut returns Nothing the loop stops and only the strips cut so far are
            ' returned. A single piece means the cut line only shaved a sliver off the rest: that
            ' piece is kept as the last strip and the loop stops too.
            If PolyMinusCircles Is Nothing Then
                Exit For
            ElseIf PolyMinusCircles.Count = 1 Then
                ResultPoly.Add(PolyMinusCircles(0))
                Exit For
            ElseIf PolyMinusCircles.Count > 1 Then
                ' Only the first two pieces of the cut are used; any further pieces are not kept.
                Call PolygonVertizesCorrection(CType(PolyMinusCircles(0), TORTERIOArray))
                Call PolygonVertizesCorrection(CType(PolyMinusCircles(1), TORTERIOArray))
            End If

            ' To tell the finished strip from the remainder, a line of length 2 × maxgeomdist
            ' through the next cut point, along its rotation, is tested against piece 0. If it
            ' meets piece 0, that piece still has to be cut and piece 1 is the strip; otherwise
            ' the roles swap. The strip's TempDbl is the index of the point that cut it off.
            If i < tsegmenty.Count - 1 Then
                re = CType(tsegmenty(i + 1), OOCGeom.OOCGeomBaseXYZR)

                tINTs.Clear()
                tINTs.Add(Polarpoint(re, re.Rotation, maxgeomdist))
                tINTs.Add(Polarpoint(re, re.Rotation, -maxgeomdist))

                If LineIntersecPolys(CType(PolyMinusCircles(0), TORTERIOArray), tINTs) Then
                    cutied2 = 0
                    TryCast(PolyMinusCircles(1), TORTERIOArray).TempDbl = TryCast(tsegmenty(i), OOCGeom.OOCGeomBaseXYZR).TempDbl
                    ResultPoly.Add(PolyMinusCircles(1))

                    CircleSegment = CType(PolyMinusCircles(0), TORTERIOArray)

                    PolyMinusCircles = CType(PolyMinusCircles(1), TORTERIOArray)
                Else
                    cutied2 = 1
                    TryCast(PolyMinusCircles(0), TORTERIOArray).TempDbl = TryCast(tsegmenty(i), OOCGeom.OOCGeomBaseXYZR).TempDbl
                    ResultPoly.Add(PolyMinusCircles(0))

                    CircleSegment = CType(PolyMinusCircles(1), TORTERIOArray)

                    PolyMinusCircles = CType(PolyMinusCircles(0), TORTERIOArray)
                End If
            Else
                ' At the last point both pieces are output: piece 1 with this point's index, and
                ' piece 0 with the previous point's index, or this same index when there is only
                ' one point.
                TryCast(PolyMinusCircles(0), TORTERIOArray).TempDbl = TryCast(tsegmenty(CInt(IIf(i > 0, i - 1, tsegmenty.Count - 1))), OOCGeom.OOCGeomBaseXYZR).TempDbl
                TryCast(PolyMinusCircles(1), TORTERIOArray).TempDbl = TryCast(tsegmenty(i), OOCGeom.OOCGeomBaseXYZR).TempDbl
                ResultPoly.Add(PolyMinusCircles(1))
                ResultPoly.Add(PolyMinusCircles(0))
            End If
        Next

        ' Empty when Line yields no cut points, since the strip loop then never runs.
        Return ResultPoly
    End Function

    ''' <summary>
    ''' Segmentiert eine Polygon-Kante (Area) indem Koordinaten-Punkte Entlang des Polygon-Randes Erzeugt werden.
    ''' (Für Integration in AreaCutting wenn Shrink &lt; 0)
    ''' Damit können weitere Geometry-Objekt an diesen Punkten erstellt werden. (Z.b. Zaunstützen).
    ''' </summary>
    ''' <param name="Line">Polygon-TORTERIOArray (Vertizes)</param>
    ''' <param name="Area">Polygon Oberklasse (Extents)</param>
    ''' <param name="Distances">Distanzen für jeden Punkt (Distances[0] = Abstand zum Start, [1] = Abstand bis zum nächsten Punkt, Haupts. für Kreuzungen, andere [2])</param>
    ''' <returns>Teilflächen von Area, entlang von Line segmentiert</returns>
    Public Function SegmentPolyWithIslands(ByVal Line As TORTERIOArray, ByVal Area As OOCGeom.OOCGeomPoly, ByVal Distances As TORTERIOArray) As TORTERIOArray
        ' ersterpnt indexes the spacing in Distances used for the next step, wrapping with Mod.
        Dim ersterpnt As Integer = 0
        Dim p1 As OOCGeom.OOCGeomBaseXYZR
        Dim p2 As OOCGeom.OOCGeomBaseXYZR = CType(Line(0), OOCGeom.OOCGeomBaseXYZR).Clone
        ' Diagonal of Area's extents. It is the half-length of every cut line, so a line through
        ' any point inside the extents reaches across them in both directions.
        Dim CirclePointDistanceMin As Double = GetDist2d(CType(Area.Extents(0), OOCGeom.OOCGeomBaseXYZR), CType(Area.Extents(1), OOCGeom.OOCGeomBaseXYZR))

        Dim sameorientation As Boolean
        Dim CircleSegment As New TORTERIOArray
        Dim NewGeomSeg As TORTERIOArray
        Dim CircleLines As New TORTERIOArray
        Dim PolyMinusCircles As New TORTERIOArray
        Dim CircleMinusTORTERIOArea As New TORTERIOArray

        ' CircleSegment receives Area's vertices at entry. It is written back to Area.Vertizes at
        ' the end, and it is the only result when no band is produced.
        TORTERIOArray.ArrayAdd(CircleSegment, Area.Vertizes)

        ' Points are generated only when the first spacing is shorter than the first Line segment.
        ' Otherwise CircleLines stays empty and the function returns CircleSegment alone.
        If Val(Distances(0)) < GetDist2d(CType(Line(0), OOCGeom.OOCGeomBaseXYZR), CType(Line(1), OOCGeom.OOCGeomBaseXYZR)) Then
            Dim alpha As Double = AngleFromXAxis(CType(Line(0), OOCGeom.OOCGeomBaseXYZR), CType(Line(1), OOCGeom.OOCGeomBaseXYZR))
            ' winkel is perpendicular to the first Line segment, and pd1 to pd2 is a line through
            ' the origin in that direction. tnct is the intersection IntersectionVector reports
            ' between that perpendicular and the first Line segment.
            Dim winkel As Double = (alpha + PI / 2.0#) Mod PI2

            Dim pd1 As New OOCGeom.OOCGeomBaseXYZR(0, 0, 0)
            Dim pd2 As New OOCGeom.OOCGeomBaseXYZR(100 * Cos(winkel), 100 * Sin(winkel), 0)

            Dim tnct As OOCGeom.OOCGeomBaseXYZR
            tnct = IntersectionVector(pd1, pd2, CType(Line(0), OOCGeom.OOCGeomBaseXYZR), CType(Line(1), OOCGeom.OOCGeomBaseXYZR), True, True, False)
            Dim gd As Double
            gd = GetDist2d(tnct, CType(Line(0), OOCGeom.OOCGeomBaseXYZR))
            Dim e As Double
            e = 0
            ' e is one full period of the spacing pattern: the sum of all Distances.
            For i As Integer = 0 To Distances.Count - 1
                e += CDbl(Distances(i))
            Next
            Dim fx As Double
            ' p2 moves from tnct toward Line(0) by a whole number of periods, rounded by CInt, so
            ' the pattern is anchored to the origin rather than to Line(0). Example: e = 5 and gd
            ' = 12 give CInt(2.4) = 2, so p2 lies 10 units from tnct toward Line(0).
            fx = (CType(Line(0), OOCGeom.OOCGeomBaseXYZR).X - tnct.X) * (e * CInt(gd / e)) / gd
            Dim fy As Double
            fy = (CType(Line(0), OOCGeom.OOCGeomBaseXYZR).Y - tnct.Y) * (e * CInt(gd / e)) / gd
            p2.X = tnct.X + fx
            p2.Y = tnct.Y + fy

            Dim newpnt As OOCGeom.OOCGeomBaseXYZR
            ' The start point is then stepped back one full period against the Line direction.
            newpnt = Polarpoint(p2, alpha + PI, e)
            p2.X = newpnt.X
            p2.Y = newpnt.Y

            sameorientation = True
            ' The first point's TempStr is the literal "0". Str in the loop adds a leading space
            ' for non-negative values, so later tags read like " 1" or " 0".
            p1 = New OOCGeom.OOCGeomBaseXYZR(p2.X, p2.Y, p2.Z, alpha + PI / 2.0#)
            p1.TempStr = "0"
            CircleLines.Add(p1)
            ersterpnt = 1
            Dim counter As Integer = 1
            ' Points step along Line by the distances in turn, wrapping with Mod. The first point
            ' off the segment from the first cut point to Line(1) is still added, then the loop
            ' stops. It also stops once the next distance exceeds the rest of the segment plus two
            ' periods.
            Do
                ' Each step uses the spacing at ersterpnt, so with Distances {2, 3} the steps go
                ' 2, 3, 2, 3 and so on. TempStr records the index that was used.
                p1 = Polarpoint(p2, alpha, Val(Distances(ersterpnt)))
                p1.TempStr = Str(ersterpnt)
                ersterpnt += 1
                ersterpnt = ersterpnt Mod Distances.Count
                p1.Rotation = alpha + PI / 2.0#
                CircleLines.Add(p1)
                p2 = p1
                ' The check runs against the segment from the first generated point to Line(1),
                ' not against Line(0).
                If PointOnLine(CType(CircleLines(0), OOCGeom.OOCGeomBaseXYZR), CType(Line(1), OOCGeom.OOCGeomBaseXYZR), p1) = False Then
                    sameorientation = False
                End If
                'Debug
                Call MABaseApp.EventStarter_DebugDrawLine(p1, New OOCGeom.OOCGeomBaseXYZR(0, 0, 0), CShort(counter))
                counter += 1
            Loop While sameorientation = True AndAlso (Val(Distances(ersterpnt)) < GetDist2d(p2, CType(Line(1), OOCGeom.OOCGeomBaseXYZR)) + e * 2)

            'Debug
            Call MABaseApp.EventStarter_DebugDrawPoints(CircleLines, 4)
        End If
        Dim LineLeft As New TORTERIOArray
        Dim dp1, dp2 As OOCGeom.OOCGeomBaseXYZR
        Dim ER1, ER2, ER3, ER4, ER5, ER6, ER7 As TORTERIOArray
        For Each LI As OOCGeom.OOCGeomBaseXYZR In CircleLines
            ER1 = New TORTERIOArray
            ' A horizontal segment of half-length CirclePointDistanceMin, centred on the point, is
            ' rotated about the point by its Rotation. This gives a cut line perpendicular to
            ' Line.
            dp1 = New OOCGeom.OOCGeomBaseXYZR(LI.X + CirclePointDistanceMin, LI.Y, LI.Z)
            dp2 = New OOCGeom.OOCGeomBaseXYZR(LI.X - CirclePointDistanceMin, LI.Y, LI.Z)

            dp1 = RotateVector(LI, dp1, LI.Rotation)
            dp2 = RotateVector(LI, dp2, LI.Rotation)

            ER1.Add(dp1)
            ER1.Add(dp2)
            ' The cut line keeps the point's TempStr, which later tags every piece of the band
            ' that starts at this line.
            ER1.TempStr = LI.TempStr
            LineLeft.Add(ER1)

            Call MABaseApp.EventStarter_DebugDrawLine(dp1, dp2, 4)
        Next

        CircleMinusTORTERIOArea = New TORTERIOArray
        NewGeomSeg = New TORTERIOArray
        ' Each pair of consecutive cut lines bounds a closed quadrilateral: ER4's ends, then ER5's
        ' ends in reverse, then back to the start, so the outline does not cross itself. New point
        ' objects are built, so the band shares none with LineLeft.
        For i As Integer = 0 To LineLeft.Count - 2
            ER4 = CType(LineLeft(i), TORTERIOArray)
            ER5 = CType(LineLeft(i + 1), TORTERIOArray)

            ER3 = New TORTERIOArray

            ER3.Add(New OOCGeom.OOCGeomBaseXYZR(CType(ER4(0), OOCGeom.OOCGeomBaseXYZR).X, CType(ER4(0), OOCGeom.OOCGeomBaseXYZR).Y, CType(ER4(0), OOCGeom.OOCGeomBaseXYZR).Z))
            ER3.Add(New OOCGeom.OOCGeomBaseXYZR(CType(ER4(1), OOCGeom.OOCGeomBaseXYZR).X, CType(ER4(1), OOCGeom.OOCGeomBaseXYZR).Y, CType(ER4(1), OOCGeom.OOCGeomBaseXYZR).Z))
            ER3.Add(New OOCGeom.OOCGeomBaseXYZR(CType(ER5(1), OOCGeom.OOCGeomBaseXYZR).X, CType(ER5(1), OOCGeom.OOCGeomBaseXYZR).Y, CType(ER5(1), OOCGeom.OOCGeomBaseXYZR).Z))
            ER3.Add(New OOCGeom.OOCGeomBaseXYZR(CType(ER5(0), OOCGeom.OOCGeomBaseXYZR).X, CType(ER5(0), OOCGeom.OOCGeomBaseXYZR).Y, CType(ER5(0), OOCGeom.OOCGeomBaseXYZR).Z))
            ER3.Add(New OOCGeom.OOCGeomBaseXYZR(CType(ER4(0), OOCGeom.OOCGeomBaseXYZR).X, CType(ER4(0), OOCGeom.OOCGeomBaseXYZR).Y, CType(ER4(0), OOCGeom.OOCGeomBaseXYZR).Z))


            ' The Childsactive and Parentsactive flags are read before the cuts and written back
            ' before each piece is cut against the children.
            Dim PChild As Boolean = Area.Childsactive
            Dim PParent As Boolean = Area.Parentsactive

            Call AddAlignmentPoints(ER3, Area.Vertizes, True)
            ' Clips the band to Area's outline. Only pieces that IsCompInArea accepts are kept,
            ' each tagged with the band's starting TempStr.
            ER6 = AreaCut(ER3, Area.Vertizes, Nothing, True, False, 0)

            CircleMinusTORTERIOArea = New TORTERIOArray

            If ER6 IsNot Nothing Then
                For Each ox As TORTERIOArray In ER6
                    If IsCompInArea(Area.Vertizes, ox, True, Nothing) Then
                        ox.TempStr = ER4.TempStr
                        CircleMinusTORTERIOArea.Add(ox)
                    End If
                Next
            End If

            PolyMinusCircles = New TORTERIOArray

            For Each rx As TORTERIOArray In CircleMinusTORTERIOArea

                PolyMinusCircles = New TORTERIOArray
                ER7 = New TORTERIOArray
                ER7.Add(rx)

                Area.Childsactive = PChild
                Area.Parentsactive = PParent

                ' Child polygons are subtracted one after another. Each current piece is cut by
                ' the child, and only parts not inside or on it survive. When AreaCut yields
                ' nothing, the piece passes through unchanged. ER7 is replaced by the survivors
                ' before the next child.
                If Area.ChildObjects IsNot Nothing AndAlso Area.ChildObjects.Count > 0 Then
                    For Each rc As OOCGeom.OOCGeomPoly In Area.ChildObjects
                        ER2 = New TORTERIOArray
                        For Each r2 As TORTERIOArray In ER7
                            Call AddAlignmentPoints(rc.Vertizes, r2, True)
                            PolyMinusCircles = AreaCut(r2, rc.Vertizes, Nothing, False, False, 0)
                            If PolyMinusCircles IsNot Nothing AndAlso PolyMinusCircles.Count > 0 Then
                                For Each ox As TORTERIOArray In PolyMinusCircles
                                    If IsInOnArea(rc.Vertizes, ox, rc.Extents) = False Then
                                        ox.TempStr = ER4.TempStr
                                        ER2.Add(ox)
                                    End If
                                Next
                            Else
                                ER2.Add(r2)
                                r2.TempStr = ER4.TempStr
                            End If
                        Next
                        ER7 = ER2
                    Next
                    PolyMinusCircles = ER7
                Else
                    PolyMinusCircles.Add(rx)
                End If

                ' Each clipped piece adds one entry to the result: an array of the polygons left
                ' after the children are removed.
                PolyMinusCircles = KillDoubleAreasVert(PolyMinusCircles, Nothing, Nothing)
                NewGeomSeg.Add(PolyMinusCircles)
            Next
        Next

        ' Area.Vertizes is pointed back at the array filled from it at entry.
        Area.Vertizes = CircleSegment

        ' With no bands, the result holds the bare vertex array rather than an array of polygon
        ' lists.
        If NewGeomSeg.Count = 0 Then NewGeomSeg.Add(CircleSegment)
        Return NewGeomSeg
    End Function

    ''' <summary>
    ''' Disolves and groups Object by Attribute(s)
    ''' </summary>
    ''' <param name="msgid">New Message-ID</param>
    ''' <param name="tTheme">Theme to be affected</param>
    ''' <param name="tOriPolys">Array of all original Polygons</param>
    ''' <param name="AllAtts">True or False if all Attributes are USED</param>
    ''' <param name="AttNames">If AllAtts = False then AttNames must receive the Names of the Attributes to be USED</param>
    Public Sub CreateDissolvedPolys(ByVal msgid As OOCKernelMessage, ByVal tTheme As cOOCTheme, ByRef tOriPolys As TORTERIOArray, ByVal AllAtts As Boolean, Optional ByVal AttNames As String() = Nothing, Optional ByVal Atts2Exclude As TORTERIOArray = Nothing, Optional ByVal GenVirtChilds As Boolean = True)
        ' Any exception is reported through MessageAdd2 and swallowed, and objects already added
        ' to the theme stay.
        Try
            Dim DPolyADD As New TORTERIOArray
            Dim OPolyREMOVE As New TORTERIOArray
            Dim CurrentDissolvePoly As OOCGeom.OOCGeomPoly = Nothing
            Dim tAtts As Collection = Nothing
            Dim tmpobj As Collection
            Dim tVIRTOID As New TORTERIOArray
            Dim tOriPolysRem As New TORTERIOArray
            Dim tRedraw As Boolean
            Dim tDisoTime As Double
            Dim OPP As OOCGeom.OOCGeomPoly
            Dim NoTheme As cOOCTheme

            Dim tmpARDISO As OOCGeom.OOCGeomPoly

            Dim eID As Int64

            ' The loop works on a copy of the list, so tOriPolys itself is not changed. Each While
            ' pass handles the polygon at index 0.
            For Each tmpARDISO In tOriPolys
                tOriPolysRem.Add(tmpARDISO)
            Next

            While tOriPolysRem.Count > 0
                'Attribut-Ausschlussliste
                If Atts2Exclude IsNot Nothing AndAlso MatchAttributeColAr(Atts2Exclude, DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Attributes) Then
                    'Fall 1: Objekt soll nicht aufgelöst werden...

                    eID = -1 * MABaseApp.GetNewObjID()
                    ' A polygon matching the exclusion list is carried over unchanged as a new
                    ' polygon in tTheme with a negative new ID, and the original is queued for
                    ' deletion.
                    Dim tid As OOCGeom.OOCGeomPoly = New OOCGeom.OOCGeomPoly(tTheme, eID, DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Vertizes, DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Attributes, DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Area)

                    DPolyADD.Add(tid)

                    OPolyREMOVE.Add(tOriPolysRem(0))
                    tOriPolysRem.RemoveAt(0)
                Else 'Fall 2: Objekt soll aufgelöst werden.

                    ' With AllAtts False, only the named attributes, looked up under the CKP
                    ' prefix, form the dissolve key; otherwise all attributes of the head polygon
                    ' do. A name missing from the polygon's attributes makes Item raise, which
                    ' ends the whole operation in the Catch.
                    If AllAtts = False Then
                        'Attributnamen-Vorauswahl
                        tAtts = New Collection
                        Dim tAttsColLen As Integer = AttNames.Length
                        For x As Integer = 0 To tAttsColLen - 1
                            ' Keyed as attribute collections are, so a name repeated in AttNames raises.
                            tAtts.Add(TryCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Attributes.Item(CKP & AttNames(x).ToString), CKP & AttNames(x).ToString)
                        Next
                    Else
                        tAtts = TryCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Attributes
                    End If

                    tmpobj = DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Attributes
                    ' DisolveOutline receives the head polygon, the remaining list and the key.
                    ' Its TempStr is read below as a ";"-separated list of hexadecimal external
                    ' IDs.
                    CurrentDissolvePoly = DisolveOutline(DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly), tOriPolysRem, tAtts, 0, True, True, False)
                    NoTheme = Nothing
                    eID = MABaseApp.GetNewObjID()
                    ' OPP has no theme and is only an intermediate; it is re-created in tTheme
                    ' further down.
                    OPP = New OOCGeom.OOCGeomPoly(NoTheme, eID, CurrentDissolvePoly.Vertizes, DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).Attributes, 0)
                    OPP.Attributes = tmpobj
                    OPP.IsNew = True
                    DPolyADD.Add(OPP)

                    'find other objects fitting the disolved polygon to enhance "Old Dissolve"
                    Dim sid() As String
                    ' When no ID list is present, the head's own hex ID is used, so the head still
                    ' leaves the work list below.
                    If CurrentDissolvePoly.TempStr = Nothing Then 'In case ObjectCreationChangeByDistance = TRUE
                        CurrentDissolvePoly.TempStr = Hex(DirectCast(tOriPolysRem(0), OOCGeom.OOCGeomPoly).ExternalID)
                    End If
                    sid = Split(CurrentDissolvePoly.TempStr, ";")
                    Dim ar As New TORTERIOArray
                    ar.Add(OPP.Vertizes)
                    Dim virtv As TORTERIOArray = Nothing

                    ' Virtual children are generated for the merged outline from the same IDs and
                    ' collected for the theme.
                    virtv = GenerateVirtualChilds(tTheme, ar, sid)
                    If virtv IsNot Nothing AndAlso virtv.Count > 0 Then
                        For Each o As TORTERIOArray In virtv
                            tVIRTOID.Add(o)
                        Next
                    End If

                    ' Each listed ID found among the remaining polygons leaves the work list and
                    ' is queued for deletion. Blank entries, such as one left by a trailing ";",
                    ' are skipped. The head leaves the list here only when its own ID is listed.
                    For x As Integer = 0 To sid.Length - 1
                        If sid(x).Trim.Length > 0 Then
                            Dim eid2 As Int64 = CLng("&H" & sid(x))
                            Dim eid3 As OOCGeom.OOCGeomPoly = TryCast(TORTERIOArray.Geom_GetByExternalID(tOriPolysRem, eid2), OOCGeom.OOCGeomPoly)
                            If eid3 IsNot Nothing Then
                                tOriPolysRem.Remove(eid3)
                                OPolyREMOVE.Add(eid3)
                            End If
                        End If
                    Next
                End If
            End While

            'Neue Dissolve Polygone zusammenfügen
            Dim DPOLY As New TORTERIOArray
            Dim NDPOLY As OOCGeom.OOCGeomPoly


            ' Every result, dissolved or carried over, is re-created in tTheme with a negative new
            ' ID, marked new, and added to both the theme and the draw list.
            For Each nd As OOCGeom.OOCGeomPoly In DPolyADD
                eID = -1 * MABaseApp.GetNewObjID()
                NDPOLY = New OOCGeom.OOCGeomPoly(tTheme, eID, nd.Vertizes, nd.Attributes, 0)
                NDPOLY.IsNew = True
                NDPOLY.SetParentChildsInActive()
                tTheme.GeomObjects.Add(NDPOLY)
                DPOLY.Add(NDPOLY)
            Next

            For Each nd As TORTERIOArray In tVIRTOID
                ' A virtual child is added only if findEqualPoly finds no equal polygon among the
                ' theme's objects, including those just added. It takes the theme's standard
                ' values as attributes.
                If findEqualPoly(nd, tTheme.GeomObjects, 0) Is Nothing Then
                    eID = -1 * MABaseApp.GetNewObjID()
                    NDPOLY = New OOCGeom.OOCGeomPoly(tTheme, eID, nd, tTheme.StandardValCol, 0)
                    NDPOLY.IsNew = True
                    NDPOLY.SetParentChildsInActive()
                    tTheme.GeomObjects.Add(NDPOLY)
                    DPOLY.Add(NDPOLY)
                End If
            Next

            ' Drawing is switched off while the originals are deleted, then restored to its
            ' earlier state before the new polygons are drawn.
            tRedraw = MABaseApp.GeomDrawEnable
            MABaseApp.GeomDrawEnable = False
            Call MABaseApp.EventStarter_GeomDelete(msgid, OPolyREMOVE)

            MABaseApp.GeomDrawEnable = tRedraw

            ' Annotations are reset over the theme's full extents.
            Call ResetAnnsByArea(tTheme, CType(tTheme.Extents(0), OOCGeom.OOCGeomBaseXYZR), CType(tTheme.Extents(1), OOCGeom.OOCGeomBaseXYZR))
            tDisoTime = DateAndTime.Timer

            Call MABaseApp.EventStarter_GeomDraw(msgid, DPOLY, 1, False)
        Catch ex As Exception
            Call MessageAdd2("Error while creating dissolved Areas!", Err, MsgTypes.MsgErrInternal, False, Nothing)
        End Try
    End Sub

End Module
End Namespace
