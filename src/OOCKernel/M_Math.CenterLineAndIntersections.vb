' Builds a center line through a polygon's interior and supplies the 2D intersection helpers it
' relies on. Inner candidate points are midpoints between a vertex and the nearest boundary
' crossing of its angle bisector, kept only when PointInArea reports them inside. GetNextPoint
' then chains candidates from a start edge's midpoint, tagging each used one through TempStr so
' later calls skip it, and the final segment is extended to the boundary. The CenterLine overload
' without a start edge tries edges near the two farthest-apart vertices and keeps the longest
' chain; the other overload starts from a given edge. Intersection, Intersection2 and
' IntersectionVector differ in which of their two inputs are treated as bounded segments, and
' IsSimilar compares two polygons by the spread of bisector distances.
#Region "Imports"

Imports System
Imports System.Linq

Imports TORTERIO.OOC.OOCKernel.OOCGeom

#End Region

Namespace OOCKernel
Partial Public Module M_Math

#Region "Declarations"

	''' <summary>
	''' Distance tolerance used across the module: the minimum gap for a candidate to count as a
	''' separate point, the slack on segment ranges in Intersection, the smallest usable X extent in
	''' IntersectionVector, and the starting length a center line must beat.
	''' </summary>
	Private Const NearEnd As Double = 0.001
	''' <summary>
	''' Upper bound, in radians, on the turn GetNextPoint accepts between the current heading and
	''' the next candidate once the chain has a direction.
	''' </summary>
	Private Const MaxCenterAngle As Double = 0.8975979010256552

#End Region

#Region "Methods"

#Region "Public"

#Region "Calculation of Center Line of area"

	''' <summary>
	''' Returns the longest chain found, or Nothing when no start edge yields one; a runtime error
	''' anywhere inside is routed to ErrHandler and also yields Nothing. A chain is only built when
	''' at least two inner candidates exist.
	''' </summary>
	Public Function CenterLine(tVertizes As TORTERIOArray) As TORTERIOArray

		Dim CurVertex, NextVertex, i, j As Integer
		Dim HitDist As Double

		Dim Streckentest As Double
		Dim p1, p2 As OOCGeomBaseXYZR

		Dim MaxCntLineLen As Double = NearEnd

		Dim Center As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0, 0, 0)
		Dim InterSec As OOCGeomBaseXYZR = Nothing
		Dim EdgeMid As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0, 0, 0)

		Dim v1, v2 As OOCGeomBaseXYZR
		Dim LastTempCenterPoint As OOCGeomBaseXYZR = Nothing

		' This search is for a maximum, so it starts at -FarEnd. Afterwards LongestDist holds the
		' largest vertex-to-vertex distance.
		Dim LongestDist As Double = -FarEnd
		Dim dist2d As Double
		Dim ProportionConst As Double = 6.7
		Dim TempResult As TORTERIOArray = Nothing
		On Error GoTo ErrHandler

		CenterLine = Nothing

		Dim TempCenterVertizes As TORTERIOArray

		Dim LongestEndPoint1 As OOCGeomBaseXYZR = Nothing
		Dim LongestEndPoint2 As OOCGeomBaseXYZR = Nothing
		' Comparing every pair finds the two vertices farthest apart; those endpoints decide which
		' edges may start a line.
		For i = 0 To tVertizes.Count - 1
			For j = 0 To tVertizes.Count - 1
				dist2d = GetDist2d(tVertizes(i), tVertizes(j))
				If LongestDist < dist2d Then
					LongestEndPoint1 = tVertizes(i)
					LongestEndPoint2 = tVertizes(j)
					LongestDist = dist2d
				End If
			Next
		Next

		' Edges run from CurVertex to CurVertex+1, and stopping at Count-3 leaves the final edge
		' of the list untried as a start.
		For CurVertex = 0 To tVertizes.Count - 3
			TempCenterVertizes = Nothing
			TempCenterVertizes = New TORTERIOArray
			Dim tempCenterVertizes1 As TORTERIOArray = Nothing
			tempCenterVertizes1 = New TORTERIOArray

			p1 = tVertizes(CurVertex)
			p2 = tVertizes(CurVertex + 1)

			' An edge is tried as a start only if an endpoint lies within LongestDist/6.7 of either
			' extreme vertex. With a diameter of 67 that radius is 10.
			If ((GetDist2d(p1, LongestEndPoint1) < (LongestDist / ProportionConst)) Or
				(GetDist2d(p1, LongestEndPoint2) < (LongestDist / ProportionConst)) Or
				(GetDist2d(p2, LongestEndPoint1) < (LongestDist / ProportionConst)) Or
				(GetDist2d(p2, LongestEndPoint2) < (LongestDist / ProportionConst))) Then

				' EdgeMid is reused across iterations, so a new object with its coordinates is
				' added as the chain's first point.
				EdgeMid.X = p1.X + (p2.X - p1.X) / 2
				EdgeMid.Y = p1.Y + (p2.Y - p1.Y) / 2
				TempCenterVertizes.Add(New OOCGeomBaseXYZR(EdgeMid.X, EdgeMid.Y, 0))

				Streckentest = FarEnd

				' Candidate gathering: for each vertex, AngleSymetrale gives a point on its
				' bisector; the line from the vertex through it is cut with every edge, and the
				' nearest hit farther than NearEnd is moved halfway back toward the vertex.
				For NextVertex = 1 To tVertizes.Count - 1

					' For the last vertex the following neighbour is index 1 rather than 0, which
					' fits a closed list whose last vertex repeats the first.
					If (NextVertex = (tVertizes.Count - 1)) Then
						Center = AngleSymetrale(DirectCast(tVertizes(NextVertex), OOCGeomBaseXYZR),
													DirectCast(tVertizes(NextVertex - 1), OOCGeomBaseXYZR), DirectCast(tVertizes(1), OOCGeomBaseXYZR),
													20, False)
					Else
						Center = AngleSymetrale(DirectCast(tVertizes(NextVertex), OOCGeomBaseXYZR),
													DirectCast(tVertizes(NextVertex - 1), OOCGeomBaseXYZR), DirectCast(tVertizes(NextVertex + 1), OOCGeomBaseXYZR), 20, False)
					End If

					For j = 0 To tVertizes.Count - 2
						v1 = tVertizes(j)
						v2 = tVertizes(j + 1)
						InterSec = Intersection(DirectCast(tVertizes(NextVertex), OOCGeomBaseXYZR), Center, v1, v2, False)

						If Not InterSec Is Nothing Then
							HitDist = GetDist2d(tVertizes(NextVertex), InterSec)
							' HitDist is measured to the boundary hit before InterSec is moved, so
							' Streckentest ranks raw boundary distances while the stored point is
							' the halfway point.
							If ((HitDist < Streckentest) And (HitDist > NearEnd)) Then

								Dim x, y As Double
								' Example: vertex (0,0) and boundary hit (8,6) give x=4, y=3, so
								' the candidate becomes (4,3), midway across the area.
								x = (InterSec.X - (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).X) / 2
								y = (InterSec.Y - (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).Y) / 2

								InterSec.X = (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).X + x
								InterSec.Y = (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).Y + y

								' Midpoints outside the area are dropped, so each vertex
								' contributes at most one inner point.
								If PointInArea(InterSec, tVertizes, Nothing) = 1 Then
									Streckentest = HitDist
									LastTempCenterPoint = InterSec

								End If
							End If
						End If
					Next
					' Streckentest still at FarEnd means no accepted hit for this vertex;
					' otherwise its best point is kept and the sentinel reset for the next vertex.
					If Not (Streckentest = FarEnd) Then
						Streckentest = FarEnd
						tempCenterVertizes1.Add(LastTempCenterPoint)

					End If
				Next

				' With fewer than two candidates no chain is built and this start edge is
				' discarded.
				If tempCenterVertizes1.Count > 1 Then
					Dim tmpVert As OOCGeomBaseXYZR
					tmpVert = TempCenterVertizes(0)
					' GetNextPoint tags every point it returns as FOUND, so each call consumes one
					' candidate and the loop ends once none qualifies.
					Do While Not tmpVert Is Nothing
						tmpVert = GetNextPoint(TempCenterVertizes, tempCenterVertizes1, tVertizes)
						If Not tmpVert Is Nothing Then
							TempCenterVertizes.Add(tmpVert)
						End If

					Loop

					Dim Base, p As OOCGeomBaseXYZR
					If TempCenterVertizes.Count > 2 Then
						Base = TempCenterVertizes(TempCenterVertizes.Count - 2)
						p = TempCenterVertizes(TempCenterVertizes.Count - 1)
					Else
						Base = TempCenterVertizes(TempCenterVertizes.Count - 2)
						p = TempCenterVertizes(TempCenterVertizes.Count - 1)
					End If

					' The last segment, Base to p, is extended: Intersection treats it as an
					' infinite line, so the edge hit nearest to p, excluding p itself at distance
					' zero, becomes the closing boundary point.
					Streckentest = FarEnd

					For j = 0 To tVertizes.Count - 2
						v1 = tVertizes(j)
						v2 = tVertizes(j + 1)
						InterSec = Intersection(Base, p, v1, v2, False)
						If InterSec Is Nothing Then Continue For

						HitDist = GetDist2d(p, InterSec)
						If ((HitDist < Streckentest) And (HitDist <> 0)) Then
							Streckentest = HitDist
							LastTempCenterPoint = InterSec
						End If
					Next

					If Not (Streckentest = FarEnd) Then
						TempCenterVertizes.Add(LastTempCenterPoint)
					End If

				Else
					tempCenterVertizes1 = Nothing
					TempCenterVertizes = Nothing
				End If

				' Chains compete by 2D length; the longest survives, and it must exceed NearEnd
				' because MaxCntLineLen starts there.
				If Not TempCenterVertizes Is Nothing Then
					If VertizesLength2D(TempCenterVertizes) > MaxCntLineLen Then
						MaxCntLineLen = VertizesLength2D(TempCenterVertizes)
						TempResult = TempCenterVertizes
					End If
				End If
			End If
		Next

		' With more than three points the start is also pushed out to the boundary along the line
		' from point 2 through point 1.
		If TempResult.Count > 3 Then
			Dim TTempInterSec As OOCGeomBaseXYZR

			Streckentest = FarEnd
			Dim TempInterSec As OOCGeomBaseXYZR = Nothing

			Dim HelpAngle1 As Double = AngleFromXAxis(DirectCast(TempResult(2), OOCGeomBaseXYZR), DirectCast(TempResult(1), OOCGeomBaseXYZR))

			For j = 0 To tVertizes.Count - 2
				TTempInterSec = Nothing
				' Ext1=False keeps the polygon edge bounded while Ext2=True extends the line
				' through points 1 and 2 both ways; GetEndpoints also accepts an endpoint touching
				' the other line.
				TTempInterSec = IntersectionVector(DirectCast(tVertizes(j), OOCGeomBaseXYZR), DirectCast(tVertizes(j + 1), OOCGeomBaseXYZR), DirectCast(TempResult(1), OOCGeomBaseXYZR), DirectCast(TempResult(2), OOCGeomBaseXYZR), False, True, True)

				If Not TTempInterSec Is Nothing Then

					' Since the line runs both ways, a hit is accepted only when the direction
					' from point 1 to it matches the direction from point 2 to point 1, so it lies
					' beyond point 1; the first such edge wins.
					If CmpVal(AngleFromXAxis(DirectCast(TempResult(1), OOCGeomBaseXYZR), TTempInterSec), HelpAngle1) Then
						TempInterSec = TTempInterSec
						Exit For
					End If
				End If

			Next

			If Not TempInterSec Is Nothing Then
				' Reverse, drop, add, reverse replaces element 0: [M,A,B,C] becomes [C,B,A,M],
				' then [C,B,A,H], then [H,A,B,C].
				TempResult.Reverse()
				TempResult.RemoveAt(TempResult.Count - 1)
				TempResult.Add(TempInterSec)
				TempResult.Reverse()

			End If
		End If


		If Not TempResult Is Nothing Then

			Return TempResult

		End If

' A runtime error from above lands here; it is cleared and the function returns Nothing.
ErrHandler:
		If Err.Number <> 0 Then
			CenterLine = Nothing
			Err.Clear()
		End If
		On Error GoTo 0

	End Function

	''' <summary>
	''' Same candidate gathering and chaining as the other overload, but from a caller-chosen edge
	''' p1 to p2, with no diameter filter, no length comparison and no extension at the start;
	''' returns Nothing when fewer than two inner candidates exist.
	''' </summary>
	Public Function CenterLine(p1 As OOCGeomBaseXYZR, p2 As OOCGeomBaseXYZR, tVertizes As TORTERIOArray) As TORTERIOArray

		Dim NextVertex, i As Integer
		Dim HitDist As Double

		Dim Center As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0, 0, 0)
		Dim InterSec As OOCGeomBaseXYZR = Nothing
		Dim EdgeMid As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0, 0, 0)
		Dim v1, v2, w1, w2 As OOCGeomBaseXYZR

		Dim LastTempCenterPoint As OOCGeomBaseXYZR = Nothing
		Dim tempCenterVertizes1 As TORTERIOArray = New TORTERIOArray
		Dim tempCenterVertizesFinal As TORTERIOArray = New TORTERIOArray
		Dim TempCenterVertizes As TORTERIOArray = New TORTERIOArray

		Dim Minimum As Double = FarEnd
		CenterLine = Nothing

		EdgeMid.X = p1.X + (p2.X - p1.X) / 2
		EdgeMid.Y = p1.Y + (p2.Y - p1.Y) / 2
		' The chain starts at the edge midpoint; tempCenterVertizesFinal collects one candidate
		' per vertex and GetNextPoint appends to tempCenterVertizes1.
		tempCenterVertizes1.Add(EdgeMid)

		For NextVertex = 1 To tVertizes.Count - 1

			If NextVertex = tVertizes.Count - 1 Then
				Center = AngleSymetrale(DirectCast(tVertizes(NextVertex), OOCGeomBaseXYZR),
											DirectCast(tVertizes(NextVertex - 1), OOCGeomBaseXYZR), DirectCast(tVertizes(1), OOCGeomBaseXYZR),
											20, False)
			Else
				Center = AngleSymetrale(DirectCast(tVertizes(NextVertex), OOCGeomBaseXYZR),
											DirectCast(tVertizes(NextVertex - 1), OOCGeomBaseXYZR), DirectCast(tVertizes(NextVertex + 1), OOCGeomBaseXYZR), 20, False)
			End If

			For i = 0 To tVertizes.Count - 2
				v1 = tVertizes(i)
				v2 = tVertizes(i + 1)
				InterSec = Intersection(tVertizes(NextVertex), Center, v1, v2)

				If Not InterSec Is Nothing Then
					HitDist = GetDist2d(tVertizes(NextVertex), InterSec)
					If ((HitDist < Minimum) And (HitDist > NearEnd)) Then

						Dim x, y As Double
						x = (InterSec.X - (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).X) / 2
						y = (InterSec.Y - (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).Y) / 2

						InterSec.X = (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).X + x
						InterSec.Y = (TryCast(tVertizes(NextVertex), OOCGeomBaseXYZR)).Y + y

						If PointInArea(InterSec, tVertizes, Nothing) = 1 Then
							Minimum = HitDist
							LastTempCenterPoint = InterSec

						End If
					End If
				End If
			Next

			' Minimum left at FarEnd means this vertex gave no inside midpoint; otherwise its
			' nearest one joins the candidates.
			If Not (Minimum = FarEnd) Then
				Minimum = FarEnd
				TempCenterVertizes.Add(LastTempCenterPoint)
				TempCenterVertizes.Clear()
				tempCenterVertizesFinal.Add(LastTempCenterPoint)
			End If
		Next


		If tempCenterVertizesFinal.Count > 1 Then
			Dim tmpVert As OOCGeomBaseXYZR
			tmpVert = tempCenterVertizes1(0)
			Do While Not tmpVert Is Nothing
				tmpVert = GetNextPoint(tempCenterVertizes1, tempCenterVertizesFinal, tVertizes)
				If Not tmpVert Is Nothing Then tempCenterVertizes1.Add(tmpVert)
			Loop

			' The last chain segment is extended as in the other overload: the edge crossing
			' nearest to v2, but not at v2 itself, closes the line; a missing hit counts as FarEnd
			' and is never chosen.
			v1 = tempCenterVertizes1(tempCenterVertizes1.Count - 2)
			v2 = tempCenterVertizes1(tempCenterVertizes1.Count - 1)
			Minimum = FarEnd

			For i = 0 To tVertizes.Count - 2
				w1 = tVertizes(i)
				w2 = tVertizes(i + 1)
				InterSec = Intersection(v1, v2, w1, w2)
				If Not InterSec Is Nothing Then
					HitDist = GetDist2d(v2, InterSec)
				Else
					HitDist = FarEnd
				End If
				If ((HitDist < Minimum) And (HitDist <> 0)) Then
					Minimum = HitDist
					LastTempCenterPoint = InterSec
				End If
			Next

			If Not (Minimum = FarEnd) Then
				tempCenterVertizes1.Add(LastTempCenterPoint)
			End If
		Else
			tempCenterVertizesFinal = Nothing
			tempCenterVertizes1 = Nothing
		End If

		If tempCenterVertizes1 IsNot Nothing Then

			Return tempCenterVertizes1
		Else
			CenterLine = Nothing
		End If
	End Function

#End Region

	''' <summary>
	''' Picks the next chain point from the candidate list and tags it FOUND; returns Nothing when
	''' none qualifies. Tags live on the shared candidate objects, so they persist across calls on
	''' the same list; tVertizes is only read.
	''' </summary>
	Public Function GetNextPoint(ByRef tCenterVertizes As TORTERIOArray, ByRef tTempCenterVertizes As TORTERIOArray, ByRef tVertizes As TORTERIOArray) As OOCGeomBaseXYZR

		Dim CenterAngle, bfHelpAngle As Double
		Dim RetVal As OOCGeomBaseXYZR = Nothing
		Dim FirstLine As Boolean = False
		Dim LastPoint, NewPoint, LastButOne As OOCGeomBaseXYZR
		Dim Cnt As Integer
		Dim IntersectFlag As Boolean = False

		LastPoint = tCenterVertizes(tCenterVertizes.Count - 1)
		' Heading of the chain's last segment; a one-point chain has none, so scoring falls back
		' to pure distance and the turn limit is lifted.
		If tCenterVertizes.Count > 1 Then
			LastButOne = tCenterVertizes(tCenterVertizes.Count - 2)
			CenterAngle = AngleFromXAxis(LastButOne, LastPoint)
		Else
			FirstLine = True
			CenterAngle = 0
		End If

		Dim Cutter As Double = FarEnd
		GetNextPoint = Nothing
		For Each pnt As OOCGeomBaseXYZR In tTempCenterVertizes

			IntersectFlag = True

			bfHelpAngle = GetDist2d(LastPoint, pnt)

			NewPoint = pnt

			Dim HelpAngle As Double

			' Turn relative to the current heading, folded by PI2 into -π..π so left and right
			' turns of equal size score alike.
			HelpAngle = AngleFromXAxis(LastPoint, NewPoint) - CenterAngle
			If Math.Abs(HelpAngle) > Math.PI Then
				HelpAngle = IIf(HelpAngle > 0, HelpAngle - PI2, HelpAngle + PI2)
			End If

			If Not FirstLine Then
				' Score is distance squared times turn size. Example: a candidate 2 away turning
				' 0.5 scores 2; one 1 away turning 0.8 scores 0.8 and wins, while a turn of 1.0
				' exceeds MaxCenterAngle and is rejected.
				bfHelpAngle = bfHelpAngle * bfHelpAngle * Math.Abs(HelpAngle)
			End If

			' The NearEnd floor applies to the distance, so a candidate straight ahead (turn 0)
			' scores 0 and is the best pick.
			If bfHelpAngle < Cutter And GetDist2d(LastPoint, NewPoint) > NearEnd Then
				If (Not NewPoint.TempStr = "FOUND") And (Not NewPoint.TempStr = "X") Then
					If ((Math.Abs(HelpAngle) < MaxCenterAngle) Or FirstLine) Then
						' A step that strictly crosses a polygon edge, per Intersection2, is
						' rejected, except from the first point, where crossings are ignored.
						For Cnt = 0 To tVertizes.Count - 2
							If Not Intersection2(LastPoint, NewPoint, tVertizes(Cnt), tVertizes(Cnt + 1)) Is Nothing Then
								If Not FirstLine Then
									IntersectFlag = False
									Exit For
								End If
							End If
						Next

						If IntersectFlag = True Then
							Cutter = bfHelpAngle
							RetVal = NewPoint
						End If
					End If
				End If
			End If
			' A distance below NearEnd marks the candidate "X". It is then skipped in this call and
			' in every later call on the same candidate list.
			If (GetDist2d(LastPoint, NewPoint) < NearEnd) Then
				NewPoint.TempStr = "X"
			End If
		Next

		' Tagging the winner FOUND keeps it from being chosen again, which is what ends the
		' caller's loop.
		If Not RetVal Is Nothing Then
			RetVal.TempStr = "FOUND"
			GetNextPoint = RetVal
			Exit Function
		Else
			GetNextPoint = Nothing
		End If
	End Function

#Region "Intersection methods"

	''' <summary>
	''' Quick distance reject: if two segments meet, an endpoint of one lies within the sum of both
	''' lengths of any endpoint of the other, so a larger gap rules out a crossing. Example: lengths
	''' 3 and 4 with endpoints 10 apart give False. True only means a crossing is possible.
	''' </summary>
	Private Function PossibleIntersection(g11 As OOCGeomBaseXYZR, g12 As OOCGeomBaseXYZR, g21 As OOCGeomBaseXYZR, g22 As OOCGeomBaseXYZR,
										  Optional Ext1 As Boolean = True, Optional Ext2 As Boolean = False, Optional GetEndpoints As Boolean = True) As Boolean

		Dim DN12 As Double, DN1 As Double
		DN12 = GetDist2d(g11, g12)
		DN1 = DN12 + GetDist2d(g21, g22)

		If GetDist2d(g11, g21) > DN1 Then
			Return False
		End If
		If GetDist2d(g11, g22) > DN1 Then
			Return False
		End If
		If GetDist2d(g12, g21) > DN1 Then
			Return False
		End If
		If GetDist2d(g11, g22) > DN1 Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Solves both lines parametrically: ua is the position along g11 to g12 and ub along g21 to
	''' g22. Ext1 and Ext2 drop the range check on the first or second line. Example: (0,0)-(10,0)
	''' with (5,-5)-(5,5) gives Bd=10, prev=5, ub=0.5, ua=0.5, hit (5,0).
	''' </summary>
	Public Function IntersectionVector(g11 As OOCGeomBaseXYZR, g12 As OOCGeomBaseXYZR, g21 As OOCGeomBaseXYZR, g22 As OOCGeomBaseXYZR,
					 Optional Ext1 As Boolean = True, Optional Ext2 As Boolean = False, Optional GetEndpoints As Boolean = True) As OOCGeomBaseXYZR

		Dim prev, xi, yi, ua, ub, d2, Bd As Double
		Dim RetVal As OOCGeomBaseXYZR = Nothing
		Dim Falsch, Falsch1 As Boolean
		Dim xg1 = g11.X
		Dim yg1 = g11.Y
		Dim xg2 = g12.X
		Dim yg2 = g12.Y
		Dim xh1 = g21.X
		Dim yh1 = g21.Y
		Dim xh2 = g22.X
		Dim yh2 = g22.Y

		' Dividing by the first line's X extent is done only when it exceeds NearEnd; otherwise
		' the same equations are solved with X and Y swapped, dividing by its Y extent.
		If Math.Abs(xg2 - xg1) > NearEnd Then

			Bd = yh2 - yh1 - (yg2 - yg1) * ((xh2 - xh1) / (xg2 - xg1))
			If Not Bd = 0 Then
				prev = yg1 - yh1 + ((yg2 - yg1) * ((xh1 - xg1) / (xg2 - xg1)))
				ub = prev / Bd
				ua = (xh1 - xg1) / (xg2 - xg1) + (xh2 - xh1) * ub / (xg2 - xg1)
			Else
				Falsch = True
			End If
		Else
			Falsch = True
		End If

		If Falsch = True Then
			If Not (yg2 - yg1) = 0 Then
				d2 = xh2 - xh1 - (xg2 - xg1) * ((yh2 - yh1) / (yg2 - yg1))
				If Not d2 = 0 Then
					prev = xg1 - xh1 + ((xg2 - xg1) * ((yh1 - yg1) / (yg2 - yg1)))
					ub = prev / d2
					ua = (yh1 - yg1) / (yg2 - yg1) + (yh2 - yh1) * ub / (yg2 - yg1)
				Else
					Falsch1 = True
				End If
			Else
				' Falsch1 marks parallel lines or a first line with no usable extent, and then no
				' solved point is built.
				If (yg2 - yg1) = 0 Then Falsch1 = True
			End If
		End If

		Dim DN22 = GetDist2d(g12, g11)
		' ua times the first length is the signed distance of the hit from g11; it counts as on
		' the segment between -GeomTolerance and the length plus GeomTolerance.
		Dim DN1 = ua * DN22
		Dim DN12 = GetDist2d(g22, g21)
		Dim DN2 = ub * DN12

		If ((DN1 >= -MABaseApp.GeomTolerance) And (DN1 <= (DN22 + MABaseApp.GeomTolerance))) Or (Ext1 = True) Then
			If ((DN2 >= -MABaseApp.GeomTolerance) And (DN2 <= (DN12 + MABaseApp.GeomTolerance))) Or (Ext2 = True) Then
				If Not Falsch1 = True Then
					xi = xg1 + (xg2 - xg1) * ua
					yi = yg1 + (yg2 - yg1) * ua
					RetVal = New OOCGeomBaseXYZR(xi, yi, 0)
				End If
			End If
		End If

		' Fallback when nothing was solved: an endpoint lying on the other segment, but not equal
		' to either of its ends, is returned; later tests overwrite earlier ones, so g12 has the
		' last say.
		If RetVal Is Nothing Then
			If GetEndpoints = True Then
				If PointOnLine(g11, g12, g21) Then
					If (Not CmpPoint(g11, g21)) And (Not CmpPoint(g12, g21)) Then
						RetVal = g21
					End If
				End If
				If PointOnLine(g11, g12, g22) Then
					If (Not CmpPoint(g11, g22)) And (Not CmpPoint(g12, g22)) Then
						RetVal = g22
					End If
				End If
				If PointOnLine(g21, g22, g11) Then
					If (Not CmpPoint(g21, g11)) And (Not CmpPoint(g22, g11)) Then
						RetVal = g11
					End If
				End If
				If PointOnLine(g21, g22, g12) Then
					If (Not CmpPoint(g21, g12)) And (Not CmpPoint(g22, g12)) Then
						RetVal = g12
					End If
				End If
			End If
		End If

		If Not RetVal Is Nothing Then
			' A non-Nothing result is rebuilt as a new object, so callers such as CenterLine can
			' move it without altering an input vertex.
			RetVal = New OOCGeomBaseXYZR(RetVal.X, RetVal.Y, RetVal.Z, RetVal.Rotation)
		End If

		IntersectionVector = RetVal
	End Function


	''' <summary>
	''' True when pnt matches at least two entries among all but the last of pnts; the scan stops at
	''' the second match.
	''' </summary>
	Private Function IsSelfConPnt(pnts As TORTERIOArray, pnt As OOCGeomBaseXYZR) As Boolean
		Dim HitCnt As Integer = 0
		For Cnt = 0 To pnts.Count - 2
			If CmpPoint(pnts(Cnt), pnt) Then
				HitCnt += 1
			End If
			If HitCnt = 2 Then
				Return True
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Intersects the infinite line through v1 and v2 with segment w1 to w2; only w's X and Y
	''' ranges, widened by NearEnd, are checked, so the hit may lie beyond v2. R and S flag vertical
	''' lines, which have no slope. Example: (0,0)-(1,1) with vertical (4,0)-(4,10) gives (4,4).
	''' </summary>
	Public Function Intersection(v1 As OOCGeomBaseXYZR, v2 As OOCGeomBaseXYZR, w1 As OOCGeomBaseXYZR, w2 As OOCGeomBaseXYZR, Optional Virtual As Boolean = False) As OOCGeomBaseXYZR
		Dim RetVal As OOCGeomBaseXYZR
		Dim a, b, d1, d2, xDiff, yDiff As Double

		Dim R As Boolean
		Dim S As Boolean
		Dim T As Boolean

		R = False
		S = False
		T = False
		RetVal = Nothing

		xDiff = v2.X - v1.X
		yDiff = v2.Y - v1.Y

		If Not xDiff = 0 Then
			a = yDiff / xDiff
		Else
			a = 0
			R = True
		End If

		xDiff = w2.X - w1.X
		yDiff = w2.Y - w1.Y

		If Not xDiff = 0 Then
			b = yDiff / xDiff
		Else
			b = 0
			S = True
		End If

		' Equal slopes count as parallel and give Nothing unless exactly one line is vertical; two
		' vertical lines both get slope 0 with R equal to S, so they are rejected as well.
		If Not a = b OrElse R <> S Then
			d1 = v1.Y - v1.X * a
			d2 = w1.Y - w1.X * b

			RetVal = New OOCGeomBaseXYZR(0, 0, 0)

			If R Or S Then
				If R Then
					RetVal.X = v1.X
					RetVal.Y = b * RetVal.X + d2
				Else
					RetVal.X = w1.X
					RetVal.Y = a * RetVal.X + d1
				End If
			Else
				RetVal.X = (d1 - d2) / (b - a)
				RetVal.Y = a * RetVal.X + d1
			End If

			If (w1.X > w2.X) Then
				If Not ((RetVal.X <= w1.X + NearEnd) And (RetVal.X >= w2.X - NearEnd)) Then
					T = True
				End If
			Else
				If Not ((RetVal.X >= w1.X - NearEnd) And (RetVal.X <= w2.X + NearEnd)) Then
					T = True
				End If
			End If

			If (w1.Y > w2.Y) Then
				If Not ((RetVal.Y <= w1.Y + NearEnd) And (RetVal.Y >= w2.Y - NearEnd)) Then
					T = True
				End If
			Else
				If Not ((RetVal.Y >= w1.Y - NearEnd) And (RetVal.Y <= w2.Y + NearEnd)) Then
					T = True
				End If
			End If

		End If

		If T = True Then
			RetVal = Nothing
		End If
		Intersection = RetVal
	End Function


	''' <summary>
	''' Strict test: the hit must lie strictly inside the ranges of both segments on each axis the
	''' segment spans (a vertical segment has no X range, a horizontal one no Y range), so touching
	''' an endpoint does not count. Virtual=True returns the hit anyway.
	''' </summary>
	Public Function Intersection2(v1 As OOCGeomBaseXYZR, v2 As OOCGeomBaseXYZR, w1 As OOCGeomBaseXYZR, w2 As OOCGeomBaseXYZR, Optional Virtual As Boolean = False) As OOCGeomBaseXYZR
		Dim RetVal As OOCGeomBaseXYZR
		Dim a, b, d1, d2, xDiff, yDiff As Double

		Dim T As Boolean

		T = False

		RetVal = Nothing

		xDiff = v2.X - v1.X
		yDiff = v2.Y - v1.Y
		If Not xDiff = 0 Then
			a = yDiff / xDiff
		Else
			a = 0
		End If
		xDiff = w2.X - w1.X
		yDiff = w2.Y - w1.Y
		If Not xDiff = 0 Then
			b = yDiff / xDiff
		Else
			b = 0
		End If
		' Vertical lines also get slope 0 here, so exact X equality of the endpoints, not a flag,
		' tells vertical from horizontal in this test and the solve below.
		If Not a = b OrElse (v1.X = v2.X) <> (w1.X = w2.X) Then

			d1 = v1.Y - v1.X * a
			d2 = w1.Y - w1.X * b

			RetVal = New OOCGeomBaseXYZR(0, 0, 0)

			If (v1.X = v2.X) Or (w1.X = w2.X) Then
				If v1.X = v2.X Then
					RetVal.X = v1.X
					RetVal.Y = b * RetVal.X + d2
				Else
					RetVal.X = w1.X
					RetVal.Y = a * RetVal.X + d1
				End If
			Else
				RetVal.X = (d1 - d2) / (b - a)
				RetVal.Y = a * RetVal.X + d1

			End If

			' A zero-length segment reaches the ElseIf branches on both axes and can never pass.
			If (w1.X > w2.X) Then
				If Not (RetVal.X < w1.X And RetVal.X > w2.X) Then
					T = True
				End If
			ElseIf (w1.X < w2.X) OrElse (w1.Y = w2.Y) Then
				If Not (RetVal.X > w1.X And RetVal.X < w2.X) Then
					T = True
				End If
			End If
			If (w1.Y > w2.Y) Then
				If Not (RetVal.Y < w1.Y And RetVal.Y > w2.Y) Then
					T = True
				End If
			ElseIf (w1.Y < w2.Y) OrElse (w1.X = w2.X) Then
				If Not (RetVal.Y > w1.Y And RetVal.Y < w2.Y) Then
					T = True
				End If
			End If
			If (v1.X > v2.X) Then
				If Not (RetVal.X < v1.X And RetVal.X > v2.X) Then
					T = True
				End If
			ElseIf (v1.X < v2.X) OrElse (v1.Y = v2.Y) Then
				If Not (RetVal.X > v1.X And RetVal.X < v2.X) Then
					T = True
				End If
			End If
			If (v1.Y > v2.Y) Then
				If Not (RetVal.Y < v1.Y And RetVal.Y > v2.Y) Then
					T = True
				End If
			ElseIf (v1.Y < v2.Y) OrElse (v1.X = v2.X) Then
				If Not (RetVal.Y > v1.Y And RetVal.Y < v2.Y) Then
					T = True
				End If
			End If
		End If

		If T = True And Virtual = False Then
			RetVal = Nothing

		End If
		Intersection2 = RetVal
	End Function

	''' <summary>
	''' Point at distance d from P in direction w, in radians as Math.Cos and Math.Sin take it; Z is
	''' 0 whatever P holds. Example: P (1,1), w 0, d 5 gives (6,1).
	''' </summary>
	Public Function Polarpoint(P As OOCGeomBaseXYZR, w As Double, d As Double) As OOCGeomBaseXYZR
		Dim RetVal As OOCGeomBaseXYZR = New OOCGeomBaseXYZR(0, 0, 0)
		RetVal.X = P.X + Math.Cos(w) * d
		RetVal.Y = P.Y + Math.Sin(w) * d
		Polarpoint = RetVal
	End Function

	''' <summary>
	''' For each parent vertex the bisector line from AngleSymetrale with ProFac is cut with the
	''' child's edges and the nearest distance is recorded. Returns 1 and raises a draw-test event
	''' when the standard deviation of those distances is below 300, else 0.
	''' </summary>
	Public Function IsSimilar(ByRef tParent As OOCGeomPoly,
							   ByRef tChild As OOCGeomPoly, Optional ByRef BaseApp As Application = Nothing) As Integer
		Dim CurVertex, i As Integer
		Dim TempCenter As OOCGeomBaseXYZR
		Dim Stretching As Double = FarEnd
		Dim Stretchings As New TORTERIOArray
		Dim Entry, c, Average, Sum, SquareSum, Deviation As Double
		Dim v1, v2 As OOCGeomBaseXYZR
		Dim TempIntersection As OOCGeomBaseXYZR
		Dim ProFac As Double = 15
		For CurVertex = 1 To tParent.Vertizes.Count - 1
			If CurVertex = (tParent.Vertizes.Count - 1) Then
				TempCenter = AngleSymetrale(DirectCast(tParent.Vertizes(CurVertex), OOCGeomBaseXYZR),
											DirectCast(tParent.Vertizes(CurVertex - 1), OOCGeomBaseXYZR), DirectCast(tParent.Vertizes(1), OOCGeomBaseXYZR),
											ProFac, False)
			Else
				TempCenter = AngleSymetrale(DirectCast(tParent.Vertizes(CurVertex), OOCGeomBaseXYZR),
											DirectCast(tParent.Vertizes(CurVertex - 1), OOCGeomBaseXYZR), DirectCast(tParent.Vertizes(CurVertex + 1), OOCGeomBaseXYZR), ProFac, False)
			End If

			For i = 0 To tChild.Vertizes.Count - 2
				v1 = tChild.Vertizes(i)
				v2 = tChild.Vertizes(i + 1)
				' Ext1=True makes the bisector an infinite line, so child edges on either side of
				' the vertex count, while child edges stay bounded.
				TempIntersection = IntersectionVector(DirectCast(tParent.Vertizes(CurVertex), OOCGeomBaseXYZR),
												TempCenter, v1, v2, True, False, True)
				If Not TempIntersection Is Nothing Then
					Entry = GetDist2d(tParent.Vertizes(CurVertex), TempIntersection)
					TempIntersection = Nothing
					If Entry < Stretching Then
						Stretching = Entry
					End If
				End If

			Next
			If Not Stretching = FarEnd Then
				Stretchings.Add(Stretching)
				Stretching = FarEnd
			End If

		Next

		If Stretchings.Count > 0 Then
			For i = 0 To Stretchings.Count - 1
				c = CDbl(Stretchings(i))
				Sum = Sum + c
				SquareSum = SquareSum + c ^ 2
			Next
			Average = Sum / Stretchings.Count
			' Sample standard deviation from running sums; Abs shields rounding below zero.
			' Example: 10, 20, 30 give Sum 60, SquareSum 1400, (1400-1200)/2 = 100, deviation 10.
			Deviation = Math.Sqrt(Math.Abs(1 / (Stretchings.Count - 1) * (SquareSum - (Average * Sum))))
		End If

		' With no recorded distances Deviation stays 0, so the result is 1.
		If Deviation < 300 Then
			IsSimilar = 1
			' Int truncates the deviation handed to the event.
			MABaseApp.EventStarter_GeomDrawTest(tChild.Vertizes, Int(Deviation), False)
		Else
			IsSimilar = 0
		End If
	End Function

	Public Function GetNeighbours(ByRef tBase As OOCGeomPoly, ByRef tGeomObjects As TORTERIOArray,
									  Optional AttributesMatch As Collection = Nothing, Optional depth As Integer = 1,
											Optional MatchingAttributes As Boolean = True) As TORTERIOArray

		' The result comes straight from tBase.NeighbourObjects.
		Return tBase.NeighbourObjects

	End Function

#End Region

#End Region

#End Region

End Module
End Namespace
