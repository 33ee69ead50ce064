' Answers geometry queries over the application's themes: anchor points for objects lacking
' annotations, offset arcs and polygons, arcs inside a polygon, polygons cut along a real or
' tilted center line, dissolved polygon outlines with their island children, arc division
' positions, and lookups of annotations and objects by external id. Most methods resolve a theme
' from pThemes or Themes, fetch a geometry with Geom_GetByExternalID and pass its Vertizes to
' M_Math. Errors are mostly absorbed by On Error handlers or Try/Catch and become a Nothing
' return. Outline results carry ";"-separated id lists in TempStr, which later steps search and
' edit.
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Imports System.Math

Namespace OOCKernel
    Partial Public Class Application
        Implements IDisposable

#Region "Modulexports"

        ''' <summary>
        ''' Returns one annotation anchor point for each polygon or arc that GetObjsWithoutAnn finds
        ''' in the window LowerLeft–UpperRight. Index 0 of each corner array is x and index 1 is y.
        ''' Node themes give Nothing, and so does a Nothing result from GetObjsWithoutAnn. Any other
        ''' non-node theme type leaves the empty array created below. Objects for which no anchor
        ''' point can be computed are skipped.
        ''' </summary>
        Public Function getMissingAnnotationsCoords(ThemeID As Integer, LowerLeft() As Double, UpperRight() As Double, Optional ExcludeAttributeColAr As TORTERIOArray = Nothing) As TORTERIOArray
            Dim theme As cOOCTheme
            theme = TORTERIOArray.Theme_GetByID(Themes, ThemeID)
            getMissingAnnotationsCoords = New TORTERIOArray
            If theme.Type <> OOCThemeTypes.Node Then
                ' Extents are packed as minX, minY, maxX, maxY. For example, LowerLeft (10,20) and
                ' UpperRight (30,40) give {10,20,30,40}.
                Dim newEx(3) As Double
                newEx(0) = LowerLeft(0)
                newEx(1) = LowerLeft(1)
                newEx(2) = UpperRight(0)
                newEx(3) = UpperRight(1)
                Dim seltheme As cOOCTheme
                ' A temporary theme of the same type, with id -4711 and the window extents, serves
                ' as the selection area for GetObjsWithoutAnn.
                seltheme = New cOOCTheme(-4711, "Kernel_Test", "", "", theme.Type, newEx, Nothing, -1, Nothing, True)
                Dim tArr As TORTERIOArray
                ' The corners become points with z = 0. The same window therefore reaches
                ' GetObjsWithoutAnn both as points and as the extents of seltheme.
                tArr = M_Math.GetObjsWithoutAnn(theme, New OOCGeomBaseXYZR(LowerLeft(0), LowerLeft(1), 0), New OOCGeomBaseXYZR(UpperRight(0), UpperRight(1), 0), seltheme, ExcludeAttributeColAr)
                If Not tArr Is Nothing Then
                    Select Case theme.Type
                        Case OOCThemeTypes.Polygon
                            getMissingAnnotationsCoords = New TORTERIOArray
                            For Each p As OOCGeomPoly In tArr
                                ' The anchor is computed from the outline vertices together with
                                ' the polygon's ChildObjects. The arc case below passes only the
                                ' vertices.
                                Dim ap As OOCGeomBaseXYZR = M_Math.GetPolyAnnpoint(p.Vertizes, p.ChildObjects)
                                If Not ap Is Nothing Then 'So weit wir können werden wir auf die Vertizes versetzt (sofern es Vertizes gibt)
                                    getMissingAnnotationsCoords.Add(ap)
                                End If
                            Next
                        Case OOCThemeTypes.Arc
                            getMissingAnnotationsCoords = New TORTERIOArray
                            For Each p As OOCGeomArc In tArr
                                Dim ap As OOCGeomBaseXYZR = M_Math.GetArcAnnpoint(p.Vertizes)
                                If Not ap Is Nothing Then 'So weit wir können werden wir auf die Vertizes versetzt (sofern es Vertizes gibt)
                                    getMissingAnnotationsCoords.Add(ap)
                                End If
                            Next
                    End Select
                Else
                    getMissingAnnotationsCoords = Nothing
                End If
                ' The temporary theme is taken out of Themes and disposed once the label points
                ' have been collected, also when there are none.
                Themes.Remove(seltheme)
                seltheme.Dispose()
                seltheme = Nothing
            Else
                getMissingAnnotationsCoords = Nothing
            End If
        End Function

#Region "Offsetting"

        ''' <summary>
        ''' Looks up an arc by ExternalID, offsets its vertices by Offset with LineOffset, and wraps
        ''' them in a new OOCGeomArc that keeps the source Attributes. The result is Nothing when
        ''' the theme or arc is missing, when an error was raised, or when the offset line has no
        ''' vertices.
        ''' </summary>
        Public Function GetArcOffset_OLD(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Offset As Double) As OOCGeomArc

            Dim tGeomArc As OOCGeomArc
            Dim tTheme As cOOCTheme

            GetArcOffset_OLD = Nothing

            tTheme = Me.pThemes.Theme_GetByID(ThemeID)

            ' With Resume Next, a failure inside LineOffset or the constructor does not leave the
            ' method. It is detected through Err.Number before any result is returned.
            On Error Resume Next

            If tTheme Is Nothing = False Then
                tGeomArc = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
                If tGeomArc Is Nothing = False Then

                    Dim tArc As OOCGeomArc
                    ' For example, ExternalID 512 gives the offset copy the id -512.
                    Dim newID As Long = -ExternalID
                    tArc = New OOCGeomArc(tTheme, newID, M_Math.LineOffset(tGeomArc.Vertizes, Offset), tGeomArc.Attributes)

                    '-------------------------------------------------------------------------------------
                    'Case Geometry could not be created
                    If Err.Number = 0 Then
                        If tArc.Vertizes Is Nothing = False Then
                            If tArc.Vertizes.Count > 0 Then
                                ' Geomids müssen eindeutig bleiben -> neue globale Id wird vergeben
                                ' dafür wird der das negatvie Pendant zur eigentlichen ExternalID gewählt ...
                                GetArcOffset_OLD = tArc
                            End If
                        End If
                    End If
                End If
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Offsets a raw vertex list without touching any theme. The LineOffset result is returned
        ''' only when no error occurred and it holds at least one vertex; otherwise the result is
        ''' Nothing. The ByRef Vertizes argument is read, not reassigned.
        ''' </summary>
        Public Function GetArcOffset(ByVal MsgID As OOCKernelMessage, ByRef Vertizes As TORTERIOArray, ByVal Offset As Double) As TORTERIOArray

            GetArcOffset = Nothing

            On Error Resume Next

            Dim tOffsetVertizes As TORTERIOArray = M_Math.LineOffset(Vertizes, Offset)
            If Err.Number = 0 Then
                If tOffsetVertizes Is Nothing = False Then
                    If tOffsetVertizes.Count > 0 Then
                        GetArcOffset = tOffsetVertizes
                    End If
                End If
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Polygon counterpart of GetArcOffset_OLD. It uses PolyOffset with a fixed tolerance of
        ''' 0.0001 and gives the new polygon the id -ExternalID and the source Attributes.
        ''' </summary>
        Private Function GetPolyOffset_OLD(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Offset As Double) As OOCGeomPoly

            Dim tPoly As OOCGeomPoly
            Dim tTheme As cOOCTheme

            GetPolyOffset_OLD = Nothing

            tTheme = Me.pThemes.Theme_GetByID(ThemeID)

            On Error Resume Next

            If tTheme Is Nothing = False Then
                tPoly = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
                If tPoly Is Nothing = False Then

                    Dim tOffsetPoly As OOCGeomPoly
                    Dim newID As Long = -ExternalID
                    tOffsetPoly = New OOCGeomPoly(tTheme, newID, M_Math.PolyOffset(tPoly.Vertizes, Offset, 0.0001), tPoly.Attributes, 0)

                    '-------------------------------------------------------------------------------------
                    'Case Geometry could not be created
                    If Err.Number = 0 Then
                        If tOffsetPoly.Vertizes Is Nothing = False Then
                            If tOffsetPoly.Vertizes.Count > 0 Then
                                ' Geomids müssen eindeutig bleiben -> neue globale Id wird vergeben
                                ' dafür wird der das negatvie Pendant zur eigentlichen ExternalID gewählt ...
                                GetPolyOffset_OLD = tOffsetPoly
                            End If
                        End If
                    End If
                End If
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Unlike GetArcOffset, this returns the PolyOffset result unchecked, even when it is
        ''' Nothing or empty, and uses GeomTolerance as the tolerance. Only a raised error turns the
        ''' result into Nothing.
        ''' </summary>
        Public Function GetPolyOffset(ByVal MsgID As OOCKernelMessage, ByRef Vertizes As TORTERIOArray, ByVal Offset As Double) As TORTERIOArray

            On Error GoTo L_Err

            GetPolyOffset = M_Math.PolyOffset(Vertizes, Offset, GeomTolerance)
L_Err:
            If Err.Number = 0 Then
            Else
                '------------------------
                'Case Error
                '------------------------
                'Aufgetretenen Fehler melden
                GetPolyOffset = Nothing
                ' Clearing Err leaves no error number behind for the caller once handling is
                ' reset.
                Err.Clear()
                '-------------------------------------------------------------------------
            End If
            On Error GoTo 0

        End Function

#End Region

        ''' <summary>
        ''' Collects the arcs of the theme ArcThemeID that lie inside Poly. With
        ''' CheckAllArcVertizes, every vertex must be inside; otherwise only the vertex at index 1
        ''' is tested. Arcs with fewer than two vertices are ignored. The result is always an array,
        ''' empty when inputs are invalid or an error occurs, and those cases are reported through
        ''' MessageAdd2.
        ''' </summary>
        Public Function GetArcsInPolygon(ByRef Poly As OOCGeomPoly, ByVal ArcThemeID As Integer, ByVal CheckAllArcVertizes As Boolean) As TORTERIOArray

            'Default-Rückgabewert initialisieren
            Dim tArcAr As New TORTERIOArray

            Dim tTheme As cOOCTheme

            'Sinnvolle Übergabewerte testen
            If Poly Is Nothing = False AndAlso Poly.Vertizes Is Nothing = False AndAlso 3 <= Poly.Vertizes.Count Then
                Try

                    'ArcTheme abholen
                    tTheme = Me.pThemes.Theme_GetByID(ArcThemeID)

                    If tTheme Is Nothing = False Then

                        If (tTheme.Type = OOCThemeTypes.Arc) Then

                            If Not tTheme.GeomObjects Is Nothing Then

                                For Each tArc As OOCGeomArc In tTheme.GeomObjects

                                    If (tArc.Vertizes Is Nothing = False) Then

                                        ' "Not 2 > Count" means Count >= 2. This guarantees that
                                        ' index 1 exists for the single-vertex test below.
                                        If (Not 2 > tArc.Vertizes.Count) Then

                                            'Check ob es einen Vertize im Bodenpoly geben kann
                                            Dim pOutside As Boolean = False

                                            If CheckAllArcVertizes Then
                                                For Each pnt As OOCGeomBaseXYZR In tArc.Vertizes

                                                    ' pOutside becomes True as soon as a tested vertex
                                                    ' lies outside the polygon. So the arc is kept only
                                                    ' when no tested vertex is outside.
                                                    If Poly.PointInside(pnt) = False Then

                                                        pOutside = True
                                                        Exit For

                                                    End If

                                                Next
                                            Else
                                                ' In this mode, an arc counts as inside when its
                                                ' vertex at index 1 lies inside, whatever its other
                                                ' vertices do.
                                                Dim cpnt As OOCGeomBaseXYZR = tArc.Vertizes(1)
                                                If Not Poly.PointInside(cpnt) Then
                                                    pOutside = True
                                                End If
                                            End If

                                            If pOutside = False Then

                                                tArcAr.Add(tArc)

                                            End If

                                        End If

                                    End If

                                Next

                            End If
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel: abgefragtes Thema ist kein Arc-Theme", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.iError, False, Nothing)
                        End If
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel: abgefragtes Thema existiert nicht", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.iError, False, Nothing)
                    End If


                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel: Unbekannter Fehler bei Objektabfrage", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.iError, False, Nothing)
                End Try

            Else '>> Polygon oder Vertizes fehlen
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel: Übergebenes Polygon nicht oder nicht ausreichend definiert (Vertizes)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.iError, False, Nothing)
            End If


            Return tArcAr

        End Function

#Region "Poly & Arc Handling"

        ''' <summary>
        ''' For GIS-controlled themes, wraps Vertizes in a temporary polygon with a fresh object id
        ''' and InSideExternalIDs as its TempStr, then takes the vertices produced by
        ''' AddNeighborIDs2Poly. Because Vertizes is ByRef, the caller's variable is replaced as
        ''' well. For other themes the input comes back unchanged.
        ''' </summary>
        Public Function getNeighboursIs2Poly(ByVal tTheme As cOOCTheme, ByRef Vertizes As TORTERIOArray, ByRef InSideExternalIDs As String) As TORTERIOArray
            If tTheme.IsGisControlled = True Then 'Die Nachbarschaftsermittlung kann nur bei GIS-Themen ablaufen
                Dim tPoly As OOCGeomPoly = New OOCGeomPoly(tTheme, M_Math.MABaseApp.GetNewObjID, Vertizes, Nothing, 0)
                tPoly.TempStr = InSideExternalIDs

                Vertizes = M_Math.AddNeighborIDs2Poly(tTheme, tPoly).Vertizes
            End If
            Return Vertizes
        End Function

        ''' <summary>
        ''' Resolves the theme by id and delegates. If the lookup gives Nothing, the IsGisControlled
        ''' access throws, and the exception is reported here and turned into Nothing.
        ''' </summary>
        Public Function getNeighboursIs2Poly(ByVal ThemeID As Integer, ByRef Vertizes As TORTERIOArray, ByRef InSideExternalIDs As String) As TORTERIOArray
            Try
                getNeighboursIs2Poly = getNeighboursIs2Poly(pThemes.Theme_GetByID(ThemeID), Vertizes, InSideExternalIDs)
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Funktionsaufruf von Nachbarermittlung", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                getNeighboursIs2Poly = Nothing
            End Try
        End Function


        Public Function getCenterLine(ByVal MsgID As OOCKernelMessage, ByRef PolyVertizes As TORTERIOArray, ByRef StartPnt As OOCGeomBaseXYZR, ByRef EndPnt As OOCGeomBaseXYZR) As TORTERIOArray

            ' The polygon is first densified with pMAxBulgeDist. Because PolyVertizes is ByRef,
            ' the caller also receives the segmented vertices, and CenterLine works on them.
            PolyVertizes = M_Math.GetSegmentedVertizes(PolyVertizes, pMAxBulgeDist)
            getCenterLine = M_Math.CenterLine(StartPnt, EndPnt, PolyVertizes)

        End Function

        ''' <summary>
        ''' Finds the polygon ExternalID in theme ThemeID2ExternalID. It then scans the center-line
        ''' theme for the first arc whose vertex at index 1 lies inside that polygon, and cuts the
        ''' polygon along that arc at Distances with SegmentPoly. A missing theme or polygon, no
        ''' matching arc, or an error gives Nothing.
        ''' </summary>
        Public Function GetSegmentetPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDCenterLine As Integer, ByVal ThemeID2ExternalID As Integer, ByVal ExternalID As Long, ByVal Distances As TORTERIOArray) As TORTERIOArray

            Dim tPoly As OOCGeomPoly
            Dim tTheme2ExternalID As cOOCTheme
            Dim tThemeCenterLine As cOOCTheme

            GetSegmentetPoly = Nothing

            tTheme2ExternalID = Me.pThemes.Theme_GetByID(ThemeID2ExternalID)
            tThemeCenterLine = Me.pThemes.Theme_GetByID(ThemeIDCenterLine)

            Dim tFirstArc As OOCGeomArc = Nothing
            Dim found As Boolean = False

            On Error GoTo L_Err

            If tTheme2ExternalID Is Nothing = False AndAlso tThemeCenterLine Is Nothing = False Then
                tPoly = tTheme2ExternalID.GeomObjects.Geom_GetByExternalID(ExternalID)
                If tPoly Is Nothing = False Then


                    ' tFirstArc is declared outside the loop, so after Exit For it still holds the
                    ' matching arc.
                    For Each tFirstArc In tThemeCenterLine.GeomObjects

                        ' AndAlso keeps PointInside from running on arcs without a second vertex.
                        If tFirstArc.Vertizes.Count > 1 AndAlso tPoly.PointInside(tFirstArc.Vertizes(1)) = True Then
                            ' Ist der Erste Punkt eines weiteren Centerlinearcs auch noch innerhalb des Poly also kann es sabu sein.
                            found = True
                            Exit For
                        End If
                    Next

                    ' When the loop runs to its end, the loop variable keeps the last arc visited.
                    ' Resetting it here stops a non-matching arc from being used for segmenting.
                    If found = False Then
                        ' Falls es sich nicht um eine Sabu handelt wird das Poly nicht versetzt
                        tFirstArc = Nothing
                    End If

                    ' Only an arc found above segments the polygon; otherwise the result stays
                    ' Nothing.
                    If Not tFirstArc Is Nothing Then
                        GetSegmentetPoly = M_Math.SegmentPoly(tFirstArc.Vertizes, tPoly.Vertizes, Distances)
                    End If

                End If
            End If

' Reached after normal completion as well; only a non-zero Err.Number discards the result.
L_Err:
            'Aufgetretenen Fehler melden
            If Not Err.Number = 0 Then
                GetSegmentetPoly = Nothing
                Err.Clear()
                '-------------------------------------------------------------------------
            End If
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Cuts the polygon ExternalID along a synthetic center line tilted by Angle, with islands
        ''' taken into account by SegmentPolyWithIslands. A missing polygon or any exception,
        ''' including a theme lookup that yields Nothing, gives Nothing.
        ''' </summary>
        Public Function GetAngleSegmentedPoly(ByVal MsgID As OOCKernelMessage, ByVal tThemeID As Integer, ByVal ExternalID As Long, ByVal Distances As TORTERIOArray, ByVal Angle As Double) As TORTERIOArray

            Try
                'Thema holen
                Dim tTheme2ExternalID As cOOCTheme
                tTheme2ExternalID = Me.pThemes.Theme_GetByID(tThemeID)

                'UrPoly holen
                Dim tPoly As OOCGeomPoly = tTheme2ExternalID.GeomObjects.Geom_GetByExternalID(ExternalID)
                If tPoly Is Nothing = False Then

                    ' A line at angle a and one at a + PI have the same direction, so the angle is
                    ' reduced modulo PI. For example, 4.0 becomes about 0.858. Mod keeps the sign
                    ' of the dividend, so -4.0 becomes about -0.858.
                    Angle = Angle Mod (PI)

                    'gekippte(sic) vergabelung erstellen
                    Dim tFakeCenterLine As TORTERIOArray = M_Math.GetAngleFakeCenterline(tPoly, Angle)

                    'Ergebnis berechnen und zurückgeben
                    GetAngleSegmentedPoly = M_Math.SegmentPolyWithIslands(tFakeCenterLine, tPoly, Distances)

                Else
                    Return Nothing
                End If

            Catch ex As Exception

                Return Nothing

            End Try

        End Function


#End Region

#Region "Poly & Island Stuff"

        ''' <summary>
        ''' Wraps the single attribute collection in a one-element array and delegates to
        ''' GetDisolvedOutlineAttributeAr with the same options.
        ''' </summary>
        Public Function GetDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Collection, Optional ByVal WithIslandOutlines As Boolean = True, Optional ByVal WithNeighborIDs As Boolean = False, Optional ByVal ExactChildCheck As Boolean = False) As TORTERIOArray

            Dim AttributeColAr As New TORTERIOArray
            AttributeColAr.Add(Attributes)
            Return GetDisolvedOutlineAttributeAr(MsgID, ThemeID, ExternalID, AttributeColAr, WithIslandOutlines, WithNeighborIDs, ExactChildCheck)

        End Function

        ''' <summary>
        ''' Item 0 of the result holds the dissolved outer outline of polygon ExternalID. With
        ''' WithIslandOutlines, further items hold the dissolved outlines of child polygons whose
        ''' attributes do not match AttributeColAr. The result's TempStr carries the id lists.
        ''' Non-GIS themes get only the stored vertices, with no dissolve. A missing theme or an
        ''' empty dissolve gives Nothing.
        ''' </summary>
        Public Function GetDisolvedOutlineAttributeAr(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal AttributeColAr As TORTERIOArray, Optional ByVal WithIslandOutlines As Boolean = True, Optional ByVal WithNeighborIDs As Boolean = False, Optional ByVal ExactChildCheck As Boolean = False) As TORTERIOArray

            Dim Theme As cOOCTheme
            Theme = Me.pThemes.Theme_GetByID(ThemeID)

            On Error Resume Next
            GetDisolvedOutlineAttributeAr = Nothing
            If Theme Is Nothing = False Then
                ' The lookup comes before the GIS check because both branches use tPolybase.
                Dim tPolybase As OOCGeomPoly = Theme.GeomObjects.Geom_GetByExternalID(ExternalID)
                If Theme.IsGisControlled = True Then
                    If tPolybase Is Nothing = False Then
                        ' The outer dissolve is called with flags 0, True, True, False; the child
                        ' dissolves further down use 0, True, False, True.
                        Dim tPoly As OOCGeomPoly = M_Math.DisolveOutlineAttAr(tPolybase, Theme.GeomObjects, AttributeColAr, 0, True, True, False)
                        If Not tPoly Is Nothing AndAlso tPoly.Vertizes.Count >= 1 Then
                            GetDisolvedOutlineAttributeAr = New TORTERIOArray()
                            ' The id string is copied onto the vertex list and onto the result
                            ' array, so it travels with the returned data.
                            tPoly.Vertizes.TempStr = tPoly.TempStr
                            GetDisolvedOutlineAttributeAr.Add(tPoly.Vertizes)
                            GetDisolvedOutlineAttributeAr.TempStr = tPoly.TempStr

                            If WithNeighborIDs Then
                                ' Item 0 is replaced by the neighbor-annotated vertices, while
                                ' tPoly remains the basis for the child search below.
                                GetDisolvedOutlineAttributeAr.Item(0) = M_Math.AddNeighborIDs2Poly(Theme, tPoly).Vertizes
                            End If


                            ' Ok, da der Body durch eine Aneinanderkettung von Multipolygons entstanden ist, kann es sein das es Koli in Sabu Poly enthält
                            ' durch den obigen Dissolve nicht aufgelöst wurden. Das erste was  drangehängt wurde ist aber der äußere Body.
                            ' Alles auf der 0 Kante wird also etwas vom äußere Body und ist entsprechend eben dem Body zuzuordnen.
                            ' Koli in den Arrays 1..xx sind demnach Sabu's 

                            ' Im TempStr werden die bereits abgehandelten Koli's festgehalten um sie nicht mehrmals auszugeben
                            If WithIslandOutlines Then

                                Dim tResultPoly As OOCGeomPoly = tPoly
                                Dim ExplodedStr As String = ""

                                Dim ChildPolys As TORTERIOArray
                                ' ExactChildCheck takes the child list from tResultPoly's default
                                ' member with the attribute array; otherwise FastChildObjects is
                                ' used.
                                If (ExactChildCheck) Then
                                    ChildPolys = tResultPoly(AttributeColAr)
                                Else
                                    ChildPolys = tResultPoly.FastChildObjects
                                End If

                                For Index As Integer = 0 To ChildPolys.Count - 1

                                    ' A child is processed only if it is not the start object, its
                                    ' attributes do not match AttributeColAr, and IsInOnArea holds
                                    ' for it against the outer outline.
                                    If Not (DirectCast(ChildPolys(Index), OOCGeomPoly).ExternalID = ExternalID) AndAlso Not M_Math.MatchAttributeColAr(AttributeColAr, DirectCast(ChildPolys(Index), OOCGeomPoly).Attributes) AndAlso M_Math.IsInOnArea(tResultPoly.Vertizes, DirectCast(ChildPolys(Index), OOCGeomPoly).Vertizes, Nothing) Then

                                        ' ExplodedStr gathers the TempStr of every child outline
                                        ' already emitted. The child's ExternalID is searched
                                        ' there in hex (255 becomes "FF"), framed with ";" so that
                                        ' "21" does not match inside "121;".
                                        If (";" & ExplodedStr).IndexOf(";" & Hex(DirectCast(ChildPolys(Index), OOCGeomPoly).ExternalID) & ";") < 0 Then
                                            ' Each child dissolve gets new TORTERIOAttribute
                                            ' objects with the same Name and Value, so
                                            ' AttributeColAr itself is never handed to it.
                                            Dim tSubAttributeColAr As New TORTERIOArray
                                            For Each tAttcol As Collection In AttributeColAr

                                                Dim tAtts As New Collection
                                                ' VB Collection items are numbered from 1, hence the
                                                ' range 1 To Count.
                                                For aIndex As Integer = 1 To tAttcol.Count
                                                    Dim tAtt = New TORTERIOAttribute(DirectCast(tAttcol.Item(aIndex), TORTERIOAttribute).Name, DirectCast(tAttcol.Item(aIndex), TORTERIOAttribute).Value)
                                                    tAtts.Add(tAtt)
                                                Next
                                                tSubAttributeColAr.Add(tAtts)

                                            Next


                                            'Outline erstellen
                                            Dim tChildPoly As OOCGeomPoly = M_Math.DisolveOutlineAttAr(DirectCast(ChildPolys(Index), OOCGeomPoly), ChildPolys, tSubAttributeColAr, 0, True, False, True)
                                            ' Child outlines need more than two vertices, while
                                            ' the outer outline above is accepted with one or
                                            ' more.
                                            If Not tChildPoly Is Nothing AndAlso tChildPoly.Vertizes.Count > 2 Then
                                                tChildPoly.Vertizes.TempStr = tChildPoly.TempStr

                                                If WithNeighborIDs Then
                                                    tChildPoly = M_Math.AddNeighborIDs2Poly(Theme, tChildPoly)
                                                End If

                                                GetDisolvedOutlineAttributeAr.Add(tChildPoly.Vertizes)
                                                ' ExplodedStr is extended after any neighbor
                                                ' annotation, so it takes the TempStr of the polygon
                                                ' that AddNeighborIDs2Poly returned.
                                                ExplodedStr = ExplodedStr & tChildPoly.TempStr

                                                'Vertizes der Body's bereinigen aber nur wenn es übereinstimmende Attribute in dem Body gibt
                                                Dim toDeleteChildStr = M_Math.GetChildsWithMAtchingAtts(tChildPoly, AttributeColAr, True)
                                                If Not toDeleteChildStr = String.Empty Then
                                                    Dim tDeleteChilds As String()
                                                    ' A trailing ";" leaves an empty last piece. For
                                                    ' example, "3;12;" splits into "3", "12" and "". The
                                                    ' empty-string check below skips that piece.
                                                    tDeleteChilds = toDeleteChildStr.Split(";".ToCharArray)
                                                    If tDeleteChilds.Length > 0 Then
                                                        For Each tDeleteChild In tDeleteChilds
                                                            If Not tDeleteChild = String.Empty Then
                                                                ' Each id is removed together with its trailing ";"
                                                                ' from all three TempStr values, so they stay in
                                                                ' step. For example, "3;12;7;" with id "12" becomes
                                                                ' "3;7;"; "112;" stays, as only whole ids match.
                                                                GetDisolvedOutlineAttributeAr.TempStr = System.Text.RegularExpressions.Regex.Replace(GetDisolvedOutlineAttributeAr.TempStr, "(?<=^|;)" & tDeleteChild & ";", "")
                                                                tPoly.Vertizes.TempStr = System.Text.RegularExpressions.Regex.Replace(tPoly.Vertizes.TempStr, "(?<=^|;)" & tDeleteChild & ";", "")
                                                                tPoly.TempStr = System.Text.RegularExpressions.Regex.Replace(tPoly.TempStr, "(?<=^|;)" & tDeleteChild & ";", "")
                                                            End If
                                                        Next
                                                    End If
                                                End If


                                            End If

                                        End If
                                    End If

                                Next

                                ' The collected child ids are appended after an extra ";". For
                                ' example, a TempStr of "1;2;" and an ExplodedStr of "5;" give
                                ' "1;2;;5;".
                                GetDisolvedOutlineAttributeAr.TempStr = GetDisolvedOutlineAttributeAr.TempStr & ";" & ExplodedStr

                            End If

                        End If

                    End If
                Else
                    ' Non-GIS themes return the stored vertices directly. This path skips the
                    ' debug drawing and the final reset of error handling.
                    Dim onlyOneResult As New TORTERIOArray()
                    onlyOneResult.Add(tPolybase.Vertizes)
                    Return onlyOneResult
                End If

            End If

            ' Whatever the outcome, including Nothing, is passed to Eventstarter_DebugDrawPolyAr
            ' with the value 3.
            Eventstarter_DebugDrawPolyAr(GetDisolvedOutlineAttributeAr, 3)

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' this sub is used to get the disolved outlines of all top-level polygons on all poly themes and lay them in the tempstr 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDisolvedOutlineFromAll() As TORTERIOArray

            ' Top-level polygons are those with no ParentObjects. Each is dissolved with its own
            ' Attributes against its theme's GeomObjects, and its outline vertices are added to
            ' the result. The TempStr strings of all dissolves are joined into tTotStr, which then
            ' becomes the result's TempStr.
            On Error Resume Next

            Dim tAllDiss As TORTERIOArray
            Dim tTheme As cOOCTheme
            Dim tAKTObj As OOCGeomPoly
            Dim tTotStr As String = ""

            tAllDiss = New TORTERIOArray
            On Error Resume Next

            For Each tTheme In Me.pThemes

                If tTheme.Type = OOCThemeTypes.Polygon Then
                    If tTheme.GeomObjects Is Nothing = False Then
                        If tTheme.GeomObjects.Count > 0 Then

                            For Each tAKTObj In tTheme.GeomObjects
                                If tAKTObj.ParentObjects Is Nothing OrElse tAKTObj.ParentObjects.Count = 0 Then

                                    ' InStr returns 0 when the text is absent. For example, after
                                    ' a dissolve whose TempStr is "1A;2B;", tTotStr is ";1A;2B;",
                                    ' so objects with ExternalID &H1A or &H2B are skipped and not
                                    ' dissolved a second time.
                                    If InStr(tTotStr, ";" & Hex(tAKTObj.ExternalID) & ";") = 0 Then

                                        Dim tDissPoly As OOCGeomPoly = M_Math.DisolveOutline(tAKTObj, tTheme.GeomObjects, tAKTObj.Attributes, 0, True, True, False)

                                        If Not tDissPoly Is Nothing Then

                                            tTotStr = tTotStr & ";" & tDissPoly.TempStr

                                            tAllDiss.Add(tDissPoly.Vertizes)

                                        End If


                                    End If

                                End If

                            Next

                        End If
                    End If
                End If

            Next
            tAllDiss.TempStr = tTotStr
            GetDisolvedOutlineFromAll = tAllDiss

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' For GIS-controlled themes, finds polygon ExternalID and delegates to its own
        ''' GetChildDisolvedOutline with Attributes and AllChilds. Other themes, a missing theme or
        ''' a missing polygon give Nothing.
        ''' </summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Collection, Optional ByVal AllChilds As Boolean = False) As TORTERIOArray

            Dim tTheme As cOOCTheme
            tTheme = Me.pThemes.Theme_GetByID(ThemeID)

            If tTheme IsNot Nothing AndAlso tTheme.IsGisControlled = True Then
                On Error Resume Next

                GetChildDisolvedOutline = Nothing

                If tTheme Is Nothing = False Then
                    Dim tPoly As OOCGeomPoly = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)

                    If tPoly Is Nothing = False Then
                        GetChildDisolvedOutline = tPoly.GetChildDisolvedOutline(Attributes, AllChilds)
                    End If
                End If
            Else
                Return Nothing
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Same delegation as the id-based overload, applied to a polygon the caller already has
        ''' and without the GIS check.
        ''' </summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal tpoly As OOCGeomPoly, ByVal Attributes As Collection, Optional ByVal AllChilds As Boolean = False) As TORTERIOArray

            On Error Resume Next

            GetChildDisolvedOutline = Nothing

            If tpoly Is Nothing = False Then
                GetChildDisolvedOutline = tpoly.GetChildDisolvedOutline(Attributes, AllChilds)
            End If

            On Error GoTo 0

        End Function


        ''' <summary>
        ''' Resolves the owning theme from ExternalID alone, then distributes positions along the
        ''' object's vertices with PointDistribute, using DivideType and Distances. A missing theme,
        ''' geometry or Distances gives Nothing. Unlike the vertex overload, no count checks are
        ''' made here.
        ''' </summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, ByVal Distances As TORTERIOArray, Optional ByVal DivideType As Integer = 0) As TORTERIOArray

            GetArcDividePositions = Nothing

            On Error Resume Next

            Dim tTheme As cOOCTheme = GetThemeByExternalID(ExternalID)

            If Not tTheme Is Nothing Then

                Dim tGeomBase As Object
                tGeomBase = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)

                If Not Distances Is Nothing Then

                    If Not tGeomBase Is Nothing Then

                        GetArcDividePositions = M_Math.PointDistribute(DivideType, Distances, TryCast(tGeomBase, OOCGeomBase).Vertizes, Nothing, Nothing)
                    End If
                End If
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Requires at least two vertices and at least one distance; otherwise Nothing is returned.
        ''' No error handler is set, so exceptions from PointDistribute reach the caller.
        ''' </summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByRef Vertizes As TORTERIOArray, ByVal Distances As TORTERIOArray, Optional ByVal DivideType As Integer = 0) As TORTERIOArray

            GetArcDividePositions = Nothing


            If Not Vertizes Is Nothing Then
                If Vertizes.Count > 1 AndAlso Not Distances Is Nothing AndAlso Distances.Count > 0 Then
                    GetArcDividePositions = M_Math.PointDistribute(DivideType, Distances, Vertizes, Nothing, Nothing)
                End If
            End If

        End Function

#End Region

#Region "Annotationhandling"

        ''' <summary>
        ''' Delegates to the theme's GetAnnotationsinPoly for ExternalID. A theme id that resolves
        ''' to Nothing gives Nothing.
        ''' </summary>
        Public Function GetAnnotationsInPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray

            Dim tTheme As cOOCTheme
            tTheme = Themes.Theme_GetByID(ThemeID)

            If tTheme Is Nothing = False Then
                GetAnnotationsInPoly = tTheme.GetAnnotationsinPoly(ExternalID)
            Else
                GetAnnotationsInPoly = Nothing
            End If

            If Not Err.Number = 0 Then
                GetAnnotationsInPoly = Nothing
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Asks the annotation tree for candidates at Pnt and keeps those whose first vertex
        ''' matches Pnt under CmpPoint. Returns Nothing, not an empty array, when nothing matches or
        ''' an error occurs.
        ''' </summary>
        Public Function GetAnnotationsByPoint(ByRef Theme As cOOCTheme, ByRef Pnt As OOCGeomBaseXYZR) As TORTERIOArray

            Dim retAr As TORTERIOArray = Nothing
            On Error GoTo L_Err

            If Theme.AnnotationObjects Is Nothing = False Then

                Dim FoundAnnotations = Theme.AnnotationObjects.TreeGetElementsByPoint(Pnt)

                If Not FoundAnnotations Is Nothing Then

                    For Each fa As OOCGeomAnnotation In FoundAnnotations
                        If M_Math.CmpPoint(fa.Vertizes.Item(0), Pnt) Then
                            ' The array is created only on the first match, which is why no match
                            ' gives Nothing.
                            If retAr Is Nothing Then retAr = New TORTERIOArray
                            retAr.Add(fa)
                        End If
                    Next

                End If

            End If

            GetAnnotationsByPoint = retAr

L_Err:  'Aufgetretenen Fehler melden
            If Not Err.Number = 0 Then
                GetAnnotationsByPoint = Nothing
                Err.Clear()
            End If
            On Error GoTo 0

        End Function


        ''' <summary>
        ''' Finds the theme that owns ExternalID, then the geometry inside it; both lookups key on
        ''' the same id.
        ''' </summary>
        Public Function GetObjectByExternalID(ByVal ExternalID As Long) As Object

            On Error Resume Next

            Dim tTheme As cOOCTheme

            tTheme = GetThemeByExternalID(ExternalID)

            If tTheme Is Nothing = False Then
                GetObjectByExternalID = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
            Else
                GetObjectByExternalID = Nothing
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Returns the annotations whose ParentObject has this ExternalID. The result is an empty
        ''' array, not Nothing, when the theme, object or annotations are missing.
        ''' </summary>
        Public Function GetAnnotations(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray

            GetAnnotations = New TORTERIOArray


            Dim tAnnos As TORTERIOArray

            Dim tAnno As OOCGeomAnnotation
            Dim tgeombase As OOCGeomBase
            Dim tTheme As cOOCTheme
            Dim tAnnoGeom As OOCGeomBase


            On Error Resume Next

            tTheme = Me.pThemes.Theme_GetByID(ThemeID)
            If tTheme Is Nothing = False Then

                tgeombase = tTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
                If tgeombase Is Nothing = False Then

                    ' Extents items 0 and 1 bound the area query, which narrows the candidates;
                    ' the parent-id check below then keeps only this object's annotations.
                    tAnnos = tTheme.AnnotationObjects.TreeGetElementsByArea(tgeombase.Extents.Item(0), tgeombase.Extents.Item(1))
                    If tAnnos Is Nothing = False Then
                        If tAnnos.Count > 0 Then
                            For Each tAnno In tAnnos

                                tAnnoGeom = tAnno.ParentObject

                                If tAnnoGeom Is Nothing = False Then
                                    If tAnnoGeom.ExternalID = ExternalID Then
                                        GetAnnotations.Add(tAnno)
                                    End If
                                End If
                            Next
                        End If
                    End If

                End If

            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Overload for callers that already hold the theme; a Nothing theme gives Nothing.
        ''' </summary>
        Public Function GetObjectByExternalID(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As Object

            On Error Resume Next

            If Not Theme Is Nothing Then
                GetObjectByExternalID = Theme.GeomObjects.Geom_GetByExternalID(ExternalID)
            Else
                GetObjectByExternalID = Nothing
            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Delegates to the theme collection's lookup by external id, which the id-only lookups in
        ''' this class rely on.
        ''' </summary>
        Public Function GetThemeByExternalID(ByVal ExternalID As Long) As cOOCTheme
            Return pThemes.Theme_GetByExtenalID(ExternalID)
        End Function

#End Region



#End Region

    End Class
End Namespace
