' Hosts a test panel that shows the application's themes and their geometry objects in a tree,
' displays the selected item in a property grid, and runs diagnostic routines picked from a
' toolbar. The toolbar handler dispatches on button text to private routines that write their
' results and timings to txt_OutputShort. ObjectsToTree fills TREE_OoCObjects with cNodeTheme and
' cNodeGeomObject nodes. The selection handler and the erase, highlight and draw buttons read the
' wrapped object back from those nodes. Most routines read BaseApp, so the host must assign it
' first; only ObjectsToTree checks it for Nothing.
Option Strict Off

Imports TORTERIO.OOC.OOCKernel

Public Class UC_OOCKernel

    ''' <summary>
    ''' Source of the themes and of the event starters and GeomModified call used below, assigned by
    ''' the host rather than created here.
    ''' </summary>
    Public BaseApp As OOCKernel.Application


    Private Sub InitializeValues()
        Dim xPart(2) As Integer
        On Error Resume Next
        Dim sFile As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        xPart(0) = FileVersionInfo.GetVersionInfo(sFile).FileMajorPart
        xPart(1) = FileVersionInfo.GetVersionInfo(sFile).FileMinorPart
        xPart(2) = FileVersionInfo.GetVersionInfo(sFile).FileBuildPart
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Tree node that carries a theme so the selection handler can hand it to the property grid;
    ''' its text is the theme name.
    ''' </summary>
    Private Class cNodeTheme
        Inherits Windows.Forms.TreeNode
        Implements IDisposable

        Private pTheme As cOOCTheme

        ''' <summary>
        ''' Both constructors add the node to TREE_OoCObjects themselves, so callers need not keep
        ''' the returned reference; this overload serves the F_Kernel form, the next one this
        ''' control.
        ''' </summary>
        Friend Sub New(ByRef FormObj As F_Kernel, ByRef Theme As cOOCTheme)
            MyBase.New(Theme.Name)
            pTheme = Theme
            FormObj.TREE_OoCObjects.Nodes.Add(Me)
        End Sub

        Friend Sub New(ByRef FormObj As UC_OOCKernel, ByRef Theme As cOOCTheme)
            MyBase.New(Theme.Name)
            pTheme = Theme
            FormObj.TREE_OoCObjects.Nodes.Add(Me)
        End Sub

        ''' <summary>
        ''' Drops the theme reference and detaches the node from whatever tree or parent holds it.
        ''' </summary>
        Friend Sub dispose() Implements IDisposable.Dispose
            pTheme = Nothing
            Remove()
        End Sub

        Public ReadOnly Property Theme As cOOCTheme
            Get
                Theme = pTheme
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Tree node that carries one geometry object under its theme node; the object is kept as
    ''' Object and cast where its members are needed.
    ''' </summary>
    Private Class cNodeGeomObject
        Inherits Windows.Forms.TreeNode
        Implements IDisposable

        Private pGeomObj As Object

        Friend Sub New(ByRef ThemeNode As cNodeTheme, ByRef GeomObj As Object)
            ' GeomObj must be an OOCGeomBase, because a failed TryCast yields Nothing and reading
            ' Key from it throws before the node is added.
            MyBase.New(TryCast(GeomObj, OOCGeom.OOCGeomBase).Key)
            pGeomObj = GeomObj
            ThemeNode.Nodes.Add(Me)
        End Sub

        Friend Sub dispose() Implements IDisposable.Dispose
            pGeomObj = Nothing
            Remove()
        End Sub

        Public ReadOnly Property GeomObj As Object
            Get
                GeomObj = pGeomObj
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Matching is on button text, so two buttons with equal text would both run the first matching
    ''' case.
    ''' </summary>
    Private Sub TB_Main_ButtonClick(sender As Object, e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles TB_Main.ButtonClick
        Select Case e.Button.Text
            Case TB_Main_ObjectsGet.Text
                ObjectsToTree()
            Case TB_Main_GetLengthSum.Text
                GetSumLength()
            Case TB_Main_GetAreaSum.Text
                GetSumArea()
            Case TB_Main_GetLengthSin.Text
                GetSumLengthSin()
            Case TB_Main_CenterLine.Text
                GetCenterLine()
            Case TB_Main_PolyProp.Text
                GetPolyProp()
            Case TB_Main_SimilarChilds.Text
                GetSimilarChilds()
            Case TB_Main_FakeModified.Text
                FakeModified()
            Case TB_Main_OrgTree.Text
                OrgTree()
            Case TB_Main_NormDist.Text
                CalcNormDist()
            Case TB_Main_ObjectErase.Text
                If TREE_OoCObjects.SelectedNode IsNot Nothing Then
                    On Error Resume Next
                    ' With Option Strict Off this is an implicit cast; selecting a theme node
                    ' raises an error that Resume Next swallows, leaving xNode Nothing and
                    ' Err.Number set, so the else branch reports it. Erase reports a missing
                    ' selection in a message box, highlight and draw in txt_OutputShort.
                    Dim xNode As cNodeGeomObject = TREE_OoCObjects.SelectedNode
                    If Err.Number = 0 AndAlso xNode IsNot Nothing Then
                        BaseApp.EventStarter_GeomDelete(Nothing, CType(xNode.GeomObj, OOCGeom.OOCGeomBase))
                    Else
                        txt_OutputShort.Text = "Keinen Geometrie-Node in Tree ausgewählt"
                    End If
                    On Error GoTo 0
                Else
                    MessageBox.Show("Keinen Node in Tree ausgewählt", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Case TB_Main_ObjectHighlight.Text
                If TREE_OoCObjects.SelectedNode IsNot Nothing Then
                    On Error Resume Next
                    Dim xNode As cNodeGeomObject = TREE_OoCObjects.SelectedNode
                    If Err.Number = 0 AndAlso xNode IsNot Nothing Then
                        BaseApp.EventStarter_GeomHighlight(Nothing, xNode.GeomObj)
                    Else
                        txt_OutputShort.Text = "Keinen Geometrie-Node in Tree ausgewählt"
                    End If
                    On Error GoTo 0
                Else
                    txt_OutputShort.Text = "Keinen Node in Tree ausgewählt"
                End If
            Case TB_Main_Draw.Text
                If TREE_OoCObjects.SelectedNode IsNot Nothing Then
                    On Error Resume Next
                    Dim xNode As cNodeGeomObject = TREE_OoCObjects.SelectedNode
                    If Err.Number = 0 AndAlso xNode IsNot Nothing Then
                        ' Flags the object as changed before the draw event is raised for it.
                        TryCast(xNode.GeomObj, OOCGeom.OOCGeomBase).IsChanged = True
                        BaseApp.EventStarter_GeomDraw(Nothing, xNode.GeomObj)
                    Else
                        txt_OutputShort.Text = "Keinen Geometrie-Node in Tree ausgewählt"
                    End If
                    On Error GoTo 0
                Else
                    txt_OutputShort.Text = "Keinen Node in Tree ausgewählt"
                End If
        End Select
    End Sub

    Private Sub TREE_OoCObjects_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TREE_OoCObjects.AfterSelect
        If TREE_OoCObjects.SelectedNode IsNot Nothing Then

            ' Matches the full runtime type name, where a nested class appears after a plus sign;
            ' renaming the namespace, this control or either node class makes selections silently
            ' stop updating the grid.
            Select Case TREE_OoCObjects.SelectedNode.GetType.ToString
                Case "TORTERIO.OOC.UC_OOCKernel+cNodeTheme"
                    PG_NodeProperties.SelectedObject = TryCast(TREE_OoCObjects.SelectedNode, cNodeTheme).Theme
                Case "TORTERIO.OOC.UC_OOCKernel+cNodeGeomObject"
                    PG_NodeProperties.SelectedObject = TryCast(TREE_OoCObjects.SelectedNode, cNodeGeomObject).GeomObj
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from scratch on each call, one theme node per theme with one child per
    ''' geometry object; layout is suspended so the many Add calls do not each trigger a redraw.
    ''' </summary>
    Private Sub ObjectsToTree()
        If BaseApp IsNot Nothing Then
            TREE_OoCObjects.SuspendLayout()
            TREE_OoCObjects.Nodes.Clear()
            Dim xThemeNode As cNodeTheme
            For Each xOOCTheme As cOOCTheme In BaseApp.Themes
                xThemeNode = New cNodeTheme(Me, xOOCTheme)
                Dim xGeomObjectNode As cNodeGeomObject
                For Each xOOCGeom As Object In xThemeNode.Theme.GeomObjects
                    xGeomObjectNode = New cNodeGeomObject(xThemeNode, xOOCGeom)
                Next
            Next
            TREE_OoCObjects.ResumeLayout()
        End If
    End Sub

    Private Sub GetSumLength()
        ' Timer gives seconds since midnight with a fractional part, so end minus start is the
        ' elapsed time in seconds shown after the sum.
        Dim mySumLength As Double = 0 '# of meters of all arcs
        Dim mystartT# = DateAndTime.Timer    'Timers for CalcTime
        Dim myEndT# = 0
        Dim myDiffT# = 0

        ' An object that is not an OOCGeomBase makes the addition fail, and Resume Next skips it,
        ' so it adds nothing to the total.
        On Error Resume Next    'skip all errors without check...

        For Each xOOCTheme As cOOCTheme In BaseApp.Themes
            For Each xOOCGeom As Object In xOOCTheme.GeomObjects
                mySumLength += TryCast(xOOCGeom, OOCGeom.OOCGeomBase).Length2D
            Next
        Next
        myEndT = DateAndTime.Timer                          'is done...
        myDiffT = myEndT - mystartT

        txt_OutputShort.Text = "Summe aller Arc's: " & mySumLength.ToString & " (" & myDiffT.ToString & "s)"

        On Error GoTo 0         'reset error handling
    End Sub

    Private Sub GetSumArea()
        Dim mySumArea As Double = 0 '# of m² of all polys
        Dim mystartT# = DateAndTime.Timer    'Timers for CalcTime
        Dim myEndT# = 0
        Dim myDiffT# = 0
        Dim myProgCnt# = 0
        On Error Resume Next    'skip all errors without check...

        For Each xOOCTheme As cOOCTheme In BaseApp.Themes
            ' Only polygon themes are summed; an object there that is not an OOCGeomPoly is
            ' skipped by Resume Next like in the length sum.
            If xOOCTheme.Type = OOCThemeTypes.Polygon Then
                For Each xOOCGeom As Object In xOOCTheme.GeomObjects
                    mySumArea += TryCast(xOOCGeom, OOCGeom.OOCGeomPoly).Area
                Next
            End If
        Next
        myEndT = DateAndTime.Timer                          'is done...
        myDiffT = myEndT - mystartT

        txt_OutputShort.Text = "Summe aller Poly's: " & mySumArea.ToString & " (" & myDiffT.ToString & "s)"

        On Error GoTo 0         'reset error handling
    End Sub

    ''' <summary>
    ''' Same walk and error handling as GetSumLength, but adds Length2DSin for each object.
    ''' </summary>
    Private Sub GetSumLengthSin()
        Dim mySumLength As Double = 0 '# of meters of all arcs
        Dim mystartT# = DateAndTime.Timer    'Timers for CalcTime
        Dim myEndT# = 0
        Dim myDiffT# = 0
        Dim myProgCnt# = 0
        On Error Resume Next    'skip all errors without check...

        For Each xOOCTheme As cOOCTheme In BaseApp.Themes
            For Each xOOCGeom As Object In xOOCTheme.GeomObjects
                mySumLength += TryCast(xOOCGeom, OOCGeom.OOCGeomBase).Length2DSin
            Next
        Next
        myEndT = DateAndTime.Timer                          'is done...
        myDiffT = myEndT - mystartT

        txt_OutputShort.Text = "Summe aller Arc's: " & mySumLength.ToString & " (" & myDiffT.ToString & "s)"

        On Error GoTo 0         'reset error handling
    End Sub

    Private Sub GetCenterLine()
        Dim xPoint1 As New OOCGeom.OOCGeomBaseXYZR(0, 0, 0)
        Dim xPoint2 As New OOCGeom.OOCGeomBaseXYZR(0, 100, 0)
        Dim xMsg As New OOCKernelMessage
        Dim mystartT# = DateAndTime.Timer    'Timers for CalcTime
        Dim myEndT# = 0
        Dim myDiffT# = 0
        Dim myProgCnt# = 0
        On Error Resume Next    'skip all errors without check...

        Dim xArray As Object
        For Each xOOCTheme As cOOCTheme In BaseApp.Themes
            If xOOCTheme.Type = OOCThemeTypes.Polygon Then
                For Each xOOCGeom As Object In xOOCTheme.GeomObjects
                    xArray = M_Math.CenterLine(TryCast(xOOCGeom, OOCGeom.OOCGeomPoly).Vertizes)
                    If xArray IsNot Nothing Then
                    End If
                Next
            End If
        Next
        myEndT = DateAndTime.Timer                          'is done...
        myDiffT = myEndT - mystartT

        On Error GoTo 0         'reset error handling
    End Sub

    Private Sub GetPolyProp()


    End Sub

    Private Sub GetSimilarChilds()

        Dim xArray As TORTERIOArray = Nothing

        For Each xOOCTheme As cOOCTheme In BaseApp.Themes
            If xOOCTheme.Type = OOCThemeTypes.Polygon Then
                For Each xPoly1 As OOCGeom.OOCGeomPoly In xOOCTheme.GeomObjects
                    xArray = xPoly1.ChildObjects
                    If xArray IsNot Nothing Then
                        For Each xPoly2 As OOCGeom.OOCGeomPoly In xArray
                            If M_Math.IsSimilar(xPoly1, xPoly2, BaseApp) = 1 Then


                            End If
                        Next
                    End If
                Next
            End If
        Next

    End Sub

    Private Sub FakeModified()
        ' Five vertices whose last repeats the first, so the ring (0,0), (100,0), (150,150),
        ' (0,100) is closed.
        Dim xLine As TORTERIOArray = New TORTERIOArray
        With xLine
            .Add(New OOCGeom.OOCGeomBaseXYZR(0, 0, 0))
            .Add(New OOCGeom.OOCGeomBaseXYZR(100, 0, 0))
            .Add(New OOCGeom.OOCGeomBaseXYZR(150, 150, 0))
            .Add(New OOCGeom.OOCGeomBaseXYZR(0, 100, 0))
            .Add(New OOCGeom.OOCGeomBaseXYZR(0, 0, 0))
        End With
        ' Cancel, an empty reply or a non-numeric reply changes nothing.
        Dim ext_id As Long
        ' The prompt asks only for the number after the underscore of a key, for example 123 from
        ' TORTERIOKey_123; that number is passed on as the external id.
        If Not Long.TryParse(InputBox("External ID (TORTERIOKey_123) --> ExternalID='123'", , , -1, -1), ext_id) Then Exit Sub
        BaseApp.GeomModified(Nothing, 12, ext_id, xLine, Nothing, False)

    End Sub

    Private Sub OrgTree()
        ' Works only on the theme with this exact name; if none is found nothing is rebuilt or
        ' shown, although the timer still runs.
        Dim xTheme As cOOCTheme = TORTERIOArray.Theme_GetByName(BaseApp.Themes, "TORTERIO_TESTPOLYGON")

        Dim mystartT As Double = DateAndTime.Timer    'Timers for CalcTime
        Dim myEndT As Double = 0
        Dim myDiffT As Double = 0

        If xTheme IsNot Nothing Then
            ' An existing tree is deleted before TreeInit, so repeated clicks rebuild it instead
            ' of building on top of the old one.
            If xTheme.GeomObjects.TreeBuilt Then xTheme.GeomObjects.TreeDelete()
            xTheme.GeomObjects.TreeInit()
        End If
        myEndT = DateAndTime.Timer                          'is done...
        myDiffT = myEndT - mystartT

        If xTheme IsNot Nothing Then
            ' Reports the build time in seconds followed by the node and element statistics that
            ' the collection exposes after TreeInit.
            txt_OutputShort.Text = "Aufbaudauer des Trees: " & myDiffT.ToString &
                    "" & vbNewLine & "NodeCount:" & xTheme.GeomObjects.TreeNodeCount &
                    "" & vbNewLine & "ElementCount: " & xTheme.GeomObjects.TreeElementCount &
                    "" & vbNewLine & "MinElementCount: " & xTheme.GeomObjects.TreeMinElementCount &
                    "" & vbNewLine & "MaxElementCount: " & xTheme.GeomObjects.TreeMaxElementCount &
                    "" & vbNewLine & "AvgElementCount: " & xTheme.GeomObjects.TreeAvgElementCount &
                    "" & vbNewLine & "NodeEndCount: " & xTheme.GeomObjects.TreeNodeEndCount
        End If

    End Sub

    Private Sub CalcNormDist()
        ' P1 and P2 lie on the horizontal line y = 2 and P3 sits one unit below it at x = 3, so
        ' the perpendicular from P3 meets that line at (3, 2), a distance of 1, between the two
        ' points.
        Dim fst As New OOCGeom.OOCGeomBaseXYZR(1, 2, 0) 'P1
        Dim sec As New OOCGeom.OOCGeomBaseXYZR(5, 2, 0) 'P2
        Dim pnt As New OOCGeom.OOCGeomBaseXYZR(3, 1, 0) 'P3
        Dim int As OOCGeom.OOCGeomBaseXYZR = Nothing
        ' The result is written to txt_OutputShort as it is; int starts as Nothing and is handed
        ' to NormalDist together with the three points.
        Dim ret As Double = M_Math.NormalDist(fst, sec, pnt, int, False)
        txt_OutputShort.Text = ret.ToString
    End Sub
End Class
