' Splits a polygon outline, held as a TORTERIOArray of OOCGeomBaseXYZR points, along a cut line.
' AreaCut finds where the line meets the outline: line-segment crossings when doCutting is set,
' shared vertices otherwise. It tags each cut point with its outline index in TempDbl and its
' cut-line segment index in TempStr, and FilterUseLessCutPnts then thins the points using those
' tags. AreaCut takes the first pair of consecutive cut points whose connecting stretch runs
' inside the area, checked by a midpoint test or by LineGoesTrueArea, and hands it to the
' four-argument AreaCut overload. It self-cuts the resulting pieces and recurses on each with the
' same line, and counts splits in AreaCutCount.
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel.M_Math
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System

Namespace OOCKernel
Partial Public Module M_Math

    ''' <summary>
    ''' Raised by one each time AreaCut splits an area, across all calls and recursion levels;
    ''' nothing in this file reads or resets it.
    ''' </summary>
    Private AreaCutCount As Integer

    ''' <summary>
    ''' Drops cut points whose outline index (TempDbl) and cut-line segment index (TempStr) are both
    ''' within one step of the previous reference point, wrapping at PntCnt1 and pntCnt2. It keeps
    ''' each point that jumps further, together with the reference point just before it. The input
    ''' is returned unchanged when it has fewer than three points, when nothing survives, when the
    ''' result would be longer than the input, or when an exception occurs.
    ''' </summary>
    Public Function FilterUseLessCutPnts(ByVal CutPnts As TORTERIOArray, ByVal PntCnt1 As Integer, ByVal pntCnt2 As Integer, ByVal closedCutLine As Boolean) As TORTERIOArray
        Try
            If CutPnts.Count < 3 Then
                Return CutPnts
            End If

            Dim newcutpts As New TORTERIOArray
            Dim lastneededpnt As OOCGeomBaseXYZR
            ' A closed cut line compares its first point with the last one, because the two are
            ' neighbours across the closure. An open line starts from a copy of point 0, so point
            ' 0 itself always counts as a neighbour and only becomes the reference.
            If closedCutLine Then
                lastneededpnt = New OOCGeomBaseXYZR(DirectCast(CutPnts(CutPnts.Count - 1), OOCGeomBaseXYZR).X, DirectCast(CutPnts(CutPnts.Count - 1), OOCGeomBaseXYZR).Y, 0)
                lastneededpnt.TempDbl = DirectCast(CutPnts(CutPnts.Count - 1), OOCGeomBaseXYZR).TempDbl
                lastneededpnt.TempStr = DirectCast(CutPnts(CutPnts.Count - 1), OOCGeomBaseXYZR).TempStr
            Else
                lastneededpnt = New OOCGeomBaseXYZR(DirectCast(CutPnts(0), OOCGeomBaseXYZR).X, DirectCast(CutPnts(0), OOCGeomBaseXYZR).Y, 0)
                lastneededpnt.TempDbl = DirectCast(CutPnts(0), OOCGeomBaseXYZR).TempDbl
                lastneededpnt.TempStr = DirectCast(CutPnts(0), OOCGeomBaseXYZR).TempStr
            End If

            Dim ori1 As Integer
            Dim ori2 As Integer
            For i As Integer = 0 To CutPnts.Count - 1
                ' The differences are stored in Integers, so fractional tag values are rounded by
                ' VB's conversion before the adjacency test.
                ori1 = Math.Abs(lastneededpnt.TempDbl - DirectCast(CutPnts(i), OOCGeomBaseXYZR).TempDbl)
                ori2 = Math.Abs(lastneededpnt.TempStr - DirectCast(CutPnts(i), OOCGeomBaseXYZR).TempStr)

                ' The upper bound catches wrap-around. With PntCnt1 = 10, outline indices 9 and 0
                ' give ori1 = 9 ≥ 9, so they count as neighbours, just as 3 and 4 do.
                If (ori1 <= 1 OrElse ori1 >= PntCnt1 - 1) AndAlso (ori2 <= 1 OrElse ori2 >= pntCnt2 - 1) Then
                    lastneededpnt = DirectCast(CutPnts(i), OOCGeomBaseXYZR)
                Else
                    ' The reference point is added only if it isn't already the last kept point,
                    ' so a run of far jumps doesn't store each intermediate point twice.
                    If newcutpts.Count = 0 OrElse Not CmpPoint(DirectCast(newcutpts(newcutpts.Count - 1), OOCGeomBaseXYZR), lastneededpnt) Then
                        newcutpts.AddP(lastneededpnt)
                    End If
                    newcutpts.AddP(DirectCast(CutPnts(i), OOCGeomBaseXYZR))
                    lastneededpnt = DirectCast(CutPnts(i), OOCGeomBaseXYZR)
                End If
            Next

            If newcutpts Is Nothing OrElse newcutpts.Count = 0 Then
                Return CutPnts
            End If

            ' If the kept list ends where it starts, the first copy is removed so the closure
            ' point appears once.
            If CmpPoint(DirectCast(newcutpts(0), OOCGeomBaseXYZR), DirectCast(newcutpts(newcutpts.Count - 1), OOCGeomBaseXYZR)) Then
                newcutpts.RemoveAt(0)
            End If

            If newcutpts.Count > CutPnts.Count Then
                Return CutPnts
            End If

            Return newcutpts
        Catch ex As Exception
            ' After logging, control falls through to return the unfiltered input.
            MessageAdd2("Error while filtering Cutpolys.", ex, TORTERIOMessaging.MsgTypes.err, False, Nothing)
        End Try
        Return CutPnts
    End Function

    ''' <summary>
    ''' Finds an inside stretch of uLine between two cut points, splits the area there, and recurses
    ''' on the pieces. Both arrays are cloned first, so the ByRef arguments are only read. It
    ''' returns Nothing when no usable pair exists or when a runtime error occurs. Otherwise it
    ''' returns the collected pieces that match the line or the area, plus any piece that a deeper
    ''' call could not cut further.
    ''' </summary>
    Public Function AreaCut(ByRef uArea As TORTERIOArray, ByRef uLine As TORTERIOArray, Optional ByVal ChildstoCut As TORTERIOArray = Nothing, Optional ByVal allchilds As Boolean = False, Optional ByVal doCutting As Boolean = False, Optional ByVal Depth As Integer = 0) As TORTERIOArray
        Dim AreaClone As TORTERIOArray, HelpLine As TORTERIOArray = Nothing
        Dim cutPntArray As TORTERIOArray = Nothing, cutTempArray As TORTERIOArray, newAreas As TORTERIOArray, TurnArray As TORTERIOArray
        AreaClone = uArea.ClonePAr
        HelpLine = uLine.ClonePAr
        cutPntArray = New TORTERIOArray
        cutTempArray = New TORTERIOArray
        TurnArray = New TORTERIOArray
        Dim tempCutPnt As OOCGeomBaseXYZR
        Dim i As Integer
        Dim j As Integer
        Dim abstand As Integer
        Dim fromIndex As Integer
        ' True when the cut line is closed (first and last points coincide). It decides index
        ' wrapping in the angle matching and is passed to VertizesBetween.
        Dim laufrichtungistgleich As Boolean = CmpPoint(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR))

        Dim cutSuccess As Integer

        Dim tAreaExts As TORTERIOArray = New TORTERIOArray
        Dim tExtents As Double()

        ' The bounding box, stored as a min and a max point, is handed to every PointInArea and
        ' PointOnArea call as a precomputed extent.
        tExtents = GetAreaExtents(AreaClone)
        tAreaExts.AddP(New OOCGeomBaseXYZR(tExtents(0), tExtents(1), 0))
        tAreaExts.AddP(New OOCGeomBaseXYZR(tExtents(2), tExtents(3), 0))

        ' Any runtime error from here jumps to AreaCutError, which turns the result into Nothing.
        On Error GoTo AreaCutError
        AreaCut = Nothing
        Dim rotationcount As Integer = 0

        '' Zunächst das problem mit doppelpunkten am ende der Startlinie bevor abgeschnittten wird beheben!
        If MABaseApp.GeomTolerance > GetDist2d(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR)) Then


            ' For a closed line, the points shift left while the start point lies strictly inside
            ' the area, so the scan begins at a vertex on or outside the outline. Each step copies
            ' the new first point to the end to keep the ring closed: [A,B,C,A] becomes [B,C,A,B].
            ' At most Count steps run, so a line that lies wholly inside stops turning.
            While CBool(IIf(PointInArea(DirectCast(HelpLine(0), OOCGeomBaseXYZR), AreaClone, tAreaExts) = 1, True, False)) AndAlso _
                    Not PointOnArea(AreaClone, DirectCast(HelpLine(0), OOCGeomBaseXYZR), False, tAreaExts) AndAlso _
                    rotationcount < HelpLine.Count

                For j = 1 To HelpLine.Count - 1
                    HelpLine(j - 1) = HelpLine(j)
                Next
                HelpLine(HelpLine.Count - 1) = HelpLine(0)
                rotationcount += 1
            End While
        End If
        Dim testschnitt As String = ""
        ' Each cut-line vertex yields at most one cut point, tagged with the outline index j and
        ' the line segment index i.
        For i = 0 To HelpLine.Count - 1
            testschnitt = ""
            tempCutPnt = Nothing
            For j = 0 To AreaClone.Count - 1
                If doCutting Then
                    ' The first crossing of this cut-line segment is kept; later edges it
                    ' misses must not overwrite it.
                    If tempCutPnt Is Nothing Then
                        ' Both index pairs wrap with Mod, so the closing edge from the last
                        ' outline vertex back to vertex 0 and the last line segment are tested
                        ' too.
                        tempCutPnt = IntersectionVector(DirectCast(AreaClone(j), OOCGeomBaseXYZR), DirectCast(AreaClone((j + 1) Mod AreaClone.Count), OOCGeomBaseXYZR), DirectCast(HelpLine(i), OOCGeomBaseXYZR), DirectCast(HelpLine((i + 1) Mod HelpLine.Count), OOCGeomBaseXYZR), False, False, True)
                        ' Like a shared vertex below, the crossing carries the outline edge and
                        ' cut-line segment it lies on.
                        If tempCutPnt IsNot Nothing Then tempCutPnt.TempDbl = j : tempCutPnt.TempStr = i.ToString
                    End If
                Else
                    ' Shared-vertex mode: a cut point is only a vertex present in both the outline
                    ' and the line.
                    If CmpPoint(DirectCast(AreaClone(j), OOCGeomBaseXYZR), DirectCast(HelpLine(i), OOCGeomBaseXYZR)) Then
                        ' The shared vertex counts unless the line and outline run on together on
                        ' both sides. It is taken when both next vertices exist and differ, or
                        ' both previous vertices exist and differ. A vertex at the end of either
                        ' array with equal previous vertices is skipped.
                        If Not (j >= AreaClone.Count - 1 OrElse i >= HelpLine.Count - 1 OrElse CmpPoint(DirectCast(AreaClone(j + 1), OOCGeomBaseXYZR), DirectCast(HelpLine(i + 1), OOCGeomBaseXYZR))) OrElse (j > 0 AndAlso i > 0 AndAlso Not CmpPoint(DirectCast(AreaClone(j - 1), OOCGeomBaseXYZR), DirectCast(HelpLine(i - 1), OOCGeomBaseXYZR))) Then
                            tempCutPnt = Nothing
                            tempCutPnt = New OOCGeomBaseXYZR(DirectCast(AreaClone(j), OOCGeomBaseXYZR).X, DirectCast(AreaClone(j), OOCGeomBaseXYZR).Y, DirectCast(AreaClone(j), OOCGeomBaseXYZR).Z, DirectCast(AreaClone(j), OOCGeomBaseXYZR).Rotation)
                            tempCutPnt.TempDbl = j
                            tempCutPnt.TempStr = i.ToString
                            ' Every matching outline index is collected here, while tempCutPnt
                            ' keeps the last match. A line vertex can repeat on the outline, as at
                            ' its closing vertex.
                            testschnitt += j & ";"
                        End If
                    End If
                End If

            Next
            If Not tempCutPnt Is Nothing Then
                If testschnitt.EndsWith(";") Then testschnitt = testschnitt.Remove(testschnitt.Length - 1)
                ' In crossing mode testschnitt stays empty, so Split yields one element and the
                ' angle matching below never runs.
                Dim varistände As String() = testschnitt.Split(";"c)
                If varistände.Length > 1 Then
                    Dim kleinsterAbstand As Integer = -1
                    Dim gröstedifferenz As Double = Double.MaxValue
                    For k As Integer = 0 To varistände.Length - 1
                        ' For each candidate outline index, the angles run from the cut point to
                        ' two outline vertices picked through cun around that index. These are
                        ' then compared with the angles to the previous and next cut-line
                        ' vertices.
                        Dim angleCutHelpLine As Double = AngleFromXAxis(tempCutPnt, DirectCast(AreaClone(cun(CInt(varistände(k)), -1, 1, AreaClone.Count - 2)), OOCGeomBaseXYZR))
                        Dim angleCutHelpLineBefore As Double = AngleFromXAxis(tempCutPnt, DirectCast(AreaClone(cun(CInt(varistände(k)), 1, 0, AreaClone.Count - 2)), OOCGeomBaseXYZR))

                        Dim laufnumber As Integer = i - 1
                        Dim lastlaufnumber As Integer = i + 1
                        ' On a closed cut line the last vertex repeats the first. So the neighbour
                        ' before index 0 is Count-2 and the one after the end is 1. On an open
                        ' line a missing neighbour's terms count 0 in both pairings, so only the
                        ' existing neighbour decides.
                        If laufrichtungistgleich Then
                            If laufnumber < 0 Then laufnumber = HelpLine.Count - 2
                            If lastlaufnumber > HelpLine.Count - 1 Then lastlaufnumber = 1
                        Else
                            If laufnumber < 0 Then laufnumber = -1
                            If lastlaufnumber > HelpLine.Count - 1 Then lastlaufnumber = -1

                        End If

                        Dim angleCutHelpLineAfter As Double
                        If lastlaufnumber >= 0 Then
                            angleCutHelpLineAfter = AngleFromXAxis(tempCutPnt, DirectCast(HelpLine(lastlaufnumber), OOCGeomBaseXYZR))
                        Else
                            angleCutHelpLineAfter = Double.MaxValue
                        End If
                        Dim lastHelpLineAng As Double
                        If laufnumber >= 0 Then
                            lastHelpLineAng = AngleFromXAxis(tempCutPnt, DirectCast(HelpLine(laufnumber), OOCGeomBaseXYZR))
                        Else
                            lastHelpLineAng = Double.MaxValue
                        End If

                        ' Two pairings are tried: outline side A against the line's previous
                        ' vertex plus side B against its next, and the crossed pairing. The
                        ' smaller sum is kept, so the direction of travel along either path does
                        ' not matter.
                        Dim asw1 As Double = Math.Abs(angleCutHelpLine - lastHelpLineAng)
                        Dim asw2 As Double = Math.Abs(angleCutHelpLineBefore - angleCutHelpLineAfter)
                        Dim asw3 As Double = Math.Abs(angleCutHelpLine - angleCutHelpLineAfter)
                        Dim asw4 As Double = Math.Abs(angleCutHelpLineBefore - lastHelpLineAng)
                        If laufnumber < 0 Then asw1 = 0 : asw4 = 0
                        If lastlaufnumber < 0 Then asw2 = 0 : asw3 = 0
                        Dim differenz As Double
                        ' Example: asw1=10, asw2=20, asw3=5, asw4=40 gives 30 against 45, so
                        ' differenz = 30 from the first pairing.
                        If asw1 + asw2 > asw3 + asw4 Then
                            differenz = asw3 + asw4
                        Else
                            differenz = asw1 + asw2
                        End If

                        If differenz < gröstedifferenz Then
                            gröstedifferenz = differenz
                            kleinsterAbstand = CInt(varistände(k))
                        End If
                    Next
                    ' The outline index whose neighbourhood best matches the line's direction
                    ' replaces the last match as the cut point's TempDbl.
                    tempCutPnt.TempDbl = kleinsterAbstand
                End If

                cutPntArray.Add(tempCutPnt)
                tempCutPnt = Nothing
            End If
        Next

        Dim lcount As Integer
        cutSuccess = -1
        cutTempArray = Nothing
        ' test für unselfcutt !!
        If cutPntArray.Count > 1 Then

            ' A closed line can report the same cut point at its start and end. The trailing copy
            ' is removed unless that point is the line's own start vertex.
            If CmpPoint(DirectCast(cutPntArray(0), OOCGeomBaseXYZR), DirectCast(cutPntArray(cutPntArray.Count - 1), OOCGeomBaseXYZR)) AndAlso Not CmpPoint(DirectCast(cutPntArray(0), OOCGeomBaseXYZR), DirectCast(HelpLine(0), OOCGeomBaseXYZR)) Then
                cutPntArray.RemoveAt(cutPntArray.Count - 1)
            End If
        End If


        ' Filtering uses the TempDbl/TempStr tags set above, so it must run after the scan and
        ' before pairing.
        cutPntArray = FilterUseLessCutPnts(cutPntArray, AreaClone.Count, HelpLine.Count, CmpPoint(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR)))

        ' A closed line also pairs the last cut point with the one cun returns after it; an open
        ' line stops one pair earlier.
        For lcount = 0 To cutPntArray.Count - CInt(IIf(CmpPoint(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR)), 1, 2))
            ' The two cut points lie on neighbouring line segments, or on the last and first
            ' segments of a closed line, whose last segment index is Count-2. Here only the
            ' straight midpoint between them is tested, and cutTempArray is left Nothing.
            If CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr) = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - 1 OrElse _
            (CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr) = HelpLine.Count - 2 AndAlso CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) = 0) Then

                cutTempArray = New TORTERIOArray
                cutTempArray = Nothing
                Dim tempmiddle As OOCGeomBaseXYZR = GetMidPoint(DirectCast(cutPntArray(lcount), OOCGeomBaseXYZR), DirectCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR))
                ' The midpoint must be inside the area (PointInArea = 1) and on neither the
                ' outline nor one of its vertices.
                If PointInArea(tempmiddle, AreaClone, tAreaExts) = 1 AndAlso _
                        Not PointOnAreaOT(AreaClone, tempmiddle, False, tAreaExts) AndAlso _
                        Not PointOnPolyVertizeOT(AreaClone, tempmiddle) Then
                    cutSuccess = lcount
                    Exit For
                End If
            Else
                ' Otherwise take the cut-line vertices between the two cut points and check that
                ' path. The sign of the index difference gives the direction, and j becomes the
                ' first vertex after fromIndex. For indices 2 and 5, j = 3.
                j = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr)
                fromIndex = CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr)
                abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr)
                ' The last pair closes the ring, so its direction flips. From segment 5 to segment
                ' 1, j = 1 - 5 = -4 becomes 4, so the walk starts at vertex 6 and goes forward.
                If lcount = cutPntArray.Count - 1 Then _
                    j *= -1

                If j > 0 Then
                    j = fromIndex + 1
                ElseIf j < 0 Then
                    j = fromIndex - 1
                Else
                    j = 0
                End If

                ' The line vertices between the two cut points are checked; the first pair whose
                ' stretch passes through the area wins, and cutTempArray keeps that stretch for
                ' the split.
                cutTempArray = VertizesBetween(HelpLine, fromIndex, abstand, j, False, laufrichtungistgleich, True)
                If LineGoesTrueArea(cutTempArray, AreaClone, tAreaExts) Then
                    cutSuccess = lcount
                    Exit For
                End If
            End If
        Next

        ' Second pass after no pair succeeded: each pair is retried, with closed lines also tried
        ' along the path taken backwards.
        If cutSuccess = -1 Then
            ' auch andersrum testen
            ' Liniestückt umgedreht testen
            cutTempArray = Nothing

            For lcount = 0 To cutPntArray.Count - CInt(IIf(CmpPoint(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR)), 1, 2))

                ' Unlike the first pass, this adjacency test has no wrap clause, so the Count-2 to
                ' 0 pair goes to the path branch.
                If (CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr) = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - 1) Then

                    cutTempArray = New TORTERIOArray
                    cutTempArray = Nothing
                    Dim tempmiddle As OOCGeomBaseXYZR = GetMidPoint(DirectCast(cutPntArray(lcount), OOCGeomBaseXYZR), DirectCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR))
                    If PointInArea(tempmiddle, AreaClone, tAreaExts) = 1 AndAlso _
                            Not PointOnAreaOT(AreaClone, tempmiddle, False, tAreaExts) AndAlso _
                            Not PointOnPolyVertizeOT(AreaClone, tempmiddle) Then
                        cutSuccess = lcount
                        Exit For
                    End If

                    ' On a closed line the path is also taken from the next cut point back to this
                    ' one.
                    If CmpPoint(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR)) Then

                        abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr)

                        ' abstand becomes the vertex one step past the next point's segment in the
                        ' direction of travel. From segment 2 to 5 it is 6; from 5 to 2 it is 1.
                        If abstand > 0 Then
                            abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) + 1
                        ElseIf abstand < 0 Then
                            abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - 1
                        Else
                            abstand = 0
                        End If

                        cutTempArray = VertizesBetween(HelpLine, CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr), CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr), abstand, False, laufrichtungistgleich, True)
                        ' The backwards path is reversed before the inside test.
                        cutTempArray.Reverse()
                        If LineGoesTrueArea(cutTempArray, AreaClone, tAreaExts) Then
                            cutSuccess = lcount
                            Exit For
                        End If
                    End If
                Else

                    ' The forward path is recomputed without the sign flip the first pass applied
                    ' to the last pair.
                    j = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr)

                    If j > 0 Then
                        j = CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr) + 1
                    ElseIf j < 0 Then
                        j = CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr) - 1
                    Else
                        j = 0
                    End If

                    cutTempArray = VertizesBetween(HelpLine, CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr), CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr), j, False, laufrichtungistgleich, True)
                    If LineGoesTrueArea(cutTempArray, AreaClone, tAreaExts) Then
                        cutSuccess = lcount
                        Exit For
                    End If

                    If CmpPoint(DirectCast(HelpLine(0), OOCGeomBaseXYZR), DirectCast(HelpLine(HelpLine.Count - 1), OOCGeomBaseXYZR)) Then

                        abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr)

                        If abstand > 0 Then
                            abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) + 1
                        ElseIf abstand < 0 Then
                            abstand = CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr) - 1
                        Else
                            abstand = 0
                        End If

                        cutTempArray = VertizesBetween(HelpLine, CInt(TryCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR).TempStr), CInt(TryCast(cutPntArray(lcount), OOCGeomBaseXYZR).TempStr), abstand, False, laufrichtungistgleich, True)
                        ' When the backwards path has fewer than two points, the straight midpoint
                        ' is tested instead.
                        If Not cutTempArray Is Nothing AndAlso cutTempArray.Count > 1 Then
                            cutTempArray.Reverse()
                            If LineGoesTrueArea(cutTempArray, AreaClone, tAreaExts) Then
                                cutSuccess = lcount
                                Exit For
                            End If
                        Else
                            Dim tempmiddle As OOCGeomBaseXYZR = GetMidPoint(DirectCast(cutPntArray(lcount), OOCGeomBaseXYZR), DirectCast(cutPntArray(cun(lcount, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR))
                            If PointInArea(tempmiddle, AreaClone, tAreaExts) = 1 AndAlso _
                                                      Not PointOnArea(AreaClone, tempmiddle, False, tAreaExts) AndAlso _
                                                      Not PointOnPolyVertizeOT(AreaClone, tempmiddle) Then
                                cutSuccess = lcount
                                Exit For
                            End If
                        End If

                    End If
                End If
            Next
        End If


        ' Reached only when neither pass found a pair; AreaCut still holds Nothing here.
        If cutSuccess = -1 Then Return AreaCut


        If cutPntArray IsNot Nothing AndAlso cutPntArray.Count > 1 Then

            ' The split receives the two chosen cut points, and also the stretch of line between
            ' them when a path test succeeded.
            If cutTempArray IsNot Nothing AndAlso cutTempArray.Count > 0 Then

                newAreas = AreaCut(AreaClone, DirectCast(cutPntArray(cutSuccess), OOCGeomBaseXYZR), DirectCast(cutPntArray(cun(cutSuccess, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR), cutTempArray)
            Else

                newAreas = AreaCut(AreaClone, DirectCast(cutPntArray(cutSuccess), OOCGeomBaseXYZR), DirectCast(cutPntArray(cun(cutSuccess, 1, 0, cutPntArray.Count - 1)), OOCGeomBaseXYZR), Nothing)

            End If


            ' KillDoubleAreasVert processes the new pieces before they are counted and self-cut.
            newAreas = KillDoubleAreasVert(newAreas, Nothing, Nothing)
            AreaCutCount += 1

            If newAreas IsNot Nothing AndAlso newAreas.Count > 0 Then
                Dim nareas As New TORTERIOArray
                ' A piece that SelfCut breaks into two or more parts is replaced by those parts;
                ' otherwise the piece is kept as it is.
                For Each areele As TORTERIOArray In newAreas
                    Dim iareles As TORTERIOArray = SelfCut(areele)
                    If iareles Is Nothing OrElse iareles.Count <= 1 Then
                        nareas.Add(areele)
                    Else
                        For Each ele As TORTERIOArray In iareles
                            nareas.Add(ele)
                        Next
                    End If
                    newAreas = nareas
                Next
            End If

            If newAreas IsNot Nothing AndAlso newAreas.Count > 0 Then

                For Each ele As TORTERIOArray In newAreas
                    debugcolorcount += 1
                    ' Each piece is corrected and cleared of double points before its area is
                    ' measured.
                    PolygonVertizesCorrection(ele)
                    ele = KilldoublePoints(ele, False)
                    ' Pieces with area at or below GeomTolerance are dropped without being added.
                    If CalcArea(ele) > MABaseApp.GeomTolerance Then

                        ' A piece equal to the cut line or to the area just cut is final, so the
                        ' recursion stops there.
                        If cmpArea(ele, HelpLine) OrElse cmpArea(ele, AreaClone) Then
                            If AreaCut Is Nothing Then AreaCut = New TORTERIOArray
                            AreaCut.Add(ele)

                        Else

                            Dim newPieces As TORTERIOArray = Nothing
                            ' Every other piece is cut again with the whole help line. ChildstoCut
                            ' and doCutting carry over, and allchilds is reset.
                            newPieces = AreaCut(ele, HelpLine, ChildstoCut, False, doCutting, Depth + 1)

                            ' A piece the deeper call couldn't cut (Nothing) is kept whole.
                            If Not newPieces Is Nothing Then
                                If AreaCut Is Nothing Then AreaCut = New TORTERIOArray
                                TORTERIOArray.ArrayAdd(AreaCut, newPieces)
                            Else
                                If AreaCut Is Nothing Then AreaCut = New TORTERIOArray
                                AreaCut.Add(ele)
                            End If

                        End If
                    End If
                Next

            ElseIf newAreas IsNot Nothing AndAlso newAreas.Count = 1 Then
                Return newAreas
            End If
        End If

' Normal flow also reaches this label; Err.Number is then zero, so the collected pieces stay as
' the result.
AreaCutError:
        If Err.Number Then
            AreaCut = Nothing
            Err.Clear()
        End If
        On Error GoTo 0
    End Function


    ''' <summary>
    ''' Returns True when the polyline enters the area and never leaves it except at outline
    ''' vertices. It tests each interior vertex from index 1 to Count-2 and the midpoint of the
    ''' segment after it. A two-point line is judged by its second point and its single midpoint.
    ''' One inside test is enough, but any failed test at a point that is not an outline vertex
    ''' returns False at once.
    ''' </summary>
    Private Function LineGoesTrueArea(ByVal tLine As TORTERIOArray, ByVal tArea As TORTERIOArray, ByVal tAreaExts As TORTERIOArray) As Boolean
        Dim first As Boolean = True
        Dim pntInside As Boolean
        Dim points As Integer = 1
        Dim insideCount As Integer = 0

        LineGoesTrueArea = False
        If Not tLine Is Nothing AndAlso tLine.Count > 1 Then

            ' The body runs at least once, even for two points, and stops once points reaches
            ' Count-1.
            While first

                Dim testmiddle As OOCGeomBaseXYZR = Nothing
                Dim testpoint1 As OOCGeomBaseXYZR
                Dim testpoint2 As OOCGeomBaseXYZR
                ' With more than two points the midpoint follows the current vertex. The segment
                ' from the first point is never tested, and its midpoint only for a two-point
                ' line.
                If tLine.Count > 2 Then
                    testpoint1 = DirectCast(tLine(points), OOCGeomBaseXYZR)
                    testpoint2 = DirectCast(tLine(points + 1), OOCGeomBaseXYZR)
                    testmiddle = GetMidPoint(testpoint1, testpoint2)
                Else
                    testpoint1 = DirectCast(tLine(0), OOCGeomBaseXYZR)
                    testpoint2 = DirectCast(tLine(1), OOCGeomBaseXYZR)
                    testmiddle = GetMidPoint(testpoint1, testpoint2)
                End If


                ' The vertex counts as inside only for PointInArea = 1 and when it is not an
                ' outline vertex.
                If PointInArea(DirectCast(tLine(points), OOCGeomBaseXYZR), tArea, tAreaExts) = 1 Then
                    testpoint1 = DirectCast(tLine(points), OOCGeomBaseXYZR)
                    If Not PointOnPolyVertize(tArea, testpoint1) Then
                        pntInside = True
                    Else
                        pntInside = False
                    End If
                Else
                    pntInside = False
                End If

                ' The midpoint test accepts any nonzero PointInArea result that is not on the
                ' outline.
                If pntInside OrElse _
                        (PointInArea(testmiddle, tArea, tAreaExts) <> 0 AndAlso Not PointOnArea(tArea, testmiddle, False, Nothing)) Then
                    insideCount += 1
                Else

                    testpoint1 = DirectCast(tLine(points), OOCGeomBaseXYZR)
                    ' A failed test is forgiven only at an outline vertex, where the line may
                    ' touch the boundary.
                    If Not PointOnPolyVertize(tArea, testpoint1) Then
                        LineGoesTrueArea = False
                        Exit Function
                    End If

                End If

                points += 1
                If points >= tLine.Count - 1 Then first = False
            End While
            ' All tests passed or were forgiven; at least one must have been inside.
            If insideCount > 0 Then
                LineGoesTrueArea = True
            End If

        End If
    End Function

    ''' <summary>
    ''' Builds a new list holding each polygon's SelfCut pieces, or the polygon itself when SelfCut
    ''' returns Nothing. Unlike the loop in AreaCut, a one-piece result replaces the polygon.
    ''' </summary>
    Private Function AllPolysSelfCut(ByVal tPolys As TORTERIOArray) As TORTERIOArray
        Dim aTemp As TORTERIOArray
        AllPolysSelfCut = New TORTERIOArray
        For Each aTemp In tPolys
            Dim areas As TORTERIOArray = SelfCut(aTemp)

            If areas Is Nothing Then
                AllPolysSelfCut.Add(aTemp)
            Else
                For Each area As TORTERIOArray In areas
                    AllPolysSelfCut.Add(area)
                Next
            End If
        Next
    End Function

End Module
End Namespace
