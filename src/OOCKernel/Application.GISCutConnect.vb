' Implements the map editing commands that join line geometries, cut polygons with a drawn
' outline, merge polygons, and remove annotations, plus checks for island gaps, overlapping
' polygons and small areas. Each command looks up a theme by ID and finds geometries by external
' ID. It changes the theme's geometry collection and spatial tree, then reports the results
' through the delete and draw event starters. New pieces get negative IDs from
' MABaseApp.GetNewObjID and are flagged IsNew. Helpers that compare geometry run with
' GeomTolerance divided by ten and put it back afterwards.
Option Explicit On
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Class Application
    Implements IDisposable

    '**************************************************************************
    '* ********************************************************************** *
    '* *
    '* *
    '*             Oracle - Interface
    '* *
    '* *
    '* ********************************************************************** *
    '**************************************************************************

    '***********************************************************************
    '*   Gis-Steuerung zum Verbinden von ISHGEOMS
    '*   MsgID:            MsgID
    '*   ThemeID:      Thema ID
    '*   ExternalIDs:  Arrayliste von ExternIDs - Mehr als einer muss gegeben sein!
    '*                 Der erste ist das, was bestehen bleibt! :-((
    '*   MaxDist
    '***********************************************************************
    Public Function GISArcConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Int32, ByVal ExternalIDs As TORTERIOArray, ByVal MaxDist As Double) As Int32
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim i As Int32
        Dim tGeom As OOCGeomArc
        Dim tVtz As TORTERIOArray
        Dim tAnnCol As New TORTERIOArray

        On Error GoTo ErrExit
        ' Returns 0 on success, and also when the theme is missing or fewer than two IDs are
        ' given; in those cases nothing changes.
        GISArcConnect = 0

        If Not tTheme Is Nothing Then
            If Not ExternalIDs Is Nothing AndAlso ExternalIDs.Count > 1 Then
                ' The arc for the first ID survives and takes in every later arc; the rest of the
                ' code assumes it exists and is an OOCGeomArc.
                tGeom = CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(0))), OOCGeomArc)

                For i = 1 To ExternalIDs.Count - 1
                    'Get all Annotations
                    If Not tTheme.AnnotationObjects Is Nothing Then
                        ' tAnnCol is never cleared, so annotations gathered in earlier iterations
                        ' are placed again after each later successful join.
                        tTheme.AnnotationObjects.Annotaions_GetByParentID_Referenced(CLng(ExternalIDs(i)), tAnnCol)
                    End If

                    ' LineConnect joins the survivor's vertices with those of arc i within
                    ' MaxDist; a result of 0 or 1 vertices counts as no join, and arc i is then
                    ' left alone.
                    tVtz = LineConnect(tGeom.Vertizes, CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(i))), OOCGeomArc).Vertizes, MaxDist)

                    If Not tVtz Is Nothing AndAlso tVtz.Count > 1 Then
                        tGeom.Vertizes = tVtz
                        ' The absorbed arc is deleted through the event starter, and the survivor
                        ' is then re-indexed in the tree with its new vertex list.
                        EventStarter_GeomDelete(MsgID, tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(i))))
                        tTheme.GeomObjects.TreeUpdateElement(tGeom)
                        ' Annotations are reset over the survivor's extents, read after the
                        ' vertices were replaced.
                        ResetAnnsByArea(tTheme, CType(tGeom.Extents(0), OOCGeomBaseXYZR), CType(tGeom.Extents(1), OOCGeomBaseXYZR))

                        If Not tAnnCol Is Nothing Then
                            ' Each collected annotation gets the vertex position that
                            ' VertexPosOnLines finds for its first point on the joined line.
                            For Each tAnn As OOCGeomAnnotation In tAnnCol
                                tAnn.OnVertex = VertexPosOnLines(tGeom.Vertizes, CType(tAnn.Vertizes(0), OOCGeomBaseXYZR))
                            Next
                        End If

                        tGeom.IsChanged = True
                    End If
                Next

                ' Drawing happens once after the loop, so a run of several joins gives one redraw.
                If tGeom.IsChanged Then
                    EventStarter_GeomDraw(MsgID, tGeom, 1)
                End If

            End If
        End If

ErrExit:
        ' Any runtime error in the block jumps here; the function then returns -1 and clears the
        ' error, and changes already made stay in place.
        If Err.Number Then
            GISArcConnect = -1
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

    '***********************************************************************
    'Spaltet mehrere Polys mit der angegebenen Fläche
    '   MsgID:            MsgID
    '   ThemeID:      Thema ID
    '   ExternalIDs:  Arrayliste von ExternIDs
    '   Vertizes:     Die eigentlichen Vertizes
    '***********************************************************************
    Public Function GISPolyCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Int32, ByVal ExternalIDs As TORTERIOArray, ByVal Vertizes As TORTERIOArray, Optional ByVal RedrawParent As Boolean = False) As Int32
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim tCutPoly As OOCGeomPoly
        Dim tNewID As Int64
        Dim tColts As TORTERIOArray
        Dim tPoly As TORTERIOArray
        Dim PolyCol As TORTERIOArray

        ' The cut outline is segmented first with pMAxBulgeDist, so every later step works on
        ' plain vertex lists.
        Vertizes = GetSegmentedVertizes(Vertizes, pMAxBulgeDist)

        If Not tTheme Is Nothing Then
            Dim i As Int32
            Dim tDelCol As TORTERIOArray
            Dim tOldVertizes As TORTERIOArray
            Dim tAreaSplitCol As TORTERIOArray
            Dim tNewPoly As OOCGeomPoly
            For i = 0 To ExternalIDs.Count - 1
                tCutPoly = CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(i))), OOCGeomPoly)
                If Not tCutPoly Is Nothing Then

                    ' Annotations are reset over the original extents before the polygon's shape
                    ' is changed.
                    ResetAnnsByArea(tCutPoly.Theme, CType(tCutPoly.Extents(0), OOCGeomBaseXYZR), CType(tCutPoly.Extents(1), OOCGeomBaseXYZR))

                    tPoly = Nothing
                    tOldVertizes = tCutPoly.Vertizes
                    ' A positive count from AddAlignmentPoints sends the cut through
                    ' AreaCutWChilds, which splits the polygon together with its children;
                    ' KillDoubleAreasVert then drops duplicate pieces.
                    If AddAlignmentPoints(Vertizes, tCutPoly.Vertizes, False) > 0 Then
                        tPoly = AreaCutWChilds(tCutPoly.Vertizes, Vertizes, tCutPoly.ChildObjects)

                        tDelCol = Nothing
                        tPoly = KillDoubleAreasVert(tPoly, tDelCol)
                    Else
                        'Whole Area cutted?
                        If CmpPoint(CType(Vertizes(0), OOCGeomBaseXYZR), CType(Vertizes.Item(Vertizes.Count - 1), OOCGeomBaseXYZR)) AndAlso IsCompInArea(tCutPoly.Vertizes, Vertizes, False, tCutPoly.Extents) Then

                            'Just the original area? recreate
                            If tCutPoly.ChildObjects Is Nothing OrElse tCutPoly.ChildObjects.Count = 0 Then
                                ' Outline closed (first point equals last) and inside the polygon,
                                ' with no children: the outline is added as a new geometry with ID
                                ' -1 and the polygon's attributes. tPoly stays Nothing, so the
                                ' original is not deleted.
                                GeomAdd(MsgID, ThemeID, -1, Vertizes, tCutPoly.Attributes)
                            Else
                                AddDrawAlignmentPoints(Vertizes, tCutPoly.ChildObjects)
                                ' With children, the outline is split against them, and only
                                ' pieces that are not in or on an existing child are added, each
                                ' with a fresh negative ID.
                                tAreaSplitCol = AreaSplit(Vertizes, tCutPoly.ChildObjects, tTheme, tCutPoly.Attributes, MsgID, True, False)
                                Dim tSplPolyCol As New TORTERIOArray
                                For Each tSplPoly As OOCGeomPoly In tAreaSplitCol
                                    Dim tSplFound As Boolean = False
                                    For Each tChild As OOCGeomPoly In tCutPoly.ChildObjects
                                        If IsInOnArea(tChild.Vertizes, tSplPoly.Vertizes) Then
                                            tSplFound = True
                                            Exit For
                                        End If
                                    Next
                                    If tSplFound = False Then
                                        tSplPolyCol.Add(tSplPoly)
                                    End If
                                Next
                                For Each tSplPoly As OOCGeomPoly In tSplPolyCol
                                    GeomAdd(MsgID, ThemeID, -MABaseApp.GetNewObjID(), tSplPoly.Vertizes, tCutPoly.Attributes)
                                Next
                            End If
                        End If
                    End If


                    tNewID = 0 - tCutPoly.ExternalID
                    If Not tPoly Is Nothing Then
                        tColts = New TORTERIOArray
                        ' The original is deleted while drawing is disabled, so the delete event
                        ' draws nothing before the pieces exist; the flag is restored right after.
                        Dim tOldDrawEnable As Boolean = GeomDrawEnable
                        GeomDrawEnable = False

                        EventStarter_GeomDelete(MsgID, tCutPoly)

                        GeomDrawEnable = tOldDrawEnable

                        For Each tPart As TORTERIOArray In tPoly
                            ' Pieces equal to an existing child are not added again; without a
                            ' child collection every piece is new.
                            If tCutPoly.ChildObjects Is Nothing OrElse findEqualPoly(tPart, tCutPoly.ChildObjects, 0) Is Nothing Then
                                ' Each new piece keeps the cut polygon's attributes. Its smallest
                                ' parent is collected too, so parent/child activity gets redrawn.
                                tNewPoly = New OOCGeomPoly(tTheme, 0 - MABaseApp.GetNewObjID(), tPart, tCutPoly.Attributes)
                                tTheme.GeomObjects.Add(tNewPoly)

                                tNewPoly.IsNew = True
                                tTheme.GeomObjects.TreeUpdateElement(tNewPoly)
                                tNewPoly.SetParentChildsInActive()
                                tColts.Add(tNewPoly)
                                If tNewPoly.SmallestParent IsNot Nothing Then tNewPoly.SmallestParent.SetParentChildsInActive()
                                tColts.Add(tNewPoly.SmallestParent)
                            End If
                        Next
                        PolyCol = Nothing
                        ' KillDoubleAreas removes duplicates from the pieces and their parents
                        ' before the tree checks.
                        tColts = KillDoubleAreas(tColts, PolyCol)
                        Dim tPolyCol As TORTERIOArray
                        Dim tNuCol2 As New TORTERIOArray
                        For Each tNuPoly As OOCGeomPoly In tColts
                            ' A candidate is kept only when a tree query at its extents returns
                            ' elements. The alignment points and FilterInnerPolys against the old
                            ' outline run on that result.
                            tPolyCol = tTheme.GeomObjects.TreeGetElementsByArea(CType(tNuPoly.Extents(0), OOCGeomBaseXYZR), CType(tNuPoly.Extents(1), OOCGeomBaseXYZR))

                            If Not tPolyCol Is Nothing AndAlso tPolyCol.Count > 0 Then
                                tPolyCol = AddDrawAlignmentPoints(tNuPoly.Vertizes, tPolyCol)
                                tPolyCol = FilterInnerPolys(tOldVertizes, tPolyCol)
                                If Not tPolyCol Is Nothing AndAlso tPolyCol.Count > 0 Then
                                    tNuCol2.Add(tNuPoly)
                                Else
                                    tNuCol2.Add(tNuPoly)
                                End If
                            End If
                        Next

                        'KillDoubleAreas
                        PolyCol = Nothing
                        tNuCol2 = KillDoubleAreas(tNuCol2, PolyCol)

                        tColts = New TORTERIOArray
                        For Each tmpPoly As OOCGeomPoly In tNuCol2
                            ' Only polygons still found by key in the theme are drawn. Those with
                            ' negative IDs are reset to IsNew and not IsChanged.
                            If Not tTheme.GeomObjects.Geom_GetByKey(tmpPoly.Key) Is Nothing Then
                                If tmpPoly.ExternalID < 0 Then
                                    tmpPoly.IsNew = True
                                    tmpPoly.IsChanged = False
                                End If
                                tColts.Add(tmpPoly)
                            End If
                        Next
                        tNuCol2 = tColts

                        If RedrawParent AndAlso Not tColts Is Nothing AndAlso tColts.Count > 0 Then
                            ' tNuCol2 and tColts are the same list here, so the loop iterates a
                            ' ToArray snapshot while parents are appended.
                            For Each TheTmpgeo As OOCGeomPoly In tColts.ToArray
                                If TheTmpgeo.SmallestParent IsNot Nothing Then tNuCol2.Add(TheTmpgeo.SmallestParent)
                            Next
                        End If
                        ' One draw event covers all pieces of this source polygon.
                        EventStarter_GeomDraw(MsgID, tNuCol2, 1)
                        tColts = New TORTERIOArray
                    End If
                End If
            Next
        End If

    End Function
    '***********************************************************************
    'Verbindet mehrere Polys
    '   MsgID:            MsgID
    '   ThemeID:      Thema ID
    '   ExternalIDs:  Arrayliste von ExternIDs
    '***********************************************************************
    Public Function GISPolyConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Int32, ByVal ExternalIDs As TORTERIOArray) As Int32

        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)

        ' IDs are merged pairwise in list order: entry i, or the poly it went into, with entry i+1.
        If Not tTheme Is Nothing AndAlso ExternalIDs.Count > 1 Then
            Dim tOld_Main_Poly As OOCGeomPoly
            Dim tOld_Sub_Poly As OOCGeomPoly
            Dim tNew_Poly As OOCGeomPoly
            Dim i As Int32
            Dim tColts As TORTERIOArray
            Dim tOldExternalID As Int64
            Dim AddDrawAlignment As New TORTERIOArray

            For i = 0 To ExternalIDs.Count - 2
                tOld_Main_Poly = CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(i))), OOCGeomPoly)
                ' A poly merged or deleted by the previous pair is gone; the poly it went into takes
                ' its place.
                If tOld_Main_Poly Is Nothing Then tOld_Main_Poly = tNew_Poly
                tOld_Sub_Poly = CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(i + 1))), OOCGeomPoly)

                ' If sub lies wholly inside main, sub is deleted and main carries on as tNew_Poly
                ' for the next pair.
                If IsCompInArea(tOld_Main_Poly.Vertizes, tOld_Sub_Poly.Vertizes, False, tOld_Main_Poly.Extents) Then
                    EventStarter_GeomDelete(MsgID, tOld_Sub_Poly)
                    tTheme.GeomObjects.Remove(tOld_Sub_Poly)
                    tNew_Poly = tOld_Main_Poly
                ElseIf IsCompInArea(tOld_Sub_Poly.Vertizes, tOld_Main_Poly.Vertizes, False, tOld_Sub_Poly.Extents) Then
                    ' If main lies inside sub, sub takes main's attributes and main is removed.
                    ' Sub is then found by its own ID in the next pair.
                    tOld_Sub_Poly.Attributes = tOld_Main_Poly.Attributes
                    EventStarter_GeomDelete(MsgID, tOld_Main_Poly)
                    tTheme.GeomObjects.Remove(tOld_Main_Poly)
                Else
                    ' Otherwise the two outlines are joined with AreaConnect2 in three orders: as
                    ' given, both reversed with sub first, and sub as given with main reversed.
                    tColts = AreaConnect2(tOld_Main_Poly.Vertizes, tOld_Sub_Poly.Vertizes, True, True)
                    Dim tTmpColts As TORTERIOArray
                    Dim tNuOldColts As TORTERIOArray
                    'test from above reverse
                    tNuOldColts = tOld_Main_Poly.Vertizes.ClonePAr
                    tNuOldColts.Reverse()
                    Dim tNuNewColts As TORTERIOArray
                    tNuNewColts = tOld_Sub_Poly.Vertizes.ClonePAr
                    tNuNewColts.Reverse()

                    tTmpColts = AreaConnect2(tNuNewColts, tNuOldColts, True, True)

                    If Not tTmpColts Is Nothing Then
                        ' The candidate whose first ring has the larger CalcArea wins. For
                        ' example, a first ring of 70 beats one of 50.
                        If tColts Is Nothing OrElse CalcArea(CType(tTmpColts.Item(0), TORTERIOArray)) > CalcArea(CType(tColts.Item(0), TORTERIOArray)) Then
                            tColts = tTmpColts
                        End If
                    End If

                    'Test different ways of connecting lines
                    tTmpColts = AreaConnect2(tOld_Sub_Poly.Vertizes.ClonePAr, tNuOldColts, True, True)
                    If Not tTmpColts Is Nothing Then
                        If tColts Is Nothing OrElse CalcArea(CType(tTmpColts.Item(0), TORTERIOArray)) > CalcArea(CType(tColts.Item(0), TORTERIOArray)) Then
                            tColts = tTmpColts
                        End If
                    End If

                    If Not tColts Is Nothing Then
                        'Store for recreate
                        Dim tNewPolyExternalIDs(2) As String
                        ' The external IDs of both sources, as hex strings (255 gives "FF"), are
                        ' passed to GenerateVirtualChilds so that pieces can be recreated.
                        tNewPolyExternalIDs(0) = Hex$(tOld_Main_Poly.ExternalID)
                        tNewPolyExternalIDs(1) = Hex$(tOld_Sub_Poly.ExternalID)

                        Dim tChildCol As TORTERIOArray = GenerateVirtualChilds(tTheme, tColts, tNewPolyExternalIDs)
                        If Not tChildCol Is Nothing AndAlso tChildCol.Count > 0 Then
                            For Each tCol As TORTERIOArray In tChildCol
                                ' Each virtual child becomes a new polygon with the theme's
                                ' standard values and a fresh negative ID, and is queued for
                                ' drawing.
                                tNew_Poly = New OOCGeomPoly(tTheme, 0 - MABaseApp.GetNewObjID(), tCol, tTheme.StandardValCol)
                                tNew_Poly.IsNew = True
                                tNew_Poly.SetParentChildsInActive()
                                tTheme.GeomObjects.Add(tNew_Poly)
                                AddDrawAlignment.Add(tNew_Poly)
                            Next
                        End If

                        tOldExternalID = 0 - tOld_Main_Poly.ExternalID

                        ' Both sources leave the collection before their delete events fire.
                        tTheme.GeomObjects.Remove(tOld_Main_Poly)
                        tTheme.GeomObjects.Remove(tOld_Sub_Poly)

                        EventStarter_GeomDelete(MsgID, tOld_Main_Poly)
                        EventStarter_GeomDelete(MsgID, tOld_Sub_Poly)

                        Dim tExtents As Double()
                        tColts = SortPolysbyArea(tColts)
                        tExtents = GetAreaExtents(CType(tColts.Item(tColts.Count - 1), TORTERIOArray))
                        Dim tExtent1 As New OOCGeomBaseXYZR(tExtents(0), tExtents(1), 0.0#)
                        Dim tExtent2 As New OOCGeomBaseXYZR(tExtents(2), tExtents(3), 0.0#)

                        ' The last ring after SortPolysbyArea becomes the merged polygon with
                        ' main's attributes. It is then tree-indexed, and annotations are reset
                        ' over its extents.
                        tNew_Poly = New OOCGeomPoly(tTheme, 0 - MABaseApp.GetNewObjID(), CType(tColts.Item(tColts.Count - 1), TORTERIOArray), tOld_Main_Poly.Attributes)
                        tNew_Poly.SetParentChildsInActive()
                        tTheme.GeomObjects.Add(tNew_Poly)
                        tTheme.GeomObjects.TreeUpdateElement(tNew_Poly)

                        tOldExternalID = 0 - MABaseApp.GetNewObjID()
                        tNew_Poly.IsNew = True

                        ResetAnnsByArea(tNew_Poly.Theme, CType(tNew_Poly.Extents(0), OOCGeomBaseXYZR), CType(tNew_Poly.Extents(1), OOCGeomBaseXYZR))

                        AddDrawAlignment.Add(tNew_Poly)

                        ' AddDrawAlignment is not cleared between pairs, so geometries from
                        ' earlier pairs are sent to draw again.
                        EventStarter_GeomDraw(MsgID, AddDrawAlignment, 1)
                        'Drawt alle recreateten
                    End If
                End If
            Next
            ' Buffered geometries are drawn once after all pairs.
            Eventstarter_DrawBufferedGeoms(MsgID, 1)
        End If
    End Function


    Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Int32, ByVal ExternalID As Int64) As Integer
        GeomAnnotationRemoved = 0
        Dim tAnn As OOCGeomAnnotation = Nothing

        Try
            Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
            ' A missing theme or collection raises an exception inside the Try, which the empty
            ' Catch turns into a result of 0.
            tAnn = CType(tTheme.AnnotationObjects.Geom_GetByExternalID(ExternalID), OOCGeomAnnotation)
            If Not tAnn Is Nothing Then
                tTheme.AnnotationObjects.Remove(tAnn)
                ' Returns 1 when the annotation was found and removed, otherwise 0.
                GeomAnnotationRemoved = 1
            End If
        Catch
        End Try
    End Function

    Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray) As Integer
        GeomAnnotationRemoved = 0
        If Not ThemeIDArr Is Nothing AndAlso ThemeIDArr.Count > 0 AndAlso Not ExternalIDArr Is Nothing AndAlso ExternalIDArr.Count > 0 Then
            ' Theme IDs and external IDs pair by index. For three pairs with two annotations
            ' found, the result is 2.
            If ExternalIDArr.Count = ThemeIDArr.Count Then
                For i As Int32 = 0 To ThemeIDArr.Count - 1
                    Try
                        ' This is a call to the single-ID overload; the name without arguments is
                        ' the running total.
                        GeomAnnotationRemoved = GeomAnnotationRemoved + GeomAnnotationRemoved(MsgID, CType(ThemeIDArr(i), Int32), CType(ExternalIDArr(i), Int64))
                    Catch
                    End Try
                Next

            Else
                ' Mismatched array lengths remove nothing; a message is logged and the result is
                ' 0.
                MessageAdd2("Arrays have different sizes", Nothing, MsgTypes.All)
            End If
        End If
    End Function

    'Oracle
    Public Sub InitOracle()

    End Sub


    '******************************************************************************


    Public Sub Or_AddDrawOrElement(ByVal tElem As OOCGeomBase)
        ' The list is created on first use and keeps growing, because drawing does not empty it.
        If pOrElements Is Nothing Then pOrElements = New TORTERIOArray
        pOrElements.Add(tElem)
    End Sub

    Public Sub Or_DrawItems()
        ' Draws everything collected so far with no message object.
        EventStarter_GeomDraw(Nothing, pOrElements, 1)
    End Sub

    Public Sub DissolvePolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Int32, Optional ByVal MatchAttNames() As String = Nothing, Optional ByVal AllAtts As Boolean = True, Optional ByVal Atts2Exclude As TORTERIOArray = Nothing)
        Try
            Dim tTheme As cOOCTheme = TORTERIOArray.Theme_GetByID(Themes, ThemeID)

            ' Themes that are not GIS controlled are only redrawn. Polygon themes that are GIS
            ' controlled get dissolved polygons built by attribute matching, and their annotations
            ' are reset over the whole theme extent.
            If tTheme.IsGisControlled Then
                If Not tTheme Is Nothing Then
                    If tTheme.Type = OOCThemeTypes.Polygon Then
                        CreateDissolvedPolys(MsgID, tTheme, tTheme.GeomObjects, AllAtts, MatchAttNames, Atts2Exclude)
                        ResetAnnsByArea(tTheme, CType(tTheme.Extents(0), OOCGeomBaseXYZR), CType(tTheme.Extents(1), OOCGeomBaseXYZR))
                    End If

                Else
                    MessageAdd2("Thema mit ID: '" & ThemeID.ToString & "' existiert nicht", Nothing, MsgTypes.All)
                End If
            Else
                EventStarter_GeomDraw(MsgID, tTheme.GeomObjects, 1)
            End If
        Catch ex As Exception
            ' Any exception, such as a missing theme, is logged as a non-existent theme ID.
            MessageAdd2("Thema mit ID: '" & ThemeID.ToString & "' existiert nicht", ex, MsgTypes.All)
        End Try
    End Sub

    Public Function GetIslandPoints(ByVal MsgId As OOCKernelMessage, ByVal ThemeIDCol As TORTERIOArray, Optional ByVal WithoutOutlinePoints As Boolean = False) As TORTERIOArray
        Try
            Dim tColRet As TORTERIOArray = Nothing

            If Not ThemeIDCol Is Nothing AndAlso ThemeIDCol.Count > 0 Then
                Dim tColtCol As TORTERIOArray
                ' Tolerance is a tenth during the scan; for example, 0.01 becomes 0.001 and is
                ' multiplied back after the loop.
                GeomTolerance = GeomTolerance / 10
                For i As Int32 = 0 To ThemeIDCol.Count - 1
                    Dim tTheme As cOOCTheme = Themes.Theme_GetByID(CType(ThemeIDCol.Item(i), Int32))
                    tColtCol = GetIslandMarkPoints(tTheme, WithoutOutlinePoints)

                    If tColRet Is Nothing Then
                        ' The first theme's result becomes the accumulator; later results add
                        ' their start and end points to its two lists.
                        tColRet = tColtCol
                    Else
                        ' Each later theme's two result lists are appended to the first theme's
                        ' lists, keeping the index pairing between them.
                        TORTERIOArray.ArrayAdd(CType(tColRet(0), TORTERIOArray), CType(tColtCol(0), TORTERIOArray))
                        TORTERIOArray.ArrayAdd(CType(tColRet(1), TORTERIOArray), CType(tColtCol(1), TORTERIOArray))
                    End If
                Next
                GeomTolerance = GeomTolerance * 10
            End If

            Return tColRet
        Catch ex As Exception
            ' Any exception yields Nothing instead of partial results, with the tolerance
            ' multiplied back.
            GeomTolerance = GeomTolerance * 10
            Return Nothing
        End Try

    End Function

    Public Function FindDoublePolys(ByVal ThemeID As Int32) As TORTERIOArray
        Dim tTheme As cOOCTheme = TORTERIOArray.Theme_GetByID(Themes, ThemeID)
        Dim tCol As TORTERIOArray
        GeomTolerance = GeomTolerance / 10
        Try
            tCol = FindUeberlappendePolys(tTheme)
        Finally
            ' Finally restores the tolerance even when the overlap search throws, and the
            ' exception still reaches the caller.
            GeomTolerance = GeomTolerance * 10
        End Try
        Return tCol
    End Function

    Public Function InsertChildIslands(ByVal msgid As OOCKernelMessage, ByVal themeId As Integer, ByVal doInsert As Boolean) As TORTERIOArray
        Try
            Dim tTheme As cOOCTheme = Themes.Theme_GetByID(themeId)
            Dim tGeomCol As New TORTERIOArray
            Dim tattcol As New TORTERIOArray
            Dim ttmaplaycol As New TORTERIOArray
            Dim tExCol As New TORTERIOArray

            If Not tTheme Is Nothing AndAlso tTheme.Type = OOCThemeTypes.Polygon Then
                For Each tPoly As OOCGeomPoly In tTheme.GeomObjects
                    If Not tPoly.ChildObjects Is Nothing AndAlso tPoly.ChildObjects.Count > 0 Then
                        ' The stored child area is compared with the summed area of the dissolved
                        ' child outlines. When CmpVal finds them equal, the polygon is skipped.
                        Dim tChildArea As Double = tPoly.ChildArea
                        Dim tNuCol2 As TORTERIOArray = tPoly.GetChildDisolvedOutline(Nothing, True)
                        Dim tChildDissolvedArea As Double = 0.0#
                        For Each tNuPoly As TORTERIOArray In tNuCol2
                            tChildDissolvedArea = tChildDissolvedArea + CalcArea(tNuPoly)
                        Next
                        If CmpVal(tChildArea, tChildDissolvedArea) = False Then
                            Dim tOpenPoly As New TORTERIOArray
                            Dim tNewNodesCol As New TORTERIOArray
                            Dim tNewNodesColTo As New TORTERIOArray
                            For Each tChild As OOCGeomPoly In tPoly.ChildObjects
                                ' GetFreeLinesFromPoly returns two parallel lists: item 0 holds
                                ' segment start points and item 1 holds end points with the same
                                ' index.
                                tOpenPoly = GetFreeLinesFromPoly(tChild, tPoly.ChildObjects, False)
                                'Check What is coverd by Parent
                                If Not tOpenPoly Is Nothing AndAlso tOpenPoly.Count > 0 AndAlso CType(tOpenPoly.Item(0), TORTERIOArray).Count > 0 Then
                                    Dim NotFound As Boolean
                                    For i As Int32 = 0 To CType(tOpenPoly.Item(0), TORTERIOArray).Count - 1
                                        NotFound = False
                                        For t As Int32 = 0 To tNuCol2.Count - 1
                                            Dim tCoveredPoly As TORTERIOArray = CType(tNuCol2.Item(t), TORTERIOArray)
                                            ' A free segment counts as covered when its midpoint
                                            ' lies on any dissolved outline. Uncovered segments
                                            ' are collected for building rings.
                                            Dim tTestPoint As OOCGeomBaseXYZR = GetMidPoint(CType(CType(tOpenPoly.Item(0), TORTERIOArray).Item(i), OOCGeomBaseXYZR), CType(CType(tOpenPoly.Item(1), TORTERIOArray).Item(i), OOCGeomBaseXYZR))
                                            If PointOnArea(tCoveredPoly, tTestPoint) = True Then
                                                NotFound = True
                                                Exit For
                                            End If
                                        Next
                                        If NotFound = False Then
                                            tNewNodesCol.Add(CType(tOpenPoly.Item(0), TORTERIOArray).Item(i))
                                            tNewNodesColTo.Add(CType(tOpenPoly.Item(1), TORTERIOArray).Item(i))
                                        End If
                                    Next
                                End If
                            Next
                            If Not tNewNodesCol Is Nothing AndAlso tNewNodesCol.Count > 0 Then
                                'Ausgeklammerte Flächen vorhanden
                                Dim tClosedPoly As TORTERIOArray = GenerateClosedPolys(tNewNodesCol, tNewNodesColTo)
                                ' Each closed ring becomes a new geometry with the parent's
                                ' attributes and a fresh negative ID. All rings are added in one
                                ' GeomAdd call after the loop.
                                For Each newarea As TORTERIOArray In tClosedPoly
                                    tGeomCol.Add(newarea)
                                    tattcol.Add(tPoly.Attributes)
                                    ttmaplaycol.Add(themeId)
                                    tExCol.Add(-GetNewObjID())
                                Next
                            End If
                        End If
                    End If
                Next
                ' The rings are returned as vertex lists either way; doInsert only decides whether
                ' GeomAdd inserts them, in one call with matching theme, ID and attribute lists.
                If doInsert Then MABaseApp.GeomAdd(msgid, ttmaplaycol, tExCol, tGeomCol, tattcol)
                Return tGeomCol


            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns Areas smaller than minsize
    ''' </summary>
    Public Function GetSmallAreas(ByVal minsize As Double, Optional ByVal tThemeID As Integer = -1) As TORTERIOArray
        Dim tTheme As cOOCTheme
        ' Any value other than -1 checks only that theme, through the overload that takes a theme.
        If tThemeID <> -1 Then
            tTheme = TORTERIOArray.Theme_GetByID(Themes, tThemeID)
            Return GetSmallAreas(tTheme, minsize)
        Else
            Dim FinalRetCol As New TORTERIOArray
            ' With -1, every polygon theme is scanned and the results are joined into one list.
            For Each tLoopTheme As cOOCTheme In Themes
                If tLoopTheme.Type = OOCThemeTypes.Polygon Then
                    Dim tRetCol As TORTERIOArray = GetSmallAreas(tLoopTheme, minsize)
                    For Each tarea As TORTERIOArray In tRetCol
                        FinalRetCol.Add(tarea)
                    Next
                End If
            Next
            For Each tarea As TORTERIOArray In FinalRetCol
                ' Each small area is debug-drawn with style 1 when its TempStr is "V", otherwise
                ' with style 2.
                MABaseApp.EventStarter_DebugDrawPoly(tarea, IIf(tarea.TempStr = "V", 1, 2))
            Next
            Return FinalRetCol
        End If


    End Function
End Class
End Namespace
