' Turns bulged polygon edges into chains of straight points, splits a new area against existing
' polygons, and breaks self-crossing vertex rings into separate rings, with small helpers for
' matching, containment and point snapping. Segmentation runs from GetSegmentedVertizes, edge by
' edge, into GetSegmentsOfPoints, which sizes its steps with GetSegmentAngle. AreaSplit cuts both
' ways between the new area and each cutting polygon, can delete replaced polygons from the theme,
' and calls itself on the pieces until a pass makes no cut. SelfCut likewise recurses on its
' pieces. These paths read the tolerance, new object IDs and the delete event from the shared
' MABaseApp, so it must be assigned first.
Imports System.Math
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Module M_Math

    'Sometimes used Constants
    Const LLX As Short = 0
    Const LLY As Short = 1
    Const URX As Short = 2
    Const URY As Short = 3

    Public Const FarEnd As Double = 99999999999999


    ''' <summary>
    ''' Shared application object. GetSegmentsOfPoints reads GeomTolerance from it, and AreaSplit
    ''' reads GeomTolerance, GetNewObjID and EventStarter_GeomDelete, so it must be set before those
    ''' methods run.
    ''' </summary>
    Public MABaseApp As Application
    Dim tRecNeighbours As TORTERIOArray
    Dim debugcolorcount As Integer
    ''' <summary>
    ''' 2π, −2π and −π bound the ranges of the angle difference tested in GetSegmentsOfPoints.
    ''' </summary>
    Const PI2 As Double = 6.283185307179586
    Const PI2Neg As Double = -6.283185307179586
    Const PINeg As Double = -3.141592653589793
    Dim DebugDraw As Boolean = False

#Region "Segmentation of Circulars and Arcs"
    ''' <summary>
    ''' Example: Buldge 0.5 on a 10-unit chord gives 0.5*10/2 = 2.5, so with MaxBuldgeErr 0.1 that
    ''' edge is replaced by straight points, while with MaxBuldgeErr 3 vertex i is copied unchanged.
    ''' A list with a single vertex yields an empty result.
    ''' </summary>
    Public Function GetSegmentedVertizes(ByVal vertizes As TORTERIOArray, ByVal MaxBuldgeErr As Double) As TORTERIOArray
        Dim i As Integer
        Dim newVerts As New TORTERIOArray
        Dim newVertTmp As TORTERIOArray
        Dim z As Integer
        ' Holds the last vertex, which the loop never adds; it is appended after the loop unless
        ' CmpPoint finds it equal to the last point already added.
        Dim tFirstPnt As OOCGeomBaseXYZR = vertizes.Item(vertizes.Count - 1)

        Try
            If vertizes.Count > 1 Then

                'Alle Polypunkte durchlaufen
                For i = 0 To vertizes.Count - 2
                    ' The bulge of vertex i describes the edge to vertex i+1, so the last vertex's
                    ' bulge is never read. MaxBuldgeErr is compared with the arc's height over the
                    ' chord (half the chord times the bulge).
                    If CType(vertizes.Item(i), OOCGeom.OOCGeomBaseXYZR).Buldge = 0 Or Math.Abs(CType(vertizes.Item(i), OOCGeom.OOCGeomBaseXYZR).Buldge) * GetDist2d(vertizes.Item(i), vertizes.Item(i + 1)) / 2 <= MaxBuldgeErr Then
                        ' The same vertex object is kept, bulge included, so arcs within the
                        ' tolerance stay arcs in the output.
                        newVerts.Add(vertizes.Item(i))
                    Else
                        ' A failure here is logged and the loop goes on with the next edge, so the
                        ' result may lack vertex i or some of that edge's arc points.
                        Try
                            newVertTmp = GetSegmentsOfPoints(vertizes.Item(i), vertizes.Item(i + 1), CType(vertizes.Item(i), OOCGeom.OOCGeomBaseXYZR).Buldge, MaxBuldgeErr)
                            ' newVertTmp runs from P2 back to P1, so reading it backwards appends
                            ' the arc in polygon order from vertex i: vertex i without its bulge,
                            ' the inner points, but not P2, which comes with the next vertex.
                            newVerts.Add(New OOCGeom.OOCGeomBaseXYZR(CType(vertizes.Item(i), OOCGeom.OOCGeomBaseXYZR).X, CType(vertizes.Item(i), OOCGeom.OOCGeomBaseXYZR).Y, CType(vertizes.Item(i), OOCGeom.OOCGeomBaseXYZR).Z))
                            ' Index 0 is P2 and the last index is P1, so this range yields only
                            ' the points between them.
                            For z = newVertTmp.Count - 2 To 1 Step -1
                                If Not newVertTmp.Item(z) Is Nothing Then newVerts.Add(newVertTmp.Item(z))
                            Next z
                        Catch
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while segmenting Poly. Attention: This could cause wrong Geometry!", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End Try
                    End If
                Next i
                If Not (CmpPoint(tFirstPnt, newVerts.Item(newVerts.Count - 1))) Then
                    newVerts.Add(tFirstPnt)
                End If
            End If
        Catch
            ' On an outer failure the points collected so far are still returned.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error segmenting Poly. Attention: This could cause wrong Geometry!", Nothing, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try
        Return newVerts
    End Function

    ''' <summary>
    ''' Rebuilds the arc from P1 to P2 for the given Buldge. It finds the arc's apex, derives the
    ''' centre and radius, then places points at whole multiples of the step angle from
    ''' GetSegmentAngle. Without an error the list starts with P2 and ends with P1, the order
    ''' GetSegmentedVertizes reads it in. On failure the message is logged and the partial list is
    ''' returned.
    ''' </summary>
    Private Function GetSegmentsOfPoints(ByVal P1 As OOCGeom.OOCGeomBaseXYZR, ByVal P2 As OOCGeom.OOCGeomBaseXYZR, ByVal Buldge As Double, ByVal MaxBuldgeErr As Double) As TORTERIOArray
        Dim tMidPnt As OOCGeom.OOCGeomBaseXYZR = GetMidPoint(P1, P2)
        Dim tIPnt As OOCGeom.OOCGeomBaseXYZR
        Dim tPBase1 As OOCGeom.OOCGeomBaseXYZR
        Dim tPBase2 As OOCGeom.OOCGeomBaseXYZR
        Dim tPBase3 As OOCGeom.OOCGeomBaseXYZR
        Dim tPBase4 As OOCGeom.OOCGeomBaseXYZR
        Dim tRadius As Double
        Dim newSeg As New TORTERIOArray
        Dim newVert As OOCGeom.OOCGeomBaseXYZR
        Dim lenSegment As Double
        Try
            ' The rotation gives PointNormalDist the chord direction, so the shift below runs
            ' perpendicular to the chord.
            tMidPnt.Rotation = AngleFromXAxis(P1, P2)
            ' Sagitta of the arc, half the chord times Buldge; its sign picks the side of the
            ' chord the apex lies on.
            lenSegment = GetDist2d(P1, P2) * Buldge / 2
            tMidPnt = PointNormalDist(tMidPnt, -lenSegment)
            ' Midpoints of the two half-chords P1–apex and apex–P2; the perpendiculars through
            ' them both pass through the circle centre.
            tPBase1 = GetMidPoint(P1, tMidPnt)
            tPBase2 = GetMidPoint(P2, tMidPnt)
            tPBase1.Rotation = AngleFromXAxis(P1, tMidPnt)
            tPBase2.Rotation = AngleFromXAxis(tMidPnt, P2)
            ' The offset of 5 only fixes a second point on each perpendicular; any nonzero length
            ' gives the same line.
            tPBase3 = PointNormalDist(tPBase1, -5)
            tPBase4 = PointNormalDist(tPBase2, -5)
            ' The crossing of the two perpendiculars is the centre. Example: P1 (0,0), P2 (10,0),
            ' Buldge 1 gives sagitta 5, an apex 5 away from (5,0), centre (5,0) and radius 5.
            tIPnt = IntersectionVector(tPBase1, tPBase3, tPBase2, tPBase4, True, True, True)


            ' The radius is measured to the apex, which lies on the circle.
            tRadius = GetDist2d(tIPnt, tMidPnt)

            Dim tNextPnt As Double
            Dim tStartingPnt As Double
            Dim tAngle As Double
            Dim tCount As Integer
            Dim vctChangeDirection As Boolean = False

            tStartingPnt = Abs(AngleFromXAxis(tIPnt, P1))
            tNextPnt = AngleFromXAxis(tIPnt, P2)

            'First test if Angle1>Angle2 => if Angle1 Positive and Angle2 negativ then reverse the wholy- Calculation must be Positive!) 
            tAngle = GetSegmentAngle(tRadius, MaxBuldgeErr)


            ' tAngle comes from the MaxBuldgeErr given to GetSegmentedVertizes. Up to |Buldge| 1
            ' the branches take the sweep of at most PI between the two
            ' angles; above 1 they take the complementary sweep of at least PI. Direction comes
            ' from the angle difference, except for a half circle (|Buldge| 1), where both sweeps
            ' are PI and the sign of Buldge decides: positive runs counter-clockwise from P1.
            If Math.Abs(Buldge) = 1 Then
                ' Half circle: the count is π over the step angle. Example: radius 5 and
                ' MaxBuldgeErr 0.1 give a step of about 0.4007, and CInt(7.84) = 8.
                tCount = CInt(PI / tAngle)
                If Buldge > 0 Then tAngle = -tAngle
            ElseIf Math.Abs(Buldge) <= 1 Then 'postiv Bulge
                If tStartingPnt - tNextPnt <= (PI) AndAlso tStartingPnt - tNextPnt > 0 Then 'same direction Positiv
                    ' CInt rounds to the nearest whole number, so the steps may end a little short
                    ' of or past the far endpoint; both endpoints are added explicitly below.
                    tCount = CInt((tStartingPnt - tNextPnt) / tAngle)
                ElseIf tStartingPnt - tNextPnt <= (PI2) AndAlso tStartingPnt - tNextPnt > (PI) Then 'Direction is different  
                    tCount = CInt(((PI2) - (tStartingPnt - tNextPnt)) / tAngle)
                    tAngle = -tAngle
                ElseIf tStartingPnt - tNextPnt <= 0 AndAlso tStartingPnt - tNextPnt > (PINeg) Then 'same Direction Negative
                    tCount = CInt((tNextPnt - tStartingPnt) / tAngle)
                    tAngle = -tAngle
                ElseIf tStartingPnt - tNextPnt <= (PINeg) AndAlso tStartingPnt - tNextPnt > (PI2Neg) Then 'another Direction
                    tCount = CInt(((PI2) - (tNextPnt - tStartingPnt)) / tAngle)
                End If
            Else
                If tStartingPnt - tNextPnt <= (PI) AndAlso tStartingPnt - tNextPnt > 0 Then 'same direction Positiv
                    tCount = CInt(((PI2) - (tStartingPnt - tNextPnt)) / tAngle)
                    tAngle = -tAngle
                ElseIf tStartingPnt - tNextPnt <= (PI2) AndAlso tStartingPnt - tNextPnt > (PI) Then  'Direction is different  
                    tCount = CInt((tStartingPnt - tNextPnt) / tAngle)
                ElseIf tStartingPnt - tNextPnt <= 0 AndAlso tStartingPnt - tNextPnt > (PINeg) Then  'same Direction Negative
                    tCount = CInt(((PI2) - (tNextPnt - tStartingPnt)) / tAngle)
                ElseIf tStartingPnt - tNextPnt <= (PINeg) AndAlso tStartingPnt - tNextPnt > (PI2Neg) Then 'another Direction
                    tCount = CInt((tNextPnt - tStartingPnt) / tAngle)
                    tAngle = -tAngle
                End If
            End If


            Dim vctFirstPnt As OOCGeom.OOCGeomBaseXYZR
            Dim tModAngle As Double

            ' A negative step means the list is built from P1. The first point is the multiple of
            ' the step angle nearest P1's angle, the step is made positive, and the list is
            ' reversed at the end. Otherwise building starts at the multiple nearest P2's angle.
            If tAngle < 0 Then
                tModAngle = Round((tStartingPnt / tAngle)) * tAngle
                ' Generated points get Z 0, whatever the Z of P1 and P2.
                vctFirstPnt = New OOCGeom.OOCGeomBaseXYZR(Cos(tModAngle) * tRadius + tIPnt.X, Sin(tModAngle) * tRadius + tIPnt.Y, 0)
                tAngle = -1 * tAngle
                vctChangeDirection = True
            Else
                tModAngle = Round((tNextPnt / tAngle)) * tAngle
                vctFirstPnt = New OOCGeom.OOCGeomBaseXYZR(Cos(tModAngle) * tRadius + tIPnt.X, Sin(tModAngle) * tRadius + tIPnt.Y, 0)
            End If
            ' The starting endpoint goes first; the other endpoint is added after the loop.
            newSeg.Add(IIf(vctChangeDirection, P1, P2))
            ' Makes tCount − 1 points at tAngle, 2·tAngle and so on from vctFirstPnt around the
            ' centre; with tCount 1 or less none are made.
            For tZ As Integer = 1 To tCount - 1
                'Neue Via an die entsprechende Stelle einfügen
                newVert = RotateVector(tIPnt, vctFirstPnt, tAngle * tZ)

                ' Only the first and last generated points are tested. Snapping to multiples of
                ' the step can put them onto an endpoint, so they are dropped when within
                ' GeomTolerance of P1 or P2.
                If tZ <> 1 AndAlso tZ <> tCount - 1 Then
                    newSeg.Add(newVert)
                Else
                    If GetDist2d(newVert, P1) > MABaseApp.GeomTolerance AndAlso GetDist2d(newVert, P2) > MABaseApp.GeomTolerance Then
                        newSeg.Add(newVert)
                    End If
                End If
            Next tZ
            newSeg.Add(IIf(vctChangeDirection, P2, P1))

            ' Reversing puts P2 first again, matching the other direction.
            If vctChangeDirection = True Then
                newSeg.Reverse()
            End If

        Catch
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while segmenting Poly. Attention: This could cause wrong Geometry!", Nothing, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try
        Return newSeg
    End Function

    'Gets the Maximum Segment Angle
    Private Function GetSegmentAngle(ByVal Radius As Double, ByVal MaxBuldgeErr As Double) As Double
        ' Gives the central angle of a chord whose arc rises exactly MaxBuldgeErr above it. The
        ' centre lies Radius − MaxBuldgeErr from the chord, and half the angle is the arccos of
        ' that over Radius. Example: Radius 5 and MaxBuldgeErr 0.1 give 2·acos(0.98) ≈ 0.4007.
        ' MaxBuldgeErr must be above 0 and at most 2·Radius for Acos to give a positive finite
        ' angle.
        Dim pnt1Tmp As Double
        Dim tAngle As Double
        'Testende Strecke; Rechter Winkel auf der gleichschenklichen Mittelsenkrechten der Sehne (=>38.cos Satz)
        pnt1Tmp = Radius - MaxBuldgeErr
        'Rechter winkel= arccos (Ankathete /Hypotenuse)
        tAngle = 2 * Acos(pnt1Tmp / (Radius))
        Return tAngle
    End Function
#End Region

    'Die Funktion splittet die Fläche hierarchisch; Die Fläche wird so oft gesplittet bis keine weiteren Cuttings möglich sind!
    Public Function AreaSplit(ByVal newVertizes As TORTERIOArray, ByVal tCuttingPolys As TORTERIOArray, ByVal newTheme As cOOCTheme,
                              ByVal newAttributes As Collection, ByVal msgid As OOCKernelMessage, Optional doKilldoubleAreas As Boolean = True, Optional doChanges As Boolean = True, Optional ByVal Depth As Integer = 0) As TORTERIOArray 'Kann Eine oder mehrere Flächen zurückgeben

        ' Splits newVertizes against each cutting polygon, and each polygon against it, and
        ' returns the resulting OOCGeomPoly pieces. Cut pieces of existing polygons keep their
        ' theme and attributes, while pieces of the new area use newTheme and newAttributes; any
        ' piece inside or on newVertizes then gets newAttributes and is marked changed. With
        ' doChanges, replaced polygons found in newTheme are deleted from it. After a cut, the
        ' pieces are split again one Depth deeper, stopping where a call finds no cut. Errors are
        ' logged and give Nothing.
        Dim newPolys As New TORTERIOArray 'Ist die zurückgegebene Fläche, welche rekursiv verändert wird
        Dim newAreas As New TORTERIOArray 'Enthält die neuen Subflächen
        If Depth > 50 Then
            Depth = Depth
        End If


        Dim newPolysTmp As TORTERIOArray
        Dim j As Integer
        Dim tPolysCopy As New TORTERIOArray
        Dim tPolysCopy2 As TORTERIOArray
        Dim vctChilds As TORTERIOArray

        ' Working copy of the cutters. Polygons split into several pieces leave it, and what
        ' remains serves both the recursive calls and KillDoubleAreas.
        For xCount As Integer = 0 To tCuttingPolys.Count - 1
            tPolysCopy.Add(tCuttingPolys.Item(xCount))
        Next xCount

        'Eine Schleife
        Dim DidCutting As Boolean = False
        Try
            Dim j1 As Integer
            If Not tCuttingPolys Is Nothing AndAlso tCuttingPolys.Count > 0 Then
                Dim polysToDelete As New TORTERIOArray
                For Each uCUtPly As OOCGeom.OOCGeomPoly In tCuttingPolys
                    'Do not cut with itselfe
                    If Not CmpAreaSoft(uCUtPly.Vertizes, newVertizes) Then
                        'Filter only areas whose cut another one
                        vctChilds = FilterCutPolys(newVertizes, uCUtPly.FastChildObjects)
                        ' First direction: the existing polygon is cut by the new area.
                        newPolysTmp = AreaCutWChilds(uCUtPly.Vertizes, newVertizes, vctChilds)
                        'Reduce the Parent Poly and make child Poly if there were some cuttings WITH CHILDS
                        If Not newPolysTmp Is Nothing AndAlso newPolysTmp.Count = 1 AndAlso (cmpArea(newPolysTmp(0), uCUtPly.Vertizes) OrElse cmpArea(newPolysTmp(0), newVertizes)) Then
                            ' A single piece equal to either input means nothing was cut.
                            newPolysTmp = Nothing
                        End If

                        'There was a cut so Edid the attributes of the area
                        If Not newPolysTmp Is Nothing AndAlso newPolysTmp.Count > 0 Then
                            DidCutting = True
                            ' A polygon broken into several pieces stops being a cutter for the
                            ' recursion.
                            If newPolysTmp.Count > 1 Then
                                tPolysCopy.Remove(uCUtPly)
                            End If
                            ' The original is deleted when it was split, or when its one piece
                            ' differs from it.
                            If newPolysTmp.Count > 1 OrElse Not CmpAreaSoft(uCUtPly.Vertizes, newPolysTmp(0)) Then
                                polysToDelete.Add(uCUtPly)
                            End If
                            For Each vctChildBho As TORTERIOArray In newPolysTmp
                                ' Only pieces with positive Area are kept.
                                Dim newPoly As New OOCGeomPoly(uCUtPly.Theme, MABaseApp.GetNewObjID, vctChildBho, uCUtPly.Attributes, 0)
                                If newPoly.Area > 0 Then
                                    j = newPolys.Add(newPoly)
                                End If

                            Next vctChildBho
                        End If
                        ' The new area itself is the seed; it is added once, at the first cutting
                        ' polygon that differs from it.
                        If newAreas.Count = 0 Then
                            newAreas.Add(newVertizes)
                        End If
                        'Cutting for the Copied Areas
                        For j1 = 0 To newAreas.Count - 1
                            ' Second direction: each piece of the new area collected so far is cut
                            ' by this polygon, and the resulting pieces are appended to newAreas
                            ' in its place. Children are filtered against the whole new area, not
                            ' against the piece.
                            vctChilds = FilterCutPolys(newVertizes, uCUtPly.FastChildObjects)
                            newPolysTmp = AreaCutWChilds(CType(newAreas(j1), TORTERIOArray), uCUtPly.Vertizes, vctChilds)
                            'Reduce the Parent Poly and make child Poly if there were some cuttings
                            If Not newPolysTmp Is Nothing AndAlso newPolysTmp.Count = 1 AndAlso (cmpArea(newPolysTmp(0), uCUtPly.Vertizes) OrElse cmpArea(newPolysTmp(0), newVertizes)) Then
                                newPolysTmp = Nothing
                            End If

                            If Not newPolysTmp Is Nothing AndAlso newPolysTmp.Count > 0 Then
                                If newPolysTmp.Count > 1 Then
                                    tPolysCopy.Remove(uCUtPly)
                                End If
                                newAreas.RemoveAt(j1)
                                ' The next area has moved into slot j1; it is cut in the next pass.
                                j1 -= 1
                                DidCutting = True
                                For Each vctChildBho As TORTERIOArray In newPolysTmp
                                    tPolysCopy2 = Nothing
                                    If tPolysCopy2 Is Nothing Then
                                        'Neue Schnittobjekte um die Hierarchische Struktur zu erhalten
                                        newAreas.Add(vctChildBho)
                                    Else
                                        For Each newPnt As TORTERIOArray In tPolysCopy2
                                            newAreas.Add(newPnt)
                                        Next newPnt
                                    End If
                                Next vctChildBho
                            End If
                        Next j1
                    End If
                Next uCUtPly
                ' The delete event gets only the polygons still present in newTheme, before they
                ' are removed from GeomObjects.
                If doChanges AndAlso polysToDelete.Count > 0 Then
                    Dim delPolys As New TORTERIOArray
                    For Each delPolyID As OOCGeom.OOCGeomPoly In polysToDelete
                        If Not newTheme.GeomObjects.Geom_GetByKey(delPolyID.Key) Is Nothing Then
                            delPolys.Add(delPolyID)
                        End If
                    Next
                    MABaseApp.EventStarter_GeomDelete(msgid, delPolys)
                    For Each delPolyID As OOCGeom.OOCGeomPoly In polysToDelete
                        If Not newTheme.GeomObjects.Geom_GetByKey(delPolyID.Key) Is Nothing Then
                            newTheme.GeomObjects.Remove(newTheme.GeomObjects.Geom_GetByKey(delPolyID.Key))
                        End If
                    Next
                End If

                'There was no Area maybe because it cuts all 
                If newAreas.Count = 0 Then
                    ' Reached only when every cutting polygon matched newVertizes. The new area
                    ' then stays whole, gets a fresh positive ID and is detached from its smallest
                    ' parent.
                    Dim newPoly As New OOCGeomPoly(newTheme, MABaseApp.GetNewObjID, newVertizes, newAttributes, 0)
                    newPoly.IsNew = True
                    newPolys.Add(newPoly)
                    If Not newPoly.SmallestParent Is Nothing Then
                        newPoly.SmallestParent.UnRegisterChild(newPoly)
                    End If
                End If

                ' New-area pieces get negative IDs, unlike the pieces of cut existing polygons.
                For Each newAreas1 As TORTERIOArray In newAreas
                    Dim newPoly2 As New OOCGeomPoly(newTheme, -MABaseApp.GetNewObjID, newAreas1, newAttributes, 0)
                    newPoly2.IsNew = True
                    newPolys.Add(newPoly2)
                Next

                'Complete all Polys to be Changed
                For Each newPoly3 As OOCGeomPoly In newPolys
                    ' Pieces of existing polygons that fall inside the new area take over its
                    ' attributes.
                    If IsInOnArea(newVertizes, newPoly3.Vertizes, Nothing) Then
                        newPoly3.Attributes = newAttributes
                        newPoly3.IsChanged = True
                    End If
                Next

                'Kill Areas with Area Zero
                newPolys = KillZeroAreas(newPolys)


                Dim outArray As New TORTERIOArray
                For Each newPoly4 As OOCGeomPoly In newPolys
                    ' Spike removal changes each polygon in place. Polygons for which it returns
                    ' Nothing are dropped only when doKilldoubleAreas is set, since outArray
                    ' replaces newPolys only then.
                    Dim removeSpikes As TORTERIOArray = RemoveSpikesFromPoly(newPoly4.Vertizes, True)
                    If Not removeSpikes Is Nothing Then
                        newPoly4.Vertizes = removeSpikes
                        outArray.Add(newPoly4)
                    End If
                Next

                If doKilldoubleAreas Then
                    newPolys = outArray
                    'Kill Polys with Area Twice or more
                    newPolys = KillDoubleAreas(newPolys, tPolysCopy)
                End If

                Dim newPolysReturnTmpCuts As New TORTERIOArray
                ' Without a cut the pieces are final and no recursive call is made, which ends the
                ' recursion.
                If Not DidCutting Then
                    newPolysReturnTmpCuts = newPolys
                Else
                    'Created new Polys but was also a cut
                    Dim newPolysReturn As TORTERIOArray
                    Dim CuttingPolys As New TORTERIOArray
                    TORTERIOArray.ArrayAdd(CuttingPolys, tPolysCopy)

                    ' Duplicates among the remaining cutters are removed before the recursive
                    ' calls.
                    CuttingPolys = KillDoubleAreas(CuttingPolys, Nothing)

                    For Each kpnewarea As OOCGeomPoly In newPolys
                        ' Pieces with area at or below GeomTolerance are dropped here.
                        If kpnewarea.Area > MABaseApp.GeomTolerance Then
                            If Not cmpArea(kpnewarea.Vertizes, newVertizes) Then

                                ' The recursive call skips its own double-area kill (False); this
                                ' level does it afterwards.
                                newPolysReturn = AreaSplit(kpnewarea.Vertizes, CuttingPolys, newTheme, kpnewarea.Attributes, msgid, False, doChanges, Depth + 1)
                                'Polys returned from Area-Split
                                If Not newPolysReturn Is Nothing AndAlso newPolysReturn.Count > 0 Then
                                    'brand new Cutting Polys only Add the new Zeros
                                    For Each newSplittedPOlys As OOCGeomPoly In newPolysReturn
                                        ' Every piece from the recursion gets a fresh negative
                                        ' ExternalID.
                                        newSplittedPOlys.ExternalID = -MABaseApp.GetNewObjID
                                        newPolysReturnTmpCuts.Add(newSplittedPOlys)
                                    Next
                                    newPolysReturn = New TORTERIOArray
                                Else
                                    ' A piece for which the recursion returns nothing is kept as
                                    ' it is.
                                    newPolysReturnTmpCuts.Add(kpnewarea)
                                End If
                            Else
                                newPolysReturnTmpCuts.Add(kpnewarea)
                            End If
                        End If
                    Next

                    If doKilldoubleAreas Then
                        'Kill Polys with Area Twice or more
                        newPolysReturnTmpCuts = KillDoubleAreas(newPolysReturnTmpCuts, tPolysCopy)
                    End If
                End If

                ' Final cleanup at every level: spikes and loops are removed, then zero-area and
                ' duplicate polygons are dropped.
                For Each newpol As OOCGeomPoly In newPolysReturnTmpCuts
                    newpol.Vertizes = RemoveSpikesFromPoly(newpol.Vertizes, True)
                    newpol.Vertizes = Loop_Remove(newpol.Vertizes, True)
                Next

                newPolysReturnTmpCuts = KillZeroAreas(newPolysReturnTmpCuts)
                newPolysReturnTmpCuts = KillDoubleAreas(newPolysReturnTmpCuts, Nothing)
                Return newPolysReturnTmpCuts
            Else
                'Just return the newVericisi simple Area for no Cuts
                newPolys.Add(New OOCGeom.OOCGeomPoly(newTheme, -1, newVertizes, newAttributes, 0))
                Return newPolys
            End If

        Catch ex As Exception
            ' Any exception logs the error and returns Nothing; deletions made before it stay in
            ' effect.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error splittting Polys.", Err, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Splits a self-crossing vertex ring into rings that do not cross, returning Nothing when no
    ''' crossing is split. It finds a pair of non-adjacent intersecting edges, inserts the crossing
    ''' point into both edges of a cloned ring, cuts the ring there with AreaCut and calls itself on
    ''' each piece. Only the first accepted crossing is handled at each level; the rest fall to the
    ''' recursion.
    ''' </summary>
    Public Function SelfCut(ByVal uVertizes As TORTERIOArray) As TORTERIOArray
        Dim returnVertizes As TORTERIOArray = Nothing

        Dim iVertizeAr As TORTERIOArray
        Dim newIntP As OOCGeom.OOCGeomBaseXYZR
        Dim newIntPBck As OOCGeom.OOCGeomBaseXYZR
        Dim bCutting As Boolean

        ' The input list stays untouched; inserts go into the clone.
        iVertizeAr = uVertizes.ClonePAr
        For i As Integer = 0 To iVertizeAr.Count - 2
            ' Example with 6 vertices (edges 0 to 4): for i 0 the edges j 2 and 3 are tested, and
            ' j 4 is skipped because |4 − 0| equals Count − 2, the first and last edge meeting at
            ' the ring's ends. Below i, only edges up to i − 3 are tested.
            For j As Integer = 0 To iVertizeAr.Count - 2
                'NO Block Cut 
                If (j < i - 2 OrElse j > i + 1) AndAlso (Abs(j - i) - (iVertizeAr.Count - 2) <> 0) Then
                    ' PossibleIntersection acts as a quick prefilter before the exact crossing
                    ' point is computed.
                    If PossibleIntersection(iVertizeAr(i), iVertizeAr(i + 1), iVertizeAr(j), iVertizeAr(j + 1), True, False, True) Then
                        newIntP = IntersectionVector(iVertizeAr(i), iVertizeAr(i + 1), iVertizeAr(j), iVertizeAr(j + 1), False, False, False)
                    Else
                        newIntP = Nothing
                    End If
                    If Not newIntP Is Nothing Then
                        ' Two separate point objects at the crossing, one for edge i and one for
                        ' edge j; TempDbl records the index of each in the ring.
                        newIntPBck = New OOCGeom.OOCGeomBaseXYZR(newIntP.X, newIntP.Y, newIntP.Z, 0)
                        ' A crossing on an existing vertex stores that vertex's index instead of
                        ' inserting a point.
                        If PointOnPolyVertize(iVertizeAr, newIntP) Then
                            Dim tDoinsert As Boolean = False
                            If CmpPoint(iVertizeAr(i), newIntP) Then
                                newIntP.TempDbl = i
                                tDoinsert = True
                            ElseIf CmpPoint(iVertizeAr(i + 1), newIntP) Then
                                newIntP.TempDbl = i + 1
                                tDoinsert = True
                            End If
                            If Not tDoinsert Then
                                newIntP.TempDbl = IIf(i > j, i + 2, i + 1)
                                iVertizeAr.Insert(newIntP.TempDbl, newIntP)
                            End If
                            tDoinsert = False
                            If CmpPoint(iVertizeAr(j), newIntP) Then
                                newIntPBck.TempDbl = j
                                tDoinsert = True
                            ElseIf CmpPoint(iVertizeAr(j + 1), newIntP) Then
                                newIntPBck.TempDbl = j + 1
                                tDoinsert = True
                            End If
                            If Not tDoinsert Then
                                ' j + 2 allows for the point just inserted into the earlier edge
                                ' i.
                                newIntPBck.TempDbl = IIf(i < j AndAlso iVertizeAr(i + 1) Is newIntP, j + 2, j + 1)
                                iVertizeAr.Insert(newIntPBck.TempDbl, newIntPBck)
                            End If
                        Else
                            ' Example i 1, j 4: newIntP is inserted at 2 first, so edge j now
                            ' spans 5 to 6 and newIntPBck goes in at 6 (j + 2).
                            newIntPBck.TempDbl = IIf(i < j, j + 2, j + 1)
                            newIntP.TempDbl = IIf(i > j, i + 2, i + 1)

                            iVertizeAr.Insert(newIntP.TempDbl, newIntP)
                            iVertizeAr.Insert(newIntPBck.TempDbl, newIntPBck)
                        End If
                        Dim newArs As TORTERIOArray
                        ' AreaCut splits the ring at the two recorded positions.
                        newArs = AreaCut(iVertizeAr, newIntP, newIntPBck, Nothing)

                        ' Pieces left empty after removing duplicate points are dropped.
                        Dim rearAr As New TORTERIOArray    'Deletes all doublicate Points
                        For ii As Integer = 0 To newArs.Count - 1
                            Dim rear As TORTERIOArray = KilldoublePoints(newArs(ii), False)
                            If rear.Count > 0 Then
                                rearAr.Add(rear)
                            End If
                        Next
                        newArs = rearAr

                        'ermittelt, ob die Punkte auf der linken Seite der Linie sind und einem schnittpolygon entstammen
                        Dim CanCut As Boolean = True
                        ' Every ordered pair is tested, a piece against itself included. Any piece
                        ' lying inside another apart from one point rejects this crossing, and the
                        ' search goes on with the next j, keeping the points already inserted.
                        For Each tAr As TORTERIOArray In newArs
                            For Each uAr As TORTERIOArray In newArs
                                If IsInAreaExcept1Pnt(tAr, uAr, Nothing) Then
                                    CanCut = False
                                    returnVertizes = Nothing
                                End If
                            Next
                        Next
                        If CanCut Then
                            For Each tAr As TORTERIOArray In newArs
                                ' A piece equal to the whole input is dropped, which keeps the
                                ' recursion from running on the same ring.
                                If Not cmpArea(tAr, uVertizes) Then
                                    Dim newArs2 As TORTERIOArray = SelfCut(tAr)

                                    ' Nothing from the recursion means the piece has no crossing
                                    ' left, so the piece itself is kept.
                                    If Not newArs2 Is Nothing Then
                                        For Each tAr2 As TORTERIOArray In newArs2
                                            If returnVertizes Is Nothing Then
                                                returnVertizes = New TORTERIOArray
                                            End If
                                            tAr2 = KilldoublePoints(tAr2, False)
                                            returnVertizes.Add(tAr2)
                                        Next
                                    Else
                                        If returnVertizes Is Nothing Then
                                            returnVertizes = New TORTERIOArray
                                        End If
                                        tAr = KilldoublePoints(tAr, False)
                                        returnVertizes.Add(tAr)
                                    End If
                                Else
                                    'Area has the same Extents we will have a problem here!
                                End If
                            Next
                            ' Leaves both loops after the first accepted crossing.
                            bCutting = True
                            Exit For
                        End If
                    End If
                End If
            Next
            If bCutting Then
                Exit For
            End If
        Next
        iVertizeAr = KilldoublePoints(iVertizeAr, False)

        ' Final removal of zero-area and duplicate rings.
        If returnVertizes IsNot Nothing Then
            returnVertizes = KillZeroAreas(returnVertizes)
            returnVertizes = KillDoubleAreasVert(returnVertizes, Nothing, Nothing)
        End If
        Return returnVertizes

    End Function

    ''' <summary>
    ''' Returns the first polygon in CheckAreas that CmpAreaSoft finds equal to newVertizes,
    ''' skipping those whose ExternalID equals ExtIDFromNewVerts; with the default 0, polygons with
    ''' ExternalID 0 are never returned. Gives Nothing for no match or when CheckAreas is Nothing.
    ''' </summary>
    Public Function findEqualPoly(ByVal newVertizes As TORTERIOArray, ByVal CheckAreas As TORTERIOArray, Optional ByVal ExtIDFromNewVerts As Long = 0) As OOCGeomPoly
        Dim retpoly As OOCGeomPoly = Nothing
        If Not CheckAreas Is Nothing Then
            For Each bpoly As OOCGeomPoly In CheckAreas
                If bpoly.ExternalID <> ExtIDFromNewVerts Then
                    If CmpAreaSoft(bpoly.Vertizes, newVertizes) Then
                        Return bpoly
                    End If
                End If
            Next
        End If
        Return retpoly
    End Function

    ''' <summary>
    ''' True as soon as the midpoint of one edge of tInArea is off tOutArea's boundary and
    ''' PointInArea reports 1 for it; otherwise False, including for fewer than two points. Edges
    ''' run from each point to the next, so a closing edge is tested only if the last point repeats
    ''' the first. OutAreaExtents is passed through to PointInArea.
    ''' </summary>
    Private Function AreaInArea(ByVal tOutArea As TORTERIOArray, ByVal tInArea As TORTERIOArray, Optional ByVal OutAreaExtents As TORTERIOArray = Nothing) As Boolean

        Dim tAnswer As Boolean = False
        Dim vctMidPoint As OOCGeom.OOCGeomBaseXYZR
        For i As Integer = 0 To tInArea.Count - 2
            vctMidPoint = GetMidPoint(CType(tInArea(i), OOCGeom.OOCGeomBaseXYZR), CType(tInArea(i + 1), OOCGeom.OOCGeomBaseXYZR))
            If Not PointOnArea(tOutArea, vctMidPoint, False, Nothing) Then
                If PointInArea(vctMidPoint, tOutArea, OutAreaExtents) = 1 Then
                    tAnswer = True
                    Exit For
                End If
            End If
        Next
        Return tAnswer
    End Function

    ''' <summary>
    ''' Snaps each point of ArVert2Ext onto the point of ArVert1Ext that GetPointWithinTolerance
    ''' returns for it, changing X and Y of the point objects in place and keeping Z. Returns 2 if
    ''' any point moved, otherwise 0. Example: (10.001, 5) next to (10, 5) becomes (10, 5) and the
    ''' result is 2; a point already exactly on its match does not count.
    ''' </summary>
    Public Function Alignpoints(ByRef ArVert1Ext As TORTERIOArray, ByRef ArVert2Ext As TORTERIOArray) As Integer
        Dim tResult As Integer = 0
        For Each tPnt As OOCGeom.OOCGeomBaseXYZR In ArVert2Ext
            Dim tNearPnt As OOCGeom.OOCGeomBaseXYZR = GetPointWithinTolerance(tPnt, ArVert1Ext)
            If Not tNearPnt Is Nothing Then
                If GetDist2d(tNearPnt, tPnt) > 0 Then
                    tPnt.X = tNearPnt.X
                    tPnt.Y = tNearPnt.Y
                    tResult = 2
                End If
            End If
        Next
        Return tResult
    End Function
End Module
End Namespace
