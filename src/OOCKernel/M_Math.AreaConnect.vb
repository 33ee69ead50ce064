' Merges two closed outlines that share vertices into one or more outlines, each outline a
' TorterioArray of OOCGeomBaseXYZR points whose last entry repeats the first. AreaConnect3 first
' rotates both point lists to a suitable start vertex. It then pairs coincident vertices that also
' share a neighbour and tags each with its partner's index in TempStr, while TempDbl counts visits
' during the walk. The walk switches between the two lists at tagged vertices to build NewArea,
' and a recursive call that keeps those markers handles whatever is left. cun supplies the
' wrapping index step used throughout, and DisolveOutline hands a single attribute collection on
' to DisolveOutlineAttAr.
Imports System.Math
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Module M_Math

#Region "Functions to Area"

    ''' <summary>
    ''' Connect two areas
    ''' </summary>
    ''' <param name="uArea1">first area</param>
    ''' <param name="uArea2">second area</param>
    ''' <param name="clean">clean the conection points</param>
    ''' <param name="MultipleConnections">Is there more than one connectionpoint</param>
    ''' <returns>the melted area</returns>
    Public Function AreaConnect3(ByVal uArea1 As TorterioArray, ByVal uArea2 As TorterioArray, Optional ByVal clean As Boolean = True, Optional ByRef MultipleConnections As Boolean = False) As TorterioArray
        Dim Vertexes1 As TorterioArray = uArea1.ClonePAr
        Dim Vertexes2 As TorterioArray = uArea2.ClonePAr
        Dim ConnectionPointsToRemove As Integer = 0
        Dim a1 As Integer = 0
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim NewArea As TorterioArray = Nothing
        Dim NewArea2 As TorterioArray = Nothing
        ' Preset so that every early Exit Function, including a rejected PossibleCut test, returns
        ' Nothing.
        AreaConnect3 = Nothing

        ' From here on any runtime error jumps to subError, where the result is discarded and
        ' Nothing is returned instead of the error being raised.
        On Error GoTo subError

        a1 = ConnectionPointsToRemove

        Dim ext2 As Double()
        Dim loopingaround1 As Integer
        Dim xa2 As Integer
        Dim x1 As OOCGeom.OOCGeomBaseXYZR

        ' Below, TempStr holds a partner index and TempDbl a visit count, so leftover values from
        ' an earlier call would be read as existing connections; recursive calls pass False to
        ' keep the marks set by their caller.
        If clean = True Then
            For a = 0 To Vertexes1.Count - 1
                CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempStr = ""
                CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl = 0
            Next
            For b = 0 To Vertexes2.Count - 1
                CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempStr = ""
                CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempDbl = 0
            Next
        End If

        '****************************************************************************************
        'PossibleCut
        '****************************************************************************************
        If PossibleCut(GetAreaExtents(Vertexes1), GetAreaExtents(Vertexes2)) = False Then Exit Function

        ' The rotation below keeps shifting until vertex 0 passes PointOnPolyExtends against these
        ' extents, lies off the second area per PointOnArea, and is rejected by IsSelfConPnt.
        ext2 = GetAreaExtents(Vertexes1)
        loopingaround1 = 0

        Do
            Dim myBoolNoCheck As Boolean
            ' The counter caps the search at Count rotations, so an outline with no suitable start
            ' vertex leaves the loop in whatever rotation it has reached.
            If loopingaround1 < Vertexes1.Count Then
                If PointOnPolyExtends(CType(Vertexes1(0), OOCGeom.OOCGeomBaseXYZR), ext2) = True Then
                    x1 = CType(Vertexes1(0), OOCGeom.OOCGeomBaseXYZR)

                    If PointOnArea(Vertexes2, x1, True, Nothing) = False Then
                        myBoolNoCheck = IsSelfConPnt(Vertexes1, CType(Vertexes1(0), OOCGeom.OOCGeomBaseXYZR))
                    Else
                        myBoolNoCheck = True
                    End If
                Else
                    myBoolNoCheck = True
                End If
            Else
                myBoolNoCheck = False
            End If
            If Not myBoolNoCheck Then Exit Do

            ' Rotates left by one. Example: P1,P2,P3,P1 becomes P2,P3,P1,P1, and the last-slot
            ' assignment below then gives P2,P3,P1,P2.
            For xa2 = 0 To Vertexes1.Count - 2
                Vertexes1(xa2) = Vertexes1(xa2 + 1)
            Next
            loopingaround1 = loopingaround1 + 1

            ' Overwrites the stale closing entry so that it again equals the new start vertex and
            ' the outline stays closed.
            Vertexes1(Vertexes1.Count - 1) = Vertexes1(0)
        Loop

        ' The same rotation for the second area, with PointOnArea tested against the first area;
        ' this counter uses <=, so up to Count + 1 shifts are made.
        ext2 = GetAreaExtents(Vertexes2)
        loopingaround1 = 0
        Do
            Dim myBoolNoCheck As Boolean
            If loopingaround1 <= Vertexes2.Count Then
                If PointOnPolyExtends(CType(Vertexes2(0), OOCGeom.OOCGeomBaseXYZR), ext2) = True Then
                    x1 = CType(Vertexes2(0), OOCGeom.OOCGeomBaseXYZR)

                    If PointOnArea(Vertexes1, x1, True, Nothing) = False Then
                        myBoolNoCheck = IsSelfConPnt(Vertexes2, CType(Vertexes2(0), OOCGeom.OOCGeomBaseXYZR))
                    Else
                        myBoolNoCheck = True
                    End If
                Else
                    myBoolNoCheck = True
                End If
            Else
                myBoolNoCheck = False
            End If
            If Not myBoolNoCheck Then Exit Do

            For xa2 = 0 To Vertexes2.Count - 2
                Vertexes2(xa2) = Vertexes2(xa2 + 1)
            Next
            Vertexes2(Vertexes2.Count - 1) = Vertexes2(0)
            loopingaround1 = loopingaround1 + 1
        Loop

        Dim i As Integer = 0

        ' Bounding box of the second area, used to skip first-area vertices that cannot coincide
        ' with any of its vertices; indices 0 and 2 bound X, and 1 and 3 bound Y.
        Dim xExtA2 As Double() = GetAreaExtents(Vertexes2)
        Dim Vprev1 As OOCGeom.OOCGeomBaseXYZR
        Dim ListConPts As New TorterioArray
        Dim ConPointExists As Boolean = False

        ' Both loops stop at Count - 2, so the closing duplicate is never paired, and cun with
        ' upper bound Count - 2 wraps neighbour lookups across the seam onto real vertices.
        For a = 0 To Vertexes1.Count - 2
            ' A snapshot of the connection count, compared after the inner loop to tell whether
            ' this vertex produced a new connection.
            a1 = ConnectionPointsToRemove
            Vprev1 = CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR)
            ' Vertices already visited by a caller's walk (TempDbl not zero) are left out, so a
            ' recursive call only pairs the remaining part of the outline.
            If Vprev1.TempDbl = 0 Then
                If CmpBE(xExtA2(0), xExtA2(2), Vprev1.X) AndAlso CmpBE(xExtA2(1), xExtA2(3), Vprev1.Y) Then

                    For d = 0 To Vertexes2.Count - 2
                        ' Only untagged, unvisited second-area vertices may form a new pair; a
                        ' tagged one falls to the Else branch, which checks whether the first area
                        ' passes the same spot twice.
                        If CType(Vertexes2(d), OOCGeom.OOCGeomBaseXYZR).TempStr = "" AndAlso CType(Vertexes2(d), OOCGeom.OOCGeomBaseXYZR).TempDbl = 0 Then

                            If GetDist2d(Vprev1, CType(Vertexes2(d), OOCGeom.OOCGeomBaseXYZR)) < MABaseApp.GeomTolerance Then
                                ' The pair is accepted only if at least one neighbour also
                                ' coincides: next with next, previous with previous, next with
                                ' previous, or previous with next. A vertex that touches without
                                ' any shared neighbouring vertex is therefore not counted.
                                If Not ((Not CmpPoint(CType(Vertexes1(cun(a, 1, 0, Vertexes1.Count - 2)), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2(cun(d, 1, 0, Vertexes2.Count - 2)), OOCGeom.OOCGeomBaseXYZR))) AndAlso (Not CmpPoint(CType(Vertexes1(cun(a, -1, 0, Vertexes1.Count - 2)), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2(cun(d, -1, 0, Vertexes2.Count - 2)), OOCGeom.OOCGeomBaseXYZR))) AndAlso (Not CmpPoint(CType(Vertexes1(cun(a, 1, 0, Vertexes1.Count - 2)), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2(cun(d, -1, 0, Vertexes2.Count - 2)), OOCGeom.OOCGeomBaseXYZR)))) OrElse CmpPoint(CType(Vertexes1(cun(a, -1, 0, Vertexes1.Count - 2)), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2(cun(d, 1, 0, Vertexes2.Count - 2)), OOCGeom.OOCGeomBaseXYZR)) Then
                                    ConnectionPointsToRemove = ConnectionPointsToRemove + 1
                                    ' Cross-tagging stores each partner's index as text, which the
                                    ' walk later reads back with Val to jump between lists; Exit
                                    ' For keeps one first-area vertex from pairing with several
                                    ' second-area vertices.
                                    CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempStr = d.ToString()

                                    CType(Vertexes2(d), OOCGeom.OOCGeomBaseXYZR).TempStr = a.ToString()
                                    Dim xcp As OOCGeom.OOCGeomBaseXYZR = CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).Clone
                                    ' The clone records the first-area index in TempDbl, which the
                                    ' cut below uses as a slice boundary.
                                    xcp.TempDbl = a
                                    If ListConPts Is Nothing Then ListConPts = New TorterioArray
                                    ListConPts.Add(xcp)
                                    ' i works as a small state machine: 0 before any connection, 1
                                    ' during the first run of connections, and 2 once a vertex in
                                    ' the box produced none. A connection found in state 2 starts
                                    ' a second, separate run and is reported through
                                    ' MultipleConnections.
                                    If i = 0 Then
                                        i = 1
                                    ElseIf i = 2 Then
                                        MultipleConnections = True
                                    End If
                                    Exit For
                                End If
                            End If
                        Else
                            ' This spot coincides with an already-tagged second-area vertex; if a
                            ' recorded connection point also lies within tolerance, the first area
                            ' reaches that point a second time.
                            If CmpPoint(TryCast(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR), TryCast(Vertexes2(d), OOCGeom.OOCGeomBaseXYZR)) Then
                                Dim dummyOldCPt As OOCGeom.OOCGeomBaseXYZR = Nothing
                                If ListConPts IsNot Nothing AndAlso ListConPts.Count > 0 Then
                                    For Each ePoint As OOCGeom.OOCGeomBaseXYZR In ListConPts
                                        If GetDist2d(ePoint, TryCast(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR)) < MABaseApp.GeomTolerance Then
                                            dummyOldCPt = ePoint
                                            Exit For
                                        End If
                                    Next
                                End If
                                If dummyOldCPt Is Nothing Then
                                ElseIf Not ConPointExists Then
                                    ListConPts = New TorterioArray
                                    ListConPts.Add(dummyOldCPt)
                                    Dim dummyTMPPT As OOCGeom.OOCGeomBaseXYZR = CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).Clone
                                    dummyTMPPT.TempDbl = a
                                    ListConPts.Add(dummyTMPPT)
                                    ConPointExists = True
                                Else
                                    ListConPts = Nothing
                                    ConPointExists = False
                                End If
                            End If
                        End If
                    Next d
                    ' No new connection came from this vertex, so a run that had started (i = 1)
                    ' is now closed.
                    If ConnectionPointsToRemove = a1 Then
                        If i = 1 Then i = 2
                    End If
                End If
            End If
        Next a

        ' The first area returns to one of its own connection points, so the loop between the two
        ' visits is dropped and the rest is connected again. Example: indices 3 and 7 keep
        ' vertices 0 to 3 and 7 to the end, dropping 4 to 6.
        If ConPointExists Then
            Dim CutArea As New TorterioArray
            Dim ResultAreas As TorterioArray
            Dim ConnectedAreas As TorterioArray
            Dim pIdx As Integer
            For pIdx = 0 To CInt(TryCast(ListConPts(0), OOCGeom.OOCGeomBaseXYZR).TempDbl)
                CutArea.AddP(TryCast(Vertexes1(pIdx), OOCGeom.OOCGeomBaseXYZR))
            Next
            For pIdx2 As Integer = CInt(TryCast(ListConPts(1), OOCGeom.OOCGeomBaseXYZR).TempDbl) To Vertexes1.Count - 1
                CutArea.AddP(TryCast(Vertexes1(pIdx2), OOCGeom.OOCGeomBaseXYZR))
            Next
            ResultAreas = New TorterioArray
            ' Removes repeated points where the two slices rejoin, before the cut outline is
            ' merged with the second area by a fresh, cleaned call.
            CutArea = KilldoublePoints(CutArea, False)
            ConnectedAreas = AreaConnect3(CutArea, Vertexes2, True, False)
            ' Only the first outline of the recursive result is kept; if that call yields nothing,
            ' the cut outline is returned unmerged.
            If ConnectedAreas IsNot Nothing AndAlso ConnectedAreas.Count > 0 Then
                ResultAreas.Add(ConnectedAreas(0))
            Else
                ResultAreas.Add(CutArea)
            End If
            Return ResultAreas
        Else

            ' At least two shared vertices, that is a shared edge, are needed; with one or none
            ' the result is Nothing.
            If ConnectionPointsToRemove > 1 Then

                '****************************************************************************************
                'FlipAreas1
                '****************************************************************************************
                If ConnectionPointsToRemove < Vertexes1.Count - 1 Then

                Else
                    ' When nearly all of the first area's vertices are shared (count at least
                    ' Count - 1), the lists swap so the walk starts on the second area. Example: a
                    ' closed triangle has Count 4, so three connections trigger the swap.
                    Dim dum As TorterioArray
                    dum = Vertexes1
                    Vertexes1 = Nothing
                    Vertexes1 = Vertexes2
                    Vertexes2 = Nothing
                    Vertexes2 = dum
                    dum = Nothing
                End If
                '****************************************************************************************
                'FlipAreas1
                '****************************************************************************************

                '****************************************************************************************
                'CollectSelfconPoints
                '****************************************************************************************
                a = 0
                b = 0
                ' c and d are the walking directions (+1 or -1) along the first and second list,
                ' and a and b are the current indices.
                c = 1
                d = 1
                If NewArea Is Nothing Then NewArea = New TorterioArray
                ' Finds the first unconnected, unvisited vertex of the first area as the start; if
                ' none exists, a becomes -1 and no outline is built.
                While CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempStr <> "" Or CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl <> 0
                    a = a + c

                    If a >= Vertexes1.Count Then
                        a = -1
                        Exit While
                    End If
                End While
                If a >= 0 Then
                    ' Walks forward along the first area, collecting points, until it reaches a
                    ' connected vertex whose successor is connected too, the start of a shared
                    ' edge; the Mod by Count - 1 wraps the successor past the closing duplicate.
                    While CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempStr = "" OrElse CType(Vertexes1((a + c) Mod (Vertexes1.Count - 1)), OOCGeom.OOCGeomBaseXYZR).TempStr = ""

                        ' A visited vertex means the walk has come round to a point already in the
                        ' outline.
                        If CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl > 0 Then Exit While
                        ' Points within GeomTolerance of the last added point are skipped, so
                        ' coincident vertices from the two lists never appear twice in a row; each
                        ' added vertex has its visit count raised.
                        If NewArea.Count = 0 OrElse GetDist2d(CType(NewArea(NewArea.Count - 1), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR)) > MABaseApp.GeomTolerance Then
                            NewArea.Add(Vertexes1(a))
                            CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl += 1

                        End If
                        a = cun(a, c, 0, Vertexes1.Count - 2)

                    End While
                    ' Switches to the second area at the partner vertex stored in the tag.
                    b = CInt(Val(CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempStr))
                    ' If the successors in both lists coincide, walking the second area forward
                    ' would follow the shared edge, so it is walked backwards instead.
                    If MABaseApp.GeomTolerance > GetDist2d(CType(Vertexes1((a + 1) Mod (Vertexes1.Count - 1)), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2((b + 1) Mod (Vertexes2.Count - 1)), OOCGeom.OOCGeomBaseXYZR)) Then
                        d = -1
                    Else
                        d = 1
                    End If
                    ' Adds the partner vertex itself and steps off it; with an empty outline the
                    ' walk instead first skips all connected second-area vertices.
                    If NewArea.Count > 0 Then
                        If b < Vertexes2.Count AndAlso GetDist2d(CType(NewArea(NewArea.Count - 1), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR)) > MABaseApp.GeomTolerance Then
                            NewArea.Add(Vertexes2(b))
                            CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempDbl += 1
                        End If
                        b = cun(b, d, 0, Vertexes2.Count - 2)
                    Else
                        While CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempStr <> ""
                            b = cun(b, d, 0, Vertexes2.Count - 1)
                        End While
                    End If
                    ' Walks the second area while the current or next vertex is unconnected, or
                    ' while the current vertex still points back to switch vertex a, stopping at a
                    ' visited vertex.
                    While CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempStr = "" Or CType(Vertexes2(cun(b, d, 0, Vertexes2.Count - 2)), OOCGeom.OOCGeomBaseXYZR).TempStr = "" Or CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempStr = a.ToString
                        If CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempDbl > 0 Then Exit While
                        If NewArea.Count = 0 OrElse GetDist2d(CType(NewArea(NewArea.Count - 1), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR)) > MABaseApp.GeomTolerance Then
                            NewArea.Add(Vertexes2(b))
                            CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempDbl += 1

                        End If
                        b = cun(b, d, 0, Vertexes2.Count - 2)

                    End While
                    ' Returns to the first area at the partner of the current vertex, walking
                    ' forward if its successor is unconnected and otherwise backward, so the walk
                    ' leaves the shared edge.
                    a = CInt(Val(CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempStr))
                    If CType(Vertexes1(cun(a, 1, 0, Vertexes1.Count - 1)), OOCGeom.OOCGeomBaseXYZR).TempStr = "" Then
                        c = 1
                    Else
                        c = -1
                    End If
                    ' A partner that is already in the outline is stepped over once, and a
                    ' negative index wraps to the last slot.
                    If CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl > 0 Then

                        a = a + c
                        If a < 0 Then
                            a = Vertexes1.Count - 1
                            If a > Vertexes1.Count - 1 Then
                                a = 0
                            End If
                        End If
                    End If
                    ' Collects unvisited first-area vertices in the chosen direction until it
                    ' reaches one already in the outline; here cun wraps over Count - 1, so the
                    ' closing duplicate is included.
                    While a <= Vertexes1.Count - 1 And a >= 0 AndAlso CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl = 0

                        If CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl > 0 Then Exit While
                        If NewArea.Count = 0 OrElse GetDist2d(CType(NewArea(NewArea.Count - 1), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR)) > MABaseApp.GeomTolerance Then
                            NewArea.Add(Vertexes1(a))
                            CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl += 1

                        End If
                        a = cun(a, c, 0, Vertexes1.Count - 1)

                    End While
                    ' Adds the stopping vertex unless it is already visited or lies on top of the
                    ' last added point.
                    If CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl > 0 Then
                    Else
                        If NewArea.Count = 0 Then
                            NewArea.Add(Vertexes1(a))
                            CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl += 1

                        Else
                            If GetDist2d(CType(NewArea(NewArea.Count - 1), OOCGeom.OOCGeomBaseXYZR), CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR)) > MABaseApp.GeomTolerance Then
                                NewArea.Add(Vertexes1(a))
                                CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl += 1

                            End If
                        End If
                    End If
                    '****************************************************************************************
                    'CollectSelfconPoints
                    '****************************************************************************************

                    '****************************************************************************************
                    'AreaConnect3
                    '****************************************************************************************
                    If AreaConnect3 Is Nothing Then AreaConnect3 = New TorterioArray
                    ' The walk's markers are kept (clean = False), so the recursive call pairs
                    ' only unvisited vertices and returns the leftover outlines as a list of
                    ' outlines.
                    PolygonVertizesCorrection(Vertexes1)
                    PolygonVertizesCorrection(Vertexes2)
                    NewArea2 = AreaConnect3(Vertexes1, Vertexes2, False, False)
                    '****************************************************************************************
                    'AreaConnect3
                    '****************************************************************************************
                    If CalcArea(NewArea2) < MABaseApp.GeomTolerance Then
                        NewArea2 = Nothing
                    End If
                    ' An outline without area gives way to the recursive outlines, each added as
                    ' an outline of its own.
                    If CalcArea(NewArea) < MABaseApp.GeomTolerance Then
                        If NewArea2 IsNot Nothing Then TorterioArray.ArrayAdd(AreaConnect3, NewArea2)
                        NewArea = Nothing
                        NewArea2 = Nothing
                    End If

                    ' Only a walked outline that has area gets corrected.
                    If Not NewArea Is Nothing Then
                        PolygonVertizesCorrection(NewArea)
                    End If

                    '****************************************************************************************
                    'CombineSelfconectedAreas
                    '****************************************************************************************
                    If NewArea2 Is Nothing Then
                        AreaConnect3.Add(NewArea)
                    Else

                        If CalcArea(NewArea) > CalcArea(CType(NewArea2(0), TorterioArray)) Then
                            AreaConnect3.Add(NewArea)
                            For a = 0 To NewArea2.Count - 1
                                AreaConnect3.Add(PolygonVertizesCorrection(CType(NewArea2(a), TorterioArray)))
                            Next
                        Else
                            For a = 0 To NewArea2.Count - 1
                                AreaConnect3.Add(NewArea2(a))
                            Next
                            AreaConnect3.Add(NewArea)
                        End If

                    End If

                    '****************************************************************************************
                    'CombineSelfconectedAreas
                    '****************************************************************************************
                    If clean = True Then
                        For a = 0 To Vertexes1.Count - 1
                            a1 = ConnectionPointsToRemove

                            For b = 0 To Vertexes2.Count - 1
                                CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempStr = ""
                                CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempStr = ""
                                CType(Vertexes1(a), OOCGeom.OOCGeomBaseXYZR).TempDbl = 0
                                CType(Vertexes2(b), OOCGeom.OOCGeomBaseXYZR).TempDbl = 0
                            Next
                        Next
                    End If
                Else
                    ' With fewer than two connections, the areas are treated as not connected.
                    AreaConnect3 = Nothing
                End If
            End If

        End If

subError:
        ' Normal completion also reaches this label with Err.Number 0 and keeps the result; any
        ' error replaces the result with Nothing and clears the error state.
        If Err.Number = 0 Then
        Else

            AreaConnect3 = Nothing
            Err.Clear()
        End If
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Helper function that counts the steps in a cycle
    ''' </summary>
    ''' <param name="a">current posistion</param>
    ''' <param name="d">direction (-1, +1)</param>
    ''' <param name="gu">Lowerbound</param>
    ''' <param name="go">Upperbound</param>
    ''' <returns>Next position</returns>
    Private Function cun(ByVal a As Integer, ByVal d As Integer, ByVal gu As Integer, ByVal go As Integer) As Integer
        ' Advances a by d and wraps to the opposite bound when leaving gu..go, landing on the
        ' bound itself rather than carrying the overshoot, which matches the ±1 steps the callers
        ' pass. Example: cun(5, 1, 0, 5) gives 0, and cun(0, -1, 0, 5) gives 5.
        Dim ergebnis As Integer
        Dim ergebnis2 As Integer
        ergebnis2 = a + d
        If ergebnis2 > go Then
            ergebnis = gu
        ElseIf ergebnis2 < gu Then
            ergebnis = go
        Else
            ergebnis = ergebnis2
        End If
        Return ergebnis
    End Function

#End Region

#Region "Other functions"

    Public Function DisolveOutline(ByRef BaseArea As OOCGeomPoly, ByRef GeomObject As TorterioArray, ByRef Attributes As Collection, Optional ByVal Depth As Integer = 0, Optional ByVal ClearTempStr As Boolean = True, Optional ByVal MatchingAttributes As Boolean = True, Optional ByVal OnlyThisGeoms As Boolean = False) As OOCGeomPoly
        ' Wraps the single attribute collection in a one-element array so that DisolveOutlineAttAr
        ' can take it; all other arguments are passed on unchanged.
        Dim AttributeArr As New TorterioArray
        AttributeArr.Add(Attributes)
        DisolveOutline = DisolveOutlineAttAr(BaseArea, GeomObject, AttributeArr, Depth, ClearTempStr, MatchingAttributes, OnlyThisGeoms)
    End Function

#End Region

End Module
End Namespace
