' Handles geometry changes reported to the kernel (ID changes, vertex and attribute edits,
' annotation moves, removals and attribute resets) and queues redraws by ID, by theme or for all
' themes. Each call looks up a cOOCTheme through pThemes or Themes, works on its GeomObjects or
' AnnotationObjects store, and ends by passing the affected geometries to EventStarter_GeomDraw or
' by flushing buffered ones with Eventstarter_DrawBufferedGeoms. Single-item overloads wrap their
' arguments in one-element arrays and delegate, so the array overloads hold the logic. Removal
' shares the flag pDeleteFromKernelActive so that nested removals defer the buffered flush to the
' outermost call. Empty_All swaps pThemes for newly built, empty themes.
#Region "Imports"

Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools
#End Region
Namespace OOCKernel
Partial Public Class Application
    Implements IDisposable

#Region "Members"

#End Region

#Region "Methods"
#Region "Geom Callbacks"

    ''' <summary>
    ''' Rekeys a geometry after its external ID changed. It returns 1 on success and 0 when a
    ''' runtime error is raised. The ID-change event fires before the theme lookup, so listeners are
    ''' told even when ThemeID matches no theme and nothing is rekeyed.
    ''' </summary>
    Public Function GeomModified_ID(ByVal MsgID As OOCKernelMessage, _
                                    ByVal ThemeID As Integer,
                                    ByVal ExternalID As Long, _
                                    ByVal OldExternalID As Long) As Integer
        On Error GoTo Err_
        GeomModified_ID = 1
        Eventstarter_GeomChangedIDtoOr(OldExternalID, ExternalID)
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        If tTheme Is Nothing Then

        Else
            ' Both the old and the new ID go through the same ExternalID_to_Key conversion, so the
            ' store's keys stay in one scheme.
            tTheme.GeomObjects.ChangeKey(OOCGeom.OOCGeomBase.ExternalID_to_Key(OldExternalID), OOCGeom.OOCGeomBase.ExternalID_to_Key(ExternalID))
        End If
' This label is reached both by the error jump and by falling through, and Err.Number tells the
' two apart. On a normal run it is 0, so the result stays 1.
Err_:
        If Err.Number <> 0 Then

            GeomModified_ID = 0
        End If
        'IDnummern korrigieren
        On Error GoTo 0
    End Function
#End Region


#Region "Draw"

    ''' <summary>
    ''' Applies new attributes and/or new vertices to a geometry already in tTheme and queues the
    ''' redraws this needs. With attributes only, it draws the geometry, plus its neighbours when
    ''' requested for polygon themes. When vertices are given, drawing is left to the vertex branch.
    ''' For polygons that branch updates shared vertices in neighbours, adds alignment points and
    ''' redraws the old and new parents. For arcs it moves the attached annotations. Any error jumps
    ''' to the end, and the result keeps its default of 0.
    ''' </summary>
    Private Function GeomModified_Internal_Unnötig(ByRef tTheme As cOOCTheme, ByRef tGeom As OOCGeomBase, _
                                         ByVal MsgID As OOCKernelMessage, _
                                         Optional ByRef Attributes As Collection = Nothing, _
                                         Optional ByRef Vertizes As TORTERIOArray = Nothing, _
                                         Optional ByVal UpdateNeighbours As Boolean = False) As Integer
        On Error GoTo Err_
        If Vertizes IsNot Nothing Then
            ' Repeated points are removed before anything else uses the list. Because Vertizes is
            ' ByRef, the caller also gets the cleaned list.
            Vertizes = M_Math.KilldoublePoints(Vertizes, True)
        End If
        If Attributes IsNot Nothing Then
            tGeom.Attributes = Nothing
            tGeom.Attributes = Attributes
            ' Neighbours are looked up with the new Attributes and are drawn before the geometry
            ' itself.
            If UpdateNeighbours AndAlso tTheme.Type = OOCThemeTypes.Polygon Then
                Dim tPoly As OOCGeomPoly = CType(tGeom, OOCGeomPoly)
                Dim tNeighbours As TORTERIOArray = M_Math.GetNeighbours(tPoly, tTheme.GeomObjects, Attributes, 1, True)
                If tNeighbours IsNot Nothing Then
                    me.EventStarter_GeomDraw(MsgID, tNeighbours, 1, False)
                End If
            End If
            ' When vertices are also supplied, the vertex branch below issues the draw, so the
            ' geometry is not drawn twice.
            If Vertizes Is Nothing Then           'der redraw der polys passiert in den Vertizes.set
                me.EventStarter_GeomDraw(MsgID, tGeom, 1, False)
            End If
        End If
        If Vertizes IsNot Nothing Then
            Select Case tTheme.Type
                Case OOCThemeTypes.Polygon
                    ' The parent is taken before the vertices change so that it can be compared
                    ' with ParentPolyNew afterwards and redrawn if the polygon left it.
                    Dim ParentPoly As OOCGeomPoly = TryCast(tGeom, OOCGeomPoly).SmallestParent
                    M_Math.PolygonVertizesCorrection(Vertizes)
                    ' Neighbours are gathered while the geometry still has its old outline, so
                    ' polygons that touched the old shape are found.
                    Dim tNeighbour As TORTERIOArray = M_Math.GetNeighbours(CType(tGeom, OOCGeomPoly), tTheme.GeomObjects, Nothing, 1, True)
                    Dim tOldVert As New TORTERIOArray
                    ' tOldVert keeps the previous vertex list. UpdateVertizes compares it with the
                    ' new list to find the points a neighbour shares.
                    tOldVert = tGeom.Vertizes
                    tGeom.Vertizes = Vertizes
                    ' The spatial tree is refreshed right after the vertex swap so that the area
                    ' query below sees the new extents.
                    tTheme.GeomObjects.TreeUpdateElement(tGeom)
                    'in die andern Polys hier die Verticeszeigen, die auch in oldtvert sind...
                    If tNeighbour IsNot Nothing Then
                        For Each tMember As OOCGeomPoly In tNeighbour
                            ' Only neighbours whose vertices UpdateVertizes actually changed are
                            ' flagged, have their parent/child state reset and are redrawn.
                            If M_Math.UpdateVertizes(tOldVert, Vertizes, tMember.Vertizes, tMember.Extents) Then
                                tMember.IsChanged = True
                                tMember.SetParentChildsInActive()
                                me.EventStarter_GeomDraw(MsgID, tMember, 1, False)
                            End If
                        Next
                    End If
                    ' Extents holds two corner points, items 0 and 1, which serve as the window
                    ' for the area search.
                    Dim tNeighboursearch As TORTERIOArray = tGeom.Extents
                    ' A non-Nothing result flags the geometry as changed and reassigns Vertizes
                    ' before drawing. In either branch the geometry is drawn exactly once.
                    If M_Math.AddDrawAlignmentPoints(Vertizes, tTheme.GeomObjects.TreeGetElementsByArea(CType(tNeighboursearch(0), OOCGeomBaseXYZR), CType(tNeighboursearch(1), OOCGeomBaseXYZR)), "") IsNot Nothing Then
                        tGeom.IsChanged = True
                        tGeom.Vertizes = Vertizes
                        me.EventStarter_GeomDraw(MsgID, tGeom, 1, False)
                    Else
                        me.EventStarter_GeomDraw(MsgID, tGeom, 1, False)
                    End If
                    'Falls poly editiert wird, werden der Ungebende Polygon und die Childpolys noch neu gezeichnet...
                    Dim ParentPolyNew As OOCGeomPoly = TryCast(tGeom, OOCGeomPoly).SmallestParent
                    ' The new parent is always redrawn. The old one is redrawn only when it
                    ' differs by ExternalID or when there is no new parent. Example: parent 5
                    ' before and after gives one draw of 5. Parent 5 before and 7 after draws 7,
                    ' then 5.
                    If ParentPolyNew IsNot Nothing Then
                        me.EventStarter_GeomDraw(MsgID, ParentPolyNew, 1, False)
                    End If
                    If ParentPoly IsNot Nothing AndAlso (ParentPolyNew Is Nothing OrElse ParentPoly.ExternalID <> ParentPolyNew.ExternalID) Then
                        ParentPoly.IsChanged = True
                        me.EventStarter_GeomDraw(MsgID, ParentPoly, 1, False)
                    End If
                ' Moves each annotation attached to this arc onto its segment OnVertex..OnVertex+1
                ' in the new vertex list. The loop must run before tGeom.Vertizes is replaced
                ' below, because the rotation fix reads the old segment from tGeom.Vertizes.
                Case OOCThemeTypes.Arc
                    '' A(Die zugehörigen Annottions auf dem entsprechendem Strichversatz halten...
                    If tTheme.AnnotationObjects IsNot Nothing Then
                        For Each tGeomBase As OOCGeomAnnotation In tTheme.AnnotationObjects
                            With tGeomBase
                                If .ParentObject IsNot Nothing Then
                                    If .ParentObject.ExternalID = tGeom.ExternalID Then
                                        ' The check guarantees that OnVertex+1 is a valid index.
                                        ' Example: with 3 vertices and OnVertex 1, the test is 2 >
                                        ' 1, so vertices 1 and 2 are used. With OnVertex 2 the
                                        ' annotation is skipped.
                                        If Vertizes.Count - 1 > .OnVertex Then
                                            '// die Annottion bekommt den Deltawinkel des Striches

                                            .TempStr = TryCast(.Vertizes.Item(0), OOCGeomBaseXYZR).Rotation.ToString
                                            '' auf den Strich kopieren
                                            .TempDbl = M_Math.AngleFromXAxis(CType(Vertizes.Item(.OnVertex), OOCGeomBaseXYZR), CType(Vertizes.Item(.OnVertex + 1), OOCGeomBaseXYZR))
                                            ' The annotation point is placed VertexDist away from
                                            ' the segment's start vertex, along the new segment's
                                            ' direction.
                                            .Vertizes.Item(0) = M_Math.Polarpoint(CType(Vertizes.Item(.OnVertex), OOCGeomBaseXYZR), .TempDbl, .VertexDist)
                                            '[Ticket:6488] Falls eine Annotation auf einen Polygon liegt wird sie wieder auf die korrekte Position verschoben...
                                            If Not M_Math.PointOnLine(CType(Vertizes.Item(.OnVertex), OOCGeomBaseXYZR), CType(Vertizes.Item(.OnVertex + 1), OOCGeomBaseXYZR), CType(.Vertizes.Item(0), OOCGeomBaseXYZR)) Then
                                                ' When the computed point is not on the segment, it
                                                ' goes to the segment midpoint instead. Example: for
                                                ' a segment of length 10, the point is placed at
                                                ' distance 5.
                                                .Vertizes.Item(0) = M_Math.Polarpoint(CType(Vertizes.Item(.OnVertex), OOCGeomBaseXYZR), .TempDbl, M_Math.GetDist2d(CType(Vertizes.Item(.OnVertex), OOCGeomBaseXYZR), CType(Vertizes.Item(.OnVertex + 1), OOCGeomBaseXYZR)) / 2)
                                            End If
                                            ' TempStr holds the old rotation. Only a nonzero
                                            ' rotation is carried over, as new segment angle +
                                            ' (old rotation − old segment angle). Example: old
                                            ' segment 30, old rotation 40, new segment 50 gives
                                            ' 60.
                                            If Math.Abs(CDbl(.TempStr)) > 0 Then
                                                TryCast(.Vertizes(0), OOCGeomBaseXYZR).Rotation = .TempDbl + (CDbl(.TempStr) - M_Math.AngleFromXAxis(CType(tGeom.Vertizes.Item(.OnVertex), OOCGeomBaseXYZR), CType(tGeom.Vertizes.Item(.OnVertex + 1), OOCGeomBaseXYZR)))
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                    tGeom.Vertizes = New TORTERIOArray
                    tGeom.Vertizes = Vertizes

                    me.EventStarter_GeomDraw(MsgID, tGeom, 1, False)
                Case OOCThemeTypes.Arc
                    tGeom.Vertizes = New TORTERIOArray
                    tGeom.Vertizes = Vertizes
                    me.EventStarter_GeomDraw(MsgID, tGeom, 1, False)
                Case OOCThemeTypes.unknown
                    ' An unknown theme type only posts a message. Nothing is drawn.
                    TORTERIOMessaging.MessageAdd2("Unknown Themetype", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Select
        End If
' Every error ends up here, and the function returns its default value.
Err_:
        On Error GoTo 0
    End Function
    ''' <summary>GeomAnnotationModified</summary>
    Public Function GeomAnnotationModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal AnnotationID As Long, ByVal Pnt As OOCGeomBaseXYZR) As Integer
        ' Wraps the single theme, annotation and point in one-element arrays so the array overload
        ' does the work.
        Dim tThemeIDArr As New TORTERIOArray
        tThemeIDArr.Add(ThemeID)
        Dim tAnnotationIDArr As New TORTERIOArray
        tAnnotationIDArr.Add(AnnotationID)
        Dim tPntArr As New TORTERIOArray
        tPntArr.Add(Pnt)
        GeomAnnotationModified = GeomAnnotationModified(MsgID, tThemeIDArr, tAnnotationIDArr, tPntArr)
    End Function

    ''' <summary>GeomAnnotationModified</summary>
    Public Function GeomAnnotationModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal AnnotationIDArr As TORTERIOArray, ByVal PntArr As TORTERIOArray) As Integer
        Dim tTheme As cOOCTheme = Nothing
        Dim tGeomBase As OOCGeomAnnotation = Nothing
        Try
            Dim i As Integer
            Dim tParentID As Long
            Dim tResArr As TORTERIOArray = Nothing
            For i = 0 To AnnotationIDArr.Count - 1
                ' The theme is looked up again only when the ID differs from the cached theme's
                ' ID, so runs of entries for the same theme reuse it.
                If tTheme Is Nothing OrElse tTheme.ID <> CInt(ThemeIDArr(i)) Then
                    tTheme = Me.pThemes.Theme_GetByID(CInt(ThemeIDArr(i)))
                End If
                If tTheme IsNot Nothing Then
                    If tTheme.AnnotationObjects IsNot Nothing Then
                        tGeomBase = CType(tTheme.AnnotationObjects.Geom_GetByExternalID(CLng(AnnotationIDArr(i))), OOCGeomAnnotation)
                        If tGeomBase IsNot Nothing Then
                            tGeomBase.IsChanged = True
                            If tResArr Is Nothing Then
                                tResArr = New TORTERIOArray
                            End If
                            ' -1 stands for "no parent" before the parent is checked.
                            tParentID = -1
                            If tGeomBase.ParentObject IsNot Nothing Then
                                tParentID = tGeomBase.ParentObject.ExternalID
                                tResArr.Add(tGeomBase.ParentObject)
                            End If
                            ' UpdateExtents runs before TreeUpdateElement so that the tree indexes
                            ' the annotation at its new bounds.
                            tGeomBase.Vertizes(0) = PntArr(i)
                            tGeomBase.UpdateExtents()
                            tTheme.AnnotationObjects.TreeUpdateElement(tGeomBase)
                            If tGeomBase.ParentObject IsNot Nothing AndAlso (tParentID <> -1 OrElse Not tGeomBase.ParentObject.ExternalID = tParentID) Then
                                tResArr.Add(tGeomBase.ParentObject)
                            End If
                        End If
                    End If
                End If
            Next
            ' If no annotation was found, tResArr stays Nothing. Then nothing is drawn and the
            ' result is the default 0.
            If tResArr IsNot Nothing Then
                Me.EventStarter_GeomDraw(MsgID, tResArr, 1, False)
                Return tResArr.Count
            End If
        Catch ex As Exception
            GeomAnnotationModified = -1
        End Try
    End Function

    ''' <summary>GeomAnnotationIDChanged</summary>
    Public Function GeomAnnotationModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal OldExternalID As Long) As Integer
        ' Rekeys an annotation after its external ID changed. It returns 1 on success and 0 on any
        ' runtime error, for example when the theme has no AnnotationObjects and ChangeKey is
        ' called on Nothing.
        Dim tTheme As cOOCTheme
        GeomAnnotationModified_ID = 1

        On Error GoTo Err_
        tTheme = Me.pThemes.Theme_GetByID(ThemeID)
        If tTheme IsNot Nothing Then
            tTheme.AnnotationObjects.ChangeKey(OOCGeom.OOCGeomBase.ExternalID_to_Key(OldExternalID), OOCGeom.OOCGeomBase.ExternalID_to_Key(ExternalID))
        End If
        'IDnummern korrigieren

Err_:
        If Err.Number <> 0 Then
            GeomAnnotationModified_ID = 0
        End If
        On Error GoTo 0
    End Function

    Public Function AddVertexToPoly(ByVal MsgID As OOCKernelMessage, _
                                    ByVal ThemeID As Integer, _
                                    ByVal ExternalID As Long, _
                                    ByVal tNewPoint As OOCGeomBaseXYZR) As Integer

        ' ThemeID must name an existing theme, because nothing here checks for Nothing. The work
        ' is handed to VertexAdd2Poly, and the function never assigns its result.
        Dim tTheme As cOOCTheme = Me.pThemes.Theme_GetByID(ThemeID)
        Dim tPoly As OOCGeomPoly = CType(tTheme.GeomObjects.Geom_GetByExternalID(ExternalID), OOCGeomPoly)
        Call M_Math.VertexAdd2Poly(MsgID, tTheme, tPoly, tNewPoint)
    End Function

    ''' <summary>
    ''' Removes geometries by external ID, finding each one's theme from the ID. Entries with no
    ''' theme or no geometry are skipped. The counter starts at -1 and rises on each removal that
    ''' returns 0, so three successful removals give 2 and none gives -1.
    ''' </summary>
    Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalIDs As TORTERIOArray, Optional ByVal doNeighbourUpdate As Boolean = True) As Integer
        '''<summary>Geometry wurde aus dem Kernel entfernt</summary>
        Dim i As Integer = -1
        ' The previous flag value is saved and the flag is set, so that each nested removal skips
        ' its own buffered flush. It is restored afterwards, and the flush runs once here only if
        ' the flag was false before this call.
        Dim tPbufferDeleteActive As Boolean = pDeleteFromKernelActive
        pDeleteFromKernelActive = True

        Dim tTheme As cOOCTheme
        For Each tArrElement As Long In ExternalIDs
            tTheme = Me.pThemes.Theme_GetByExtenalID(tArrElement)
            On Error Resume Next
            ' Under Resume Next, a failing lookup sets Err.Number instead of throwing, and the
            ' check then skips that ID.
            If tTheme IsNot Nothing AndAlso (tTheme.GeomObjects.Geom_GetByExternalID(tArrElement) IsNot Nothing AndAlso Err.Number = 0) Then
                If GeomRemoved(MsgID, tTheme.ID, tArrElement, doNeighbourUpdate) = 0 Then i += 1
            End If
        Next

        pDeleteFromKernelActive = tPbufferDeleteActive
        If Not pDeleteFromKernelActive Then Me.Eventstarter_DrawBufferedGeoms(MsgID, 1)
        On Error GoTo 0
        Return i
    End Function
    ''' <summary>GeomRemoved</summary>
    Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, Optional ByVal doNeighbourUpdate As Boolean = True) As Integer
        ' Wraps the ID in a one-element array for the theme-resolving overload, which handles the
        ' flag and the flush.
        Dim tArr As New TORTERIOArray
        tArr.Add(ExternalID)
        GeomRemoved = GeomRemoved(MsgID, tArr, doNeighbourUpdate)
    End Function

    ''' <summary>GeomRemoved</summary>
    Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, Optional ByVal doNeighbourUpdate As Boolean = True) As Integer
        ' Wraps the theme and ID in one-element arrays for the core removal overload.
        Dim tArr As New TORTERIOArray : tArr.Add(ThemeID)
        Dim tArr2 As New TORTERIOArray : tArr2.Add(ExternalID)
        GeomRemoved = GeomRemoved(MsgID, tArr, tArr2, doNeighbourUpdate)
    End Function

    ''' <summary>GeomRemoved</summary>
    Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, Optional ByVal doNeighbourUpdate As Boolean = True) As Integer
        ' ThemeIDs and ExternalIDs are parallel. The first missing theme or geometry returns -1 at
        ' once, and entries before it stay removed. Otherwise the result is Err.Number, which is 0
        ' when no error is pending. Errors do not stop the loop, because Resume Next is active.
        Dim i As Integer
        GeomRemoved = 0
        On Error Resume Next
        i = 0
        Dim tTheme As cOOCTheme
        Dim GeomBase As OOCGeomBase

        For i = 0 To ExternalIDs.Count - 1
            tTheme = Me.pThemes.Theme_GetByID(CInt(ThemeIDs.item(i)))
            If tTheme Is Nothing Then
                GeomRemoved = -1
                Exit Function
            End If
            GeomBase = CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs.Item(i))), OOCGeomBase)
            If GeomBase Is Nothing Then
                GeomRemoved = -1
                Exit Function
            End If
            'löschen der weiteren Nachbarn
            If TypeOf GeomBase Is OOCGeomPoly AndAlso doNeighbourUpdate Then
                'neighbourupdate
                Dim tNachbarn As TORTERIOArray = tTheme.GeomObjects.TreeGetElementsByArea(CType(CType(GeomBase, OOCGeomPoly).Extents.Item(0), OOCGeomBaseXYZR), CType(CType(GeomBase, OOCGeomPoly).Extents.Item(1), OOCGeomBaseXYZR))
                If tNachbarn IsNot Nothing Then
                    If tNachbarn.Count > 0 Then
                        For Each tNachbar As OOCGeomPoly In tNachbarn
                            tNachbar.NeighbourRemoved(CType(GeomBase, OOCGeomPoly))
                        Next
                    End If
                End If
            End If
            ' The geometry is dropped from the pending draw buffer so that a later flush does not
            ' draw something already removed.
            If tBufferedDrawObjects IsNot Nothing AndAlso tBufferedDrawObjects.Contains(GeomBase) Then
                tBufferedDrawObjects.Remove(GeomBase)
            End If
            tTheme.GeomObjects.GeomObject_Remove(MsgID, tTheme.GeomObjects, GeomBase)
            GeomRemoved = Err.Number
        Next
        ' The buffered flush happens here only when no outer removal has set
        ' pDeleteFromKernelActive.
        If Not pDeleteFromKernelActive Then Me.Eventstarter_DrawBufferedGeoms(MsgID, 1)
        On Error GoTo 0
    End Function

    Public Function GeomResetAtts(ByVal MsgID As OOCKernelMessage, ByVal ExternalIDs As TORTERIOArray) As Integer
        ' Uses the same counting as the removal by ID: the result is successful resets minus one,
        ' and -1 means none succeeded.
        Dim i As Integer = -1
        For Each tArrElement As Long In ExternalIDs
            Dim tTheme As cOOCTheme = Me.pThemes.Theme_GetByExtenalID(tArrElement)
            On Error Resume Next
            If tTheme IsNot Nothing AndAlso (tTheme.GeomObjects.Geom_GetByExternalID(tArrElement) IsNot Nothing AndAlso Err.Number = 0) Then
                If GeomResetAtts(MsgID, tTheme.ID, tArrElement) = 0 Then i += 1
            End If
        Next
        GeomResetAtts = i
        On Error GoTo 0
    End Function
    ''' <summary>GeomResetAtts</summary>
    Public Function GeomResetAtts(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
        ' Delegates with a one-element array built by a collection initializer.
        GeomResetAtts = GeomResetAtts(MsgID, New TORTERIOArray From {ExternalID})
    End Function

    ''' <summary>GeomResetAtts</summary>
    Public Function GeomResetAtts(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
        ' Delegates with one-element theme and ID arrays.
        GeomResetAtts = GeomResetAtts(MsgID, New TORTERIOArray From {ThemeID}, New TORTERIOArray From {ExternalID})
    End Function

    ''' <summary>GeomResetAtts</summary>
    Public Function GeomResetAtts(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray) As Integer
        ' Resets each geometry's attributes to its theme's StandardValCol and draws it, passing
        ' True as the last draw argument. A missing theme returns -1 and stops. The buffered draws
        ' are flushed at the end of every call, with no check of pDeleteFromKernelActive.
        Dim i As Integer
        GeomResetAtts = 0
        On Error Resume Next
        i = 0
        Dim tTheme As cOOCTheme
        Dim GeomBase As OOCGeomBase

        For i = 0 To ExternalIDs.Count - 1
            tTheme = Me.pThemes.Theme_GetByID(CInt(ThemeIDs.item(i)))
            If tTheme Is Nothing Then
                GeomResetAtts = -1
                Exit Function
            End If
            GeomBase = CType(tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs.Item(i))), OOCGeomBase)

            GeomBase.Attributes = tTheme.StandardValCol
            M_Math.MABaseApp.EventStarter_GeomDraw(MsgID, GeomBase, 1, True)

        Next
        Me.Eventstarter_DrawBufferedGeoms(MsgID, 1)
        On Error GoTo 0
    End Function


    Public Overloads Function Draw_ID(ByVal MsgId As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
        '''<summary>
        '''Zeichne eines bestimmtes Geom
        '''</summary>
        Dim ElementCounter As Integer = 0
        Dim tTheme As cOOCTheme = Me.Themes.Theme_GetByID(ThemeID)
        Dim tGeomBase As OOCGeomBase = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
        If tGeomBase Is Nothing Then
            ElementCounter = -1
        Else
            tGeomBase.IsChanged = IsChanged
            tGeomBase.IsNew = IsNew
            Me.EventStarter_GeomDraw(MsgId, tGeomBase, 1, False)
        End If
        Return ElementCounter
    End Function

    ''' <summary>Zeichnet ein bestimmtes Geom unabhängig von ThemeID
    ''' </summary>
    Public Overloads Function Draw_ID(ByVal MsgId As OOCKernelMessage, ByVal externalid As Long, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
        ' GetObjectByExternalID searches without a theme ID. The result is -1 when the geometry is
        ' not found and 0 after it is drawn.
        Dim ElementCounter As Integer = 0
        Dim tGeomBase As OOCGeomBase = GetObjectByExternalID(externalid)
        If tGeomBase Is Nothing Then
            ElementCounter = -1
        Else
            tGeomBase.IsChanged = IsChanged
            tGeomBase.IsNew = IsNew
            Me.EventStarter_GeomDraw(MsgId, tGeomBase, 1, False)
        End If
        Return ElementCounter
    End Function

    Public Overloads Function Draw_ID(ByVal MsgId As OOCKernelMessage, ByVal ThemeIds As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
        '''<summary>
        '''Zeichnet mehrere Geoms nach bestimmten Themen und ExternalIDs
        '''</summary>
        Dim tDrawCount As Long = 0
        Dim tTheme As cOOCTheme = Nothing
        Dim GeomBase As OOCGeomBase
        Dim tMerk As Integer = -1, i As Integer
        Dim tGeomBases As New TORTERIOArray
        For i = 0 To ThemeIds.Count - 1
            ' The theme is reloaded when the ID changes or when the last lookup failed. tMerk
            ' keeps the last ID that resolved, so a failed ID is retried on its next entry.
            If (CInt(ThemeIds.Item(i)) <> tMerk) Or (tTheme Is Nothing) Then
                tTheme = Me.Themes.Theme_GetByID(CInt(ThemeIds.Item(i)))
                If tTheme IsNot Nothing Then tMerk = tTheme.ID
            End If
            If tTheme IsNot Nothing Then
                GeomBase = tTheme.GeomObjects.Geom_GetByExternalID(CLng(ExternalIDs(i)))
                If GeomBase Is Nothing Then
                    '\\ Objekt nicht gefunden
                Else
                    GeomBase.IsChanged = IsChanged
                    GeomBase.IsNew = IsNew
                    tGeomBases.Add(GeomBase)
                    tDrawCount += 1
                End If
            End If
        Next
        Me.EventStarter_GeomDraw(MsgId, tGeomBases, 1, False)
        Return tDrawCount
    End Function
    ''' <summary>Zeichnet mehrere Geoms nach bestimmten ExternalIDs unabhängig von ThemeID</summary>
    Public Overloads Function Draw_ID(ByVal MsgId As OOCKernelMessage, ByVal ExternalIDs As TORTERIOArray, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
        ' Like the theme-based batch, but each ID is resolved across all themes. Unknown IDs are
        ' skipped, and the result counts only the geometries drawn.
        Dim tDrawCount As Long = 0
        Dim GeomBase As OOCGeomBase
        Dim i As Integer
        Dim tGeomBases As New TORTERIOArray
        For i = 0 To ExternalIDs.Count - 1
            GeomBase = GetObjectByExternalID(CLng(ExternalIDs.Item(i)))
            If GeomBase Is Nothing Then
                Continue For
            Else
                GeomBase.IsChanged = IsChanged
                GeomBase.IsNew = IsNew
                tGeomBases.Add(GeomBase)
                tDrawCount += 1
            End If
        Next
        Me.EventStarter_GeomDraw(MsgId, tGeomBases, 1, False)
        Return tDrawCount
    End Function

    ''' <summary>
    ''' Draw_Theme
    ''' fügt für tThemeID ein EventStarter_GeomDraw der Messagelist hinzu
    ''' </summary>
    ''' <param name="MsgID">der ordnungsrahmen</param>
    Public Overloads Function Draw_Theme(ByVal MsgId As OOCKernelMessage, ByVal ThemeID As Integer, _
                                        Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False, Optional ByVal tAtts As Collection = Nothing) As Long
        ' A tAtts of Nothing or an empty collection selects every geometry of the theme. The
        ' selected ones get the flags and go out in one draw call. The result is their count, or
        ' -1 when the theme does not exist.
        Dim ElementCounter As Long = 0
        Dim tTheme As cOOCTheme = Me.Themes.Theme_GetByID(ThemeID)
        Dim tGeomBases As TORTERIOArray
        If tTheme Is Nothing Then
            ElementCounter = -1
        Else
            tGeomBases = New TORTERIOArray
            For Each tGeomBase As OOCGeomBase In tTheme.GeomObjects
                Dim tdrawgeom = False
                If tAtts Is Nothing Then
                    tdrawgeom = True
                Else
                    If tAtts.Count = 0 Then
                        tdrawgeom = True
                    Else
                        ' Only the "TORTERIOKey_OOCObjectID" entry filters. A non-empty collection
                        ' without that key draws nothing.
                        If tAtts.Contains("TORTERIOKey_OOCObjectID") Then
                            ' MatchAttributes receives the geometry's attributes first and the
                            ' filter attribute second.
                            tdrawgeom = M_Math.MatchAttributes(tGeomBase.Attributes, DirectCast(tAtts.Item("TORTERIOKey_OOCObjectID"), TORTERIOAttribute))
                        End If
                    End If
                End If

                If tdrawgeom Then
                    tGeomBase.IsChanged = IsChanged
                    tGeomBase.IsNew = IsNew
                    tGeomBases.Add(tGeomBase)
                    ElementCounter += 1
                End If
            Next
            Me.Eventstarter_geomdraw(MsgId, tGeomBases, 1, False)
        End If
        Return ElementCounter
    End Function

    Public Overloads Function Draw_Theme(ByVal MsgId As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, _
                                     Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
        ' Missing themes are skipped and no filter is applied. Each theme found gets its own draw
        ' call, and the result totals the geometries over all themes.
        Dim ElementCounter As Long = 0
        Dim tTheme As cOOCTheme
        Dim i As Integer, tGeomBases As TORTERIOArray
        For i = 0 To ThemeIDs.Count - 1
            tTheme = Me.Themes.Theme_GetByID(CInt(ThemeIDs.Item(i)))
            If tTheme Is Nothing Then
            Else
                tGeomBases = New TORTERIOArray
                For Each tGeomBase As OOCGeomBase In tTheme.GeomObjects
                    tGeomBase.IsChanged = IsChanged
                    tGeomBase.IsNew = IsNew
                    tGeomBases.Add(tGeomBase)
                    ElementCounter += 1
                Next
                Me.EventStarter_GeomDraw(MsgId, tGeomBases, 1, False)
            End If
        Next
        Return ElementCounter
    End Function

    Public Function Draw_All(ByVal MsgID As OOCKernelMessage, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False, Optional ByVal ThemeID As Integer = -1, Optional ByVal tAtts As Collection = Nothing) As Long
        'druckt alle Themes auf die tmeListe
        Dim ElementCount As Long = 0
        For Each tTheme As cOOCTheme In Me.Themes
            If ThemeID = -1 OrElse ThemeID = tTheme.ID Then
                ElementCount += Draw_Theme(MsgID, tTheme.ID, IsChanged, IsNew, tAtts)
            End If
        Next
        Return ElementCount
    End Function
    ''' <summary>Liefert alle Geometrien samt Parents für die bestimmte AttributeCollection</summary>
    Public Function GetObjsByAttributes(ByVal MsgID As OOCKernelMessage, _
                                        ByVal ThemeID As Integer, _
                                        ByVal tAttColl As Collection) As TORTERIOArray
        ' A geometry is selected when MatchAttributes accepts tAttColl against that geometry's
        ' attributes. The result is an empty array when nothing matches, and ThemeID must name an
        ' existing theme.
        Dim tGeomBases As New TORTERIOArray
        Dim tTheme As cOOCTheme = Me.Themes.Theme_GetById(ThemeID)
        For Each tGeomBase As OOCGeomBase In tTheme.GeomObjects
            If M_Math.MatchAttributes(tAttColl, tGeomBase.Attributes) = True Then tGeomBases.Add(tGeomBase)
        Next
        Return tGeomBases
    End Function

#End Region

#Region "Theme"

    Public Overloads Function Empty_Theme(ByVal Msgid As OOCKernelMessage, ByVal ThemeID As Integer, ByVal doBackup As Boolean) As Long
        'Löscht die Goemterie der Vorlage 
        Dim i As Long = 0
        Try
            Dim tTheme As cOOCTheme = Me.Themes.Theme_GetByID(ThemeID)
            If tTheme IsNot Nothing Then

                If doBackup Then BackupVertsAtts(tTheme)
                tTheme.GeomObjects.Clear()
            End If

        Catch ex As Exception
            i = -1
        End Try
        Return i

    End Function
    ''' <summary>
    ''' löscht alle Geoms aus den Themes und
    ''' </summary>
    Public Overloads Function Empty_All(ByVal MsgID As OOCKernelMessage, Optional ByVal doBackup As Boolean = True) As Long
        ' Counts themes, not geometries. The result is the number of themes rebuilt, or -1 on an
        ' exception.
        Dim i As Long = 0
        Try
            Dim tLastTheme As New TORTERIOArray
            For Each tTheme As cOOCTheme In Me.Themes
                If doBackup Then
                    BackupVertsAtts(tTheme)
                End If
                tTheme.GeomObjects.Clear()
                '2. Inglaze machen der Themen
                Dim top(3) As Double
                top(0) = CType(tTheme.Extents(0), OOCGeomBaseXYZR).X
                top(1) = CType(tTheme.Extents(0), OOCGeomBaseXYZR).Y
                top(2) = CType(tTheme.Extents(1), OOCGeomBaseXYZR).X
                top(3) = CType(tTheme.Extents(1), OOCGeomBaseXYZR).Y
                ' Builds a new, empty theme with the same settings and extents. Objects holding
                ' the old theme no longer reach it through Themes.
                tTheme = New cOOCTheme(tTheme.ID, tTheme.Name, tTheme.Description, tTheme.Group, tTheme.Type, _
                    top, tTheme.Options, tTheme.SendGeomDrawToThemeID, tTheme.StandardValCol, tTheme.IsGisControlled)
                tLastTheme.Add(tTheme)
                i += 1
            Next

            ' The rebuilt themes are collected during the loop and added to the new set only after
            ' the loop over the old set finishes.
            Me.pThemes = New TORTERIOArray
            For Each tTheme As cOOCTheme In tLastTheme
                TORTERIOArray.Theme_Add(Me.Themes, tTheme)
            Next
        Catch ex As Exception
            i = -1
        End Try


        Return i

    End Function
#End Region
#End Region

End Class
End Namespace
