' Keeps geometry objects, themes or plain points in one ArrayList and adds a key table and a
' theme-name table, so lookups by key, external id or name need no scan. It can also keep an
' optional quadtree spatial index over pExtents. The overridden Add decides by element type
' whether to record a key, record a name, and place the element in the tree. Window, polygon and
' point queries ask the tree for candidates whose bounding boxes overlap the area, then test each
' candidate exactly with the imported geometry helpers. Set TreeToBuild first and then assign
' Extents, or call TreeInit, before adding elements, so that Add has a tree to insert into.
Imports TORTERIO.TORTERIOTools


Namespace OOCKernel
    ''' <summary>
    ''' For geometry and themes, the list and pKeyTable hold the same objects, each under its Key.
    ''' Remove and Clear keep them in step, while RemoveAt and the other inherited members change
    ''' only the list.
    ''' </summary>
    <Serializable()> Public Class TORTERIOArray
        Inherits System.Collections.ArrayList
        Implements IDisposable

        ''' <summary>
        ''' OOCArrayList_Add clears this flag and OOCArrayList_Sort sets it. Calling Add or Sort
        ''' directly leaves it unchanged.
        ''' </summary>
        Private pIsSorted As Boolean

        ''' <summary>
        ''' Geometry and themes share this table, so a theme and a geometry object with the same Key
        ''' cannot both be stored. Add and AddG read it to reject a second element with a Key
        ''' already present.
        ''' </summary>
        Private pKeyTable As Hashtable       'Kollektion (Array) für die Schlüsselgebung der Objectinstanzen
        ''' <summary>
        ''' Names are stored in upper case, so Theme_GetByName matches without regard to case.
        ''' Because Hashtable.Add throws on a duplicate name, a second theme with the same name ends
        ''' up in the list and key table but not here.
        ''' </summary>
        Private pThemeNameTable As Hashtable 'Kollektion (Array) für alle Themennamen
        ''' <summary>
        ''' Holds minX, minY, maxX, maxY in that order. Add reads it in this order, and TreeBEAdd
        ''' splits it in this order.
        ''' </summary>
        Private pExtents(3) As Double 'Ausdehnung
        ''' <summary>
        ''' Each inner node has SubNodes 0 to 3 for upper-left, upper-right, lower-left and
        ''' lower-right. Only nodes of Depth 0 hold Elements. The field is Nothing until TreeInit
        ''' runs and again after TreeDelete.
        ''' </summary>
        Private pTopNode As cTORTERIO_TreeNode  'Top-Node eines Baumstrukture
        ''' <summary>
        ''' The root gets this depth, and each level below has one less. With 3 the tree has 4*4*4 =
        ''' 64 leaves. Over extents 0..800 each leaf covers 100 by 100.
        ''' </summary>
        Private pTreeDepth As Integer = 3       'maximale Tiefe des Baums
        ''' <summary>
        ''' TreeInit sets this and TreeDelete clears it. The Extents setter, Add and Clear check it
        ''' so they delete a tree only when one exists.
        ''' </summary>
        Private pTreeBuilt As Boolean = False 'Baum initialisiert, muss peinig nachgfeührt werden
        ''' <summary>
        ''' When this is set, Add keeps the tree in step with the list, and the Extents setter and
        ''' Clear rebuild the tree. It defaults to False, so a new array keeps no index.
        ''' </summary>
        Private pTreeToBuild As Boolean = False 'Baum muss als Funktioniert vorliegen
#Region "Comparer Klassen"

        ''' <summary>
        ''' Compares a theme's Key with a bare key string. This is the form needed to search a list
        ''' sorted by ThemeSortComparer_ByKey for a key value.
        ''' </summary>
        Private Class ThemeFindComparer_ByKey
            Implements IComparer
            Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Compare = String.Compare(CType(x, cOOCTheme).Key, CType(y, String))
            End Function
        End Class

        ''' <summary>
        ''' Orders two themes by Key with String.Compare, so the order follows the current culture's
        ''' string rules.
        ''' </summary>
        Private Class ThemeSortComparer_ByKey
            Implements IComparer
            Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Compare = String.Compare(CType(x, cOOCTheme).Key, CType(y, cOOCTheme).Key)
            End Function
        End Class

        ''' <summary>
        ''' Same as the theme version, but x is cast to OOCGeomBase and compared with a key string.
        ''' </summary>
        Private Class GeomFindComparer_ByKey
            Implements IComparer
            Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Compare = String.Compare(CType(x, OOCGeom.OOCGeomBase).Key, CType(y, String))
            End Function
        End Class

        ''' <summary>
        ''' Orders geometry objects by Key. AnnotationObjects_SortByKey also uses it, so any element
        ''' it sorts must cast to OOCGeomBase.
        ''' </summary>
        Private Class GeomSortComparer_ByKey
            Implements IComparer
            Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Compare = String.Compare(CType(x, OOCGeom.OOCGeomBase).Key, CType(y, OOCGeom.OOCGeomBase).Key)
            End Function
        End Class

        ''' <summary>
        ''' Ascending by the Area property, so the smallest area comes first.
        ''' </summary>
        Private Class GeomSortComparer_ByArea
            Implements IComparer
            Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Compare = CType(x, OOCGeom.OOCGeomBase).Area.CompareTo(CType(y, OOCGeom.OOCGeomBase).Area)
            End Function
        End Class

        ''' <summary>
        ''' Descending order: the element with the larger CalcArea returns -1 and sorts first. For
        ''' areas 5 and 2, tArea2 &lt; tArea1 gives -1, so the area-5 element comes first. Every
        ''' element must itself be a TORTERIOArray.
        ''' </summary>
        Private Class ArraySortComparer_ByArea
            Implements IComparer
            Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim tArea1 As Double = CalcArea(CType(x, TORTERIOArray))
                Dim tArea2 As Double = CalcArea(CType(y, TORTERIOArray))
                If tArea1 < tArea2 Then Return 1
                If tArea2 < tArea1 Then Return -1
                Return 0
            End Function
        End Class

#End Region

        ''' <summary>
        ''' Both tables exist from construction on. The tree is not built and TreeToBuild is False
        ''' until a caller changes them.
        ''' </summary>
        Public Sub New()
            pKeyTable = New Hashtable
            pThemeNameTable = New Hashtable
            '
            Me.IsSorted = False
            '
        End Sub

        ''' <summary>
        ''' Resume Next lets each clearing step run even if an earlier one fails, for example a root
        ''' that has never been built.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            On Error Resume Next
            '
            Call MyBase.Clear()
            Call pKeyTable.Clear()
            If Not pThemeNameTable Is Nothing Then
                Call pThemeNameTable.Clear()
            End If
            If Not pTopNode Is Nothing Then
                Call pTopNode.Dispose()
            End If
            '
            On Error GoTo 0
        End Sub
        '
        Friend Property IsSorted As Boolean
            Get
                Return pIsSorted
            End Get
            Set(value As Boolean)
                pIsSorted = value
            End Set
        End Property


        ''' <summary>
        ''' The getter returns the internal array itself, not a copy. Writing into it changes
        ''' pExtents without triggering a tree rebuild.
        ''' </summary>
        Public Property Extents As Double()
            Get
                Return pExtents
            End Get
            Set(value As Double())
                ' The caller's array is kept by reference, so later writes to that array change
                ' the extents used by Add.
                pExtents = value

                ' A new area needs a new split grid, so any old tree is dropped and a fresh one is
                ' built over every element currently in the list.
                If TreeToBuild Then
                    If TreeBuilt Then
                        Call TreeDelete()
                    End If
                    Call TreeInit()
                End If
            End Set
        End Property
        '

        Private pTempStr As String
        ''' <summary>
        ''' Only stores and returns a caller-supplied string; nothing else in this class reads it.
        ''' </summary>
        Public Property TempStr As String
            Get
                Return pTempStr
            End Get
            Set(value As String)
                pTempStr = value
            End Set
        End Property

        Private pTempDbl As Double
        ''' <summary>
        ''' Only stores and returns a caller-supplied number; nothing else in this class reads it.
        ''' </summary>
        Public Property TempDbl As Double
            Get
                Return pTempDbl
            End Get
            Set(value As Double)
                pTempDbl = value
            End Set
        End Property
        '
        Public Shared Sub OOCArrayList_Add(ByRef ArrayListObj As TORTERIOArray, ByRef Obj As Object)
            ' Goes through the overridden Add, so duplicate keys, the name table and the tree are
            ' handled there before the sorted flag is cleared.
            Call ArrayListObj.Add(Obj)

            ArrayListObj.IsSorted = False
        End Sub

        Public Shared Sub OOCArrayList_Sort(ByRef ArrayListObj As TORTERIOArray, ByRef Comparer As IComparer)
            ' The flag is set only after Sort returns. If the comparer throws a cast error, the
            ' flag keeps its old value.
            Call ArrayListObj.Sort(Comparer)

            ArrayListObj.IsSorted = True
        End Sub

        ''' <summary>
        ''' Makes a shallow copy: the same element objects are passed through the new array's Add.
        ''' The new array gets fresh key tables, drops elements with duplicate keys, and has no tree
        ''' or extents.
        ''' </summary>
        Public Function CloneAr() As TORTERIOArray
            Dim retClone As New TORTERIOArray
            '
            Call ArrayAdd(retClone, Me)
            CloneAr = retClone
        End Function

        ''' <summary>
        ''' Appends a point without recording a key or touching the tree, so the same point can
        ''' appear more than once.
        ''' </summary>
        Public Sub AddP(tPnt As OOCGeom.OOCGeomBaseXYZR)
            Call MyBase.Add(tPnt)
        End Sub

        ''' <summary>
        ''' Records the element in the list and key table but never in the tree. The tree queries
        ''' use it to merge results from several leaves, so an element stored in more than one leaf
        ''' is returned once.
        ''' </summary>
        Public Sub AddG(tGeom As OOCGeom.OOCGeomBase)
            If Not pKeyTable.ContainsKey(tGeom.Key) Then
                Call MyBase.Add(tGeom)
                Call pKeyTable.Add(tGeom.Key, tGeom)
            End If
        End Sub

        ''' <summary>
        ''' Returns the new index only when a geometry object or theme is stored. It returns -1 for
        ''' Nothing and 0 for a duplicate key or any other kind of object. Any exception is
        ''' swallowed by the empty Catch, so a failure partway leaves whatever was already added.
        ''' </summary>
        Public Overrides Function Add(value As Object) As Integer
            Try
                '
                If value Is Nothing Then
                    Add = -1
                ElseIf TypeOf value Is OOCGeom.OOCGeomBase Then
                    Dim tGeom As OOCGeom.OOCGeomBase = DirectCast(value, OOCGeom.OOCGeomBase)
                    ' A geometry object whose Key is already in the table is not added to the
                    ' list, the key table or the tree.
                    If Not pKeyTable.ContainsKey(tGeom.Key) Then
                        Add = MyBase.Add(value)
                        ' The last list item is the object just appended, so its Key and the
                        ' object itself go into the table together.
                        Call pKeyTable.Add(DirectCast(Me.Item(Me.Count - 1), OOCGeom.OOCGeomBase).Key, Me.Item(Me.Count - 1))

                        If pTreeToBuild Then         'TreeNode in Betrieb
                            ' Checks whether the new bounding box reaches past the current extents
                            ' on any side. For example, with extents (0,0,100,100), an object with
                            ' LL (-10,5) and UR (20,30) fails the first test, so minX becomes -10
                            ' and the tree is rebuilt.
                            If pExtents(0) > CType(CType(value, OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR).X Or _
                               pExtents(1) > CType(CType(value, OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR).Y Or _
                               pExtents(2) < CType(CType(value, OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR).X Or _
                               pExtents(3) < CType(CType(value, OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR).Y Then

                                If CType(CType(value, OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR).X < pExtents(0) Then
                                    pExtents(0) = CType(CType(value, OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR).X
                                End If
                                If CType(CType(value, OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR).Y < pExtents(1) Then
                                    pExtents(1) = CType(CType(value, OOCGeom.OOCGeomBase).Extents(0), OOCGeom.OOCGeomBaseXYZR).Y
                                End If
                                If CType(CType(value, OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR).X > pExtents(2) Then
                                    pExtents(2) = CType(CType(value, OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR).X
                                End If
                                If CType(CType(value, OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR).Y > pExtents(3) Then
                                    pExtents(3) = CType(CType(value, OOCGeom.OOCGeomBase).Extents(1), OOCGeom.OOCGeomBaseXYZR).Y
                                End If

                                ' The new object was already appended to the list, so the rebuilt
                                ' tree also places it, without a separate insert.
                                If Me.TreeToBuild Then
                                    If Me.TreeBuilt Then
                                        Call Me.TreeDelete()
                                    End If
                                    Call Me.TreeInit()
                                End If
                            Else
                                If Me.TreeToBuild Then
                                    ' An object that fits inside the current extents is placed
                                    ' only in the leaves its box overlaps, with no rebuild.
                                    Call Me.TreeELAdd(Me.pTopNode, pKeyTable(CType(value, OOCGeom.OOCGeomBase).Key))
                                End If
                            End If
                        End If

                    End If
                ElseIf TypeOf value Is cOOCTheme Then
                    ' The indexer returns Nothing for a missing key, so only a theme whose Key is
                    ' not yet in the shared table is stored.
                    If pKeyTable(CType(value, cOOCTheme).Key) Is Nothing Then
                        Add = MyBase.Add(value)
                        Call pKeyTable.Add(DirectCast(Me.Item(Me.Count - 1), cOOCTheme).Key, Me.Item(Me.Count - 1))
                        Call pThemeNameTable.Add(DirectCast(Me.Item(Me.Count - 1), cOOCTheme).Name.ToUpper, Me.Item(Me.Count - 1))
                    End If
                Else
                    ' Any other object is appended to the list only, without a key and without a
                    ' place in the tree.
                    Call MyBase.Add(value)
                    '
                End If

            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Only the five listed type names update the key table and tree. An element of any other
        ''' type is removed from the list alone. Resume Next lets the final list removal run even if
        ''' the table or tree step fails.
        ''' </summary>
        Public Overrides Sub Remove(obj As Object)
            On Error Resume Next

            Select Case obj.GetType.Name.ToUpper
                Case "OOCGEOMBASE", "OOCGEOMPOLY", "OOCGEOMNODE", "OOCGEOMARC", "OOCGEOMANNOTATION"
                    ' TreeRemoveElement searches every leaf, so it finds the element even if its
                    ' extents changed after it was inserted.
                    If Me.TreeToBuild Then
                        Call Me.TreeRemoveElement(obj, pTopNode)
                    End If
                    Call pKeyTable.Remove(CType(obj, OOCGeom.OOCGeomBase).Key)
                Case "COOCTHEME"
                    Call pKeyTable.Remove(CType(obj, cOOCTheme).Key)
                    Call pThemeNameTable.Remove(CType(obj, cOOCTheme).Name.ToUpper)
            End Select
            '
            Call MyBase.Remove(obj)
            '
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Removes by position only. Remove(obj) is the path that also updates the key and name
        ''' tables and the tree.
        ''' </summary>
        Public Overrides Sub RemoveAt(index As Integer)
            Call MyBase.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Tables and list are emptied first, so the rebuilt tree starts with no elements. It
        ''' covers the current pExtents, which Clear does not reset.
        ''' </summary>
        Public Overrides Sub Clear()
            Call pKeyTable.Clear()
            Call pThemeNameTable.Clear()
            Call MyBase.Clear()

            ' The tree is dropped only if one was built, and rebuilt empty when a tree is wanted.
            If Me.TreeBuilt Then
                Call Me.TreeDelete()
            End If
            If Me.TreeToBuild Then Call Me.TreeInit()
        End Sub

        ''' <summary>
        ''' Changes only the list order. The tables and the tree do not depend on position.
        ''' </summary>
        Public Overrides Sub Reverse()
            Call MyBase.Reverse()
        End Sub

        ''' <summary>
        ''' Goes through OOCArrayList_Add, so the theme is deduplicated by key and the sorted flag
        ''' is cleared.
        ''' </summary>
        Public Shared Sub Theme_Add(ByRef Themes As TORTERIOArray, ByRef Theme As cOOCTheme) ' Add theme to array
            Call OOCArrayList_Add(Themes, Theme)
        End Sub

        ''' <summary>
        ''' Does nothing when OldKey is unknown. NewKey must not already be in the table:
        ''' Hashtable.Add throws on a duplicate, and this method has no error handler, so the throw
        ''' comes after OldKey has been removed. The theme name table is left unchanged.
        ''' </summary>
        Public Sub ChangeKey(OldKey As String, NewKey As String)
            Dim tTmpObject As Object = pKeyTable(OldKey)

            If Not tTmpObject Is Nothing Then
                Select Case tTmpObject.GetType.Name.ToUpper
                    Case "OOCGEOMBASE", "OOCGEOMNODE", "OOCGEOMARC", "OOCGEOMPOLY", "OOCGEOMANNOTATION"
                        ' For geometry, the element's ExternalID is derived from NewKey through
                        ' Key_to_ExternalID, so lookups by external id follow the new key.
                        CType(tTmpObject, OOCGeom.OOCGeomBase).ExternalID = OOCGeom.OOCGeomBase.Key_to_ExternalID(NewKey)

                        Dim tObj As OOCGeom.OOCGeomBase = Me.Geom_GetByKey(OldKey)
                        ' The element is moved in the tree, if one is built, and its external
                        ' number is taken from the new key before the key table is rewritten.
                        ' Geom_GetByKey(OldKey) still resolves at this point because the old key
                        ' is removed only afterwards.
                        If Me.TreeBuilt Then
                            Call Me.TreeRemoveElement(tObj, pTopNode)
                            Call Me.TreeELAdd(Me.pTopNode, tObj)
                        End If
                        Call pKeyTable.Remove(OldKey)
                        Call pKeyTable.Add(NewKey, tTmpObject)
                    Case "COOCTHEME"
                        Call pKeyTable.Remove(OldKey)
                        Call pKeyTable.Add(NewKey, tTmpObject)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Sorts the list by theme Key and sets the sorted flag. Every element must be a cOOCTheme.
        ''' </summary>
        Public Shared Sub Themes_SortByKey(ByRef Themes As TORTERIOArray) ' Sort themes by key
            Call OOCArrayList_Sort(Themes, New ThemeSortComparer_ByKey)
        End Sub

        ''' <summary>
        ''' Errors are swallowed, so a Nothing array or a failed cast returns Nothing instead of
        ''' throwing.
        ''' </summary>
        Public Shared Function Theme_GetByKey(ByRef Themes As TORTERIOArray, ByVal Key As String) As cOOCTheme ' Get theme by class id
            On Error Resume Next
            '
            Theme_GetByKey = Themes.Theme_GetByKey(Key)
            '
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Delegates to the instance lookup and swallows any error, returning Nothing.
        ''' </summary>
        Public Shared Function Theme_GetByID(ByRef Themes As TORTERIOArray, ByVal ID As Integer) As cOOCTheme ' Get theme by id
            On Error Resume Next
            '
            Theme_GetByID = Themes.Theme_GetByID(ID)
            '
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Delegates to the instance lookup, which compares names without regard to case.
        ''' </summary>
        Public Shared Function Theme_GetByName(ByRef Themes As TORTERIOArray, ByVal Name As String) As cOOCTheme ' Get theme by name
            On Error Resume Next
            '
            Theme_GetByName = Themes.Theme_GetByName(Name)
            '
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' The result is set to Nothing first, so a missing key gives Nothing. A key that belongs
        ''' to a geometry object also gives Nothing, because its failed cast is skipped by Resume
        ''' Next.
        ''' </summary>
        Public Function Theme_GetByKey(Key As String) As cOOCTheme ' Get theme by class id
            On Error Resume Next
            '
            Theme_GetByKey = Nothing
            Theme_GetByKey = pKeyTable(Key)
            '
            On Error GoTo 0
        End Function

        Public Function Theme_GetByID(ID As Integer) As cOOCTheme ' Get theme by id
            On Error Resume Next
            '
            Theme_GetByID = Nothing
            ' The numeric id is turned into the key format by cOOCTheme.ThemeID_to_Key, so this is
            ' a hash lookup and not a scan.
            Theme_GetByID = pKeyTable(cOOCTheme.ThemeID_to_Key(ID))
            '
            On Error GoTo 0
        End Function

        Public Function Theme_GetByName(Name As String) As cOOCTheme ' Get theme by name
            On Error Resume Next
            '
            Theme_GetByName = Nothing
            ' Upper-casing here matches the upper-cased names stored by Add, so "roads" finds a
            ' theme named "Roads".
            Theme_GetByName = pThemeNameTable(Name.ToUpper)
            '
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Scans the themes in list order and returns the first one whose GeomObjects holds a
        ''' geometry object with this external id. A normal finish also reaches err_P, where
        ''' Err.Number is 0, so the result is kept.
        ''' </summary>
        Public Function Theme_GetByExtenalID(ExternalID As Long) As cOOCTheme
            On Error GoTo err_P

            Theme_GetByExtenalID = Nothing

            Dim tTheme As cOOCTheme

            For Each tTheme In Me
                If Not tTheme.GeomObjects.Geom_GetByExternalID(ExternalID) Is Nothing Then
                    Theme_GetByExtenalID = tTheme
                    Exit For
                End If
            Next tTheme

err_P:
            If Not Err.Number = 0 Then
                Err.Clear()
                Theme_GetByExtenalID = Nothing
            End If
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Results come back through the ByRef Annotaions array, which is created when Nothing; the
        ''' function value itself stays Nothing. On any error, such as a non-annotation element, the
        ''' caller's array is replaced by Nothing.
        ''' </summary>
        Public Function Annotaions_GetByParentID_Referenced(ExternalID As Long, ByRef Annotaions As TORTERIOArray) As TORTERIOArray
            Dim tAnnotation As OOCGeom.OOCGeomAnnotation

            On Error GoTo err_P
            Annotaions_GetByParentID_Referenced = Nothing

            For Each tAnnotation In Me
                If Not tAnnotation.ParentObject Is Nothing Then
                    ' Only annotations that have a parent object are compared, and a match
                    ' requires the parent's ExternalID to equal the one given.
                    If tAnnotation.ParentObject.ExternalID = ExternalID Then
                        If Annotaions Is Nothing Then
                            Annotaions = New TORTERIOArray
                        End If
                        Call Annotaions.Add(tAnnotation)
                    End If
                End If
            Next tAnnotation
err_P:
            If Not Err.Number = 0 Then
                Annotaions = Nothing
            End If
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Swallows errors, so a Nothing GeomObjects returns Nothing.
        ''' </summary>
        Public Shared Function Geom_GetByKey(ByRef GeomObjects As TORTERIOArray, ByVal Key As String) As Object ' Get Geom by class id
            On Error Resume Next
            Geom_GetByKey = Nothing
            Geom_GetByKey = GeomObjects.Geom_GetByKey(Key)
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Returns whatever object is stored under the key, which may also be a theme because the
        ''' table is shared.
        ''' </summary>
        Public Function Geom_GetByKey(Key As String) As Object ' Get Geom by class id
            Geom_GetByKey = Nothing
            On Error Resume Next
            '
            Geom_GetByKey = pKeyTable(Key)
            '
            On Error GoTo 0
        End Function

        Public Shared Function Geom_GetByExternalID(ByRef GeomObjects As TORTERIOArray, ByVal ExternalID As Long) As Object
            On Error Resume Next
            ' Converts the external id to the key format first, so the lookup uses the hash table
            ' and does not scan the list.
            Geom_GetByExternalID = Geom_GetByKey(GeomObjects, OOCGeom.OOCGeomBase.ExternalID_to_Key(ExternalID))
            On Error GoTo 0
        End Function

        Public Function Geom_GetByExternalID(ExternalID As Long) As OOCGeom.OOCGeomBase
            On Error Resume Next
            ' The return type is OOCGeomBase, so a theme stored under the same key fails the cast
            ' and the result is Nothing.
            Geom_GetByExternalID = Geom_GetByKey(OOCGeom.OOCGeomBase.ExternalID_to_Key(ExternalID))
            On Error GoTo 0
        End Function
        '
        Public Shared Function ArrayAdd(ByRef DestArray As TORTERIOArray, ByRef SourceArray As TORTERIOArray) As Boolean ' Add elements of source array
            ' Each element passes through DestArray.Add, so DestArray's duplicate-key and tree
            ' rules apply. The Boolean result is never assigned and is therefore always False.
            For Each DestElement As Object In SourceArray
                DestArray.Add(DestElement)
            Next DestElement
        End Function
        '
        Public Shared Sub GeomObject_Add(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal GeomObj As OOCGeom.OOCGeomBase)
            ' Kept as a shared entry point. MsgID is not used; the add clears the sorted flag.
            Call OOCArrayList_Add(GeomObjects, GeomObj)
        End Sub

        ''' <summary>
        ''' Removes GeomObj from GeomObjects, but it searches this instance's tree for neighbours.
        ''' Call it on the same array that is passed as GeomObjects for the neighbour search to
        ''' cover that array. Members such as vertizes are late-bound on Object.
        ''' </summary>
        Public Sub GeomObject_Remove(ByRef MsgID As OOCKernelMessage, ByRef GeomObjects As TORTERIOArray, ByRef GeomObj As Object)

            On Error Resume Next
            '
            Call GeomObjects.Remove(GeomObj)
            '
            If TypeOf GeomObj Is OOCGeom.OOCGeomPoly Then
                If Not GeomObj.vertizes Is Nothing Then
                    Dim ptmparr As TORTERIOArray
                    Dim tGeomPoly As OOCGeom.OOCGeomPoly
                    ' Each parent is marked as changed before the child is unregistered from it.
                    For Each tGeomPoly In GeomObj.parentobjects
                        tGeomPoly.IsChanged = True
                        Call tGeomPoly.UnRegisterChild(GeomObj)
                    Next tGeomPoly


                    ' Candidates are every element whose box overlaps the removed polygon's box.
                    ' The first Remove has already taken the polygon out of this tree, so it is
                    ' not among the candidates. Each candidate is cast to OOCGeomPoly.
                    ptmparr = TreeGetElementsByArea(CType(GeomObj, OOCGeom.OOCGeomPoly).Extents(0), CType(GeomObj, OOCGeom.OOCGeomPoly).Extents(1))
                    If Not ptmparr Is Nothing Then
                        If ptmparr.Count > 0 Then
                            For Each tGeomPoly In ptmparr
                                Call tGeomPoly.NeighbourRemoved(GeomObj)
                            Next tGeomPoly
                        End If
                    End If


                    ' Redraw is requested for the parent objects only after they have been updated
                    ' above.
                    Call MABaseApp.EventStarter_GeomDraw(MsgID, CType(GeomObj, OOCGeom.OOCGeomPoly).ParentObjects, 1, True)
                End If
            End If

            ' Removing again finds nothing left in the list or the key table after the first
            ' Remove.
            Call GeomObjects.Remove(GeomObj)
            '
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Sorts by Key with the geometry comparer; every element must cast to OOCGeomBase.
        ''' </summary>
        Public Shared Sub GeomObjects_SortByKey(ByRef GeomObjects As TORTERIOArray) ' Sort geometry objects by key
            Call OOCArrayList_Sort(GeomObjects, New GeomSortComparer_ByKey)
        End Sub

        Public Shared Sub GeomObjects_SortByArea(ByRef GeomObjects As TORTERIOArray) ' Sort geometry objects by area (smalles Area first)
            ' Sorts ascending by Area, so the smallest comes first.
            Call OOCArrayList_Sort(GeomObjects, New GeomSortComparer_ByArea)
        End Sub

        Public Shared Sub ArrayObjects_SortByArea(ByRef GeomObjects As TORTERIOArray) ' Sort geometry objects by area
            ' Sorts by CalcArea with the largest first, because ArraySortComparer_ByArea returns
            ' -1 when x is the larger.
            Call OOCArrayList_Sort(GeomObjects, New ArraySortComparer_ByArea)
        End Sub

        Public Function ClonePAr() As TORTERIOArray ' Clone point array
            '
            Dim retClone As New TORTERIOArray
            Dim tPnt As OOCGeom.OOCGeomBaseXYZR
            '
            For Each tPnt In Me
                retClone.AddP(tPnt)
            Next tPnt
            ClonePAr = retClone
        End Function

        Public Shared Sub AnnotationObject_Add(ByRef MsgID As OOCKernelMessage, ByRef AnnotationObjects As TORTERIOArray, ByRef AnnotationObj As OOCGeom.OOCGeomAnnotation)
            ' Goes through OOCArrayList_Add, so the annotation is deduplicated by key and the
            ' sorted flag is cleared.
            Call OOCArrayList_Add(AnnotationObjects, AnnotationObj)
        End Sub

        Public Shared Sub AnnotationObject_Remove(ByRef MsgID As OOCKernelMessage, ByRef AnnotationObjects As TORTERIOArray, ByRef AnnotationObj As OOCGeom.OOCGeomAnnotation)

            On Error Resume Next
            ' OOCGeomAnnotation is among the type names Remove knows, so the key table and the
            ' tree are updated too.
            Call AnnotationObjects.Remove(AnnotationObj)
            On Error GoTo 0
        End Sub

        Public Shared Sub AnnotationObjects_SortByKey(ByRef AnnotationObjects As TORTERIOArray) ' Sort annotation objects by key
            Call OOCArrayList_Sort(AnnotationObjects, New GeomSortComparer_ByKey)
        End Sub
        '
        '
        'Grundstruktur für die Suche nach Elmenten nach einem räumlichen Index

        Public Function TreeInit() As Boolean
            ' Builds only when no root exists, so calling it again keeps the current tree. The
            ' skeleton comes from TreeDepth and pExtents at the time of the call, and then every
            ' list element is placed. Each element must be an OOCGeomBase.
            Dim tiefe As Integer = Me.TreeDepth
            Dim tObj As Object

            If pTopNode Is Nothing Then
                pTopNode = New cTORTERIO_TreeNode(tiefe)
                Call TreeBEAdd(pTopNode, tiefe, pExtents)



                For Each tObj In Me
                    Call TreeELAdd(pTopNode, tObj)
                Next tObj
            End If
            pTreeBuilt = True
        End Function

        ''' <summary>
        ''' Expects a built tree; with pTopNode Nothing the Dispose call throws. Callers check
        ''' TreeBuilt first.
        ''' </summary>
        Public Function TreeDelete() As Boolean

            Call pTopNode.Dispose()
            pTopNode = Nothing
            pTreeBuilt = False
        End Function

        ''' <summary>
        ''' Queries the tree of Theme.GeomObjects, not this instance's tree. Candidates then get the
        ''' exact test for the theme type. For polygons only the smallest containing one is kept: a
        ''' point inside polygons of area 50 and 20 returns the one of area 20. Errors are skipped
        ''' by Resume Next.
        ''' </summary>
        Public Function GetElementsByPoint(ByRef Theme As OOCKernel.cOOCTheme, ByRef Point As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray

            Dim retAr As New TORTERIOArray
            Dim tArr As TORTERIOArray

            On Error Resume Next
            tArr = Theme.GeomObjects.TreeGetElementsByPoint(Point)

            If Not tArr Is Nothing Then
                If tArr.Count > 0 Then
                    Select Case Theme.Type
                        Case OOCThemeTypes.Node
                            Dim tGeomNode As OOCGeom.OOCGeomNode
                            For Each tGeomNode In tArr
                                If tGeomNode.PointOnNode(Point) Then
                                    retAr.Add(tGeomNode)
                                End If
                            Next tGeomNode
                        Case OOCThemeTypes.Arc
                            Dim tGeomArc As OOCGeom.OOCGeomArc
                            For Each tGeomArc In tArr
                                If tGeomArc.PointOnArc(Point) Then
                                    retAr.Add(tGeomArc)
                                End If
                            Next tGeomArc
                        Case OOCThemeTypes.Polygon
                            Dim tGeomPoly As OOCGeom.OOCGeomPoly
                            For Each tGeomPoly In tArr
                                If tGeomPoly.PointInside(Point) Then
                                    If retAr.Count = 0 Then
                                        retAr.Add(tGeomPoly)
                                    Else
                                        If CType(retAr(0), OOCGeom.OOCGeomPoly).Area > tGeomPoly.Area Then
                                            retAr(0) = tGeomPoly
                                        End If
                                    End If
                                End If


                            Next tGeomPoly
                    End Select
                End If

                GetElementsByPoint = retAr


            End If

            Call tArr.Dispose()
            tArr = Nothing
            GetElementsByPoint = retAr

            '
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Returns every candidate polygon that contains the point. includeOnBorder chooses
        ''' PointInOnArea, which also accepts the boundary, or PointInside. Elements are read as
        ''' OOCGeomPoly, so the theme should hold polygons.
        ''' </summary>
        Public Function GetAllElementsByPoint(ByRef Theme As cOOCTheme, ByRef Point As OOCGeom.OOCGeomBaseXYZR, includeOnBorder As Boolean) As TORTERIOArray

            Dim retAr As New TORTERIOArray
            Dim tArr As TORTERIOArray

            On Error Resume Next
            tArr = Theme.GeomObjects.TreeGetElementsByPoint(Point)

            If Not tArr Is Nothing Then
                If tArr.Count > 0 Then
                    For Each tGeomPoly As OOCGeom.OOCGeomPoly In tArr
                        If includeOnBorder Then
                            If Not tGeomPoly Is Nothing AndAlso PointInOnArea(Point, tGeomPoly.Vertizes, Nothing) Then
                                retAr.Add(tGeomPoly)
                            End If
                        Else
                            If Not tGeomPoly Is Nothing AndAlso tGeomPoly.PointInside(Point) Then
                                retAr.Add(tGeomPoly)
                            End If
                        End If
                    Next
                End If
            End If

            Call tArr.Dispose()
            tArr = Nothing
            GetAllElementsByPoint = retAr

            '
            On Error GoTo 0
        End Function

        Public Function TreeGetElementsByPoint(ByVal tPoint As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            ' Starts the recursive point query at the root, so a tree must have been built.
            TreeGetElementsByPoint = TreeGetElementsByPoint(tPoint, pTopNode)
        End Function

        Public Function TreeGetElementsByArea(ByVal Pnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            ' Starts the recursive box query at the root. Pnt1 must be the lower-left corner and
            ' Pnt2 the upper-right.
            TreeGetElementsByArea = TreeGetElementsByArea(Pnt1, Pnt2, pTopNode)
        End Function

        ''' <summary>
        ''' Returns Nothing when the tree finds no candidates. Polygon candidates are passed to
        ''' FilterCutPolys with the window as x1, y1, x2, y2. Any other kind is returned unfiltered,
        ''' with every box-overlap candidate. Exceptions are reported through TORTERIOMessaging.
        ''' </summary>
        Public Function GetObjsByCrossingWindow(ByVal Pnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            Dim retArr As TORTERIOArray = Nothing
            Dim treeArr As TORTERIOArray
            '
            Try
                treeArr = TreeGetElementsByArea(Pnt1, Pnt2)
                If Not treeArr Is Nothing Then
                    If treeArr.Count > 0 Then
                        ' The kind is decided from the first candidate alone, and GetType.Equals
                        ' needs the exact type, so a subclass of OOCGeomPoly takes the unfiltered
                        ' branch.
                        If treeArr(0).GetType.Equals(GetType(OOCGeom.OOCGeomPoly)) Then

                            Dim tPolyLine(3) As Double

                            tPolyLine(0) = Pnt1.X
                            tPolyLine(1) = Pnt1.Y

                            tPolyLine(2) = Pnt2.X
                            tPolyLine(3) = Pnt2.Y

                            retArr = FilterCutPolys(tPolyLine, treeArr)

                        Else
                            retArr = treeArr
                        End If
                    End If
                End If
            Catch ex As Exception
                Call TORTERIOMessaging.MessageAdd2("Fehler bei Kreuzen-Fenster Abfrage", ex, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
            End Try
            Return retArr
        End Function


        Public Function GetObjsByWindow(ByVal Pnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray

            Dim retArr As TORTERIOArray
            Dim treeArr As TORTERIOArray
            Dim tObjPnt1 As New OOCGeom.OOCGeomBaseXYZR(0, 0, 0)
            Dim tObjPnt2 As New OOCGeom.OOCGeomBaseXYZR(0, 0, 0)

            ' Sorts the corners so tObjPnt1 holds the minimum and tObjPnt2 the maximum. Pnt1
            ' (10,50) and Pnt2 (30,20) become (10,20) and (30,50), the order TreeGetElementsByArea
            ' expects.
            If Pnt1.X > Pnt2.X Then
                tObjPnt2.X = Pnt1.X
                tObjPnt1.X = Pnt2.X
            Else
                tObjPnt2.X = Pnt2.X
                tObjPnt1.X = Pnt1.X
            End If
            If Pnt1.Y > Pnt2.Y Then
                tObjPnt2.Y = Pnt1.Y
                tObjPnt1.Y = Pnt2.Y
            Else
                tObjPnt2.Y = Pnt2.Y
                tObjPnt1.Y = Pnt1.Y
            End If


            treeArr = TreeGetElementsByArea(tObjPnt1, tObjPnt2)
            If Not treeArr Is Nothing Then
                If treeArr.Count > 0 Then
                    retArr = New TORTERIOArray
                    Dim tGeom As OOCGeom.OOCGeomBase
                    For Each tGeom In treeArr
                        ' Keeps only objects whose whole box lies strictly inside the window. An
                        ' object whose left edge is exactly at x 10 in the example above is
                        ' excluded.
                        If CType(tGeom.Extents(0), OOCGeom.OOCGeomBaseXYZR).X > tObjPnt1.X AndAlso CType(tGeom.Extents(0), OOCGeom.OOCGeomBaseXYZR).Y > tObjPnt1.Y AndAlso CType(tGeom.Extents(1), OOCGeom.OOCGeomBaseXYZR).X < tObjPnt2.X AndAlso CType(tGeom.Extents(1), OOCGeom.OOCGeomBaseXYZR).Y < tObjPnt2.Y Then
                            retArr.Add(tGeom)
                        End If
                    Next
                End If
            End If
            ' Stays Nothing when the tree returned no candidates; otherwise the array may be
            ' empty.
            GetObjsByWindow = retArr


        End Function

        ''' <summary>
        ''' Uses the polygon's bounding box for the tree query, then tests each candidate against
        ''' the polygon outline. The test is chosen by the type of the first candidate, so all
        ''' candidates are assumed to be of that kind. Returns Nothing when there are no candidates.
        ''' </summary>
        Public Function GetObjsByPolygon(ByVal tPoly As OOCGeom.OOCGeomPoly) As TORTERIOArray
            Dim tObjPnt1 As OOCGeom.OOCGeomBaseXYZR = tPoly.Extents(0)
            Dim tObjPnt2 As OOCGeom.OOCGeomBaseXYZR = tPoly.Extents(1)
            Dim retArr As TORTERIOArray
            Dim treeArr As TORTERIOArray
            treeArr = Me.TreeGetElementsByArea(tObjPnt1, tObjPnt2, pTopNode)

            If treeArr Is Nothing OrElse treeArr.Count = 0 Then
                GetObjsByPolygon = Nothing
                Exit Function
            End If

            retArr = New TORTERIOArray
            If TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomBaseXYZR Then
                Dim tGeomPnt As OOCGeom.OOCGeomBaseXYZR
                For Each tGeomPnt In treeArr
                    ' The extra parentheses pass the point as an expression, so if PointInArea
                    ' takes it ByRef it cannot reassign the loop variable.
                    If PointInArea((tGeomPnt), tPoly.Vertizes, tPoly.Extents) Then
                        retArr.Add(tGeomPnt)
                    End If
                Next tGeomPnt
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomAnnotation Then
                Dim tGeomText As OOCGeom.OOCGeomAnnotation
                For Each tGeomText In treeArr
                    If PointInArea((tGeomText.Vertizes(0)), tPoly.Vertizes, tPoly.Extents) Then
                        retArr.Add(tGeomText)
                    End If
                Next tGeomText
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomArc Then
                Dim tGeomArc As OOCGeom.OOCGeomArc
                For Each tGeomArc In treeArr
                    ' Arcs and polygons are tested with IsInOnArea on their whole vertex list, not
                    ' on one point.
                    If IsInOnArea(tPoly.Vertizes, tGeomArc.Vertizes, tPoly.Extents) Then
                        retArr.Add(tGeomArc)
                    End If
                Next tGeomArc

            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomPoly Then
                Dim tGeomPoly As OOCGeom.OOCGeomPoly
                For Each tGeomPoly In treeArr
                    If IsInOnArea(tPoly.Vertizes, tGeomPoly.Vertizes, tPoly.Extents) Then
                        retArr.Add(tGeomPoly)
                    End If
                Next tGeomPoly

            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomNode Then
                Dim tGeomNode As OOCGeom.OOCGeomNode
                For Each tGeomNode In treeArr
                    ' Nodes are tested with Nothing instead of the polygon's extents, unlike
                    ' points and annotations above.
                    If PointInArea((tGeomNode.Vertizes(0)), tPoly.Vertizes, Nothing) Then
                        retArr.Add(tGeomNode)
                    End If
                Next tGeomNode
            End If

            Return retArr
        End Function

        Public Function GetObjsByPolygon(ByVal tPoly As TORTERIOArray) As TORTERIOArray
            ' The vertex list's bounds are read in the same order as pExtents: tArea(0),(1) form
            ' the lower-left corner and tArea(2),(3) the upper-right.
            Dim tArea() As Double = GetAreaExtents(tPoly)
            Dim retArr As TORTERIOArray
            Dim treeArr As TORTERIOArray
            Dim pnt1 As OOCGeom.OOCGeomBaseXYZR = New OOCGeom.OOCGeomBaseXYZR(tArea(0), tArea(1), 0)
            Dim pnt2 As OOCGeom.OOCGeomBaseXYZR = New OOCGeom.OOCGeomBaseXYZR(tArea(2), tArea(3), 0)
            treeArr = Me.TreeGetElementsByArea(pnt1, pnt2, pTopNode)

            If treeArr Is Nothing OrElse treeArr.Count = 0 Then
                GetObjsByPolygon = Nothing
                Exit Function
            End If

            retArr = New TORTERIOArray
            If TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomBaseXYZR Then
                Dim tGeomPnt As OOCGeom.OOCGeomBaseXYZR
                For Each tGeomPnt In treeArr
                    ' In this overload every test gets Nothing for the extents argument, because
                    ' there is no polygon object whose Extents could be passed.
                    If PointInArea((tGeomPnt), tPoly, Nothing) Then
                        retArr.Add(tGeomPnt)
                    End If
                Next tGeomPnt
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomAnnotation Then
                Dim tGeomText As OOCGeom.OOCGeomAnnotation
                For Each tGeomText In treeArr
                    If PointInArea((tGeomText.Vertizes(0)), tPoly, Nothing) Then
                        retArr.Add(tGeomText)
                    End If
                Next tGeomText
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomArc Then
                Dim tGeomArc As OOCGeom.OOCGeomArc
                For Each tGeomArc In treeArr
                    If IsInOnArea(tPoly, tGeomArc.Vertizes, Nothing) Then
                        retArr.Add(tGeomArc)
                    End If
                Next tGeomArc

            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomPoly Then
                Dim tGeomPoly As OOCGeom.OOCGeomPoly
                For Each tGeomPoly In treeArr
                    If IsInOnArea(tPoly, tGeomPoly.Vertizes, Nothing) Then
                        retArr.Add(tGeomPoly)
                    End If
                Next tGeomPoly

            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomNode Then
                Dim tGeomNode As OOCGeom.OOCGeomNode
                For Each tGeomNode In treeArr
                    If PointInArea((tGeomNode.Vertizes(0)), tPoly, Nothing) Then
                        retArr.Add(tGeomNode)
                    End If
                Next tGeomNode
            End If

            Return retArr
        End Function
        ''' <summary>
        ''' Same candidate search as GetObjsByPolygon, but arcs and polygons are also kept when they
        ''' only partly reach into the area. Points, annotations and nodes still need to lie inside.
        ''' </summary>
        Public Function GetObjsByPolygonCrossing(ByVal tPoly As TORTERIOArray) As TORTERIOArray
            Dim tArea() As Double = GetAreaExtents(tPoly)
            Dim retArr As TORTERIOArray
            Dim treeArr As TORTERIOArray
            Dim pnt1 As OOCGeom.OOCGeomBaseXYZR = New OOCGeom.OOCGeomBaseXYZR(tArea(0), tArea(1), 0)
            Dim pnt2 As OOCGeom.OOCGeomBaseXYZR = New OOCGeom.OOCGeomBaseXYZR(tArea(2), tArea(3), 0)
            treeArr = Me.TreeGetElementsByArea(pnt1, pnt2, pTopNode)

            If treeArr Is Nothing OrElse treeArr.Count = 0 Then
                GetObjsByPolygonCrossing = Nothing
                Exit Function
            End If

            retArr = New TORTERIOArray
            If TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomBaseXYZR Then
                Dim tGeomPnt As OOCGeom.OOCGeomBaseXYZR
                For Each tGeomPnt In treeArr
                    If PointInArea((tGeomPnt), tPoly, Nothing) Then
                        retArr.Add(tGeomPnt)
                    End If
                Next tGeomPnt
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomAnnotation Then
                Dim tGeomText As OOCGeom.OOCGeomAnnotation
                For Each tGeomText In treeArr
                    If PointInArea((tGeomText.Vertizes(0)), tPoly, Nothing) Then
                        retArr.Add(tGeomText)
                    End If
                Next tGeomText
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomArc Then
                Dim tGeomArc As OOCGeom.OOCGeomArc
                For Each tGeomArc In treeArr
                    ' An arc is kept as soon as Is1PntinArea accepts its vertices against the
                    ' area.
                    If Is1PntinArea(tPoly, tGeomArc.Vertizes) Then
                        retArr.Add(tGeomArc)
                    End If
                Next tGeomArc

            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomPoly Then
                Dim tGeomPoly As OOCGeom.OOCGeomPoly
                For Each tGeomPoly In treeArr
                    If Is1PntinArea(tPoly, tGeomPoly.Vertizes) Then
                        ' mind. ein Punkt des Polygons liegt im Gebiet
                        retArr.Add(tGeomPoly)
                    ElseIf IsCompInArea(tGeomPoly.Vertizes, tPoly, False, Nothing) Then
                        retArr.Add(tGeomPoly)
                    ElseIf IsInOnArea(tPoly, tGeomPoly.Vertizes, Nothing) Then
                        retArr.Add(tGeomPoly)
                    ElseIf IsCrossing(tPoly, tGeomPoly.Vertizes) Then
                        retArr.Add(tGeomPoly)
                    End If
                Next tGeomPoly

            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomNode Then
                Dim tGeomNode As OOCGeom.OOCGeomNode
                For Each tGeomNode In treeArr
                    If PointInArea((tGeomNode.Vertizes(0)), tPoly, Nothing) Then
                        retArr.Add(tGeomNode)
                    End If
                Next tGeomNode
            End If

            Return retArr
        End Function
        ''' <summary>
        ''' Returns points and annotations that PointOnArea accepts against the polygon outline,
        ''' with its flag set to True. For other candidate kinds no branch applies, so the result is
        ''' an empty array, not Nothing.
        ''' </summary>
        Public Function GetobjsOnPolygon(ByVal tPoly As OOCGeom.OOCGeomPoly) As TORTERIOArray
            Dim tObjPnt1 As OOCGeom.OOCGeomBaseXYZR = tPoly.Extents(0)
            Dim tObjPnt2 As OOCGeom.OOCGeomBaseXYZR = tPoly.Extents(1)
            Dim retArr As TORTERIOArray
            Dim treeArr As TORTERIOArray
            treeArr = Me.TreeGetElementsByArea(tObjPnt1, tObjPnt2, pTopNode)

            If treeArr Is Nothing OrElse treeArr.Count = 0 Then
                GetobjsOnPolygon = Nothing
                Exit Function
            End If

            retArr = New TORTERIOArray
            If TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomBaseXYZR Then
                Dim tGeomPnt As OOCGeom.OOCGeomBaseXYZR
                For Each tGeomPnt In treeArr
                    If PointOnArea(tPoly.Vertizes, tGeomPnt, True, tPoly.Extents) Then
                        retArr.Add(tGeomPnt)
                    End If
                Next tGeomPnt
            ElseIf TypeOf treeArr.Item(0) Is OOCGeom.OOCGeomAnnotation Then
                Dim tGeomText As OOCGeom.OOCGeomAnnotation
                For Each tGeomText In treeArr
                    If PointOnArea(tPoly.Vertizes, CType(tGeomText.Vertizes(0), OOCGeom.OOCGeomBaseXYZR), True, tPoly.Extents) Then
                        retArr.Add(tGeomText)
                    End If
                Next tGeomText
            End If

            Return retArr
        End Function

        ''' <summary>
        ''' Re-stores the element under its current Key, then adds it to the leaves its current
        ''' extents reach. It does not take the element out of the leaves it was in before. It needs
        ''' a built tree, and the Boolean result is always False.
        ''' </summary>
        Public Function TreeUpdateElement(tGeom As Object) As Boolean ' Tree Knoten verschieben
            Dim tObj As OOCGeom.OOCGeomBase

            tObj = tGeom
            Call pKeyTable.Remove(tObj.Key)
            Call pKeyTable.Add(tObj.Key, tObj)

            Call Me.TreeELAdd(pTopNode, tObj)

            TreeUpdateElement = Nothing
        End Function

        Public Function TreeGetTopNode() As cTORTERIO_TreeNode
            ' Returns Nothing when no tree is built.
            TreeGetTopNode = pTopNode
        End Function

        '
        Private Function TreeGetElementsByPoint(ByRef tPoint As OOCGeom.OOCGeomBaseXYZR, ByRef tNode As cTORTERIO_TreeNode) As TORTERIOArray
            ' At an inner node, every quadrant whose closed half-planes hold the point is
            ' searched. With Xs=Ys=400, the point (400,100) passes both X tests and the Y<=400
            ' test, so quadrants 2 and 3 are searched. Results are merged through AddG.
            Dim tGeomArray1 As TORTERIOArray = Nothing
            Dim tGeomArray As TORTERIOArray = Nothing

            If Not tNode.Depth = 0 Then
                tGeomArray = New TORTERIOArray
                ' The merge array only collects results, so it never builds a tree of its own.
                tGeomArray.TreeToBuild = False

                Dim elem As Object
                If tPoint.X <= tNode.Xs Then
                    If tPoint.Y >= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByPoint(tPoint, tNode.SubNodes(0))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next elem
                        End If
                    End If
                End If

                If tPoint.X >= tNode.Xs Then
                    If tPoint.Y >= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByPoint(tPoint, tNode.SubNodes(1))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next
                        End If
                    End If
                End If

                If tPoint.X <= tNode.Xs Then
                    If tPoint.Y <= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByPoint(tPoint, tNode.SubNodes(2))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next
                        End If
                    End If
                End If
                If tPoint.X >= tNode.Xs Then
                    If tPoint.Y <= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByPoint(tPoint, tNode.SubNodes(3))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next
                        End If
                    End If
                End If
                Return tGeomArray
            Else
                ' At a leaf, the leaf's own Elements list is returned, not a copy.
                Return tNode.Elements
            End If
        End Function

        Private Function TreeGetElementsByArea(ByRef LL As OOCGeom.OOCGeomBaseXYZR, ByRef UR As OOCGeom.OOCGeomBaseXYZR, ByRef tNode As cTORTERIO_TreeNode) As TORTERIOArray
            Dim tPntArea(1) As Double
            Dim tPntAreaL(1) As Double
            Dim tPntAreaR(1) As Double
            Dim tPntAreaS(1) As Double
            Dim tGeomArray1 As TORTERIOArray = Nothing
            Dim tGeomArray As TORTERIOArray = Nothing

            ' At a leaf, its own Elements list is returned. Higher up, every quadrant that
            ' overlaps the widened query box is searched and the results merged through AddG.
            If tNode.Depth = 0 Then ' Notebene
                Return tNode.Elements
            Else
                '
                tPntArea(0) = LL.X - MABaseApp.GeomTolerance * 2
                tPntArea(1) = UR.Y + MABaseApp.GeomTolerance * 2

                tPntAreaR(0) = UR.X + MABaseApp.GeomTolerance * 2
                tPntAreaR(1) = UR.Y + MABaseApp.GeomTolerance * 2

                tPntAreaS(0) = UR.X + MABaseApp.GeomTolerance * 2
                tPntAreaS(1) = LL.Y - MABaseApp.GeomTolerance * 2

                tPntAreaL(0) = LL.X - MABaseApp.GeomTolerance * 2
                tPntAreaL(1) = LL.Y + -MABaseApp.GeomTolerance * 2

                Dim elem As Object

                tGeomArray = New TORTERIOArray

                ' With Xs=Ys=400, tolerance 0.5 and a box from (390,410) to (395,420), the widened
                ' minX 389 and maxY 421 select quadrant 0. The widened maxX 396 and minY 409 fail
                ' the other tests, so only this quadrant is searched.
                If tPntArea(0) <= tNode.Xs Then
                    If tPntArea(1) >= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByArea(LL, UR, tNode.SubNodes(0))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next elem
                        End If
                    End If
                End If

                If tPntAreaR(0) >= tNode.Xs Then
                    If tPntAreaR(1) >= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByArea(LL, UR, tNode.SubNodes(1))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next elem
                        End If
                    End If
                End If

                If tPntAreaL(0) <= tNode.Xs Then
                    If tPntAreaS(1) <= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByArea(LL, UR, tNode.SubNodes(2))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next elem
                        End If
                    End If
                End If

                If tPntAreaS(0) >= tNode.Xs Then
                    If tPntAreaL(1) <= tNode.Ys Then
                        tGeomArray1 = TreeGetElementsByArea(LL, UR, tNode.SubNodes(3))
                        If Not tGeomArray1 Is Nothing Then
                            For Each elem In tGeomArray1
                                Call tGeomArray.AddG(elem)
                            Next elem
                        End If
                    End If
                End If

                Return tGeomArray
            End If

        End Function
        '
        '
        Private Function TreeRemoveElement(ByRef Obj As Object, ByRef tNode As cTORTERIO_TreeNode) As Boolean
            ' Visits every leaf without checking boxes, so the element is found wherever it sits,
            ' at the cost of all 4^depth leaves.
            If tNode.Depth = 0 Then
                'Element aus der Liste des Knotens entfernen
                If Not tNode.Elements Is Nothing Then
                    Call tNode.Elements.Remove(Obj)
                End If
            Else
                Dim elem As cTORTERIO_TreeNode
                For Each elem In tNode.SubNodes
                    Call TreeRemoveElement(Obj, elem)
                Next elem
            End If
        End Function

        ''' <summary>
        ''' Builds the empty tree. Each inner node stores the midpoint of its area as Xs, Ys and
        ''' gets four children, created in the order upper-left, upper-right, lower-left,
        ''' lower-right. That is the SubNodes(0) to SubNodes(3) order used by every quadrant test.
        ''' </summary>
        Private Function TreeBEAdd(ByRef TreeNode As cTORTERIO_TreeNode, ByVal tiefe As Integer, ByVal Extents() As Double) As Integer
            Dim Xs, Ys As Double
            Dim tPntArea(3) As Double

            If tiefe > 0 Then
                ' For extents (0,0,800,600) the node splits at Xs 400 and Ys 300.
                Xs = (Extents(2) + Extents(0)) / 2
                Ys = (Extents(3) + Extents(1)) / 2
                TreeNode.Xs = Xs
                TreeNode.Ys = Ys

                'linke Obere Ecke
                tPntArea(0) = Extents(0) ' X
                ' The same four-value buffer is refilled for each child. Each recursive call has
                ' finished with it before the next refill.
                tPntArea(1) = Ys ' Y
                tPntArea(2) = Xs ' X
                tPntArea(3) = Extents(3) ' Y
                Dim tTreeNode As New cTORTERIO_TreeNode(tiefe - 1)
                TreeNode.AddNode(tTreeNode)
                Call TreeBEAdd(tTreeNode, tiefe - 1, tPntArea)

                'rechte Obere Ecke
                tPntArea(0) = Xs
                tPntArea(1) = Ys
                tPntArea(2) = Extents(2)
                tPntArea(3) = Extents(3)
                tTreeNode = New cTORTERIO_TreeNode(tiefe - 1)
                TreeNode.AddNode(tTreeNode)
                Call TreeBEAdd(tTreeNode, tiefe - 1, tPntArea)

                'linke untere Ecke
                tPntArea(0) = Extents(0)
                tPntArea(1) = Extents(1)
                tPntArea(2) = Xs
                tPntArea(3) = Ys
                tTreeNode = New cTORTERIO_TreeNode(tiefe - 1)
                TreeNode.AddNode(tTreeNode)
                Call TreeBEAdd(tTreeNode, tiefe - 1, tPntArea)

                'rechte untere Ecke
                tPntArea(0) = Xs
                tPntArea(1) = Extents(1)
                tPntArea(2) = Extents(2)
                tPntArea(3) = Ys
                tTreeNode = New cTORTERIO_TreeNode(tiefe - 1)
                TreeNode.AddNode(tTreeNode)
                Call TreeBEAdd(tTreeNode, tiefe - 1, tPntArea)
            End If

        End Function

        ''' <summary>
        ''' Places the element in every leaf its bounding box overlaps, using the same quadrant
        ''' tests as the box query but without the tolerance. The local names do not match their
        ''' contents; the trailing comments give the real corner.
        ''' </summary>
        Private Function TreeELAdd(ByRef tNode As cTORTERIO_TreeNode, ByVal tBase As OOCGeom.OOCGeomBase) As Integer
            Dim tPntLL(1) As Double
            Dim tPntLR(1) As Double
            Dim tPntUR(1) As Double
            Dim tPntUL(1) As Double
            '
            If tNode.Depth = 0 Then ' Notebene
                tNode.AddElement(tBase)
            Else
                tPntLL(0) = CType(tBase.Extents(0), OOCGeom.OOCGeomBaseXYZR).X ' LowerLeft.X
                tPntLL(1) = CType(tBase.Extents(1), OOCGeom.OOCGeomBaseXYZR).Y ' UpperRight.Y
                tPntLR(0) = CType(tBase.Extents(1), OOCGeom.OOCGeomBaseXYZR).X ' UpperRight.X
                tPntLR(1) = CType(tBase.Extents(1), OOCGeom.OOCGeomBaseXYZR).Y ' UpperRight.Y
                tPntUR(0) = CType(tBase.Extents(1), OOCGeom.OOCGeomBaseXYZR).X ' UpperRight.X
                tPntUR(1) = CType(tBase.Extents(0), OOCGeom.OOCGeomBaseXYZR).Y ' LowerLeft.Y
                tPntUL(0) = CType(tBase.Extents(0), OOCGeom.OOCGeomBaseXYZR).X ' LowerLeft.X
                tPntUL(1) = CType(tBase.Extents(0), OOCGeom.OOCGeomBaseXYZR).Y ' LowerLeft.Y
                '
                If tPntLL(0) <= tNode.Xs Then
                    If tPntLL(1) >= tNode.Ys Then
                        Call TreeELAdd(tNode.SubNodes(0), tBase)
                    End If
                End If

                If tPntLR(0) >= tNode.Xs Then
                    If tPntLR(1) >= tNode.Ys Then
                        Call TreeELAdd(tNode.SubNodes(1), tBase)
                    End If
                End If

                If tPntUL(0) <= tNode.Xs Then
                    If tPntUR(1) <= tNode.Ys Then
                        Call TreeELAdd(tNode.SubNodes(2), tBase)
                    End If
                End If

                If tPntUR(0) >= tNode.Xs Then
                    If tPntUL(1) <= tNode.Ys Then
                        Call TreeELAdd(tNode.SubNodes(3), tBase)
                    End If
                End If
            End If
        End Function
        '
        Private Function TreeEvalMinElementCount(ByRef tNode As cTORTERIO_TreeNode) As Boolean
            ' Only lowers a leaf's MinElementCount to its current element count, or sets it to 0
            ' when the leaf has no list. Inner nodes are passed through and not updated.
            If tNode.Depth = 0 Then
                If tNode.Elements Is Nothing Then
                    tNode.MinElementCount = 0
                Else
                    If tNode.MinElementCount > tNode.Elements.Count Then
                        tNode.MinElementCount = tNode.Elements.Count
                    End If
                End If
            Else
                Call TreeEvalMinElementCount(tNode.SubNodes(0))
                Call TreeEvalMinElementCount(tNode.SubNodes(1))
                Call TreeEvalMinElementCount(tNode.SubNodes(2))
                Call TreeEvalMinElementCount(tNode.SubNodes(3))
            End If
        End Function
        '
        '
        Public ReadOnly Property TreeBuilt() As Boolean
            Get
                TreeBuilt = pTreeBuilt
            End Get
        End Property

        Public ReadOnly Property TreeNodeCount() As Long
            Get
                ' Reads from the root, so a tree must exist, otherwise the call throws.
                TreeNodeCount = pTopNode.NodeCount
            End Get
        End Property

        Public ReadOnly Property TreeElementCount() As Long
            Get
                TreeElementCount = pTopNode.ElementCount
            End Get
        End Property

        Public Property TreeDepth() As Integer
            Get
                ' TreeInit reads this value, so a change applies only to the next build; an
                ' existing tree is not reshaped.
                TreeDepth = pTreeDepth
            End Get
            Set(Value As Integer)
                pTreeDepth = Value
            End Set
        End Property

        Public ReadOnly Property TreeMinElementCount() As Long
            Get
                TreeMinElementCount = pTopNode.MinElementCount
            End Get
        End Property

        Public ReadOnly Property TreeMaxElementCount() As Long
            Get
                TreeMaxElementCount = pTopNode.MaxElementCount
            End Get
        End Property

        Public ReadOnly Property TreeAvgElementCount() As Double
            Get
                ' The division with / gives a Double, so 128 element entries over 64 end nodes
                ' give 2.0.
                TreeAvgElementCount = pTopNode.ElementCount / pTopNode.NodeEndCount
            End Get
        End Property

        Public ReadOnly Property TreeNodeEndCount() As Long
            Get
                TreeNodeEndCount = pTopNode.NodeEndCount
            End Get
        End Property

        Public Property TreeToBuild As Boolean
            Get
                TreeToBuild = pTreeToBuild
            End Get
            Set(Value As Boolean)
                ' Only stores the flag. The tree is built by the next Extents assignment, by
                ' Clear, by an Add that widens the extents, or by an explicit TreeInit.
                pTreeToBuild = Value
            End Set
        End Property
    End Class

End Namespace
