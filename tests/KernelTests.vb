Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Xunit

Public Class KernelTests

    Friend Shared Function Ring(ParamArray xy As Double()) As TORTERIOArray
        Dim r As New TORTERIOArray
        For i As Integer = 0 To xy.Length - 1 Step 2
            r.Add(New OOCGeomBaseXYZR(xy(i), xy(i + 1), 0))
        Next
        Return r
    End Function

    <Fact>
    Public Sub GeomAdd_PolygonReportsItsArea()
        Dim cfg As New OOCConfigData
        Dim th As New OOCConfigData.OOCTheme With {.ID = 7, .Name = "P", .DefThemeTypeVID = 3, .IsGisControlled = True}
        cfg.OOCThemeColl.Add(th)
        Dim app As New Application(cfg, New Double() {-1000, -1000, 1000, 1000})
        app.InitializeValues()
        Dim n As Integer = app.GeomAdd(New OOCKernelMessage, 7, 101, Ring(0, 0, 10, 0, 10, 5, 0, 5), New Collection)
        Assert.Equal(1, n)
        Dim theme As cOOCTheme = TORTERIOArray.Theme_GetByID(app.Themes, 7)
        Assert.Equal(50.0, CType(theme.GeomObjects(0), OOCGeomBase).Area, 6)
    End Sub

End Class
