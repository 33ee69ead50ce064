' Joins loose segments, given as parallel lists of start and end points, into closed point rings.
' GenerateClosedPolys grows one chain at a time by finding a segment whose start or end matches
' the chain's last point, then appends that segment's other point. When nothing matches, the chain
' counts as closed and a new one starts. Finished rings go through KilldoublePoints,
' KillDoubleAreasVert and SelfCut before they are returned. The other functions pull sub-loops out
' of a vertex list, sum path lengths, drop polygons found inside others, and fire redraw events
' for geometries with an empty local file name.
Option Explicit On

Imports System.Math

Namespace OOCKernel
Partial Public Module M_Math
    ''' <summary>
    ''' Empties both caller lists, because segments are removed as they are used. SPoints.Item(ic)
    ''' and EPoints.Item(ic) form one segment, so the lists must be the same length. An empty list
    ''' throws inside the Try and gives Nothing. Example: segments A-B, C-B, C-A give the chain A,
    ''' B, then C (matched through C-B's end), then A (matched through C-A's start).
    ''' </summary>
    Public Function GenerateClosedPolys(ByVal SPoints As TORTERIOArray, ByVal EPoints As TORTERIOArray) As TORTERIOArray
        Try
            Dim ModifySPoints As Boolean
            Dim ClosedPolys As New TORTERIOArray
            Dim TempPoints As New TORTERIOArray
            TempPoints.Add(SPoints.Item(0))
            SPoints.RemoveAt(0)
            TempPoints.Add(EPoints.Item(0))
            EPoints.RemoveAt(0)
            Do While SPoints.Count > 0
                ModifySPoints = False
                ' Exit For is required after a match because the lists have just shrunk and the
                ' index no longer lines up.
                For ic = 0 To SPoints.Count - 1
                    If CmpPoint(TempPoints.Item(TempPoints.Count - 1), SPoints.Item(ic)) Then
                        SPoints.RemoveAt(ic)
                        ' SPoints has already lost index ic, but EPoints has not, so
                        ' EPoints.Item(ic) is still the partner point of the matched segment.
                        TempPoints.Add(EPoints.Item(ic))
                        EPoints.RemoveAt(ic)
                        ModifySPoints = True
                        Exit For
                    ElseIf CmpPoint(TempPoints.Item(TempPoints.Count - 1), EPoints.Item(ic)) Then
                        EPoints.RemoveAt(ic)
                        TempPoints.Add(SPoints.Item(ic))
                        SPoints.RemoveAt(ic)
                        ModifySPoints = True
                        Exit For
                    End If
                Next
                If Not ModifySPoints Then 'Shape geschlossen
                    Dim ClosedPoly As TORTERIOArray = KilldoublePoints(TempPoints, False)
                    If ClosedPoly IsNot Nothing Then
                        If ClosedPoly.Count > 2 Then ClosedPolys.Add(KilldoublePoints(ClosedPoly, False))
                    End If
                    TempPoints = New TORTERIOArray
                    If SPoints.Count > 0 Then
                        TempPoints.Add(SPoints.Item(0))
                        SPoints.RemoveAt(0)
                        TempPoints.Add(EPoints.Item(0))
                        EPoints.RemoveAt(0)
                    End If
                End If
            Loop
            ' The last chain never reaches the no-match branch, because the loop ends when SPoints
            ' empties, so it is closed here.
            Dim LastClosedPoly As TORTERIOArray = KilldoublePoints(TempPoints, False)
            If LastClosedPoly IsNot Nothing Then
                If LastClosedPoly.Count > 2 Then ClosedPolys.Add(KilldoublePoints(LastClosedPoly, False))
            End If
            ' Can return Nothing, which the next check handles.
            ClosedPolys = KillDoubleAreasVert(ClosedPolys, Nothing, Nothing)
            Dim FinalClosedPolys As New TORTERIOArray
            If ClosedPolys IsNot Nothing AndAlso ClosedPolys.Count > 0 Then
                For Each ClosedPoly As TORTERIOArray In ClosedPolys
                    Dim SelfCuttedPoly As TORTERIOArray = SelfCut(ClosedPoly)
                    If SelfCuttedPoly IsNot Nothing AndAlso SelfCuttedPoly.Count > 0 Then 'Selbstüberschneidung, mehrere gültige Flächen
                        For Each SmallPoly As TORTERIOArray In SelfCuttedPoly
                            ' Keeps only the pieces of a self-crossing ring whose area is above
                            ' the geometric tolerance.
                            If CalcArea(SmallPoly) > MABaseApp.GeomTolerance Then FinalClosedPolys.Add(SmallPoly)
                        Next
                    Else 'valide Fläche
                        FinalClosedPolys.Add(ClosedPoly)
                    End If
                Next
            Else
                ' The result is Nothing, not an empty list, when no ring survives.
                FinalClosedPolys = Nothing
            End If
            Return FinalClosedPolys
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Skips the first and last vertex. For every later vertex ie that matches vertex ia, it copies
    ''' vertices ia to ie inclusive, so each result starts and ends on the same point. Example: P0,
    ''' A, B, C, A, P5 gives [A, B, C, A].
    ''' </summary>
    Public Function GetLoopsFromPoly(ByVal Vertizes As TORTERIOArray) As TORTERIOArray
        Dim RetVal As New TORTERIOArray
        For ia As Integer = 1 To Vertizes.Count - 2
            For ie As Integer = ia To Vertizes.Count - 2
                If ie <> ia Then
                    If CmpPoint(Vertizes.Item(ia), Vertizes.Item(ie)) Then 'Schleife
                        Dim TempPoly As New TORTERIOArray
                        For s = ia To ie
                            TempPoly.Add(Vertizes.Item(s))
                        Next
                        ' When ie = ia + 1 the run is just the two matching points, so it is
                        ' dropped.
                        If TempPoly.Count > 2 Then
                            RetVal.Add(TempPoly)
                        End If
                    End If
                End If
            Next
        Next
        Return RetVal
    End Function
    ''' <summary>
    ''' Adds no closing segment, so a ring needs its first point repeated at the end. With fewer
    ''' than two vertices the result is 0.
    ''' </summary>
    Public Function GetUmfang(ByVal Verts As TORTERIOArray) As Double
        Dim tUmfang As Double = 0.0
        For d As Integer = 0 To Verts.Count - 2
            tUmfang += GetDist2d(Verts.Item(d), Verts.Item(d + 1))
        Next
        Return tUmfang
    End Function
    Public Function removechildsfromList(ByVal tpolys As TORTERIOArray) As TORTERIOArray
        If tpolys IsNot Nothing AndAlso tpolys.Count > 0 Then
            Dim RetVal As New TORTERIOArray
            ' Every element must be an OOCGeomPoly. An item is kept only if AreaInArea is false
            ' for every polygon in the list, and that list includes the item itself.
            For Each item As OOCKernel.OOCGeom.OOCGeomPoly In tpolys
                Dim parent As Boolean = False
                For Each poly As OOCKernel.OOCGeom.OOCGeomPoly In tpolys
                    If AreaInArea(poly.Vertizes, item.Vertizes, Nothing) Then
                        parent = True
                        Exit For
                    End If
                Next
                If Not parent Then
                    RetVal.Add(item)
                End If
            Next
            Return RetVal
        Else
            ' A Nothing or empty list is returned unchanged.
            Return tpolys
        End If
    End Function
    Public Sub TempCheckBPL()
        For Each Theme As OOCKernel.cOOCTheme In MABaseApp.Themes
            For Each Geom As OOCKernel.OOCGeom.OOCGeomBase In Theme.GeomObjects
                Dim FuncCall As Boolean = False
                ' A geometry whose local file name attribute is empty is drawn one by one.
                If CType(Geom.Attributes("TORTERIOKey_FileNameLocal"), TORTERIOAttribute).Value.ToString = String.Empty Then
                    FuncCall = True
                End If
                If FuncCall Then
                    MABaseApp.EventStarter_GeomDraw(New OOCKernelMessage(), Geom, 1, True)
                End If
            Next
            ' Called once per theme, after that theme's single draws.
            MABaseApp.Eventstarter_DrawBufferedGeoms(New OOCKernelMessage(), 1)
        Next
    End Sub
End Module
End Namespace
