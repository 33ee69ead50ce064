Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace OOCKernel
Partial Public Class Application
    Implements IDisposable

    'Geometry Options------------------------------------------------------------------------------


    'Config----------------------------------------------------------------------------------------

    'Eigenschaften ----------------------------------------------------------------------------------


    '####################################################################################################
    '# Subs / Funktionen
    '####################################################################################################
    'Fügt neue Geometrieobjekte ein
    ''' <summary>
    ''' Insert new Geometry elements
    ''' </summary>
    ''' <param name="ThemeIDs">ID of target Geometry Theme</param>
    ''' <param name="ExternalIDs">List of external key ID for new Geometry</param>
    ''' <param name="VertizeARs">List of Vertize-Arrays for new Geometry</param>
    ''' <param name="GeomAreas">List optional for Areasizes or Length of new Geometry, if omitted or 0-Element value will be calculated</param>
    ''' <param name="DrawNeigbours">Optional for update neighbours, if omitted update neighbours</param>
    '''<param name="doRestoreAtts">Optional for restore Attributes for active Geometry Theme (3), if omitted restore Attributes</param>
    Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, _
                            ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, ByVal VertizeARs As TORTERIOArray, _
                            ByVal AttributeCols As TORTERIOArray, Optional ByVal GeomAreas As TORTERIOArray = Nothing, Optional ByVal DrawNeigbours As Boolean = True, Optional ByVal SetAnnPnt As Boolean = False, _
                            Optional ByVal doRestoreAtts As Boolean = False, Optional ByVal OffsetArr As TORTERIOArray = Nothing) As Integer
        Dim tGeomAdditions As Integer = 0
        Dim tTheme As cOOCTheme = Nothing

        '####################################################################################################
        'Statusanzeigentimer
        Dim tStatusTimer As New Timer()
        ' pStatusTimerTime is in seconds. For example, 2 gives an interval of 2000 ms.
        tStatusTimer.Interval = (1000 * pStatusTimerTime)
        AddHandler tStatusTimer.Tick, AddressOf TimerElapsed
        tStatusTimer.Start() ' starts the timer

        Try

            Dim I As Integer
            pStatusTimerElapsed = False

            For I = 0 To ExternalIDs.Count - 1
                ' Pumping messages here lets the timer Tick run and keeps the window responsive.
                ' Other UI event handlers can also run at this point, in the middle of the batch.
                System.Windows.Forms.Application.DoEvents()
                ' The flag is checked and cleared once per item, so at most one status message
                ' goes out each time it is raised.
                If pStatusTimerElapsed = True Then
                    pStatusTimerElapsed = False
                    MABaseApp.Eventstarter_KernelStatusMsg("Geometrie hizufügen", I, ExternalIDs.Count - 1)
                End If


                ' This runs before the theme lookup and applies to every theme type. Lines get a
                ' second pass below in any case.
                If pGeomModifyEnable = True Then VertizeARs(I) = KilldoublePoints(VertizeARs(I), False)

                Dim tAttString As String = ""
                ' Each AttributeCols entry must be a Collection of TORTERIOAttribute with non-null
                ' values. Otherwise the cast or ToString throws and the outer Catch ends the
                ' batch.
                For Each tAtt As TORTERIOAttribute In DirectCast(AttributeCols(I), Collection)
                    tAttString = tAttString & tAtt.Name & " = " & tAtt.Value.ToString & vbNewLine
                Next
                tTheme = TORTERIOArray.Theme_GetByID(pThemes, CInt(ThemeIDs(I)))
                ' A missing theme only skips this item. The batch continues.
                If tTheme Is Nothing Then
                    MessageAdd2("Theme not found.", Nothing, , False)
                    Continue For
                End If
                ' An external ID that already exists skips all cleanup and goes straight to
                ' GeomObject_Add. Only this branch passes SetAnnPnt together with an offset.
                If GetObjectByExternalID(CLng(ExternalIDs(I))) Is Nothing Then
                    'neu hinzufügen
                    If tTheme.Type = OOCThemeTypes.Polygon Then
                        ' Polygons with fewer than three vertices are skipped without a message.
                        If VertizeARs(I) IsNot Nothing AndAlso DirectCast(VertizeARs(I), TORTERIOArray).Count > 2 Then

                            Dim GeomArea As Double = 0
                            ' The order matters: curves are segmented first, then alignment points
                            ' are added, then spikes and loops are removed. The last two steps may
                            ' return Nothing, which is why each is guarded.
                            If pGeomModifyEnable = True Then
                                'Shapes zerteilen für genauere Verrechnung
                                VertizeARs(I) = GetSegmentedVertizes(VertizeARs(I), pMAxBulgeDist)
                                'absätze einfügen
                                AddAlignmentPoints(VertizeARs(I), DirectCast(VertizeARs(I), TORTERIOArray).ClonePAr, True)
                                'Kill Loopback (Krumme Geometrie)
                                If VertizeARs(I) IsNot Nothing Then VertizeARs(I) = RemoveSpikesFromPoly(VertizeARs(I), True)
                                'Kill Doppelpunkte
                                If VertizeARs(I) IsNot Nothing Then VertizeARs(I) = Loop_Remove(VertizeARs(I), False)
                            End If

                            ' If cleanup removed the whole polygon, nothing is added and labels
                            ' are not reset.
                            If VertizeARs(I) IsNot Nothing Then
                                'Liste der neu entstandenen Polygone
                                Dim tPolAR As TORTERIOArray = Nothing

                                'Selbstüberschneidung checken und abschneiden, falls gewünscht
                                If pGeomModifyEnable = True AndAlso pDoSelfCut = True Then
                                    ' A single SelfCut result is used without the zero-area and
                                    ' double-vertex filtering, which only runs when there are two
                                    ' or more pieces.
                                    tPolAR = SelfCut(DirectCast(VertizeARs(I), TORTERIOArray).ClonePAr)
                                    If tPolAR IsNot Nothing AndAlso tPolAR.Count > 1 Then
                                        tPolAR = KillZeroAreas(tPolAR)
                                        tPolAR = KillDoubleVertAreas(tPolAR, Nothing, Nothing)
                                    End If
                                End If

                                'kein Selfcut, oder keine Polygone entstanden
                                If tPolAR Is Nothing OrElse tPolAR.Count < 1 Then
                                    tPolAR = New TORTERIOArray
                                    tPolAR.Add(VertizeARs(I))
                                End If

                                ' All pieces are added under the same external ID, and each
                                ' successful add counts separately. For example, one input cut
                                ' into three pieces can return 3.
                                For Each tPolVerts As TORTERIOArray In tPolAR

                                    ' A nonzero supplied area is used for every piece that SelfCut
                                    ' produced. Only a missing entry or 0 makes CalcArea measure
                                    ' each piece itself.
                                    If (GeomAreas IsNot Nothing) AndAlso (GeomAreas(I) IsNot Nothing) Then
                                        GeomArea = CDbl(GeomAreas(I))
                                        If GeomArea = 0 Then GeomArea = CalcArea(tPolVerts)
                                    Else
                                        GeomArea = CalcArea(tPolVerts)
                                    End If

                                    ' Pieces with an area equal to or below the tolerance are
                                    ' dropped silently. GeomObject_Add returns 0 on success.
                                    If GeomArea > MABaseApp.GeomTolerance Then
                                        If tTheme.GeomObject_Add(MsgID, CLng(ExternalIDs(I)), tPolVerts, DirectCast(AttributeCols(I), Collection), pMAxBulgeDist, pGeomModifyEnable, GeomArea, DrawNeigbours, SetAnnPnt, Nothing) = 0 Then
                                            tGeomAdditions += 1
                                        End If
                                    End If
                                Next

                                ' The label reset covers the extents of the whole cleaned outline,
                                ' not of each piece, and it runs even when no piece was added.
                                Dim tBounds() As Double = GetAreaExtents(DirectCast(VertizeARs(I), TORTERIOArray))
                                Dim tPnt1 As New OOCGeom.OOCGeomBaseXYZR(tBounds(0), tBounds(1), 0.0)
                                Dim tPnt2 As New OOCGeom.OOCGeomBaseXYZR(tBounds(2), tBounds(3), 0.0)

                                ResetAnnsByArea(tTheme, tPnt1, tPnt2)
                            End If

                        End If
                    ElseIf tTheme.Type = OOCThemeTypes.Arc Then
                        ' The ring test must use the raw end points, before segmenting and
                        ' alignment change them. The vertex list must hold at least one point,
                        ' otherwise the index lookup fails and the outer Catch ends the batch.
                        Dim doChkClose As Boolean = CmpPoint(DirectCast(VertizeARs(I), TORTERIOArray)(0), DirectCast(VertizeARs(I), TORTERIOArray)(DirectCast(VertizeARs(I), TORTERIOArray).Count - 1))
                        VertizeARs(I) = KilldoublePoints(VertizeARs(I), False) 'kill doppelte Punkte
                        ' Lines are segmented whatever GeomModifyEnable is set to. Lines left with
                        ' fewer than two points are skipped silently.
                        If DirectCast(VertizeARs(I), TORTERIOArray).Count >= 2 Then 'Punkteprüfung
                            VertizeARs(I) = GetSegmentedVertizes(VertizeARs(I), pMAxBulgeDist)
                            'absätze einfügen
                            If GeomModifyEnable = True Then
                                If CType(VertizeARs(I), TORTERIOArray).Count > 2 Then
                                    AddAlignmentPoints(VertizeARs(I), CType(VertizeARs(I), TORTERIOArray).ClonePAr, False)
                                    Dim tVertAY As TORTERIOArray = VertizeARs(I)
                                    ' An open line whose alignment made its last point equal its
                                    ' first loses that last point, so it stays open. Lines that
                                    ' were closed on input keep their closing point.
                                    If doChkClose = False AndAlso CmpPoint(tVertAY(0), tVertAY(tVertAY.Count - 1)) = True Then
                                        'testen ob Linie ein Ring ist oder nicht
                                        tVertAY.RemoveAt(tVertAY.Count - 1)
                                    End If
                                    VertizeARs(I) = tVertAY
                                End If
                            End If


                            ' Lines are added with area 0, and SetAnnPnt is always False for new
                            ' lines.
                            If tTheme.GeomObject_Add(MsgID, CLng(ExternalIDs(I)), DirectCast(VertizeARs(I), TORTERIOArray), DirectCast(AttributeCols(I), Collection), pMAxBulgeDist, pGeomModifyEnable, 0, DrawNeigbours, False, Nothing) = 0 Then
                                tGeomAdditions += 1
                            End If
                        End If

                    Else 'Ignore
                        ' For other theme types nothing is cleaned. An error is reported and the
                        ' loop continues with the next item.
                        Try
                            If OffsetArr IsNot Nothing Then
                                If tTheme.GeomObject_Add(MsgID, CLng(ExternalIDs(I)), DirectCast(VertizeARs(I), TORTERIOArray), DirectCast(AttributeCols(I), Collection), pMAxBulgeDist, pGeomModifyEnable, 0, DrawNeigbours, False, OffsetArr(I)) = 0 Then
                                    tGeomAdditions += 1
                                End If
                            Else
                                If tTheme.GeomObject_Add(MsgID, CLng(ExternalIDs(I)), DirectCast(VertizeARs(I), TORTERIOArray), DirectCast(AttributeCols(I), Collection), pMAxBulgeDist, pGeomModifyEnable, 0, DrawNeigbours, False, Nothing) = 0 Then
                                    tGeomAdditions += 1
                                End If
                            End If

                        Catch ex As Exception
                            MessageAdd2("Error using OffsetArr, please verify the geometry, but to continue to work should be possible", ex)
                        End Try
                    End If

                Else
                    ' This branch has no inner Try, so an error here ends the whole batch through
                    ' the outer Catch.
                    If OffsetArr IsNot Nothing Then
                        If tTheme.GeomObject_Add(MsgID, CLng(ExternalIDs(I)), DirectCast(VertizeARs(I), TORTERIOArray), DirectCast(AttributeCols(I), Collection), pMAxBulgeDist, pGeomModifyEnable, 0, DrawNeigbours, SetAnnPnt, OffsetArr(I)) = 0 Then
                            tGeomAdditions += 1
                        End If
                    Else
                        If tTheme.GeomObject_Add(MsgID, CLng(ExternalIDs(I)), DirectCast(VertizeARs(I), TORTERIOArray), DirectCast(AttributeCols(I), Collection), pMAxBulgeDist, pGeomModifyEnable, 0, DrawNeigbours, False, Nothing) = 0 Then
                            tGeomAdditions += 1
                        End If
                    End If

                End If

                If pGeomAdd_CalcParentEnable = True Then
                    If tTheme.Type = OOCThemeTypes.Polygon Then

                    End If
                End If
            Next


            ' The attributes are restored before the backup is reset. Without a restore, the
            ' backup list is dropped.
            If doRestoreAtts Then
                RestoreAtts()
                ResetBackAtts()
            Else
                tthemeBackAr = Nothing
            End If

            ' Buffered geometries are drawn once for the whole batch, not once per item.
            MABaseApp.Eventstarter_DrawBufferedGeoms(MsgID, 1)
            Return tGeomAdditions

        Catch ex As Exception
            ' After an exception the function returns 0, even if some items were added before it.
            MessageAdd2("Error while adding Geometry to Theme: " & If(tTheme IsNot Nothing, tTheme.Name, "") & ".", Err)
        Finally
            ' The status timer ends with the call; disposing it also stops it.
            tStatusTimer.Dispose()
        End Try
    End Function

    'Fügt ein neues Geometrieobjekte ein
    ''' <summary>
    ''' Insert new Geometry elements
    ''' </summary>
    ''' <param name="ThemeID">ID of target Geometry Theme</param>
    ''' <param name="ExternalID">List of external key ID for new Geometry</param>
    ''' <param name="Vertize">List of Vertize-Arrays for new Geometry</param>
    ''' <param name="Attributes">New Geometry Attributes</param>
    ''' <param name="GeomArea">List optional for Areasizes or Length of new Geometry, if omitted or 0-Element value will be calculated</param>
    ''' <param name="DrawNeigbours">Optional for update neighbours, if omitted update neighbours</param>
    Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, _
                            ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Vertizes As TORTERIOArray, _
                            ByVal Attributes As Collection, Optional ByVal GeomArea As Double = 0, Optional ByVal DrawNeigbours As Boolean = True, Optional ByVal SetAnnPnt As Boolean = False) As Integer
        ' This single-item wrapper uses a GeomArea of 0 to mean "calculate". Since doRestoreAtts
        ' stays False, the attribute backup is dropped.
        Dim tThemeIDARr As New TORTERIOArray : tThemeIDARr.Add(ThemeID)
        Dim tExternalIDARR As New TORTERIOArray : tExternalIDARR.Add(ExternalID)
        Dim tVertizeARR As New TORTERIOArray : tVertizeARR.Add(Vertizes)
        Dim tAttributeCollARR As New TORTERIOArray : tAttributeCollARR.Add(Attributes)
        Dim tGeomAreaARR As New TORTERIOArray : tGeomAreaARR.Add(GeomArea)
        Return GeomAdd(MsgID, tThemeIDARr, tExternalIDARR, tVertizeARR, tAttributeCollARR, tGeomAreaARR, DrawNeigbours, SetAnnPnt)
    End Function

    'Füat mehrere neue Geometriobjekte ein
    ''' <summary>
    ''' Insert new Geometry elements
    ''' </summary>
    ''' <param name="ThemeID">ID of target Geometry Theme</param>
    ''' <param name="ExternalID">List of external key ID for new Geometry</param>
    ''' <param name="VertizeArs">List of Vertize-Arrays for new Geometry</param>
    Public Sub GeomAddM(ByVal MsgID As OOCKernelMessage, _
                            ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal VertizeArs As TORTERIOArray, _
                            ByVal Attributes As Collection)
        ' Every vertex list is given the same theme, the same external ID and the same attribute
        ' collection object.
        Dim tThemeIDARr As New TORTERIOArray
        Dim tExternalIDARR As New TORTERIOArray
        Dim tAttributeCollARR As New TORTERIOArray

        For I = 0 To VertizeArs.Count - 1
            tThemeIDARr.Add(ThemeID)
            tExternalIDARR.Add(ExternalID)
            tAttributeCollARR.Add(Attributes)
        Next
        GeomAdd(MsgID, tThemeIDARr, tExternalIDARR, VertizeArs, tAttributeCollARR)
    End Sub

    ''' <summary>
    ''' adds new Geomobjects to the lists, without any check. Needs to be checked before calling this one
    ''' </summary>
    ''' <param name="tGeoms"></param>
    Public Sub Fast_GeomAdd(ByRef tGeoms As TORTERIOArray, Optional ByVal doDraw As Boolean = False)
        'check which Theme is used
        If tGeoms Is Nothing OrElse tGeoms.Count <= 0 Then Exit Sub
        ' The theme is taken from the first element, so every element must belong to that theme.
        ' Nothing is checked for duplicates or validity.
        Dim tTheme As cOOCTheme = DirectCast(tGeoms(0), OOCGeom.OOCGeomBase).Theme
        For Each tGeom As OOCGeom.OOCGeomBase In tGeoms
            tTheme.GeomObjects.Add(tGeom)
        Next
        If doDraw = True Then
            EventStarter_GeomDraw(Nothing, tGeoms, 1, False)
        End If
    End Sub

    Public Sub Fast_GeomAnnAdd(ByVal tAnns As TORTERIOArray)
        If tAnns Is Nothing OrElse tAnns.Count <= 0 Then Exit Sub
        ' Only the first element has to be an OOCGeomAnnotation, because the theme is read from
        ' it.
        Dim tTheme As cOOCTheme = DirectCast(tAnns(0), OOCGeom.OOCGeomAnnotation).Theme
        For Each tAnn As OOCGeom.OOCGeomBase In tAnns
            tTheme.AnnotationObjects.Add(tAnn)
        Next
    End Sub


    'Fügt ein neues Annotationsobjekte ein
    ''' <summary>
    ''' Insert new Geometry annotation
    ''' </summary>
    ''' <param name="ThemeID">ID of target Geometry Theme</param>
    ''' <param name="ExternalID">List of external key ID for new Geometry</param>
    ''' <param name="Vertizes">Vertize-Array for new annotation position</param>
    Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, _
                                      ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Vertizes As TORTERIOArray) As Integer
        Dim anAdditions As Integer = 0

        ' Any error skips to the next statement. A failed draw call still counts the annotation,
        ' because the count is set on the line after the draw.
        On Error Resume Next

        Dim tTheme As cOOCTheme = TORTERIOArray.Theme_GetByID(pThemes, ThemeID)
        If tTheme IsNot Nothing Then
            Dim tAKO As OOCGeom.OOCGeomAnnotation = tTheme.AnnotationObject_Add(MsgID, ExternalID, Vertizes, False)
            ' An annotation without a parent object is not counted and not drawn.
            If tAKO IsNot Nothing Then
                Dim tPOB As OOCGeom.OOCGeomBase = tAKO.ParentObject
                If tPOB IsNot Nothing Then
                    EventStarter_GeomDraw(MsgID, tPOB, 1, False)

                    tPOB = Nothing : anAdditions = 1
                End If
                tAKO = Nothing
            End If
            tTheme = Nothing
        End If

        GeomAnnotationAdd = anAdditions
        On Error GoTo 0
    End Function

    Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, _
                                      ByVal ThemeIDArr As TORTERIOArray,
                                      ByVal ExternalIDArr As TORTERIOArray,
                                      ByVal VertizesArr As TORTERIOArray,
                                      Optional MarkAsNew As Boolean = False,
                                      Optional ByVal OffsetArr As TORTERIOArray = Nothing,
                                      Optional ByVal DisplayScaleFilterArr As TORTERIOArray = Nothing,
                                      Optional ByVal ScaleFactorArr As TORTERIOArray = Nothing) As Integer
        Dim anAdditions As Integer = 0
        Dim tParentObjCol As New Collection

        On Error Resume Next

        If ExternalIDArr IsNot Nothing AndAlso
            ExternalIDArr.Count > 0 Then
            Dim i As Integer
            Dim tExtID As Long
            Dim tOffsetArrLen As Integer = -1
            If OffsetArr IsNot Nothing Then
                tOffsetArrLen = OffsetArr.Count
            End If

            ' The loop runs over ThemeIDArr while the guard checks ExternalIDArr, so both arrays
            ' and VertizesArr must have the same length.
            For i = 0 To ThemeIDArr.Count - 1
                Dim tTheme As cOOCTheme = TORTERIOArray.Theme_GetByID(pThemes, CInt(ThemeIDArr(i)))
                If tTheme IsNot Nothing Then
                    If MarkAsNew Then
                        ' With MarkAsNew the supplied external IDs are ignored and fresh IDs are
                        ' used instead.
                        tExtID = GetNewObjID() 'Benutzerdefiniert
                    Else
                        tExtID = CLng(ExternalIDArr(i))
                    End If
                    Dim tAKO As OOCGeom.OOCGeomAnnotation = tTheme.AnnotationObject_Add(MsgID, tExtID, DirectCast(VertizesArr(i), TORTERIOArray), False)
                    ' If AnnotationObject_Add returned Nothing, the property sets below fail and
                    ' Resume Next skips them. The Nothing check further down then keeps the
                    ' annotation from being counted.
                    If MarkAsNew Then
                        tAKO.IsNew = MarkAsNew
                        ' tOffsetArrLen stays -1 when OffsetArr is Nothing, so no index passes
                        ' this test.
                        If tOffsetArrLen > i Then
                            Dim tOffsetVal As OOCGeom.OOCGeomBaseXYZR = OffsetArr(i)
                            tAKO.OffsetX = tOffsetVal.X
                            tAKO.OffsetY = tOffsetVal.Y
                            tAKO.OffsetZ = tOffsetVal.Z
                        End If
                        If DisplayScaleFilterArr IsNot Nothing AndAlso
                            DisplayScaleFilterArr.Count > i Then
                            tAKO.DisplayScaleFilter = DisplayScaleFilterArr(i).ToString
                        End If
                        If ScaleFactorArr IsNot Nothing AndAlso
                            ScaleFactorArr.Count > i Then
                            ' Val only reads a dot as the decimal sign, so a comma is turned into
                            ' a dot first. For example, "1,5" becomes 1.5. Text that does not
                            ' parse gives 0, and 0 or a negative value falls back to 1.
                            Dim tScaleFactor As Double = Val(ScaleFactorArr(i).ToString.Replace(",", "."))
                            If tScaleFactor > 0 Then
                                tAKO.ScaleFactor = tScaleFactor
                            Else
                                tAKO.ScaleFactor = 1
                            End If
                        Else
                            tAKO.ScaleFactor = 1
                        End If
                    End If

                    If tAKO IsNot Nothing Then
                        anAdditions += 1
                        Dim tPOB As OOCGeom.OOCGeomBase = tAKO.ParentObject
                        If tPOB IsNot Nothing Then
                            ' Parents are keyed so each parent is redrawn once, even when several
                            ' annotations belong to it.
                            If tParentObjCol.Contains(tPOB.Key) = False Then
                                tParentObjCol.Add(tPOB, tPOB.Key)
                            End If
                        End If
                        tAKO = Nothing
                    End If
                    tTheme = Nothing
                End If
            Next


            'Multi
            If tParentObjCol.Count > 0 Then
                Dim tCol As New TORTERIOArray
                For Each tPOB As OOCGeom.OOCGeomBase In tParentObjCol
                    tCol.Add(tPOB)
                Next
                If tCol.Count > 0 Then
                    ' All collected parents are drawn in one call.
                    EventStarter_GeomDraw(MsgID, tCol, 1, False)
                End If
                tCol.Clear()
                tCol = Nothing
            End If
            tParentObjCol.Clear()
            tParentObjCol = Nothing
        End If

        GeomAnnotationAdd = anAdditions
        On Error GoTo 0
    End Function

    'Ändert ein Geometrieobjekte ab
    ''' <summary>
    ''' Modifiy Geometry elements
    ''' </summary>
    ''' <param name="ThemeID">ID of target Geometry Theme</param>
    ''' <param name="ExternalID">List of external key ID for new Geometry</param>
    ''' <param name="Vertizes">Array of new Vertize for changed geometry</param>
    ''' <param name="Attributes">Attribute Collection of changed geometry element</param>
    ''' <param name="doCutting">Set to true to do geometry cutting (experimental) Will be disabled by default in the config.xml via the Kernel.UseCutEnable = True Now working</param>
    Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, _
                                 ByVal ExternalID As Long, ByVal Vertizes As TORTERIOArray, ByVal Attributes As Collection, Optional ByVal doCutting As Boolean = False) As Integer
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim tVertizes As New TORTERIOArray
        tVertizes.Insert(0, Vertizes)
        Dim tAttribute As New TORTERIOArray
        tAttribute.Insert(0, Attributes)
        Dim tGeoms As New TORTERIOArray

        If tTheme IsNot Nothing Then
            tGeoms.Add(TORTERIOArray.Geom_GetByExternalID(tTheme.GeomObjects, ExternalID))
            ' A single edit does not update its neighbours.
            Call GeomModified_Internal(tTheme, tGeoms, MsgID, tAttribute, tVertizes, False, doCutting)
        Else
            MessageAdd2("Theme not found!")
        End If

    End Function

    ''' <summary>
    ''' Modifiy Geometry elements
    ''' </summary>
    ''' <param name="ThemeIDs">ID of target Geometry Theme</param>
    ''' <param name="ExternalIDs">List of external key ID for new Geometry</param>
    ''' <param name="VertizArs">Array of new Vertize for changed geometry</param>
    ''' <param name="AttributeCols">Attribute Collection of changed geometry element</param>
    ''' <param name="doCutting">Set to true to do geometry cutting (experimental) Will be disabled by default in the config.xml via the Kernel.UseCutEnable = True Now working</param>
    Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, _
                                 ByVal ExternalIDs As TORTERIOArray, ByVal VertizArs As TORTERIOArray, ByVal AttributeCols As TORTERIOArray, Optional ByVal doCutting As Boolean = False) As Integer
        Try

            If ThemeIDs Is Nothing Then Exit Function
            ' Each pass handles one theme: it takes the theme of entry 0, moves every entry with
            ' that theme out of the caller's arrays and repeats until ThemeIDs is empty. All four
            ' caller arrays are emptied, and a failure leaves them partly emptied.
            While ThemeIDs.Count > 0
                Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(CInt(ThemeIDs(0)))
                Dim tGeoms As New TORTERIOArray
                Dim tVar As New TORTERIOArray
                Dim tAtts As New TORTERIOArray

                ' Going backwards keeps RemoveAt from shifting entries not yet visited, and index
                ' 0, the value every entry is compared with, is removed last.
                For I = ThemeIDs.Count - 1 To 0 Step -1
                    If CInt(ThemeIDs(I)) = CInt(ThemeIDs(0)) Then
                        'Find Geom
                        If TORTERIOArray.Geom_GetByExternalID(tGeoms, CLng(ExternalIDs(I))) Is Nothing Then
                            ' A missing object takes no outline and attributes, so the three
                            ' lists stay parallel; Nothing entries are kept in place.
                            If tGeoms.Add(TORTERIOArray.Geom_GetByExternalID(tTheme.GeomObjects, CLng(ExternalIDs(I)))) >= 0 Then
                                ' Without VertizArs, tVar stays empty and becomes Nothing below, so
                                ' only attributes change.
                                If VertizArs IsNot Nothing Then tVar.Insert(tVar.Count, VertizArs(I))
                                tAtts.Insert(tAtts.Count, AttributeCols(I))
                            End If
                            'delete the entry
                            ThemeIDs.RemoveAt(I)
                            ExternalIDs.RemoveAt(I)
                            If VertizArs IsNot Nothing Then VertizArs.RemoveAt(I)
                            AttributeCols.RemoveAt(I)
                        End If
                    End If
                Next
                If tVar.Count = 0 Then
                    tVar = Nothing
                End If


                If tTheme IsNot Nothing AndAlso tGeoms.Count > 0 Then
                    ' Batch edits always update their neighbours.
                    Call GeomModified_Internal(tTheme, tGeoms, MsgID, tAtts, tVar, True, doCutting)
                End If

                tGeoms.Dispose()
                tGeoms = Nothing
                If tVar IsNot Nothing Then
                    tVar.Dispose()
                    tVar = Nothing
                End If
                tAtts.Dispose()
                tAtts = Nothing
            End While

        Catch ex As Exception
            MessageAdd2("Error editing Geometry!")
        End Try
    End Function

    ''' <summary>
    ''' Modifiy the Attributes of one Geom elsement
    ''' </summary>
    ''' <param name="ThemeID">target Geometry Theme</param>
    ''' <param name="ExternalIDs">List of external key ID for new Geometry</param>
    ''' <param name="Attributes">Attribute Collection of changed geometry element</param>
    ''' <param name="UpdateNeighbours">Optional true to update neighbours to see changes</param>
    Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, _
                                            ByVal ExternalIDs As TORTERIOArray, ByVal Attributes As TORTERIOArray, Optional ByVal UpdateNeighbours As Boolean = False) As Integer
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim tAttributes As New TORTERIOArray
        Dim tGeoms As New TORTERIOArray

        If tTheme IsNot Nothing Then
            ' Each external ID must convert to Long. Attributes must run parallel to ExternalIDs;
            ' the entry of a missing object is left out with it.
            For i As Integer = 0 To ExternalIDs.Count - 1
                If tGeoms.Add(TORTERIOArray.Geom_GetByExternalID(tTheme.GeomObjects, CLng(ExternalIDs(i)))) >= 0 Then tAttributes.Insert(tAttributes.Count, Attributes(i))
            Next

            Call GeomModified_Internal(tTheme, tGeoms, MsgID, tAttributes, Nothing, UpdateNeighbours, False)
        Else
            MessageAdd2("Theme not found!")
        End If

    End Function

    ''' <summary>
    ''' Modifiy the Attributes of one Geom elsement
    ''' </summary>
    ''' <param name="ThemeID">target Geometry Theme</param>
    ''' <param name="ExternalID">List of external key ID for new Geometry</param>
    ''' <param name="Attributes">Attribute Collection of changed geometry element</param>
    ''' <param name="UpdateNeighbours">Optional true to update neighbours to see changes</param>
    Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer,
                                            ByVal ExternalID As Long, ByVal Attributes As Collection, Optional ByVal UpdateNeighbours As Boolean = False) As Integer
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim tAttribute As New TORTERIOArray
        tAttribute.Insert(0, Attributes)
        Dim tGeoms As New TORTERIOArray

        If tTheme IsNot Nothing Then
            tGeoms.Add(TORTERIOArray.Geom_GetByExternalID(tTheme.GeomObjects, ExternalID))
            Call GeomModified_Internal(tTheme, tGeoms, MsgID, tAttribute, Nothing, UpdateNeighbours, False)
        Else
            MessageAdd2("Theme not found!")
        End If

    End Function

    ''' <summary>
    ''' Modifiy the Attributes of an Array of geom elsements
    ''' </summary>
    ''' <param name="ThemeID">target Geometry Theme</param>
    ''' <param name="ExternalIDs">List of external key ID for new Geometry</param>
    ''' <param name="Attributes">Attribute Collection of changed geometry element</param>
    ''' <param name="UpdateNeighbours">Optional true to update neighbours to see changes</param>
    Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, _
                                            ByVal ExternalIDs As TORTERIOArray, ByVal Attributes As Collection, Optional ByVal UpdateNeighbours As Boolean = False) As Integer
        Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim tAttributes As New TORTERIOArray
        Dim tGeoms As New TORTERIOArray

        If tTheme IsNot Nothing Then
            For Each tExtID As Long In ExternalIDs
                tGeoms.Add(TORTERIOArray.Geom_GetByExternalID(tTheme.GeomObjects, tExtID))
                ' Every geometry receives the same Collection object.
                tAttributes.Insert(tAttributes.Count, Attributes)
            Next

            Call GeomModified_Internal(tTheme, tGeoms, MsgID, tAttributes, Nothing, UpdateNeighbours, False)
        Else
            MessageAdd2("Theme not found!")
        End If

    End Function

End Class
End Namespace
