' Geometry helpers for polylines and polygons built from OOCGeomBaseXYZR vertices, many of them
' judging 2D closeness against the shared MABaseApp.GeomTolerance. CalcNeighbours finds polygons
' that share a vertex with a base polygon, filters them through MatchAttributeColAr and
' MatchAttributes, and can recurse ring by ring, using each polygon's TempStr as a visited mark.
' PointDistribute places rotated points along a vertex chain by one of several spacing schemes.
' The remaining functions compare points and values within the tolerance, test whether a point
' lies on an outline, and measure extents, lengths and perpendicular distances; NormalDist briefly
' scales the shared tolerance, so anything it calls sees the larger value.
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Module M_Math
	''' <summary>
	''' Returns the polygons in tGeomObjects that share at least one vertex (within GeomTolerance)
	''' with tBase, or Nothing when none is found or an error occurs. With depth 2 the neighbours of
	''' those neighbours are appended too; depth 1 returns only direct ones. MatchingAttributes =
	''' False keeps only candidates that fail AttributesMatch. With WriteNeiIds nothing is added to
	''' the result; instead each base vertex starting an edge shared with a neighbour gets that
	''' neighbour's ExternalID, and polygons whose hex ID is listed in InnerIDs are skipped.
	''' </summary>
	Public Function CalcNeighbours(ByRef tBase As OOCGeomPoly, ByRef tGeomObjects As TORTERIOArray, Optional ByVal AttributesMatch As TORTERIOArray = Nothing, Optional ByVal depth As Int32 = 1, Optional ByVal MatchingAttributes As Boolean = True, Optional WriteNeiIds As Boolean = False, Optional ByVal InnerIDs As String = "") As TORTERIOArray
		On Error GoTo CalcNeighbours_Error


		Const calcState = "NE"

		Dim NMAr As New TORTERIOArray

		NMAr.TreeToBuild = False

		' Candidates come from the tree query over tBase's extents; the vertex comparison below
		' runs only on these.
		Dim tNeigbours As TORTERIOArray = tGeomObjects.TreeGetElementsByArea(tBase.Extents(0), tBase.Extents(1))

		' Clears IDs written by an earlier WriteNeiIds pass, so afterwards a base vertex holds an
		' ID only if it starts an edge shared in this run.
		For Each TempLinePt As OOCGeomBaseXYZR In tBase.Vertizes
			TempLinePt.TempStr = ""
		Next

		' Min X, min Y, max X, max Y of the base, computed once and compared with each candidate's
		' box by PossibleCut before the costlier vertex-by-vertex loop.
		Dim tBaseExtents() As Double = GetAreaExtents(tBase.Vertizes)

		For Each tNeigbour As OOCGeomPoly In tNeigbours
			Dim foundPoint As Boolean = False
			Dim NeiTest As Boolean
			'AttributesMatch und MatchingAttributes aud TRUE
			'AttributesMatchAr kann aus mehreren Col bestehen
			'Attributes matchen = false neste NEI
			If tNeigbour.TempStr <> calcState Then
				If AttributesMatch IsNot Nothing Then
					' Example: with MatchingAttributes = False, a candidate satisfying one of the
					' collections gives True = False, so it is dropped.
					NeiTest = (MatchAttributeColAr(AttributesMatch, tNeigbour.Attributes) = MatchingAttributes)
				Else
					NeiTest = True
				End If
			Else
				NeiTest = False
			End If

			If NeiTest Then
				Dim ComparewithID As Boolean = False
				If WriteNeiIds Then
					' Both sides are wrapped in semicolons so that ID 1 does not match inside
					' "3;12". The IDs are listed in hex, as the dissolve lists them.
					If (";" & InnerIDs & ";").IndexOf(";" & Hex(tNeigbour.ExternalID) & ";") >= 0 Then ComparewithID = True
				End If

				If WriteNeiIds = False OrElse (WriteNeiIds AndAlso ComparewithID = False) Then

					Dim TestCutArea As Boolean = False
					' Skips any candidate carrying the base's own ExternalID, such as the base
					' itself.
					If tBase.ExternalID <> tNeigbour.ExternalID Then
						TestCutArea = PossibleCut(tBaseExtents, GetAreaExtents(tNeigbour.Vertizes))
					End If
					If TestCutArea Then
						' Both loops stop one short of the last vertex, so indices i + 1 and j + 1
						' below always exist.
						For i As Int32 = 0 To tBase.Vertizes.Count - 2
							For j As Int32 = 0 To tNeigbour.Vertizes.Count - 2
								If GetDist2d(tBase.Vertizes(i), tNeigbour.Vertizes(j)) < _
								   MABaseApp.GeomTolerance Then

									' Visited mark for the recursive pass, set only on a neighbour
									' sharing a vertex, so deeper calls skip it. A negative depth
									' never counts down to 1, so recursion then runs until no
									' unmarked neighbour is left.
									If depth > 1 Or depth < 0 Then tNeigbour.TempStr = calcState
									foundPoint = True
									If WriteNeiIds Then
										' Checks whether the shared vertex begins a shared edge:
										' the next base vertex must equal the neighbour's next
										' vertex (edge running the same way) or its previous one
										' (running the opposite way). For j = 0 the previous
										' vertex is taken from index Count - 2.
										If CmpPoint(tBase.Vertizes(i + 1), tNeigbour.Vertizes(j + 1)) OrElse _
										   CmpPoint(tBase.Vertizes(i + 1), tNeigbour.Vertizes(IIf(j > 0, j - 1, tNeigbour.Vertizes.Count - 2))) Then

											tBase.Vertizes(i).TempStr = tNeigbour.ExternalID.ToString
											MABaseApp.EventStarter_DebugDrawLine(tBase.Vertizes(i), tBase.Vertizes(i + 1), 6)

											' Leaves only the neighbour's vertex loop; the base
											' vertex loop continues, so every shared edge of tBase
											' gets tagged.
											Exit For
										End If
									End If
								End If

							Next
							' In the normal mode one shared vertex suffices: the neighbour is
							' added once and its comparison ends.
							If foundPoint AndAlso WriteNeiIds = False Then
								NMAr.AddG(tNeigbour)
								Exit For
							End If
						Next
					End If
				End If
			End If
		Next

		Dim tResult As TORTERIOArray = Nothing
		If NMAr.Count > 0 Then
			tResult = NMAr
			' The direct neighbours are snapshotted with ToArray because ArrayAdd grows tResult
			' during the loop. Each child call uses depth - 1, so depth 3 collects three rings.
			If depth > 1 Or depth < 0 Then
				For Each tmp As OOCGeomPoly In tResult.ToArray
					NMAr = Nothing
					NMAr = CalcNeighbours(tmp, tGeomObjects, AttributesMatch, depth - 1, MatchingAttributes, False, "")
					If NMAr IsNot Nothing Then TORTERIOArray.ArrayAdd(tResult, NMAr)
				Next
				' Clears the visited marks on everything collected so later calls start from
				' unmarked polygons.
				For Each tmp As OOCGeomPoly In tResult
					tmp.TempStr = ""
				Next
			End If
		Else
			tResult = Nothing
		End If

' Any runtime error in the search lands here and discards the partial result, so callers see
' Nothing both for failure and for no neighbours.
CalcNeighbours_Error:
		If ERR.Number <> 0% Then
			tResult = Nothing
			ERR.Clear()
		End If

		On Error GoTo 0
		Return tResult

	End Function

	''' <summary>
	''' True if AttributesToCheck satisfies at least one collection of AttributesMatchAr, an OR
	''' across collections; a Nothing or empty array counts as a match.
	''' </summary>
	Public Function MatchAttributeColAr(ByRef AttributesMatchAr As TORTERIOArray, ByRef AttributesToCheck As Collection) As Boolean
		Dim tColbool As Boolean
		If AttributesMatchAr IsNot Nothing AndAlso AttributesMatchAr.Count > 0 Then
			For Each tmp As Collection In AttributesMatchAr
				If MatchAttributes(tmp, AttributesToCheck) Then
					tColbool = True
					Exit For
				End If
			Next

		Else
			tColbool = True
		End If

		Return tColbool
	End Function

	''' <summary>
	''' True only when every attribute in AttributesMatch has its key in AttributesToCheck with an
	''' equal value, an AND across keys. Values are compared through CStr, so 5 and "5" count as
	''' equal. An empty or Nothing AttributesMatch matches anything; a missing key fails.
	''' </summary>
	Public Function MatchAttributes(ByRef AttributesMatch As Collection, ByRef AttributesToCheck As Collection) As Boolean
		Dim tResult As Boolean = True
		If AttributesMatch Is Nothing OrElse AttributesMatch.Count = 0 Then
			tResult = True
		Else
			Dim tmpVal1, tmpVal2 As Object
			For j As Int32 = 1 To AttributesMatch.Count
				tmpVal1 = CType(AttributesMatch(j), TORTERIOAttribute).Value
				If AttributesToCheck.Contains(CType(AttributesMatch(j), TORTERIOAttribute).Key) Then
					tmpVal2 = CType(AttributesToCheck(CType(AttributesMatch(j), TORTERIOAttribute).Key), TORTERIOAttribute).Value
				Else
					tResult = False 'nichts da was verglichen werden kann
					Exit For
				End If
				If CStr(tmpVal1) <> CStr(tmpVal2) Then
					tResult = False
					Exit For
				End If
			Next
		End If
		Return tResult
	End Function

	''' <summary>
	''' Compares only the entry keyed "TORTERIOKey_OOCObjectID" in AttributesMatch with
	''' AttributeToCheck's value, as strings; a Collection without that key makes the lookup throw.
	''' </summary>
	Public Function MatchAttributes(ByRef AttributesMatch As Collection, ByRef AttributeToCheck As TORTERIOAttribute) As Boolean
		Dim tResult As Boolean = True
		Dim tmpVal1, tmpVal2 As Object
		tmpVal1 = CType(AttributesMatch("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value
		tmpVal2 = AttributeToCheck.Value
		If CStr(tmpVal1) <> CStr(tmpVal2) Then
			tResult = False
		End If

		Return tResult
	End Function

	''' <summary>
	''' Moves the entries of ChangedVertizes that coincide with an old vertex whose position
	''' changed, returning True if any was moved. OldVertizes and NewVertizes pair by index and must
	''' match in count, otherwise nothing happens. Only old vertices inside the box with corners
	''' NeigbourExtents(0) (min) and NeigbourExtents(1) (max), borders included, are considered.
	''' </summary>
	Public Function UpdateVertizes(ByRef OldVertizes As TORTERIOArray, ByRef NewVertizes As TORTERIOArray, ByRef ChangedVertizes As TORTERIOArray, ByVal NeigbourExtents As TORTERIOArray) As Boolean
		On Error GoTo UpdateVertizes_Error

		Dim tResult As Boolean = False
		If OldVertizes.Count > 0 AndAlso ChangedVertizes.Count > 0 Then
			If OldVertizes.Count = NewVertizes.Count Then
				For i As Int32 = 0 To OldVertizes.Count - 1
					If GetDist2d(OldVertizes(i), NewVertizes(i)) > MABaseApp.GeomTolerance Then
						' The empty Then branch skips old vertices outside the neighbour box; only
						' the Else branch does work.
						If CType(OldVertizes(i), OOCGeomBaseXYZR).X < CType(NeigbourExtents(0), OOCGeomBaseXYZR).X _
						   OrElse CType(OldVertizes(i), OOCGeomBaseXYZR).X > CType(NeigbourExtents(1), OOCGeomBaseXYZR).X _
						   OrElse CType(OldVertizes(i), OOCGeomBaseXYZR).Y < CType(NeigbourExtents(0), OOCGeomBaseXYZR).Y _
						   OrElse CType(OldVertizes(i), OOCGeomBaseXYZR).Y > CType(NeigbourExtents(1), OOCGeomBaseXYZR).Y Then
						Else
							For j As Int32 = 0 To ChangedVertizes.Count - 1
								If GetDist2d(OldVertizes(i), ChangedVertizes(j)) < MABaseApp.GeomTolerance Then
									tResult = True
									' The entry is replaced by a new point built from only X, Y
									' and Z of the new vertex, so other holders of the old object
									' keep the old position.
									ChangedVertizes(j) = New OOCGeomBaseXYZR(CType(NewVertizes(i), OOCGeomBaseXYZR).X, CType(NewVertizes(i), OOCGeomBaseXYZR).Y, CType(NewVertizes(i), OOCGeomBaseXYZR).Z)
								End If
							Next
						End If
					End If
				Next
			End If
		End If

' Errors jump here and return whatever tResult held before the failure.
UpdateVertizes_Error:

		On Error GoTo 0
		Return tResult

	End Function

	''' <summary>
	''' Returns the perpendicular distance from Pnt to segment gp1-gp2 and sets vPoint to the foot,
	''' or returns -1 with vPoint Nothing when the foot falls off the segment or no intersection is
	''' found. With inTol, Pnt must first lie inside the segment's bounding box widened by twice
	''' GeomTolerance on each axis.
	''' </summary>
	Public Function NormalDist(ByRef gp1 As OOCGeomBaseXYZR, ByRef gp2 As OOCGeomBaseXYZR, ByRef Pnt As OOCGeomBaseXYZR, ByRef vPoint As OOCGeomBaseXYZR, Optional ByVal inTol As Boolean = False) As Double
		If inTol AndAlso Not CmpBEDoubleTol(gp1.X, gp2.X, Pnt.X) Then
			vPoint = Nothing
			Return -1
		ElseIf inTol AndAlso Not CmpBEDoubleTol(gp1.Y, gp2.Y, Pnt.Y) Then
			vPoint = Nothing
			Return -1
		Else
			' A second point one unit away at the line angle plus 90° defines the perpendicular
			' through Pnt; intersecting it with the segment's line gives the foot.
			Dim tmpSngAngle As Double = AngleFromXAxis(gp1, gp2) + Math.PI / 2.0#
			Dim tmpPnt As OOCGeomBaseXYZR = Polarpoint(Pnt, tmpSngAngle, 1.0#)
			vPoint = IntersectionVector(Pnt, tmpPnt, gp1, gp2, True, False, False)

			If vPoint IsNot Nothing Then
				' PointOnLine is checked against ten times the shared tolerance, which is then
				' restored; the multiply and divide must stay paired, since every tolerance-based
				' call in between sees the larger value.
				MABaseApp.GeomTolerance *= 10
				If PointOnLine(gp1, gp2, vPoint) Then
					NormalDist = GetDist2d(Pnt, vPoint)
				Else
					vPoint = Nothing
					NormalDist = -1
				End If
				MABaseApp.GeomTolerance /= 10
			Else
				NormalDist = -1
			End If
		End If
	End Function
	''' <summary>
	''' Returns points placed along the chain Vertizes, each with Rotation set to the angle of its
	''' segment. Distances holds one spacing for types 1, 11 and 111, and first distance, follow
	''' distance and follow count for types 2 and 12. Other types return an empty array.
	''' </summary>
	Public Function PointDistribute(ByVal Typ As Int32, ByVal Distances As TORTERIOArray, ByRef Vertizes As TORTERIOArray, Optional ByRef StartPoint As OOCGeomBaseXYZR = Nothing, Optional ByRef EndPoint As OOCGeomBaseXYZR = Nothing) As TORTERIOArray
		Dim Dist As Double
		Dim i As Int32
		Dim tmpGeomPnt0, tmpGeomPnt1 As OOCGeomBaseXYZR
		Dim Pnt As New OOCGeomBaseXYZR(0, 0, 0)
		Dim LineAngle As Double = 0
		Dim RestDist As Double = 0
		Dim PointArr As New TORTERIOArray

		' ----> Special function "mode point only" running only if Typ is >= 100. If typ is equal to 111 alpha!!
		If Typ >= 100 AndAlso Typ <> 111 Then
			Typ -= 100
		End If

		Select Case Typ

			Case 1 '-> point for each length given [given length]
				' SplitPoint is the chain distance of the next point and SplitRest the length of
				' segments already passed, so their difference is the offset within the current
				' segment. Example, PDistance 10 with segments 12 and 20: offsets 5, then 3 and
				' 13, i.e. 5, 15, 25 along the chain.
				Dim PDistance As Double = Distances(0)
				Dim SplitPoint As Double = PDistance / 2
				Dim SplitRest As Double = 0
				For i = 0 To Vertizes.Count - 2
					tmpGeomPnt0 = Vertizes(i)
					tmpGeomPnt1 = Vertizes(i + 1)
					Dist = GetDist2d(tmpGeomPnt0, tmpGeomPnt1)
					LineAngle = AngleFromXAxis(tmpGeomPnt0, tmpGeomPnt1)
					If SplitRest + Dist > SplitPoint Then
						Do While SplitRest + Dist > SplitPoint
							Pnt = Polarpoint(tmpGeomPnt0, LineAngle, SplitPoint - SplitRest)
							Pnt.Rotation = LineAngle
							PointArr.Add(Pnt)
							SplitPoint += PDistance
						Loop
						SplitRest += Dist
					Else
						SplitRest += Dist
					End If
				Next i

			Case 11, 111 '-> points with given distance only if distance >= given [given distance]
				' Segments at least twice PDistance get Int(Dist / PDistance) evenly spaced,
				' centred points: Dist 25 with PDistance 10 gives spacing 12.5 and offsets 6.25
				' and 18.75. Shorter segments get their midpoint if they, or the run of short
				' segments in RestDist, reach PDistance; type 111 always gets it.
				Dim PDistance As Double = Distances(0)
				Dim psNr As Int32
				Dim tmpPointLen As Double
				For i = 0 To Vertizes.Count - 2
					tmpGeomPnt0 = Vertizes(i)
					tmpGeomPnt1 = Vertizes(i + 1)
					Dist = GetDist2d(tmpGeomPnt0, tmpGeomPnt1)
					LineAngle = AngleFromXAxis(tmpGeomPnt0, tmpGeomPnt1)

					' RestDist starts at the first short segment (the ElseIf below sets it only
					' while 0) and grows here on each following one. Example, PDistance 10,
					' segments 4, 4, 4: RestDist becomes 4, 8, then 12, and the third segment gets
					' its midpoint.
					If RestDist > 0 Then
						RestDist = RestDist + Dist
					End If

					If Dist >= (2 * PDistance) Then
						tmpPointLen = Dist
						psNr = Int(tmpPointLen / PDistance)
						tmpPointLen = tmpPointLen / psNr

						Pnt = Polarpoint(tmpGeomPnt0, LineAngle, tmpPointLen / 2)
						Pnt.Rotation = LineAngle
						PointArr.Add(Pnt)
						For psAct As Int32 = 1 To psNr - 1
							Pnt = Polarpoint(tmpGeomPnt0, LineAngle, (tmpPointLen / 2) + (tmpPointLen * psAct))
							Pnt.Rotation = LineAngle
							PointArr.Add(Pnt)
						Next
						RestDist = 0
					Else
						If RestDist >= PDistance OrElse Dist >= PDistance OrElse Typ = 111 Then
							Pnt = GetMidPoint(tmpGeomPnt0, tmpGeomPnt1)
							Pnt.Rotation = LineAngle
							PointArr.Add(Pnt)
							RestDist = 0
						ElseIf RestDist = 0 Then
							RestDist += Dist
						End If
					End If
				Next i

			Case 2 '-> distributed with given distances

				' Like type 1, but steps alternate: InbetweenCount steps of FollowPointDist, then
				' one of FirstPointDist, starting at FirstPointDist / 2. Example 10, 2, 2: points
				' at 5, 7, 9, 19, 21, 23, 33 along the chain.
				Dim FirstPointDist As Double = Distances(0)
				Dim FollowPointDist As Double = Distances(1)
				Dim InbetweenCount As Int32 = Distances(2)

				Dim PDist As Double = FirstPointDist / 2
				Dim PRest As Double = 0

				Dim IBActualCount As Int32 = 0

				For i = 0 To Vertizes.Count - 2
					tmpGeomPnt0 = Vertizes(i)
					tmpGeomPnt1 = Vertizes(i + 1)
					Dist = GetDist2d(tmpGeomPnt0, tmpGeomPnt1)
					LineAngle = AngleFromXAxis(tmpGeomPnt0, tmpGeomPnt1)
					If PRest + Dist > PDist Then
						Do While PRest + Dist > PDist
							Pnt = Polarpoint(tmpGeomPnt0, LineAngle, PDist - PRest)
							Pnt.Rotation = LineAngle
							PointArr.Add(Pnt)
							If IBActualCount < InbetweenCount Then
								IBActualCount += 1
								PDist += FollowPointDist
							Else
								IBActualCount = 0
								PDist += FirstPointDist
							End If
						Loop
						PRest += Dist
					Else
						PRest += Dist
					End If
				Next i

			Case 12 '-> distributed with given distances

				' Same grouping as type 2, but the first point lies a full FirstPointDist from the
				' start. FPCount 0 means the next step is FirstPointDist, 1 means follow steps
				' counted by SPCount; MovePR is the offset in the segment, Dist what is left of
				' it. Example 10, 2, 2 on one segment of 30: points at 10, 12, 14, 24, 26, 28,
				' carrying 2 over.
				Dim FirstPointDist As Double = Distances(0)
				Dim FollowPointDist As Double = Distances(1)
				Dim InbetweenCount As Int32 = Distances(2)

				Dim FPCount, SPCount As Int32
				FPCount = 0
				SPCount = 0

				Dim MovePR As Double = 0

				For i = 0 To Vertizes.Count - 2
					tmpGeomPnt0 = Vertizes(i)
					tmpGeomPnt1 = Vertizes(i + 1)
					Dist = GetDist2d(tmpGeomPnt0, tmpGeomPnt1)
					LineAngle = AngleFromXAxis(tmpGeomPnt0, tmpGeomPnt1)

					' And binds tighter than Or, so this reads (room for a first step and FPCount
					' = 0) Or (room for a follow step and FPCount = 1).
					If Dist + RestDist > FirstPointDist And FPCount = 0 _
													Or Dist + RestDist > FollowPointDist And FPCount = 1 Then

						Do While Dist + RestDist > FirstPointDist And FPCount = 0 _
													  Or Dist + RestDist > FollowPointDist And FPCount = 1

							If FPCount = 0 Then

								Dist = Dist - (FirstPointDist - RestDist)
								MovePR = MovePR + FirstPointDist - RestDist

								' RestDist shortens only the first step into this segment and is
								' then cleared, so the point lands at MovePR.
								If RestDist > 0 Then
									RestDist = 0
								End If

								Pnt = Polarpoint(tmpGeomPnt0, LineAngle, MovePR - RestDist)
								Pnt.Rotation = LineAngle
								PointArr.Add(Pnt)

								FPCount = 1

							Else
								Do While Dist + RestDist > FollowPointDist And FPCount = 1
									If SPCount < InbetweenCount Then
										Dist = Dist - (FollowPointDist - RestDist)
										MovePR = MovePR + FollowPointDist - RestDist

										If RestDist > 0 Then
											RestDist = 0
										End If

										Pnt = Polarpoint(tmpGeomPnt0, LineAngle, MovePR - RestDist)
										Pnt.Rotation = LineAngle
										PointArr.Add(Pnt)

										SPCount += 1
									Else
										' After InbetweenCount follow points the next step
										' switches back to FirstPointDist; the inner loop ends
										' because FPCount is 0.
										FPCount = 0
										SPCount = 0
									End If
								Loop

							End If

						Loop
						' The remainder of the segment is carried forward so the next step is
						' measured across the vertex.
						RestDist = Math.Abs(Dist)
						MovePR = 0
					Else
						RestDist = RestDist + Dist
					End If
				Next i
		End Select
		' Draws a 10-unit tick from each point in its Rotation direction, one draw call per point.
		If DebugDraw Then
			Dim GeomTestPnts As New TORTERIOArray
			For Each Pnt In PointArr
				GeomTestPnts.Add(Pnt)
				GeomTestPnts.Add(Polarpoint(Pnt, Pnt.Rotation, 10))
				MABaseApp.EventStarter_GeomDrawTest(GeomTestPnts, 10, False)
				GeomTestPnts.Clear()
			Next
		End If
		Return PointArr
	End Function
	''' <summary>
	''' Equal when the 2D distance is strictly below GeomTolerance; Z is ignored.
	''' </summary>
	Public Function CmpPoint(ByVal Pnt1 As OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeomBaseXYZR) As Boolean
		Return GetDist2d(Pnt1, Pnt2) < MABaseApp.GeomTolerance
	End Function
	''' <summary>
	''' A square test per axis, inclusive, at a tenth of GeomTolerance, so much stricter than
	''' CmpPoint.
	''' </summary>
	Public Function CmpPointOT(ByVal Pnt1 As OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeomBaseXYZR) As Boolean
		Dim tTol = MABaseApp.GeomTolerance / 10
		Return (Pnt1.X - (tTol) <= Pnt2.X AndAlso Pnt1.X + (tTol) >= Pnt2.X AndAlso _
			   Pnt1.Y - (tTol) <= Pnt2.Y AndAlso Pnt1.Y + (tTol) >= Pnt2.Y)
	End Function
	''' <summary>
	''' Open interval: values exactly GeomTolerance apart are not equal.
	''' </summary>
	Public Function CmpVal(ByVal Val1 As Double, ByVal Val2 As Double) As Boolean
		Return (Val1 > Val2 - MABaseApp.GeomTolerance AndAlso Val1 < Val2 + MABaseApp.GeomTolerance)
	End Function
	''' <summary>
	''' True if CheckVal lies between Val1 and Val2 in either order, widened by GeomTolerance at
	''' both ends. Example, tolerance 0.01: CmpBE(5, 2, 1.995) is True, CmpBE(5, 2, 1.98) is False.
	''' </summary>
	Public Function CmpBE(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
		If Val1 < Val2 AndAlso CheckVal > Val1 - MABaseApp.GeomTolerance AndAlso CheckVal < Val2 + MABaseApp.GeomTolerance Then
			Return True
		ElseIf Val1 >= Val2 AndAlso CheckVal < Val1 + MABaseApp.GeomTolerance AndAlso CheckVal > Val2 - MABaseApp.GeomTolerance Then
			Return True
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Same test with twice the tolerance; NormalDist uses it to pre-check each axis.
	''' </summary>
	Public Function CmpBEDoubleTol(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
		If Val1 < Val2 AndAlso CheckVal > Val1 - 2 * MABaseApp.GeomTolerance AndAlso CheckVal < Val2 + 2 * MABaseApp.GeomTolerance Then
			Return True
		ElseIf Val1 >= Val2 AndAlso CheckVal < Val1 + 2 * MABaseApp.GeomTolerance AndAlso CheckVal > Val2 - 2 * MABaseApp.GeomTolerance Then
			Return True
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Z of the midpoint is always 0, not the average of the two Z values.
	''' </summary>
	Public Function GetMidPoint(ByRef Pnt1 As OOCGeomBaseXYZR, ByRef Pnt2 As OOCGeomBaseXYZR) As OOCGeomBaseXYZR
		Return New OOCGeomBaseXYZR((Pnt1.X + Pnt2.X) / 2, (Pnt1.Y + Pnt2.Y) / 2, 0)
	End Function

	Public Function GetPointPosition(ByRef gp1 As OOCGeomBaseXYZR, ByRef gp2 As OOCGeomBaseXYZR, ByRef Pnt As OOCGeomBaseXYZR) As Int32
		'Return 0 wenn rechts von der Linie, Return 1 wenn links
		Dim tmpDbl0 As Double = AngleFromXAxis(gp1, gp2)
		Dim tmpDbl1 As Double = AngleFromXAxis(gp1, Pnt)
		' Keeps the point angle within a half turn of the line angle so the comparison holds
		' where angles wrap past 2π.
		If tmpDbl1 > tmpDbl0 + Math.PI Then tmpDbl1 -= M_Math.PI2
		If tmpDbl1 < tmpDbl0 - Math.PI Then tmpDbl1 += M_Math.PI2
		' Example: line angle 0.1, point angle 6.2; 6.2 exceeds 0.1 + π, so it becomes about
		' -0.08, the line angle is larger, and the result is 0. A point exactly along the line's
		' direction gives 1.
		If tmpDbl0 > tmpDbl1 Then
			GetPointPosition = 0
		Else
			GetPointPosition = 1
		End If
	End Function
	''' <summary>
	''' Returns min X, min Y, max X, max Y in indices 0 to 3; the array has five slots and index 4
	''' stays 0. With Nothing or fewer than two vertices all values stay 0.
	''' </summary>
	Public Function GetAreaExtents(ByRef Vertizes As TORTERIOArray) As Double()
		' The huge start values are replaced by the first vertex, so any coordinate within
		' ±999999999999 is found.
		Dim Min As New OOCGeomBaseXYZR(999999999999.0#, 999999999999.0#, 0)
		Dim Max As New OOCGeomBaseXYZR(-999999999999.0#, -999999999999.0#, 0)
		Dim Extends(4) As Double

		If Vertizes IsNot Nothing AndAlso Vertizes.Count > 1 Then
			Dim tmpGeomPnt As OOCGeomBaseXYZR
			For Each tmpGeomPnt In Vertizes
				If tmpGeomPnt.X < Min.X Then Min.X = tmpGeomPnt.X
				If tmpGeomPnt.Y < Min.Y Then Min.Y = tmpGeomPnt.Y

				If tmpGeomPnt.X > Max.X Then Max.X = tmpGeomPnt.X
				If tmpGeomPnt.Y > Max.Y Then Max.Y = tmpGeomPnt.Y
			Next
			Extends.SetValue(Min.X, 0)
			Extends.SetValue(Min.Y, 1)
			Extends.SetValue(Max.X, 2)
			Extends.SetValue(Max.Y, 3)
		End If
		Return Extends
	End Function
	''' <summary>
	''' Sums the 2D segment lengths; fewer than two vertices give 0.
	''' </summary>
	Public Function VertizesLength2D(ByRef Vertizes As TORTERIOArray) As Double
		VertizesLength2D = 0
		For i As Int32 = 0 To Vertizes.Count - 2
			VertizesLength2D += GetDist2d(Vertizes(i), Vertizes(i + 1))
		Next
	End Function
	''' <summary>
	''' True if tPnt lies within GeomTolerance of some segment of tArea; unless dontMark, that
	''' segment's index is stored in tPnt.TempDbl. Extends here holds two corner points (min at 0,
	''' max at 1), not GetAreaExtents' Double array, and the quick box rejection applies only to
	''' areas of more than five vertices.
	''' </summary>
	Public Function PointOnArea(ByRef tArea As TORTERIOArray, ByRef tPnt As OOCGeomBaseXYZR, Optional ByVal dontMark As Boolean = False, Optional ByVal Extends As TORTERIOArray = Nothing) As Boolean
		If tArea.Count > 5 AndAlso Extends IsNot Nothing Then
			If tPnt.X >= CType(Extends(0), OOCGeomBaseXYZR).X AndAlso tPnt.X <= CType(Extends(1), OOCGeomBaseXYZR).X AndAlso tPnt.Y >= CType(Extends(0), OOCGeomBaseXYZR).Y AndAlso tPnt.Y <= CType(Extends(1), OOCGeomBaseXYZR).Y Then
				'Punkt kann liegen
			Else
				Return False
			End If
		End If

		Dim tLoBool As Boolean = False
		For i As Int32 = 0 To tArea.Count - 2
			' CmpVal against 0 accepts distances below GeomTolerance; the -1 NormalDist returns
			' for a foot off the segment fails it as long as GeomTolerance is below 1.
			If M_Math.CmpVal(M_Math.NormalDist(CType(tArea(i), OOCGeomBaseXYZR), CType(tArea(i + 1), OOCGeomBaseXYZR), tPnt, Nothing, True), 0) Then
				' Only the first matching segment is recorded.
				If dontMark = False Then tPnt.TempDbl = i
				tLoBool = True
				Exit For
			End If
		Next
		Return tLoBool
	End Function
	''' <summary>
	''' Same as PointOnArea with a tenfold stricter distance; the -1 from NormalDist is rejected
	''' explicitly by the &gt;= 0 test.
	''' </summary>
	Public Function PointOnAreaOT(ByRef tArea As TORTERIOArray, ByRef tPnt As OOCGeomBaseXYZR, Optional ByVal dontMark As Boolean = False, Optional ByVal Extends As TORTERIOArray = Nothing) As Boolean
		If tArea.Count > 5 AndAlso Extends IsNot Nothing Then
			If tPnt.X >= CType(Extends(0), OOCGeomBaseXYZR).X AndAlso tPnt.X <= CType(Extends(1), OOCGeomBaseXYZR).X AndAlso tPnt.Y >= CType(Extends(0), OOCGeomBaseXYZR).Y AndAlso tPnt.Y <= CType(Extends(1), OOCGeomBaseXYZR).Y Then
				'Punkt kann liegen
			Else
				Return False
			End If
		End If

		Dim tLoBool As Boolean = False
		For i As Int32 = 0 To tArea.Count - 2
			Dim tDbl As Double = M_Math.NormalDist(CType(tArea(i), OOCGeomBaseXYZR), CType(tArea(i + 1), OOCGeomBaseXYZR), tPnt, Nothing, True)
			If tDbl >= 0 AndAlso tDbl < (MABaseApp.GeomTolerance / 10) Then
				If dontMark = False Then tPnt.TempDbl = i
				tLoBool = True
				Exit For
			End If
		Next
		Return tLoBool
	End Function

	''' <summary>
	''' True if Point lies on any segment of the chain; Nothing inputs, fewer than two vertices or
	''' any exception give False.
	''' </summary>
	Public Function PointOnLines(ByRef Vertizes As TORTERIOArray, ByRef Point As OOCGeomBaseXYZR) As Boolean
		Try
			PointOnLines = False
			If Vertizes IsNot Nothing AndAlso Point IsNot Nothing AndAlso Vertizes.Count > 1 Then
				For i As Int32 = 0 To Vertizes.Count - 2
					If M_Math.PointOnLine(CType(Vertizes(i), OOCGeomBaseXYZR), CType(Vertizes(i + 1), OOCGeomBaseXYZR), Point) = True Then
						PointOnLines = True
						Exit For
					End If
				Next
			End If
		Catch ex As Exception
			PointOnLines = False
			ERR.Clear()
		End Try
	End Function

End Module
End Namespace
