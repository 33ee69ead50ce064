' Shows the kernel's themes and geometry objects in a tree, shows the selected theme or object in
' a property grid, and runs kernel operations from toolbar buttons. Each toolbar click is routed
' by comparing the clicked button's caption with the captions of the known buttons. Most handlers
' call into BaseApp or the shared M_Math.MABaseApp and report results in TXT_Messages or a message
' box. The erase, highlight, draw and theme load/save actions only work on nodes built by
' ObjectsToTree, because only those typed nodes carry a theme or geometry object. ViewTree
' replaces them with plain nodes, so after it runs those actions find no usable selection.
Option Explicit On

Public Class F_Kernel

    ''' <summary>
    ''' Assigned from outside the form. ObjectsToTree is the only member that checks it for Nothing
    ''' before use, so it must be set before any other handler runs or the form closes.
    ''' </summary>
    Public BaseApp As OOCKernel.Application

    ''' <summary>
    ''' Tree node that carries one theme, with the theme name as its text. AfterSelect recognises it
    ''' by its full runtime type name.
    ''' </summary>
    Private Class cNodeTheme
        Inherits TreeNode
        Implements IDisposable

        Private pTheme As OOCKernel.cOOCTheme

        ''' <summary>
        ''' The constructor adds the node to the root of TREE_OoCObjects itself, so callers must not
        ''' add it again. Theme must not be Nothing, because MyBase.New reads its Name first.
        ''' </summary>
        Friend Sub New(ByRef FormObj As F_Kernel, ByRef Theme As OOCKernel.cOOCTheme)
            MyBase.New(Theme.Name)
            pTheme = Theme
            FormObj.TREE_OoCObjects.Nodes.Add(Me)
        End Sub
        ''' <summary>
        ''' Drops the theme reference and detaches the node from whichever tree or parent holds it.
        ''' </summary>
        Friend Sub dispose() Implements IDisposable.Dispose
            pTheme = Nothing
            Me.Remove()
        End Sub

        ReadOnly Property Theme As OOCKernel.cOOCTheme
            Get
                Return pTheme
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Tree node that holds one geometry object under a theme node, with the object's Key as its
    ''' text.
    ''' </summary>
    Private Class cNodeGeomObject
        Inherits TreeNode
        Implements IDisposable

        ''' <summary>
        ''' Kept as Object so it can go straight to the property grid and the BaseApp event
        ''' starters.
        ''' </summary>
        Private pGeomObj As Object

        Friend Sub New(ByRef ThemeNode As cNodeTheme, ByRef GeomObj As Object)
            ' If GeomObj does not derive from OOCGeomBase, TryCast returns Nothing and reading Key
            ' throws. The node is then never created, and the exception ends ObjectsToTree through
            ' its Catch.
            MyBase.New(TryCast(GeomObj, OOCKernel.OOCGeom.OOCGeomBase).Key)
            pGeomObj = GeomObj
            ThemeNode.Nodes.Add(Me)
        End Sub
        Friend Sub dispose() Implements IDisposable.Dispose
            pGeomObj = Nothing
            Me.Remove()
        End Sub

        ReadOnly Property GeomObj As Object
            Get
                Return pGeomObj
            End Get
        End Property

    End Class

    Private Class cNodeTreeSub
        Inherits TreeNode
        Implements IDisposable

        Private pSubElements As OOCKernel.TORTERIOArray
        Private pTreeSub As OOCKernel.cTORTERIO_TreeNode

        Public Sub New()

        End Sub

        Friend Sub dispose() Implements IDisposable.Dispose
            pTreeSub = Nothing
            Me.Remove()
        End Sub

        ReadOnly Property Treesub
            Get
                Return pTreeSub
            End Get
        End Property

        Property SubElements As OOCKernel.TORTERIOArray
            Get
                Return pSubElements
            End Get
            Set(value As OOCKernel.TORTERIOArray)
                pSubElements = value
            End Set
        End Property

    End Class

#Region " Vom Windows Form Designer generierter Code "

    ''' <summary>
    ''' InitializeValues must run after InitializeComponent, in the same way as any setup that
    ''' touches designer controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitializeValues()
    End Sub

#End Region

    ''' <summary>
    ''' Reads the major, minor and build parts of the running assembly's file version into a
    ''' three-entry array. Under On Error Resume Next, a failed lookup leaves its entry at 0 and the
    ''' form still opens.
    ''' </summary>
    Private Sub InitializeValues()
        Dim lFN As String
        Dim FileVersion(2) As Integer

        On Error Resume Next

        lFN = Reflection.Assembly.GetExecutingAssembly.Location
        FileVersion(0) = FileVersionInfo.GetVersionInfo(lFN).FileMajorPart
        FileVersion(1) = FileVersionInfo.GetVersionInfo(lFN).FileMinorPart
        FileVersion(2) = FileVersionInfo.GetVersionInfo(lFN).FileBuildPart

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Select Case takes the first Case whose caption matches, so if two buttons share a caption,
    ''' only the earlier branch can ever run.
    ''' </summary>
    Private Sub TB_Main_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles TB_Main.ButtonClick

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
            Case TB_Main_DrawAll.Text
                ' Draw_All returns a count, which is shown with the text "Objekte gezeichnet".
                MsgBox(OOCKernel.M_Math.MABaseApp.Draw_All(Nothing, False, True, -1, Nothing).ToString & " Objekte gezeichnet.")
            Case TB_Main_ObjectErase.Text
                If Not TREE_OoCObjects.SelectedNode Is Nothing Then
                    ' On Error Resume Next stays in force for the rest of this call. If the
                    ' selected node is not a cNodeGeomObject, CType raises an
                    ' InvalidCastException, execution continues, and Err.Number becomes nonzero,
                    ' which leads to the message branch.
                    On Error Resume Next
                    Dim GeomNode As cNodeGeomObject = CType(TREE_OoCObjects.SelectedNode, cNodeGeomObject)
                    If Err.Number = 0 AndAlso Not GeomNode Is Nothing Then
                        BaseApp.EventStarter_GeomDelete(Nothing, CType(GeomNode.GeomObj, OOCKernel.OOCGeom.OOCGeomBase))
                    Else
                        TXT_Messages.Text = "Keinen Geometrie-Node in Tree ausgewählt"
                    End If
                Else
                    ' Unlike highlight and draw, erase reports an empty selection in a modal box
                    ' instead of in TXT_Messages.
                    MessageBox.Show("Keinen Node in Tree ausgewählt", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

            Case TB_Main_ObjectHighlight.Text
                If Not TREE_OoCObjects.SelectedNode Is Nothing Then
                    On Error Resume Next
                    Dim GeomNode As cNodeGeomObject = CType(TREE_OoCObjects.SelectedNode, cNodeGeomObject)
                    If Err.Number = 0 AndAlso Not GeomNode Is Nothing Then
                        BaseApp.EventStarter_GeomHighlight(Nothing, GeomNode.GeomObj)
                    Else
                        TXT_Messages.Text = "Keinen Geometrie-Node in Tree ausgewählt"
                    End If
                Else
                    TXT_Messages.Text = "Keinen Node in Tree ausgewählt"
                End If

            Case TB_Main_Draw.Text
                If Not TREE_OoCObjects.SelectedNode Is Nothing Then
                    On Error Resume Next
                    Dim GeomNode As cNodeGeomObject = CType(TREE_OoCObjects.SelectedNode, cNodeGeomObject)
                    If Err.Number = 0 AndAlso Not GeomNode Is Nothing Then
                        ' The object is flagged IsNew before the draw event is raised; a
                        ' non-OOCGeomBase object makes this line fail silently under Resume Next.
                        TryCast(GeomNode.GeomObj, OOCKernel.OOCGeom.OOCGeomBase).IsNew = True
                        BaseApp.EventStarter_GeomDraw(Nothing, GeomNode.GeomObj)
                    Else
                        TXT_Messages.Text = "Keinen Geometrie-Node in Tree ausgewählt"
                    End If
                Else
                    TXT_Messages.Text = "Keinen Node in Tree ausgewählt"
                End If

            Case TB_Main_ViewTree.Text
                ViewTree()
            ' One branch serves both buttons. The load/save choice further down compares the
            ' button by reference, not by caption, because both buttons reach here through the
            ' caption match.
            Case TB_QueryOracle.Text, TB_Main_WriteThemetoOracle.Text
                ' TryCast yields Nothing both when nothing is selected and when a non-theme node
                ' is selected. SelectedNode is tested first so that the two cases get different
                ' messages.
                Dim ThemeNode As cNodeTheme = TryCast(TREE_OoCObjects.SelectedNode, cNodeTheme)
                If TREE_OoCObjects.SelectedNode Is Nothing Then
                    TXT_Messages.Text = "Keinen Node in Tree ausgewählt"
                ElseIf ThemeNode Is Nothing Then
                    TXT_Messages.Text = "Keinen Theme-Node in Tree ausgewählt"
                ElseIf e.Button Is TB_QueryOracle Then
                    BaseApp.eventstarter_OracleLoadTheme(ThemeNode.Theme)
                Else
                    BaseApp.EventStarter_OracleSaveTheme(ThemeNode.Theme)
                End If
            Case tbDissolveTheme.Text
                ' Looks up the theme by its name and passes its ID to DissolvePolys.
                OOCKernel.M_Math.MABaseApp.DissolvePolys(Nothing, OOCKernel.TORTERIOArray.Theme_GetByName(OOCKernel.M_Math.MABaseApp.Themes, "GV_A__OOE_FLWI_FLWI").ID, Nothing, True, Nothing)
            Case TB_Main_FindIslands.Text
                ' Builds a one-entry theme ID list for the island search. DebugDrawEnable is
                ' switched on first and stays True after this branch.
                Dim ThIDs As New OOCKernel.TORTERIOArray
                ThIDs.Add(4000001)
                OOCKernel.M_Math.MABaseApp.DebugDrawEnable = True
                OOCKernel.M_Math.MABaseApp.GetIslandPoints(New OOCKernel.OOCKernelMessage, ThIDs, True)
            Case TB_AngleSegment.Text
                Dim subSegTolerance As New OOCKernel.TORTERIOArray
                subSegTolerance.Add(5)
                subSegTolerance.Add(10)
                ' The result is a list of segments, each a list of elements. Every element is
                ' debug-drawn with its segment index converted to Int16, and debug drawing is
                ' switched on only for the duration of the loop.
                Dim SegPoint As OOCKernel.TORTERIOArray = OOCKernel.M_Math.MABaseApp.GetAngleSegmentedPoly(New OOCKernel.OOCKernelMessage, 4000001, 1041, subSegTolerance, 0.785398163397448)
                OOCKernel.M_Math.MABaseApp.DebugDrawEnable = True
                For iSeg As Integer = 0 To SegPoint.Count - 1
                    For iPoint As Integer = 0 To SegPoint(iSeg).Count - 1
                        OOCKernel.M_Math.MABaseApp.EventStarter_DebugDrawPoly(CType(SegPoint(iSeg), OOCKernel.TORTERIOArray)(iPoint), CType(iSeg, Int16))
                    Next
                Next
                OOCKernel.M_Math.MABaseApp.DebugDrawEnable = False

            Case TB_CalcChilds.Text
                Dim BaseTh As OOCKernel.cOOCTheme = OOCKernel.TORTERIOArray.Theme_GetByID(OOCKernel.M_Math.MABaseApp.Themes, 3010000)
                ' For Each casts every element to OOCGeomPoly. Nothing here handles errors, so a
                ' non-polygon element in this theme stops the handler with an exception.
                For Each PolyObj As OOCKernel.OOCGeom.OOCGeomPoly In BaseTh.GeomObjects
                    PolyObj.SetParentChildsInActive()
                    Dim Childs = PolyObj.ChildObjects
                Next
            Case TB_PolyByPoint.Text
                Dim BaseTh As OOCKernel.cOOCTheme = OOCKernel.TORTERIOArray.Theme_GetByID(OOCKernel.M_Math.MABaseApp.Themes, 4000001)
                Dim SearchPoint As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(3, 2, 0)
                Dim FoundElements As OOCKernel.TORTERIOArray
                ' The loop runs 11 times (0 To 10 inclusive). Timer counts seconds since midnight,
                ' so the value shown is the total for all 11 lookups, not the time per call. A run
                ' that crosses midnight shows a negative number.
                Dim StartTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
                For I As Integer = 0 To 10
                    FoundElements = OOCKernel.M_Math.MABaseApp.GetElementsByPoint(BaseTh, SearchPoint)
                Next
                MsgBox(Microsoft.VisualBasic.DateAndTime.Timer - StartTime)
            Case TB_ChildIslands.Text
                OOCKernel.M_Math.MABaseApp.InsertChildIslands(New OOCKernel.OOCKernelMessage, 4000001, True)
            Case TB_BPLUeb_Test.Text
                OOCKernel.M_Math.TempCheckBPL()
            Case TB_SMALL_AREAS.Text
                FindSmallAreas()
            Case ToolBarButton1.Text
                OOCKernel.M_Math.MABaseApp.CompareThemes(4000001, 4000650, False)
            Case TB_SplitByTmpTheme.Text
                ' iAttSets receives one collection with Att1, Att2 and Att3, and the source set
                ' holds Att1, Att2 and Att4. Collection.Add raises an error if two attributes
                ' added to the same collection have the same Key.
                Dim Att1 As New OOCKernel.TORTERIOAttribute("Baulandreserve", "")
                Dim Att2 As New OOCKernel.TORTERIOAttribute("NutzungsUeberschreibung", "")
                Dim Att3 As New OOCKernel.TORTERIOAttribute("OOCObjectID", 400010201)
                Dim Att4 As New OOCKernel.TORTERIOAttribute("OOCObjectID", 400010202)
                Dim iAtts As Collection = New Collection
                Dim iAttSets As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
                iAtts.Add(Att1, Att1.Key)
                iAtts.Add(Att2, Att2.Key)
                iAtts.Add(Att3, Att3.Key)
                iAttSets.Add(iAtts)

                Dim iAttsSource As Collection = New Collection
                iAttsSource.Add(Att1, Att1.Key)
                iAttsSource.Add(Att2, Att2.Key)
                iAttsSource.Add(Att4, Att4.Key)

                OOCKernel.M_Math.MABaseApp.TmpThemeSplit(4000650, iAttSets, 4000001, iAttsSource)
        End Select

    End Sub

    ''' <summary>
    ''' Switches debug drawing on before the small-area search and leaves it on afterwards.
    ''' </summary>
    Private Sub FindSmallAreas()
        OOCKernel.M_Math.MABaseApp.DebugDrawEnable = True
        OOCKernel.M_Math.MABaseApp.GetSmallAreas(0.01, -1)
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from each non-empty theme's spatial index, using plain TreeNodes.
    ''' AfterSelect and the selection-based toolbar actions ignore or reject these nodes. An
    ''' exception puts its message in TXT_Messages and keeps whatever nodes were added before it.
    ''' </summary>
    Private Sub ViewTree()
        TREE_OoCObjects.SuspendLayout()
        TREE_OoCObjects.Nodes.Clear()
        Try
            For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
                If ThemeObj.GeomObjects.Count > 0 Then
                    Dim iTopNode As New TreeNode(ThemeObj.Name)
                    TREE_OoCObjects.Nodes.Add(iTopNode)
                    makeviewtree(ThemeObj.GeomObjects.TreeGetTopNode, iTopNode)
                End If
            Next
        Catch ex As Exception
            TXT_Messages.Text = ex.Message
        End Try
        TREE_OoCObjects.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Works recursively, depth first. The sub-nodes of tnode are added first, labelled "Xs/Ys" and
    ''' expanded in turn, and entries that are not cTORTERIO_TreeNode are skipped. The elements
    ''' stored directly in tnode follow, labelled "ExternalID / TempStr".
    ''' </summary>
    Private Sub makeviewtree(ByVal tnode As OOCKernel.cTORTERIO_TreeNode, ByVal Treenode As TreeNode)
        Dim newTreeNode As TreeNode
        Dim SubList As New OOCKernel.TORTERIOArray
        Dim ElementList As New OOCKernel.TORTERIOArray
        If Not tnode.SubNodes Is Nothing Then
            For Each Subobject As Object In tnode.SubNodes
                If TypeOf Subobject Is OOCKernel.cTORTERIO_TreeNode Then
                    newTreeNode = New TreeNode(TryCast(Subobject, OOCKernel.cTORTERIO_TreeNode).Xs.ToString & "/" & TryCast(Subobject, OOCKernel.cTORTERIO_TreeNode).Ys.ToString)
                    Treenode.Nodes.Add(newTreeNode)
                    makeviewtree(CType(Subobject, OOCKernel.cTORTERIO_TreeNode), newTreeNode)
                End If
            Next
        End If
        If Not tnode.Elements Is Nothing Then
            For Each Subobject As OOCKernel.OOCGeom.OOCGeomBase In tnode.Elements
                ' TempStr shows whatever was last stored there, for example the two-digit seconds
                ' value that ObjectsToTree stamps.
                Treenode.Nodes.Add(New TreeNode(Subobject.ExternalID.ToString & " / " & Subobject.TempStr))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matches on the full runtime type name, including the TORTERIO.OOC namespace and the nested
    ''' class name. Renaming either stops the grid from updating without any error. Other node types
    ''' leave the grid on its previous object.
    ''' </summary>
    Private Sub TREE_OoCObjects_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TREE_OoCObjects.AfterSelect
        If Not TREE_OoCObjects.SelectedNode Is Nothing Then
            Select Case TREE_OoCObjects.SelectedNode.GetType.ToString
                Case "TORTERIO.OOC.F_Kernel+cNodeTheme"
                    PG_NodeProperties.SelectedObject = TryCast(TREE_OoCObjects.SelectedNode, cNodeTheme).Theme
                Case "TORTERIO.OOC.F_Kernel+cNodeGeomObject"
                    PG_NodeProperties.SelectedObject = TryCast(TREE_OoCObjects.SelectedNode, cNodeGeomObject).GeomObj
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Creates one cNodeTheme per theme and one cNodeGeomObject per geometry object beneath it.
    ''' Each node attaches itself through its constructor, so no Add calls are needed here. The
    ''' empty Catch ends the build without a message and leaves a partial tree.
    ''' </summary>
    Private Sub ObjectsToTree()
        Try
            If Not BaseApp Is Nothing Then
                TREE_OoCObjects.SuspendLayout()
                TREE_OoCObjects.Nodes.Clear()
                If Not BaseApp.Themes Is Nothing Then
                    For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
                        Dim iNode As New cNodeTheme(Me, ThemeObj)
                        For Each GeomObj As Object In iNode.Theme.GeomObjects
                            Dim newGeomObj As New cNodeGeomObject(iNode, GeomObj)
                            ' Format(Now, "ss") gives the two-digit seconds of the current time; a
                            ' time ending in 7 seconds gives "07". ViewTree later shows this
                            ' value.
                            TryCast(GeomObj, OOCKernel.OOCGeom.OOCGeomBase).TempStr = Format(Now, "ss")
                        Next
                    Next
                End If
                TREE_OoCObjects.ResumeLayout()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds up Length2D over every object of every theme. Under Resume Next, an object that is not
    ''' an OOCGeomBase makes the whole addition statement fail and be skipped, so that object adds
    ''' nothing instead of stopping the sum.
    ''' </summary>
    Private Sub GetSumLength()
        Dim iSum As Double = 0
        Dim StartTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        On Error Resume Next
        For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
            For Each GeomObj As Object In ThemeObj.GeomObjects
                iSum = iSum + TryCast(GeomObj, OOCKernel.OOCGeom.OOCGeomBase).Length2D
            Next
        Next
        Dim StopTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        Dim iDur As Double = StopTime - StartTime
        TXT_Messages.Text = "Summe aller Arc's: " & iSum.ToString & " (" & iDur.ToString & "s)"
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Only themes of type Polygon contribute. An object that cannot be cast to OOCGeomPoly is
    ''' skipped in the same way as in GetSumLength.
    ''' </summary>
    Private Sub GetSumArea()
        Dim iSum As Double = 0
        Dim StartTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        On Error Resume Next
        For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
            If ThemeObj.Type = OOCKernel.OOCThemeTypes.Polygon Then
                For Each GeomObj As Object In ThemeObj.GeomObjects
                    iSum = iSum + TryCast(GeomObj, OOCKernel.OOCGeom.OOCGeomPoly).AreaNetto
                Next
            End If
        Next
        Dim StopTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        Dim iDur As Double = StopTime - StartTime
        TXT_Messages.Text = "Summe aller Poly's: " & iSum.ToString & " (" & iDur.ToString & "s)"
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Same pass as GetSumLength but with Length2DSin. The message text is identical, so the two
    ''' outputs differ only in the number.
    ''' </summary>
    Private Sub GetSumLengthSin()
        Dim iSum As Double = 0
        Dim StartTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        On Error Resume Next
        For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
            For Each GeomObj As Object In ThemeObj.GeomObjects
                iSum = iSum + TryCast(GeomObj, OOCKernel.OOCGeom.OOCGeomBase).Length2DSin
            Next
        Next
        Dim StopTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        Dim iDur As Double = StopTime - StartTime
        TXT_Messages.Text = "Summe aller Arc's: " & iSum.ToString & " (" & iDur.ToString & "s)"
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Calls CenterLine on the Vertizes of each polygon in polygon themes. Under Resume Next, a
    ''' polygon that fails is skipped and the loop goes on.
    ''' </summary>
    Private Sub GetCenterLine()
        Dim MainCenterLine As Object
        Dim StartPoint As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 0, 0)
        Dim EndPoint As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 100, 0)
        Dim BuildError As New OOCKernel.OOCKernelMessage
        Dim StartTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        On Error Resume Next
        For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
            If ThemeObj.Type = OOCKernel.OOCThemeTypes.Polygon Then
                For Each GeomObj As Object In ThemeObj.GeomObjects
                    MainCenterLine = OOCKernel.M_Math.CenterLine(TryCast(GeomObj, OOCKernel.OOCGeom.OOCGeomPoly).Vertizes)
                    If Not MainCenterLine Is Nothing Then
                    End If
                Next
            End If
        Next
        Dim StopTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        Dim iDur As Double = StopTime - StartTime
        On Error GoTo 0
    End Sub

    Private Sub GetPolyProp()
    End Sub

    ''' <summary>
    ''' Nothing handles errors here. Every object in a polygon theme must be an OOCGeomPoly, and
    ''' every child must be one too, or CType or the typed For Each throws. IsSimilar returns -1, 0
    ''' or 1 for each child of a parent polygon.
    ''' </summary>
    Private Sub GetSimilarChilds()
        Dim iGeomObj As OOCKernel.OOCGeom.OOCGeomPoly
        Dim SubObjects As OOCKernel.TORTERIOArray = Nothing

        For Each ThemeObj As OOCKernel.cOOCTheme In BaseApp.Themes
            If ThemeObj.Type = OOCKernel.OOCThemeTypes.Polygon Then
                For Each GeomObj As Object In ThemeObj.GeomObjects
                    iGeomObj = CType(GeomObj, OOCKernel.OOCGeom.OOCGeomPoly)
                    SubObjects = iGeomObj.ChildObjects
                    If Not SubObjects Is Nothing Then
                        For Each SubIslandObj As OOCKernel.OOCGeom.OOCGeomPoly In SubObjects
                            Select Case OOCKernel.M_Math.IsSimilar(iGeomObj, SubIslandObj, BaseApp)
                                Case -1

                                Case 0

                                Case 1

                            End Select
                        Next
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub FakeModified()
        Dim Polyvertizes As New OOCKernel.TORTERIOArray
        Dim GeomID As Long

        ' Five vertices whose first and last points are both (0, 0) form a closed four-sided ring
        ' through (100, 0), (150, 150) and (0, 100).
        Polyvertizes.Add(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 0, 0))
        Polyvertizes.Add(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(100, 0, 0))
        Polyvertizes.Add(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(150, 150, 0))
        Polyvertizes.Add(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 100, 0))
        Polyvertizes.Add(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 0, 0))

        ' Only the number after the underscore is entered, e.g. 123. Empty or non-numeric text,
        ' which includes cancelling the box, changes nothing.
        If Not Long.TryParse(InputBox("External ID (TORTERIOKey_123) --> ExternalID='123'"), GeomID) Then Exit Sub

        BaseApp.GeomModified(Nothing, 12, GeomID, Polyvertizes, Nothing, False)

    End Sub

    ''' <summary>
    ''' The timing covers both deleting an existing tree and building the new one. TreeDelete runs
    ''' only when TreeBuilt reports a tree, so TreeInit always starts from an empty state.
    ''' </summary>
    Private Sub OrgTree()
        Dim iTheme As OOCKernel.cOOCTheme = OOCKernel.TORTERIOArray.Theme_GetByName(BaseApp.Themes, "TORTERIO_TESTPOLYGON")
        Dim StartTime As Double
        Dim StopTime As Double
        Dim Duration As Double
        StartTime = Microsoft.VisualBasic.DateAndTime.Timer
        If Not iTheme Is Nothing Then
            If iTheme.GeomObjects.TreeBuilt Then iTheme.GeomObjects.TreeDelete()
            iTheme.GeomObjects.TreeInit()
        End If
        StopTime = Microsoft.VisualBasic.DateAndTime.Timer
        Duration = StopTime - StartTime
        ' Without the theme TORTERIO_TESTPOLYGON no message is shown. Chr(13) & Chr(10) is CR+LF.
        If iTheme Is Nothing Then Exit Sub
        Me.TXT_Messages.Text = "Aufbaudauer des Trees: " & Duration.ToString & Chr(13) & Chr(10) &
        "NodeCount:" & iTheme.GeomObjects.TreeNodeCount & Chr(13) & Chr(10) &
        "ElementCount: " & iTheme.GeomObjects.TreeElementCount & Chr(13) & Chr(10) &
        "MinElementCount: " & iTheme.GeomObjects.TreeMinElementCount & Chr(13) & Chr(10) &
        "MaxElementCount: " & iTheme.GeomObjects.TreeMaxElementCount & Chr(13) & Chr(10) &
        "AvgElementCount: " & iTheme.GeomObjects.TreeAvgElementCount & Chr(13) & Chr(10) &
        "NodeEndCount: " & iTheme.GeomObjects.TreeNodeEndCount
    End Sub

    ''' <summary>
    ''' Geometrically, P(3, 1) lies 1 unit from the line y = 2 through A(1, 2) and B(5, 2), with its
    ''' foot at (3, 2). That gives a known value to check the displayed result against.
    ''' </summary>
    Private Sub CalcNormDist()
        Dim APoint As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(1, 2, 0)
        Dim BPoint As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(5, 2, 0)
        Dim PPoint As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(3, 1, 0)
        Dim PPointNew As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing
        Dim Result As Double = OOCKernel.M_Math.NormalDist(APoint, BPoint, PPoint, PPointNew, False)
        Me.TXT_Messages.Text = Result.ToString
    End Sub

    ''' <summary>
    ''' Hands disposal over to BaseApp when the window closes. BaseApp must therefore be set by
    ''' then, or this handler throws.
    ''' </summary>
    Private Sub F_Kernel_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        BaseApp.KernelFormDispose()
    End Sub

    ''' <summary>
    ''' Calls GetDisolvedOutlineFromAll on the shared kernel application without passing any
    ''' arguments.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        OOCKernel.M_Math.MABaseApp.GetDisolvedOutlineFromAll()
    End Sub

    Private Sub F_Kernel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Tooltip
        Me.tt_test.SetToolTip(Me.Button1, "Mach Access Report")
    End Sub

End Class
