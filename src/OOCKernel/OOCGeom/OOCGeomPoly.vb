' Models a polygon whose parent, child and neighbour polygons are found by geometry and cached
' until told to recompute. Candidates come from the theme's spatial tree query over this polygon's
' extents. A cheap bounding-box containment test runs first, then a vertex-based containment test
' from M_Math. Three activation flags record whether each cached list is current; getters rebuild
' a list only while its flag is False. The Set...InActive methods clear the flags, and the
' Vertizes setter clears the parent and child flags. When the theme is not GIS controlled, every
' relation comes back as an empty array.
Imports TORTERIO.OOC.OOCKernel.M_Math

Namespace OOCKernel.OOCGeom

    <Serializable()> _
    Public Class OOCGeomPoly
        Inherits OOCGeomBase

        ''' <summary>
        ''' Cached neighbour list. UpdateNeighbours fills it on the first read of NeighbourObjects,
        ''' and later reads prune entries the theme can no longer find by external ID.
        ''' </summary>
        Private pNeighbours As TORTERIOArray

#Region "Activation Flags"
        ''' <summary>
        ''' Each flag True means the matching cached list is current. While a flag is False, the
        ''' next getter read recomputes that list and discards whatever the list held.
        ''' </summary>
        Private pNeighbourIsActive As Boolean
        Private pChildIsActive As Boolean
        Private pParentIsActive As Boolean
#End Region

        ''' <summary>
        ''' No relations are computed here. Parent, child and neighbour lists are built lazily on
        ''' first access.
        ''' </summary>
        Public Sub New(ByRef Theme As cOOCTheme, ByRef ExternalID As Long, ByRef Vertizes As TORTERIOArray, Optional ByRef Attributes As Collection = Nothing, Optional ByRef GeomArea As Double = 0)
            MyBase.New(Theme, ExternalID, Vertizes, Attributes, GeomArea)
        End Sub

        ''' <summary>
        ''' Shadows hides the base Dispose rather than overriding it, so a call made through an
        ''' OOCGeomBase reference reaches the base method directly.
        ''' </summary>
        Friend Shadows Sub Dispose()
            MyBase.Dispose()
        End Sub

        Public Overrides Property ParentObjects() As TORTERIOArray
            Get
                ' The flag is set before UpdateParents runs. The base list is then replaced
                ' wholesale, so it is computed once until SetParentsInActive,
                ' SetParentChildsInActive or the Vertizes setter clears the flag.
                If Not pParentIsActive Then
                    pParentIsActive = True
                    UpdateParents()
                End If

                Return MyBase.ParentObjects
            End Get
            Set(ByVal value As TORTERIOArray)
                ' Assigning does not set pParentIsActive. If the flag is still False, the next Get
                ' overwrites the assigned list with a freshly computed one.
                MyBase.ParentObjects = value
            End Set
        End Property

        Public Overrides Property ChildObjects() As TORTERIOArray
            Get
                If Not pChildIsActive Then
                    ' Unlike ParentObjects, the flag is set only after UpdateChildrens has
                    ' returned.
                    UpdateChildrens()
                    pChildIsActive = True
                End If
                Return MyBase.ChildObjects
            End Get
            Set(ByVal value As TORTERIOArray)
                ' As with ParentObjects, an assigned list is discarded on the next Get while
                ' pChildIsActive is False.
                MyBase.ChildObjects = value
            End Set
        End Property

        ''' <summary>
        ''' Default property, so poly(attrs) calls it. It keeps the contained polygons (descendants
        ''' at any depth, from GetChildsAndChildChilds) whose attributes do NOT match
        ''' AttributeColAr, then passes them through removechildsfromList.
        ''' </summary>
        Default Public ReadOnly Property ChildObjectsFiltered(ByVal AttributeColAr As TORTERIOArray) As TORTERIOArray

            Get
                Dim TempChilds As TORTERIOArray
                Dim TResultClz As TORTERIOArray

                TempChilds = GetChildsAndChildChilds()
                TResultClz = New TORTERIOArray
                ' Reading ChildObjects here triggers the lazy child update. With no direct
                ' children, that Nothing or empty list is returned unfiltered, even though
                ' TempChilds was already gathered.
                If ChildObjects IsNot Nothing AndAlso ChildObjects.Count > 0 Then

                    ' Each element is cast to OOCGeomPoly, so an element of another type raises
                    ' InvalidCastException.
                    For Each tPolu As OOCGeomPoly In TempChilds
                        ' The filter is inverted: a polygon is kept only when MatchAttributeColAr
                        ' returns False.
                        If Not MatchAttributeColAr(AttributeColAr, tPolu.Attributes) Then
                            TResultClz.Add(tPolu)
                        End If
                    Next

                    TResultClz = removechildsfromList(TResultClz)
                    Return TResultClz
                Else
                    Return ChildObjects
                End If
            End Get

        End Property
        ''' <summary>
        ''' As the overload above, with the attributes given as one Collection.
        ''' </summary>
        Default Public ReadOnly Property ChildObjectsFiltered(ByVal AttributeColAr As Collection) As TORTERIOArray

            Get
                Dim TempChilds As TORTERIOArray
                Dim TResultClz As TORTERIOArray

                TempChilds = GetChildsAndChildChilds()
                TResultClz = New TORTERIOArray
                If ChildObjects IsNot Nothing AndAlso ChildObjects.Count > 0 Then

                    For Each tPolu As OOCGeomPoly In TempChilds
                        ' Same inverted filter as above, but MatchAttributes compares against a
                        ' single Collection instead of an array of attribute sets.
                        If Not MatchAttributes(AttributeColAr, tPolu.Attributes) Then
                            TResultClz.Add(tPolu)
                        End If
                    Next

                    TResultClz = removechildsfromList(TResultClz)
                    Return TResultClz
                Else
                    Return ChildObjects
                End If
            End Get

        End Property


        ''' <summary>
        ''' Bounding-box containment only, with no vertex test and no caching. Returns Nothing when
        ''' the tree gives no candidates. Example: with own extents (0,0)-(10,10), a candidate box
        ''' (2,3)-(10,5) is kept because the bounds are inclusive, while (-1,2)-(4,4) is dropped.
        ''' </summary>
        Public ReadOnly Property FastChildObjects() As TORTERIOArray
            Get
                Dim tChildzBE As TORTERIOArray = Nothing
                '----------------------------------------------------------
                Dim tResult As TORTERIOArray
                Dim tPGeomBase As OOCGeomPoly = Nothing 'PGeom helper

                Dim tPnt1 As OOCGeomBaseXYZR
                Dim tPnt2 As OOCGeomBaseXYZR

                ' Extents.Item(0) is the lower-left and Item(1) the upper-right corner, as the
                ' comparisons below rely on. The tree only supplies candidates, and the tests
                ' below decide containment.
                tResult = Theme.GeomObjects.TreeGetElementsByArea(Me.Extents.Item(0), Me.Extents.Item(1))

                If tResult IsNot Nothing AndAlso tResult.Count > 0 Then
                    tChildzBE = New TORTERIOArray

                    For Each tPGeomBase In tResult
                        ' Extents auslesen. OneTime
                        '-------------------------------------------------
                        If tPGeomBase.ExternalID <> Me.ExternalID Then
                            tPnt1 = tPGeomBase.Extents.Item(0)
                            tPnt2 = tPGeomBase.Extents.Item(1)

                            If tPnt1.X >= TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).X AndAlso
                                tPnt1.Y >= TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).Y AndAlso
                                tPnt2.X <= TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).X AndAlso
                                tPnt2.Y <= TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).Y Then
                                tChildzBE.Add(tPGeomBase)
                            End If
                        End If

                    Next
                End If
                ' Assigning to the property name sets the value returned.
                FastChildObjects = tChildzBE
            End Get
        End Property

        ''' <summary>
        ''' Only childs of same kind
        ''' </summary>
        Public Property NeighbourObjects() As TORTERIOArray
            Get
                Dim tResult As TORTERIOArray
                ' The first read computes neighbours and returns them unpruned. Later reads
                ' rebuild the list, keeping only entries the theme still resolves by ExternalID,
                ' and store that pruned list back.
                If Not pNeighbourIsActive Then
                    UpdateNeighbours()
                    pNeighbourIsActive = True
                Else

                    tResult = New TORTERIOArray

                    If pNeighbours IsNot Nothing Then
                        For Each tPoly As OOCGeomBase In pNeighbours
                            If Theme.GeomObjects.Geom_GetByExternalID(tPoly.ExternalID) IsNot Nothing Then
                                tResult.Add(tPoly)
                            End If
                        Next
                        pNeighbours = tResult
                    End If
                End If
                Return pNeighbours
            End Get
            Set(value As TORTERIOArray)
                ' Assigning does not set pNeighbourIsActive. While the flag is False, the next Get
                ' replaces the assigned list.
                pNeighbours = value
            End Set
        End Property

        ''' <summary>
        ''' Linear scan for the parent with the smallest Area. Ties keep the earliest one, and the
        ''' result is Nothing when there are no parents. Example: areas 50, 20, 20 return the second
        ''' parent.
        ''' </summary>
        Public ReadOnly Property SmallestParent() As OOCGeomPoly
            Get
                Dim tPGeomBase As OOCGeomPoly = Nothing 'PGeom helper
                Dim i As Integer

                For i = 0 To ParentObjects.Count - 1
                    ' The first parent seeds the minimum and is then compared with itself, which
                    ' changes nothing.
                    If tPGeomBase Is Nothing Then
                        tPGeomBase = CType(ParentObjects(i), OOCGeomPoly)
                    End If
                    If tPGeomBase.Area > TryCast(ParentObjects(i), OOCGeomPoly).Area Then
                        tPGeomBase = CType(ParentObjects(i), OOCGeomPoly)
                    End If
                Next
                Return tPGeomBase
            End Get
        End Property


        Public Overrides Property Vertizes() As TORTERIOArray
            Get
                Return MyBase.Vertizes
            End Get
            Set(ByVal value As TORTERIOArray)
                ' Parent and child flags are cleared so the next read recomputes them for the new
                ' shape. The neighbour flag is left set, so neighbours stay cached until
                ' SetNeighboursInActive is called.
                MyBase.Vertizes = value
                pParentIsActive = False
                pChildIsActive = False
            End Set
        End Property

        Public Sub SetParentChildsInActive()

            pParentIsActive = False
            pChildIsActive = False
            ' Clears all three flags, so every relation list is rebuilt on its next read.
            pNeighbourIsActive = False
        End Sub

        Public Sub SetParentsInActive()
            pParentIsActive = False
        End Sub
        Public Sub SetChildsInActive()
            pChildIsActive = False
        End Sub
        Public Sub SetNeighboursInActive()
            pNeighbourIsActive = False
        End Sub
        Public ReadOnly Property NeighboursActive() As Boolean
            Get
                Return pNeighbourIsActive
            End Get
        End Property

        ''' <summary>
        ''' Setting True without computing makes ChildObjects return whatever the base list
        ''' currently holds.
        ''' </summary>
        Public Property Childsactive() As Boolean
            Get
                Return pChildIsActive
            End Get
            Set(ByVal value As Boolean)
                pChildIsActive = value
            End Set
        End Property

        Public Property Parentsactive() As Boolean
            Get
                Return pParentIsActive
            End Get
            Set(ByVal value As Boolean)
                pParentIsActive = value
            End Set
        End Property


        ''' <summary>
        ''' By EXT Datenobjekt checked, ob AttributeColAr zu eigen Attributs(Sets) passen.
        ''' </summary>
        ReadOnly Property FilteredChilds(ByVal AttsToMatch As TORTERIOArray) As TORTERIOArray
            Get
                ' Computes children that DO match AttsToMatch, the opposite of
                ' ChildObjectsFiltered. The flag is not set, so while it stays False each call
                ' recomputes. Once it is True, the cached list is returned unfiltered. The
                ' filtered list also stays in the base, so the next ChildObjects read replaces it.
                If Not pChildIsActive Then
                    UpdateChildrens(AttsToMatch)
                End If
                Return MyBase.ChildObjects
            End Get
        End Property
        ''' <summary>
        ''' Requs only optimized Childs 
        ''' </summary>
        Private Function GetChildsAndChildChilds() As TORTERIOArray
            '----------------------------------------------------------
            Dim tResult As TORTERIOArray
            ' Collects every contained polygon at any depth, because no nested children are
            ' removed, unlike UpdateChildrens. Always returns an array, which may be empty but is
            ' never Nothing.
            tResult = Theme.GeomObjects.TreeGetElementsByArea(Me.Extents.Item(0), Me.Extents.Item(1))

            ' Declared As Object, so ExternalID, Extents and Vertizes are resolved by late binding
            ' at run time.
            Dim tPGeomBase As Object 'PGeom helper
            Dim tPnt1 As OOCGeomBaseXYZR
            Dim tPnt2 As OOCGeomBaseXYZR
            Dim tChilds As New TORTERIOArray

            If tResult IsNot Nothing Then

                For Each tPGeomBase In tResult
                    ' Extents auslesen. OneTime
                    '-------------------------------------------------
                    If tPGeomBase.ExternalID <> Me.ExternalID Then
                        tPnt1 = tPGeomBase.Extents(0)
                        tPnt2 = tPGeomBase.Extents(1)

                        If tPnt1.X >= TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).X AndAlso
                            tPnt1.Y >= TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).Y AndAlso
                            tPnt2.X <= TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).X AndAlso
                            tPnt2.Y <= TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).Y Then

                            ' The box test above is a cheap prefilter before this vertex-based
                            ' containment test.
                            If M_Math.IsInAreaExcept1Pnt(Me.Vertizes, tPGeomBase.Vertizes) Then
                                tChilds.Add(tPGeomBase)
                            End If

                        End If
                    End If

                Next
            End If

            Return tChilds
        End Function

        ''' <summary>
        '''  Area kleiner gleich Childfl?chen
        ''' </summary>
        ''' <remarks>Poly Geometry based</remarks>
        Private Sub UpdateChildrens(Optional ByVal Atts2Match As TORTERIOArray = Nothing)
            Dim tPoly As OOCGeomPoly
            '----------------------------------------------------------
            Dim tResult As TORTERIOArray
            Dim tAttzMatchOK As Boolean 'Attributsmatch or pass
            Dim tPnt1 As OOCGeomBaseXYZR
            Dim tPnt2 As OOCGeomBaseXYZR

            ' Only a GIS-controlled theme computes children. The first pass gathers every
            ' candidate that is not this polygon, optionally matches Atts2Match, and is contained
            ' by box and by vertices. The second pass drops any candidate lying inside another
            ' candidate, leaving direct children only.
            If Theme.IsGisControlled Then
                MyBase.ChildObjects = Nothing
                MyBase.ChildObjects = New TORTERIOArray
                tResult = Theme.GeomObjects.TreeGetElementsByArea(Me.Extents.Item(0), Me.Extents.Item(1))

                If tResult IsNot Nothing Then

                    For Each tPoly In tResult
                        ' Extents auslesen. OneTime
                        '-------------------------------------------------
                        If tPoly.ExternalID <> Me.ExternalID Then

                            If Atts2Match IsNot Nothing Then
                                ' With Atts2Match given, only polygons whose attributes match are
                                ' kept. With Nothing, every candidate passes.
                                tAttzMatchOK = MatchAttributeColAr(Atts2Match, tPoly.Attributes)
                            Else
                                tAttzMatchOK = True
                            End If

                            If tAttzMatchOK Then
                                tPnt1 = tPoly.Extents.Item(0)
                                tPnt2 = tPoly.Extents.Item(1)


                                If tPnt1.X >= TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).X AndAlso
                                    tPnt1.Y >= TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).Y AndAlso
                                    tPnt2.X <= TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).X AndAlso
                                    tPnt2.Y <= TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).Y Then

                                    If IsInAreaExcept1Pnt(Me.Vertizes, tPoly.Vertizes) Then

                                        Dim tisred As Boolean = False
                                        If tisred Then
                                            tisred = False
                                        Else
                                            ' The base list can be Nothing here if it was replaced
                                            ' during the loop, so it is recreated before adding.
                                            If MyBase.ChildObjects Is Nothing Then MyBase.ChildObjects = New TORTERIOArray
                                            MyBase.ChildObjects.Add(tPoly)
                                        End If
                                    End If


                                End If
                            End If
                        End If

                    Next

                    'remove double child//child and child//kid 
                    Dim tDoubleKeyAddmChilds As TORTERIOArray = Nothing
                    Dim tChild As OOCGeomPoly
                    Dim tChild2 As OOCGeomPoly
                    Dim tisdoublechild As Boolean

                    ' Second pass. Example: if A contains B and B contains C, C is found inside B
                    ' and dropped, leaving {B} as A's children.
                    tDoubleKeyAddmChilds = New TORTERIOArray
                    For Each tChild In MyBase.ChildObjects
                        If tChild.ExternalID <> Me.ExternalID Then
                            tisdoublechild = False
                            For Each tChild2 In MyBase.ChildObjects
                                ' Self-comparison is skipped by Key, while the first pass compares
                                ' ExternalID.
                                If tChild2.Key <> tChild.Key Then
                                    tPnt1 = tChild2.Extents.Item(0)
                                    tPnt2 = tChild2.Extents.Item(1)

                                    ' The inequalities are reversed from the first pass: here
                                    ' tChild2's box must enclose tChild's box.
                                    If tPnt1.X <= TryCast(tChild.Extents.Item(0), OOCGeomBaseXYZR).X AndAlso
                                        tPnt1.Y <= TryCast(tChild.Extents.Item(0), OOCGeomBaseXYZR).Y AndAlso
                                        tPnt2.X >= TryCast(tChild.Extents.Item(1), OOCGeomBaseXYZR).X AndAlso
                                        tPnt2.Y >= TryCast(tChild.Extents.Item(1), OOCGeomBaseXYZR).Y Then

                                        ' tChild2 is the outer shape and tChild the inner one. One
                                        ' enclosing sibling is enough to drop tChild, hence Exit
                                        ' For.
                                        If IsInAreaExcept1Pnt(tChild2.Vertizes, tChild.Vertizes) Then
                                            tisdoublechild = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        If Not tisdoublechild Then
                            tDoubleKeyAddmChilds.Add(tChild)
                        End If

                    Next
                    MyBase.ChildObjects = tDoubleKeyAddmChilds

                Else
                    ' Goes through the overriding setter, which only forwards to the base.
                    ChildObjects = New TORTERIOArray
                End If

            Else
                MyBase.ChildObjects = New TORTERIOArray
            End If

        End Sub

        Private Function CheckIfIsChildfromMe(ByVal tChild As OOCGeomPoly) As Boolean

            Dim tResult As Boolean

            If M_Math.IsCompInArea(Vertizes, tChild.Vertizes, False, Extents) Then
                tResult = True
            End If

            Return tResult

        End Function

        Private Sub UpdateParents()
            Dim tPoly As OOCGeomPoly
            Dim tParents As New TORTERIOArray
            Dim tResult As TORTERIOArray
            '-----------------------------------------------------
            If Theme.IsGisControlled Then
                ' Mirror of the child search: a candidate is a parent when its box encloses this
                ' box and its vertices contain this polygon's vertices. All enclosing polygons are
                ' kept, not only the direct parent.
                tResult = Theme.GeomObjects.TreeGetElementsByArea(Me.Extents.Item(0), Me.Extents.Item(1))
                For Each tPoly In tResult

                    ' Self is excluded by Key here, while the child searches use ExternalID.
                    If tPoly.Key <> Me.Key Then

                        ' Extents auslesen. OneTime
                        '-------------------------------------------------
                        If TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).X >= TryCast(tPoly.Extents.Item(0), OOCGeomBaseXYZR).X AndAlso
                            TryCast(Me.Extents.Item(0), OOCGeomBaseXYZR).Y >= TryCast(tPoly.Extents.Item(0), OOCGeomBaseXYZR).Y AndAlso
                            TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).X <= TryCast(tPoly.Extents.Item(1), OOCGeomBaseXYZR).X AndAlso
                            TryCast(Me.Extents.Item(1), OOCGeomBaseXYZR).Y <= TryCast(tPoly.Extents.Item(1), OOCGeomBaseXYZR).Y Then

                            If M_Math.IsInAreaExcept1Pnt(tPoly.Vertizes, Me.Vertizes) Then
                                tParents.Add(tPoly)
                            End If

                        End If
                    End If

                Next
                MyBase.ParentObjects = Nothing
                MyBase.ParentObjects = New TORTERIOArray
                ' With no parents the list stays an empty array. Otherwise it is ordered by
                ' M_Math.SortPolyLinessbyArea.
                If tParents.Count > 0 Then
                    MyBase.ParentObjects = M_Math.SortPolyLinessbyArea(tParents)
                End If
            Else
                MyBase.ParentObjects = New TORTERIOArray
            End If
        End Sub

        Private Sub UpdateNeighbours()
            If Theme.IsGisControlled Then
                ' Neighbours are computed entirely by M_Math.CalcNeighbours against all geometry
                ' objects of the theme.
                pNeighbours = M_Math.CalcNeighbours(Me, Theme.GeomObjects)
            Else
                pNeighbours = New TORTERIOArray
            End If
        End Sub

        Public Function PointInside(ByRef Point As OOCGeomBaseXYZR) As Boolean

            ' The box test uses strict inequalities, so a point on the box edge returns False
            ' without the vertex test. When the box test fails, the function falls through and
            ' returns the default False. Example: with box (0,0)-(10,10), the point (0,5) gives
            ' False, while (5,5) depends on PointInArea returning 1.
            If CType(Extents.Item(0), OOCGeomBaseXYZR).X < Point.X And
                     CType(Extents.Item(0), OOCGeomBaseXYZR).Y < Point.Y And
                     CType(Extents.Item(1), OOCGeomBaseXYZR).X > Point.X And
                     CType(Extents.Item(1), OOCGeomBaseXYZR).Y > Point.Y Then

                Return M_Math.PointInArea(Point, Vertizes) = 1
            End If

        End Function

        ''' <summary>
        ''' Dissolve outline from Childobject according given attribute set.
        ''' </summary>
        Public Function GetChildDisolvedOutline(Attributes As Collection, Optional AllChilds As Boolean = False) As TORTERIOArray
            ' Returns one vertex list per dissolved group of children, or Nothing when nothing was
            ' dissolved. Every child swallowed by a group is marked in tGroupedIDs, so it cannot seed
            ' another group.
            Const TDir As String = "NE"
            Dim tPGeomBase As OOCGeomPoly
            Dim tDisolvedPoly As OOCGeomPoly
            Dim tChild As OOCGeomPoly
            Dim tAttzMatch As Boolean
            Dim tchildColz As TORTERIOArray
            Dim tGroupedIDs As New Hashtable
            Dim tResult As TORTERIOArray = Nothing
            ' With Attributes given, the candidates are the contained polygons whose attributes do
            ' not match (see ChildObjectsFiltered). Otherwise they are the direct children.
            If Attributes IsNot Nothing Then
                tchildColz = Me.ChildObjectsFiltered(Attributes)
            Else
                tchildColz = ChildObjects
            End If

            If tchildColz IsNot Nothing AndAlso tchildColz.Count > 1 Then
                For Each tPGeomBase In tchildColz
                    tDisolvedPoly = Nothing
                    ' Example: if A's dissolved outline covers A and B, B is marked and skipped
                    ' when reached, and C seeds its own group, giving two outlines.
                    If Not tGroupedIDs.ContainsKey(tPGeomBase.ExternalID) Then

                        ' With AllChilds False, a child whose attributes match never seeds a
                        ' group. With AllChilds True, every ungrouped child seeds one.
                        If Not AllChilds Then
                            tAttzMatch = M_Math.MatchAttributes(Attributes, tPGeomBase.Attributes)
                        Else
                            tAttzMatch = False
                        End If
                        If Not tAttzMatch Then
                            tDisolvedPoly = M_Math.DisolveOutline(tPGeomBase, tchildColz, Attributes, 0, True, True, AllChilds)
                            If tDisolvedPoly IsNot Nothing Then
                                For Each tChild In tchildColz
                                    If Not tGroupedIDs.ContainsKey(tChild.ExternalID) Then
                                        If M_Math.IsInOnArea(tDisolvedPoly.Vertizes, tChild.Vertizes) Then
                                            ' TempStr is set to "NE" only while dissolving; the
                                            ' loop after the main pass resets it to "" on all
                                            ' candidates.
                                            tChild.TempStr = TDir
                                            tGroupedIDs.Add(tChild.ExternalID, Nothing)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If tDisolvedPoly IsNot Nothing Then
                        If tResult Is Nothing Then tResult = New TORTERIOArray
                        tResult.Add(tDisolvedPoly.Vertizes)
                    End If


                Next
                For Each TPoly As OOCGeomPoly In tchildColz
                    TPoly.TempStr = ""
                Next


            ElseIf tchildColz.Count = 1 Then
                tResult = New TORTERIOArray
                tResult.Add(CType(tchildColz(0), OOCGeomPoly).Vertizes)
            End If
            Return tResult
        End Function


        Public Sub NeighbourRemoved(tnei As OOCGeomPoly)
            ' Only an active cache is edited. An inactive one is rebuilt on its next read anyway.
            If pNeighbourIsActive AndAlso pNeighbours IsNot Nothing Then
                pNeighbours.Remove(tnei)
            End If
        End Sub

        Public Sub RegisterAsChild(ByVal tPoly As OOCGeomPoly)
            ' Adds straight to the base list without touching pChildIsActive. While that flag is
            ' False, the next ChildObjects read recomputes and drops this addition.
            MyBase.ChildObjects.AddG(tPoly)
        End Sub
        Public Sub UnRegisterChild(ByVal tPoly As OOCGeomPoly)
            MyBase.ChildObjects.Remove(tPoly)
        End Sub

        ''' <summary>
        ''' Sums the Area of the direct children, reading ChildObjects and so triggering the lazy
        ''' update. Returns 0 when there are none. Example: areas 3.5 and 2 give 5.5.
        ''' </summary>
        Public Function ChildArea() As Double
            Dim tResult As Double = 0
            If ChildObjects IsNot Nothing AndAlso ChildObjects.Count > 0 Then
                For Each tpoly As OOCGeomPoly In ChildObjects
                    tResult += tpoly.Area
                Next

            End If
            Return tResult
        End Function
    End Class
End Namespace
