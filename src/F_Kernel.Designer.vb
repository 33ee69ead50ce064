Partial Class F_Kernel
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents TB_Main As System.Windows.Forms.ToolBar

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents ImgLst_Dummy As ImageList
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TB_Main_ObjectsGet As System.Windows.Forms.ToolBarButton
    Friend WithEvents TREE_OoCObjects As System.Windows.Forms.TreeView
    Friend WithEvents PG_NodeProperties As System.Windows.Forms.PropertyGrid
    Friend WithEvents TB_Main_GetLengthSum As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_ObjectErase As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_ObjectHighlight As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_Draw As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_GetAreaSum As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_GetLengthSin As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_CenterLine As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_PolyProp As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_SimilarChilds As System.Windows.Forms.ToolBarButton
    Friend WithEvents TXT_Main_DrawAcadColorIndex As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TB_Main_FakeModified As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_OrgTree As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_NormDist As System.Windows.Forms.ToolBarButton
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents tt_test As System.Windows.Forms.ToolTip
    Friend WithEvents TB_Main_ViewTree As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_DrawAll As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_OracleLoadTheme As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_OracleSaveTheme As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_QueryOracle As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_WriteThemetoOracle As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbDissolveTheme As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_FindIslands As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_AngleSegment As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_CalcChilds As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_PolyByPoint As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_ChildIslands As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_BPLUeb_Test As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_SMALL_AREAS As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_ComareThemes As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Comp_themes As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_SplitByTmpTheme As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents TXT_Messages As System.Windows.Forms.TextBox
    Friend WithEvents Button2 As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.TREE_OoCObjects = New System.Windows.Forms.TreeView
        Me.TB_Main = New System.Windows.Forms.ToolBar
        Me.TB_Main_ObjectsGet = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_GetLengthSum = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_ObjectErase = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_ObjectHighlight = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_Draw = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_GetAreaSum = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_GetLengthSin = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_CenterLine = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_PolyProp = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_SimilarChilds = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_FakeModified = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_OrgTree = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_NormDist = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_ViewTree = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_DrawAll = New System.Windows.Forms.ToolBarButton
        Me.TB_QueryOracle = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_WriteThemetoOracle = New System.Windows.Forms.ToolBarButton
        Me.tbDissolveTheme = New System.Windows.Forms.ToolBarButton
        Me.TB_Main_FindIslands = New System.Windows.Forms.ToolBarButton
        Me.TB_AngleSegment = New System.Windows.Forms.ToolBarButton
        Me.TB_CalcChilds = New System.Windows.Forms.ToolBarButton
        Me.TB_PolyByPoint = New System.Windows.Forms.ToolBarButton
        Me.TB_ChildIslands = New System.Windows.Forms.ToolBarButton
        Me.TB_BPLUeb_Test = New System.Windows.Forms.ToolBarButton
        Me.TB_SMALL_AREAS = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton1 = New System.Windows.Forms.ToolBarButton
        Me.TB_SplitByTmpTheme = New System.Windows.Forms.ToolBarButton
        Me.ImgLst_Dummy = New System.Windows.Forms.ImageList(Me.components)
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.PG_NodeProperties = New System.Windows.Forms.PropertyGrid
        Me.TXT_Main_DrawAcadColorIndex = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.tt_test = New System.Windows.Forms.ToolTip(Me.components)
        Me.TXT_Messages = New System.Windows.Forms.TextBox
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TREE_OoCObjects
        '
        Me.TREE_OoCObjects.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TREE_OoCObjects.Dock = System.Windows.Forms.DockStyle.Left
        Me.TREE_OoCObjects.Location = New System.Drawing.Point(0, 0)
        Me.TREE_OoCObjects.Name = "TREE_OoCObjects"
        Me.TREE_OoCObjects.Size = New System.Drawing.Size(240, 595)
        Me.TREE_OoCObjects.TabIndex = 0
        '
        'TB_Main
        '
        Me.TB_Main.AutoSize = False
        Me.TB_Main.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_Main.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.TB_Main_ObjectsGet, Me.TB_Main_GetLengthSum, Me.TB_Main_ObjectErase, Me.TB_Main_ObjectHighlight, Me.TB_Main_Draw, Me.TB_Main_GetAreaSum, Me.TB_Main_GetLengthSin, Me.TB_Main_CenterLine, Me.TB_Main_PolyProp, Me.TB_Main_SimilarChilds, Me.TB_Main_FakeModified, Me.TB_Main_OrgTree, Me.TB_Main_NormDist, Me.TB_Main_ViewTree, Me.TB_Main_DrawAll, Me.TB_QueryOracle, Me.TB_Main_WriteThemetoOracle, Me.tbDissolveTheme, Me.TB_Main_FindIslands, Me.TB_AngleSegment, Me.TB_CalcChilds, Me.TB_PolyByPoint, Me.TB_ChildIslands, Me.TB_BPLUeb_Test, Me.TB_SMALL_AREAS, Me.ToolBarButton1, Me.TB_SplitByTmpTheme})
        Me.TB_Main.ButtonSize = New System.Drawing.Size(120, 18)
        Me.TB_Main.Dock = System.Windows.Forms.DockStyle.Right
        Me.TB_Main.DropDownArrows = True
        Me.TB_Main.ImageList = Me.ImgLst_Dummy
        Me.TB_Main.Location = New System.Drawing.Point(871, 0)
        Me.TB_Main.Name = "TB_Main"
        Me.TB_Main.ShowToolTips = True
        Me.TB_Main.Size = New System.Drawing.Size(122, 595)
        Me.TB_Main.TabIndex = 2
        Me.TB_Main.TextAlign = System.Windows.Forms.ToolBarTextAlign.Right
        '
        'TB_Main_ObjectsGet
        '
        Me.TB_Main_ObjectsGet.Name = "TB_Main_ObjectsGet"
        Me.TB_Main_ObjectsGet.Text = "Get Objects"
        '
        'TB_Main_GetLengthSum
        '
        Me.TB_Main_GetLengthSum.Name = "TB_Main_GetLengthSum"
        Me.TB_Main_GetLengthSum.Text = "Summe Länge"
        '
        'TB_Main_ObjectErase
        '
        Me.TB_Main_ObjectErase.Name = "TB_Main_ObjectErase"
        Me.TB_Main_ObjectErase.Text = "Del Object"
        '
        'TB_Main_ObjectHighlight
        '
        Me.TB_Main_ObjectHighlight.Name = "TB_Main_ObjectHighlight"
        Me.TB_Main_ObjectHighlight.Text = "Highlight Object"
        '
        'TB_Main_Draw
        '
        Me.TB_Main_Draw.Name = "TB_Main_Draw"
        Me.TB_Main_Draw.Text = "Draw Object"
        '
        'TB_Main_GetAreaSum
        '
        Me.TB_Main_GetAreaSum.Name = "TB_Main_GetAreaSum"
        Me.TB_Main_GetAreaSum.Text = "Summe Fläche"
        '
        'TB_Main_GetLengthSin
        '
        Me.TB_Main_GetLengthSin.Name = "TB_Main_GetLengthSin"
        Me.TB_Main_GetLengthSin.Text = "Summe Länge"
        '
        'TB_Main_CenterLine
        '
        Me.TB_Main_CenterLine.Name = "TB_Main_CenterLine"
        Me.TB_Main_CenterLine.Text = "Mittellinie"
        '
        'TB_Main_PolyProp
        '
        Me.TB_Main_PolyProp.Name = "TB_Main_PolyProp"
        Me.TB_Main_PolyProp.Text = "PolyProp"
        '
        'TB_Main_SimilarChilds
        '
        Me.TB_Main_SimilarChilds.Name = "TB_Main_SimilarChilds"
        Me.TB_Main_SimilarChilds.Text = "SimilarChilds"
        '
        'TB_Main_FakeModified
        '
        Me.TB_Main_FakeModified.Name = "TB_Main_FakeModified"
        Me.TB_Main_FakeModified.Text = "FakeModified"
        '
        'TB_Main_OrgTree
        '
        Me.TB_Main_OrgTree.Name = "TB_Main_OrgTree"
        Me.TB_Main_OrgTree.Text = "BulidTree"
        '
        'TB_Main_NormDist
        '
        Me.TB_Main_NormDist.Name = "TB_Main_NormDist"
        Me.TB_Main_NormDist.Text = "NormDist"
        '
        'TB_Main_ViewTree
        '
        Me.TB_Main_ViewTree.Name = "TB_Main_ViewTree"
        Me.TB_Main_ViewTree.Text = "View Tree"
        '
        'TB_Main_DrawAll
        '
        Me.TB_Main_DrawAll.Name = "TB_Main_DrawAll"
        Me.TB_Main_DrawAll.Text = "Alles Zeichnen"
        '
        'TB_QueryOracle
        '
        Me.TB_QueryOracle.Name = "TB_QueryOracle"
        Me.TB_QueryOracle.Text = "Load Theme"
        '
        'TB_Main_WriteThemetoOracle
        '
        Me.TB_Main_WriteThemetoOracle.Name = "TB_Main_WriteThemetoOracle"
        Me.TB_Main_WriteThemetoOracle.Text = "Save Theme"
        '
        'tbDissolveTheme
        '
        Me.tbDissolveTheme.Name = "tbDissolveTheme"
        Me.tbDissolveTheme.Text = "Dissolve"
        '
        'TB_Main_FindIslands
        '
        Me.TB_Main_FindIslands.Name = "TB_Main_FindIslands"
        Me.TB_Main_FindIslands.Text = "Inseln Suchen"
        '
        'TB_AngleSegment
        '
        Me.TB_AngleSegment.Name = "TB_AngleSegment"
        Me.TB_AngleSegment.Text = "Segment Angle"
        '
        'TB_CalcChilds
        '
        Me.TB_CalcChilds.Name = "TB_CalcChilds"
        Me.TB_CalcChilds.Text = "Cilds+ Parents rechnen"
        '
        'TB_PolyByPoint
        '
        Me.TB_PolyByPoint.Name = "TB_PolyByPoint"
        Me.TB_PolyByPoint.Text = "Fläche zu Punkt"
        '
        'TB_ChildIslands
        '
        Me.TB_ChildIslands.Name = "TB_ChildIslands"
        Me.TB_ChildIslands.Text = "Child Islands"
        '
        'TB_BPLUeb_Test
        '
        Me.TB_BPLUeb_Test.Name = "TB_BPLUeb_Test"
        Me.TB_BPLUeb_Test.Text = "BPL Uebersicht Check"
        '
        'TB_SMALL_AREAS
        '
        Me.TB_SMALL_AREAS.Name = "TB_SMALL_AREAS"
        Me.TB_SMALL_AREAS.Text = "Kleine Flächen finden"
        '
        'ToolBarButton1
        '
        Me.ToolBarButton1.Name = "ToolBarButton1"
        Me.ToolBarButton1.Text = "Themen vergleichen"
        '
        'TB_SplitByTmpTheme
        '
        Me.TB_SplitByTmpTheme.Name = "TB_SplitByTmpTheme"
        Me.TB_SplitByTmpTheme.Text = "TempThema schneiden"
        '
        'ImgLst_Dummy
        '
        Me.ImgLst_Dummy.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImgLst_Dummy.ImageSize = New System.Drawing.Size(1, 1)
        Me.ImgLst_Dummy.TransparentColor = System.Drawing.Color.Transparent
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(240, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 595)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.PG_NodeProperties)
        Me.Panel1.Controls.Add(Me.TXT_Messages)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(243, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(628, 595)
        Me.Panel1.TabIndex = 5
        '
        'PG_NodeProperties
        '
        Me.PG_NodeProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_NodeProperties.LineColor = System.Drawing.SystemColors.ScrollBar
        Me.PG_NodeProperties.Location = New System.Drawing.Point(0, 0)
        Me.PG_NodeProperties.Name = "PG_NodeProperties"
        Me.PG_NodeProperties.Size = New System.Drawing.Size(626, 573)
        Me.PG_NodeProperties.TabIndex = 5
        '
        'TXT_Main_DrawAcadColorIndex
        '
        Me.TXT_Main_DrawAcadColorIndex.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_Main_DrawAcadColorIndex.Location = New System.Drawing.Point(905, 556)
        Me.TXT_Main_DrawAcadColorIndex.Name = "TXT_Main_DrawAcadColorIndex"
        Me.TXT_Main_DrawAcadColorIndex.Size = New System.Drawing.Size(80, 20)
        Me.TXT_Main_DrawAcadColorIndex.TabIndex = 6
        Me.TXT_Main_DrawAcadColorIndex.Text = "1"
        Me.TXT_Main_DrawAcadColorIndex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(949, 497)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 16)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "ACI:"
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(905, 516)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 16)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "OpenAccess"
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.Location = New System.Drawing.Point(905, 532)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(80, 16)
        Me.Button2.TabIndex = 9
        Me.Button2.Text = "CloseAccess"
        '
        'TXT_Messages
        '
        Me.TXT_Messages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_Messages.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TXT_Messages.Location = New System.Drawing.Point(0, 573)
        Me.TXT_Messages.Name = "TXT_Messages"
        Me.TXT_Messages.Size = New System.Drawing.Size(626, 20)
        Me.TXT_Messages.TabIndex = 6
        '
        'F_Kernel
        '
        Me.ClientSize = New System.Drawing.Size(993, 595)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TXT_Main_DrawAcadColorIndex)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.TREE_OoCObjects)
        Me.Controls.Add(Me.TB_Main)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "F_Kernel"
        Me.Text = "OOCKernel TestForm"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
