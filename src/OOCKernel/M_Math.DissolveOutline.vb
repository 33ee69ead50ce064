' Merges a theme's polygons into one outline by repeatedly joining a base area with adjacent
' polygons whose attributes match, or deliberately fail, a filter, and records the absorbed
' polygons as a semicolon-separated list of hex external IDs in the result's TempStr.
' DisolveOutlineAttAr does this: it calls itself with Depth+1 while the outline keeps growing. It
' marks visited polygons through TempStr and gathers them in the shared tRecNeighbours list. Only
' the Depth 0 call turns that list into the ID string and clears the marks. GetIslandMarkPoints
' combines dissolved outlines with GetFreeLinesFromPoly to find unshared edges, and the remaining
' routines are insertion sorts, vertex insertion into shared edges, and a scratch-field reset.
Option Strict Off
Option Explicit On

Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
Partial Public Module M_Math



  ''' <summary>
  ''' Returns BaseArea merged with every reachable neighbour whose MatchAttributeColAr result equals
  ''' MatchingAttributes, or BaseArea itself when nothing merges, or Nothing when spike removal
  ''' leaves no vertices. OnlyThisGeoms disables the parent shortcut. ClearTempStr at Depth 0 builds
  ''' the ID list. GeomObject needs at least one polygon because its first item supplies the theme.
  ''' </summary>
  Public Function DisolveOutlineAttAr(ByRef BaseArea As OOCGeomPoly, ByRef GeomObject As TORTERIOArray, ByRef AttributeColAr As TORTERIOArray, Optional ByVal Depth As Integer = 0, Optional ByVal ClearTempStr As Boolean = True, Optional ByVal MatchingAttributes As Boolean = True, Optional ByVal OnlyThisGeoms As Boolean = False) As OOCGeomPoly
    Dim tNeighbourFound As String
    ' Marker for polygons already merged or recorded in this run. A candidate carrying it is
    ' skipped, so each neighbour is absorbed at most once, and the top-level call resets every
    ' recorded TempStr to "".
    tNeighbourFound = "NE"
    Dim tNewPoly As OOCGeomPoly
    Dim tPoly As OOCGeomPoly
    Dim tNeighbouringPolys As TORTERIOArray
    Dim tBetweenareas As TORTERIOArray
    Dim tNewArea As TORTERIOArray
    Dim tResultArea As TORTERIOArray
    Dim tCreated As Boolean
    Dim tUniquePoly As OOCGeomPoly
    Dim tChanged As Boolean
    Dim tResultstr As String

    ' Working polygon whose vertices are replaced below, starting from either BaseArea or a parent
    ' outline.
    tNewPoly = New OOCGeomPoly(TryCast(GeomObject(0), OOCGeomPoly).Theme, 1, Nothing, Nothing, Nothing)
    tNewArea = Nothing
    tResultArea = Nothing
    tCreated = False
    tUniquePoly = Nothing

    tNeighbouringPolys = New TORTERIOArray
    Dim tBaseAreaSmallParent As OOCGeomPoly
    ' Parent shortcut: when BaseArea has parents and the smallest one passes the filter, that
    ' parent's outline may be taken whole instead of growing neighbour by neighbour.
    If Not OnlyThisGeoms AndAlso (BaseArea.ParentObjects IsNot Nothing) AndAlso BaseArea.ParentObjects.Count > 0 Then
      tBaseAreaSmallParent = BaseArea.SmallestParent
      If MatchAttributeColAr(AttributeColAr, tBaseAreaSmallParent.Attributes) = MatchingAttributes Then
        Dim allChildsOk As Boolean
        allChildsOk = True
        ' A child failing the filter is dissolved among its siblings with inverted matching and
        ' OnlyThisGeoms set, so the nested call cannot take the parent shortcut again. If that
        ' region lies in or on BaseArea, the parent outline is refused.
        If tBaseAreaSmallParent.ChildObjects.Count > 0 Then
          For Each tChild As OOCGeomPoly In tBaseAreaSmallParent.ChildObjects
            If Not MatchAttributeColAr(AttributeColAr, tChild.Attributes) Then
              If IsInOnArea(DisolveOutlineAttAr(tChild, tBaseAreaSmallParent.ChildObjects, AttributeColAr,
                                                0, True, False, True).Vertizes, BaseArea.Vertizes, Nothing) Then
                allChildsOk = False
                Exit For
              End If
            End If
          Next
        End If

        If allChildsOk Then
          'take the parent Area
          tUniquePoly = tBaseAreaSmallParent
          tNewPoly.Vertizes = tBaseAreaSmallParent.Vertizes
          ' The parent is marked and recorded so the final ID list includes it.
          If tRecNeighbours Is Nothing Then tRecNeighbours = New TORTERIOArray
          tBaseAreaSmallParent.TempStr = tNeighbourFound
          tRecNeighbours.Add(tBaseAreaSmallParent)
        End If
      End If
    End If

    ' Without the shortcut, candidates come from CalcNeighbours when GeomObject has a tree,
    ' otherwise from FilterCutPolys over BaseArea's extents. The loop below applies the marker and
    ' attribute test to either result.
    If tUniquePoly Is Nothing Then
      If GeomObject.TreeBuilt Then
        tNeighbouringPolys = CalcNeighbours(BaseArea, GeomObject, AttributeColAr, 1, MatchingAttributes, False, "")
      Else
        tNeighbouringPolys = FilterCutPolys(GetAreaExtents(BaseArea.Vertizes), GeomObject)
      End If
    End If
    tChanged = False
    'calc new Poly vertices
    If Not (tUniquePoly Is Nothing AndAlso (tNeighbouringPolys Is Nothing OrElse tNeighbouringPolys.Count <= 0)) OrElse tUniquePoly IsNot Nothing Then
      ' Only the top-level call marks and records BaseArea, because deeper calls receive the
      ' merged working polygon rather than a member of GeomObject.
      If Depth = 0 Then
        BaseArea.TempStr = tNeighbourFound
        If tRecNeighbours Is Nothing Then tRecNeighbours = New TORTERIOArray
        tRecNeighbours.Add(BaseArea)
      End If
      If tUniquePoly Is Nothing Then
        tNewPoly.Vertizes = BaseArea.Vertizes
        Dim AreaCounter As Integer
        AreaCounter = 0
        For Each tPoly In tNeighbouringPolys
          If tPoly.TempStr <> tNeighbourFound AndAlso MatchAttributeColAr(AttributeColAr, tPoly.Attributes) = MatchingAttributes Then
            ' When AreaInArea reports containment between BaseArea and the candidate, the
            ' candidate is not merged and keeps its TempStr.
            If Not AreaInArea(BaseArea.Vertizes, tPoly.Vertizes, Nothing) Then
              AreaCounter = AreaCounter + 1
              tPoly.TempStr = tNeighbourFound
              tBetweenareas = New TORTERIOArray
              ' Three joins are tried with different ring orientations: outline with neighbour as
              ' stored, outline with reversed neighbour, and reversed neighbour with reversed
              ' outline. Only the first ring of each result is used.
              tBetweenareas = AreaConnect2(tNewPoly.Vertizes, tPoly.Vertizes, True, False)
              Dim tPoly1 As TORTERIOArray
              Dim tPoly2 As TORTERIOArray
              Dim tPoly3 As TORTERIOArray
              Dim tPoly4 As TORTERIOArray
              Dim tAreaPoly1 As TORTERIOArray
              Dim tAreaPoly2 As TORTERIOArray
              Dim tAreaPoly3 As TORTERIOArray
              Dim tBestPoly As TORTERIOArray

              ' Reversed vertex lists for the alternate orientations, with TempStr carried along.
              tPoly1 = tNewPoly.Vertizes.ClonePAr
              tPoly1.TempStr = tNewPoly.TempStr
              tPoly1.Reverse()

              tPoly2 = tPoly.Vertizes.ClonePAr
              tPoly2.TempStr = tPoly.TempStr
              tPoly2.Reverse()

              tPoly3 = AreaConnect2(tNewPoly.Vertizes, tPoly2, True, False)

              tPoly4 = AreaConnect2(tPoly2, tPoly1, True, False)

              tAreaPoly1 = Nothing
              tAreaPoly2 = Nothing

              If tBetweenareas IsNot Nothing AndAlso tBetweenareas.Count > 0 Then
                tAreaPoly1 = tBetweenareas(0)
              Else
                tAreaPoly1 = Nothing
              End If

              If tPoly3 IsNot Nothing AndAlso tPoly3.Count > 0 Then
                tAreaPoly2 = tPoly3(0)
              Else
                tAreaPoly2 = Nothing
              End If

              If tPoly4 IsNot Nothing AndAlso tPoly4.Count > 0 Then
                tAreaPoly3 = tPoly4(0)
              Else
                tAreaPoly3 = Nothing
              End If

              ' The largest ring wins. Ring 1 beats ring 2 unless it is smaller by more than
              ' GeomTolerance, for example areas 10 and 10.0005 with tolerance 0.001 keep ring 1.
              ' Ring 3 replaces the winner only when strictly larger.
              If (tAreaPoly1 IsNot Nothing AndAlso tAreaPoly1.Count > 0) OrElse (tAreaPoly2 IsNot Nothing AndAlso tAreaPoly2.Count > 0) OrElse (tAreaPoly3 IsNot Nothing AndAlso tAreaPoly3.Count > 0) Then
                tBetweenareas = New TORTERIOArray
                tBestPoly = New TORTERIOArray
                If tAreaPoly1 IsNot Nothing AndAlso tAreaPoly2 IsNot Nothing Then
                  If CalcArea(tAreaPoly1) >= CalcArea(tAreaPoly2) - MABaseApp.GeomTolerance Then
                    tBestPoly = tAreaPoly1
                  Else
                    tBestPoly = tAreaPoly2
                  End If
                ElseIf tAreaPoly1 IsNot Nothing AndAlso tAreaPoly2 Is Nothing Then
                  tBestPoly = tAreaPoly1
                ElseIf tAreaPoly2 IsNot Nothing AndAlso tAreaPoly1 Is Nothing Then
                  tBestPoly = tAreaPoly2
                End If
                If tAreaPoly3 IsNot Nothing AndAlso tAreaPoly3.Count > 0 Then
                  If CalcArea(tAreaPoly3) > CalcArea(tBestPoly) Then
                    tBestPoly = tAreaPoly3
                  End If
                End If

                ' A join that CmpAreaSoft finds equal to the current outline adds nothing, so no
                ' change is recorded.
                If Not CmpAreaSoft(tNewPoly.Vertizes, tBestPoly) Then
                  tBetweenareas.Add(tBestPoly)
                  tResultArea = New TORTERIOArray
                  Dim tSortedAreas As TORTERIOArray
                  tSortedAreas = Nothing
                  If tSortedAreas IsNot Nothing AndAlso tSortedAreas.Count > 1 Then
                    tSortedAreas = SortPolysbyArea(tSortedAreas)
                    tResultArea.Add(tSortedAreas(tSortedAreas.Count - 1))
                  Else
                    tResultArea.Add(tBetweenareas(0))
                  End If
                  tPoly.TempStr = tNeighbourFound
                Else
                  tResultArea = Nothing
                End If
              Else
                tResultArea = Nothing
              End If

              ' With no usable join the neighbour's marker is cleared, so a later recursion level
              ' may try it again. A successful join sets tChanged, which forces another pass.
              If tResultArea Is Nothing OrElse tResultArea.Count = 0 Then
                tNewArea = New TORTERIOArray
                tNewArea = Nothing
                tPoly.TempStr = ""
              Else
                tNewArea = CType(tResultArea(0), TORTERIOArray)
                tChanged = True
              End If


              ' Only a ring with more than one vertex replaces the outline, after
              ' PolygonVertizesCorrection.
              If tNewArea IsNot Nothing AndAlso tNewArea.Count > 1 Then
                PolygonVertizesCorrection(tNewArea)
                tNewPoly.Vertizes = tNewArea
                tCreated = True
              Else
                tCreated = tCreated
              End If
            Else
            End If 'contains poly
          End If 'tpoly.tempstr = other then
        Next

        ' Every candidate, merged or not, goes into tRecNeighbours. Any entry with the same Key is
        ' replaced first, so a polygon appears once and the final pass clears its TempStr.
        If tRecNeighbours Is Nothing Then tRecNeighbours = New TORTERIOArray
        For Each tPoly In tNeighbouringPolys
          If tRecNeighbours.Geom_GetByKey(tPoly.Key) IsNot Nothing Then tRecNeighbours.Remove(tRecNeighbours.Geom_GetByKey(tPoly.Key))
          tRecNeighbours.Add(tPoly)

        Next
      Else
        ' Taking the parent counts as a change, so the recursion below looks for further
        ' neighbours around the parent outline.
        tUniquePoly.TempStr = tNeighbourFound
        tRecNeighbours.Add(tUniquePoly)
        tChanged = True
      End If
      ' Recursion continues from the grown outline until a pass changes nothing. The levels share
      ' markers and tRecNeighbours, and the deepest result is passed back up.
      If tNewPoly.Vertizes IsNot Nothing AndAlso tChanged Then
        tNewPoly = DisolveOutlineAttAr(tNewPoly, GeomObject, AttributeColAr, Depth + 1, True, MatchingAttributes, OnlyThisGeoms)
        DisolveOutlineAttAr = tNewPoly

      Else
        DisolveOutlineAttAr = BaseArea
      End If
    Else
      DisolveOutlineAttAr = BaseArea
    End If

    ' Top-level bookkeeping builds the ID string. It starts with matching children of the merged
    ' outline, then adds each marked polygon's hex ExternalID plus children with its own
    ' attributes, skipping IDs already present. For example, IDs 26 and 255 give "1A;FF;". The
    ' leading ";" lets the first entry match and keeps "A;" from matching inside "1A;".
    If ClearTempStr AndAlso Depth = 0 AndAlso tRecNeighbours IsNot Nothing Then
      DisolveOutlineAttAr.TempStr = ""
      Dim tResultatPoly As OOCGeomPoly
      ' The result is a fresh polygon with a negated new object ID over the merged vertices.
      ' GetChildsWithMAtchingAtts queries its children.
      tResultatPoly = New OOCGeomPoly(BaseArea.Theme, -MABaseApp.GetNewObjID, DisolveOutlineAttAr.Vertizes, Nothing, Nothing)
      DisolveOutlineAttAr.TempStr = GetChildsWithMAtchingAtts(tResultatPoly, AttributeColAr, MatchingAttributes)
      For Each tPoly In tRecNeighbours
        If tPoly.TempStr = tNeighbourFound AndAlso Not (";" & DisolveOutlineAttAr.TempStr).Contains(";" & Hex(tPoly.ExternalID) & ";") Then
          DisolveOutlineAttAr.TempStr = DisolveOutlineAttAr.TempStr & Hex(tPoly.ExternalID) & ";"
          For Each tChildPoly As OOCGeomBase In tPoly.ChildObjects
            If MatchAttributes(tChildPoly.Attributes, tPoly.Attributes) Then
              DisolveOutlineAttAr.TempStr = DisolveOutlineAttAr.TempStr & Hex(tChildPoly.ExternalID) & ";"
            End If
          Next
        Else
          tPoly = tPoly
        End If
        ' Every recorded polygon's TempStr is cleared, marked or not, so the next run starts
        ' without stale markers.
        tPoly.TempStr = ""
      Next tPoly
      tRecNeighbours = New TORTERIOArray

      ' BaseArea is always listed, with its matching children, even when it was never marked.
      ' InStr returns 0 when the ID is absent.
      If InStr(";" & DisolveOutlineAttAr.TempStr, ";" & Hex(BaseArea.ExternalID) & ";", CompareMethod.Binary) = 0 Then
        DisolveOutlineAttAr.TempStr = DisolveOutlineAttAr.TempStr & Hex(BaseArea.ExternalID) & ";"
        For Each tChildPoly As OOCGeomBase In BaseArea.ChildObjects
          If MatchAttributeColAr(AttributeColAr, tChildPoly.Attributes) Then
            DisolveOutlineAttAr.TempStr = DisolveOutlineAttAr.TempStr & Hex(tChildPoly.ExternalID) & ";"
          End If
        Next
      End If
      tResultatPoly.TempStr = DisolveOutlineAttAr.TempStr
      DisolveOutlineAttAr = tResultatPoly
      tRecNeighbours = Nothing
    ElseIf ClearTempStr AndAlso Depth = 0 AndAlso tRecNeighbours Is Nothing Then
      DisolveOutlineAttAr.TempStr = Hex(BaseArea.ExternalID) & ";"
      If BaseArea.ChildObjects IsNot Nothing AndAlso BaseArea.ChildObjects.Count > 0 Then
        For Each tPoly In BaseArea.ChildObjects
          If MatchAttributeColAr(AttributeColAr, tPoly.Attributes) = MatchingAttributes Then
            DisolveOutlineAttAr.TempStr = DisolveOutlineAttAr.TempStr & Hex(tPoly.ExternalID) & ";"
          End If
        Next
      End If
    End If

    ' The vertex list's TempStr is saved because RemoveSpikesFromPoly returns a new list. If that
    ' list is Nothing the whole result becomes Nothing, which callers must check.
    tResultstr = DisolveOutlineAttAr.Vertizes.TempStr
    DisolveOutlineAttAr.Vertizes = RemoveSpikesFromPoly(DisolveOutlineAttAr.Vertizes, True)
    If DisolveOutlineAttAr.Vertizes IsNot Nothing Then
      DisolveOutlineAttAr.Vertizes.TempStr = tResultstr
    Else
      DisolveOutlineAttAr = Nothing
    End If

  End Function

  ''' <summary>
  ''' Walks tPoly's child tree, taking each level from FilteredChilds, and returns hex IDs followed
  ''' by ";" for children whose match result equals matching. A child is left out when its first
  ''' parent exists and fails the filter, but its own children are still visited. Listed children
  ''' get TempStr cleared.
  ''' </summary>
  Public Function GetChildsWithMAtchingAtts(ByVal tPoly As OOCGeomPoly, ByVal Atts2Match As TORTERIOArray, ByVal matching As Boolean) As String
    GetChildsWithMAtchingAtts = ""
    For Each tChild As OOCGeomPoly In tPoly.FilteredChilds(Atts2Match)
      If MatchAttributeColAr(Atts2Match, tChild.Attributes) = matching Then

        If tChild.ParentObjects IsNot Nothing AndAlso tChild.ParentObjects.count <> 0 AndAlso Not MatchAttributeColAr(Atts2Match, tChild.ParentObjects.Item(0).attributes) Then
        Else
          GetChildsWithMAtchingAtts &= Hex(tChild.ExternalID) & ";"
          tChild.TempStr = ""
        End If

      End If

      If tChild.ChildObjects.Count > 0 Then
        GetChildsWithMAtchingAtts = GetChildsWithMAtchingAtts & GetChildsWithMAtchingAtts(tChild, Atts2Match, matching)
      End If
    Next
  End Function

  ''' <summary>
  ''' Insertion sort of vertex rings by ascending CalcArea, cached in each ring's TempDbl. A new
  ''' ring goes before the first strictly larger one, so equal areas keep input order: areas 5a, 2,
  ''' 5b become 2, 5a, 5b. Empty input returns Nothing.
  ''' </summary>
  Public Function SortPolysbyArea(ByVal tPolys As TORTERIOArray) As TORTERIOArray
    Dim i As Integer
    SortPolysbyArea = Nothing
    For Each tArea As TORTERIOArray In tPolys
      'calc Area
      tArea.TempDbl = CalcArea(tArea)
      If SortPolysbyArea Is Nothing Then SortPolysbyArea = New TORTERIOArray
      For i = 0 To SortPolysbyArea.Count - 1
        If CType(SortPolysbyArea.Item(i), TORTERIOArray).TempDbl > tArea.TempDbl Then
          Exit For
        End If
      Next
      SortPolysbyArea.Insert(i, tArea)
    Next
  End Function

  ''' <summary>
  ''' Same insertion sort for OOCGeomPoly objects, keyed on the area of their Vertizes and cached in
  ''' each polygon's TempDbl.
  ''' </summary>
  Public Function SortPolyLinessbyArea(ByVal tPolys As TORTERIOArray) As TORTERIOArray
    Dim i As Integer
    SortPolyLinessbyArea = Nothing
    For Each tArea As OOCGeomPoly In tPolys
      'calc Area
      tArea.TempDbl = CalcArea(tArea.Vertizes)
      If SortPolyLinessbyArea Is Nothing Then SortPolyLinessbyArea = New TORTERIOArray
      For i = 0 To SortPolyLinessbyArea.Count - 1
        If CType(SortPolyLinessbyArea.Item(i), OOCGeomPoly).TempDbl > tArea.TempDbl Then
          Exit For
        End If
      Next
      SortPolyLinessbyArea.Insert(i, tArea)
    Next
  End Function

  ''' <summary>
  ''' Same insertion sort keyed on Val(TempStr), so "12" sorts after "9", and text without a leading
  ''' number counts as 0.
  ''' </summary>
  Public Function SortPntsByTempStr(ByVal tPnts As TORTERIOArray) As TORTERIOArray
    Dim i As Integer
    SortPntsByTempStr = Nothing
    For Each tPnt As OOCGeomBaseXYZR In tPnts
      If SortPntsByTempStr Is Nothing Then SortPntsByTempStr = New TORTERIOArray

      For i = 0 To SortPntsByTempStr.Count - 1
        If Val(CType(SortPntsByTempStr.Item(i), OOCGeomBaseXYZR).TempStr) > Val(tPnt.TempStr) Then
          Exit For
        End If

      Next
      SortPntsByTempStr.Insert(i, tPnt)
    Next
  End Function

  ''' <summary>
  ''' Inserts tNewPoint into the edge of tPoly it lies on and into the same edge of neighbouring
  ''' polygons, so shared boundaries keep identical vertices. VertexPosOnLines gives the edge's
  ''' start index, and +1 is the insert position.
  ''' </summary>
  Public Sub VertexAdd2Poly(ByVal MsgID As OOCKernelMessage, ByVal tTheme As cOOCTheme, ByRef tPoly As OOCGeomPoly, ByVal tNewPoint As OOCGeomBaseXYZR)
    Dim InsertPos As Integer
    Dim tBasePoint1 As OOCGeomBaseXYZR
    Dim tBasePoint2 As OOCGeomBaseXYZR
    Dim tPointFound As Boolean
    Dim tNeibgourPolys As TORTERIOArray

    InsertPos = VertexPosOnLines(tPoly.Vertizes, tNewPoint) + 1
    ' A point off the outline (position -1) is not inserted.
    If InsertPos = 0 Then Exit Sub
    tPoly.IsChanged = True
    tPoly.Vertizes.Insert(InsertPos, tNewPoint)
    MABaseApp.EventStarter_GeomDraw(MsgID, tPoly, 1, True)
    ' The endpoints of the split edge, used to find that edge in neighbours in either direction.
    tBasePoint1 = tPoly.Vertizes(InsertPos - 1)
    tBasePoint2 = tPoly.Vertizes(InsertPos + 1)
    tPointFound = False
    ' Candidates come from the theme tree over tPoly's extents, with tPoly skipped by ExternalID.
    ' Each neighbour gets its own new point object, and only its first matching edge is split.
    tNeibgourPolys = tTheme.GeomObjects.TreeGetElementsByArea(tPoly.Extents(0), tPoly.Extents(1))
    For tPolyNum As Integer = 0 To tNeibgourPolys.Count - 1
      If CType(tNeibgourPolys(tPolyNum), OOCGeomBase).ExternalID <> tPoly.ExternalID Then
        For tNodeNum As Integer = 0 To CType(tNeibgourPolys(tPolyNum), OOCGeomBase).Vertizes.Count - 2
          If CmpPoint(CType(tNeibgourPolys(tPolyNum), OOCGeomBase).Vertizes(tNodeNum), tBasePoint1) AndAlso CmpPoint(CType(tNeibgourPolys(tPolyNum), OOCGeomBase).Vertizes(tNodeNum + 1), tBasePoint2) OrElse
           (CmpPoint(CType(tNeibgourPolys(tPolyNum), OOCGeomBase).Vertizes(tNodeNum), tBasePoint2) AndAlso CmpPoint(CType(tNeibgourPolys(tPolyNum), OOCGeomBase).Vertizes(tNodeNum + 1), tBasePoint1)) Then
            CType(tNeibgourPolys(tPolyNum), OOCGeomBase).Vertizes.Insert(tNodeNum + 1, New OOCGeomBaseXYZR(tNewPoint.X, tNewPoint.Y, tNewPoint.Z, tNewPoint.Rotation, tNewPoint.Buldge))
            CType(tNeibgourPolys(tPolyNum), OOCGeomBase).IsChanged = True
            MABaseApp.EventStarter_GeomDraw(MsgID, CType(tNeibgourPolys(tPolyNum), OOCGeomPoly), 1, True)
            tPointFound = True
            Exit For
          End If
        Next
      End If
    Next
    ' Flushes the buffered redraws queued for tPoly and each changed neighbour.
    MABaseApp.Eventstarter_DrawBufferedGeoms(MsgID, 1)
  End Sub

  ''' <summary>
  ''' DisolveOutlineAttAr skips any polygon whose TempStr already holds its marker, so leftover
  ''' values change its result.
  ''' </summary>
  Public Sub ClearAllTmpStrFromGeoms(ByVal Geomobjs As TORTERIOArray)
    For Each tGeom As OOCGeomBase In Geomobjs
      tGeom.TempStr = ""
      tGeom.TempDbl = 0
    Next
  End Sub

  ''' <summary>
  ''' For polygon themes, returns two parallel arrays: item 0 holds start points and item 1 end
  ''' points of every edge not shared with a neighbour. Any other theme type returns Nothing. With
  ''' WithoutOutlinePoints, edges whose start point lies on a dissolved outer outline are dropped.
  ''' </summary>
  Public Function GetIslandMarkPoints(ByVal ttheme As cOOCTheme, ByVal WithoutOutlinePoints As Boolean) As TORTERIOArray
    Dim tArea As TORTERIOArray
    Dim tIslandLines As TORTERIOArray

    GetIslandMarkPoints = New TORTERIOArray
    tArea = New TORTERIOArray
    GetIslandMarkPoints.Add(tArea)
    tIslandLines = New TORTERIOArray
    GetIslandMarkPoints.Add(tIslandLines)

    Dim tFreeLinesAr As TORTERIOArray
    Dim tOutLine As TORTERIOArray = Nothing
    Dim tRemove As Boolean = False

    If ttheme.Type = OOCThemeTypes.Polygon Then
      Dim tPoly As OOCGeomPoly
      Dim tOutLinesStr As String
      tOutLinesStr = ""
      ' Each polygon is dissolved with no attribute filter. IDs in the result's TempStr are
      ' appended to tOutLinesStr, so polygons already inside an outline are not dissolved again.
      If WithoutOutlinePoints Then
        tOutLine = New TORTERIOArray
        For Each tOutlinePoly As OOCGeomPoly In ttheme.GeomObjects
          If Not tOutLinesStr.Contains(";" & Hex(tOutlinePoly.ExternalID) & ";") Then
            tPoly = DisolveOutlineAttAr(tOutlinePoly, ttheme.GeomObjects, Nothing, 0, True, True, False)
            tOutLinesStr = tOutLinesStr & ";" & tPoly.TempStr
            tOutLine.Add(tPoly.Vertizes)
          End If
        Next
      End If

      ' Free edges are tested against tree neighbours within the polygon's extents. Polygons with
      ' parents yield Nothing and add nothing.
      For Each tNewAreaPoly As OOCGeomPoly In ttheme.GeomObjects
        'gibts hier nur boxen in boxen
        'den äußeren bereich in punkte zerlegen
        tFreeLinesAr = GetFreeLinesFromPoly(tNewAreaPoly, ttheme.GeomObjects.TreeGetElementsByArea(tNewAreaPoly.Extents(0), tNewAreaPoly.Extents(1)), True)

        If tOutLine Is Nothing Then
          If tFreeLinesAr IsNot Nothing Then
            TORTERIOArray.ArrayAdd(CType(GetIslandMarkPoints.Item(0), TORTERIOArray), CType(tFreeLinesAr(0), TORTERIOArray))
            TORTERIOArray.ArrayAdd(CType(GetIslandMarkPoints.Item(1), TORTERIOArray), CType(tFreeLinesAr(1), TORTERIOArray))
          End If
        ElseIf tFreeLinesAr IsNot Nothing Then
          ' An edge is judged by its start point alone. Start and end arrays are added together so
          ' their indexes stay paired.
          For tNum As Integer = 0 To CType(tFreeLinesAr(0), TORTERIOArray).Count - 1
            tRemove = False
            For tOutLineCount As Integer = 0 To tOutLine.Count - 1

              If PointOnArea(CType(tOutLine(tOutLineCount), TORTERIOArray), CType(CType(tFreeLinesAr(0), TORTERIOArray)(tNum), OOCGeomBaseXYZR), False, Nothing) Then
                tRemove = True
                Exit For
              End If
            Next

            If Not tRemove Then
              CType(GetIslandMarkPoints.Item(0), TORTERIOArray).Add(CType(tFreeLinesAr(0), TORTERIOArray)(tNum))
              CType(GetIslandMarkPoints.Item(1), TORTERIOArray).Add(CType(tFreeLinesAr(1), TORTERIOArray)(tNum))
            End If
          Next
        End If
      Next
    Else
      Return Nothing
    End If

    ' The collected edges are passed to the debug drawing event before returning.
    MABaseApp.Eventstarter_DebugDrawIslandLines(CType(GetIslandMarkPoints.Item(0), TORTERIOArray), CType(GetIslandMarkPoints.Item(1), TORTERIOArray), 14)
  End Function

  ''' <summary>
  ''' Returns start and end points of edges whose midpoint lies on no other neighbour; a closed
  ''' square stored with 5 vertices gives 4 edges. It returns Nothing when WithParentObjs is set and
  ''' tPoly has parents. With no neighbour list, every edge counts as free.
  ''' </summary>
  Public Function GetFreeLinesFromPoly(ByVal tPoly As OOCGeomPoly, ByVal tNeighbourpolys As TORTERIOArray, Optional ByVal WithParentObjs As Boolean = True) As TORTERIOArray
    Dim tFreePointsStart As TORTERIOArray
    Dim tFreePointsEND As TORTERIOArray
    Dim tMidPoint As OOCGeomBaseXYZR
    Dim SharedLineFound As Boolean

    tFreePointsStart = New TORTERIOArray
    tFreePointsEND = New TORTERIOArray

    SharedLineFound = False
    If WithParentObjs AndAlso tPoly.ParentObjects IsNot Nothing AndAlso tPoly.ParentObjects.Count > 0 Then
      GetFreeLinesFromPoly = Nothing
    Else

      For tpointNum As Integer = 0 To tPoly.Vertizes.Count - 2
        ' The midpoint is tested because a free edge's endpoints can still touch a neighbour at a
        ' shared corner.
        tMidPoint = GetMidPoint(CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR), CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR))
        If tNeighbourpolys Is Nothing Then
          tFreePointsStart.Add(New OOCGeomBaseXYZR(CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR).X, CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR).Y, CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR).Z))
          tFreePointsEND.Add(New OOCGeomBaseXYZR(CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR).X, CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR).Y, CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR).Z))
          Continue For
        End If
        SharedLineFound = False
        If Not SharedLineFound Then
          For tpolycount As Integer = 0 To tNeighbourpolys.Count - 1
            If CType(tNeighbourpolys(tpolycount), OOCGeomPoly).ExternalID <> tPoly.ExternalID AndAlso PointOnArea(CType(tNeighbourpolys(tpolycount), OOCGeomPoly).Vertizes, tMidPoint, True, CType(tNeighbourpolys(tpolycount), OOCGeomPoly).Extents) Then
              SharedLineFound = True
              Exit For
            End If
          Next
        End If
        If Not SharedLineFound Then
          tFreePointsStart.Add(New OOCGeomBaseXYZR(CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR).X, CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR).Y, CType(tPoly.Vertizes(tpointNum), OOCGeomBaseXYZR).Z))
          tFreePointsEND.Add(New OOCGeomBaseXYZR(CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR).X, CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR).Y, CType(tPoly.Vertizes(tpointNum + 1), OOCGeomBaseXYZR).Z))
        End If
      Next
      GetFreeLinesFromPoly = New TORTERIOArray
      GetFreeLinesFromPoly.Add(tFreePointsStart)
      GetFreeLinesFromPoly.Add(tFreePointsEND)
    End If
  End Function

End Module
End Namespace
