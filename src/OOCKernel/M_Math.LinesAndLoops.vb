' Works on planar polylines and polygon outlines stored as TORTERIOArray lists of OOCGeomBaseXYZR
' points. It finds a point on a chain of segments, joins and cuts polylines, measures self-loops
' by total turning, and splits areas around child polygons. Area splitting runs from
' AreaCutWChilds through AreaCut into the recursive CutAreasfromPoly, which cleans each outline
' with Loop_Remove, and Loop_Remove judges its work by Loop_Val. Some routines keep scratch state
' on the points themselves: Loop_Remove and ArcCut write marks into TempStr of the input points,
' and LineCut stores segment indices in TempDbl of the cut points it returns. The file-level
' #Const makes the Debug.Print calls here compile whatever the project setting.
#Const DEBUG = True
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports System.Math
Imports TORTERIO.TORTERIOTools

Namespace OOCKernel
Partial Public Module M_Math
    '***************************************************************************

    '***************************************************************************

    Function VertexPosOnLines(ByRef Vertizes As TORTERIOArray, ByRef Point As OOCGeomBaseXYZR) As Integer
        ' Returns the index i of the first segment (item i to item i+1) that PointOnLine accepts,
        ' so a point shared by two segments reports the earlier one. Null arguments, fewer than
        ' two vertices, no match, or any exception (such as an item that is not an
        ' OOCGeomBaseXYZR) all give -1.
        Try
            Dim g1 As OOCGeomBaseXYZR
            Dim g2 As OOCGeomBaseXYZR
            VertexPosOnLines = -1
            If Not (Vertizes Is Nothing) AndAlso Not (Point Is Nothing) AndAlso Vertizes.Count > 1 Then
                For i As Integer = 0 To Vertizes.Count - 2
                    g1 = CType(Vertizes.Item(i), OOCGeomBaseXYZR)
                    g2 = CType(Vertizes.Item(i + 1), OOCGeomBaseXYZR)
                    If M_Math.PointOnLine(g1, g2, Point) = True Then
                        VertexPosOnLines = i
                        Exit For
                    End If
                Next i
            End If
        Catch ex As Exception
            VertexPosOnLines = -1
            Err.Clear()
        End Try
    End Function

    Function PointOnLine(ByVal g1 As OOCGeomBaseXYZR, ByVal g2 As OOCGeomBaseXYZR, ByVal Pnt As OOCGeomBaseXYZR) As Boolean
        ' The CmpBE tests on X and Y against the two ends come first, and a point that fails
        ' either is rejected before any slope is computed.
        If Not (CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y)) Then Return False
        ' Slopes come from plain Double division, so a vertical segment gives +/-Infinity rather
        ' than an exception, and a Pnt equal to g1 gives 0/0, which is NaN.
        Dim m1 As Double = (g2.Y - g1.Y) / (g2.X - g1.X)
        Dim m2 As Double = (Pnt.Y - g1.Y) / (Pnt.X - g1.X)
        ' Equal slopes mean the points are collinear: g1 (0,0), g2 (4,2), Pnt (2,1) gives m1 = m2
        ' = 0.5. Two vertical directions pass through IsInfinity even when their signs differ,
        ' e.g. g1 (1,0), g2 (1,5), Pnt (1,3) gives +Infinity for both.
        If CmpVal(m1, m2) OrElse (Double.IsInfinity(m1) AndAlso Double.IsInfinity(m2)) Then Return True
        ' These axis checks catch segments that CmpVal treats as vertical or horizontal even
        ' though the raw coordinate difference is not exactly zero, where the two slopes can
        ' differ widely.
        If CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            Return True
        ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
            Return True
        Else
            ' The last case accepts a Pnt that coincides with an end point. This also covers Pnt
            ' lying on g1, where m2 is NaN and the IsInfinity test fails.
            Return CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt)
        End If
    End Function

    Function PointInLineExtents(ByRef g1 As OOCGeomBaseXYZR, ByRef g2 As OOCGeomBaseXYZR, ByRef Pnt As OOCGeomBaseXYZR) As Boolean
        PointInLineExtents = False
        ' Unlike PointOnLine, no slope is checked here, so the answer depends only on the per-axis
        ' CmpVal and CmpBE tests. The first two branches single out vertical and horizontal
        ' segments.
        If CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) And CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            PointInLineExtents = True
        ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) And CmpBE(g1.X, g2.X, Pnt.X) Then
            PointInLineExtents = True
        ElseIf CmpBE(g1.X, g2.X, Pnt.X) And CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            PointInLineExtents = True
        End If
    End Function

    Function PointOnPolyVertize(ByRef tPoly As TORTERIOArray, ByRef tPoint As OOCGeomBaseXYZR) As Boolean
        PointOnPolyVertize = False

        ' Scans the vertices with CmpPoint and stops at the first match. An empty list gives
        ' False, and an item that is not an OOCGeomBaseXYZR raises InvalidCastException to the
        ' caller, since there is no handler.
        For Each tP As OOCGeomBaseXYZR In tPoly
            If CmpPoint(tP, tPoint) Then
                PointOnPolyVertize = True
                Exit For
            End If
        Next
    End Function

    Function PointOnPolyVertizeOT(ByRef tPoly As TORTERIOArray, ByRef tPoint As OOCGeomBaseXYZR) As Boolean
        PointOnPolyVertizeOT = False

        ' Same scan as PointOnPolyVertize, but the match uses CmpPointOT instead of CmpPoint.
        For Each tP As OOCGeomBaseXYZR In tPoly
            If CmpPointOT(tP, tPoint) Then
                PointOnPolyVertizeOT = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Joins two polylines at whichever pair of their end points lies closest, reversing one or
    ''' both so the touching ends meet in the middle, and passes the joined list through
    ''' KilldoublePoints. If the closest pair is farther apart than MaxDist, the result is an empty
    ''' list that has gone through KilldoublePoints. An error after the handler is set returns
    ''' Nothing.
    ''' </summary>
    Function LineConnect(ByRef Line1 As TORTERIOArray, ByRef Line2 As TORTERIOArray, ByVal MaxDist As Double) As TORTERIOArray

        Dim tres As Integer
        Dim d1, d2 As Double
        Dim LineP1 As OOCGeom.OOCGeomBaseXYZR
        Dim LineP2 As OOCGeom.OOCGeomBaseXYZR
        Dim LineP3 As OOCGeom.OOCGeomBaseXYZR
        Dim LineP4 As OOCGeom.OOCGeomBaseXYZR

        d1 = FarEnd
        tres = -1
        ' The four end points are copied with Z forced to 0, so only the plan distance is
        ' measured, while the joined result uses the original point objects. These lines run
        ' before On Error is set, so an empty or Nothing line raises to the caller instead of
        ' returning Nothing.
        LineP1 = New OOCGeom.OOCGeomBaseXYZR(CType(Line1.Item(0), OOCGeom.OOCGeomBaseXYZR).X, CType(Line1.Item(0), OOCGeom.OOCGeomBaseXYZR).Y, 0)
        LineP2 = New OOCGeom.OOCGeomBaseXYZR(CType(Line2.Item(0), OOCGeom.OOCGeomBaseXYZR).X, CType(Line2.Item(0), OOCGeom.OOCGeomBaseXYZR).Y, 0)
        LineP3 = New OOCGeom.OOCGeomBaseXYZR(CType(Line1.Item(Line1.Count - 1), OOCGeom.OOCGeomBaseXYZR).X, CType(Line1.Item(Line1.Count - 1), OOCGeom.OOCGeomBaseXYZR).Y, 0)
        LineP4 = New OOCGeom.OOCGeomBaseXYZR(CType(Line2.Item(Line2.Count - 1), OOCGeom.OOCGeomBaseXYZR).X, CType(Line2.Item(Line2.Count - 1), OOCGeom.OOCGeomBaseXYZR).Y, 0)
        On Error GoTo NoCon
        ' The candidates are 0 start1-start2, 1 end1-end2, 2 start1-end2 and 3 end1-start2, and
        ' the strict > keeps the earlier candidate on a tie. Example: Line1 (0,0)-(5,0) and Line2
        ' (5.1,0)-(9,0) give 5.1, 4, 9 and 0.1, so case 3 wins and Line1 is followed by Line2
        ' unchanged.
        For i As Integer = 0 To 3
            Select Case i
                Case 0
                    d2 = GetDist2d(LineP1, LineP2)
                Case 1
                    d2 = GetDist2d(LineP3, LineP4)
                Case 2
                    d2 = GetDist2d(LineP1, LineP4)
                Case 3
                    d2 = GetDist2d(LineP3, LineP2)
            End Select
            If d1 > d2 Then
                tres = i
                d1 = d2
            End If
        Next

        LineConnect = New TORTERIOArray
        If d1 <= MaxDist Then
            ' Each case orders the points so the chosen pair sits at the seam. Case 0 reverses
            ' Line1 so start1 meets start2, case 1 reverses Line2 so end1 meets end2, case 2
            ' reverses both so start1 meets end2, and case 3 keeps both as given.
            Select Case tres
                Case 0
                    For i As Integer = Line1.Count - 1 To 0 Step -1
                        LineConnect.Add(Line1.Item(i))
                    Next
                    For Each p As OOCGeomBaseXYZR In Line2
                        LineConnect.Add(p)
                    Next

                Case 1
                    For Each p As OOCGeomBaseXYZR In Line1
                        LineConnect.Add(p)
                    Next
                    For i As Integer = Line2.Count - 1 To 0 Step -1
                        LineConnect.Add(Line2.Item(i))
                    Next
                Case 2
                    For i As Integer = Line1.Count - 1 To 0 Step -1
                        LineConnect.Add(Line1.Item(i))
                    Next
                    For i As Integer = Line2.Count - 1 To 0 Step -1
                        LineConnect.Add(Line2.Item(i))
                    Next

                Case 3
                    For Each p As OOCGeomBaseXYZR In Line1
                        LineConnect.Add(p)
                    Next
                    For Each p As OOCGeomBaseXYZR In Line2
                        LineConnect.Add(p)
                    Next
            End Select
        End If
        LineConnect = KilldoublePoints(LineConnect, False)
NoCon:
        If Not (Err.Number = 0) Then
            LineConnect = Nothing
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Reports whether the first segment of Line (items 0 and 1; later items are ignored) meets any
    ''' edge of Area. It uses IntersectionVector with the flags False, False, True and stops at the
    ''' first non-Nothing result. An Area with fewer than two points gives False without reading
    ''' Line.
    ''' </summary>
    Function LineIntersecPolys(ByRef Area As TORTERIOArray, ByRef Line As TORTERIOArray) As Boolean
        Dim ipp1 As OOCGeom.OOCGeomBaseXYZR
        Dim ipp2 As OOCGeom.OOCGeomBaseXYZR
        Dim tp As OOCGeom.OOCGeomBaseXYZR

        LineIntersecPolys = False
        For i As Integer = 0 To Area.Count - 2
            ipp1 = CType(Area.Item(i), OOCGeom.OOCGeomBaseXYZR)
            ipp2 = CType(Area.Item(i + 1), OOCGeom.OOCGeomBaseXYZR)
            tp = Nothing
            tp = IntersectionVector(ipp1, ipp2, CType(Line.Item(0), OOCGeom.OOCGeomBaseXYZR), CType(Line.Item(1), OOCGeom.OOCGeomBaseXYZR), False, False, True)
            If Not (tp Is Nothing) Then
                LineIntersecPolys = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Cuts Line at its points nearest to Pnt1 and Pnt2 and drops the part between them. On success
    ''' Line becomes the start up to the first cut, Line2 becomes the second cut to the end, and 1
    ''' is returned. Line2 is only written, never read. On error Line2 becomes Nothing, Line is kept
    ''' and -1 is returned.
    ''' </summary>
    Public Function LineCut(ByRef Line As TORTERIOArray, ByRef Line2 As TORTERIOArray, ByRef Pnt1 As OOCGeomBaseXYZR, ByRef Pnt2 As OOCGeomBaseXYZR) As Integer
        Dim cp1 As OOCGeomBaseXYZR = Nothing
        Dim cp2 As OOCGeomBaseXYZR = Nothing
        Dim tp1 As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0.0#, 0.0#, 0.0#)
        Dim tp2 As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0.0#, 0.0#, 0.0#)
        Dim td1 As Double = FarEnd
        Dim td2 As Double = FarEnd

        Dim ip2 As OOCGeomBaseXYZR
        Dim ip1 As OOCGeomBaseXYZR

        Dim nd1 As Double = -1
        Dim nd2 As Double = -1

        On Error GoTo OOPS

        LineCut = -1

        For i As Integer = 0 To Line.Count - 2
            ip1 = CType(Line.Item(i), OOCGeomBaseXYZR)
            ip2 = CType(Line.Item(i + 1), OOCGeomBaseXYZR)
            ' A result of -1 from NormalDist means no foot on this segment. Otherwise tp1 holds
            ' the foot point that may be kept as the best so far.
            nd1 = NormalDist(ip1, ip2, Pnt1, tp1, False)
            ' For Pnt2 the segment ends are passed in swapped order (i+1 before i); the segment
            ' index recorded is still i.
            ip2 = CType(Line.Item(i), OOCGeomBaseXYZR)
            ip1 = CType(Line.Item(i + 1), OOCGeomBaseXYZR)

            nd2 = NormalDist(ip1, ip2, Pnt2, tp2, False)
            If (nd1 <> -1) And (nd1 < td1) Then
                cp1 = tp1
                ' TempDbl carries the segment index of the best foot, which is used below to order
                ' the two cuts and slice Line.
                cp1.TempDbl = i
                td1 = nd1
            End If
            If (nd2 <> -1) And (nd2 < td2) Then
                cp2 = tp2
                cp2.TempDbl = i
                td2 = nd2
            End If
        Next
        Dim tline1 As TORTERIOArray = New TORTERIOArray
        Dim tline2 As TORTERIOArray = New TORTERIOArray

        ' If either point has no foot, both lists stay empty. Line and Line2 are then left as they
        ' are and the result stays -1.
        If (Not (cp1) Is Nothing) AndAlso (Not (cp2) Is Nothing) Then
            Dim t1 As OOCGeomBaseXYZR = Nothing
            Dim t2 As OOCGeomBaseXYZR = Nothing
            ' When both feet are on one segment, the foot nearer to that segment's start vertex is
            ' cut first. Otherwise the lower segment index comes first, so Pnt1 and Pnt2 may be
            ' given in either order.
            If cp1.TempDbl = cp2.TempDbl Then
                If GetDist2d(CType(Line.Item(CInt(cp1.TempDbl)), OOCGeomBaseXYZR), cp1) < GetDist2d(CType(Line.Item(CInt(cp1.TempDbl)), OOCGeomBaseXYZR), cp2) Then
                    t1 = cp1
                    t2 = cp2
                Else
                    t1 = cp2
                    t2 = cp1
                End If
            Else
                If cp1.TempDbl < cp2.TempDbl Then
                    t1 = cp1
                    t2 = cp2
                Else
                    t1 = cp2
                    t2 = cp1
                End If
            End If
            ' Example: for Line A,B,C with the first foot F1 on segment 0 and the second foot F2
            ' on segment 1, tline1 becomes A,F1 and tline2 becomes F2,C. The stretch F1,B,F2 is
            ' discarded.
            For i = 0 To CInt(t1.TempDbl)
                tline1.Add(Line.Item(i))
            Next
            tline1.Add(t1)

            tline2.Add(t2)
            For i = CInt(t2.TempDbl) + 1 To Line.Count - 1
                tline2.Add(Line.Item(i))
            Next
        End If
OOPS:
        If Not (Err.Number = 0) Then
            Line2 = Nothing
            LineCut = -1
            Err.Clear()
        ElseIf tline1.Count > 0 Then
            Line = KilldoublePoints(tline1, False)
            Line2 = KilldoublePoints(tline2, False)
            LineCut = 1
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns False when the absolute total turning from Loop_Val lies within PI2 plus or minus
    ''' MABaseApp.GeomTolerance. Any other total, including one near zero, is reported as a loop.
    ''' </summary>
    Public Function Loop_Find(vertizes As TORTERIOArray) As Boolean
        Dim tval As Double

        tval = Loop_Val(vertizes)
        If Math.Abs(tval) > PI2 - MABaseApp.GeomTolerance AndAlso Math.Abs(tval) < PI2 + MABaseApp.GeomTolerance Then
            Return False
        Else
            'It's a Loop
            Return True
        End If
    End Function
    ''' <summary>
    ''' Sums the signed change of edge direction from AngleFromXAxis over consecutive edges, then
    ''' adds the turn from the last edge back to the first, giving the total turning around the
    ''' outline. It needs at least two vertices, since items 0 and 1 are read directly.
    ''' </summary>
    Public Function Loop_Val(vertizes As TORTERIOArray) As Double

        Dim tval As Double
        Dim tang1 As Double
        Dim tang2 As Double

        tang1 = AngleFromXAxis(CType(vertizes.Item(0), OOCGeomBaseXYZR), CType(vertizes.Item(1), OOCGeomBaseXYZR))
        tval = 0
        For i As Integer = 0 To vertizes.Count - 2
            tang2 = AngleFromXAxis(CType(vertizes.Item(i), OOCGeomBaseXYZR), CType(vertizes.Item(cun(i, 1, 0, vertizes.Count - 1)), OOCGeomBaseXYZR))
            Dim tvalnew As Double = tang2 - tang1
            ' Each change is folded into the range PINeg to PI by one PI2 step, so a small turn
            ' across the angle wrap-around is not counted as a large turn the other way.
            If tvalnew > PI Then
                tvalnew -= PI2
            ElseIf tvalnew < PINeg Then
                tvalnew += PI2
            End If
            tval += tvalnew
            tang1 = tang2
        Next

        ' The closing term is the turn from the last edge direction, still held in tang1, back to
        ' the direction of edge 0.
        tang2 = AngleFromXAxis(CType(vertizes.Item(0), OOCGeomBaseXYZR), CType(vertizes.Item(1), OOCGeomBaseXYZR))
        Dim tvalnew2 As Double = tang2 - tang1
        If tvalnew2 > PI Then
            tvalnew2 -= PI2
        ElseIf tvalnew2 < PINeg Then
            tvalnew2 += PI2
        End If
        tval += tvalnew2

        Return tval
    End Function
    ''' <summary>
    ''' Untangles one self-crossing per pass. It finds two distinct vertices at the same position,
    ''' reverses the stretch between them, and recurses until the turning magnitude matches PI2 or
    ''' no pair is left. Outlines with three or fewer points, or whose turning already matches, come
    ''' back unchanged, and any exception returns the input.
    ''' </summary>
    Public Function Loop_Remove(Vertizes As TORTERIOArray, Clean As Boolean) As TORTERIOArray
        Try
            If Vertizes Is Nothing OrElse Vertizes.Count <= 3 Then Return Vertizes
            Dim tval1 As Double = Math.Abs(Loop_Val(Vertizes))
            If CmpVal(tval1, PI2) Then
                'No Loop
                Return Vertizes
            End If
            ' Clean clears the TempStr marks on the input points. Recursive calls pass False, so
            ' pairs already marked X by earlier passes are skipped.
            If Clean Then
                For Each ip As OOCGeomBaseXYZR In Vertizes
                    ip.TempStr = ""
                Next
            End If
            Dim retArea As TORTERIOArray = Nothing
            ' Both scans stop before the last vertex, and the first unmarked coincident pair wins.
            ' With fresh marks Cnt1 is the lower index, because the outer scan reaches the lower
            ' member of any pair first.
            For Cnt1 As Integer = 0 To Vertizes.Count - 2
                If Not ((CType(Vertizes(Cnt1), OOCGeomBaseXYZR).TempStr = "X")) Then
                    For Cnt2 As Integer = 0 To Vertizes.Count - 2
                        If Not ((CType(Vertizes(Cnt2), OOCGeomBaseXYZR).TempStr = "X")) Then
                            If (Not (Cnt2 = Cnt1)) Then
                                If CmpPoint(CType(Vertizes(Cnt1), OOCGeomBaseXYZR), CType(Vertizes(Cnt2), OOCGeomBaseXYZR)) Then
                                    If Cnt1 > Cnt2 Then
                                        TORTERIOMessaging.MessageAdd2("Fehler beim auflösen von Loops.(Cnt1>Cnt2)")
                                    End If
                                    CType(Vertizes(Cnt1), OOCGeomBaseXYZR).TempStr = "X"
                                    CType(Vertizes(Cnt2), OOCGeomBaseXYZR).TempStr = "X"
                                    Dim VertArea1 As New TORTERIOArray
                                    Dim VertArea2 As New TORTERIOArray
                                    Dim VertArea3 As New TORTERIOArray
                                    ' Example: a coincident pair at 2 and 5 gives 0,1,2, then 4,3
                                    ' reversed, then 5 onward. The loop between the pair is thus
                                    ' walked the other way, and its turning counts with the
                                    ' opposite sign.
                                    For Cnt3 As Integer = 0 To Cnt1
                                        VertArea1.Add(Vertizes(Cnt3))
                                    Next
                                    For Cnt3 As Integer = Cnt1 + 1 To Cnt2 - 1
                                        VertArea2.Add(Vertizes(Cnt3))
                                    Next
                                    For Cnt3 As Integer = Cnt2 To Vertizes.Count - 1
                                        VertArea3.Add(Vertizes(Cnt3))
                                    Next
                                    VertArea2.Reverse()
                                    retArea = New TORTERIOArray
                                    For i As Integer = 0 To VertArea1.Count - 1
                                        retArea.AddP(CType(VertArea1.Item(i), OOCGeomBaseXYZR))

                                    Next
                                    For i As Integer = 0 To VertArea2.Count - 1
                                        retArea.AddP(CType(VertArea2.Item(i), OOCGeomBaseXYZR))
                                    Next
                                    For i As Integer = 0 To VertArea3.Count - 1
                                        retArea.AddP(CType(VertArea3.Item(i), OOCGeomBaseXYZR))
                                    Next
                                End If
                            End If
                            If Not (retArea Is Nothing) Then Exit For
                        End If
                    Next
                    If Not (retArea Is Nothing) Then Exit For
                End If
            Next

            ' When no unmarked coincident pair is found, a message is queued and the input is
            ' returned unchanged.
            If retArea Is Nothing Then
                TORTERIOMessaging.MessageAdd2("Loop konnte nicht gefunden werden.")
                Return Vertizes
            End If
            ' The rebuilt outline is kept if it has no loop left or its turning is smaller.
            ' Otherwise the original is searched again, and the X marks steer that search to
            ' another pair.
            Dim tval2 As Double = Math.Abs(Loop_Val(retArea))
            If CmpVal(tval2, PI2) Then
                'No Loop
                Return retArea
            ElseIf tval2 < tval1 Then
                'Outside
                Return Loop_Remove(retArea, False)
            Else
                'Inside
                Return Loop_Remove(Vertizes, False)
            End If
        Catch ex As Exception
            Return Vertizes
        End Try
    End Function


    ''' <summary>
    ''' Cuts tArea with tLine through AreaCut. When child polygons (OOCGeomPoly items) are given,
    ''' each resulting area is cut further around them, and any area for which IsInOnArea holds with
    ''' some child's vertices is then left out. Duplicate areas are removed last with
    ''' KillDoubleAreasVert.
    ''' </summary>
    Function AreaCutWChilds(ByRef tArea As TORTERIOArray, ByRef tLine As TORTERIOArray, Optional ByRef ChildstoCut As TORTERIOArray = Nothing) As TORTERIOArray
        Dim retAreas As TORTERIOArray = Nothing
        Dim draftareas As TORTERIOArray
        Dim tlastarea As TORTERIOArray
        draftareas = AreaCut(tArea, tLine, ChildstoCut, False, False, 0)
        debugcolorcount = 1
        If Not (ChildstoCut Is Nothing) AndAlso Not (draftareas Is Nothing) AndAlso ChildstoCut.Count > 0 Then
            Dim cnt As Integer = 0
            For Each ia As TORTERIOArray In draftareas

                AddDrawAlignmentPoints(ia, ChildstoCut, "")
                Debug.Print(CStr(cnt))
                ' An empty or Nothing result from CutAreasfromPoly means no child cut this area,
                ' so the area itself is kept; otherwise its pieces replace it.
                tlastarea = CutAreasfromPoly(ia, ChildstoCut, 0)
                cnt += 1
                If retAreas Is Nothing Then retAreas = New TORTERIOArray
                If Not (tlastarea Is Nothing) AndAlso tlastarea.Count > 0 Then
                    For Each ta As TORTERIOArray In tlastarea
                        retAreas.Add(ta)
                    Next
                Else
                    retAreas.Add(ia)
                End If
            Next
            'nun noch auf Eigeninschluß prüfen
            Dim newflaggedarea As TORTERIOArray = Nothing

            newflaggedarea = New TORTERIOArray
            For Each inArea As TORTERIOArray In retAreas
                Dim tfreeArea As Boolean = False
                For Each tca As OOCGeomPoly In ChildstoCut
                    If IsInOnArea(tca.Vertizes, inArea, Nothing) Then
                        tfreeArea = True
                        Exit For
                    End If
                Next
                If Not (tfreeArea) Then
                    newflaggedarea.Add(inArea)
                End If
            Next
            retAreas = newflaggedarea
        Else
            retAreas = draftareas
        End If
        Dim igone As TORTERIOArray = Nothing
        draftareas = KillDoubleAreasVert(retAreas, igone, Nothing)
        Return draftareas

    End Function

    ''' <summary>
    ''' Recursively splits tArea by each child whose extents PossibleCut matches against the area's
    ''' bounding box. It returns the pieces, or an empty list when no child cuts the area.
    ''' </summary>
    Private Function CutAreasfromPoly(tArea As TORTERIOArray, tChilds As TORTERIOArray, Optional Depth As Integer = 0) As TORTERIOArray
        Dim retAreas As TORTERIOArray = New TORTERIOArray

        Dim tflag As Boolean = False
        MABaseApp.EventStarter_DebugDrawPoly(tArea, 6)
        If Depth > 200 Then
            Depth = Depth
        End If
        ' Loops and spikes are removed first, so the extents and cuts work on a cleaned outline.
        tArea = Loop_Remove(tArea, True)
        tArea = RemoveSpikesFromPoly(tArea, True)

        ' Items 0 and 1, then items 2 and 3 of the extents array become the two corner points of
        ' the box that PossibleCut compares with each child's Extents.
        Dim tex() As Double = GetAreaExtents(tArea)
        Dim atArea As TORTERIOArray = New TORTERIOArray
        atArea.AddP(New OOCGeomBaseXYZR(tex(0), tex(1), 0))
        atArea.AddP(New OOCGeomBaseXYZR(tex(2), tex(3), 0))

        For Each tchildPoly As OOCGeomPoly In tChilds
            If PossibleCut(atArea, tchildPoly.Extents) Then
                Dim tareas As TORTERIOArray = AreaCut(tArea, tchildPoly.Vertizes, Nothing, False, False, 0)
                ' A cut counts only when AreaCut returns more than one piece. Each piece is then
                ' split again by SelfCut, and it stays whole when SelfCut yields fewer than two
                ' parts.
                If Not (tareas Is Nothing) AndAlso tareas.Count > 1 Then
                    Dim tareas2 As TORTERIOArray = New TORTERIOArray
                    For Each subarea As TORTERIOArray In tareas
                        Dim t2 As TORTERIOArray = SelfCut(subarea)
                        If Not (t2 Is Nothing) AndAlso t2.Count > 1 Then
                            For Each obj As TORTERIOArray In t2
                                tareas2.Add(obj)
                            Next
                        Else
                            tareas2.Add(subarea)
                        End If
                    Next
                    tareas = tareas2
                    For Each tar As TORTERIOArray In tareas
                        ' Pieces equal to the current area (cmpArea) are skipped, as are pieces
                        ' for which IsInOnArea holds with the child's vertices. Every other piece
                        ' is cleaned and cut again with all children at Depth + 1.
                        If Not cmpArea(tar, tArea) Then
                            tar = Loop_Remove(tar, True)
                            tar = RemoveSpikesFromPoly(tar, True)
                            If Not (tar Is Nothing) AndAlso Not (IsInOnArea(tchildPoly.Vertizes, tar, Nothing)) Then
                                Dim tcutareas As TORTERIOArray = CutAreasfromPoly(tar, tChilds, Depth + 1)
                                If Not (tcutareas Is Nothing) AndAlso tcutareas.Count > 0 Then
                                    For Each tcar As TORTERIOArray In tcutareas
                                        tar = RemoveSpikesFromPoly(tcar, True)
                                        ' Each returned piece is recursed once more. A piece with
                                        ' no further cuts is kept as it is; otherwise its parts
                                        ' are kept after Loop_Remove.
                                        Dim tcutareas2 As TORTERIOArray = CutAreasfromPoly(tcar, tChilds, Depth + 1)
                                        If tcutareas2 Is Nothing OrElse tcutareas2.Count = 0 Then
                                            retAreas.Add(tcar)
                                        Else
                                            For Each tccar As TORTERIOArray In tcutareas2
                                                retAreas.Add(Loop_Remove(tccar, True))
                                            Next
                                        End If
                                    Next
                                    ' Once a child has produced recursive pieces, the remaining
                                    ' children are not tried at this level, since the recursive
                                    ' calls already received the full child list.
                                    tflag = True
                                Else
                                    retAreas.Add(tar)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If tflag Then
                Exit For
            End If
        Next

        ' Zero areas are dropped, then duplicates are removed with KillDoubleAreasVert, which also
        ' receives the child list.
        retAreas = KillZeroAreas(retAreas)
        Return KillDoubleAreasVert(retAreas, tChilds, Nothing)
    End Function

    ''' <summary>
    ''' Splits a polyline at each vertex that matches (CmpPoint) any point of CutLine and returns a
    ''' list of pieces built from cloned points, where a cut vertex ends one piece and starts the
    ''' next. With no match the result is a one-item list holding TArc, and any exception gives
    ''' Nothing.
    ''' </summary>
    Public Function ArcCut(TArc As TORTERIOArray, CutLine As TORTERIOArray) As TORTERIOArray
        Try
            Dim flag As Boolean = False
            For i = 0 To TArc.Count - 1
                For j = 0 To CutLine.Count - 1
                    If CmpPoint(CType(TArc(i), OOCGeomBaseXYZR), CType(CutLine(j), OOCGeomBaseXYZR)) Then
                        ' Marks are written onto the input points; the split below clears them
                        ' again.
                        CType(TArc(i), OOCGeomBaseXYZR).TempStr = "CUT"
                        flag = True
                    End If
                Next
            Next
            If Not flag Then
                Dim ret1 As New TORTERIOArray()
                ret1.Add(TArc)
                Return ret1
            End If

            Dim tarc1 As TORTERIOArray = New TORTERIOArray
            Dim ret As TORTERIOArray = New TORTERIOArray

            ' Example: TArc A,B,C,D,E with C on CutLine gives [A,B,C] and [C,D,E]. A match at the
            ' first or last vertex yields a piece holding only that point.
            For i = 0 To TArc.Count - 1
                tarc1.AddP(CType(TArc(i), OOCGeomBaseXYZR).Clone())
                If CType(TArc(i), OOCGeomBaseXYZR).TempStr = "CUT" Then
                    CType(TArc(i), OOCGeomBaseXYZR).TempStr = ""
                    ret.Add(tarc1)
                    tarc1 = New TORTERIOArray
                    tarc1.AddP(CType(TArc(i), OOCGeomBaseXYZR).Clone())
                End If
            Next
            ret.Add(tarc1)
            Return ret
        Catch
            Return Nothing
        End Try
    End Function

End Module
End Namespace
