Option Strict Off
Option Explicit On

Imports System.Collections.Specialized
Imports System.Data.OleDb
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools


Namespace OOCKernel
Partial Public Class Application
    Implements System.IDisposable

#Region "Variablen"


#End Region

#Region "Funktionen"

    ''' <summary>
    ''' Die ExternalIDs aller Thema-Elemente ausserhalb der angegebenen OOCTheme ermitteln und in ein Array zurückgeben
    ''' </summary>
    ''' <param name="Theme">Die zu ignorierende OOCTheme</param>
    ''' <returns>ExternalIDs aller Elemente ausserhalb der OOCTheme</returns>
    Public Function GetObjectsNotInTheme(ByRef Theme As cOOCTheme, Optional ByVal GetAnnotationsAlso As Boolean = False) As Long()
        ' Returns all ExternalIDs of all objects NOT in Theme
        Dim objCount As Integer = 0
        Dim Item As Object
        Dim tTheme As cOOCTheme
        Dim IDs2Return As TORTERIOArray

        IDs2Return = New TORTERIOArray
        GetObjectsNotInTheme = Nothing

        On Error GoTo Error_Handler
        'Count all objects
        For Each tTheme In pThemes
            ' Themes are skipped by ID equality, so any other instance with the same ID is
            ' excluded as well.
            If tTheme.ID = Theme.ID Then
            Else
                objCount += tTheme.GeomObjects.Count
            End If
        Next
        ' With no objects outside Theme the result is Nothing, not an empty array.
        If objCount > 0 Then
            ' Both passes must see the same objects. IDs are written from index objCount-1
            ' downward, so they come out in reverse enumeration order. If a theme gains objects
            ' between the passes, the index drops below 0, the handler catches it and the result
            ' is Nothing.
            ReDim GetObjectsNotInTheme(objCount - 1)
            objCount = objCount - 1
            For Each tTheme In pThemes
                If tTheme.ID = Theme.ID Then
                Else
                    For Each Item In tTheme.GeomObjects
                        GetObjectsNotInTheme.SetValue(TryCast(Item, OOCGeomBase).ExternalID, objCount)
                        objCount = objCount - 1
                    Next
                End If
            Next
        Else
            ' no objects
        End If

Error_Handler:
        If Err.Number Then
            Err.Clear()
            GetObjectsNotInTheme = Nothing
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Die ExternalIDs aller Thema-Elemente der angegebenen OOCTheme ermitteln und in ein Array zurückgeben
    ''' </summary>
    ''' <param name="Theme">OOCTheme</param>
    ''' <returns>ExternalIDs aller Elemente in OOCTheme</returns>
    Public Function GetObjectsInTheme(ByRef Theme As cOOCTheme, Optional ByVal GetAnnotationsAlso As Boolean = False) As Long()
        ' Returns all ExternalIDs of all objects in Theme
        Dim returnIDs() As Long
        Dim Item As Object
        Dim objCount As Integer

        ' Filled from the last index down, so IDs come out in reverse enumeration order. An empty
        ' theme gives a zero-length array (upper bound -1). Every item must be an OOCGeomBase:
        ' TryCast otherwise yields Nothing, reading ExternalID throws, and there is no error
        ' handler here.
        objCount = Theme.GeomObjects.Count - 1
        ReDim returnIDs(objCount)

        For Each Item In Theme.GeomObjects
            returnIDs.SetValue(TryCast(Item, OOCGeomBase).ExternalID, objCount)
            objCount -= 1
        Next

        GetObjectsInTheme = returnIDs
    End Function

    ''' <summary>
    ''' Alle OOCGeom mit der gefundenen Koordinate Pnt innerhalb der angegebenen OOCTheme zurückgeben
    ''' </summary>
    ''' <param name="Theme">Die zu durchsuchende OOCTheme</param>
    ''' <param name="Pnt">zu suchender Punkt</param>
    ''' <returns>alle gefundenen Elemente</returns>
    Public Function GetElementsByPoint(ByRef Theme As cOOCTheme, ByRef Pnt As OOCGeomBaseXYZR) As TORTERIOArray
        GetElementsByPoint = Theme.GeomObjects.GetElementsByPoint(Theme, Pnt)
    End Function

    ''' <summary>
    ''' Alle OOCGeom mit der gefundenen Koordinate Pnt innerhalb der angegebenen OOCTheme zurückgeben
    ''' </summary>
    ''' <param name="ThemeID">ID der zu durchsuchenden OOCTheme</param>
    ''' <param name="Pnt">zu suchender Punkt</param>
    ''' <returns>alle gefundenen Elemente</returns>
    Public Function GetElementsByPoint(ByVal ThemeID As Integer, ByRef Pnt As OOCGeomBaseXYZR) As TORTERIOArray
        Dim retVal As TORTERIOArray
        Dim liTheme As cOOCTheme

        'try to get theme with this iD
        liTheme = TORTERIOArray.Theme_GetByID(pThemes, ThemeID)
        If Not liTheme Is Nothing Then
            'get the oocobjects from this theme by given point
            retVal = liTheme.GeomObjects.GetElementsByPoint(liTheme, Pnt)
        Else
            retVal = Nothing
            TORTERIOMessaging.MessageAdd2("Wrong ThemeID '" & ThemeID.ToString & "'", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

        GetElementsByPoint = retVal
    End Function

    ''' <summary>
    ''' Alle OOCGeom mit der gefundenen Koordinate Pnt in allen OOCTheme zurückgeben
    ''' </summary>
    ''' <param name="Pnt">zu suchende Koordinate</param>
    ''' <returns>alle gefundenen Elemente</returns>
    Public Function GetElementsByPoint(ByRef Pnt As OOCGeomBaseXYZR, Optional getAllObjects As Boolean = False) As TORTERIOArray
        Dim retVal_Theme As New TORTERIOArray
        Dim retVal_Total As New TORTERIOArray
        Dim Theme As cOOCTheme

        On Error GoTo Error_Handler

        GetElementsByPoint = Nothing

        For Each Theme In pThemes
            If Not Theme.GeomObjects Is Nothing AndAlso Theme.GeomObjects.Count > 0 Then
                ' getAllObjects is honoured for every Geom theme, GIS-controlled or not. Without
                ' it, GIS-controlled and non-Geom themes use the plain point search, and other
                ' Geom themes use the full search with False.
                If Theme.Type = OOCThemeTypes.Polygon AndAlso getAllObjects Then
                    retVal_Theme = Theme.GeomObjects.GetAllElementsByPoint(Theme, Pnt, True)
                Else
                    'If the theme is gis theme or gis controller. Eecute GetAllElementsByPoint for GIS Arrays.
                    If Theme.IsGisControlled OrElse Theme.Type <> OOCThemeTypes.Polygon Then
                        retVal_Theme = Theme.GeomObjects.GetElementsByPoint(Theme, Pnt)
                    Else
                        retVal_Theme = Theme.GeomObjects.GetAllElementsByPoint(Theme, Pnt, getAllObjects)
                    End If
                End If

                If Not retVal_Theme Is Nothing AndAlso retVal_Theme.Count > 0 Then
                    Call TORTERIOArray.ArrayAdd(retVal_Total, retVal_Theme)
                End If
            End If
        Next

        ' Nothing rather than an empty array is returned when no theme has a hit, and also on any
        ' error.
        If retVal_Total.Count > 0 Then
            GetElementsByPoint = retVal_Total
        End If

Error_Handler:
        If Err.Number <> 0 Then
            GetElementsByPoint = Nothing
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Alle OOCGeom innerhalb des angegebenen Polygons in allen OOCTheme
    ''' </summary>
    ''' <param name="PolyPnts">List of 3D Points</param>
    ''' <param name="crossing">TRUE: Element crossing the Polygon is als result
    ''' FALSE: Element within Polygon is als result.</param>
    Public Function GetElementsByPoly(ByRef PolyPnts As TORTERIOArray, ByVal crossing As Boolean) As TORTERIOArray
        Dim retVal As New TORTERIOArray
        Dim retVal_Theme As TORTERIOArray
        Dim Theme As cOOCTheme

        ' At least three points are needed for a polygon. With fewer, a message is posted and an
        ' empty array, not Nothing, is returned.
        If (Not PolyPnts Is Nothing) AndAlso (PolyPnts.Count > 2) Then
            For Each Theme In pThemes
                If Not Theme.GeomObjects Is Nothing AndAlso Theme.GeomObjects.Count > 0 Then

                    If crossing Then
                        retVal_Theme = Theme.GeomObjects.GetObjsByPolygonCrossing(PolyPnts)
                    Else
                        retVal_Theme = Theme.GeomObjects.GetObjsByPolygon(PolyPnts)
                    End If

                    If Not retVal_Theme Is Nothing AndAlso retVal_Theme.Count > 0 Then
                        Call TORTERIOArray.ArrayAdd(retVal, retVal_Theme)
                    End If
                End If
            Next
        Else
            'Show error message
            Call TORTERIOMessaging.MessageAdd2("Keine oder zuwenige Punkte fuer PolyPnts angegeben", Nothing, TORTERIOMessaging.MsgTypes.AllError, False, Nothing)
        End If

        GetElementsByPoly = retVal
    End Function

    ''' <summary>
    ''' Alle OOCGeom innerhalb des angegebenen Polygons
    ''' </summary>
    ''' <param name="PolyPnts">List of 3D Points</param>
    ''' <param name="Theme">OOCTheme that defines the elements returned</param>
    ''' <param name="crossing">TRUE: Element crossing the Polygon is als result
    ''' FALSE: Element within Polygon is als result.</param>
    Public Function GetElementsByPoly(ByRef PolyPnts As TORTERIOArray, ByRef Theme As cOOCTheme, ByVal crossing As Boolean) As TORTERIOArray
        Dim retVal As New TORTERIOArray
        Dim retVal_Theme As TORTERIOArray

        If (Not PolyPnts Is Nothing) AndAlso (PolyPnts.Count > 2) Then

            ' Theme itself is not checked for Nothing before GeomObjects is read.
            If Not Theme.GeomObjects Is Nothing AndAlso Theme.GeomObjects.Count > 0 Then

                If crossing Then
                    retVal_Theme = Theme.GeomObjects.GetObjsByPolygonCrossing(PolyPnts)
                Else
                    retVal_Theme = Theme.GeomObjects.GetObjsByPolygon(PolyPnts)
                End If

                If Not retVal_Theme Is Nothing AndAlso retVal_Theme.Count > 0 Then
                    Call TORTERIOArray.ArrayAdd(retVal, retVal_Theme)
                End If
            End If
        Else
            'Show error message
            Call TORTERIOMessaging.MessageAdd2("Keine oder zuwenige Punkte fuer PolyPnts angegeben", Nothing, TORTERIOMessaging.MsgTypes.AllError, False, Nothing)
        End If

        GetElementsByPoly = retVal
    End Function

    ''' <summary>
    ''' Eine Formel per JavaScript auswerten
    ''' </summary>
    ''' <param name="FormulaStr">auszuwertende Formel</param>
    ''' <param name="OOCAttributes">Attribute des Elements</param>
    ''' <param name="Pnt">Bezugspunkt</param>
    ''' <param name="OOCDispRepScale">Darstellungsmassstab</param>
    ''' <returns>Ergebnis der Formel</returns>
    Public Function OOCFormulaEvalJS(ByVal FormulaStr As String, ByRef OOCAttributes As Collection, ByVal Pnt As OOCGeomBaseXYZR, ByVal OOCDispRepScale As Double) As String
        OOCFormulaEvalJS = M_FormulaEvalJS.OOCFormulaEval(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale, Me, False)
    End Function

    ''' <summary>
    ''' Einen Punkt innerhalb des angegebenen Polygons ermitteln
    ''' </summary>
    ''' <param name="Verts">Punkte des Polygons</param>
    ''' <returns>Punkt im Polygon</returns>
    Public Function GetPointInPolygon(ByVal Verts As TORTERIOArray) As OOCGeomBaseXYZR
        GetPointInPolygon = M_Math.GetPointInPoly(Verts, 0)
    End Function

    ''' <summary>
    ''' Den Umring eines Polygons an den Stellen teilen, an denen benachbarte Elemente anliegen
    ''' </summary>
    ''' <param name="verts">Punkte des Polygons</param>
    ''' <param name="themeIDs">IDs der zu durchsuchenden OOCTheme</param>
    ''' <param name="attributeCols">Attribute, die die Nachbarn erfuellen muessen</param>
    ''' <param name="Keys2Exclude">durch Semikolon getrennte Keys der zu ignorierenden Elemente</param>
    ''' <returns>Liste der freien Teilstuecke</returns>
    Public Function SplitPolyByNeighbourV02(ByVal verts As TORTERIOArray, ByVal themeIDs As TORTERIOArray, ByVal attributeCols As TORTERIOArray, Optional ByVal Keys2Exclude As String = "") As TORTERIOArray
        Dim retVal As TORTERIOArray
        Dim themeList As List(Of cOOCTheme)
        Dim excludeKeys As StringCollection
        Dim parts As TORTERIOArray
        Dim startsAtFirst As Boolean
        Dim currentPart As TORTERIOArray
        Dim themeID As Integer
        Dim keys() As String
        Dim key As String
        Dim i As Integer
        Dim pnt1, pnt2, midPnt As OOCGeomBaseXYZR
        Dim found As Boolean
        Dim liTheme As cOOCTheme
        Dim foundElements As TORTERIOArray

        Try
            themeList = New List(Of cOOCTheme)
            For Each themeID In themeIDs
                ' An unknown theme ID adds Nothing to the list. The lookup below then throws, and
                ' the whole call returns Nothing.
                themeList.Add(TORTERIOArray.Theme_GetByID(pThemes, themeID))
            Next

            excludeKeys = Nothing
            If Keys2Exclude <> String.Empty Then
                excludeKeys = New StringCollection
                keys = Keys2Exclude.Split(";".ToCharArray())
                For Each key In keys
                    excludeKeys.Add(key)
                Next
            End If

            parts = New TORTERIOArray
            startsAtFirst = False
            currentPart = Nothing
            ' Each edge verts(i) to verts(i+1) is tested, verts.Count-1 edges in all. The closing
            ' edge is covered only when the last vertex repeats the first. Fewer than two vertices
            ' give no edges and an empty result.
            For i = 0 To verts.Count - 2
                pnt1 = CType(verts(i), OOCGeomBaseXYZR)
                pnt2 = CType(verts(i + 1), OOCGeomBaseXYZR)
                ' Only the edge midpoint is probed. An edge counts as occupied when its midpoint
                ' lies on any segment of a neighbour, even if the neighbour covers just part of
                ' the edge.
                midPnt = M_Math.GetMidPoint(pnt1, pnt2)
                found = False
                For Each liTheme In themeList
                    foundElements = liTheme.GeomObjects.TreeGetElementsByPoint(midPnt)
                    If Not foundElements Is Nothing Then
                        For Each geom As OOCGeomBase In foundElements
                            ' Elements whose key is in Keys2Exclude, elements with fewer than two
                            ' vertices, and elements failing the attribute match never count as
                            ' occupying the edge.
                            If excludeKeys Is Nothing OrElse Not excludeKeys.Contains(geom.Key) Then
                                If geom.Vertizes.Count > 1 Then
                                    If M_Math.MatchAttributeColAr(attributeCols, geom.Attributes) Then
                                        For vertIdx As Integer = 0 To geom.Vertizes.Count - 2
                                            If M_Math.PointOnLine(CType(geom.Vertizes(vertIdx), OOCGeomBaseXYZR), CType(geom.Vertizes(vertIdx + 1), OOCGeomBaseXYZR), midPnt) Then
                                                found = True
                                                ' Exit For leaves only the innermost loop, so found
                                                ' is checked again at each level to stop the
                                                ' segment, element and theme loops in turn.
                                                Exit For
                                            End If
                                        Next
                                        If found Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If found Then
                            Exit For
                        End If
                    End If
                Next

                ' A free edge extends the current run, and the first edge of a run also
                ' contributes its start point. So a run of n edges holds n+1 points.
                If Not found Then
                    If currentPart Is Nothing Then
                        If i = 0 Then startsAtFirst = True
                        currentPart = New TORTERIOArray
                        currentPart.Add(pnt1)
                    End If
                    currentPart.Add(pnt2)
                Else
                    ' An occupied edge closes the open run; consecutive occupied edges add
                    ' nothing.
                    If Not currentPart Is Nothing Then
                        parts.Add(currentPart)
                        currentPart = Nothing
                    End If
                End If
            Next

            If Not currentPart Is Nothing Then
                If parts.Count > 0 Then
                    Dim firstPnt As OOCGeomBaseXYZR = CType(CType(parts(0), TORTERIOArray)(0), OOCGeomBaseXYZR)
                    Dim lastPnt As OOCGeomBaseXYZR = CType(currentPart(currentPart.Count - 1), OOCGeomBaseXYZR)
                    ' The trailing run is joined to the first part only when its last point lies
                    ' at 2D distance exactly 0 from the first point of parts(0). Any small offset
                    ' keeps them as separate parts.
                    If M_Math.GetDist2d(firstPnt, lastPnt) > 0 Then
                        parts.Add(currentPart)
                    Else
                        ' Example: ring A,B,C,D,A with only edge B-C occupied gives parts [A,B]
                        ' and an open run [C,D,A]. The run without its last point is inserted in
                        ' front, giving [C,D,A,B].
                        For insertIdx As Integer = 0 To currentPart.Count - 2
                            CType(parts(0), TORTERIOArray).Insert(insertIdx, currentPart(insertIdx))
                        Next
                    End If
                Else
                    parts.Add(currentPart)
                End If
            End If
            retVal = parts
        Catch ex As Exception
            retVal = Nothing
        End Try

        SplitPolyByNeighbourV02 = retVal
    End Function

    ''' <summary>
    ''' Den Umring eines Polygons an den Stellen teilen, an denen benachbarte Elemente anliegen
    ''' </summary>
    ''' <param name="verts">Punkte des Polygons</param>
    ''' <param name="themeIDs">IDs der zu durchsuchenden OOCTheme</param>
    ''' <param name="attributeCols">Attribute, die die Nachbarn erfuellen muessen</param>
    ''' <param name="Keys2Exclude">durch Semikolon getrennte Keys der zu ignorierenden Elemente</param>
    ''' <returns>Liste der freien Teilstuecke</returns>
    Public Function SplitPolyByNeighbour(ByVal verts As TORTERIOArray, ByVal themeIDs As TORTERIOArray, ByVal attributeCols As TORTERIOArray, Optional ByVal Keys2Exclude As String = "") As TORTERIOArray
        Dim retVal As TORTERIOArray
        Dim themeList As List(Of cOOCTheme)
        Dim excludeKeys As StringCollection
        Dim parts As TORTERIOArray
        Dim startsAtFirst As Boolean
        Dim currentPart As TORTERIOArray
        Dim themeID As Integer
        Dim keys() As String
        Dim key As String
        Dim i As Integer
        Dim pnt1, pnt2, midPnt As OOCGeomBaseXYZR
        Dim found As Boolean
        Dim liTheme As cOOCTheme
        Dim foundElements As TORTERIOArray

        Try
            themeList = New List(Of cOOCTheme)
            For Each themeID In themeIDs
                themeList.Add(TORTERIOArray.Theme_GetByID(pThemes, themeID))
            Next

            excludeKeys = Nothing
            If Keys2Exclude <> String.Empty Then
                excludeKeys = New StringCollection
                keys = Keys2Exclude.Split(";".ToCharArray())
                For Each key In keys
                    excludeKeys.Add(key)
                Next
            End If

            parts = New TORTERIOArray
            startsAtFirst = False
            currentPart = Nothing
            ' Same edge walk as SplitPolyByNeighbourV02; the two differ only in how the trailing
            ' run is joined to the first part.
            For i = 0 To verts.Count - 2
                pnt1 = CType(verts(i), OOCGeomBaseXYZR)
                pnt2 = CType(verts(i + 1), OOCGeomBaseXYZR)
                midPnt = M_Math.GetMidPoint(pnt1, pnt2)
                found = False
                For Each liTheme In themeList
                    foundElements = liTheme.GeomObjects.TreeGetElementsByPoint(midPnt)
                    If Not foundElements Is Nothing Then
                        For Each geom As OOCGeomBase In foundElements
                            If excludeKeys Is Nothing OrElse Not excludeKeys.Contains(geom.Key) Then
                                If geom.Vertizes.Count > 1 Then
                                    If M_Math.MatchAttributeColAr(attributeCols, geom.Attributes) Then
                                        For vertIdx As Integer = 0 To geom.Vertizes.Count - 2
                                            If M_Math.PointOnLine(CType(geom.Vertizes(vertIdx), OOCGeomBaseXYZR), CType(geom.Vertizes(vertIdx + 1), OOCGeomBaseXYZR), midPnt) Then
                                                found = True
                                                Exit For
                                            End If
                                        Next
                                        If found Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If found Then
                            Exit For
                        End If
                    End If
                Next

                If Not found Then
                    If currentPart Is Nothing Then
                        If i = 0 Then startsAtFirst = True
                        currentPart = New TORTERIOArray
                        currentPart.Add(pnt1)
                    End If
                    currentPart.Add(pnt2)
                Else
                    If Not currentPart Is Nothing Then
                        parts.Add(currentPart)
                        currentPart = Nothing
                    End If
                End If
            Next

            If Not currentPart Is Nothing Then
                ' Here the trailing run, less its last point (a ring's start, which opens the first
                ' part), is put in front of the first part whenever the first edge was free, without
                ' checking that the two runs meet. So an open line whose first and last edges are
                ' both free gets its ends joined and loses its end point.
                If startsAtFirst AndAlso parts.Count > 0 Then
                    For insertIdx As Integer = 0 To currentPart.Count - 2
                        CType(parts(0), TORTERIOArray).Insert(insertIdx, currentPart(insertIdx))
                    Next
                Else
                    parts.Add(currentPart)
                End If
            End If
            retVal = parts
        Catch ex As Exception
            retVal = Nothing
        End Try

        SplitPolyByNeighbour = retVal
    End Function

    ''' <summary>
    ''' Die Flaechenbilanz der angegebenen OOCTheme in die Datenbank schreiben
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ThemeID">ID der OOCTheme</param>
    ''' <param name="DatabasePath">Pfad der Datenbank</param>
    Public Function GetAreaBalance(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal DatabasePath As String) As String
        Dim dbAdapter As New OleDbDataAdapter
        Dim dbDataSet As New DataSet
        Dim dbCommand As New OleDbCommand
        ' The Jet 4.0 OLE DB provider exists only for 32-bit processes, so this call needs the
        ' host running as 32-bit.
        Dim dbConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DatabasePath)
        Dim dbTransaction As OleDbTransaction = Nothing
        Dim sqlStr As String
        Dim areaBalances As Collection
        ' The theme lookup runs before On Error is set, so a failure there reaches the caller.
        Dim liTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)

        GetAreaBalance = ""
        On Error GoTo Error_Handler
        If Not liTheme Is Nothing Then
            areaBalances = liTheme.AreaBalance
            If Not areaBalances Is Nothing AndAlso areaBalances.Count > 0 Then
                dbConnection.Open()
                dbCommand = dbConnection.CreateCommand()
                dbTransaction = dbConnection.BeginTransaction()
                dbCommand.Transaction = dbTransaction
                ' Every row of T_AREABALANCE is deleted before inserting, so the table holds only
                ' this theme's balance. With no theme or an empty balance the delete is skipped
                ' and the previous rows stay.
                sqlStr = "DELETE * FROM T_AREABALANCE"
                dbCommand.CommandText = sqlStr
                dbAdapter.InsertCommand = dbCommand
                dbCommand.ExecuteNonQuery()
                For Each balanceItem As cAreaBalance In areaBalances
                    ' Values are concatenated into the SQL. OoCKeyDB is quoted as text; AreaSumDB
                    ' goes in unquoted and must render as a Jet numeric literal.
                    sqlStr = "INSERT INTO T_AREABALANCE (F_OoCObjectID,F_Area) VALUES ('" & balanceItem.OoCKeyDB & "'," & balanceItem.AreaSumDB & ");"
                    dbCommand.CommandText = sqlStr
                    dbAdapter.InsertCommand = dbCommand
                    dbCommand.ExecuteNonQuery()
                Next
                dbTransaction.Commit()
                dbConnection.Close()
            End If
        End If

' The delete and the inserts run in one transaction. If one fails, they are rolled back, the
' connection is closed and the error text is returned; without an error the result is "".
Error_Handler:
        If Err.Number <> 0 Then
            GetAreaBalance = Err.Description
            If Not dbTransaction Is Nothing Then dbTransaction.Rollback()
            dbConnection.Close()
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Die Flaechensumme eines OOC-Objekts aus der Flaechenbilanz der angegebenen OOCTheme ermitteln
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ThemeID">ID der OOCTheme</param>
    ''' <param name="OOCObjectID">ID des OOC-Objekts</param>
    ''' <returns>Flaechensumme</returns>
    Public Function GetAreaBalance(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal OOCObjectID As Integer) As Double
        Dim retVal As Double = 0
        Dim liTheme As cOOCTheme
        Dim areaBalances As Collection

        Try
            liTheme = pThemes.Theme_GetByID(ThemeID)
            If Not liTheme Is Nothing Then
                areaBalances = liTheme.AreaBalance
                If Not areaBalances Is Nothing AndAlso areaBalances.Count > 0 Then
                    For Each balanceItem As cAreaBalance In areaBalances
                        ' Keys are matched as "TORTERIOKey_" plus the ID, e.g. ID 42 gives
                        ' "TORTERIOKey_42", and the first match wins. No match, no theme and
                        ' errors all give 0.
                        If balanceItem.OoCKey = "TORTERIOKey_" & OOCObjectID.ToString Then
                            retVal = balanceItem.AreaSum
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Flächensummierung (OOCObjectID = '" & OOCObjectID.ToString & ")", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        GetAreaBalance = retVal
    End Function

    ''' <summary>
    ''' Die Nettoflaechen aller Polygone eines OOC-Objekts summieren, optional gefiltert per Formel
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ThemeID">ID der OOCTheme</param>
    ''' <param name="OOCObjectID">ID des OOC-Objekts</param>
    ''' <param name="FilterFormulaStr">Filterformel, die "TRUE" liefern muss</param>
    ''' <returns>Flaechensumme</returns>
    Public Function GetAreaBalance(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal OOCObjectID As Integer, ByVal FilterFormulaStr As String) As Double
        Dim retVal As Double = 0
        Dim liTheme As cOOCTheme

        Try
            liTheme = pThemes.Theme_GetByID(ThemeID)
            If Not liTheme Is Nothing AndAlso liTheme.Type = OOCThemeTypes.Polygon Then
                Debug.Print("Start Bilanz for OOCObjID: " & OOCObjectID.ToString)
                ' For Each casts every element to OOCGeomPoly, and each must carry the
                ' TORTERIOKey_OOCObjectID attribute. Otherwise an exception ends the loop, and the
                ' sum collected so far is returned, since retVal is not reset in the Catch.
                For Each polyGeom As OOCGeomPoly In liTheme.GeomObjects
                    ' IDs are compared as strings, so an attribute value of 42 matches OOCObjectID
                    ' 42 whatever the attribute's numeric type.
                    If CType(polyGeom.Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value.ToString = OOCObjectID.ToString Then
                        If Not FilterFormulaStr Is Nothing AndAlso FilterFormulaStr.Length > 0 Then
                            Dim filterResult As String
                            filterResult = M_FormulaEvalJS.OOCFormulaEval(FilterFormulaStr, polyGeom.Attributes, Nothing, 0, Me, False)
                            ' A polygon counts only when the formula result equals "TRUE",
                            ' ignoring case. Any other result, including an empty one, excludes
                            ' it.
                            If Not filterResult Is Nothing AndAlso filterResult.Length > 0 AndAlso filterResult.ToUpper = "TRUE" Then
                                ' Net area is summed, not the gross Area.
                                retVal += polyGeom.AreaNetto
                            End If
                        Else
                            retVal += polyGeom.AreaNetto
                            Debug.Print("Netto: " & CStr(polyGeom.AreaNetto) & "---Brutto: " & CStr(polyGeom.Area))
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Flächensummierung (OOCObjectID = '" & OOCObjectID.ToString & ", FilterFormulaStr = '" & FilterFormulaStr & "')", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        GetAreaBalance = retVal
    End Function

    ''' <summary>
    ''' Die ExternalIDs aller Elemente der angegebenen OOCTheme ermitteln, die den Filterkriterien entsprechen
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ThemeID">ID der OOCTheme</param>
    ''' <param name="AreaU">Obergrenze der Flaeche (-1 = keine)</param>
    ''' <param name="AreaL">Untergrenze der Flaeche (-1 = keine)</param>
    ''' <param name="OoCObjectIDs">IDs der OOC-Objekte</param>
    ''' <returns>ExternalIDs der gefundenen Elemente</returns>
    Public Function GetGISElementsByProp(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal AreaU As Double, ByVal AreaL As Double, ByRef OoCObjectIDs() As Long) As Long()
        Dim liTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
        Dim searchAttr As TORTERIOAttribute
        Dim checkIDs As Boolean = False
        Dim checkAreaL As Boolean = False
        Dim checkAreaU As Boolean = False
        Dim isMatch As Boolean = True

        ' The ID filter is switched on when the array holds at least one ID. Nothing leaves all
        ' elements unfiltered by ID.
        If Not OoCObjectIDs Is Nothing AndAlso OoCObjectIDs.GetUpperBound(0) >= 0 Then
            checkIDs = True
        End If
        ' -1 means "no bound". Set bounds are inclusive: an area equal to AreaL or AreaU still
        ' matches.
        If AreaL <> -1 Then
            checkAreaL = True
        End If
        If AreaU <> -1 Then
            checkAreaU = True
        End If

        ' Slot 0 is never filled and stays 0, and matches are appended from index 1. So the result
        ' always has at least one entry, and a caller must skip the first. With no theme, a
        ' non-Geom theme or no match, the result is the one-element array {0}.
        ReDim GetGISElementsByProp(0)
        ' With Resume Next a failing statement is skipped and execution carries on with the next
        ' one, so an error while testing one element does not stop the scan.
        On Error Resume Next
        If Not liTheme Is Nothing Then
            Select Case liTheme.Type
                Case OOCThemeTypes.Polygon
                    For Each geom As OOCGeomBase In liTheme.GeomObjects
                        isMatch = True
                        If checkIDs Then
                            ' An element passes if its attributes match one of the listed IDs; the
                            ' loop stops at the first match.
                            isMatch = False
                            For Each objectID As Long In OoCObjectIDs
                                searchAttr = New TORTERIOAttribute("TORTERIOKey_OOCObjectID", objectID)
                                If M_Math.MatchAttributes(geom.Attributes, searchAttr) Then
                                    isMatch = True
                                    Exit For
                                End If
                            Next
                        End If
                        If checkAreaL And isMatch Then
                            If geom.Area < AreaL Then
                                isMatch = False
                            End If
                        End If
                        If checkAreaU And isMatch Then
                            If geom.Area > AreaU Then
                                isMatch = False
                            End If
                        End If
                        If isMatch Then
                            ReDim Preserve GetGISElementsByProp(GetGISElementsByProp.GetUpperBound(0) + 1)
                            GetGISElementsByProp.SetValue(geom.ExternalID, GetGISElementsByProp.GetUpperBound(0))
                        End If
                    Next
            End Select
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Die Richtung des Elements mit der angegebenen ExternalID in allen OOCTheme umkehren
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ExternalID">ExternalID des Elements</param>
    Public Function GeomReverseDirection(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
        Dim retVal As Integer
        Dim geom As OOCGeomBase

        ' Every theme holding an element with this ExternalID has it reversed and redrawn. The
        ' result is always 0.
        For Each liTheme As cOOCTheme In pThemes
            geom = liTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
            If Not geom Is Nothing Then
                geom.ReverseVertizes()
                EventStarter_GeomDraw(MsgID, geom, 1, False)
            End If
        Next

        GeomReverseDirection = retVal
    End Function

    ''' <summary>
    ''' Die Richtung des Elements mit der angegebenen ExternalID in der angegebenen OOCTheme umkehren
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ThemeID">ID der OOCTheme</param>
    ''' <param name="ExternalID">ExternalID des Elements</param>
    Public Function GeomReverseDirection(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
        Dim retVal As Integer
        Dim geom As OOCGeomBase
        Dim liTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)

        If Not liTheme Is Nothing Then
            geom = liTheme.GeomObjects.Geom_GetByExternalID(ExternalID)
            ' Unlike the all-themes overload, this one raises no draw event. The result is always
            ' 0.
            If Not geom Is Nothing Then geom.ReverseVertizes()
        End If

        GeomReverseDirection = retVal
    End Function

    ''' <summary>
    ''' Einen GIS-Bogen an der angegebenen Stelle in zwei Boegen teilen
    ''' </summary>
    ''' <param name="MsgID">Nachricht</param>
    ''' <param name="ThemeID">ID der OOCTheme</param>
    ''' <param name="ExternalID">ExternalID des Bogens</param>
    ''' <param name="Pnt1">erster Schnittpunkt</param>
    ''' <param name="Pnt2">zweiter Schnittpunkt (Nothing = wie Pnt1)</param>
    ''' <returns>0 = OK, -1 = Fehler</returns>
    Public Function GISArcCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeomBaseXYZR) As Integer
        On Error GoTo Error_Handler
        Dim orgArc, newArc As OOCGeomArc
        Dim liTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)

        If Not liTheme Is Nothing Then
            orgArc = CType(liTheme.GeomObjects.Geom_GetByExternalID(ExternalID), OOCGeomArc)
            If Not orgArc Is Nothing Then
                ' The new arc gets a new negative ID, as new objects do.
                newArc = New OOCGeomArc(liTheme, -GetNewObjID(), New TORTERIOArray, orgArc.Attributes)
                ' Without Pnt2 the cut is made at a single point; the copy takes only X, Y and Z
                ' from Pnt1.
                If Pnt2 Is Nothing Then
                    Pnt2 = New OOCGeomBaseXYZR(Pnt1.X, Pnt1.Y, Pnt1.Z)
                End If
                ' The new arc is added only when LineCut reports 1; otherwise nothing is added to
                ' the theme.
                If M_Math.LineCut(orgArc.Vertizes, newArc.Vertizes, Pnt1, Pnt2) = 1 Then
                    liTheme.GeomObjects.Add(newArc)
                    ' Both arcs are re-indexed in the spatial tree because the cut changes
                    ' orgArc's extent too. Annotations within both resulting extents are then
                    ' reset.
                    liTheme.GeomObjects.TreeUpdateElement(orgArc)
                    liTheme.GeomObjects.TreeUpdateElement(newArc)
                    M_Math.ResetAnnsByArea(liTheme, CType(orgArc.Extents(0), OOCGeomBaseXYZR), CType(orgArc.Extents(1), OOCGeomBaseXYZR))
                    M_Math.ResetAnnsByArea(liTheme, CType(newArc.Extents(0), OOCGeomBaseXYZR), CType(newArc.Extents(1), OOCGeomBaseXYZR))
                    orgArc.IsChanged = True
                    EventStarter_GeomDraw(MsgID, orgArc, 1, False)
                    newArc.IsNew = True
                    EventStarter_GeomDraw(MsgID, newArc, 1, False)
                Else
                    newArc = Nothing
                End If
            End If
        End If

' 0 is returned on success, and also when the theme or arc is not found or the cut fails. -1 is
' returned only on an error, e.g. when the element with that ID is not an OOCGeomArc.
Error_Handler:
        If Err.Number <> 0 Then
            GISArcCut = -1
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

#End Region

End Class
End Namespace
