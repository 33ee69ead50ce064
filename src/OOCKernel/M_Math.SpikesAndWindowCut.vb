' Helpers for vertex lists and themes: removing spikes from outlines, combining theme extents,
' building an angled line across a polygon's bounding box, filling vertex IDs from a parent,
' cutting objects to a rectangular window, and placing labels on lines. GetObjsWithoutAnn is the
' main caller of GetWindowCuttedObjs: it cuts the tree hits to the window, copies the results and
' all annotations into the caller's temporary theme, and then keeps the objects that carry no
' annotation marked "V". Both functions switch MABaseApp.GeomDrawEnable off during bulk adds and
' restore the saved value afterwards, and they take fresh IDs from MABaseApp.GetNewObjID.
Imports System.Runtime.InteropServices
Imports System.Linq

Namespace OOCKernel
Partial Public Module M_Math

    ''' <summary>
    ''' Repeats passes over the vertex list until a pass drops nothing, keeping only vertices that
    ''' are not spike tips. It returns Nothing once two or fewer vertices remain, and on an
    ''' exception it returns tVertizes as it stood at that moment.
    ''' </summary>
    Public Function RemoveSpikesFromPoly(tVertizes As TORTERIOArray, Optional closed As Boolean = True) As TORTERIOArray
        Try
            Dim tmpVerts As New TORTERIOArray
            Dim LastWasSpikeRemove As Boolean = False
            Dim chageoccured As Boolean = True

            If closed Then
                PolygonVertizesCorrection(tVertizes)
            End If
            ' Each pass builds a new list in tmpVerts and then swaps it into tVertizes, so the
            ' next pass sees the reduced outline.
            While chageoccured AndAlso tVertizes.Count > 1
                tmpVerts = New TORTERIOArray
                chageoccured = False

                ' A closed ring repeats its first point at the end, so Count-2 is the vertex
                ' before vertex 0. If that vertex equals vertex 1, vertex 0 sits between two equal
                ' points and is a spike tip. In that case the last vertex is dropped and vertex 0
                ' is not added up front.
                If Not CmpPoint(tVertizes.Item(tVertizes.Count - IIf(closed, 2, 1)), tVertizes.Item(1)) Then
                    tmpVerts.Add(tVertizes.Item(0))
                Else
                    tVertizes.RemoveAt(tVertizes.Count - 1)
                End If
                For i As Integer = 0 To tVertizes.Count - 1
                    ' A vertex whose neighbours on both sides, as chosen by cun within 0..Count-1,
                    ' are equal points is a spike tip (the path runs A, B, A). It is skipped and
                    ' another pass is forced. Example: in A B C B D, C at i=2 has B on both sides,
                    ' so this pass keeps A B B D.
                    If CmpPoint(tVertizes.Item(cun(i, -1, 0, tVertizes.Count - 1)), tVertizes.Item(cun(i, 1, 0, tVertizes.Count - 1))) Then
                        LastWasSpikeRemove = True
                        chageoccured = True
                    Else
                        ' Both branches add the vertex; the flag is only cleared here.
                        If LastWasSpikeRemove Then
                            LastWasSpikeRemove = False
                            tmpVerts.Add(tVertizes.Item(i))
                        Else
                            tmpVerts.Add(tVertizes.Item(i))
                        End If
                    End If
                Next
                If closed Then
                    PolygonVertizesCorrection(tmpVerts)
                End If
                ' Vertex 0 can be added twice, once before the loop and again at i=0, and skipped
                ' tips leave their equal neighbours next to each other. KilldoublePoints is run on
                ' the result of every pass for that reason.
                tmpVerts = KilldoublePoints(tmpVerts, False)
                tVertizes = tmpVerts
                ' With two or fewer points no area is left, so the result becomes Nothing and the
                ' loop stops.
                If tVertizes.Count <= 2 Then
                    tmpVerts = Nothing ' auch killdoubles geht hier schief weil nur ein teil bleibt??
                    chageoccured = False
                End If
            End While

            RemoveSpikesFromPoly = tmpVerts
        Catch ex As Exception
            RemoveSpikesFromPoly = tVertizes
        End Try
    End Function
    ''' <summary>
    ''' Returns {minX, minY, maxX, maxY} over all themes, taking mins from Extents(0) and maxes from
    ''' Extents(1). With no themes, the ±99999999999999 seeds come back unchanged.
    ''' </summary>
    Public Function GetExtentsFromThemes(tthemes As TORTERIOArray) As Double()
        Dim tmpext(3) As Double
        tmpext(0) = 99999999999999.0#
        tmpext(1) = 99999999999999.0#
        tmpext(2) = -99999999999999.0#
        tmpext(3) = -99999999999999.0#

        For Each theme As cOOCTheme In tthemes
            If tmpext(0) > theme.Extents(0).X Then
                tmpext(0) = theme.Extents(0).X
            End If
            If tmpext(1) > theme.Extents(0).Y Then
                tmpext(1) = theme.Extents(0).Y
            End If
            If tmpext(2) < theme.Extents(1).X Then
                tmpext(2) = theme.Extents(1).X
            End If
            If tmpext(3) < theme.Extents(1).Y Then
                tmpext(3) = theme.Extents(1).Y
            End If
        Next
        GetExtentsFromThemes = tmpext
    End Function

    ''' <summary>
    ''' Returns two points on a line at tAngle through the chosen corner ll. Each point is where
    ''' that line crosses the perpendicular through lr and through ul. Returns Nothing if any step
    ''' throws.
    ''' </summary>
    Public Function GetAngleFakeCenterline(tPoly As OOCGeom.OOCGeomPoly, tAngle As Double) As TORTERIOArray
        Try
            Dim tExt As TORTERIOArray = tPoly.Extents
            ' The box diagonal is used as a length. Every corner lies within one diagonal of ll,
            ' so a segment of that half-length on each side of ll is long enough to reach the
            ' perpendiculars through lr and ul.
            Dim tDist2Center As Double = GetDist2d(tExt(0), tExt(1))

            Dim ll, lr, ul As OOCGeom.OOCGeomBaseXYZR

            ' Angles up to π/2 and in (π, 3π/2] use the corners built from (first X, second Y).
            ' All other angles use the mirrored corner set, so ll, lr and ul change with the
            ' direction of the line.
            If (tAngle <= Math.PI / 2) OrElse (tAngle > Math.PI AndAlso tAngle <= Math.PI * 3 / 2) Then
                ll = New OOCGeom.OOCGeomBaseXYZR(tExt(0).X, tExt(1).Y, 0.0)
                lr = New OOCGeom.OOCGeomBaseXYZR(tExt(1).X, tExt(1).Y, 0.0)
                ul = New OOCGeom.OOCGeomBaseXYZR(tExt(0).X, tExt(0).Y, 0.0)
            Else
                ll = New OOCGeom.OOCGeomBaseXYZR(tExt(0).X, tExt(0).Y, 0.0)
                lr = New OOCGeom.OOCGeomBaseXYZR(tExt(0).X, tExt(1).Y, 0.0)
                ul = New OOCGeom.OOCGeomBaseXYZR(tExt(1).X, tExt(0).Y, 0.0)
            End If

            ' Each point is shifted by the diagonal along X from its corner and then rotated about
            ' that corner by tAngle + π/2. This gives a second point on the perpendicular through
            ' lr and ul.
            Dim posAlign As New OOCGeom.OOCGeomBaseXYZR(lr.X + tDist2Center, lr.Y, lr.Z)
            Dim negAlign As New OOCGeom.OOCGeomBaseXYZR(ul.X + tDist2Center, ul.Y, ul.Z)
            Dim PerpenAngle As Double = tAngle + Math.PI / 2 '1.5708
            posAlign = RotateVector(lr, posAlign, PerpenAngle)
            negAlign = RotateVector(ul, negAlign, PerpenAngle)

            ' The centre line is built along X through ll, one diagonal each way, and then rotated
            ' about ll by tAngle.
            Dim CenterAlignStart As New OOCGeom.OOCGeomBaseXYZR(ll.X - tDist2Center, ll.Y, 0.0)
            Dim CenterAlignEnd As New OOCGeom.OOCGeomBaseXYZR(ll.X + tDist2Center, ll.Y, 0.0)
            CenterAlignStart = RotateVector(ll, CenterAlignStart, tAngle)
            CenterAlignEnd = RotateVector(ll, CenterAlignEnd, tAngle)

            Dim Posline As OOCGeom.OOCGeomBaseXYZR = IntersectionVector(CenterAlignStart, CenterAlignEnd, lr, posAlign, True, False, True)
            Dim negLine As OOCGeom.OOCGeomBaseXYZR = IntersectionVector(CenterAlignStart, CenterAlignEnd, ul, negAlign, True, False, True)

            GetAngleFakeCenterline = New TORTERIOArray
            GetAngleFakeCenterline.Add(Posline)
            GetAngleFakeCenterline.Add(negLine)
        Catch ex As Exception
            GetAngleFakeCenterline = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills each vertex with a blank TempStr with the ExternalID of the polygon's SmallestParent.
    ''' Vertices that already hold text keep it. CalcNeighbours is called first with tpoly.TempStr.
    ''' </summary>
    Public Function AddNeighborIDs2Poly(ttheme As cOOCTheme, tpoly As OOCGeom.OOCGeomPoly) As OOCGeom.OOCGeomPoly
        ' tpoly muss ggf in die tmptheme ubernommen sein.. evtl quelle der möglichen instabilitäten
        Dim tmpNeighbors As TORTERIOArray = CalcNeighbours(tpoly, ttheme.GeomObjects, Nothing, 1,, True, tpoly.TempStr)
        ' Read before the loop: the first read looks the parents up, which writes back into
        ' tpoly.Vertizes.
        Dim tParent As OOCGeom.OOCGeomPoly = tpoly.SmallestParent
        For Each tVert As OOCGeom.OOCGeomBaseXYZR In tpoly.Vertizes
            ' Appending "" turns a Nothing TempStr into an empty string, so Nothing and whitespace
            ' both count as blank.
            If (tVert.TempStr & "").Trim.Length = 0 Then
                If tParent IsNot Nothing Then
                    tVert.TempStr = tParent.ExternalID.ToString
                End If
            End If
        Next
        AddNeighborIDs2Poly = tpoly
    End Function

    ''' <summary>
    ''' Returns Nothing when no object survives the window cut; otherwise it returns a list, which
    ''' may be empty.
    ''' </summary>
    Public Function GetObjsWithoutAnn(tTheme As cOOCTheme, LL As OOCGeom.OOCGeomBaseXYZR, UR As OOCGeom.OOCGeomBaseXYZR, tmptheme As cOOCTheme, Optional ExcludeAttributeColAr As TORTERIOArray = Nothing) As TORTERIOArray
        Dim tmptreeobjects As TORTERIOArray = tTheme.GeomObjects.TreeGetElementsByArea(LL, UR)
        tmptreeobjects = GetWindowCuttedObjs(tTheme, tmptreeobjects, LL, UR, ExcludeAttributeColAr)
        GetObjsWithoutAnn = New TORTERIOArray
        If tmptreeobjects IsNot Nothing AndAlso tmptreeobjects.Count > 0 Then

            Dim tmpDrawEnable As Boolean = MABaseApp.GeomDrawEnable
            MABaseApp.GeomDrawEnable = False
            ' All annotations of the source theme are copied together with their TempStr, because
            ' the "V" test below reads TempStr from the copies.
            For Each ann As OOCGeom.OOCGeomAnnotation In tTheme.AnnotationObjects
                tmptheme.AnnotationObject_Add(New OOCKernelMessage, ann.ExternalID, ann.Vertizes).TempStr = ann.TempStr
            Next
            ' The branch follows tmptheme.Type. Polygons come back from the cut as objects and
            ' keep their ExternalID and attributes. Arcs come back as bare vertex lists and are
            ' given new IDs.
            If tmptheme.Type = OOCThemeTypes.Polygon Then
                For Each geom As OOCGeom.OOCGeomBase In tmptreeobjects
                    tmptheme.GeomObject_Add(New OOCKernelMessage, geom.ExternalID, geom.Vertizes, geom.Attributes)
                Next
                ' This loop covers every object in tmptheme, including any that were there before
                ' this call.
                For Each tPoly As OOCGeom.OOCGeomPoly In tmptheme.GeomObjects
                    Dim oobjannotations As TORTERIOArray = tmptheme.GetAnnotationsinPoly(tPoly.ExternalID)
                    If oobjannotations Is Nothing OrElse oobjannotations.Count = 0 Then
                        GetObjsWithoutAnn.Add(tPoly)
                    Else
                        Dim newnotfounded As Boolean = False
                        For Each tobj As OOCGeom.OOCGeomAnnotation In oobjannotations
                            ' An object is dropped as soon as one of its annotations is marked
                            ' "V". Objects with no annotations, or with none marked "V", are kept.
                            If tobj.TempStr = "V" Then : newnotfounded = True : Exit For
                            End If
                        Next
                        If Not newnotfounded Then
                            GetObjsWithoutAnn.Add(tPoly)
                        End If
                    End If
                Next
            ElseIf tmptheme.Type = OOCThemeTypes.Arc Then
                For Each tParr As TORTERIOArray In tmptreeobjects
                    tmptheme.GeomObject_Add(New OOCKernelMessage, MABaseApp.GetNewObjID, tParr)
                Next
                For Each tArc As OOCGeom.OOCGeomArc In tmptheme.GeomObjects
                    Dim oobjannotations As TORTERIOArray = tmptheme.GetAnnotationsOnLine(tArc.ExternalID)
                    If oobjannotations Is Nothing OrElse oobjannotations.Count = 0 Then
                        GetObjsWithoutAnn.Add(tArc)
                    Else
                        Dim newnotfounded As Boolean = False
                        For Each tobj As OOCGeom.OOCGeomAnnotation In oobjannotations
                            If tobj.TempStr = "V" Then : newnotfounded = True : Exit For
                            End If
                        Next
                        If Not newnotfounded Then
                            GetObjsWithoutAnn.Add(tArc)
                        End If
                    End If
                Next
            End If
            MABaseApp.GeomDrawEnable = tmpDrawEnable
        Else
            GetObjsWithoutAnn = Nothing
        End If
    End Function

    ''' <summary>
    ''' Clips Objs to the rectangle from LL to UR and returns arcs as vertex lists and polygons as
    ''' polygon objects. It returns Nothing when nothing remains. Objects whose attributes match
    ''' ExcludeAttributeColAr are skipped.
    ''' </summary>
    Public Function GetWindowCuttedObjs(ttheme As cOOCTheme, Objs As TORTERIOArray, LL As OOCGeom.OOCGeomBaseXYZR, UR As OOCGeom.OOCGeomBaseXYZR, Optional ExcludeAttributeColAr As TORTERIOArray = Nothing) As TORTERIOArray
        ' The closed window ring: four corners counter-clockwise from LL, with LL repeated at the
        ' end.
        Dim windPar As New TORTERIOArray
        windPar.Add(New OOCGeom.OOCGeomBaseXYZR(LL.X, LL.Y, 0))
        windPar.Add(New OOCGeom.OOCGeomBaseXYZR(UR.X, LL.Y, 0))
        windPar.Add(New OOCGeom.OOCGeomBaseXYZR(UR.X, UR.Y, 0))
        windPar.Add(New OOCGeom.OOCGeomBaseXYZR(LL.X, UR.Y, 0))
        windPar.Add(New OOCGeom.OOCGeomBaseXYZR(LL.X, LL.Y, 0))

        Dim TmpAll As New TORTERIOArray
        If ttheme.Type = OOCThemeTypes.Arc Then
            For index As Integer = 0 To Objs.Count - 1
                Dim tmpArcvertizes As TORTERIOArray
                Dim tmpWindvertizes As TORTERIOArray

                Dim FitAttributes As Boolean
                If ExcludeAttributeColAr IsNot Nothing AndAlso ExcludeAttributeColAr.Count <> 0 Then
                    FitAttributes = Not MatchAttributeColAr(ExcludeAttributeColAr, CType(Objs(index), OOCGeom.OOCGeomArc).Attributes)
                Else
                    FitAttributes = True
                End If
                If FitAttributes Then
                    ' AddAlignmentPoints is called on clones, so the source arc and windPar are
                    ' never changed by it.
                    tmpArcvertizes = CType(Objs(index), OOCGeom.OOCGeomArc).Vertizes.ClonePAr
                    tmpWindvertizes = windPar.ClonePAr
                    AddAlignmentPoints(tmpArcvertizes, tmpWindvertizes, False)
                    Dim StartEndPointList As TORTERIOArray = ArcCut(tmpArcvertizes, tmpWindvertizes)
                    ' If ArcCut finds no pieces, the arc does not cross the window, so it is kept
                    ' whole only when it lies in or on the window.
                    If StartEndPointList Is Nothing OrElse StartEndPointList.Count = 0 Then
                        If IsInOnArea(windPar, tmpArcvertizes) Then
                            TmpAll.Add(tmpArcvertizes)
                        End If
                    Else
                        For Each StartEndPoints As TORTERIOArray In StartEndPointList
                            If IsInOnArea(tmpWindvertizes, StartEndPoints) Then
                                TmpAll.Add(StartEndPoints)
                            End If
                        Next
                    End If
                End If
            Next
        ElseIf ttheme.Type = OOCThemeTypes.Polygon Then
            ' The window extents are passed in the same minX, minY, maxX, maxY order that
            ' GetExtentsFromThemes produces.
            Dim ExtentSorter(3) As Double
            ExtentSorter(0) = LL.X
            ExtentSorter(1) = LL.Y
            ExtentSorter(2) = UR.X
            ExtentSorter(3) = UR.Y
            Dim clippingTheme As New cOOCTheme(CInt(-MABaseApp.GetNewObjID), "TempWindCutTheme", "", "", OOCThemeTypes.Polygon, ExtentSorter, Nothing)
            Dim tmpDrawEnable As Boolean = MABaseApp.GeomDrawEnable
            Dim ObjOutlines As New TORTERIOArray
            MABaseApp.GeomDrawEnable = False
            For Each tgeom As OOCGeom.OOCGeomPoly In Objs
                Dim FitAttributes As Boolean
                If ExcludeAttributeColAr IsNot Nothing AndAlso ExcludeAttributeColAr.Count <> 0 Then
                    FitAttributes = Not MatchAttributeColAr(ExcludeAttributeColAr, tgeom.Attributes)
                Else
                    FitAttributes = True
                End If
                If FitAttributes Then
                    ' Each kept polygon is added with a new ID, and its outline is saved for the
                    ' label-point test below.
                    clippingTheme.GeomObject_Add(New OOCKernelMessage, MABaseApp.GetNewObjID, tgeom.Vertizes, tgeom.Attributes, MABaseApp.MaxBulgeDist)
                    ObjOutlines.Add(tgeom.Vertizes)
                End If
            Next
            Dim enclLinearRing As New TORTERIOArray
            enclLinearRing.Add(New OOCGeom.OOCGeomBaseXYZR(LL.X, LL.Y, 0))
            enclLinearRing.Add(New OOCGeom.OOCGeomBaseXYZR(UR.X, LL.Y, 0))
            enclLinearRing.Add(New OOCGeom.OOCGeomBaseXYZR(UR.X, UR.Y, 0))
            enclLinearRing.Add(New OOCGeom.OOCGeomBaseXYZR(LL.X, UR.Y, 0))
            enclLinearRing.Add(New OOCGeom.OOCGeomBaseXYZR(LL.X, LL.Y, 0))
            ' The window ring is added last, with the extra True flag, into the same theme as the
            ' polygons.
            clippingTheme.GeomObject_Add(New OOCKernelMessage, MABaseApp.GetNewObjID, enclLinearRing, , MABaseApp.MaxBulgeDist, True)
            MABaseApp.GeomDrawEnable = tmpDrawEnable

            For Each tgeom As OOCGeom.OOCGeomPoly In clippingTheme.GeomObjects
                ' Only objects lying in or on the window ring are kept. Pieces that still carry
                ' attributes are checked against the exclusion list again.
                If IsInAndOnArea(enclLinearRing, tgeom.Vertizes) Then
                    If tgeom.Attributes IsNot Nothing Then
                        If ExcludeAttributeColAr Is Nothing OrElse ExcludeAttributeColAr.Count = 0 OrElse MatchAttributeColAr(ExcludeAttributeColAr, tgeom.Attributes) = False Then
                            TmpAll.Add(tgeom)
                        End If
                    Else
                        ' The window's own pieces have no attributes either; a piece counts only
                        ' where its label point lies in one of the objects.
                        Dim tAnnPnt As OOCGeom.OOCGeomBaseXYZR = GetPolyAnnpoint(tgeom.Vertizes, tgeom.ChildObjects)
                        For Each tOutline As TORTERIOArray In ObjOutlines
                            ' PointInArea must return 1. The loop stops at the first outline that
                            ' contains the point, so a piece is added at most once.
                            If tAnnPnt IsNot Nothing AndAlso PointInArea(tAnnPnt, tOutline) = 1 Then TmpAll.Add(tgeom) : Exit For
                        Next
                    End If

                End If
            Next
        End If
        ' An empty result becomes Nothing, so callers must test for Nothing, not for Count = 0.
        If TmpAll IsNot Nothing AndAlso TmpAll.Count > 0 Then
            GetWindowCuttedObjs = TmpAll
        Else
            GetWindowCuttedObjs = Nothing
        End If
    End Function

    ''' <summary>
    ''' Places the label at the midpoint of the longest segment and turns it to that segment's angle
    ''' from the X axis. The strict &gt; keeps the first of equal-length segments: with lengths 3,
    ''' 5, 5, the second segment wins. Fewer than two vertices, or only zero-length segments, return
    ''' Nothing.
    ''' </summary>
    Public Function GetArcAnnpoint(tVerts As TORTERIOArray) As OOCGeom.OOCGeomBaseXYZR
        GetArcAnnpoint = Nothing
        Dim templength As Double = 0
        Dim tmplength As Double
        For i As Integer = 0 To tVerts.Count - 2
            tmplength = GetDist2d(tVerts(i), tVerts(i + 1))
            If tmplength > templength Then
                templength = tmplength
                GetArcAnnpoint = GetMidPoint(CType(tVerts.Item(i), OOCGeom.OOCGeomBaseXYZR), CType(tVerts.Item(i + 1), OOCGeom.OOCGeomBaseXYZR))
                GetArcAnnpoint.Rotation = AngleFromXAxis(tVerts.Item(i), tVerts.Item(i + 1))
            End If
        Next
    End Function


End Module
End Namespace
