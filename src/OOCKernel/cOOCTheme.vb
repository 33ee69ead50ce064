' Holds one theme of geometry objects of a single kind (node, arc or polygon) plus its annotation
' objects. Both kinds are kept in arrays created over the same extents and queried by area, point
' or external ID. New objects come in through GeomObject_Add and AnnotationObject_Add, which build
' the object, store it and raise draw events through MABaseApp; for polygons with modification
' enabled, the new outline is first compared with and split against overlapping polygons of the
' theme. A status byte of bit flags backs Enabled, Locked and Undefined, and AreaBalance, Extents
' and the annotation lookups are recomputed from the stored objects on every call.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.OOC.OOCKernel.M_Declarations
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
    ''' <summary>
    ''' A theme starts enabled. After Dispose, GeomObjects and AnnotationObjects return Nothing, so
    ''' every member that walks them needs a live theme.
    ''' </summary>
    <System.Serializable()> _
Public Class cOOCTheme
        Implements IDisposable
#Region "Membervariables"
    Private pID As Integer
    Private pName As String = ""
    Private pDescription As String = ""
    Private pGroup As String = ""
    Private pKey As String = ""
    Private pType As OOCThemeTypes = OOCThemeTypes.unknown
    Private pOptions As Object

    'in PolygonThemas enthaltene PolygonAREAS und Fremdschlüssel
    Private pAreaSums As Collection
    'OoCStatus : 1 = undefiniert/nicht bearbeitbar, 4 = verfügbar
    Public Enum eStatus As Byte
        Null = 0
        undefined = 1
        Locked = 2
        Enabled = 4
    End Enum
    ''' <summary>
    ''' Only ever changed by setting or clearing single bits in the Enabled, Locked and Undefined
    ''' setters, so the other flags survive each change.
    ''' </summary>
    Private pStatus As Byte
    Private pAnnotationObjects As TORTERIOArray
    ''' <summary>
    ''' Thrown away and rebuilt on each read of AreaBalance, so it never holds a running total
    ''' between reads.
    ''' </summary>
    Private pAreaBalance As Collection
    ''' <summary>
    ''' Stays -1 when the caller gives no value; here it is only stored and returned through
    ''' SendGeomDrawToThemeID.
    ''' </summary>
    Private pSendGeomDrawToThemeID As Integer = -1
    Private pStandardAttCol As Collection = Nothing
    ''' <summary>
    ''' When False, GeomObject_Add skips the search for equal polygons, the splitting against
    ''' neighbours, parent registration and the drawing of neighbours.
    ''' </summary>
    Private pIsGisControlled As Boolean
    Private pGeomObjects As TORTERIOArray
#End Region


#Region "Kontruktor/Destruktor"
    ''' <summary>
    ''' Under On Error Resume Next a failing assignment is skipped and construction goes on, so a
    ''' theme can come out partly set up without any error being raised. Type is an Integer stored
    ''' into the enum field without a range check, and both arrays get the same extents and
    ''' TreeToBuild before any object is added.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal Name As String, ByVal Description As String, ByVal Group As String, ByVal Type As Integer, ByVal GeomExtents As Double(), ByVal Options As Object, Optional ByVal SendGeomDrawToThemeID As Integer = -1, Optional ByVal StandardAttributeCol As Collection = Nothing, Optional ByVal tIsGisControlled As Boolean = True)
        On Error Resume Next
        pID = ID
        pName = Name
        pDescription = Description
        pGroup = Group
        pKey = ThemeID_to_Key(pID)
        pType = Type
        pOptions = Options
        pAnnotationObjects = New TORTERIOArray
        pAnnotationObjects.TreeToBuild = True
        pAnnotationObjects.Extents = GeomExtents
        pGeomObjects = New TORTERIOArray
        pGeomObjects.TreeToBuild = True
        pGeomObjects.Extents = GeomExtents
        pSendGeomDrawToThemeID = SendGeomDrawToThemeID
        pStatus = eStatus.Enabled
        pStandardAttCol = StandardAttributeCol
        pIsGisControlled = tIsGisControlled
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Disposes both object arrays and drops the references; ID, name, key and status stay
    ''' readable.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        pOptions = Nothing
        pAnnotationObjects.Dispose()
        pAnnotationObjects = Nothing
        pGeomObjects.Dispose()
        pGeomObjects = Nothing
    End Sub
#End Region

#Region "functions&properties&f Imports"
    ''' <summary>
    ''' Gets or replaces the collection given to the constructor as StandardAttributeCol, which may
    ''' be Nothing.
    ''' </summary>
    Public Property StandardValCol() As Collection
        Get
            Return pStandardAttCol
        End Get
        Set(Value As Collection)
            pStandardAttCol = Value
        End Set
    End Property


    Public Shared Function ThemeID_to_Key(ByVal ID As Integer) As String
        ' Example: ID 42 gives "TORTERIOKey_42".
        Return "TORTERIOKey_" & ID
    End Function
    Public Shared Function Key_to_ThemeID(ByVal Key As String) As Integer
        ' Strips the 12-character prefix and converts the rest implicitly, so "TORTERIOKey_42"
        ' gives 42; a key without a numeric tail makes the conversion fail.
        Return Mid(Key, Len("TORTERIOKey_") + 1)
    End Function
    Public ReadOnly Property ID() As Integer
        Get
            Return pID
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return pDescription
        End Get
    End Property
    Public ReadOnly Property Group() As String
        Get
            Return pGroup
        End Get
    End Property
    Public ReadOnly Property Key() As String
        Get
            Return pKey
        End Get
    End Property
    ''' <summary>
    ''' Returned as Integer rather than OOCThemeTypes, so callers compare it with the enum values
    ''' themselves.
    ''' </summary>
    Public ReadOnly Property Type() As Integer
        Get
            Return pType
        End Get
    End Property
    ''' <summary>
    ''' Any value outside the three known kinds falls back to "unknown", the same text the unknown
    ''' kind gets.
    ''' </summary>
    Public ReadOnly Property TypeAsString() As String
        Get
            Select Case Me.Type
                Case OOCThemeTypes.unknown
                    Return "unknown"
                Case OOCThemeTypes.Node
                    Return "Node/Punkt"
                Case OOCThemeTypes.Arc
                    Return "Arc/Linienzug"
                Case OOCThemeTypes.Polygon
                    Return "Polygon/Fläche"
                Case Else
                    Return "unknown"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' GeomObject_Add reads this on each call, so switching it only affects objects added
    ''' afterwards.
    ''' </summary>
    Public Property IsGisControlled() As Boolean
        Get
            Return pIsGisControlled
        End Get
        Set(Value As Boolean)
            pIsGisControlled = Value
        End Set
    End Property
    Public ReadOnly Property Options() As Object
        Get
            Return pOptions
        End Get
    End Property
    Public ReadOnly Property SendGeomDrawToThemeID() As Integer
        Get
            Return pSendGeomDrawToThemeID
        End Get
    End Property
    Public ReadOnly Property GeomObjects() As TORTERIOArray
        Get
            Return pGeomObjects
        End Get
    End Property
    Public ReadOnly Property AnnotationObjects() As TORTERIOArray
        Get
            Return pAnnotationObjects
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the collection on every read by grouping this theme's polygons on the value of
    ''' their object-ID attribute and adding up their AreaNetto. Two polygons whose attribute is 7,
    ''' with net areas 10 and 2.5, give one entry under the key prefix plus 7 with AreaSum 12.5.
    ''' Non-polygon themes get an empty collection.
    ''' </summary>
    Public ReadOnly Property AreaBalance() As Collection
        Get
            On Error Resume Next
            pAreaBalance = Nothing
            pAreaBalance = New Collection
            If (Me.Type = OOCThemeTypes.Polygon) Then
                Dim CollectionKey As String
                Dim ObjectPoly As OOCGeomPoly
                For Each ObjectPoly In Me.GeomObjects
                    ' A missing attribute makes TryCast yield Nothing and .Value raise an error
                    ' that Resume Next steps over, leaving Err set and CollectionKey at its
                    ' previous value.
                    CollectionKey = "TORTERIOKey_" & CStr(TryCast(ObjectPoly.Attributes.Item("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value)
                    ' Polygons whose key could not be read are left out, and the error is cleared
                    ' in the Else branch so that the next polygon starts clean.
                    If Err.Number = 0 And CollectionKey <> "" Then
                        If pAreaBalance.Contains(CollectionKey) Then
                            With TryCast(pAreaBalance(CollectionKey), cAreaBalance)
                                .AreaSum = .AreaSum + ObjectPoly.AreaNetto
                            End With
                        Else
                            Call Err.Clear()
                            Call pAreaBalance.Add(New cAreaBalance, CollectionKey)
                            With TryCast(pAreaBalance(CollectionKey), cAreaBalance)
                                .AreaSum = .AreaSum + ObjectPoly.AreaNetto
                            End With
                            ' The full prefixed key is stored; cAreaBalance.OoCKeyDB strips the
                            ' prefix again for the database.
                            TryCast(pAreaBalance(CollectionKey), cAreaBalance).OoCKey = CollectionKey
                        End If
                    Else
                        Call Err.Clear()
                    End If
                Next
            End If
            ' Assigning to the property name sets the return value, so an error still pending at
            ' this point makes the property return Nothing instead of the collection.
            If Err.Number = 0 Then AreaBalance = pAreaBalance
            On Error GoTo 0
        End Get
    End Property
    Public Property Enabled() As Boolean
        Get
            ' Tests only bit 4, so a status of 6 (Locked and Enabled) reads as enabled.
            If (pStatus And eStatus.Enabled) = eStatus.Enabled Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                pStatus = pStatus Or eStatus.Enabled
            Else
                ' Not on the flag gives a mask with every bit but 4 set, so a status of 6 becomes
                ' 2 and the Locked bit stays.
                pStatus = pStatus And (Not eStatus.Enabled)
            End If
        End Set
    End Property
    Public Property Locked() As Boolean
        Get
            ' Nothing compares as 0 for a Byte, so any set Locked bit reads as True.
            If (pStatus And eStatus.Locked) <> Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                pStatus = pStatus Or eStatus.Locked
            Else
                pStatus = pStatus And (Not eStatus.Locked)
            End If
        End Set
    End Property
    Public Property Undefined() As Boolean
        Get
            If (pStatus And eStatus.undefined) <> Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                pStatus = pStatus Or eStatus.undefined
            Else
                pStatus = pStatus And (Not eStatus.undefined)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks up the polygon with the given external ID and returns the annotations whose first
    ''' vertex lies in it but in none of its child polygons. The result is Nothing, not an empty
    ''' array, when the polygon is not found or no annotation qualifies.
    ''' </summary>
    Public Function GetAnnotationsinPoly(ByVal ExternalID As Long) As TORTERIOArray
        On Error Resume Next
        Dim RetArray As TORTERIOArray = Nothing
        If Me.AnnotationObjects IsNot Nothing Then
            Dim Poly As OOCGeomPoly
            ' If the object found is not a polygon, the conversion fails, Resume Next skips the
            ' assignment and Poly stays Nothing, so nothing is returned.
            Poly = Me.GeomObjects.Geom_GetByExternalID(ExternalID)
            If Poly IsNot Nothing Then
                Dim Annotation As OOCGeomAnnotation
                For Each Annotation In Me.AnnotationObjects
                    ' Only a PointInArea result of exactly 1 admits the annotation for the outer
                    ' outline, while for the children any non-zero result excludes it; lying in
                    ' one child is enough to drop it.
                    If PointInArea(CType(Annotation.Vertizes.Item(0), OOCGeomBaseXYZR), Poly.Vertizes, Poly.Extents) = 1 Then
                        Dim InChild As Boolean = False
                        If Poly.ChildObjects IsNot Nothing Then
                            If Poly.ChildObjects.Count > 0 Then
                                Dim ChildPoly As OOCGeomPoly
                                For Each ChildPoly In Poly.ChildObjects
                                    If PointInArea(CType(Annotation.Vertizes.Item(0), OOCGeomBaseXYZR), ChildPoly.Vertizes) <> Nothing Then
                                        InChild = True
                                    End If
                                Next
                            End If
                        End If
                        If Not InChild Then
                            ' The result array is created only when the first match appears.
                            If RetArray Is Nothing Then RetArray = New TORTERIOArray
                            RetArray.Add(Annotation)
                        End If
                    End If
                Next
            End If
        End If
        Return RetArray
    End Function
    ''' <summary>
    ''' Works like GetAnnotationsinPoly for arcs: it returns the annotations whose first vertex
    ''' PointOnLines places on the arc with the given external ID, or Nothing when there are none.
    ''' If the object found is not an arc, the failed conversion leaves PolyLine as Nothing.
    ''' </summary>
    Public Function GetAnnotationsOnLine(ByVal ExternalID As Long) As TORTERIOArray
        On Error Resume Next
        Dim PolyLine As OOCGeomArc
        Dim RetArray As TORTERIOArray = Nothing
        If Me.AnnotationObjects IsNot Nothing Then
            PolyLine = Me.GeomObjects.Geom_GetByExternalID(ExternalID)
            If PolyLine IsNot Nothing Then
                Dim Annotation As OOCGeomAnnotation
                For Each Annotation In Me.AnnotationObjects
                    If PointOnLines(PolyLine.Vertizes, Annotation.Vertizes(0)) Then
                        If RetArray Is Nothing Then RetArray = New TORTERIOArray
                        RetArray.Add(Annotation)
                    End If
                Next
            End If
        End If
        Return RetArray
    End Function


#End Region

    ''' <summary>
    ''' Builds an object of this theme's kind from the vertices, stores it in GeomObjects and raises
    ''' draw events. It returns 0 on success, -1 for an unknown theme type or when a polygon equal
    ''' to an existing one only updates that one, and otherwise the pending runtime error number. A
    ''' node needs at least one vertex and an arc two; with fewer, nothing is added and 0 is
    ''' returned.
    ''' </summary>
    Friend Function GeomObject_Add(ByRef MsgID As OOCKernelMessage, ByRef ExternalID As Long, ByRef Vertizes As TORTERIOArray, Optional ByRef Attributes As Collection = Nothing, Optional ByVal MaxBuldgeErr As Double = 0, Optional ByVal EnableModification As Boolean = False, Optional ByRef GeomArea As Double = 0, Optional ByVal DrawNeigbours As Boolean = True, Optional ByVal SetAnnotation As Boolean = False, Optional ByVal Offset As OOCGeomBaseXYZR = Nothing) As Integer
        Dim ErrNo As Integer = 0

        Dim Zeit As Double
        If pType <> OOCThemeTypes.Node Then
            Zeit = DateAndTime.Timer
            ' For arcs and polygons with modification enabled, the list returned by
            ' KilldoublePoints replaces the caller's Vertizes, because the argument is ByRef.
            If Vertizes IsNot Nothing AndAlso EnableModification Then Vertizes = KilldoublePoints(Vertizes, False)
        End If

        ' From here on, a failing statement is skipped rather than thrown. The store and draw
        ' steps run only while no error is pending, and the last error is turned into the return
        ' value at the end.
        On Error Resume Next
        Select Case pType
            Case OOCThemeTypes.unknown
                ErrNo = -1

            Case OOCThemeTypes.Node
                If Vertizes.Count > 0 Then
                    Dim NewNode As New OOCGeomNode(Me, ExternalID, Vertizes, Attributes)
                    If Offset IsNot Nothing Then
                        NewNode.OffsetX = Offset.X
                        NewNode.OffsetY = Offset.Y
                        NewNode.OffsetZ = Offset.Z
                    End If

                    'GEÄNDERT 01.03.17 - Unterscheidung changed / neu
                    If EnableModification Then NewNode.IsNew = True : NewNode.ExternalID = -MABaseApp.GetNewObjID
                    ' A node whose construction raised an error is neither stored nor drawn.
                    If Err.Number = Nothing Then TORTERIOArray.GeomObject_Add(MsgID, pGeomObjects, NewNode)
                    If Err.Number = Nothing Then MABaseApp.EventStarter_GeomDraw(MsgID, NewNode, 1, False)
                End If

            Case OOCThemeTypes.Arc
                If Vertizes.Count > 1 Then
                    Dim NewArc As New OOCGeomArc(Me, ExternalID, Vertizes, Attributes)
                    If EnableModification Then NewArc.IsNew = True : NewArc.ExternalID = -MABaseApp.GetNewObjID
                    If Err.Number = Nothing Then TORTERIOArray.GeomObject_Add(MsgID, pGeomObjects, NewArc)
                    If Err.Number = Nothing Then MABaseApp.EventStarter_GeomDraw(MsgID, NewArc, 1, True)
                End If

            Case OOCThemeTypes.Polygon

                ' With modification enabled, the outline is merged into the existing polygon cover
                ' instead of being added as it stands.
                If EnableModification Then
                    'Zuerst einen Schnelltest, ob die Bounderies nicht bereits existieren.
                    Dim GeomExtents As Double() = GetAreaExtents(Vertizes)
                    Dim LowerLeft As New OOCGeomBaseXYZR(GeomExtents(0), GeomExtents(1), 0)
                    Dim UpperRight As New OOCGeomBaseXYZR(GeomExtents(2), GeomExtents(3), 0)
                    Dim ExistsPoly As OOCGeomPoly

                    Dim NeigbourPolys As TORTERIOArray
                    Dim Dist As Double
                    If pIsGisControlled = True Then
                        ' Polygons whose box meets the new one are narrowed by FilterCutPolys,
                        ' which takes the new outline as well.
                        NeigbourPolys = Me.GeomObjects.TreeGetElementsByArea(LowerLeft, UpperRight)
                        If NeigbourPolys IsNot Nothing AndAlso NeigbourPolys.Count > 0 Then NeigbourPolys = FilterCutPolys(Vertizes, NeigbourPolys)
                        Dist = MABaseApp.GeomTolerance
                        ' The shared tolerance is widened by half for this equality check only and
                        ' put back right after, so a tolerance of 0.01 is compared at 0.015. Under
                        ' Resume Next, the restore still runs if findEqualPoly fails.
                        MABaseApp.GeomTolerance *= 1.5
                        ExistsPoly = findEqualPoly(Vertizes, NeigbourPolys, 0)
                        MABaseApp.GeomTolerance = Dist
                    Else
                        ExistsPoly = Nothing
                        NeigbourPolys = Nothing
                    End If
                    ' An equal polygon already present only gets the new attributes, is marked
                    ' changed and is redrawn. Nothing is added, and the function returns -1 before
                    ' the error handling at the end.
                    If ExistsPoly IsNot Nothing Then
                        ExistsPoly.Attributes = Attributes
                        ExistsPoly.IsChanged = True
                        Call MABaseApp.EventStarter_GeomDraw(MsgID, ExistsPoly, 1, True)
                        Return -1
                    End If
                    If NeigbourPolys IsNot Nothing AndAlso NeigbourPolys.Count > 0 Then NeigbourPolys = AddDrawAlignmentPoints(Vertizes, NeigbourPolys, "")

                    Dim NewPolys As TORTERIOArray = Nothing
                    If NeigbourPolys IsNot Nothing AndAlso NeigbourPolys.Count > 0 Then
                        Dim LocNewPolys As New TORTERIOArray
                        Dim LocPoly As OOCGeomPoly
                        ' Neighbours left without vertices are removed from the theme. The rest
                        ' have SetNeighboursInActive called and are passed with the new outline to
                        ' AreaSplit, which returns the pieces to store.
                        For Each LocPoly In NeigbourPolys
                            If LocPoly.Vertizes IsNot Nothing Then
                                LocPoly.SetNeighboursInActive()
                                LocNewPolys.Add(LocPoly)
                            Else
                                pGeomObjects.GeomObject_Remove(MsgID, pGeomObjects, LocPoly)
                                pGeomObjects.Remove(LocPoly)
                            End If
                        Next
                        NeigbourPolys = LocNewPolys
                        NewPolys = AreaSplit(Vertizes, NeigbourPolys, Me, Attributes, MsgID, True, True, 0)

                    Else
                        NewPolys = New TORTERIOArray
                        ' With no neighbours, the outline is wrapped as the only piece, so it goes
                        ' through the single-piece path below, which builds the stored polygon
                        ' with a fresh negative ID.
                        NewPolys.Add(New OOCGeomPoly(Me, ExternalID, Vertizes, Attributes, GeomArea))
                    End If

                    Dim NewGeomPolys As New TORTERIOArray

                    If NewPolys.Count = 1 Then
                        ' The piece is cleaned with KilldoublePoints and RemoveSpikesFromPoly
                        ' before its vertex count is checked.
                        NewPolys.Item(0).vertizes = KilldoublePoints(NewPolys.Item(0).vertizes, False)
                        NewPolys.Item(0).vertizes = RemoveSpikesFromPoly(NewPolys.Item(0).vertizes, True)

                        ' A piece with fewer than three vertices after cleaning is dropped,
                        ' leaving NewGeomPolys empty.
                        If CType(NewPolys(0), OOCGeomPoly).Vertizes.Count > 2 Then

                            Dim NewPoly As OOCGeomPoly = CType(NewPolys(0), OOCGeomPoly)

                            If Me.IsGisControlled Then
                                ' The duplicate check is repeated at the normal tolerance, this
                                ' time against polygons within the cleaned piece's own extents.
                                ExistsPoly = findEqualPoly(NewPoly.Vertizes, Me.GeomObjects.TreeGetElementsByArea(NewPoly.Extents.Item(0), NewPoly.Extents.Item(1)), 0)
                            Else
                                ExistsPoly = Nothing
                            End If
                            ' An equal existing polygon takes over the piece's attributes and is
                            ' redrawn, but it is not put into NewGeomPolys.
                            If ExistsPoly IsNot Nothing Then
                                ExistsPoly.Attributes = NewPoly.Attributes
                                Call MABaseApp.EventStarter_GeomDraw(MsgID, ExistsPoly, 1, True)
                            Else
                                ' The stored polygon takes the piece's vertices but the caller's
                                ' Attributes and GeomArea, and it gets a new negative ID, so a
                                ' negative ID marks it as new.
                                Dim LocPoly As New OOCGeomPoly(Me, -MABaseApp.GetNewObjID, NewPolys.Item(0).vertizes, Attributes, GeomArea)
                                NewPoly = LocPoly
                                NewPoly.IsNew = True
                                If Err.Number = Nothing Then TORTERIOArray.GeomObject_Add(MsgID, pGeomObjects, NewPoly)
                                NewGeomPolys = New TORTERIOArray
                                NewGeomPolys.Add(NewPoly)
                                If Me.IsGisControlled Then
                                    ' Under GIS control, the new polygon is registered as a child
                                    ' of its smallest enclosing polygon, and that parent is drawn
                                    ' with it.
                                    If NewPoly.SmallestParent IsNot Nothing Then NewPoly.SmallestParent.RegisterAsChild(NewPoly)
                                    NewGeomPolys.Add(NewPoly.SmallestParent)
                                End If
                                Call MABaseApp.EventStarter_GeomDraw(MsgID, NewGeomPolys, 1, True)
                                If SetAnnotation = True Then
                                    ' The annotation point comes from GetPolyAnnpoint, which is
                                    ' given the child objects too; the annotation is created as
                                    ' new under the polygon's external ID.
                                    Dim ClickPoint As OOCGeomBaseXYZR = GetPolyAnnpoint(NewPoly.Vertizes, NewPoly.ChildObjects)
                                    If ClickPoint IsNot Nothing Then
                                        Dim AnnoVerticeList As New TORTERIOArray
                                        AnnoVerticeList.AddP(ClickPoint)
                                        NewPoly.Theme.AnnotationObject_Add(MsgID, NewPoly.ExternalID, AnnoVerticeList, True)

                                    End If

                                End If
                            End If
                        End If
                    ElseIf NewPolys.Count > 1 Then


                        Dim GeomPoly As OOCGeomPoly
                        ' For several pieces, each one with at least three vertices is either
                        ' matched to an equal existing polygon, which takes the piece's
                        ' attributes, or stored as a new polygon. A new one gets a fresh negative
                        ' ID and keeps the piece's own theme, attributes and area.
                        For Each GeomPoly In NewPolys
                            If GeomPoly.Vertizes.Count > 2 Then
                                'Zuerst prüfen, ob der exakte Poly nicht bereit im System exisitert
                                If Me.IsGisControlled Then
                                    ExistsPoly = findEqualPoly(GeomPoly.Vertizes, Me.GeomObjects.TreeGetElementsByArea(GeomPoly.Extents.Item(0), GeomPoly.Extents.Item(1)), 0)
                                Else
                                    ExistsPoly = Nothing
                                End If
                                If ExistsPoly IsNot Nothing Then
                                    ExistsPoly.Attributes = GeomPoly.Attributes
                                    NewGeomPolys.Add(ExistsPoly)
                                Else
                                    GeomPoly.Vertizes = RemoveSpikesFromPoly(GeomPoly.Vertizes, True)

                                    Dim NewPoly As New OOCGeomPoly(GeomPoly.Theme, -MABaseApp.GetNewObjID, GeomPoly.Vertizes, GeomPoly.Attributes, GeomPoly.Area)
                                    NewPoly.IsNew = True
                                    If Err.Number = Nothing Then TORTERIOArray.GeomObject_Add(MsgID, pGeomObjects, NewPoly)
                                    If Err.Number = Nothing Then NewGeomPolys.Add(NewPoly)
                                    ' Here the smallest parent is only added to the draw list.
                                    If Me.IsGisControlled Then NewGeomPolys.Add(NewPoly.SmallestParent)

                                    If SetAnnotation = True Then
                                        Dim ClickPoint As OOCGeomBaseXYZR = GetPolyAnnpoint(NewPoly.Vertizes, NewPoly.ChildObjects)
                                        If ClickPoint IsNot Nothing Then
                                            Dim AnnoVerticeList As New TORTERIOArray
                                            AnnoVerticeList.AddP(ClickPoint)
                                            NewPoly.Theme.AnnotationObject_Add(MsgID, NewPoly.ExternalID, AnnoVerticeList, True)
                                        End If

                                    End If

                                End If
                            End If
                        Next

                    End If


                    ' Each resulting polygon and the neighbours GetNeighbours returns for it are
                    ' drawn in one event. Without DrawNeigbours, only the resulting polygons are
                    ' drawn.
                    If DrawNeigbours = True Then
                        Dim ResultList As New TORTERIOArray
                        Dim AreaPoly As OOCGeomPoly
                        For Each AreaPoly In NewGeomPolys
                            ResultList.Add(AreaPoly)
                            If Me.IsGisControlled Then
                                Dim NeighbourList As TORTERIOArray = GetNeighbours(AreaPoly, Me.GeomObjects, AreaPoly.Attributes, 1, True)

                                If NeighbourList IsNot Nothing Then
                                    Dim NeighbourPoly As OOCGeomPoly
                                    For Each NeighbourPoly In NeighbourList
                                        ResultList.Add(NeighbourPoly)
                                    Next
                                End If
                            End If
                        Next
                        Call MABaseApp.EventStarter_GeomDraw(MsgID, ResultList, 1, True)
                    Else
                        Call MABaseApp.EventStarter_GeomDraw(MsgID, NewGeomPolys, 1, True)
                    End If

                Else
                    ' Without modification, the polygon is stored as given, and a negative
                    ' external ID alone decides whether it is flagged new.
                    Dim NewPoly As New OOCGeomPoly(Me, ExternalID, Vertizes, Attributes, GeomArea)
                    If ExternalID < 0 Then
                        NewPoly.IsNew = True
                    End If
                    If Err.Number = Nothing Then TORTERIOArray.GeomObject_Add(MsgID, pGeomObjects, NewPoly)
                    'Wenn die Flächenschnitte nicht Modifiziert werden dürfen, bestehender Code vorher
                    If Err.Number = Nothing Then MABaseApp.EventStarter_GeomDraw(MsgID, NewPoly, 1, False)
                    ' Runs after the polygon has been stored and drawn, and even when an error is
                    ' pending.
                    NewPoly.SetParentChildsInActive()
                End If

        End Select
        ' An error from any branch, including ones Resume Next stepped over, becomes the return
        ' value and is reported through MessageAdd2.
        If Err.Number <> Nothing Then
            ErrNo = Err.Number
            Call TORTERIOMessaging.MessageAdd2("An Error occured in function 'GeomObject_Add'", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        GeomObject_Add = ErrNo
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Creates an annotation from exactly one vertex and stores it; any other vertex count, or an
    ''' error while constructing it, gives Nothing. For arc themes, it also records on which vertex
    ''' of the first arc found at that point the annotation lies, and its 2D distance from that
    ''' vertex.
    ''' </summary>
    Friend Function AnnotationObject_Add(ByRef MsgID As OOCKernelMessage, ByRef ExternalID As Long, ByRef Vertizes As TORTERIOArray, Optional ByVal SetAsNew As Boolean = False) As OOCGeomAnnotation
        Dim RetObject As OOCGeomAnnotation = Nothing
        On Error Resume Next
        If Vertizes IsNot Nothing AndAlso Vertizes.Count = 1 Then
            Dim NewAnnotation As New OOCGeomAnnotation(Me, ExternalID, Vertizes)
            If SetAsNew = True Then NewAnnotation.IsNew = True
            If Err.Number = Nothing Then
                TORTERIOArray.AnnotationObject_Add(MsgID, pAnnotationObjects, NewAnnotation)
                If Me.Type = OOCThemeTypes.Arc Then
                    Dim GeomArray As TORTERIOArray = Me.GeomObjects.GetElementsByPoint(Me, Vertizes(0))
                    If GeomArray IsNot Nothing AndAlso GeomArray.Count > 0 Then
                        Dim Geome As OOCGeomArc = GeomArray(0)
                        If Err.Number = Nothing And Geome IsNot Nothing Then
                            ' The vertex index from VertexPosOnLines is then used to fetch the
                            ' vertex the distance is measured from.
                            NewAnnotation.OnVertex = VertexPosOnLines(Geome.Vertizes, Vertizes(0))
                            NewAnnotation.VertexDist = GetDist2d(Geome.Vertizes(NewAnnotation.OnVertex), Vertizes(0))
                        End If
                    End If
                End If
                RetObject = NewAnnotation
            End If
        End If
        Return RetObject
        On Error GoTo 0
    End Function


#Region "Extents"

    ''' <summary>
    ''' Recomputed by scanning every geometry object on each read, so its cost grows with the number
    ''' of objects.
    ''' </summary>
    Public ReadOnly Property Extents() As TORTERIOArray
        Get
            Return CalcExtents()
        End Get
    End Property

    ''' <summary>
    ''' Starts from an inverted box of very large values, so the first object's corners replace both
    ''' bounds. Item 0 of each object's extents serves as its lower-left corner and item 1 as its
    ''' upper-right. Boxes (0,0)-(5,5) and (3,-2)-(8,4) give (0,-2)-(8,5), and with no objects the
    ''' inverted box comes back unchanged.
    ''' </summary>
    Private Function CalcExtents() As TORTERIOArray
        Dim LowerLeft As New OOCGeomBaseXYZR(99999999999999, 99999999999999, 0)
        Dim UpperRight As New OOCGeomBaseXYZR(-99999999999999, -99999999999999, 0)
        Dim TempGeom As OOCGeomBase
        Dim i As Integer
        For i = 0 To Me.GeomObjects.Count - 1
            TempGeom = Me.GeomObjects.Item(i)
            If CType(TempGeom.Extents.Item(0), OOCGeomBaseXYZR).X < LowerLeft.X Then LowerLeft.X = (CType(TempGeom.Extents.Item(0), OOCGeomBaseXYZR).X)
            If CType(TempGeom.Extents.Item(0), OOCGeomBaseXYZR).Y < LowerLeft.Y Then LowerLeft.Y = (CType(TempGeom.Extents.Item(0), OOCGeomBaseXYZR).Y)
            If CType(TempGeom.Extents.Item(1), OOCGeomBaseXYZR).X > UpperRight.X Then UpperRight.X = (CType(TempGeom.Extents.Item(1), OOCGeomBaseXYZR).X)
            If CType(TempGeom.Extents.Item(1), OOCGeomBaseXYZR).Y > UpperRight.Y Then UpperRight.Y = (CType(TempGeom.Extents.Item(1), OOCGeomBaseXYZR).Y)
        Next
        Dim resArray As New TORTERIOArray
        resArray.Add(LowerLeft)
        resArray.Add(UpperRight)
        Return resArray
    End Function

#End Region



    End Class
End Namespace
