' Planar polygon helpers for the geometry kernel: point-in-polygon and ring containment tests,
' edge crossing, removal of duplicate or zero-size areas and repeated vertices, polygon area,
' distances, rotation and angle helpers. Areas are TORTERIOArrays of OOCGeomBaseXYZR vertices.
' Most ring tests walk edges from vertex i to i+1 up to Count-2, so the closing edge is only
' sampled when the ring repeats its first vertex at the end. PointInArea, a winding sum built on
' AngleFromXAxis, underlies the containment tests, while PointOnArea and PointOnPolyVertize add
' boundary handling. With Option Strict Off, the late-bound element access and IIf's Object result
' convert implicitly.
Option Strict Off

Imports System.Math
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Module M_Math

    'Loescht alle Flaechen die doppelt geclippt wurden
    Function KillDoubleAreasVert(ByRef tAreas As TORTERIOArray, ByRef OriPolys As TORTERIOArray, Optional ByVal NewVertizes As TORTERIOArray = Nothing) As TORTERIOArray
        Dim ta As TORTERIOArray
        Dim tb As TORTERIOArray
        Dim find As Boolean
        Dim areaidx As Integer
        Dim polyidx As Integer
        Dim tarea As TORTERIOArray

        ta = New TORTERIOArray

        Try
            If tAreas Is Nothing Then Return Nothing

            ' PolygonVertizesCorrection runs on every area, including those that are dropped
            ' afterwards.
            For Each tarea In tAreas
                '25.10.09 errorhandling fuer NewVertizes eingebaut
                Call PolygonVertizesCorrection(tarea)
                ' An area lying completely inside NewVertizes (IsCompInArea with OnArea False) is
                ' skipped. Without NewVertizes, every area goes on to the duplicate test.
                If NewVertizes Is Nothing OrElse Not IsCompInArea(NewVertizes, tarea, , Nothing) Then
                    ' OriPolys is consulted only while nothing has been kept yet. Once one area is
                    ' kept, later areas are compared only with kept areas through CmpAreaSoft.
                    If ta.Count = 0 Then
                        find = False
                        If Not OriPolys Is Nothing Then
                            For polyidx = 0 To OriPolys.Count - 1
                                ' TryCast gives Nothing for an entry that is not an OOCGeomPoly.
                                ' Reading Vertizes then throws, and the Catch returns Nothing for
                                ' the whole call.
                                find = CmpAreaSoft(tarea, TryCast(OriPolys(polyidx), OOCGeom.OOCGeomPoly).Vertizes)
                                If find Then
                                    Exit For
                                End If
                            Next
                        End If
                        If Not find Then
                            ta.Add(tarea)
                        End If 'find
                    Else 'count>0
                        find = False
                        ' The first match stops the search, so among equal areas the one earlier
                        ' in tAreas is kept.
                        For areaidx = 0 To ta.Count - 1
                            tb = ta(areaidx)
                            find = CmpAreaSoft(tarea, tb)
                            If find Then
                                Exit For
                            End If
                        Next
                        If Not find Then
                            ta.Add(tarea)
                        End If
                    End If 'count
                End If 'remarea
            Next

            Return ta
        Catch ex As Exception
            MessageAdd2("Error deleting double Polys!", Err(), MsgTypes.mtError, False, Nothing)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Keeps entries whose area exceeds GeomTolerance. A dropped OOCGeomPoly is removed from its
    ''' theme's GeomObjects, and EventStarter_GeomDelete is raised when its ExternalID is positive.
    ''' A dropped bare vertex array is simply left out. CalcArea gives 0 for two or fewer vertices.
    ''' Nothing or any failure returns Nothing, with no message.
    ''' </summary>
    Function KillZeroAreas(ByRef tareas As TORTERIOArray) As TORTERIOArray
        Dim i As Integer
        Dim tn As TORTERIOArray
        Dim ta As TORTERIOArray

        ta = New TORTERIOArray

        Try
            For i = 0 To tareas.Count - 1
                If TypeOf tareas(i) Is OOCGeomPoly Then
                    If CalcArea(CType(tareas(i), OOCGeomPoly).Vertizes) > MABaseApp.GeomTolerance Then
                        ta.Add(tareas(i))
                    Else
                        'Addin 2.12.03
                        CType(tareas(i), OOCGeomPoly).Theme.GeomObjects.Remove(tareas(i))
                        If CType(tareas(i), OOCGeomPoly).ExternalID > 0 Then
                            MABaseApp.EventStarter_GeomDelete(Nothing, CType(tareas(i), OOCGeom.OOCGeomBase))
                        End If
                    End If
                Else
                    ' Entries that are not polys are taken as vertex arrays. Any other type fails
                    ' the assignment and ends in the Catch.
                    tn = tareas(i)
                    If CalcArea(tn) > MABaseApp.GeomTolerance Then
                        ta.Add(tareas(i))
                    End If
                End If
            Next

            Return ta
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    'Ermittelt ob eine Fläche komplett im Inneren einer anderen Fläche ist
    'wenn Outarea übergeben wird so ist dies die Fläche die benötigt wird um zu sehen in welche kommp reintut
    '20.04.07
    Function IsCompInArea(ByVal OuterArea As TORTERIOArray, ByVal InnerArea As TORTERIOArray, Optional ByVal OnArea As Boolean = False, Optional ByVal OutAreaExtents As TORTERIOArray = Nothing) As Boolean
        Dim i As Integer

        ' Starts True, so an inner ring with fewer than two points passes.
        IsCompInArea = True

        For i = 0 To InnerArea.Count - 2
            ' A vertex must be strictly inside. With OnArea True, a vertex on the outer boundary
            ' is also accepted. Both failures jump to exl to share the False exit.
            If PointInArea(InnerArea(i), OuterArea, OutAreaExtents) = 0 Then
                If Not OnArea OrElse Not PointOnArea(OuterArea, InnerArea(i), False, Nothing) Then GoTo exl
            End If
            ' An edge midpoint may lie inside or on the boundary. Sampling it catches an edge
            ' whose ends are inside but whose middle leaves the outer ring.
            If PointInOnArea(GetMidPoint(InnerArea(i), InnerArea(i + 1)), OuterArea, OutAreaExtents) = 0 Then
exl:
                IsCompInArea = False
                Exit For
            End If
        Next
    End Function

    'Das gleiche wie IsCompInArea ,ohne die Mittelpunkktabschnitte, nur die Extents
    Function ExtsCompInArea(ByVal Outerarea As TORTERIOArray, ByVal InnerareaExts As TORTERIOArray) As Boolean
        'Das gleiche wie oben, ohne die Mittelpunkktabschnitte
        Dim p1x, p1y, p3x, p3y As Double

        ' InnerareaExts(0) and (1) are used as opposite box corners. The four corners are tested
        ' in turn and each must be strictly inside; boundary points and the box edges between
        ' corners are not checked.
        ExtsCompInArea = True
        p1x = InnerareaExts(0).X : p1y = InnerareaExts(0).Y
        p3x = InnerareaExts(1).X : p3y = InnerareaExts(1).Y

        If PointInArea(New OOCGeom.OOCGeomBaseXYZR(p1x, p1y, 0), Outerarea) = 0 Then
            ExtsCompInArea = False
        ElseIf PointInArea(New OOCGeom.OOCGeomBaseXYZR(p3x, p1y, 0), Outerarea) = 0 Then
            ExtsCompInArea = False
        ElseIf PointInArea(New OOCGeom.OOCGeomBaseXYZR(p3x, p3y, 0), Outerarea) = 0 Then
            ExtsCompInArea = False
        ElseIf PointInArea(New OOCGeom.OOCGeomBaseXYZR(p1x, p3y, 0), Outerarea) = 0 Then
            ExtsCompInArea = False

        End If
    End Function

    ''' <summary>
    ''' True when the inner ring lies inside the outer one while touching its boundary at no more
    ''' than one distinct point. Zero touches also gives True.
    ''' </summary>
    Function IsInAreaExcept1Pnt(ByVal OuterArea As TORTERIOArray, ByVal InnerArea As TORTERIOArray, Optional ByVal OuterAreaExtents As TORTERIOArray = Nothing) As Boolean
        '07.12.09
        'Prüft, ob eine Fläche bis auf 1 Punkt in der Fläche liegt, der andere liegt auf der Fläche und darf nur einmal berührt merden.
        Dim i As Integer
        Dim lastpnt As OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim touchcount As Integer = 0

        IsInAreaExcept1Pnt = True
        ' A ring needs at least three stored points.
        If InnerArea.Count < 3 Then
            IsInAreaExcept1Pnt = False
        Else
            For i = 0 To InnerArea.Count - 2
                If PointInArea(InnerArea(i), OuterArea, OuterAreaExtents) = 0 Then
                    ' A vertex exactly on an outer vertex gives AngleFromXAxis a zero vector
                    ' (angle 0), so PointInArea can report it outside. The vertex test accepts it
                    ' anyway.
                    If Not PointOnPolyVertize(OuterArea, InnerArea(i)) Then
                        IsInAreaExcept1Pnt = False
                        Exit For
                    End If
                End If
                If PointOnArea(OuterArea, InnerArea(i), False, Nothing) OrElse PointOnPolyVertize(OuterArea, InnerArea(i)) Then
                    ' The first touching point is remembered, and later touches at the same point
                    ' (CmpPoint) are accepted. Touching at P on vertices 0 and 3 passes, but
                    ' touching at P and then at Q returns False.
                    If lastpnt Is Nothing OrElse CmpPoint(lastpnt, InnerArea(i)) Then
                        If touchcount < 1 Then
                            If touchcount = 0 Then lastpnt = InnerArea(i)
                            touchcount = touchcount + 1
                        End If
                    Else
                        IsInAreaExcept1Pnt = False
                        Exit For
                    End If
                End If

            Next

        End If
    End Function

    '10.03.2008
    'checks crossing polys
    Function IsCrossing(ByVal poly1 As TORTERIOArray, ByVal poly2 As TORTERIOArray) As Boolean
        ' Stays False unless some edge pair of the two rings intersects per IntersectionVector.
        ' Rings with fewer than two points never cross. All n·m edge pairs are tried.
        Dim i As Integer
        Dim x As Integer
        Dim inVal As OOCGeom.OOCGeomBaseXYZR
        For i = 0 To poly1.Count - 2
            For x = 0 To poly2.Count - 2
                inVal = IntersectionVector(poly1(i), poly1(i + 1), poly2(x), poly2(x + 1), False, False, True)
                If Not inVal Is Nothing Then
                    IsCrossing = True
                    Exit Function
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Every inner vertex and edge midpoint must be inside or on the outer ring. The extents
    ''' prefilter is applied to the vertex test only.
    ''' </summary>
    Function IsInOnArea(ByVal OuterArea As TORTERIOArray, ByVal InnerArea As TORTERIOArray, Optional ByVal OuterAreaExtents As TORTERIOArray = Nothing) As Boolean
        Dim i As Integer

        IsInOnArea = True

        For i = 0 To InnerArea.Count - 2
            If PointInOnArea(InnerArea(i), OuterArea, OuterAreaExtents) = 0 OrElse _
                PointInOnArea(GetMidPoint(InnerArea(i), InnerArea(i + 1)), OuterArea) = 0 Then

                IsInOnArea = False
                Exit For
            End If
        Next
    End Function


    'Ermittelt ob eine Fläche mit allen scheckpoints im inneren oder auf dem rand einer andren Fläche ist
    'und das mit einem laufpunkt auch echt innen liegt
    '20.02.10
    Function IsInAndOnArea(ByVal OuterArea As TORTERIOArray, ByVal InnerArea As TORTERIOArray, Optional ByVal OuterAreaExtents As TORTERIOArray = Nothing) As Boolean

        ' Like IsInOnArea, but at least one sample must also lie strictly inside, away from the
        ' boundary.
        IsInAndOnArea = True
        Dim colpoint As OOCGeomBaseXYZR
        Dim i As Integer

        'Prüfen ob alle Punkte auf der Fläche liegen oder in den Linien
        Dim iscolliding As Boolean
        For i = 0 To InnerArea.Count - 2
            colpoint = GetMidPoint(InnerArea(i), InnerArea(i + 1))
            ' AndAlso skips the strict-inside tests once one interior sample has been found.
            If Not iscolliding AndAlso _
                ((PointInArea(InnerArea(i), OuterArea, Nothing) = 1 AndAlso Not PointOnArea(OuterArea, InnerArea(i), False, Nothing)) OrElse _
                (PointInArea(colpoint, OuterArea, Nothing) = 1 AndAlso Not PointOnArea(OuterArea, colpoint, False, Nothing))) Then
                iscolliding = True
            End If
            If PointInOnArea(InnerArea(i), OuterArea, OuterAreaExtents) = 0 OrElse _
                PointInOnArea(colpoint, OuterArea) = 0 Then
                IsInAndOnArea = False
                Exit For
            End If
        Next

        ' A ring that only runs along the outer boundary, or has fewer than two points, yields
        ' False.
        If Not iscolliding Then IsInAndOnArea = False
    End Function

    ''' <summary>
    ''' Removes consecutive repeated points. It returns Nothing for Nothing input and on failure.
    ''' </summary>
    Function KilldoublePoints(ByVal vertizes As TORTERIOArray, Optional ByVal OnlyLastTwo As Boolean = False) As TORTERIOArray
        'removes all double points and returns the TORTERIOArray
        Dim tvertizes As TORTERIOArray
        Dim v As OOCGeom.OOCGeomBaseXYZR, i As Integer
        Try
            tvertizes = New TORTERIOArray

            If vertizes Is Nothing Then
                Return Nothing
            End If

            ' This path changes the caller's array in place and returns that same array. With
            ' fewer than two points, the index fails and the Catch returns Nothing.
            If OnlyLastTwo Then
                If CmpPoint(vertizes(vertizes.Count - 2), vertizes(vertizes.Count - 1)) Then
                    vertizes.RemoveAt(vertizes.Count - 1)
                End If
                tvertizes = vertizes
            Else
                i = 0
                For Each v In vertizes
                    i = i + 1
                    ' Each point is compared only with the last kept point, so non-adjacent
                    ' repeats stay. A dropped duplicate passes its Buldge to the kept point: A,
                    ' A', B, A becomes A (with A's bulge replaced by A'), B, A.
                    If tvertizes.Count = 0 OrElse Not CmpPoint(v, tvertizes(tvertizes.Count - 1)) Then
                        tvertizes.Add(v)
                    Else
                        'Addin 15.01.07
                        CType(tvertizes(tvertizes.Count - 1), OOCGeom.OOCGeomBaseXYZR).Buldge = v.Buldge
                    End If
                Next
            End If

            Return tvertizes
        Catch ex As Exception
            MessageAdd2("Error removin double Points.", Err(), MsgTypes.mtError, False, Nothing)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Collapses consecutive repeated points, choosing the survivor by the TempDbl marker.
    ''' </summary>
    Function KilldoublePointsONeg(ByVal vertizes As TORTERIOArray) As TORTERIOArray
        'Loescht alle doppelten Punkte die einen negativen durchlauf haben
        Dim tvertizes As TORTERIOArray
        Dim v As OOCGeom.OOCGeomBaseXYZR
        Try
            tvertizes = New TORTERIOArray

            If vertizes Is Nothing Then
                Return Nothing
            End If

            For Each v In vertizes
                If tvertizes.Count = 0 Then
                    tvertizes.Add(v)
                Else
                    If CmpPoint(tvertizes(tvertizes.Count - 1), v) Then
                        ' A repeat marked TempDbl = -1 replaces the previous point; an unmarked
                        ' repeat is dropped. P(0), P(-1) gives P(-1), while P(-1), P(0) gives
                        ' P(-1).
                        If v.TempDbl = -1 Then
                            tvertizes.RemoveAt(tvertizes.Count - 1)
                            tvertizes.Add(v)
                        End If
                    Else
                        tvertizes.Add(v)
                    End If
                End If
            Next
            Return tvertizes
        Catch ex As Exception
            MessageAdd2("Error removin double Points.", Err(), MsgTypes.mtError, False, Nothing)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Equal point counts and every Area1 point near some Area2 point, using an open box of
    ''' GeomTolerance on X and Y. The order of points is ignored.
    ''' </summary>
    Public Function cmpArea(ByVal Area1 As TORTERIOArray, ByVal Area2 As TORTERIOArray) As Boolean
        Try
            If Area1.Count <> Area2.Count Then
                cmpArea = False
                Exit Function
            End If

            Dim befound As Boolean
            Dim allfound As Boolean = True
            For Each Pnt1 As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR In Area1
                befound = False
                For Each Pnt2 As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR In Area2
                    If Pnt1.X > Pnt2.X - MABaseApp.GeomTolerance AndAlso Pnt1.X < Pnt2.X + MABaseApp.GeomTolerance AndAlso _
                        Pnt1.Y > Pnt2.Y - MABaseApp.GeomTolerance AndAlso Pnt1.Y < Pnt2.Y + MABaseApp.GeomTolerance Then
                        befound = True
                    End If
                Next
                If Not befound Then
                    allfound = False
                    Exit For
                End If
            Next
            ' Matching is not one-to-one: {A, A, B} against {A, B, C} returns True.
            cmpArea = allfound
        Catch ohoh As Exception
            ' After an exception the function returns its default, False.
            MessageAdd2("Error Comparing Area.", Err(), MsgTypes.ShortInfo, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Rotates Varpoint about FixPoint by Angle radians, counter-clockwise in a y-up frame. The
    ''' result has Z 0.
    ''' </summary>
    Function RotateVector(ByVal FixPoint As OOCGeom.OOCGeomBaseXYZR, ByVal Varpoint As OOCGeom.OOCGeomBaseXYZR, ByVal Angle As Double) As OOCGeom.OOCGeomBaseXYZR
        Dim newVector As New OOCGeom.OOCGeomBaseXYZR(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y, 0)
        Try
            With newVector
                ' The old X is kept because the new Y still needs it. Fix (0,0), Var (1,0), Angle
                ' PI/2 gives about (0,1).
                Dim x As Double = .X
                Dim y As Double = .Y
                .X = x * Math.Cos(Angle) - y * Math.Sin(Angle)
                .Y = x * Math.Sin(Angle) + y * Math.Cos(Angle)

                .X += FixPoint.X
                .Y += FixPoint.Y
            End With
        Catch ohoh As Exception
            MessageAdd2("Error while rotating Vector. Attention: This could cause wrong Geometry!", Nothing, MsgTypes.ShortInfo, False, Nothing)
        End Try
        Return newVector
    End Function

    ''' <summary>
    ''' Offsets P1 by dist at right angles to P1.Rotation, in radians, and keeps Z. Rotation 0 and
    ''' dist 2 from (0,0) gives (0,2); a negative dist goes the other side.
    ''' </summary>
    Function PointNormalDist(ByVal P1 As OOCGeom.OOCGeomBaseXYZR, ByVal dist As Double) As OOCGeom.OOCGeomBaseXYZR
        Dim tpunkt As New OOCGeom.OOCGeomBaseXYZR(P1.X + dist * Math.Cos(P1.Rotation + PI / 2), P1.Y + dist * Math.Sin(P1.Rotation + PI / 2), P1.Z)
        Return tpunkt
    End Function

    ''' <summary>
    ''' Plain Euclidean distance in X and Y; Z is ignored.
    ''' </summary>
    Function GetDist2d(ByVal P1 As OOCGeom.OOCGeomBaseXYZR, ByVal P2 As OOCGeom.OOCGeomBaseXYZR) As Double
        GetDist2d = Math.Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
    End Function

    'ermittelt dist2d über sin/cos/tan um kleine abweichungen zu vermeiden
    Function GetDist2d_sincos(ByRef P1 As OOCGeom.OOCGeomBaseXYZR, ByRef P2 As OOCGeom.OOCGeomBaseXYZR) As Double
        '20.06.2013
        'DIESE FUNKTION NICHT MEHR VERWENDEN
        '-----------------------------------
        '29.12.2011

        Dim ldiffx As Double
        Dim ldiffy As Double

        ' If reading a point fails, the differences stay 0 and the result is 0.
        On Error Resume Next

        GetDist2d_sincos = 0
        ldiffx = (P2.X - P1.X)
        ldiffy = (P2.Y - P1.Y)
        If ldiffx = 0 Then
            GetDist2d_sincos = Math.Abs(ldiffy)
        ElseIf ldiffy = 0 Then
            GetDist2d_sincos = Math.Abs(ldiffx)
        Else
            ' For dx 3 and dy 4, atan(4/3) ≈ 0.9273, its sine is 0.8, and 4/0.8 = 5.
            GetDist2d_sincos = Math.Abs(ldiffy / Math.Sin(Math.Atan(ldiffy / ldiffx)))
        End If

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Shoelace area of a ring, returned unsigned. Nothing or fewer than three vertices gives 0,
    ''' and an error gives -1.
    ''' </summary>
    Function CalcArea(ByVal tVertizes As TORTERIOArray) As Double
        'berechnet die Flaeche eines Polygons
        Dim Area As Double
        Dim i As Integer
        CalcArea = 0
        Area = 0
        If tVertizes Is Nothing OrElse tVertizes.Count <= 2 Then Exit Function
        Err.Clear()
        Try
            ' Coordinates are shifted to vertex 0, since i is still 0 here. That makes vertex 0's
            ' term zero, so the loop can start at 1.
            Dim minx As Double = CType(tVertizes(0), OOCGeom.OOCGeomBaseXYZR).X
            Dim miny As Double = CType(tVertizes(i), OOCGeom.OOCGeomBaseXYZR).Y
            For i = 1 To tVertizes.Count - 1
                Dim dx As Double
                Dim dy1 As Double
                Dim dy2 As Double
                ' The last vertex wraps its next neighbour to vertex 0. A ring stored closed (last
                ' equals first) adds a zero term there, so open and closed rings give the same
                ' result.
                If i = tVertizes.Count - 1 Then
                    dx = CType(tVertizes(i), OOCGeom.OOCGeomBaseXYZR).X - minx
                    dy1 = CType(tVertizes(i - 1), OOCGeom.OOCGeomBaseXYZR).Y - miny
                    dy2 = CType(tVertizes(0), OOCGeom.OOCGeomBaseXYZR).Y - miny
                Else
                    dx = CType(tVertizes(i), OOCGeom.OOCGeomBaseXYZR).X - minx
                    dy1 = CType(tVertizes(i - 1), OOCGeom.OOCGeomBaseXYZR).Y - miny
                    dy2 = CType(tVertizes(i + 1), OOCGeom.OOCGeomBaseXYZR).Y - miny
                End If
                ' Square (0,0),(2,0),(2,2),(0,2): i=1 gives 2·(0−2) = −4, i=2 gives −4, and i=3
                ' gives 0. The sum −8 yields |−8/2| = 4.
                Area = Area + dx * (dy1 - dy2)
            Next

            CalcArea = Math.Abs(Area / 2)
        Catch ex As Exception
            MessageAdd2("Error calculating Area.", Err(), MsgTypes.mtError, False, Nothing)
            Err.Clear()
            CalcArea = -1
        End Try

    End Function

    'ermittelt ob ein punkt in oder auf einem polygon liegt
    Function PointInOnArea(ByVal tPoint As OOCGeom.OOCGeomBaseXYZR, ByVal Vertizes As TORTERIOArray, Optional ByVal Extends As TORTERIOArray = Nothing) As Integer
        ' Inside per PointInArea, or on the boundary per PointOnArea; Extends goes only to the
        ' boundary test.
        Return IIf(PointInArea(tPoint, Vertizes) = 1 OrElse (PointOnArea(Vertizes, tPoint, True, Extends)), 1, 0)
    End Function

    'Ermittelt ob ein Punkt innerhalb einer Fläche liegt
    'Rückgabewerte sind: 0-außerhalb 1-innerhalb
    Function PointInArea(ByVal tPoint As OOCGeom.OOCGeomBaseXYZR, ByVal Vertizes As TORTERIOArray, Optional ByVal Extends As TORTERIOArray = Nothing) As Integer
        Dim angle As Double
        Dim old_angle As Double
        Dim new_angle As Double
        Dim diff_angle As Double
        Dim first_angle As Double
        Dim i As Integer

        new_angle = 0
        ' The extents shortcut applies only to rings with more than five vertices. It returns 0
        ' only when CmpBE fails for both X and Y.
        If Not Extends Is Nothing AndAlso Vertizes.Count > 5 Then
            If Not CmpBE(CType(Extends(0), OOCGeom.OOCGeomBaseXYZR).X, CType(Extends(1), OOCGeom.OOCGeomBaseXYZR).X, tPoint.X) AndAlso _
                Not CmpBE(CType(Extends(0), OOCGeom.OOCGeomBaseXYZR).Y, CType(Extends(1), OOCGeom.OOCGeomBaseXYZR).Y, tPoint.Y) Then
                Return 0
            End If
        End If

        ' Angles run in [0, 2π). Each step between neighbouring vertices is wrapped into a
        ' half-turn range before summing.
        first_angle = AngleFromXAxis(tPoint, Vertizes(0))
        angle = first_angle

        For i = 0 To Vertizes.Count - 2
            old_angle = angle
            angle = AngleFromXAxis(tPoint, Vertizes(i + 1))

            diff_angle = angle - old_angle
            ' A half turn means the point lies on this edge: inside, whatever the ring direction.
            If Math.Abs(Math.Abs(diff_angle) - PI) < 0.000001 Then Return 1
            ' Point (1,1) in square (0,0),(2,0),(2,2),(0,2) sees angles 225°, 315°, 45° and 135°.
            ' The step 315°→45° is −270° and wraps to +90°. With the closing step, all four give
            ' +90°, for 360°.
            If diff_angle <= PINeg Then
                diff_angle += PI2
            ElseIf diff_angle > PI Then
                diff_angle += PI2Neg
            End If
            new_angle += diff_angle
        Next i

        'final tritt
        diff_angle = first_angle - angle
        If Math.Abs(Math.Abs(diff_angle) - PI) < 0.000001 Then Return 1
        If diff_angle <= PINeg Then
            diff_angle += PI2
        ElseIf diff_angle > PI Then
            diff_angle -= PI2
        End If
        new_angle += diff_angle

        ' After dividing by π, one full loop gives ±2 and a point outside gives about 0.
        new_angle /= PI
        If Math.Abs(new_angle) < 0.0001 Then
            Return 0
        ElseIf Math.Abs(Math.Round(new_angle, 6)) Mod 2 < 0.0001 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    'ermittelt ob eine kleinere fläche komplett in einer großen liegt.. es darf nur ein teilstück exakt an fast rein kommen
    '20.03.07
    Function Is1PntinArea(ByVal Outerarea As TORTERIOArray, ByVal innerarea As TORTERIOArray) As Boolean
        Dim test As Integer
        ' True as soon as one vertex, the last one included, is strictly inside and not on the
        ' boundary. An empty ring gives False.
        Is1PntinArea = False
        For Each Pnt As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR In innerarea
            test = PointInArea(Pnt, Outerarea)
            If test = 1 AndAlso Not PointOnArea(Outerarea, Pnt, False, Nothing) Then
                Is1PntinArea = True
                Exit For
            End If
        Next
    End Function

    'Ermittelt ob ein Punkt innerhalb einer Fläche liegt
    'Rückgabewerte sind: 0-außerhalb 1-innerhalb
    '01.02.07
    Function PointInArea_Slow_But_Working(ByVal tPoint As OOCGeom.OOCGeomBaseXYZR, ByVal Vertizes As TORTERIOArray) As Integer

        Dim tVertizes As New TORTERIOArray
        Dim i As Integer
        Dim tsum As Double
        Dim a(1) As Double
        Dim di As Double

        ' Copies are made so that writing TempDbl leaves the caller's vertices untouched; Z is
        ' dropped.
        For i = 0 To Vertizes.Count - 1
            tVertizes.Add(New OOCGeom.OOCGeomBaseXYZR(CType(Vertizes(i), OOCGeom.OOCGeomBaseXYZR).X, CType(Vertizes(i), OOCGeom.OOCGeomBaseXYZR).Y, 0))
        Next
        tsum = 0
        ReDim a(tVertizes.Count - 1)
        For i = 0 To tVertizes.Count - 1
            CType(tVertizes(i), OOCGeom.OOCGeomBaseXYZR).TempDbl = AngleFromXAxis(tPoint, tVertizes(i))
        Next
        ' Same winding sum as PointInArea, including the closing step. There is no on-edge
        ' shortcut and no extents filter.
        For i = 0 To tVertizes.Count - 1
            If i = tVertizes.Count - 1 Then
                di = CType(tVertizes(0), OOCGeom.OOCGeomBaseXYZR).TempDbl - CType(tVertizes(i), OOCGeom.OOCGeomBaseXYZR).TempDbl
                a(i) = di
            Else
                a(i) = CType(tVertizes(i + 1), OOCGeom.OOCGeomBaseXYZR).TempDbl - CType(tVertizes(i), OOCGeom.OOCGeomBaseXYZR).TempDbl
            End If
            If a(i) <= -PI Then a(i) += PI2
            If a(i) > PI Then a(i) -= PI2
            tsum += a(i)
        Next

        tsum /= PI
        If Math.Abs(tsum) < 0.0001 Then
            Return 0
        ElseIf Math.Abs(Math.Round(tsum, 6)) Mod 2 < 0.0001 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    'Gibt Den Winkel zurueck den der Vektor p1->p2 zur x Achse einschliesst.
    Function AngleFromXAxis(ByVal p1 As OOCGeom.OOCGeomBaseXYZR, ByVal p2 As OOCGeom.OOCGeomBaseXYZR) As Double
        ' Returns the direction of p1→p2 in [0, 2π). p1 (0,0) to p2 (−1,−1) gives atan(1) + π =
        ' 5π/4.
        Dim x As Double, y As Double, Angle As Double
        x = p2.X - p1.X
        y = p2.Y - p1.Y
        ' Division is skipped when x is 0; vertical vectors get fixed values below.
        If Not x = 0 Then Angle = Math.Atan(y / x)
        If x < 0 AndAlso y > 0 Then
            AngleFromXAxis = Angle + PI
        ElseIf x < 0 AndAlso y < 0 Then
            AngleFromXAxis = Angle + PI
        ElseIf x > 0 AndAlso y < 0 Then
            AngleFromXAxis = Angle + 2 * PI
        ElseIf x > 0 AndAlso y > 0 Then
            AngleFromXAxis = Angle
        ElseIf x = 0 AndAlso y > 0 Then
            AngleFromXAxis = PI / 2
        ElseIf x = 0 AndAlso y < 0 Then
            AngleFromXAxis = (3 / 2 * PI)
        ElseIf y = 0 AndAlso x < 0 Then
            AngleFromXAxis = PI
        End If
    End Function

    'Ermittelt die Symetrale eines Winkels
    Function AngleSymetrale(ByVal midPoint As OOCGeom.OOCGeomBaseXYZR, _
                            ByVal p1 As OOCGeom.OOCGeomBaseXYZR, ByVal p2 As OOCGeom.OOCGeomBaseXYZR, _
                            Optional ByVal Length As Double = 20, Optional ByVal Normal As Boolean = False) As OOCGeom.OOCGeomBaseXYZR

        Dim rAngle As Double
        Dim rAngle1 As Double
        Dim rAngle2 As Double

        ' The bisector angle is the mean of two [0, 2π) angles. Rays at 10° and 350° give 180°,
        ' the bisector of the 340° side.
        rAngle1 = AngleFromXAxis(midPoint, p1)
        rAngle2 = AngleFromXAxis(midPoint, p2)

        '28.02.07
        'Die Laenge mulipliziert mit dem Sinus Teilwinkel ist immer gleich die Hypotenuese im Dreick also...
        'Auf simpel: rwinkel1 = Winkel zur X Achse Punkt1
        '            rwinkel2 = Winkel zur X Achse Punkt2
        '            (rwinkel1+rwinkel2) / 2 = Winkel zur x achse Symetrale

        rAngle = (rAngle1 + rAngle2) / 2

        ' Length is divided by the sine of half the opening, so the point lies Length away from
        ' each ray. For rays at 0° and 90°, 20 becomes about 28.28 along 45°. Coinciding rays keep
        ' the Length unchanged.
        If Normal Then
            Dim tfak As Double
            tfak = Math.Abs(Math.Sin(rAngle - rAngle2))
            If Math.Abs(tfak) > 0 Then Length = Length / tfak
        End If

        AngleSymetrale = New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 0, 0)
        ' The Polarpoint result replaces the point created on the previous line.
        AngleSymetrale = Polarpoint(midPoint, rAngle, Length)
    End Function

End Module
End Namespace
