' Applies attribute and outline edits to a theme's geometries and gathers everything that has to
' be redrawn into one list. Lines get their labels realigned to the new segments. For
' GIS-controlled polygon themes, it then carries moved shared vertices over to neighbouring
' polygons and splits any outline that now crosses itself. When doCutting is set, it also cuts
' each edited area against the areas overlapping it. Duplicates and zero-area results are then
' dropped, and a single draw event is fired. Other themes skip that polygon pass and draw the
' gathered list as it is.
Option Strict Off
Option Explicit On

Imports TORTERIO.TORTERIOTools

Namespace OOCKernel
Partial Public Class Application
    Implements IDisposable
#Region "Declare"
    'for 5.1 with spatial cut

#End Region
#Region "Geom Events"
    ''' <summary>
    ''' tGeoms, AttributeCols and VertizeArs are parallel by index. A geometry whose AttributeCols
    ''' entry is Nothing keeps its attributes. A Nothing VertizeArs, or a Nothing entry in it, means
    ''' only the attributes change. The return value is never assigned, so callers always get 0.
    ''' </summary>
    Private Function GeomModified_Internal(ByRef tTheme As cOOCTheme, ByRef tGeoms As TORTERIOArray, ByVal MsgID As OOCKernelMessage, Optional ByRef AttributeCols As TORTERIOArray = Nothing, Optional ByRef VertizeArs As TORTERIOArray = Nothing, Optional ByVal UpdateNeighbours As Boolean = False, Optional ByVal doCutting As Boolean = False) As Integer

        Dim tnewgeoms As TORTERIOArray
        Dim tParentPolys As TORTERIOArray
        Dim i As Integer
        ' Redraw list for the whole call. It can hold the same geometry several times. It is only
        ' de-duplicated on the cutting and split paths, not before the plain draw at the end.
        Dim tmpArr As New TORTERIOArray
        Dim tPoly As OOCGeom.OOCGeomPoly
        Dim checkArr As TORTERIOArray
        Dim tpolyArr As TORTERIOArray
        Dim tPolyObj As OOCGeom.OOCGeomPoly
        Dim tPolyBaseObj As OOCGeom.OOCGeomBase
        Dim ParentPoly As OOCGeom.OOCGeomPoly
        Dim tmpint As Integer
        Dim xl1 As Double
        Dim tmpPoly As OOCGeom.OOCGeomPoly
        Dim tmpPoly2 As OOCGeom.OOCGeomPoly
        Dim tAnn As OOCGeom.OOCGeomAnnotation
        Dim tmparr1 As TORTERIOArray
        Dim ext() As Double
        Dim extMin, extMax As OOCGeom.OOCGeomBaseXYZR
        Dim anz As Integer
        Dim i1 As Integer
        Dim tPoly2 As OOCGeom.OOCGeomPoly
        ' Old vertex lists, index-parallel to tGeoms, filled only for polygon themes. The GIS pass
        ' below uses them to find former neighbours and to pair old vertices with new ones.
        Dim PointRemovementList As TORTERIOArray = Nothing
        Dim SplintedElements As TORTERIOArray

        Try
            ' Each index reads the same position in tGeoms, AttributeCols and VertizeArs.
            ' AttributeCols must therefore hold at least tGeoms.Count entries.
            For anz = 0 To tGeoms.Count - 1
                If tTheme.Type = OOCThemeTypes.Polygon Then
                    If PointRemovementList Is Nothing Then PointRemovementList = New TORTERIOArray
                    ' Keeps the vertex reference the polygon holds before any assignment below
                    ' replaces it.
                    PointRemovementList.Add(TryCast(tGeoms(anz), OOCGeom.OOCGeomPoly).Vertizes)
                End If
                ' The fallback is written into the caller's AttributeCols array itself, so the
                ' caller sees it after the call.
                If AttributeCols(anz) Is Nothing AndAlso tGeoms(anz) IsNot Nothing Then AttributeCols(anz) = CType(tGeoms(anz), OOCGeom.OOCGeomBase).Attributes
                ' The entry stays Nothing only when the geometry is Nothing as well. Such an index
                ' is skipped completely.
                If Not AttributeCols(anz) Is Nothing Then
                    If tTheme.Type = OOCThemeTypes.Polygon Then
                        ' Labels are reset inside the extents of the polygon as it stands before
                        ' its outline changes, so labels in the area it is leaving are covered.
                        M_Math.ResetAnnsByArea(CType(tGeoms(anz), OOCGeom.OOCGeomBase).Theme, CType(CType(tGeoms(anz), OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR), CType(CType(tGeoms(anz), OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR))
                    End If
                    If tTheme.Type = OOCThemeTypes.Polygon Then
                        If Not VertizeArs Is Nothing Then
                            ' When outlines may change, the polygon's smallest enclosing polygon
                            ' is queued so it is redrawn too.
                            tmpArr.Add(TryCast(tGeoms(anz), OOCGeom.OOCGeomPoly).SmallestParent)
                        End If
                    End If
                    ' This branch is taken only when neighbour updates are requested, the theme is
                    ' a GIS-controlled polygon theme, and the new attributes do not match the
                    ' current ones.
                    If UpdateNeighbours AndAlso tTheme.Type = OOCThemeTypes.Polygon AndAlso tTheme.IsGisControlled AndAlso Not M_Math.MatchAttributes(CType(tGeoms(anz), OOCGeom.OOCGeomPoly).Attributes, CType(AttributeCols(anz), Collection)) Then
                        tParentPolys = Nothing
                        tParentPolys = M_Math.GetNeighbours(CType(tGeoms(anz), OOCGeom.OOCGeomPoly), tTheme.GeomObjects, Nothing, 1, True)
                        ' With doCutting the neighbours are not queued here, because the cutting
                        ' pass below rebuilds the redraw list from the cut results.
                        If Not tParentPolys Is Nothing AndAlso Not doCutting Then
                            For Each tPolyBaseObj In tParentPolys
                                tPolyBaseObj.TempStr = "isNeighbour"
                                tmpArr.Add(tPolyBaseObj)
                            Next
                        End If
                        TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).Attributes = Nothing
                        TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).Attributes = CType(AttributeCols(anz), Collection)

                        ' When a new outline is given, the vertex branch below queues the polygon
                        ' instead, so it is only queued here for an attribute-only change.
                        If VertizeArs Is Nothing OrElse VertizeArs(anz) Is Nothing Then
                            TryCast(tGeoms(anz), OOCGeom.OOCGeomPoly).IsChanged = True
                            tmpArr.Add(tGeoms(anz))
                        End If
                    Else
                        TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).Attributes = Nothing
                        TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).Attributes = CType(AttributeCols(anz), Collection)
                        ' Every other geometry gets its attributes replaced and is flagged
                        ' changed, whether or not its attributes differ.
                        TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).IsChanged = True

                        ' Lines get their new outline below, after their labels have read the old one.
                        If Not VertizeArs Is Nothing AndAlso Not VertizeArs(anz) Is Nothing AndAlso tTheme.Type <> OOCThemeTypes.Arc Then
                            TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes = VertizeArs(anz)
                        End If
                        tmpArr.Add(tGeoms(anz))
                    End If
                    ' Runs after the attribute handling, so a geometry gets both changes when both
                    ' are supplied.
                    If Not VertizeArs Is Nothing AndAlso Not VertizeArs(anz) Is Nothing Then
                        Select Case tTheme.Type
                            Case OOCThemeTypes.Polygon
                                ' The correction works on the caller's vertex list, which is then
                                ' assigned. The spatial tree entry is refreshed so later area
                                ' queries such as GetNeighbours and TreeGetElementsByArea see the
                                ' new extents.
                                M_Math.PolygonVertizesCorrection(CType(VertizeArs(anz), TORTERIOArray))
                                CType(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes = VertizeArs(anz)
                                tTheme.GeomObjects.TreeUpdateElement(tGeoms(anz))
                                tmpArr.Add(tGeoms(anz))
                                tmpint = 0
                            ' Labels of this line, matched through ParentObject.ExternalID, are
                            ' moved onto the new segment that starts at their OnVertex.
                            Case OOCThemeTypes.Arc
                                If Not tTheme.AnnotationObjects Is Nothing Then
                                    For Each tAnn In tTheme.AnnotationObjects
                                        If Not tAnn.ParentObject Is Nothing Then
                                            If tAnn.ParentObject.ExternalID = CType(tGeoms(anz), OOCGeom.OOCGeomBase).ExternalID Then
                                                'On elementary Polyvertize
                                                'correct rotation
                                                If CType(VertizeArs(anz), TORTERIOArray).Count - 1 > tAnn.OnVertex Then
                                                    'recalculate new polarpoint
                                                    tAnn.TempStr = TryCast(tAnn.Vertizes.Item(0), OOCGeom.OOCGeomBaseXYZR).Rotation.ToString
                                                    ' TempStr now holds the label's old rotation.
                                                    ' TempDbl gets the direction of the new segment from
                                                    ' OnVertex to OnVertex+1, and the label point is set
                                                    ' VertexDist along it from the segment start. The
                                                    ' guard above needs a next vertex: with four new
                                                    ' vertices, OnVertex 2 passes (3 > 2) and OnVertex 3
                                                    ' does not.
                                                    tAnn.TempDbl = M_Math.AngleFromXAxis(CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex), CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex + 1))
                                                    tAnn.Vertizes.Item(0) = M_Math.Polarpoint(CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex), tAnn.TempDbl, tAnn.VertexDist)
                                                    'Changed for Version 8.3 to fit Distance to halbe Linienlänge
                                                    If M_Math.PointOnLine(CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex), CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex + 1), tAnn.Vertizes.Item(0)) = False Then
                                                        ' If that point misses the segment, for example
                                                        ' VertexDist 12 on a new segment 10 long, the label
                                                        ' is placed at half the segment length, here 5.
                                                        tAnn.Vertizes.Item(0) = M_Math.Polarpoint(CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex), tAnn.TempDbl, M_Math.GetDist2d(CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex), CType(VertizeArs(anz), TORTERIOArray)(tAnn.OnVertex + 1)) / 2)
                                                    End If
                                                    ' Keeps the label's turn relative to its segment.
                                                    ' With an old segment angle of 30 and a label
                                                    ' rotation of 35, the offset is 5, so a new segment
                                                    ' angle of 90 gives 95. The old angle is read from
                                                    ' the line's current vertices, which arcs have not
                                                    ' yet replaced.
                                                    TryCast(tAnn.Vertizes.Item(0), OOCGeom.OOCGeomBaseXYZR).Rotation = tAnn.TempDbl + (CDbl(tAnn.TempStr) - M_Math.AngleFromXAxis(CType(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes(tAnn.OnVertex), CType(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes(tAnn.OnVertex + 1)))
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                CType(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes = New TORTERIOArray
                                ' Only now does the line take its new outline, as the result of
                                ' KilldoublePoints on the supplied list.
                                CType(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes = M_Math.KilldoublePoints(CType(VertizeArs(anz), TORTERIOArray), False)
                                tmpArr.Add(tGeoms(anz))
                            Case OOCThemeTypes.Arc
                                TryCast(tGeoms(anz), OOCGeom.OOCGeomBase).Vertizes = VertizeArs(anz)
                                tmpArr.Add(tGeoms(anz))
                            Case OOCThemeTypes.Node
                                ' Node themes only get a message. Their vertices stay as they
                                ' were.
                                TORTERIOMessaging.MessageAdd2("Unknown Themetype", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End Select
                    End If
                End If
            Next
            ' From here on, GIS-controlled polygon themes are handled: edits spread to neighbours,
            ' self-intersections are split, and optional cutting runs before one combined draw.
            If tTheme.Type = OOCThemeTypes.Polygon AndAlso tTheme.IsGisControlled Then
                If tTheme.Type = OOCThemeTypes.Polygon Then
                    If Not VertizeArs Is Nothing Then
                        For i = 0 To tGeoms.Count - 1
                            If Not VertizeArs(i) Is Nothing Then
                                ' The old outline is put back for a moment so GetNeighbours finds
                                ' the polygons that bordered the shape before the edit. The new
                                ' outline is restored right after the search.
                                TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Vertizes = CType(PointRemovementList(i), TORTERIOArray)
                                ext = M_Math.GetAreaExtents(CType(VertizeArs(i), TORTERIOArray))
                                extMin = New OOCGeom.OOCGeomBaseXYZR(ext(0), ext(1), 0)
                                extMax = New OOCGeom.OOCGeomBaseXYZR(ext(2), ext(3), 0)
                                tParentPolys = Nothing
                                tParentPolys = M_Math.GetNeighbours(CType(tGeoms(i), OOCGeom.OOCGeomPoly), tTheme.GeomObjects, Nothing, 1, True)
                                TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Vertizes = CType(VertizeArs(i), TORTERIOArray)
                                If Not tParentPolys Is Nothing Then
                                    checkArr = New TORTERIOArray
                                    tpolyArr = New TORTERIOArray
                                    ' Old and new vertices are paired by list position. Each old
                                    ' vertex that no longer lies on the new outline goes to
                                    ' checkArr, and the new vertex at the same index goes to
                                    ' tpolyArr. An old vertex past the end of a shorter new list
                                    ' has no partner and is left out.
                                    For i1 = 0 To CType(PointRemovementList(i), TORTERIOArray).Count - 1
                                        If i1 < CType(VertizeArs(i), TORTERIOArray).Count AndAlso Not M_Math.PointOnPolyVertize(CType(VertizeArs(i), TORTERIOArray), CType(CType(PointRemovementList(i), TORTERIOArray)(i1), OOCGeom.OOCGeomBaseXYZR)) Then
                                            checkArr.Add(CType(CType(PointRemovementList(i), TORTERIOArray)(i1), OOCGeom.OOCGeomBaseXYZR))
                                            tpolyArr.Add(CType(CType(VertizeArs(i), TORTERIOArray)(i1), OOCGeom.OOCGeomBaseXYZR))
                                        End If
                                    Next
                                    ' The reset window is the union of the boxes around the
                                    ' dropped old vertices and their new partners. Boxes
                                    ' (0,0)-(10,10) and (5,-2)-(12,8), for example, give
                                    ' (0,-2)-(12,10).
                                    Dim extents As Double() = M_Math.GetAreaExtents(checkArr)
                                    Dim extents2 As Double() = M_Math.GetAreaExtents(tpolyArr)
                                    Dim p1 As New OOCGeom.OOCGeomBaseXYZR(IIf(extents(0) < extents2(0), extents(0), extents2(0)), IIf(extents(1) < extents2(1), extents(1), extents2(1)), 0)
                                    Dim p2 As New OOCGeom.OOCGeomBaseXYZR(IIf(extents(2) > extents2(2), extents(2), extents2(2)), IIf(extents(3) > extents2(3), extents(3), extents2(3)), 0)
                                    M_Math.ResetAnnsByArea(tTheme, p1, p2)
                                    Dim killed As TORTERIOArray = Nothing
                                    For Each tPoly In tParentPolys
                                        ' A True result means the neighbour shared at least one of
                                        ' the moved vertices and has been changed. Only those
                                        ' neighbours are cleaned of spikes and checked for
                                        ' self-intersection.
                                        If M_Math.UpdateVertizes(checkArr, tpolyArr, tPoly.Vertizes, tPoly.Extents) = True Then
                                            tPoly.Vertizes = M_Math.RemoveSpikesFromPoly(tPoly.Vertizes, True)
                                            'Do not set Childs removed, since selfcut is updating them first. It still exists. Changed 18.12.2019
                                            If Not tPoly.SmallestParent Is Nothing Then tPoly.SmallestParent.SetChildsInActive()

                                            tmpArr1 = M_Math.SelfCut(tPoly.Vertizes)
                                            ' Fewer than two pieces means the neighbour is still
                                            ' one area, so it is kept, flagged changed, queued and
                                            ' re-indexed.
                                            If tmpArr1 Is Nothing OrElse tmpArr1.Count < 2 Then
                                                tPoly.IsChanged = True
                                                tPoly.SetParentChildsInActive()
                                                tmpArr.Add(tPoly)
                                                tTheme.GeomObjects.TreeUpdateElement(tPoly)
                                            Else
                                                ' A neighbour that splits is queued for removal.
                                                ' Each piece becomes a new polygon with the
                                                ' neighbour's attributes, unless an equal polygon
                                                ' already exists in the theme.
                                                If killed Is Nothing Then killed = New TORTERIOArray
                                                killed.Add(tPoly)
                                                For anz2 As Integer = 0 To tmpArr1.Count - 1
                                                    tPoly2 = M_Math.findEqualPoly(CType(tmpArr1(anz2), TORTERIOArray), tTheme.GeomObjects, 0)
                                                    If tPoly2 Is Nothing Then
                                                        tPoly2 = New OOCGeom.OOCGeomPoly(tTheme, GetNewObjID(), CType(tmpArr1(anz2), TORTERIOArray), tPoly.Attributes, 0)
                                                        tPoly2.IsNew = True
                                                        tTheme.GeomObjects.Add(tPoly2)
                                                        tmpArr.Add(tPoly2)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                    ' Neighbours that split are removed only after the loop over
                                    ' tParentPolys ends. Each gets a delete event before it leaves
                                    ' GeomObjects.
                                    If Not killed Is Nothing AndAlso killed.Count > 0 Then
                                        For Each PolyKilled As OOCGeom.OOCGeomPoly In killed
                                            M_Math.MABaseApp.EventStarter_GeomDelete(MsgID, PolyKilled)
                                            tTheme.GeomObjects.Remove(PolyKilled)
                                        Next
                                    End If
                                End If
                            End If
                        Next
                        ' Second pass over the edited polygons. Without doCutting they are just
                        ' flagged and given their new outline. With it they are split and cut
                        ' against overlapping areas.
                        For i = 0 To tGeoms.Count - 1
                            If Not doCutting Then
                                TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).IsChanged = True
                                If Not VertizeArs(i) Is Nothing Then TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Vertizes = CType(VertizeArs(i), TORTERIOArray)
                            Else
                                ' The edited polygon's extents, already taken from its new
                                ' outline, are the search window for every piece cut from it.
                                Dim tPolyExtents As TORTERIOArray = TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Extents
                                Dim FoundAreas As TORTERIOArray = Nothing
                                If Me.pGeomModifyEnable = True AndAlso pDoSelfCut = True Then

                                    Dim selfcutPoly As TORTERIOArray = M_Math.SelfCut(TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Vertizes)
                                    ' An outline that crosses itself is deleted and replaced by
                                    ' one new polygon per piece, each with the original
                                    ' attributes. These pieces are not added to GeomObjects here.
                                    If Not selfcutPoly Is Nothing AndAlso selfcutPoly.Count > 1 Then
                                        'This is no area polygon
                                        FoundAreas = New TORTERIOArray
                                        M_Math.MABaseApp.EventStarter_GeomDelete(MsgID, CType(tGeoms(i), OOCGeom.OOCGeomPoly))
                                        tTheme.GeomObjects.Remove(CType(tGeoms(i), OOCGeom.OOCGeomPoly))
                                        For xt As Integer = 0 To selfcutPoly.Count - 1
                                            tPolyObj = New OOCGeom.OOCGeomPoly(TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Theme, M_Math.MABaseApp.GetNewObjID, CType(selfcutPoly(xt), TORTERIOArray), TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Attributes, 0)
                                            tPolyObj.IsNew = True
                                            FoundAreas.Add(tPolyObj)
                                        Next

                                    End If

                                End If
                                ' When there are not at least two pieces, cutting works on the
                                ' edited polygon itself.
                                If FoundAreas Is Nothing OrElse Not FoundAreas.Count > 1 Then
                                    FoundAreas = New TORTERIOArray
                                    FoundAreas.Add(tGeoms(i))
                                End If
                                Dim addedAreas As New TORTERIOArray
                                For fIdx As Integer = 0 To FoundAreas.Count - 1
                                    Dim CutAreas As TORTERIOArray
                                    'first get the Intersection of the Drawing Extents and the new Area...
                                    Dim tmpArea As TORTERIOArray = tTheme.GeomObjects.TreeGetElementsByArea(CType(tPolyExtents(0), OOCGeom.OOCGeomBaseXYZR), CType(tPolyExtents(1), OOCGeom.OOCGeomBaseXYZR))
                                    tmpArea = M_Math.FilterCutPolys(M_Math.GetAreaExtents(CType(tGeoms(i), OOCGeom.OOCGeomPoly).Vertizes), tmpArea)
                                    ' The candidates are the tree hits in the window that pass
                                    ' FilterCutPolys. checkArr receives what
                                    ' AddDrawAlignmentPoints returns for the piece against them.
                                    checkArr = M_Math.AddDrawAlignmentPoints(CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly).Vertizes, tmpArea, "")
                                    If Not tmpArea Is Nothing AndAlso tmpArea.Count > 0 Then
                                        Dim otherAreas As New TORTERIOArray
                                        ' The edited polygon can appear among its own candidates,
                                        ' so it is removed by ExternalID before cutting.
                                        For ta As Integer = 0 To tmpArea.Count - 1
                                            If Not CType(tmpArea(ta), OOCGeom.OOCGeomPoly).ExternalID = CType(tGeoms(i), OOCGeom.OOCGeomPoly).ExternalID Then otherAreas.Add(CType(tmpArea(ta), OOCGeom.OOCGeomPoly))
                                        Next
                                        tmpArea = otherAreas
                                    End If
                                    tPolyObj = M_Math.findEqualPoly(CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly).Vertizes, checkArr, CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly).ExternalID)
                                    ' If findEqualPoly finds a match in checkArr, delete events
                                    ' are fired for both the piece and the match, and the piece is
                                    ' not cut.
                                    If Not tPolyObj Is Nothing Then
                                        M_Math.MABaseApp.EventStarter_GeomDelete(MsgID, CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly))
                                        M_Math.MABaseApp.EventStarter_GeomDelete(MsgID, tPolyObj)
                                    Else
                                        ' A piece with nothing overlapping it is only queued for
                                        ' redraw.
                                        If tmpArea Is Nothing OrElse tmpArea.Count <= 0 Then
                                            tmpArr.Add(FoundAreas(fIdx))
                                        Else
                                            ' With overlapping areas and a non-empty checkArr,
                                            ' AreaSplit cuts the piece. Otherwise the piece is
                                            ' used whole, and checkArr is emptied so it collects
                                            ' only the parts kept below.
                                            If Not tmpArea Is Nothing AndAlso checkArr.Count > 0 Then
                                                CutAreas = M_Math.AreaSplit(CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly).Vertizes, tmpArea, TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Theme, TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).Attributes, MsgID, True, True, 0)
                                            Else
                                                CutAreas = New TORTERIOArray
                                                CutAreas.Add(CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly))
                                                checkArr = New TORTERIOArray

                                            End If
                                            For x As Integer = 0 To CutAreas.Count - 1
                                                ' A cut part is kept only when no polygon with the
                                                ' same vertices already exists in the theme.
                                                If M_Math.findEqualPoly(CType(CutAreas(x), OOCGeom.OOCGeomPoly).Vertizes, tTheme.GeomObjects, 0) Is Nothing Then
                                                    addedAreas.Add(CutAreas(x))
                                                    checkArr.Add(CutAreas(x))
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' Labels are reset over each piece's extents, whichever branch
                                    ' was taken.
                                    M_Math.ResetAnnsByArea(tTheme, CType(CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly).Extents(0), OOCGeom.OOCGeomBaseXYZR), CType(CType(FoundAreas(fIdx), OOCGeom.OOCGeomPoly).Extents(1), OOCGeom.OOCGeomBaseXYZR))

                                Next

                                addedAreas = M_Math.KillDoubleAreas(addedAreas, Nothing)


                                ' Fewer than two distinct parts means nothing was split. The
                                ' polygon is queued, and the redraw list is passed through
                                ' KillDoubleAreas.
                                If addedAreas Is Nothing OrElse Not addedAreas.Count > 1 Then
                                    'force redraw
                                    tmpArr.Add(tGeoms(i))
                                    'force calc...
                                    tmpArr = M_Math.KillDoubleAreas(tmpArr, Nothing)
                                Else
                                    ' The redraw list is replaced here, so entries gathered
                                    ' earlier, including those for lower indices, are not drawn
                                    ' from this list.
                                    tmpArr = New TORTERIOArray
                                    For Each adArea As OOCGeom.OOCGeomPoly In addedAreas
                                        'prevent generation new area with identical extents as the parent. Happens after mass-split of areas
                                        'often due concurrency issues

                                        If Not M_Math.cmpArea(adArea.Vertizes, CType(tGeoms(i), OOCGeom.OOCGeomPoly).Vertizes) Then
                                            ' A part keeps a positive ExternalID. Otherwise it
                                            ' gets the negated value of a fresh ID, so an ID of 0
                                            ' becomes minus a new one. Parts whose area compares
                                            ' equal to the edited polygon are not created again,
                                            ' and the polygon itself is queued instead.
                                            tPolyObj = New OOCGeom.OOCGeomPoly(adArea.Theme, CInt(IIf(adArea.ExternalID > 0, adArea.ExternalID, -M_Math.MABaseApp.GetNewObjID)), adArea.Vertizes, adArea.Attributes, adArea.Area)
                                            tPolyObj.IsNew = True
                                            M_Math.ResetAnnsByArea(tTheme, CType(tPolyObj.Extents(0), OOCGeom.OOCGeomBaseXYZR), CType(tPolyObj.Extents(1), OOCGeom.OOCGeomBaseXYZR))
                                            If Err.Number = 0 Then TORTERIOArray.GeomObject_Add(MsgID, tTheme.GeomObjects, tPolyObj)
                                            If Err.Number = 0 Then tmpArr.Add(tPolyObj)
                                            ' After the new part is added, each polygon in its
                                            ' ParentObjects has its children set inactive. Parents
                                            ' and children are all queued for redraw.
                                            For Each tmpPoly In tPolyObj.ParentObjects
                                                tmpPoly.SetParentChildsInActive()
                                                tmpArr.Add(tmpPoly)
                                            Next
                                            For Each tmpPoly In tPolyObj.ChildObjects
                                                tmpArr.Add(tmpPoly)
                                            Next

                                        Else
                                            tmpArr.Add(tGeoms(i))
                                        End If
                                    Next
                                End If
                            End If
                            ' The smallest enclosing polygon is queued in both cutting modes, so
                            ' its display follows the edited area.
                            ParentPoly = TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).SmallestParent
                            If Not ParentPoly Is Nothing Then tmpArr.Add(ParentPoly)
                            tmpPoly2 = TryCast(tGeoms(i), OOCGeom.OOCGeomPoly).SmallestParent
                            If Not tmpPoly2 Is Nothing Then tmpArr.Add(tmpPoly2)
                        Next
                    End If
                End If

                If tmpArr.Count > 0 Then
                    'This command is important for splitting areas.
                    tnewgeoms = New TORTERIOArray

                    SplintedElements = Nothing
                    For Each tGeomObject As OOCGeom.OOCGeomBase In tmpArr
                        ' Self-intersection splitting runs only when outlines were supplied.
                        ' SplintedElements keeps its previous value when VertizeArs is Nothing.
                        If Not VertizeArs Is Nothing Then SplintedElements = M_Math.SelfCut(tGeomObject.Vertizes)
                        If SplintedElements Is Nothing Then
                            tnewgeoms.Add(tGeomObject)
                        Else
                            Dim GeomDrawBackup As Boolean
                            Dim newSplittedPoly As OOCGeom.OOCGeomPoly = Nothing
                            ' Each piece becomes a new polygon in the theme with a negative ID and
                            ' the source attributes. The source geometry itself is not drawn
                            ' again.
                            For Each SplitPoly As TORTERIOArray In SplintedElements
                                newSplittedPoly = New OOCGeom.OOCGeomPoly(tGeomObject.Theme, -M_Math.MABaseApp.GetNewObjID, SplitPoly, tGeomObject.Attributes, 0)
                                tTheme.GeomObjects.Add(newSplittedPoly)
                                newSplittedPoly.IsNew = True
                                tnewgeoms.Add(newSplittedPoly)
                            Next
                            ' The delete event for the split source runs with pGeomDrawEnable off.
                            ' Saving and restoring the flag keeps whatever setting was in force
                            ' before.
                            GeomDrawBackup = pGeomDrawEnable
                            pGeomDrawEnable = False
                            EventStarter_GeomDelete(MsgID, tGeomObject)
                            pGeomDrawEnable = GeomDrawBackup

                        End If
                    Next


                    If Not VertizeArs Is Nothing Then
                        If VertizeArs.Count > 0 Then
                            ' When outlines changed, duplicate areas are removed. Any result with
                            ' zero area gets a delete event instead of being drawn.
                            tnewgeoms = M_Math.KillDoubleAreas(tnewgeoms, Nothing)
                            Dim ValidAreasArr As New TORTERIOArray
                            For Each tnewPoly As OOCGeom.OOCGeomPoly In tnewgeoms
                                If tnewPoly.Area = 0 Then
                                    EventStarter_GeomDelete(MsgID, tnewPoly)
                                Else
                                    ValidAreasArr.Add(tnewPoly)
                                End If
                            Next
                            tnewgeoms = ValidAreasArr
                        End If
                    End If

                    xl1 = CType(CType(tGeoms(0), OOCGeom.OOCGeomBase).Vertizes.Item(0), OOCGeom.OOCGeomBaseXYZR).X
                    ' All surviving results go out in a single draw event.
                    If Not tnewgeoms Is Nothing AndAlso tnewgeoms.Count > 0 Then EventStarter_GeomDraw(MsgID, tnewgeoms, 1, False)
                End If
            Else
                ' Themes other than GIS-controlled polygons draw the gathered list as it is, with
                ' no splitting or de-duplication.
                If tmpArr.Count > 0 Then
                    EventStarter_GeomDraw(MsgID, tmpArr, 1, False)
                End If
            End If
            tmpArr = New TORTERIOArray
            tmpArr = Nothing
        Catch ex As Exception
            ' An exception stops the work at the point reached. Geometries already changed, tree
            ' updates and events already fired are not undone, and the error is only reported
            ' through messaging.
            TORTERIOMessaging.MessageAdd2("Error Editing Geometry", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

    End Function

 
#End Region

End Class
End Namespace
