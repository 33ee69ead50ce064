' Models map geometry. OOCGeomBase holds the theme, the vertex list, the attributes, an external
' ID with a matching string Key, and cached bounding extents. Annotation, arc and node subclasses
' add what each kind needs. Assigning vertices is the central step: for polygon themes it closes
' the ring and computes the area, and for every theme it refreshes the extents. An annotation
' finds its parent geometry through its first vertex and caches that parent's external ID until
' the vertices change. OOCGeomBaseXYZR is the vertex type, a coordinate triple with rotation and
' bulge values.
Option Explicit On
Namespace OOCKernel.OOCGeom
Public Class OOCGeomAnnotation
    Inherits OOCGeomBase
    Private pDist As Double
    Private pVertex As Integer
    Private pOffsetX As Double
    Private pOffsetY As Double
    Private pOffsetZ As Double
    ''' <summary>
    ''' Holds 0 when no parent was found or after resetParentObj.
    ''' </summary>
    Private pParentobjectExtID As Long
    ''' <summary>
    ''' Stays False until the first parent search, and the Vertizes setter resets it, so the next
    ''' ParentObject read searches again.
    ''' </summary>
    Private ParentActive As Boolean
    Private pDisplayScaleFilter As String
    Private pScaleFactor As Double
    ''' <summary>
    ''' Passes Nothing for attributes, so annotations start without an attribute collection.
    ''' </summary>
    Public Sub New(ByRef Theme As cOOCTheme, ByRef ExternalID As Long, ByRef Vertizes As TORTERIOArray)
        MyBase.New(Theme, ExternalID, Vertizes, Nothing)
    End Sub
    Friend Overloads Sub Dispose()
        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' Clearing the ID is enough to force a new search, because ParentObject searches again
    ''' whenever the stored ID is not found in the theme.
    ''' </summary>
    Public Sub resetParentObj()
        pParentobjectExtID = 0
    End Sub
    ''' <summary>
    ''' Searches for the parent again after the vertices were replaced, IsChanged is set or the
    ''' stored ID is no longer in the theme (e.g. its ID changed). Otherwise the stored ID is
    ''' reused. Errors in the lookup are passed over.
    ''' </summary>
    Public ReadOnly Property ParentObject() As OOCGeomBase
        Get
            ' If the Return on the line below throws, Resume Next moves on to the final Return,
            ' and the property yields Nothing.
            On Error Resume Next
            Dim retval As OOCGeomBase = Nothing
            ' OrElse short-circuits, so the lookup by ID runs only when a parent is already cached
            ' and IsChanged is False.
            If Not ParentActive OrElse IsChanged OrElse TORTERIOArray.Geom_GetByExternalID(Theme.GeomObjects, pParentobjectExtID) Is Nothing Then
                UpdateParent()
                ' IsChanged is not cleared here, so while it stays set, every read repeats the
                ' search.
                ParentActive = True
            End If
            Return CType(TORTERIOArray.Geom_GetByExternalID(Theme.GeomObjects, pParentobjectExtID), OOCGeomBase)
            On Error GoTo 0
            Return retval
        End Get
    End Property
    Public Sub UpdateParent()
        Dim RetVal As OOCGeomBase = Nothing
        ' Asks the theme for elements at the first vertex and takes the first hit as the parent.
        Dim GeomItems As TORTERIOArray = Theme.GeomObjects.GetElementsByPoint(Theme, CType(MyBase.Vertizes(0), OOCGeomBaseXYZR))
        If GeomItems IsNot Nothing AndAlso GeomItems.Count > 0 Then
            RetVal = CType(GeomItems(0), OOCGeomBase)
            pParentobjectExtID = RetVal.ExternalID
        Else
            pParentobjectExtID = 0
        End If
    End Sub
    Public Property OnVertex() As Integer
        Get
            Return pVertex
        End Get
        Set(ByVal value As Integer)
            pVertex = value
        End Set
    End Property
    Public Property VertexDist() As Double
        Get
            Return pDist
        End Get
        Set(ByVal value As Double)
            pDist = value
        End Set
    End Property
    Public Property OffsetX() As Double
        Get
            Return pOffsetX
        End Get
        Set(ByVal value As Double)
            pOffsetX = value
        End Set
    End Property
    Public Property OffsetY() As Double
        Get
            Return pOffsetY
        End Get
        Set(ByVal value As Double)
            pOffsetY = value
        End Set
    End Property
    Public Property OffsetZ() As Double
        Get
            Return pOffsetZ
        End Get
        Set(ByVal value As Double)
            pOffsetZ = value
        End Set
    End Property
    ''' <summary>
    ''' Overriding lets the base constructor's vertex assignment also reach this setter.
    ''' </summary>
    Public Overrides Property Vertizes() As TORTERIOArray
        Get
            Return MyBase.Vertizes
        End Get
        Set(ByVal value As TORTERIOArray)
            MyBase.Vertizes = value
            ParentActive = False
        End Set
    End Property
    Public Property DisplayScaleFilter() As String
        Get
            Return pDisplayScaleFilter
        End Get
        Set(ByVal value As String)
            pDisplayScaleFilter = value
        End Set
    End Property
    Public Property ScaleFactor() As Double
        Get
            Return pScaleFactor
        End Get
        Set(ByVal value As Double)
            pScaleFactor = value
        End Set
    End Property
End Class
Public Class OOCGeomArc
    Inherits OOCGeomBase
    Public Sub New(ByRef Theme As cOOCTheme, ByRef ExternalID As Long, ByRef Vertizes As TORTERIOArray, ByRef Attributes As Collection)
        MyBase.New(Theme, ExternalID, Vertizes, Attributes)
    End Sub
    Friend Overloads Sub Dispose()
        MyBase.Dispose()
    End Sub
    Public Function PointOnArc(ByRef Point As OOCGeomBaseXYZR) As Boolean
        ' Tests the point against the arc's vertex chain as a polyline, not against a true
        ' circular arc.
        Return PointOnLines(Vertizes, Point)
    End Function
End Class
<Serializable()> _
Public Class OOCGeomBase
    Implements IDisposable
    ''' <summary>
    ''' Shared by every geometry instance of every subclass. Each constructor increments it, so pID
    ''' numbers objects in creation order, starting at 1.
    ''' </summary>
    Private Shared pIDCounter As Long
    Private pID As Long
    ''' <summary>
    ''' Public, so a direct write skips the Key update done by the ExternalID setter.
    ''' </summary>
    Public pExternalID As Long
    Private pArea As Double
    Private pAreaNetto As Double
    ''' <summary>
    ''' After UpdateExtents this holds two points, the minimum corner and then the maximum corner.
    ''' </summary>
    Private pExtents As New TORTERIOArray
    Private pTheme As cOOCTheme
    Private pAttributes As Collection
    Private pVertizes As TORTERIOArray
    Private pParentObjects As TORTERIOArray
    Private pChildObjects As TORTERIOArray
    Private pAnnotationObjects As TORTERIOArray
    Public IsNew As Boolean
    Public IsChanged As Boolean
    Public TempStr As String
    Public TempDbl As Double
    Private pErrState As Byte
    Private pExtentsActive As Boolean = False
    Public Key As String
    ''' <summary>
    ''' Example: 42 gives "TORTERIOKey_42", the same format that Key uses.
    ''' </summary>
    Friend Shared Function ExternalID_to_Key(ByVal ExternalID As Long) As String
        Return "TORTERIOKey_" & ExternalID.ToString
    End Function
    ''' <summary>
    ''' Reads everything after the prefix as a number. Example: "TORTERIOKey_42" gives 42. A key
    ''' whose remainder is not numeric fails the conversion.
    ''' </summary>
    Friend Shared Function Key_to_ExternalID(ByVal Key As String) As Long
        Return CType(Mid(Key, Len("TORTERIOKey_") + 1), Long)
    End Function
    Public Sub New(ByRef Theme As cOOCTheme, ByRef tExternalID As Long, ByRef Vertizes As TORTERIOArray, ByRef Attributes As Collection, Optional ByRef GeomArea As Double = 0.0)
        ' A failing step is skipped and construction goes on with the remaining fields.
        On Error Resume Next
        pParentObjects = New TORTERIOArray
        pChildObjects = New TORTERIOArray
        pAnnotationObjects = New TORTERIOArray
        pIDCounter += 1
        pID = pIDCounter
        ' The theme must be set before Vertizes, because the setter checks the theme type to close
        ' polygons and compute their area.
        pTheme = Theme
        Key = "TORTERIOKey_" & tExternalID.ToString
        ExternalID = tExternalID
        Me.Vertizes = Vertizes
        pAttributes = Attributes
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Clears the stored vertex array itself. The array is shared with whoever assigned it, so the
    ''' caller's list is emptied as well. Resume Next lets a repeated call pass over fields that are
    ''' already Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        On Error Resume Next
        pParentObjects.Dispose()
        pParentObjects = Nothing
        pChildObjects.Dispose()
        pChildObjects = Nothing
        pAttributes = Nothing
        pVertizes.Clear()
        pVertizes = Nothing
        On Error GoTo 0
    End Sub
    Public Function Buffer(ByRef MsgID As Long, ByRef Dist As Double) As Int32
        Select Case pTheme.Type
            Case OOCThemeTypes.Node
            Case OOCThemeTypes.Arc
            Case OOCThemeTypes.Polygon
        End Select
    End Function
    ''' <summary>
    ''' Closes an open ring in place. If the first and last vertices are more than the tolerance
    ''' apart in 2D, a copy of the first vertex's X, Y and Z is appended. Example: (0,0), (1,0),
    ''' (1,1) gains (0,0). Lists with fewer than two vertices are left alone.
    ''' </summary>
    Private Function PolygonVertizesCorrection() As Int32
        If pVertizes IsNot Nothing AndAlso _
            pVertizes.Count > 1 AndAlso _
            GetDist2d(CType(pVertizes.Item(0), OOCGeomBaseXYZR), _
            CType(pVertizes.Item(pVertizes.Count - 1), OOCGeomBaseXYZR)) > MABaseApp.GeomTolerance Then
            pVertizes.Add(New OOCGeomBaseXYZR(TryCast(pVertizes.Item(0), OOCGeomBaseXYZR).X, _
            TryCast(pVertizes.Item(0), OOCGeomBaseXYZR).Y, _
            TryCast(pVertizes.Item(0), OOCGeomBaseXYZR).Z))
        End If
    End Function
    ''' <summary>
    ''' Reverses the list in place. IsChanged makes an annotation's ParentObject search again.
    ''' </summary>
    Public Sub ReverseVertizes()
        pVertizes.Reverse()
        IsChanged = True
    End Sub
    Public Property ExternalID() As Long
        Get
            Return pExternalID
        End Get
        Set(ByVal value As Long)
            pExternalID = value
            ' Keeps Key in step with the ID, for example 7 gives "TORTERIOKey_7".
            Key = "TORTERIOKey_" & value.ToString
        End Set
    End Property
    Public Overridable Property Vertizes() As TORTERIOArray
        Get
            Return pVertizes
        End Get
        Set(ByVal value As TORTERIOArray)
            ' Stores the caller's array, not a copy, so the ring closing below also changes the
            ' caller's list.
            pVertizes = value
            If pTheme IsNot Nothing AndAlso _
                pTheme.Type = OOCThemeTypes.Polygon Then
                PolygonVertizesCorrection()
                If Vertizes IsNot Nothing Then
                    Area = CalcArea(Vertizes)
                End If
            End If
            UpdateExtents()
        End Set
    End Property
    Public Property Attributes() As Collection
        Get
            Return pAttributes
        End Get
        Set(ByVal value As Collection)
            pAttributes = value
        End Set
    End Property
    Public ReadOnly Property Theme() As cOOCTheme
        Get
            Return pTheme
        End Get
    End Property
    ''' <summary>
    ''' Sums the 2D distances between consecutive vertices. For a closed polygon the repeated
    ''' closing vertex makes this the perimeter. A segment whose cast fails is skipped under Resume
    ''' Next, and the rest are still added.
    ''' </summary>
    Public ReadOnly Property Length2D() As Double
        Get
            On Error Resume Next
            Dim RetVal As Double = 0
            If pVertizes IsNot Nothing Then
                If pVertizes.Count > 1 Then
                    For n As Int32 = 0 To pVertizes.Count - 2
                        RetVal += GetDist2d(CType(pVertizes.Item(n), OOCGeomBaseXYZR), CType(pVertizes.Item(n + 1), OOCGeomBaseXYZR))
                    Next
                End If
            End If
            Return RetVal
            On Error GoTo 0
        End Get
    End Property
    ''' <summary>
    ''' Same sum as Length2D, but each step uses GetDist2d_sincos.
    ''' </summary>
    Public ReadOnly Property Length2DSin() As Double
        Get
            On Error Resume Next
            Dim RetVal As Double = 0
            If pVertizes IsNot Nothing Then
                If pVertizes.Count > 1 Then
                    For n As Int32 = 0 To pVertizes.Count - 2
                        RetVal += GetDist2d_sincos(CType(pVertizes.Item(n), OOCGeomBaseXYZR), CType(pVertizes.Item(n + 1), OOCGeomBaseXYZR))
                    Next
                End If
            End If
            Return RetVal
            On Error GoTo 0
        End Get
    End Property
    Public Overridable Property ParentObjects() As TORTERIOArray
        Get
            Return pParentObjects
        End Get
        Set(ByVal value As TORTERIOArray)
            pParentObjects = value
        End Set
    End Property
    Public Overridable Property ChildObjects() As TORTERIOArray
        Get
            Return pChildObjects
        End Get
        Set(ByVal value As TORTERIOArray)
            pChildObjects = value
        End Set
    End Property
    Public Property LabelObjects() As TORTERIOArray
        Get
            ' Polygon and arc themes query the application by theme ID and external ID. Every
            ' other theme gets Nothing.
            If pTheme.Type = OOCThemeTypes.Polygon Then
                Return MABaseApp.GetAnnotations(Nothing, Theme.ID, ExternalID)
            ElseIf pTheme.Type = OOCThemeTypes.Arc Then
                Return MABaseApp.GetAnnotations(Nothing, Theme.ID, ExternalID)
            End If
            Return Nothing
        End Get
        Set(ByVal value As TORTERIOArray)
            pAnnotationObjects = value
        End Set
    End Property
    Public Property Area() As Double
        Get
            ' Recomputed from the vertices on each read for polygon themes. Any other theme, or no
            ' theme, yields the Double default of 0.
            If pTheme IsNot Nothing Then
                If pTheme.Type = OOCThemeTypes.Polygon Then
                    Return CalcArea(Vertizes)
                End If
            End If
        End Get
        Set(ByVal value As Double)
            pArea = value
        End Set
    End Property
    ''' <summary>
    ''' Net area is the own area minus each child's area, for example 100 - 20 - 5 = 75. Child
    ''' objects must be OOCGeomPoly. Other theme types return the last stored value, which is 0 if
    ''' it was never computed.
    ''' </summary>
    Public ReadOnly Property AreaNetto() As Double
        Get
            If pTheme.Type = OOCThemeTypes.Polygon Then
                pAreaNetto = Area
                For Each Child As OOCGeomPoly In ChildObjects
                    pAreaNetto -= Child.Area
                Next
            End If
            Return pAreaNetto
        End Get
    End Property
    Public ReadOnly Property Extents() As TORTERIOArray
        Get
            ' Computed lazily: an empty cache is rebuilt on every read.
            If Not pExtentsActive OrElse pExtents.Count = 0 Then UpdateExtents()
            Return pExtents
        End Get
    End Property
    Public Property ErrState() As Byte
        Get
            Return pErrState
        End Get
        Set(ByVal value As Byte)
            pErrState = value
        End Set
    End Property
    Public Sub UpdateExtents()
        ' The ±999999999999 starting values are overwritten by the first vertex. Z stays 0 in both
        ' corners.
        Dim MinXYZ As New OOCGeomBaseXYZR(999999999999, 999999999999, 0)
        Dim MaxXYZ As New OOCGeomBaseXYZR(-999999999999, -999999999999, 0)
        If Vertizes IsNot Nothing Then
            If Vertizes.Count > 1 Then
                pExtents.Clear()
                Dim tVert As OOCGeomBaseXYZR
                ' Example: (2,5) and (7,1) give the minimum corner (2,1) and the maximum corner
                ' (7,5).
                For Each tVert In Vertizes
                    If tVert.X < MinXYZ.X Then
                        MinXYZ.X = tVert.X
                    End If
                    If tVert.Y < MinXYZ.Y Then
                        MinXYZ.Y = tVert.Y
                    End If
                    If tVert.X > MaxXYZ.X Then
                        MaxXYZ.X = tVert.X
                    End If
                    If tVert.Y > MaxXYZ.Y Then
                        MaxXYZ.Y = tVert.Y
                    End If
                Next
                pExtents.Add(MinXYZ)
                pExtents.Add(MaxXYZ)
            ElseIf Vertizes.Count = 1 Then
                pExtents.Clear()
                ' A single vertex is stored twice as the same object, so both corners are that
                ' vertex itself.
                pExtents.Add(Vertizes.Item(0))
                pExtents.Add(Vertizes.Item(0))
            End If
        End If
        ' Set even when there are no vertices, in which case any previous extents stay as they
        ' were.
        pExtentsActive = True
    End Sub
End Class
<Serializable()> _
Public Class OOCGeomBaseXYZR
    Public X As Double
    Public Y As Double
    Public Z As Double
    Public Rotation As Double
    Public Buldge As Double
    Public TempStr As String
    Public TempDbl As Double
    Private pErrState As Byte
    Public Sub New(ByVal tX As Double, _
                   ByVal tY As Double, _
                   ByVal tZ As Double)
        X = tX
        Y = tY
        Z = tZ
    End Sub
    Public Sub New(ByVal tX As Double, _
                   ByVal tY As Double, _
                   ByVal tZ As Double, _
                   ByVal tRotation As Double)
        X = tX
        Y = tY
        Z = tZ
        Rotation = tRotation
    End Sub
    Public Sub New(ByVal tX As Double, _
                   ByVal tY As Double, _
                   ByVal tZ As Double, _
                   ByVal tRotation As Double, _
                   ByVal tBuldge As Double)
        X = tX
        Y = tY
        Z = tZ
        Rotation = tRotation
        Buldge = tBuldge
    End Sub
    Public Function Clone() As OOCGeomBaseXYZR
        ' Copies only the coordinates, rotation and bulge. TempStr, TempDbl and ErrState start
        ' fresh.
        Return New OOCGeomBaseXYZR(X, Y, Z, Rotation, Buldge)
    End Function
    Public Property ErrState() As Byte
        Get
            Return pErrState
        End Get
        Set(ByVal value As Byte)
            pErrState = value
        End Set
    End Property
End Class
Partial Public Class OOCGeomNode
    Inherits OOCGeomBase
    Private pOffsetX As Double
    Private pOffsetY As Double
    Private pOffsetZ As Double
    Public Sub New(ByRef Theme As cOOCTheme, ByRef ExternalID As Long, ByRef Vertizes As TORTERIOArray, ByRef Attributes As Collection)
        MyBase.New(Theme, ExternalID, Vertizes, Attributes)
    End Sub
    Public Sub New(ByRef Theme As cOOCTheme, _
                   ByRef ExternalID As Long, _
                   ByRef Vertizes As TORTERIOArray, _
                   ByRef Attributes As Collection, _
                   ByRef Offset As OOCGeomBaseXYZR)
        Me.New(Theme, ExternalID, Vertizes, Attributes)
        ' Without an offset point, the offsets stay at 0.
        If Offset IsNot Nothing Then
            pOffsetX = Offset.X
            pOffsetY = Offset.Y
            pOffsetZ = Offset.Z
        End If
    End Sub
    Friend Overloads Sub Dispose()
        MyBase.Dispose()
    End Sub
    Public Function PointOnNode(ByRef Point As OOCGeomBaseXYZR) As Boolean
        ' Compares against the first vertex only, which is the node's position.
        Return CmpPoint(Point, CType(Vertizes.Item(0), OOCGeomBaseXYZR))
    End Function
    Public Property OffsetX() As Double
        Get
            Return pOffsetX
        End Get
        Set(ByVal value As Double)
            pOffsetX = value
        End Set
    End Property
    Public Property OffsetY() As Double
        Get
            Return pOffsetY
        End Get
        Set(ByVal value As Double)
            pOffsetY = value
        End Set
    End Property
    Public Property OffsetZ() As Double
        Get
            Return pOffsetZ
        End Get
        Set(ByVal value As Double)
            pOffsetZ = value
        End Set
    End Property
End Class
End Namespace
