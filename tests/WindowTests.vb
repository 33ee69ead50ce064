Imports System.Reflection
Imports System.Windows.Forms
Imports TORTERIO.OOC
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Xunit

''' <summary>The test window's and the user control's buttons, run on a kernel started as the program starts it.</summary>
Public Class WindowTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own kernel, temporary
    ''' store and window.
    ''' </summary>
    Private ReadOnly app As OOCKernel.Application = KernelTests.StartKernel()
    Private ReadOnly form As New F_Kernel With {.BaseApp = app}
    Private ReadOnly output As New IO.StringWriter
    Private ReadOnly stdout As IO.TextWriter = Console.Out

    Public Sub New()
        form.Show()
        ' The console is redirected only after Show, so output holds just what the test itself
        ' sends to the host.
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores the console first so that anything printed while the form is disposed goes to
        ' the real output.
        Console.SetOut(stdout)
        form.Dispose()
    End Sub

    Friend Shared Sub Click(target As Control, toolbar As ToolBar, button As ToolBarButton)
        ' Calls the private toolbar handler by reflection with the toolbar and a click argument
        ' for the button, which is what a real click delivers; the lookup uses the target's
        ' runtime type, so the same helper serves F_Kernel and UC_OOCKernel.
        target.GetType.GetMethod("TB_Main_ButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {toolbar, New ToolBarButtonClickEventArgs(button)})
    End Sub

    Private Sub Click(button As ToolBarButton)
        Click(form, form.TB_Main, button)
    End Sub

    Private Function SelectNode(themeName As String, Optional externalID As Long = 0) As TreeNode
        ' Rebuilds the tree first, so the theme and object nodes can be found by their texts; an
        ' externalID of 0 selects the theme node itself, and First throws when no node matches.
        Click(form.TB_Main_ObjectsGet)
        Dim node As TreeNode = form.TREE_OoCObjects.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = themeName)
        If externalID <> 0 Then node = node.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "TORTERIOKey_" & externalID)
        form.TREE_OoCObjects.SelectedNode = node
        Return node
    End Function

    <Fact>
    Public Sub GetObjects_ListsEveryThemeWithItsObjects_AndSelectionFillsTheGrid()
        Click(form.TB_Main_ObjectsGet)
        Assert.Equal(app.Themes.Count, form.TREE_OoCObjects.Nodes.Count)
        Dim testNode As TreeNode = form.TREE_OoCObjects.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "TORTERIO_TESTPOLYGON")
        ' Object nodes are named "TORTERIOKey_" plus the external ID, listed in the order 1201,
        ' 1202, 1203.
        Assert.Equal({"TORTERIOKey_1201", "TORTERIOKey_1202", "TORTERIOKey_1203"}, testNode.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
        form.TREE_OoCObjects.SelectedNode = testNode.Nodes(1)
        ' Selecting the second child (1202) must put that very kernel object into the property
        ' grid, so Assert.Same is used rather than Equal.
        Assert.Same(KernelTests.Theme(app, 12).GeomObjects.Geom_GetByExternalID(1202), form.PG_NodeProperties.SelectedObject)
    End Sub

    <Fact>
    Public Sub DelObject_ReachesTheHostWhichRemovesIt()
        SelectNode("TORTERIO_TESTPOLYGON", 1202)
        Click(form.TB_Main_ObjectErase)
        Assert.Contains("DELETE msg", output.ToString)
        ' Host messages tag each object as [theme:externalID], here theme 12 and object 1202.
        Assert.Contains("[12:1202]", output.ToString)
        Assert.Null(KernelTests.Theme(app, 12).GeomObjects.Geom_GetByExternalID(1202))
    End Sub

    <Fact>
    Public Sub HighlightAndDraw_SendTheSelectedObjectToTheHost()
        SelectNode("TORTERIO_TESTPOLYGON", 1203)
        Click(form.TB_Main_ObjectHighlight)
        Click(form.TB_Main_Draw)
        ' Split into non-empty lines so that each host message can be matched on its own start and
        ' end.
        Dim lines As String() = output.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains(lines, Function(l) l.StartsWith("HIGHLIGHT") AndAlso l.EndsWith("1 objects [12:1203]"))
        Assert.Contains(lines, Function(l) l.StartsWith("DRAW") AndAlso l.Contains("[12:1203]"))
    End Sub

    <Fact>
    Public Sub ObjectButtons_WithoutAnObjectNode_SayWhatIsMissing()
        Click(form.TB_Main_ObjectHighlight)
        Assert.Equal("Keinen Node in Tree ausgewählt", form.TXT_Messages.Text)
        SelectNode("TORTERIO_TESTPOLYGON")
        For Each button As ToolBarButton In {form.TB_Main_ObjectErase, form.TB_Main_ObjectHighlight, form.TB_Main_Draw}
            ' Clearing the box before each click keeps the message from an earlier button from
            ' passing the check.
            form.TXT_Messages.Text = ""
            Click(button)
            Assert.Equal("Keinen Geometrie-Node in Tree ausgewählt", form.TXT_Messages.Text)
        Next
        ' An empty output proves that none of the refused actions reached the host.
        Assert.Equal("", output.ToString)
    End Sub

    <Fact>
    Public Sub LoadAndSaveTheme_WorkOnTheSelectedThemeNode()
        Click(form.TB_QueryOracle)
        Assert.Equal("Keinen Node in Tree ausgewählt", form.TXT_Messages.Text)
        SelectNode("TORTERIO_TESTPOLYGON", 1201)
        Click(form.TB_Main_WriteThemetoOracle)
        Assert.Equal("Keinen Theme-Node in Tree ausgewählt", form.TXT_Messages.Text)
        SelectNode("TORTERIO_TESTPOLYGON")
        Click(form.TB_Main_WriteThemetoOracle)
        Click(form.TB_QueryOracle)
        Assert.Contains("SAVE theme 12: 3 objects", output.ToString)
        Assert.Contains("LOAD theme 12: 3 of 3 objects added", output.ToString)
    End Sub

    <Fact>
    Public Sub Sums_AddUpTheLengthsAndNetAreasOfTheData()
        Click(form.TB_Main_GetLengthSum)
        Assert.StartsWith("Summe aller Arc's: ", form.TXT_Messages.Text)
        ' The text reads "Summe aller Arc's: value", so token 3 is the number; CDbl parses it in
        ' the current culture, the same one that formatted it.
        Assert.Equal(2140.4414214, CDbl(form.TXT_Messages.Text.Split(" "c)(3)), 6)
        Click(form.TB_Main_GetAreaSum)
        Assert.StartsWith("Summe aller Poly's: ", form.TXT_Messages.Text)
        Assert.Equal(10500.005, CDbl(form.TXT_Messages.Text.Split(" "c)(3)), 6)
    End Sub

    <Fact>
    Public Sub CenterLineAndSimilarChilds_RunOverEveryPolygon()
        Click(form.TB_Main_CenterLine)
        Click(form.TB_Main_SimilarChilds)
        ' The regex matches the negative external IDs of the new objects in theme 11, which are
        ' not fixed in advance.
        Assert.Matches("DRAW msg \d+: 1 objects \[11:-\d+\] rep 1", output.ToString)
    End Sub

    <Fact>
    Public Sub BulidTree_ShowsTheTreeFiguresOfTheTestTheme()
        Click(form.TB_Main_OrgTree)
        Dim figures As String = form.TXT_Messages.Text
        ' The average is 5 elements over 64 end nodes, 0.078125, built with ToString so the
        ' expected text uses the same decimal separator as the form.
        Assert.Contains("NodeCount:85" & vbCrLf & "ElementCount: 5" & vbCrLf & "MinElementCount: 0" & vbCrLf & "MaxElementCount: 3" & vbCrLf & "AvgElementCount: " & (5 / 64).ToString & vbCrLf & "NodeEndCount: 64", figures)
    End Sub

    <Fact>
    Public Sub BulidTree_WithoutTheTestTheme_ShowsNothing()
        ' Only the form gets the empty kernel; the fixture's app stays as it is, and Dispose still
        ' handles the form.
        form.BaseApp = New OOCKernel.Application(New OOCConfig.OOCConfigData, New Double() {0, 0, 1, 1})
        Click(form.TB_Main_OrgTree)
        Assert.Equal("", form.TXT_Messages.Text)
    End Sub

    <Fact>
    Public Sub NormDist_ShowsTheDistanceToTheLine()
        Click(form.TB_Main_NormDist)
        Assert.Equal("1", form.TXT_Messages.Text)
    End Sub

    <Fact>
    Public Sub ViewTree_ListsTheTreeCellsOfEachTheme()
        Click(form.TB_Main_ViewTree)
        Dim testNode As TreeNode = form.TREE_OoCObjects.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "TORTERIO_TESTPOLYGON")
        Assert.Equal({"200/800", "800/800", "200/200", "800/200"}, testNode.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
    End Sub

    <Fact>
    Public Sub DrawAll_DrawsEveryThemeOnce()
        ' 28 is the sum of the seven theme object counts expected in KernelTests: 12+1+3+3+1+3+5.
        Assert.Equal(28, app.Draw_All(Nothing, False, True, -1, Nothing))
        Assert.Equal(app.Themes.Count, output.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Count(Function(l) l.StartsWith("DRAW")))
    End Sub

    <Fact>
    Public Sub FakeModified_ReplacesTheOutlineAndKeepsTheAttributes()
        Dim poly As OOCGeomBase = KernelTests.Theme(app, 12).GeomObjects.Geom_GetByExternalID(1201)
        Dim atts As Collection = poly.Attributes
        ' The closed ring (0,0),(100,0),(150,150),(0,100),(0,0) gives a shoelace sum of
        ' 0+15000+15000+0 = 30000, so its area is 15000.
        app.GeomModified(Nothing, 12, 1201, KernelTests.Ring(0, 0, 100, 0, 150, 150, 0, 100, 0, 0), Nothing, False)
        Assert.Equal(15000.0, poly.Area, 6)
        Assert.Same(atts, poly.Attributes)
        Assert.Contains("[12:1201]", output.ToString)
    End Sub

    <Fact>
    Public Sub CloseAccess_DissolvesWithoutError()
        ' Passes no sender and empty arguments; the test fails only if the handler throws.
        form.GetType.GetMethod("Button2_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub KernelForm_OpensAndClosesThroughTheKernel()
        app.KernelFormShow()
        ' The fixture's own F_Kernel is also open, so the newest one in OpenForms is taken.
        Dim kernelForm As F_Kernel = System.Windows.Forms.Application.OpenForms.OfType(Of F_Kernel).Last
        Assert.Same(app, kernelForm.BaseApp)
        kernelForm.Close()
        Assert.True(kernelForm.IsDisposed)
    End Sub

    <Fact>
    Public Sub UserControl_GivesTheWindowsResults()
        Dim uc As New UC_OOCKernel With {.BaseApp = app}
        Click(uc, uc.TB_Main, uc.TB_Main_GetLengthSum)
        Click(form.TB_Main_GetLengthSum)
        ' Only the text before "(" is compared between the window's message box and the control's
        ' short output, since the two show different text after it.
        Assert.Equal(form.TXT_Messages.Text.Split("("c)(0), uc.txt_OutputShort.Text.Split("("c)(0))
        Click(uc, uc.TB_Main, uc.TB_Main_ObjectsGet)
        Assert.Equal(app.Themes.Count, uc.TREE_OoCObjects.Nodes.Count)
        Click(uc, uc.TB_Main, uc.TB_Main_NormDist)
        Assert.Equal("1", uc.txt_OutputShort.Text)
    End Sub

End Class
