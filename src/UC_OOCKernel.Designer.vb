<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCKernel
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TREE_OoCObjects = New System.Windows.Forms.TreeView()
        Me.PG_NodeProperties = New System.Windows.Forms.PropertyGrid()
        Me.TB_Main = New System.Windows.Forms.ToolBar()
        Me.TB_Main_ObjectsGet = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_GetLengthSum = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_ObjectErase = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_ObjectHighlight = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_Draw = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_GetAreaSum = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_GetLengthSin = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_CenterLine = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_PolyProp = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_SimilarChilds = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_FakeModified = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_OrgTree = New System.Windows.Forms.ToolBarButton()
        Me.TB_Main_NormDist = New System.Windows.Forms.ToolBarButton()
        Me.txt_OutputShort = New System.Windows.Forms.TextBox()
        Me.txt_OutputLong = New System.Windows.Forms.TextBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TREE_OoCObjects)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.PG_NodeProperties)
        Me.SplitContainer1.Size = New System.Drawing.Size(735, 603)
        Me.SplitContainer1.SplitterDistance = 207
        Me.SplitContainer1.TabIndex = 8
        Me.SplitContainer1.Text = "SplitContainer1"
        '
        'TREE_OoCObjects
        '
        Me.TREE_OoCObjects.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TREE_OoCObjects.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TREE_OoCObjects.Location = New System.Drawing.Point(3, 3)
        Me.TREE_OoCObjects.Name = "TREE_OoCObjects"
        Me.TREE_OoCObjects.Size = New System.Drawing.Size(201, 597)
        Me.TREE_OoCObjects.TabIndex = 8
        '
        'PG_NodeProperties
        '
        Me.PG_NodeProperties.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.PG_NodeProperties.LineColor = System.Drawing.SystemColors.ScrollBar
        Me.PG_NodeProperties.Location = New System.Drawing.Point(3, 3)
        Me.PG_NodeProperties.Name = "PG_NodeProperties"
        Me.PG_NodeProperties.Size = New System.Drawing.Size(518, 597)
        Me.PG_NodeProperties.TabIndex = 7
        '
        'TB_Main
        '
        Me.TB_Main.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TB_Main.AutoSize = False
        Me.TB_Main.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_Main.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.TB_Main_ObjectsGet, Me.TB_Main_GetLengthSum, Me.TB_Main_ObjectErase, Me.TB_Main_ObjectHighlight, Me.TB_Main_Draw, Me.TB_Main_GetAreaSum, Me.TB_Main_GetLengthSin, Me.TB_Main_CenterLine, Me.TB_Main_PolyProp, Me.TB_Main_SimilarChilds, Me.TB_Main_FakeModified, Me.TB_Main_OrgTree, Me.TB_Main_NormDist})
        Me.TB_Main.ButtonSize = New System.Drawing.Size(120, 18)
        Me.TB_Main.Dock = System.Windows.Forms.DockStyle.None
        Me.TB_Main.DropDownArrows = True
        Me.TB_Main.Location = New System.Drawing.Point(744, 0)
        Me.TB_Main.Name = "TB_Main"
        Me.TB_Main.ShowToolTips = True
        Me.TB_Main.Size = New System.Drawing.Size(119, 603)
        Me.TB_Main.TabIndex = 9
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
        'txt_OutputShort
        '
        Me.txt_OutputShort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_OutputShort.Enabled = False
        Me.txt_OutputShort.Location = New System.Drawing.Point(744, 609)
        Me.txt_OutputShort.Name = "txt_OutputShort"
        Me.txt_OutputShort.Size = New System.Drawing.Size(119, 20)
        Me.txt_OutputShort.TabIndex = 10
        '
        'txt_OutputLong
        '
        Me.txt_OutputLong.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_OutputLong.Enabled = False
        Me.txt_OutputLong.Location = New System.Drawing.Point(6, 609)
        Me.txt_OutputLong.Name = "txt_OutputLong"
        Me.txt_OutputLong.Size = New System.Drawing.Size(732, 20)
        Me.txt_OutputLong.TabIndex = 11
        '
        'UC_OOCKernel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txt_OutputLong)
        Me.Controls.Add(Me.txt_OutputShort)
        Me.Controls.Add(Me.TB_Main)
        Me.Controls.Add(Me.SplitContainer1)
        Me.MinimumSize = New System.Drawing.Size(295, 327)
        Me.Name = "UC_OOCKernel"
        Me.Size = New System.Drawing.Size(866, 635)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TREE_OoCObjects As System.Windows.Forms.TreeView
    Friend WithEvents PG_NodeProperties As System.Windows.Forms.PropertyGrid
    Friend WithEvents TB_Main As System.Windows.Forms.ToolBar
    Friend WithEvents TB_Main_ObjectsGet As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_GetLengthSum As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_ObjectErase As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_ObjectHighlight As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_Draw As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_GetAreaSum As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_GetLengthSin As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_CenterLine As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_PolyProp As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_SimilarChilds As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_FakeModified As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_OrgTree As System.Windows.Forms.ToolBarButton
    Friend WithEvents TB_Main_NormDist As System.Windows.Forms.ToolBarButton
    Friend WithEvents txt_OutputShort As System.Windows.Forms.TextBox
    Friend WithEvents txt_OutputLong As System.Windows.Forms.TextBox

End Class
