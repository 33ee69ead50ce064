' Finds polygons and ring loops below an area limit, clips theme contents against boundary
' polygons, splits polygon themes by inserting new outlines, and compares two polygon themes piece
' by piece. Splitting and polygon clipping first call BackupVertsAtts, which keeps detached copies
' of a theme's polygons and attributes in tthemeBackAr under the theme key. RestoreAtts later
' reads those copies to give buffered pieces the attributes of their smallest enclosing original,
' and ResetBackAtts drops them all. Clipping gathers the objects to drop into one array per pass
' and hands it to EventStarter_GeomDelete, then redraws the buffer. GetSmallAreas, both clip
' methods and CompareThemes report exceptions through MessageAdd2 instead of rethrowing.
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace OOCKernel
Partial Public Class Application
    Implements IDisposable

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Returns cloned vertex arrays whose area is below minsize, each tagged with the theme ID in
    ''' TempDbl; returns Nothing after reporting an error.
    ''' </summary>
    Public Function GetSmallAreas(ByVal tTheme As cOOCTheme, ByVal minsize As Double) As TORTERIOArray

        Try

            Dim tSmallAreas As New TORTERIOArray


            ' First pass tests each polygon's stored Area as a whole, so a polygon of area 3 with
            ' minsize 5 is reported once here.
            For Each tPoly As OOCGeomPoly In tTheme.GeomObjects
                If tPoly.Area < minsize Then
                    Dim tSmallArea As TORTERIOArray = tPoly.Vertizes.ClonePAr
                    tSmallArea.TempDbl = tTheme.ID
                    tSmallAreas.Add(tSmallArea)
                End If
            Next

            ' Second pass splits every polygon into its loops and measures each loop separately;
            ' such entries carry TempStr "V". A small single-loop polygon can therefore appear in
            ' both passes.
            For Each tPoly As OOCGeomPoly In tTheme.GeomObjects
                Dim tLoops As TORTERIOArray = M_Math.GetLoopsFromPoly(tPoly.Vertizes)
                For Each tLoop As TORTERIOArray In tLoops
                    If M_Math.CalcArea(tLoop) < minsize Then
                        Dim tSmallArea As TORTERIOArray = tLoop.ClonePAr
                        tSmallArea.TempDbl = tTheme.ID
                        tSmallArea.TempStr = "V"
                        tSmallAreas.Add(tSmallArea)
                    End If

                Next
            Next

            GetSmallAreas = tSmallAreas
        Catch ex As Exception
            GetSmallAreas = Nothing
            MessageAdd2("Fehler beim Suchen der kleinst Flächen.", ex)
        End Try

    End Function
    ''' <summary>
    ''' Each ClipErase flag selects one theme type (polygon, arc or node), and only themes of a
    ''' selected type are clipped.
    ''' </summary>
    Public Sub ClipObjectsAll(ByRef ClipBoundaries As TORTERIOArray, ByRef ClipEraseOutside As Boolean, ByRef ClipErasePolygons As Boolean, ByRef ClipEraseLines As Boolean, ByRef ClipErasePoints As Boolean)


        Try
            For Each tTheme As cOOCTheme In Themes
                ' A theme whose type has no flag set, or any other type, is left untouched.
                If (tTheme.Type = OOCThemeTypes.Polygon AndAlso ClipErasePolygons = True) OrElse (tTheme.Type = OOCThemeTypes.Arc AndAlso ClipEraseLines = True) OrElse (tTheme.Type = OOCThemeTypes.Node AndAlso ClipErasePoints = True) Then
                    ClipObjectsByTheme(tTheme.ID, ClipBoundaries, ClipEraseOutside)
                End If
            Next

        Catch ex As Exception
            MessageAdd2("Es is ein Fehler beim zuschneden der Themen aufgetreten", ex)
        End Try
    End Sub
    ''' <summary>
    ''' For nodes and for polygon themes, an object counts as inside if it lies in at least one
    ''' boundary. With ClipEraseOutside False the inside objects are collected for deletion; with
    ''' True the outside ones are, so the inside part is kept.
    ''' </summary>
    Public Sub ClipObjectsByTheme(ByRef ThemeID As Integer, ByRef ClipBoundaries As TORTERIOArray, ByRef ClipEraseOutside As Boolean)
        Try

            Dim tTheme As cOOCTheme = TORTERIOArray.Theme_GetByID(Themes, ThemeID)
            ' One message object is shared by every add, delete and the final redraw of this call
            ' so they belong to the same operation.
            Dim tMsgID As OOCKernelMessage = New OOCKernelMessage

            If tTheme.GeomObjects.Count > 0 Then
                Select Case tTheme.Type
                    Case OOCThemeTypes.Node
                        Dim tarr As TORTERIOArray = New TORTERIOArray
                        For Each tgeomNd As OOCGeomNode In tTheme.GeomObjects
                            Dim tInside As Boolean = False
                            For Each tBoundary As TORTERIOArray In ClipBoundaries
                                ' Only the node's first vertex is tested, and only a result of 1
                                ' from PointInArea counts as inside.
                                If M_Math.PointInArea(tgeomNd.Vertizes(0), tBoundary) = 1 Then
                                    tInside = True
                                    Exit For
                                End If
                            Next
                            If tInside = True AndAlso ClipEraseOutside = False Then
                                tarr.Add(tgeomNd)
                            ElseIf tInside = False AndAlso ClipEraseOutside = True Then
                                tarr.Add(tgeomNd)
                            End If
                        Next
                        EventStarter_GeomDelete(tMsgID, tarr)
                    Case OOCThemeTypes.Arc
                        For Each tBoundary As TORTERIOArray In ClipBoundaries
                            For Each tGeomArc As OOCGeomArc In tTheme.GeomObjects
                            Next
                        Next

                    Case OOCThemeTypes.Polygon
                        ' Polygon clipping needs StandardValCol because every boundary is inserted
                        ' as a new polygon carrying those default attributes.
                        If tTheme.StandardValCol IsNot Nothing AndAlso tTheme.GeomObjects.Count > 0 Then
                            Dim tIDar, tThIDar, tStAr As TORTERIOArray
                            tIDar = New TORTERIOArray
                            tThIDar = New TORTERIOArray
                            tStAr = New TORTERIOArray
                            ' Builds parallel arrays, one entry per boundary: a fresh object ID,
                            ' this theme's ID and the standard attributes, matching ClipBoundaries
                            ' index by index for GeomAdd.
                            For Each tBoundary As TORTERIOArray In ClipBoundaries
                                tIDar.Add(GetNewObjID)
                                tThIDar.Add(ThemeID)
                                tStAr.Add(tTheme.StandardValCol)
                            Next

                            ' The backup must be taken before GeomAdd changes the theme, so
                            ' RestoreAtts can still find the original attributes of the pieces.
                            BackupVertsAtts(tTheme)
                            GeomAdd(tMsgID, tThIDar, tIDar, ClipBoundaries, tStAr, Nothing, False, False, True, Nothing)

                            Dim tDelGeoms As TORTERIOArray = New TORTERIOArray
                            'Themsenhaltigkeit des Themas auswerten
                            For Each tgeomAnot As OOCGeomAnnotation In tTheme.AnnotationObjects
                                Dim tInside As Boolean = False
                                For Each tBoundary As TORTERIOArray In ClipBoundaries
                                    If M_Math.PointInArea(tgeomAnot.Vertizes(0), tBoundary) = 1 Then
                                        tInside = True
                                        Exit For
                                    End If
                                Next
                                If tInside = True AndAlso ClipEraseOutside = False Then
                                    tDelGeoms.Add(tgeomAnot)
                                ElseIf tInside = False AndAlso ClipEraseOutside = True Then
                                    tDelGeoms.Add(tgeomAnot)
                                End If
                            Next
                            EventStarter_GeomDelete(tMsgID, tDelGeoms)


                            tDelGeoms = New TORTERIOArray
                            'Themsenhaltigkeit des Themas auswerten
                            For Each tGeomPoly As OOCGeomPoly In tTheme.GeomObjects
                                Dim tInside As Boolean = False
                                For Each tBoundary As TORTERIOArray In ClipBoundaries
                                    If M_Math.IsInOnArea(tBoundary, tGeomPoly.Vertizes, tGeomPoly.Extents) Then
                                        tInside = True
                                        Exit For
                                    End If
                                Next
                                If tInside = True AndAlso ClipEraseOutside = False Then
                                    tDelGeoms.Add(tGeomPoly)
                                ElseIf tInside = False AndAlso ClipEraseOutside = True Then
                                    tDelGeoms.Add(tGeomPoly)
                                End If
                            Next
                            EventStarter_GeomDelete(tMsgID, tDelGeoms)

                        Else
                            MessageAdd2("Thema hat keine Standardattributes.(Thema: " & tTheme.Name & " ID: " & tTheme.ID & ")")
                        End If

                End Select
            End If


            ' Redraw runs even when the theme had no objects or no standard attributes.
            Eventstarter_DrawBufferedGeoms(tMsgID, 1)

        Catch ex As Exception
            MessageAdd2("Es ist ein Fehler beim zuschneiden des Themas aufgetreten.", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Inserts each outline in tGeoms as a new polygon of the theme, optionally changing attributes
    ''' of existing polygons the outlines touch. Non-polygon themes are ignored, and exceptions
    ''' propagate to the caller.
    ''' </summary>
    Public Sub SplitPolys(MsgID As OOCKernelMessage, ByVal ThemeID As Integer, tGeoms As TORTERIOArray, Optional Atts2Change As Collection = Nothing, Optional OverwriteAtts As Boolean = False)

        Dim tTheme As cOOCTheme = TORTERIOArray.Theme_GetByID(Themes, ThemeID)

        If tTheme.Type = OOCThemeTypes.Polygon Then

            BackupVertsAtts(tTheme)

            Dim tIDar, tThIDar, tStAr As TORTERIOArray
            tIDar = New TORTERIOArray
            tThIDar = New TORTERIOArray
            tStAr = New TORTERIOArray
            For Each tGeomPoly As TORTERIOArray In tGeoms
                tThIDar.Add(ThemeID)
                ' New objects get temporary negative IDs counted from -1; three outlines receive
                ' -1, -2 and -3.
                tIDar.Add(-(tIDar.Count + 1))
                tStAr.Add(tTheme.StandardValCol)
            Next
            If Atts2Change IsNot Nothing Then


                For Each tGeomPoly As TORTERIOArray In tGeoms
                    ' For each outline, existing polygons selected by GetObjsByPolygon get
                    ' matching attributes from Atts2Change before the insert.
                    Dim POlys As TORTERIOArray = tTheme.GeomObjects.GetObjsByPolygon(tGeomPoly)
                    If POlys IsNot Nothing AndAlso POlys.Count > 0 Then

                        For Each PO As OOCGeomPoly In POlys


                            For Each tAtt As TORTERIOAttribute In Atts2Change
                                If PO.Attributes.Contains(tAtt.Key) Then
                                    Dim tOA As TORTERIOAttribute
                                    tOA = CType(PO.Attributes(tAtt.Key), TORTERIOAttribute)
                                    ' A present attribute is replaced only when OverwriteAtts is
                                    ' set or its current value is "0" or empty; attributes missing
                                    ' from the polygon are never added.
                                    If (OverwriteAtts = True OrElse CStr(tOA.Value) = "0") OrElse CStr(tOA.Value) = String.Empty Then
                                        'Only if overwriting or value empty or 0
                                        tOA.Value = tAtt.Value
                                    End If
                                End If

                            Next
                        Next
                    End If
                Next
            End If
            GeomAdd(MsgID, tThIDar, tIDar, tGeoms, tStAr, Nothing, False, False, True, Nothing)


        End If


    End Sub
    ''' <summary>
    ''' Stores copies of every polygon of a polygon theme, with new attribute objects and cloned
    ''' vertices, so later edits to the live objects leave the backup unchanged.
    ''' </summary>
    Private Sub BackupVertsAtts(ttheme As cOOCTheme)
        If ttheme.Type = OOCThemeTypes.Polygon Then
            ' The backup collection is created on first use and reused for all themes.
            If tthemeBackAr Is Nothing Then
                tthemeBackAr = New Collection
            End If

            Dim bakgps As TORTERIOArray = New TORTERIOArray

            For Each tpl As OOCGeomPoly In ttheme.GeomObjects

                Dim tatColl As Collection = New Collection
                For Each tATt As TORTERIOAttribute In tpl.Attributes

                    Dim tAtt1 As TORTERIOAttribute = New TORTERIOAttribute(tATt.Name, tATt.Value)
                    ' The first attribute with a given key is stored under that key; later
                    ' duplicates are kept without a key, so lookups by key find the first one.
                    If tatColl.Contains(tAtt1.Key) = False Then
                        tatColl.Add(item:=tAtt1, key:=tAtt1.Key)
                    Else
                        tatColl.Add(item:=tAtt1)
                    End If
                Next

                bakgps.Add(New OOCGeomPoly(Nothing, tpl.ExternalID, tpl.Vertizes.ClonePAr, tatColl, 0))

            Next
            ' Any earlier backup of the same theme is replaced, so only the latest state of each
            ' theme is kept.
            If tthemeBackAr.Contains(ttheme.Key) Then
                tthemeBackAr.Remove(ttheme.Key)
            End If
            tthemeBackAr.Add(item:=bakgps, key:=ttheme.Key)

        End If
    End Sub
    ''' <summary>
    ''' Gives every buffered polygon of a GIS-controlled polygon theme the attributes of the
    ''' smallest backed-up polygon that contains it, or the theme's standard attributes if none
    ''' does.
    ''' </summary>
    Private Sub RestoreAtts()

        If tBufferedDrawObjects Is Nothing = False AndAlso tBufferedDrawObjects.Count > 0 Then

            For Each tPO As OOCGeomBase In tBufferedDrawObjects
                If tPO.Theme.Type = OOCThemeTypes.Polygon AndAlso tPO.Theme.IsGisControlled = True Then
                    Dim tPolyPO As OOCGeomPoly = tPO
                    Dim tAr As TORTERIOArray = Nothing
                    If tthemeBackAr.Contains(tPolyPO.Theme.Key) Then
                        tAr = tthemeBackAr.Item(tPolyPO.Theme.Key)
                    End If

                    Dim tObjectFound As Boolean = False
                    Dim barea As Double = Double.MaxValue
                    ' Narrows the backup polygons to those selected by FilterCutPolys for the
                    ' piece's extents before the slower containment tests.
                    Dim tFil As TORTERIOArray = M_Math.FilterCutPolys(M_Math.GetAreaExtents(tPolyPO.Vertizes), tAr)
                    ' Standard attributes are set first, so a piece with no enclosing backup keeps
                    ' the defaults.
                    tPolyPO.Attributes = tPolyPO.Theme.StandardValCol
                    If tFil Is Nothing = False AndAlso tFil.Count > 0 Then
                        For Each thspol As OOCGeomPoly In tFil
                            Dim tThisArea As Double = M_Math.CalcArea(thspol.Vertizes)
                            ' Among enclosing backups the smallest area wins: with candidates of
                            ' area 500 and 200, the piece takes the attributes of the 200 one.
                            If M_Math.IsInOnArea(thspol.Vertizes, tPolyPO.Vertizes) Then
                                If tThisArea < barea Then
                                    ' A point inside the piece must also fall in the candidate; if
                                    ' GetPointInPoly finds none, containment alone decides.
                                    Dim tOOCGeomBaseXYZR As OOCGeomBaseXYZR = M_Math.GetPointInPoly(tPolyPO.Vertizes, 0)
                                    If tOOCGeomBaseXYZR Is Nothing OrElse M_Math.PointInArea(tOOCGeomBaseXYZR, thspol.Vertizes) = 1 Then
                                        tPolyPO.Attributes = thspol.Attributes
                                        barea = tThisArea
                                        tObjectFound = True
                                    End If
                                End If

                            End If

                        Next
                    End If

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Discards the backups of all themes at once.
    ''' </summary>
    Private Sub ResetBackAtts()
        tthemeBackAr = Nothing
    End Sub

    Public Sub SplitArcs(MsgID As OOCKernelMessage, ByVal ThemeID As Integer, tGeoms As TORTERIOArray)

    End Sub

#Region "GeomObjectActions"

#Region "Points"
    ''' <summary>
    ''' Removes the annotations of the theme whose first vertex matches Pnt according to CmpPoint;
    ''' the tree query only narrows the candidates to those near the point.
    ''' </summary>
    Public Function GeomAnnotationRemoved(MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal Pnt As OOCGeomBaseXYZR) As Integer
        Dim tTheme As cOOCTheme

        tTheme = pThemes.Theme_GetByID(ThemeID)
        ' Errors in the lookup or removal are suppressed until On Error GoTo 0.
        On Error Resume Next
        If tTheme IsNot Nothing AndAlso tTheme.AnnotationObjects IsNot Nothing Then

            Dim tGeomar As TORTERIOArray = tTheme.AnnotationObjects.TreeGetElementsByPoint(Pnt)
            If tGeomar IsNot Nothing Then
                For Each tGeomBase As OOCGeomAnnotation In tGeomar
                    If M_Math.CmpPoint(tGeomBase.Vertizes(0), Pnt) = True Then
                        tTheme.AnnotationObjects.Remove(tGeomBase)
                    End If
                Next
            End If

        End If
        On Error GoTo 0

    End Function
#End Region



#End Region
    ''' <summary>
    ''' Overlays two polygon themes in a temporary theme and returns a two-element array: the
    ''' outlines of pieces that pass the attribute test in both themes, and the polygons from
    ''' GenerateVirtualChilds without the largest one. Returns Nothing if either theme is not a
    ''' polygon theme or an error occurs.
    ''' </summary>
    Public Function CompareThemes(ByVal ThemeID1 As Integer, ByVal ThemeID2 As Integer, ByVal CheckIslandsAlso As Boolean) As TORTERIOArray
        ' After an error drawing goes back to this setting.
        Dim tOldDrawEnable As Boolean = GeomDrawEnable

        Try
            Dim T1 As cOOCTheme = Themes.Theme_GetByID(ThemeID1)
            Dim T2 As cOOCTheme = Themes.Theme_GetByID(ThemeID2)
            If T1.Type = OOCThemeTypes.Polygon AndAlso T2.Type = OOCThemeTypes.Polygon Then
                ' The temporary theme uses the first theme's extents as minX, minY, maxX, maxY.
                Dim tArea(3) As Double
                tArea(0) = CType(T1.Extents(0), OOCGeomBaseXYZR).X
                tArea(1) = CType(T1.Extents(0), OOCGeomBaseXYZR).Y
                tArea(2) = CType(T1.Extents(1), OOCGeomBaseXYZR).X
                tArea(3) = CType(T1.Extents(1), OOCGeomBaseXYZR).Y
                Dim tErgTheme As New cOOCTheme(-45, "TEMP", String.Empty, String.Empty, OOCThemeTypes.Polygon, tArea, Nothing, -1, Nothing, True)
                Dim tMsgID As New OOCKernelMessage
                ' Drawing is switched off while every polygon of both themes is added to the
                ' temporary theme; the second theme's polygons differ only in passing True as the
                ' sixth argument.
                GeomDrawEnable = False

                For Each tPoly As OOCGeomPoly In T1.GeomObjects
                    tErgTheme.GeomObject_Add(tMsgID, tPoly.ExternalID, tPoly.Vertizes, tPoly.Attributes, MaxBulgeDist, False, tPoly.Area, False, False, Nothing)
                Next


                For Each tPoly As OOCGeomPoly In T2.GeomObjects
                    tErgTheme.GeomObject_Add(tMsgID, tPoly.ExternalID, tPoly.Vertizes, tPoly.Attributes, MaxBulgeDist, True, tPoly.Area, False, False, Nothing)
                Next
                GeomDrawEnable = True

                Dim tPieces As New TORTERIOArray
                For Each TgeoT2 As OOCGeomPoly In tErgTheme.GeomObjects
                    ' For each piece of the overlay, the smallest polygon of the first theme that
                    ' contains it is its source.
                    Dim tNearPolys As TORTERIOArray = T1.GeomObjects.TreeGetElementsByArea(TgeoT2.Extents(0), TgeoT2.Extents(1))

                    Dim b1, b2 As Boolean
                    Dim tEnclosingPoly As OOCGeomPoly = Nothing
                    For Each thteoT1 As OOCGeomPoly In tNearPolys
                        If M_Math.IsInOnArea(thteoT1.Vertizes, TgeoT2.Vertizes) Then
                            If tEnclosingPoly Is Nothing OrElse tEnclosingPoly.Area > thteoT1.Area Then
                                tEnclosingPoly = thteoT1
                            End If
                        End If
                    Next
                    If Not CheckIslandsAlso Then

                        If tEnclosingPoly IsNot Nothing Then
                            ' b1 is true when the source's attributes differ from the first
                            ' theme's standard values; without a source it is false, and
                            ' CheckIslandsAlso forces it true.
                            b1 = Not M_Math.MatchAttributes(T1.StandardValCol, tEnclosingPoly.Attributes)
                        Else
                            b1 = False
                        End If

                    Else
                        b1 = True
                    End If

                    If b1 Then
                        b1 = True
                    End If

                    ' The second theme is searched only when b1 holds, since a piece is kept only
                    ' if both tests pass.
                    If b1 Then
                        tEnclosingPoly = Nothing
                        tNearPolys = T2.GeomObjects.TreeGetElementsByArea(TgeoT2.Extents(0), TgeoT2.Extents(1))
                        For Each thteoT2 As OOCGeomPoly In tNearPolys
                            If M_Math.IsInOnArea(thteoT2.Vertizes, TgeoT2.Vertizes) Then
                                If tEnclosingPoly Is Nothing OrElse tEnclosingPoly.Area > thteoT2.Area Then
                                    tEnclosingPoly = thteoT2
                                End If
                            End If
                        Next
                    End If
                    If Not CheckIslandsAlso Then
                        If tEnclosingPoly IsNot Nothing Then
                            ' Same test against the second theme's standard values, using the
                            ' smallest enclosing polygon of the second theme.
                            b2 = Not M_Math.MatchAttributes(T2.StandardValCol, tEnclosingPoly.Attributes)
                        Else
                            b2 = False
                        End If
                    Else
                        b2 = True
                    End If
                    If b2 Then
                        b2 = True
                    End If
                    If b1 AndAlso b2 Then
                        tPieces.Add(TgeoT2.Vertizes)
                    End If

                Next


                ' Removes the polygon with the largest area from the generated set: areas 10, 250
                ' and 40 drop the entry at index 1. If all areas are zero nothing is removed.
                Dim tbAr As TORTERIOArray = M_Math.GenerateVirtualChilds(tErgTheme)

                Dim ThisMaxArea As Double = 0
                Dim tbArPos As Integer = -1
                If tbAr IsNot Nothing AndAlso tbAr.Count > 0 Then
                    For i As Integer = 0 To tbAr.Count - 1
                        Dim thsarea As Double = M_Math.CalcArea(tbAr(i))
                        If thsarea > ThisMaxArea Then
                            ThisMaxArea = thsarea
                            tbArPos = i
                        End If
                    Next
                    If tbArPos <> -1 Then
                        tbAr.RemoveAt(tbArPos)
                    End If
                End If


                Dim ret As TORTERIOArray = New TORTERIOArray

                ret.Add(tPieces)
                ret.Add(tbAr)
                If tbAr IsNot Nothing AndAlso tbAr.Count > 0 Then
                    ' The remaining polygons are also sent to the debug draw with the value 4.
                    Eventstarter_DebugDrawPolyAr(tbAr, 4)
                End If
                Return ret
            End If

            Return Nothing
        Catch ex As Exception
            ' After an error the drawing flag is set back to its value from before the call.
            GeomDrawEnable = tOldDrawEnable
            MessageAdd2("Fehler beim Vergleichen der Themen.", ex)
        End Try

    End Function

End Class
End Namespace
