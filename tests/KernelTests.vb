Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Xunit

' The kernel works on one global instance (M_Math.MABaseApp), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Kernel-level tests, plus shared helpers that build rings and attribute collections, start a
''' kernel on a private copy of the settings, capture console output and look up themes, geometries
''' and attribute values; WindowTests reuses these helpers.
''' </summary>
Public Class KernelTests

    ''' <summary>
    ''' Reads the arguments as x,y pairs with z set to 0, so an odd count fails at xy(i + 1); for
    ''' example, Ring(0, 0, 10, 0) gives two points.
    ''' </summary>
    Friend Shared Function Ring(ParamArray xy As Double()) As TORTERIOArray
        Dim r As New TORTERIOArray
        For i As Integer = 0 To xy.Length - 1 Step 2
            r.Add(New OOCGeomBaseXYZR(xy(i), xy(i + 1), 0))
        Next
        Return r
    End Function

    <Fact>
    Public Sub GeomAdd_PolygonReportsItsArea()
        ' Builds the kernel by hand from a single theme with ID 7 and numeric bounds instead of
        ' from the settings file, so only this theme exists.
        Dim cfg As New OOCConfigData
        Dim th As New OOCConfigData.OOCTheme With {.ID = 7, .Name = "P", .DefThemeTypeVID = 3, .IsGisControlled = True}
        cfg.OOCThemeColl.Add(th)
        Dim app As New Application(cfg, New Double() {-1000, -1000, 1000, 1000})
        app.InitializeValues()
        ' The four corners (0,0), (10,0), (10,5), (0,5) form a 10 by 5 rectangle, so the area
        ' check below expects 50, to 6 decimal places, for external ID 101.
        Dim n As Integer = app.GeomAdd(New OOCKernelMessage, 7, 101, Ring(0, 0, 10, 0, 10, 5, 0, 5), New Collection)
        Assert.Equal(1, n)
        Dim theme As cOOCTheme = TORTERIOArray.Theme_GetByID(app.Themes, 7)
        Assert.Equal(50.0, CType(theme.GeomObjects(0), OOCGeomBase).Area, 6)
    End Sub

    ''' <summary>A kernel started as the program starts it, on a copy of the shipped settings and theme store.</summary>
    Friend Shared Function StartKernel() As Application
        ' A new GUID-named folder on each call keeps one test's saves and edits out of the shipped
        ' files and out of every other test's kernel.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ooc" & Guid.NewGuid.ToString("N"))
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "ThemeStore"))
        IO.File.Copy(IO.Path.Combine(bin, "TORTERIOOOC.settings.xml"), IO.Path.Combine(dir, "TORTERIOOOC.settings.xml"))
        ' GetFiles is not recursive, so only files directly inside ThemeStore are copied.
        For Each f As String In IO.Directory.GetFiles(IO.Path.Combine(bin, "ThemeStore"))
            IO.File.Copy(f, IO.Path.Combine(dir, "ThemeStore", IO.Path.GetFileName(f)))
        Next
        ' The kernel is started from the copied settings file, not the one next to the test
        ' binaries.
        Return M_Start.StartKernel(IO.Path.Combine(dir, "TORTERIOOOC.settings.xml"))
    End Function

    ''' <summary>
    ''' Reads the arguments as name,value pairs and stores each attribute under its own Key, so a
    ''' repeated name makes Collection.Add throw.
    ''' </summary>
    Friend Shared Function Atts(ParamArray nameValue As String()) As Collection
        Dim c As New Collection
        For i As Integer = 0 To nameValue.Length - 1 Step 2
            Dim a As New TORTERIOAttribute(nameValue(i), nameValue(i + 1))
            c.Add(a, a.Key)
        Next
        Return c
    End Function

    ''' <summary>Runs Job and returns what the CAD-host stand-in printed meanwhile.</summary>
    Friend Shared Function HostOutput(ByVal Job As Action) As String
        ' Console.Out is global, which is one reason the tests run one at a time.
        Dim old As IO.TextWriter = Console.Out
        Dim sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            Job()
        Finally
            ' Restoring the writer in Finally keeps a failing job from leaving the console
            ' redirected for later tests.
            Console.SetOut(old)
        End Try
        Return sw.ToString
    End Function

    Friend Shared Function Geom(app As Application, themeID As Integer, id As Long) As OOCGeomBase
        ' Returns whatever Geom_GetByExternalID gives for an unknown ID; WindowTests relies on
        ' that being Nothing after a delete.
        Return Theme(app, themeID).GeomObjects.Geom_GetByExternalID(id)
    End Function

    Friend Shared Function Att(g As OOCGeomBase, name As String) As String
        ' Attribute keys carry the "TORTERIOKey_" prefix, so callers pass only the bare name.
        Return CStr(CType(g.Attributes("TORTERIOKey_" & name), TORTERIOAttribute).Value)
    End Function

    Friend Shared Function Theme(app As Application, id As Integer) As cOOCTheme
        Return TORTERIOArray.Theme_GetByID(app.Themes, id)
    End Function

    <Fact>
    Public Sub Start_LoadsEveryConfiguredThemeWithItsObjects()
        Dim app As Application = StartKernel()
        ' Maps each theme ID to its expected object count; comparing Themes.Count first makes sure
        ' no theme is loaded beyond these seven.
        Dim expected As New Dictionary(Of Integer, Integer) From {{4000001, 12}, {4000650, 1}, {3010000, 3}, {12, 3}, {11, 1}, {13, 3}, {4000100, 5}}
        Assert.Equal(expected.Count, app.Themes.Count)
        For Each kv In expected
            Assert.Equal(kv.Value, Theme(app, kv.Key).GeomObjects.Count)
        Next
        Assert.NotNull(Theme(app, 4000001).GeomObjects.Geom_GetByExternalID(1041))
        Assert.Equal("400065001", CType(Theme(app, 4000650).StandardValCol("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value)
    End Sub

    <Fact>
    Public Sub SaveThenLoad_RoundTripsAThemeThroughTheStore()
        Dim app As Application = StartKernel()
        Dim th As cOOCTheme = Theme(app, 12)
        ' The same theme instance is saved, emptied and reloaded, so the checks below show the
        ' objects came back into it rather than into a new theme.
        app.EventStarter_OracleSaveTheme(th)
        app.Empty_Theme(Nothing, 12, False)
        Assert.Equal(0, th.GeomObjects.Count)
        app.eventstarter_OracleLoadTheme(th)
        Assert.Equal(3, th.GeomObjects.Count)
        Dim poly As OOCGeomBase = th.GeomObjects.Geom_GetByExternalID(1202)
        ' 200 is the area the stored polygon 1202 must still report after the round trip.
        Assert.Equal(200.0, poly.Area, 6)
        Assert.Equal("t1202.dwg", CType(poly.Attributes("TORTERIOKey_FileNameLocal"), TORTERIOAttribute).Value)
    End Sub

End Class
