Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace OOCKernel
Partial Public Module M_Math

#Region "Alignmentpoints"

    ''' <summary>
    ''' Returns the old polygons that share points with the new area or lie inside it, or Nothing
    ''' when there are none. Their IsChanged is set, and a redraw is raised when an intersection
    ''' point was inserted.
    ''' </summary>
    Public Function AddDrawAlignmentPoints(ByRef NewArea As TORTERIOArray, ByRef oldAreas As TORTERIOArray, Optional ByVal ExcludeKey As String = "") As TORTERIOArray
        Dim UseAsBoundary As Integer, returnarray As TORTERIOArray = Nothing

        If oldAreas Is Nothing Then Return Nothing  'If oldAreas is nothing no need for points

        'looping all old geometries
        For Each oPoly As OOCGeomPoly In oldAreas

            'first adding the points of the new area outline from the old picked area
            If oPoly.Vertizes Is Nothing Then Continue For

            UseAsBoundary = Alignpoints(NewArea, oPoly.Vertizes) 'ADD drawing points for new area outline (polygon)

            ' Polygons are flagged changed when points were shared or when they lie inside the new
            ' area; only a result of 2 raises the redraw.
            If UseAsBoundary > 0 OrElse IsCompInArea(NewArea, oPoly.Vertizes, False, Nothing) Then
                oPoly.IsChanged = True
                If UseAsBoundary = 2 Then MABaseApp.EventStarter_GeomDraw(Nothing, oPoly, 1, True)

            End If
        Next

        'now adding the points of the oldArea geometries which are inside the new
        'outline
        For Each oPoly As OOCGeomPoly In oldAreas
            ' The excluded key skips only this pass; the first pass above still aligns it.
            If oPoly.Key = ExcludeKey Then Continue For
            If oPoly.Vertizes IsNot Nothing Then

                ' oPoly.Vertizes is passed ByRef, so it is replaced by the merged outline. It is
                ' checked for Nothing again before use.
                UseAsBoundary = AddAlignmentPoints(NewArea, oPoly.Vertizes, True)

                If oPoly.Vertizes IsNot Nothing Then

                    ' A second call runs only when points were shared. Its result is ignored; the
                    ' decisions below use the first result.
                    If UseAsBoundary > 0 Then
                        AddAlignmentPoints(NewArea, oPoly.Vertizes, True)
                    End If

                    If UseAsBoundary > 0 OrElse IsCompInArea(NewArea, oPoly.Vertizes, False, Nothing) Then

                        If returnarray Is Nothing Then returnarray = New TORTERIOArray

                        returnarray.Add(oPoly)
                        oPoly.IsChanged = True
                        If UseAsBoundary = 2 Then MABaseApp.EventStarter_GeomDraw(Nothing, oPoly, 1, True)
                    End If

                Else
                    ' Polygons left without vertices are handed to the delete event instead of
                    ' being returned.
                    MABaseApp.EventStarter_GeomDelete(New OOCKernelMessage, oPoly)

                End If

            Else
                MABaseApp.EventStarter_GeomDelete(New OOCKernelMessage, oPoly)
            End If
        Next

        Return returnarray
    End Function

    ''' <summary>
    ''' Merges both outlines so that every touching or crossing point appears in both. Returns 0
    ''' when nothing was found, 1 when only existing vertices were shared, 2 when a new intersection
    ''' point was inserted.
    ''' </summary>
    Public Function AddAlignmentPoints(ByRef ArVert1Ext As TORTERIOArray, ByRef ArVert2Ext As TORTERIOArray, Optional ClosedPolys As Boolean = True) As Integer
        Dim io As Integer, jo As Integer, io2 As Integer
        Dim KeepArray As New List(Of OOCGeomBaseXYZR), TempArray2 As List(Of OOCGeomBaseXYZR) = Nothing,  'Kopie von ArVert2Ext in List(Of ...)
            pnt1 As OOCGeomBaseXYZR, pnt2 As OOCGeomBaseXYZR,  '2 aufeinderfolgende Vertizes von Array 1 (neues Areal)
            spnt1 As OOCGeomBaseXYZR, spnt2 As OOCGeomBaseXYZR,  '2 aufeinderfolgene Vertizes von Array 2 (Kandidat)
            spnti As OOCGeomBaseXYZR, leng As Double = 0
        Dim Ergebnis As Integer = 0  '0 = Keine Linien geschnitten, 1 = Nur Eckpunkte übernommen, 2 = Auch TempPnt (schnittpunkt übernommen
        Dim JustOnelist As New List(Of OOCGeomBaseXYZR), JustOnelist2 As New List(Of OOCGeomBaseXYZR), LastPntOfArray2 As OOCGeomBaseXYZR
        Dim wasModified As Boolean, spnti1 As OOCGeomBaseXYZR, ipnt As OOCGeomBaseXYZR, addPnt As OOCGeomBaseXYZR
        If ArVert1Ext IsNot Nothing AndAlso ArVert2Ext IsNot Nothing Then
            Try

                'making local copies of the polyvertizes
                For Each pnt1 In ArVert1Ext
                    pnt1.TempStr = "" 'clearing tempstring
                    JustOnelist.Add(pnt1)
                Next

                For Each pnt2 In ArVert2Ext
                    pnt2.TempStr = "" 'clearing tempstring
                    JustOnelist2.Add(pnt2)
                Next

                ' Remembered before PolygonVertizesCorrection. It is used to close the rebuilt
                ' second outline after each pass.
                LastPntOfArray2 = JustOnelist2(JustOnelist2.Count - 1) 'just to remind before closed poly correction

                wasModified = False 'will be set true if an alignment point is added

                'due to not sufficient float precision correcting polyvert arrays if closed poly
                'first and last polylines coordinates won't be 100% the same so we must correct them
                If ClosedPolys = True Then
                    PolygonVertizesCorrection(JustOnelist)
                    PolygonVertizesCorrection(JustOnelist2)
                End If

                ' With fewer than two points the outlines are returned unchanged and the result is
                ' 0.
                If JustOnelist Is Nothing OrElse JustOnelist.Count < 2 OrElse JustOnelist2 Is Nothing OrElse JustOnelist2.Count < 2 Then Return Ergebnis 'if less then two points no area!

                'the algorhytm works only for closed polys, for open ones with first and last point will be handled
                For io = 0 To JustOnelist.Count - If(CmpPoint(JustOnelist(0), JustOnelist(JustOnelist.Count - 1)), 1, 2)
                    pnt1 = JustOnelist(io)
                    pnt2 = JustOnelist((io + 1) Mod JustOnelist.Count)

                    KeepArray.Add(New OOCGeomBaseXYZR(pnt1.X, pnt1.Y, pnt1.Z, pnt1.Rotation))

                    'this should avoid "non vertex" alignment point at the cutpoint
                    'if previously a vertex was added and that was telerance "near cutpoint"
                    'an "short spike" would come into the polyline
                    'erase the list of cut points avoid duplications
                    TempArray2 = New List(Of OOCGeomBaseXYZR)
                    wasModified = False

                    'for the diminishing algorhytm running by points in a closed loop the fist and lastpoint counts only as 1
                    For jo = 0 To JustOnelist2.Count - If(CmpPoint(JustOnelist2(0), JustOnelist2(JustOnelist2.Count - 1)), 1, 2)
                        spnt1 = JustOnelist2(jo)
                        spnt2 = JustOnelist2((jo + 1) Mod JustOnelist2.Count)
                        TempArray2.Add(New OOCGeomBaseXYZR(spnt1.X, spnt1.Y, spnt1.Z))
                        Dim tnewpnt As OOCGeomBaseXYZR = Nothing, newIpnt As OOCGeomBaseXYZR = Nothing, newPntCorrected As Boolean = False
                        'checking if pnt1 is on spnt1-spnt2
                        If NormalDist(spnt1, spnt2, pnt1, newIpnt, True) < MABaseApp.GeomTolerance AndAlso newIpnt IsNot Nothing AndAlso (PointOnLine(spnt1, spnt2, newIpnt)) AndAlso (PointOnLine(pnt1, pnt2, newIpnt)) AndAlso Not CmpPoint(spnt1, newIpnt) AndAlso Not CmpPoint(spnt2, newIpnt) Then
                            tnewpnt = pnt1.Clone 'pnt1 instead of newipnt, otherwiese nearpoints are created!!!!!!!!!!!!!!!
                            'check again if pnt1-pnt2 is on spnt1-spnt2
                        ElseIf NormalDist(pnt1, pnt2, spnt1, newIpnt, True) < MABaseApp.GeomTolerance AndAlso newIpnt IsNot Nothing AndAlso (PointOnLine(pnt1, pnt2, newIpnt)) AndAlso (PointOnLine(spnt1, spnt2, newIpnt)) AndAlso Not CmpPoint(pnt1, newIpnt) AndAlso Not CmpPoint(pnt2, newIpnt) Then
                            tnewpnt = spnt1.Clone 'spnt1 instead of newipnt, otherwiese nearpoints are created!!!!!!!!!!!!!!!
                        Else 'ok if dealing with points executing the complete routine, otherwise use existing points
                            If PossibleIntersection(spnt1, spnt2, pnt1, pnt2, True, False, True) Then
                                ' GeomTolerance is shared through MABaseApp, so the division must
                                ' always be paired with the multiplication below, e.g. 0.01
                                ' becomes 0.001 and then 0.01 again. Anything reading it in
                                ' between sees the tenth.
                                MABaseApp.GeomTolerance /= 10 'this makes things faster
                                newIpnt = IntersectionVector(spnt1, spnt2, pnt1, pnt2, False, False, False)
                                MABaseApp.GeomTolerance *= 10
                                'making shure that the intersection point is on both lines

                                If newIpnt IsNot Nothing Then
                                    ' The intersection is kept only if it lies on both segments.
                                    If Not PointOnLine(spnt1, spnt2, newIpnt) OrElse Not PointOnLine(pnt1, pnt2, newIpnt) Then newIpnt = Nothing
                                End If

                                If newIpnt IsNot Nothing Then
                                    tnewpnt = newIpnt.Clone
                                    newPntCorrected = True
                                End If

                            End If
                        End If


                        If tnewpnt IsNot Nothing Then

                            ' The cut point is snapped to an existing vertex, preferring the
                            ' second outline, so both outlines share identical coordinates. When
                            ' it is snapped, ipnt is that vertex object itself, and the next lines
                            ' mark it with "X".
                            ipnt = GetPointWithinTolerance(tnewpnt, JustOnelist2) 'ok from polyvertizes2
                            If ipnt Is Nothing Then ipnt = GetPointWithinTolerance(tnewpnt, JustOnelist) ' or from polyvertizes(Array1)
                            If ipnt Is Nothing Then ipnt = tnewpnt 'if not like interpolated

                            If Ergebnis < 2 Then Ergebnis = 1

                            ipnt.TempStr = "X"

                            'Test if the newly detected cutpoint is already in the list=last point or rounding error
                            'if not in the list try to add (in order)
                            If Not CmpPoint(TempArray2(TempArray2.Count - 1), tnewpnt) Then

                                'test if correcting the order of points in list is necessary
                                'last point in the list is an alignmentpoint (made by compare routine above) and at least on point is in the array
                                If TempArray2.Count > 0 AndAlso TempArray2(TempArray2.Count - 1).TempStr = "X" Then
                                    io2 = 0
                                    'find the last not previously added alignmentpoint(making "lastpoint in array to")
                                    Do Until (TempArray2.Count - 1 - io2) <> 0 OrElse TempArray2(TempArray2.Count - 1 - io2).TempStr <> "X"
                                        io2 += 1
                                    Loop
                                    spnti = TempArray2(CInt(IIf((TempArray2.Count - 1 - io2) < 0, TempArray2.Count - 1, TempArray2.Count - 1 - io2)))  'the not previously added alignmentpoint
                                    io2 = 0
                                    leng = GetDist2d(ipnt, spnti)
                                    Do Until TempArray2(TempArray2.Count - 1 - io2).TempStr <> "X" OrElse GetDist2d(TempArray2(TempArray2.Count - 1 - io2), spnti) <= leng
                                        io2 += 1
                                    Loop

                                    addPnt = New OOCGeomBaseXYZR(ipnt.X, ipnt.Y, ipnt.Z, ipnt.Rotation)
                                    addPnt.TempStr = "X"
                                    ' TempDbl = -1 marks only points taken from a computed
                                    ' intersection, not snapped vertices. TempStr "X" marks every
                                    ' alignment point and is cleared again before the outlines are
                                    ' returned.
                                    If newPntCorrected = True Then addPnt.TempDbl = -1 'only points derived by intersection will gave -1 in .tempdbl
                                    TempArray2.Insert(TempArray2.Count - io2, addPnt)
                                    If Ergebnis < 2 Then Ergebnis = CInt(IIf(CmpPoint(addPnt, spnt1) OrElse CmpPoint(addPnt, spnt2), 1, 2))

                                    'if alone add
                                Else
                                    addPnt = New OOCGeomBaseXYZR(ipnt.X, ipnt.Y, ipnt.Z, ipnt.Rotation)
                                    addPnt.TempStr = "X"
                                    If newPntCorrected = True Then addPnt.TempDbl = -1
                                    TempArray2.Add(addPnt)
                                    If Ergebnis < 2 Then Ergebnis = CInt(IIf(CmpPoint(addPnt, spnt1) OrElse CmpPoint(addPnt, spnt2), 1, 2))
                                End If
                            ElseIf newPntCorrected = True Then

                                addPnt = New OOCGeomBaseXYZR(ipnt.X, ipnt.Y, ipnt.Z, ipnt.Rotation)
                                addPnt.TempStr = TempArray2(TempArray2.Count - 1).TempStr
                                addPnt.TempDbl = -1
                                TempArray2.RemoveAt(TempArray2.Count - 1)
                                TempArray2.Add(addPnt)

                            End If

                            ' KeepArray is never empty here, since pnt1 was added for this edge.
                            If Not CmpPoint(KeepArray(KeepArray.Count - 1), tnewpnt) Then

                                If KeepArray.Count > 0 AndAlso KeepArray(KeepArray.Count - 1).TempStr = "X" Then

                                    If Ergebnis < 2 Then Ergebnis = 1
                                    io2 = 0
                                    ' This walks back to the last entry without the "X" mark,
                                    ' which is at latest the copy of pnt1 added for this edge.
                                    ' Points are then inserted ordered by distance from it.
                                    ' Example: vertex at x=0, marked points at 2 and 5, new point
                                    ' at 3; the walk stops at 2 and inserts before 5, giving 0, 2,
                                    ' 3, 5.
                                    Do Until KeepArray(KeepArray.Count - 1 - io2).TempStr <> "X"
                                        io2 += 1
                                    Loop
                                    spnti1 = KeepArray(KeepArray.Count - 1 - io2)
                                    io2 = 0
                                    leng = GetDist2d(ipnt, spnti1)
                                    Do Until KeepArray(KeepArray.Count - 1 - io2).TempStr <> "X" OrElse GetDist2d(KeepArray(KeepArray.Count - 1 - io2), spnti1) <= leng
                                        io2 += 1
                                    Loop

                                    addPnt = New OOCGeomBaseXYZR(ipnt.X, ipnt.Y, ipnt.Z, ipnt.Rotation)
                                    addPnt.TempStr = "X"
                                    If newPntCorrected = True Then addPnt.TempDbl = -1
                                    KeepArray.Insert(KeepArray.Count - io2, addPnt)
                                    If Ergebnis < 2 Then Ergebnis = CInt(IIf(CmpPoint(addPnt, spnt1) OrElse CmpPoint(addPnt, spnt2), 1, 2))
                                    If Ergebnis < 2 Then Ergebnis = CInt(IIf(CmpPoint(addPnt, pnt1) OrElse CmpPoint(addPnt, pnt2), 1, 2))
                                    wasModified = True
                                Else
                                    addPnt = New OOCGeomBaseXYZR(ipnt.X, ipnt.Y, ipnt.Z, ipnt.Rotation)
                                    addPnt.TempStr = "X"
                                    If newPntCorrected = True Then addPnt.TempDbl = -1
                                    KeepArray.Add(addPnt)
                                    If Ergebnis < 2 Then Ergebnis = CInt(IIf(CmpPoint(addPnt, pnt1) OrElse CmpPoint(addPnt, pnt2), 1, 2))
                                    wasModified = True
                                End If


                            ElseIf newPntCorrected = True Then

                                addPnt = New OOCGeomBaseXYZR(ipnt.X, ipnt.Y, ipnt.Z, ipnt.Rotation)
                                addPnt.TempStr = KeepArray(KeepArray.Count - 1).TempStr
                                addPnt.TempDbl = -1
                                KeepArray.RemoveAt(KeepArray.Count - 1)
                                KeepArray.Add(addPnt)


                            End If
                        End If
                    Next
                    ' The rebuilt second outline replaces the working copy, so each later edge of
                    ' the first outline is tested against a second outline that already holds the
                    ' points inserted so far.
                    JustOnelist2 = TempArray2

                    'closing the loop, the last point of array 2 is added if missing
                    If JustOnelist2.Count = 0 OrElse MABaseApp.GeomTolerance < GetDist2d(JustOnelist2(JustOnelist2.Count - 1), LastPntOfArray2) Then JustOnelist2.Add(New OOCGeomBaseXYZR(LastPntOfArray2.X, LastPntOfArray2.Y, LastPntOfArray2.Z, LastPntOfArray2.Rotation))
                Next

                If ClosedPolys = True Then
                    ' wasModified is reset for every edge, so it reflects only the last edge of
                    ' the first outline. It decides whether the first point is overwritten by the
                    ' last or a copy of the first is appended.
                    If wasModified = True OrElse TempArray2 Is Nothing OrElse TempArray2.Count = 0 Then
                        KeepArray(0) = KeepArray(KeepArray.Count - 1).Clone()
                    Else
                        KeepArray.Add(KeepArray(0).Clone)
                    End If
                End If

                KeepArray.Add(JustOnelist(JustOnelist.Count - 1))

                ' New arrays are assigned to the ByRef parameters, so the caller's variables (or
                ' the Vertizes passed in) end up pointing at the merged outlines. The arrays
                ' passed in are left as they were.
                ArVert1Ext = New TORTERIOArray
                ArVert2Ext = New TORTERIOArray
                JustOnelist = KeepArray
                For Each pnt1 In JustOnelist
                    pnt1.TempStr = ""
                    ArVert1Ext.AddP(pnt1)
                Next

                For Each pnt2 In JustOnelist2
                    pnt2.TempStr = ""
                    ArVert2Ext.AddP(pnt2)
                Next

                'cleaning ArVert1Ext
                'cleaning up array
                '1st cleaning just doubles otherwise when cutting with pnt-pnt line (first and last must be)
                'equal (not near) the previously cleaned first and last points
                ArVert1Ext = KilldoublePointsONeg(ArVert1Ext)
                'and killing the identical neighbor alignment lines
                If ClosedPolys = True Then ArVert1Ext = RemoveSpikesFromPoly(ArVert1Ext, True)
                'cleaning ArVert2Ext
                ArVert2Ext = KilldoublePointsONeg(ArVert2Ext)
                If ClosedPolys = True Then ArVert2Ext = RemoveSpikesFromPoly(ArVert2Ext, True)

            Catch ex As Exception
                ' On an error the result found so far is returned. The ByRef outlines are replaced
                ' only if the error came after they were rebuilt.
                MessageAdd2("Error Adding Alignmentpoints!", Err(), MsgTypes.mt, False, Nothing)
            End Try

        Else
            ArVert1Ext = ArVert1Ext
        End If

        Return Ergebnis  'if there is alignmentpoints, surely


    End Function

    ''' <summary>
    ''' Returns the first vertex in list order that CmpPoint matches, or Nothing.
    ''' </summary>
    Private Function GetPointWithinTolerance(ByVal tPnt As OOCGeomBaseXYZR, ByVal tPoly As TORTERIOArray) As OOCGeomBaseXYZR
        Dim io As Integer, pnt As OOCGeomBaseXYZR = Nothing
        For io = 0 To tPoly.Count - 1
            If CmpPoint(tPnt, DirectCast(tPoly(io), OOCGeomBaseXYZR)) Then
                pnt = DirectCast(tPoly(io), OOCGeomBaseXYZR)
                Exit For
            End If
        Next
        Return pnt
    End Function
    Private Function GetPointWithinTolerance(ByVal tPnt As OOCGeomBaseXYZR, ByVal tPoly As List(Of OOCGeomBaseXYZR)) As OOCGeomBaseXYZR
        Dim io As Integer, pnt As OOCGeomBaseXYZR = Nothing
        For io = 0 To tPoly.Count - 1
            If CmpPoint(tPnt, tPoly(io)) Then
                pnt = tPoly(io)
                Exit For
            End If
        Next
        Return pnt
    End Function
#End Region

    ''' <summary>
    ''' Extends is MinX, MinY, MaxX, MaxY. {0, 0, 10, 5} gives the closed ring (0,0), (0,5), (10,5),
    ''' (10,0), (0,0).
    ''' </summary>
    Public Function FilterCutPolys(Extends() As Double, cutpolys As TORTERIOArray) As TORTERIOArray
        'creating a polygon from extends
        Dim pnt As New OOCGeomBaseXYZR(Extends(0), Extends(1), 0)
        Dim ar1 As New TORTERIOArray
        'filling and then filtering
        ar1.Add(pnt)
        pnt = New OOCGeomBaseXYZR(Extends(0), Extends(3), 0)
        ar1.Add(pnt)
        pnt = New OOCGeomBaseXYZR(Extends(2), Extends(3), 0)
        ar1.Add(pnt)
        pnt = New OOCGeomBaseXYZR(Extends(2), Extends(1), 0)
        ar1.Add(pnt)
        pnt = New OOCGeomBaseXYZR(Extends(0), Extends(1), 0)
        ar1.Add(pnt)

        Return FilterCutPolys(ar1, cutpolys)

    End Function

    ''' <summary>
    ''' Returns Nothing when no candidate passes, not an empty list. Only the extents are compared,
    ''' so returned polygons need not actually cut.
    ''' </summary>
    Public Function FilterCutPolys(NewVerts As TORTERIOArray, CutPolys As TORTERIOArray) As TORTERIOArray
        Dim returnarray As TORTERIOArray = Nothing
        Dim newExtends(), Extends() As Double
        'calculating extends of new polygon
        newExtends = GetAreaExtents(NewVerts)
        'testing which cutpolys may interfere with the new poly
        If CutPolys IsNot Nothing Then
            For Each orPoly As OOCGeomPoly In CutPolys
                Extends = GetAreaExtents(orPoly.Vertizes)
                If PossibleCut(newExtends, Extends) Then
                    If returnarray Is Nothing Then returnarray = New TORTERIOArray()
                    returnarray.Add(orPoly)
                End If
            Next
        End If
        Return returnarray

    End Function

    ''' <summary>
    ''' Always returns a list, possibly empty. CutPolys must not be Nothing.
    ''' </summary>
    Public Function FilterInnerPolys(OuterVerts As TORTERIOArray, CutPolys As TORTERIOArray) As TORTERIOArray
        Dim returnarray As New TORTERIOArray
        'checking which cutpolys are within outervers
        For Each orPoly As OOCGeomPoly In CutPolys
            If IsCompInArea(OuterVerts, orPoly.Vertizes, False, Nothing) Then
                returnarray.Add(orPoly)
            End If
        Next
        Return returnarray
    End Function

    ''' <summary>
    ''' Tolerance is added on both sides, so boxes up to twice GeomTolerance apart still count.
    ''' Example: tolerance 0.01, X ranges 0..10 and 10.015..12 give True, since 10.005 is not above
    ''' 10.01.
    ''' </summary>
    Public Function PossibleCut(Extends1() As Double, Extends2() As Double) As Boolean
        'compares if in x and y the other polygon is around this one, Geometrytoleranze as delta for safety
        'returns false if there is no chance of cutting
        'extends(0)=Min X, extends(2)=Max X
        'extends(1)=Min Y, extends(3)=Max Y
        If Extends2(2) + MABaseApp.GeomTolerance < Extends1(0) - MABaseApp.GeomTolerance OrElse Extends2(0) - MABaseApp.GeomTolerance > Extends1(2) + MABaseApp.GeomTolerance Then
            Return False
            'no cutting in x, so no further checking necessary
        ElseIf Extends2(3) + MABaseApp.GeomTolerance < Extends1(1) - MABaseApp.GeomTolerance OrElse Extends2(1) - MABaseApp.GeomTolerance > Extends1(3) + MABaseApp.GeomTolerance Then
            Return False
            'no cutting in y, so no further checking necessary
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Element 0 is the minimum point and element 1 the maximum point. No tolerance is applied;
    ''' touching boxes count as a possible cut.
    ''' </summary>
    Public Function PossibleCut(Extends1 As TORTERIOArray, Extends2 As TORTERIOArray) As Boolean
        'compares if in x and y the other polygon is around this one
        'returns false if there is no chance of cutting
        If DirectCast(Extends2(1), OOCGeomBaseXYZR).X < DirectCast(Extends1(0), OOCGeomBaseXYZR).X OrElse DirectCast(Extends2(0), OOCGeomBaseXYZR).X > DirectCast(Extends1(1), OOCGeomBaseXYZR).X Then
            Return False
            'no cutting in x, so no further checking necessary
        ElseIf DirectCast(Extends2(1), OOCGeomBaseXYZR).Y < DirectCast(Extends1(0), OOCGeomBaseXYZR).Y OrElse DirectCast(Extends2(0), OOCGeomBaseXYZR).Y > DirectCast(Extends1(1), OOCGeomBaseXYZR).Y Then
            Return False
            'no cutting in y, so no further checking necessary
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Like KillDoubleAreas but with cmpArea, without aligning duplicates, and skipping polygons
    ''' inside NewVertizes.
    ''' </summary>
    Public Function KillDoubleAreas2(ByRef tAreas As TORTERIOArray, ByRef OriPolys As TORTERIOArray, NewVertizes As TORTERIOArray) As TORTERIOArray
        Dim KeepArray As New TORTERIOArray, ispannt As Boolean
        Try
            For Each iary As OOCGeomPoly In tAreas
                ispannt = False
                PolygonVertizesCorrection(iary.Vertizes) 'corrigate polyline entry securing that 1st point=last point
                If NewVertizes IsNot Nothing AndAlso IsCompInArea(NewVertizes, iary.Vertizes, False, Nothing) Then Continue For 'skip polylines inside the new area

                If KeepArray.Count = 0 Then
                    If OriPolys IsNot Nothing Then
                        For iorig As Integer = 0 To OriPolys.Count - 1 'skipping if identical with an"old" poly
                            If cmpArea(iary.Vertizes, TryCast(OriPolys(iorig), OOCGeomPoly).Vertizes) = True Then
                                ispannt = True
                                Exit For
                            End If
                        Next
                    End If
                    If ispannt = False Then KeepArray.Add(iary) 'accepting the first polyline 

                Else

                    ispannt = False
                    For iiing = 0 To KeepArray.Count - 1
                        If cmpArea(iary.Vertizes, TryCast(KeepArray(iiing), OOCGeomPoly).Vertizes) = True Then
                            ispannt = True
                            Exit For
                        End If
                    Next
                    If ispannt = False Then
                        If OriPolys IsNot Nothing Then
                            For iorig As Integer = 0 To OriPolys.Count - 1
                                If cmpArea(iary.Vertizes, TryCast(OriPolys(iorig), OOCGeomPoly).Vertizes) = True Then
                                    ispannt = True
                                    Exit For
                                End If
                            Next
                        End If
                        If ispannt = False Then KeepArray.Add(iary)
                    End If

                End If

            Next

        Catch ex As Exception
            MessageAdd2("Error deleting double Polys!", Err(), MsgTypes.mt, False, Nothing)
        End Try

        Return KeepArray
    End Function
    ''' <summary>
    ''' Keeps the first of each group of polygons that CmpAreaSoft finds equal, and drops those
    ''' equal to any of OriPolys. Vertizes of every input polygon are corrected in place.
    ''' </summary>
    Public Function KillDoubleAreas(ByRef tAreas As TORTERIOArray, ByRef OriPolys As TORTERIOArray) As TORTERIOArray
        Dim KeepArray As New TORTERIOArray, ispannt As Boolean

        Try
            For Each iary As OOCGeomPoly In tAreas

                ispannt = False
                PolygonVertizesCorrection(iary.Vertizes) 'kolleriert die polylinie (erstenpunkt = letzer und so)

                If KeepArray.Count = 0 Then

                    If OriPolys IsNot Nothing Then
                        For iorig As Integer = 0 To OriPolys.Count - 1 'skipping if identical with an"old" poly
                            If CmpAreaSoft(iary.Vertizes, TryCast(OriPolys(iorig), OOCGeomPoly).Vertizes) = True Then
                                ispannt = True
                                Exit For
                            End If
                        Next
                    End If
                    If ispannt = False Then KeepArray.Add(iary) 'accepting the first polyline 

                Else

                    ispannt = False
                    For iiing = 0 To KeepArray.Count - 1
                        If CmpAreaSoft(iary.Vertizes, TryCast(KeepArray(iiing), OOCGeomPoly).Vertizes) = True Then
                            ' Before the duplicate is dropped, both outlines are aligned, so the
                            ' kept polygon's Vertizes is replaced by an outline holding the shared
                            ' points.
                            AddAlignmentPoints(iary.Vertizes, TryCast(KeepArray(iiing), OOCGeomPoly).Vertizes, True)
                            ispannt = True
                            Exit For
                        End If
                    Next
                    If ispannt = False Then

                        If OriPolys IsNot Nothing Then
                            For iorig As Integer = 0 To OriPolys.Count - 1 'skipping if identical with an"old" poly
                                If CmpAreaSoft(iary.Vertizes, TryCast(OriPolys(iorig), OOCGeomPoly).Vertizes) = True Then
                                    ispannt = True
                                    Exit For
                                End If
                            Next
                        End If
                        If ispannt = False Then KeepArray.Add(iary)
                    End If
                End If

            Next


        Catch ex As Exception
            MessageAdd2("Error deleting double Polys!", Err(), MsgTypes.mt, False, Nothing)
        End Try
        Return KeepArray

    End Function

    ''' <summary>
    ''' True when every vertex of each outline lies on the other. Vertex order and count are not
    ''' compared, so outlines with extra points on the same edges match.
    ''' </summary>
    Private Function CmpAreaSoft(Area1 As TORTERIOArray, area2 As TORTERIOArray) As Boolean
        Dim retbol As Boolean = True
        For io As Integer = 0 To Area1.Count - 1
            If PointOnArea(area2, DirectCast(Area1(io), OOCGeomBaseXYZR), True, Nothing) = False Then
                retbol = False
                Exit For
            End If
        Next
        If retbol = True Then
            For io As Integer = 0 To area2.Count - 1
                If PointOnArea(Area1, DirectCast(area2(io), OOCGeomBaseXYZR), True, Nothing) = False Then
                    retbol = False
                    Exit For
                End If
            Next
        End If
        Return retbol
    End Function


    ''' <summary>
    ''' Returns Nothing for an empty or missing input, otherwise a list that may be empty. OriPoly
    ''' is a single outline here, not a list of polygons.
    ''' </summary>
    Public Function KillDoubleVertAreas(ByRef tAreas As TORTERIOArray, ByRef OriPoly As TORTERIOArray, NewVertizes As TORTERIOArray) As TORTERIOArray
        Dim KeepArray As New TORTERIOArray, ispannt As Boolean

        Try
            ' Returns Nothing, while a normal run returns a list.
            If tAreas Is Nothing OrElse tAreas.Count = 0 Then Return Nothing
            For Each iary As TORTERIOArray In tAreas

                ispannt = False
                PolygonVertizesCorrection(iary) 'kolleriert die polylinie (erstenpunkt = letzer und so)

                If NewVertizes IsNot Nothing AndAlso IsCompInArea(NewVertizes, iary, False, Nothing) = True Then Continue For
                If KeepArray.Count = 0 Then

                    'first= checking if the outlines are not taken to the polygon to be added
                    'by this consideration the operation becomes faster than checking after this if

                    If OriPoly IsNot Nothing Then
                        If CmpAreaSoft(iary, OriPoly) = True Then
                            ispannt = True
                        End If
                    End If
                    If ispannt = False Then KeepArray.Add(iary)

                Else

                    ispannt = False
                    If KeepArray IsNot Nothing AndAlso KeepArray.Count > 0 Then
                        For iiing = 0 To KeepArray.Count - 1
                            If CmpAreaSoft(iary, DirectCast(KeepArray(iiing), TORTERIOArray)) = True Then
                                ispannt = True
                                Exit For
                            End If

                        Next
                    End If

                    If ispannt = False Then
                        If OriPoly IsNot Nothing Then
                            For iorig As Integer = 0 To OriPoly.Count - 1
                                If CmpAreaSoft(iary, OriPoly) = True Then
                                    ispannt = True
                                    Exit For
                                End If
                            Next
                        End If
                        If ispannt = False Then KeepArray.Add(iary)
                    End If

                End If

            Next


        Catch ex As Exception
            MessageAdd2("Error deleting double Polys!", Err(), MsgTypes.mt, False, Nothing)
        End Try
        Return KeepArray

    End Function
End Module
End Namespace
