' Builds closed polygons from boundary segments and merges point outlines. Both
' GenerateVirtualChilds overloads collect the segments GetFreeLinesFromPoly returns, remove
' repeats through KillDoubleLines and EqualLineExists, and pass the start and end lists to
' GenerateClosedPolys; any exception makes them return Nothing. Segments travel as two parallel
' TORTERIOArray lists where index i of each forms one segment, so both lists must stay the same
' length. AreaConnect2 merges two outlines through AreaConnect3 and then removes spikes from the
' result, while the remaining methods test a point against bounding lines and mark annotations in
' a box as changed.
Imports System.Math
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Module M_Math


#Region "Area & lines"

    ''' <summary>
    ''' Removes repeated segments and keeps the first occurrence in input order; a segment and its
    ''' reverse count as equal, so A-B followed by B-A leaves only A-B. Both ByRef arguments are
    ''' replaced by new arrays, and each item is compared against every kept one, so the cost grows
    ''' quadratically.
    ''' </summary>
    Private Sub KillDoubleLines(ByRef tSP As TORTERIOArray, ByRef tEP As TORTERIOArray)
        Dim tmpSP As New TORTERIOArray
        Dim tmpEP As New TORTERIOArray
        For i As Integer = 0 To (tSP.Count - 1)
            If EqualLineExists(tSP.Item(i), tEP.Item(i), tmpSP, tmpEP) = False Then
                tmpSP.Add(tSP.Item(i))
                tmpEP.AddP(tEP.Item(i))
            End If
        Next
        tSP = tmpSP
        tEP = tmpEP
    End Sub

    ''' <summary>
    ''' Returns True at the first index whose SPCol/EPCol pair matches SP-EP in either direction,
    ''' with CmpPoint deciding point equality; empty collections give False. EPCol needs at least as
    ''' many items as SPCol.
    ''' </summary>
    Private Function EqualLineExists(ByVal SP As OOCGeomBaseXYZR, ByVal EP As OOCGeomBaseXYZR, ByVal SPCol As TORTERIOArray, ByVal EPCol As TORTERIOArray) As Boolean
        Dim retVal As Boolean = False

        For i As Integer = 0 To (SPCol.Count - 1)
            If CmpPoint(SP, SPCol.Item(i)) = True AndAlso CmpPoint(EP, EPCol.Item(i)) = True Then
                retVal = True
                Exit For
            End If
            If CmpPoint(EP, SPCol.Item(i)) = True AndAlso CmpPoint(SP, EPCol.Item(i)) = True Then
                retVal = True
                Exit For
            End If
        Next
        EqualLineExists = retVal
    End Function

    Public Function GenerateVirtualChilds(ByVal tTheme As cOOCTheme, ByVal DisPoly As TORTERIOArray, ByVal extids As String()) As TORTERIOArray

        Try

            GenerateVirtualChilds = Nothing

            ' A single external ID, or none, yields Nothing.
            If extids.Length > 1 Then

                Dim hArea As New TORTERIOArray
                Dim hAreaObjects As New TORTERIOArray
                Dim hPolys As New TORTERIOArray
                Dim newtopArea As OOCGeomPoly
                Dim testArea As OOCGeomPoly
                Dim intestArea As Boolean

                For Each s As String In extids
                    If s <> String.Empty Then
                        ' Each non-empty entry is read as a hexadecimal ID; a non-hex string makes
                        ' CLng throw, and a lookup that gives no polygon leaves Nothing in hPolys,
                        ' whose Vertizes access below then throws; the outer Catch turns either
                        ' into Nothing.
                        hPolys.Add(TryCast(tTheme.GeomObjects.Geom_GetByExternalID(CLng("&H" & s)), OOCGeomPoly))

                    End If
                Next

                ' Keeps only polygons for which IsCompInArea finds no containing entry in hPolys,
                ' and the inner loop tests each polygon against itself too. Kept ones go into
                ' hArea, the candidates whose edges are examined, and into hAreaObjects, the set
                ' those edges are checked against.
                For Each loopPoly As OOCGeomPoly In hPolys
                    intestArea = False
                    For Each testArea In hPolys
                        If IsCompInArea(testArea.Vertizes, loopPoly.Vertizes, False, Nothing) = True Then
                            intestArea = True
                            Exit For
                        End If
                    Next
                    If intestArea = False Then
                        hArea.Add(loopPoly)
                        hAreaObjects.Add(loopPoly)


                    End If
                Next

                Dim tmpSP1 As New TORTERIOArray
                Dim tmpEP1 As New TORTERIOArray

                For i As Integer = 0 To (DisPoly.Count - 1)
                    Dim loopares As OOCGeomPoly
                    ' Each DisPoly entry is a point list turned into a polygon with a fresh
                    ' negative ID; it joins only the comparison set, not the candidates.
                    loopares = New OOCGeomPoly(tTheme, -MABaseApp.GetNewObjID, CType(DisPoly(i), TORTERIOArray))
                    hAreaObjects.Add(loopares)

                    For Each ploytoClass As OOCGeomPoly In loopares.ChildObjects
                        ' A child becomes a new candidate when hArea holds nothing under its key
                        ' and it lies in no hArea polygon.
                        If hArea.Geom_GetByKey(ploytoClass.Key) Is Nothing Then

                            intestArea = False
                            For Each testArea In hArea
                                If IsCompInArea(testArea.Vertizes, ploytoClass.Vertizes, False, Nothing) = True Then
                                    intestArea = True
                                    Exit For
                                End If
                            Next
                            If intestArea = False Then
                                ' Two separate polygons share this one ID: one goes to the
                                ' comparison set, the other to the candidates.
                                Dim newID As Integer = CInt(-MABaseApp.GetNewObjID)
                                newtopArea = New OOCGeomPoly(tTheme, newID, ploytoClass.Vertizes)
                                hAreaObjects.Add(newtopArea)
                                hArea.Add(New OOCGeomPoly(tTheme, newID, ploytoClass.Vertizes))
                            End If

                        End If
                    Next
                Next


                For Each ares As OOCGeomPoly In hArea

                    ' The shared tolerance is cut to a tenth only for the free-line search, and
                    ' the Finally restores it even when the search throws; for example 0.01
                    ' becomes 0.001 and is multiplied back to 0.01.
                    MABaseApp.GeomTolerance /= 10

                    Dim freeLines As TORTERIOArray
                    Try
                        freeLines = GetFreeLinesFromPoly(ares, hAreaObjects, False)
                    Finally
                        MABaseApp.GeomTolerance *= 10
                    End Try

                    ' freeLines holds start points at item 0 and end points at item 1, paired by
                    ' index.
                    If freeLines IsNot Nothing AndAlso freeLines.Count > 0 AndAlso CType(freeLines.Item(0), TORTERIOArray).Count > 0 Then
                        For i As Integer = 0 To (CType(freeLines.Item(0), TORTERIOArray).Count - 1)
                            Dim tmpSP, tmpEP, tmpMID As OOCGeomBaseXYZR
                            tmpSP = CType(freeLines.Item(0), TORTERIOArray).Item(i)
                            tmpEP = CType(freeLines.Item(1), TORTERIOArray).Item(i)
                            tmpMID = GetMidPoint(tmpSP, tmpEP)
                            ' A segment is kept only when its midpoint is not on the DisPoly area,
                            ' so edges running through that area are dropped.
                            If PointOnArea(DisPoly, tmpMID, False, Nothing) = False Then
                                tmpSP1.Add(CType(freeLines.Item(0), TORTERIOArray).Item(i))
                                tmpEP1.Add(CType(freeLines.Item(1), TORTERIOArray).Item(i))
                            End If
                        Next
                    End If
                Next

                ' The same edge can come from two candidates, possibly reversed, so repeats are
                ' removed before segments are chained into closed polygons.
                KillDoubleLines(tmpSP1, tmpEP1)

                If tmpSP1 IsNot Nothing AndAlso tmpSP1.Count > 0 Then
                    GenerateVirtualChilds = GenerateClosedPolys(tmpSP1, tmpEP1)
                End If
            End If
        Catch ex As Exception
            GenerateVirtualChilds = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Gathers, for every theme object, the segments found against that object's own neighbours
    ''' with the flag True, then dedupes and closes them like the other overload, without the
    ''' tolerance change or the DisPoly filter. An object that isn't an OOCGeomPoly fails the loop
    ''' cast and the Catch returns Nothing.
    ''' </summary>
    Public Function GenerateVirtualChilds(ByVal tTheme As cOOCTheme) As TORTERIOArray
        Try
            GenerateVirtualChilds = Nothing

            Dim tmpSP As New TORTERIOArray
            Dim tmpEP As New TORTERIOArray

            For Each ares As OOCGeomPoly In tTheme.GeomObjects
                Dim freeLines As TORTERIOArray = GetFreeLinesFromPoly(ares, ares.NeighbourObjects, True)
                If freeLines IsNot Nothing AndAlso freeLines.Count > 0 AndAlso CType(freeLines.Item(0), TORTERIOArray).Count > 0 Then
                    For i As Integer = 0 To (CType(freeLines.Item(0), TORTERIOArray).Count - 1)
                        tmpSP.Add(CType(freeLines.Item(0), TORTERIOArray).Item(i))
                        tmpEP.Add(CType(freeLines.Item(1), TORTERIOArray).Item(i))
                    Next
                End If
            Next

            KillDoubleLines(tmpSP, tmpEP)

            If tmpSP IsNot Nothing AndAlso tmpSP.Count > 0 Then
                GenerateVirtualChilds = GenerateClosedPolys(tmpSP, tmpEP)
            End If
        Catch ex As Exception
            GenerateVirtualChilds = Nothing
        End Try
    End Function

    Public Sub ResetAnnsByArea(ByVal tTheme As cOOCTheme, ByVal LL As OOCGeomBaseXYZR, ByVal UR As OOCGeomBaseXYZR)
        ' Annotations are looked up by the box from LL to UR; each gets its parent link reset and
        ' is flagged as changed.
        Dim loopAnnos As TORTERIOArray = tTheme.AnnotationObjects.TreeGetElementsByArea(LL, UR)

        If loopAnnos IsNot Nothing AndAlso loopAnnos.Count > 0 Then
            For Each tmpAnno As OOCGeomAnnotation In loopAnnos
                tmpAnno.resetParentObj()
                tmpAnno.IsChanged = True
            Next
        End If


    End Sub

    ''' <summary>
    ''' Returns True when X lies within GeomTolerance of extends(0) or extends(2), or Y lies within
    ''' it of extends(1) or extends(3). Each test compares one coordinate only, so with extends {0,
    ''' 0, 10, 10} both (5, 10) and (20, 10) give True. extends needs at least four items.
    ''' </summary>
    Public Function PointOnPolyExtends(ByVal tPoint As OOCGEom.OOCGeomBaseXYZR, ByVal extends() As Double) As Boolean
        PointOnPolyExtends = False
        If Math.Abs(tPoint.X - extends(0)) < MABaseApp.GeomTolerance Then
            Return True
        ElseIf Math.Abs(tPoint.X - extends(2)) < MABaseApp.GeomTolerance Then
            Return True
        ElseIf Math.Abs(tPoint.Y - extends(1)) < MABaseApp.GeomTolerance Then
            Return True
        ElseIf Math.Abs(tPoint.Y - extends(3)) < MABaseApp.GeomTolerance Then
            Return True
        End If

    End Function

    ''' <summary>
    ''' Works on ClonePAr copies with doubled points removed, and direct stays False for every
    ''' AreaConnect3 call. A Nothing or empty merge result is returned as it is.
    ''' </summary>
    Public Function AreaConnect2(ByVal tArea1 As TORTERIOArray, ByVal tArea2 As TORTERIOArray, Optional ByVal clean As Boolean = True, Optional ByVal doselfCut As Boolean = True) As TORTERIOArray

        Dim direct As Boolean = False

        Dim newArea1 As TORTERIOArray = tArea1.ClonePAr
        Dim newArea2 As TORTERIOArray = tArea2.ClonePAr


        newArea1 = KilldoublePoints(newArea1, False)
        newArea2 = KilldoublePoints(newArea2, False)

        Dim newArea As TORTERIOArray = AreaConnect3(newArea1, newArea2, clean, direct)

        Dim mresult As TORTERIOArray = Nothing
        Dim tr As TORTERIOArray = Nothing

        If newArea IsNot Nothing AndAlso newArea.Count > 0 Then

            ' More than one part from SelfCut means the merged outline crosses itself. The merge
            ' is then retried with tArea2 reversed, and after that with both reversed. The last
            ' attempt that gives an outline is used as is.
            mresult = SelfCut(newArea.Item(0))

            If mresult IsNot Nothing AndAlso mresult.Count > 1 Then
                newArea1 = tArea1.ClonePAr
                newArea2 = tArea2.ClonePAr

                newArea2.Reverse()

                newArea1 = KilldoublePoints(newArea1, False)
                newArea2 = KilldoublePoints(newArea2, False)
                tr = AreaConnect3(newArea1, newArea2, clean, direct)
                If tr IsNot Nothing AndAlso tr.Count > 0 Then newArea = tr
                ' If the reversed attempt gives nothing, newArea still holds the earlier result
                ' and is tested again here.
                mresult = SelfCut(newArea.Item(0))

                If mresult IsNot Nothing AndAlso mresult.Count > 1 Then
                    newArea1 = tArea1.ClonePAr
                    newArea2 = tArea2.ClonePAr

                    newArea2.Reverse()
                    newArea1.Reverse()

                    newArea1 = KilldoublePoints(newArea1, False)
                    newArea2 = KilldoublePoints(newArea2, False)
                    tr = AreaConnect3(newArea1, newArea2, clean, direct)
                    If tr IsNot Nothing AndAlso tr.Count > 0 Then newArea = tr

                End If
            End If

            ' Each resulting part goes through RemoveSpikesFromPoly; parts for which it returns
            ' Nothing are dropped, so the result can shrink, even to zero parts.
            tr = New TORTERIOArray

            For i As Integer = 0 To newArea.Count - 1
                Dim rc As TORTERIOArray = RemoveSpikesFromPoly(newArea(i), True)
                If rc IsNot Nothing Then
                    newArea(i) = rc
                    tr.Add(newArea(i))
                End If
            Next

            newArea = tr


        End If

        AreaConnect2 = newArea

    End Function

#End Region

End Module
End Namespace
