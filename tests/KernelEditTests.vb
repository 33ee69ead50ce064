Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Xunit

''' <summary>
''' Kernel jobs K1-K24: the calls the CAD host makes on the kernel, on a kernel started as the
''' program starts it; own input lies in the free part of the drawing (x 700 and more).
''' </summary>
Public Class KernelEditTests

#Region "Helpers"
    ''' <summary>
    ''' Delegates to KernelTests.Ring, so every ring built here has the same point type and layout
    ''' as the rings the shared test setup uses.
    ''' </summary>
    Private Shared Function Ring(ParamArray xy As Double()) As TORTERIOArray
        Return KernelTests.Ring(xy)
    End Function

    ''' <summary>Vertices with bulges: x, y, bulge, x, y, bulge, ...</summary>
    Private Shared Function BRing(ParamArray xyb As Double()) As TORTERIOArray
        ' Reads the flat list three numbers at a time. A length that is not a multiple of three
        ' fails at xyb(i + 2) with an index error instead of dropping the tail.
        Dim r As New TORTERIOArray
        For i As Integer = 0 To xyb.Length - 1 Step 3
            ' The fifth constructor argument is the bulge of the segment that starts at this
            ' vertex. BRing(900, 0, 0.5, 910, 0, 0) gives one arc from (900,0) to (910,0), and the
            ' last vertex carries bulge 0.
            r.Add(New OOCGeomBaseXYZR(xyb(i), xyb(i + 1), 0, 0, xyb(i + 2)))
        Next
        Return r
    End Function


    ''' <summary>A list that keeps Nothing entries in place (Add drops them).</summary>
    Private Shared Function Arr(ParamArray items As Object()) As TORTERIOArray
        ' Batch calls pair their parallel lists by index, so a Nothing entry must keep its slot.
        ' Otherwise the outline or attribute set meant for the third object would shift onto the
        ' second.
        Dim a As New TORTERIOArray
        For Each item As Object In items
            a.Insert(a.Count, item)
        Next
        Return a
    End Function

    Private Shared Function Pnt(x As Double, y As Double) As OOCGeomBaseXYZR
        Return New OOCGeomBaseXYZR(x, y, 0)
    End Function


    ''' <summary>What the kernel logs (stderr) while the action runs.</summary>
    Private Shared Function Log(a As Action) As String
        ' Keeps the current error writer so it can be put back after the action. Later tests and
        ' the test runner then still write to the real stderr.
        Dim old As IO.TextWriter = Console.Error
        Dim sw As New IO.StringWriter
        ' From here on, everything the kernel writes to Console.Error goes into the StringWriter
        ' instead.
        Console.SetError(sw)
        Try
            a()
        Finally
            ' Runs in Finally, so stderr is restored even when the action throws. In that case the
            ' exception leaves the helper and nothing is returned.
            Console.SetError(old)
        End Try
        Return sw.ToString
    End Function

    ''' <summary>
    ''' Start-up runs inside KernelTests.HostOutput, and the text it returns is dropped. Draw output
    ''' from loading the drawing therefore never reaches the strings that a test later captures for
    ''' its own calls.
    ''' </summary>
    Private Shared Function Start() As Application
        Dim app As Application = Nothing
        KernelTests.HostOutput(Sub() app = KernelTests.StartKernel())
        Return app
    End Function

    Private Shared Function IDs(a As TORTERIOArray) As String
        ' A Nothing list gives the text "Nothing" and an empty list gives "". K20 relies on this
        ' to tell a method that answers Nothing from one that answers an empty list.
        If a Is Nothing Then Return "Nothing"
        ' Every entry is cast to OOCGeomBase, so the helper suits lists of geometry or labels. An
        ' entry of any other type throws InvalidCastException.
        Return String.Join(",", a.ToArray.Select(Function(o) CType(o, OOCGeomBase).ExternalID.ToString))
    End Function

    Private Shared Function XY(a As TORTERIOArray) As String
        ' Joins X and Y with the string & operator, which formats numbers in the current culture.
        ' The tests only compare whole-number coordinates, so the decimal separator never appears
        ' in an expected string.
        Return String.Join(" ", a.ToArray.Select(Function(o) CType(o, OOCGeomBaseXYZR).X & "," & CType(o, OOCGeomBaseXYZR).Y))
    End Function

    ''' <summary>Objects of the theme whose box lies in the window (own input only).</summary>
    Private Shared Function InWindow(th As cOOCTheme, x1 As Double, x2 As Double) As List(Of OOCGeomPoly)
        ' Casts every object of the theme to OOCGeomPoly, so a theme holding another kind of
        ' object would throw. Only X is tested: an object is kept when its lower extent is at or
        ' right of x1 and its upper extent is at or left of x2. The Y range is ignored, which is
        ' why the tests place their own input at x 700 and beyond.
        Return th.GeomObjects.ToArray.Cast(Of OOCGeomPoly).Where(Function(p) CType(p.Extents(0), OOCGeomBaseXYZR).X >= x1 AndAlso CType(p.Extents(1), OOCGeomBaseXYZR).X <= x2).ToList
    End Function

    ''' <summary>Overlap of the pieces, counted on 1x1 cells: 0 when no cell lies in two pieces.</summary>
    Private Shared Function Overlap(polys As List(Of OOCGeomPoly), x1 As Integer, x2 As Integer, y1 As Integer, y2 As Integer) As Integer
        ' Counts, for each sample cell, every piece after the first that contains it. A cell
        ' covered by three pieces adds 2, and a cell covered by one piece or none adds 0.
        Dim n As Integer = 0
        For x As Integer = x1 To x2 - 1
            For y As Integer = y1 To y2 - 1
                ' Samples the cell centre at x + 0.5, y + 0.5. Edges on whole coordinates never
                ' pass through a sample, and K9 shows that PointInArea returns 1 for boundary
                ' points as well.
                Dim c As OOCGeomBaseXYZR = Pnt(x + 0.5, y + 0.5)
                ' Queries every piece for every cell, so the cost grows with the window area times
                ' the number of pieces. Windows are kept to a few hundred cells.
                Dim hits As Integer = polys.Where(Function(p) M_Math.PointInArea(c, p.Vertizes) = 1).Count
                If hits > 1 Then n += hits - 1
            Next
        Next
        Return n
    End Function
#End Region

#Region "K1-K8 set up and wiring"
    <Fact>
    Public Sub K1_CreateInitialiseActivateDispose()
        Dim app As Application = Start()
        ' Seven themes exist after start-up, and the first two IDs handed out are 3 and 4. K19
        ' depends on the same counter: a label added with ID 0 on a fresh kernel becomes 3.
        Assert.True(app.IsInitialized)
        Assert.Equal(7, app.Themes.Count)
        Assert.Equal(3L, app.GetNewObjID)
        Assert.Equal(4L, app.GetNewObjID)
        ' Constructing a second Application makes it M_Math.MABaseApp. Activate must be called to
        ' point the shared base back at the first kernel.
        Dim other As New Application(New OOCConfigData, New Double() {0, 0, 1, 1})
        Assert.Same(other, M_Math.MABaseApp)
        app.Activate()
        Assert.Same(app, M_Math.MABaseApp)
        ' Dispose reports success on stderr, so the success message is read through Log.
        ' Afterwards Themes is Nothing, and the kernel cannot be used again.
        Assert.Contains("Kernel.dispose was sucessfull.", Log(Sub() app.Dispose()))
        Assert.Null(app.Themes)
    End Sub

    <Fact>
    Public Sub K2_RegisterAndLookUpThemes()
        Dim app As Application = Start()
        ' ThemeAdd returns 0 for a new theme. ID 50 is given the key "TORTERIOKey_" followed by
        ' the ID, as the Key assertion below shows.
        Assert.Equal(0, app.ThemeAdd(New OOCKernelMessage, 50, "Neu", "d", "g", 3, New Double() {0, 0, 1000, 1000}, "L", -1, Nothing))
        Dim r As Integer
        ' "Zwei" is a theme name from the loaded drawing. A second theme with that name is refused
        ' with -1 and a stderr message, even though its ID differs.
        Assert.Contains("Theme Zwei allready in List!", Log(Sub() r = app.ThemeAdd(New OOCKernelMessage, 50, "Zwei", "d", "g", 3, New Double() {0, 0, 1, 1}, "L", -1, Nothing)))
        Assert.Equal(-1, r)
        Dim th As cOOCTheme = TORTERIOArray.Theme_GetByID(app.Themes, 50)
        Assert.Equal("TORTERIOKey_50", th.Key)
        ' The name lookup ignores case, so "NEU" finds the theme registered as "Neu".
        Assert.Same(th, app.Themes.Theme_GetByName("NEU"))
        Assert.Same(th, app.Themes.Theme_GetByKey("TORTERIOKey_50"))
        ' Theme_GetByExtenalID looks up the theme that owns geometry 1041, which is 4000001, not a
        ' theme numbered 1041.
        Assert.Equal(4000001, app.Themes.Theme_GetByExtenalID(1041).ID)
        Assert.Null(TORTERIOArray.Theme_GetByID(app.Themes, 51))
    End Sub

    ''' <summary>A removed theme stayed in the key and name tables, ChangeKey skipped themes and threw on a list without tree.</summary>
    <Fact>
    Public Sub K2_Fault_RemoveAndChangeKeyKeepTheKeyTablesInStep()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 12)
        ' After Remove, the theme can be found by neither ID nor name. Re-adding the same ID and
        ' name must then succeed with 0, which works only if the key and name tables dropped the
        ' old entry.
        app.Themes.Remove(th)
        Assert.Null(KernelTests.Theme(app, 12))
        Assert.Null(app.Themes.Theme_GetByName(th.Name))
        Assert.Equal(0, app.ThemeAdd(New OOCKernelMessage, 12, th.Name, "d", "g", 3, New Double() {0, 0, 1000, 1000}, "L", -1, Nothing))
        Assert.Same(KernelTests.Theme(app, 12), app.Themes.Theme_GetByName(th.Name))
        ' ChangeKey moves theme 13 to the new key, and the old key no longer resolves.
        app.Themes.ChangeKey("TORTERIOKey_13", "TORTERIOKey_99")
        Assert.Equal(13, app.Themes.Theme_GetByKey("TORTERIOKey_99").ID)
        Assert.Null(app.Themes.Theme_GetByKey("TORTERIOKey_13"))
        ' A list built with From has no lookup tree behind it. ChangeKey must still work on it,
        ' and the renamed entry's ExternalID follows the new key: 5 becomes 6.
        Dim list As New TORTERIOArray From {New OOCGeomPoly(Nothing, 5, Ring(0, 0, 1, 0, 1, 1), Nothing, 0)}
        list.ChangeKey("TORTERIOKey_5", "TORTERIOKey_6")
        Assert.Equal(6L, list.Geom_GetByKey("TORTERIOKey_6").ExternalID)
    End Sub

    <Fact>
    Public Sub K3_KernelSwitches()
        Dim app As Application = Start()
        ' The setter clamps to the range 0.001 to 1. -2 becomes 0.001, 1.5 becomes 1.0, and 0.4
        ' passes unchanged.
        app.SegmentPolyAngleSpeed = -2
        Assert.Equal(0.001, app.SegmentPolyAngleSpeed)
        app.SegmentPolyAngleSpeed = 1.5
        Assert.Equal(1.0, app.SegmentPolyAngleSpeed)
        app.SegmentPolyAngleSpeed = 0.4
        Assert.Equal(0.4, app.SegmentPolyAngleSpeed)
        ' Drawing off: no event, the flags count as drawn.
        app.GeomDrawEnable = False
        KernelTests.Geom(app, 12, 1201).IsNew = True
        ' With drawing off, Draw_ID sends nothing to the host, yet it still clears IsNew as if the
        ' object had been drawn.
        Assert.Equal("", KernelTests.HostOutput(Sub() app.Draw_ID(New OOCKernelMessage, 12, 1201L, True, True)))
        Assert.False(KernelTests.Geom(app, 12, 1201).IsNew)
        app.GeomDrawEnable = True
        ' Modification off: the ID stays; self-cut off: a self-touching ring stays one object.
        app.GeomModifyEnable = False
        ' With modification off, the object keeps its host ID 8001. With modification on, K9 shows
        ' cut pieces getting negative IDs.
        app.GeomAdd(New OOCKernelMessage, 4000001, 8001, Ring(700, 0, 710, 0, 710, 10, 700, 10), New Collection)
        Assert.NotNull(KernelTests.Geom(app, 4000001, 8001))
        app.GeomModifyEnable = True
        app.DoSelfCut = False
        ' With DoSelfCut off, the return value counts one object for a ring whose vertex (805,0)
        ' lies on its own first edge. K9 shows the same ring split into areas 25 and 50 when
        ' self-cut is on.
        Assert.Equal(1, app.GeomAdd(New OOCKernelMessage, 12, 8002, Ring(800, 0, 810, 0, 810, 10, 805, 10, 805, 0, 805, -5, 800, -5), New Collection))
        ' A coarser MaxBulgeDist gives fewer points on the same arc.
        app.MaxBulgeDist = 0.5
        ' Chord 10 with bulge 0.5 gives an arc height of 0.5 × 10 / 2 = 2.5, taking bulge as the
        ' tangent of a quarter of the included angle. With a tolerance of 0.5, only a few points
        ' are needed, hence the range 3 to 5.
        app.GeomAdd(New OOCKernelMessage, 11, 8003, BRing(900, 0, 0.5, 910, 0, 0), New Collection)
        Assert.InRange(CType(KernelTests.Theme(app, 11).GeomObjects(1), OOCGeomBase).Vertizes.Count, 3, 5)
    End Sub

    <Fact>
    Public Sub K4_K5_K6_HostDelegatesReceiveDrawDeleteHighlightTestAndDebugDraws()
        Dim app As Application = Start()
        Dim p1201 As OOCGeomBase = KernelTests.Geom(app, 12, 1201), p1202 As OOCGeomBase = KernelTests.Geom(app, 12, 1202)
        ' A direct draw reaches the host at once as one event holding theme:ID pairs. The number
        ' after "rep" is 1 when no count is passed.
        Assert.Matches("^DRAW msg \d+: 1 objects \[12:1201\] rep 1", KernelTests.HostOutput(Sub() app.EventStarter_GeomDraw(New OOCKernelMessage, p1201)))
        Dim buffered As String = KernelTests.HostOutput(Sub()
                                          ' With the buffer flag True, the objects are held back,
                                          ' and the host sees nothing until
                                          ' Eventstarter_DrawBufferedGeoms.
                                          app.EventStarter_GeomDraw(New OOCKernelMessage, p1201, 1, True)
                                          app.EventStarter_GeomDraw(New OOCKernelMessage, p1202, 2, True)
                                      End Sub)
        Assert.Equal("", buffered)
        ' Flushing the buffer sends both held objects in one event. "rep" then shows the value
        ' passed to the flush, 3, not the values given when buffering.
        Assert.Contains("2 objects [12:1201 12:1202] rep 3", KernelTests.HostOutput(Sub() app.Eventstarter_DrawBufferedGeoms(New OOCKernelMessage, 3)))
        Assert.Contains("DELETE msg", KernelTests.HostOutput(Sub() app.EventStarter_GeomDelete(New OOCKernelMessage, KernelTests.Geom(app, 12, 1203))))
        Assert.Null(KernelTests.Geom(app, 12, 1203))   ' the host answered with GeomRemoved
        Assert.Contains("HIGHLIGHT msg", KernelTests.HostOutput(Sub() app.EventStarter_GeomHighlight(New OOCKernelMessage, CObj(p1201))))
        ' A test draw reaches the host as an object with ID -1 in theme 11.
        Assert.Contains("1 objects [11:-1] rep 1", KernelTests.HostOutput(Sub() app.EventStarter_GeomDrawTest(Pnt(1, 2), 3)))
        ' Debug drawing produces no output while DebugDrawEnable is off, which is its state after
        ' start-up.
        Assert.Equal("", KernelTests.HostOutput(Sub() app.Eventstarter_DebugDrawPolyAr(New TORTERIOArray From {Ring(0, 0, 1, 0, 1, 1)})))
        app.DebugDrawEnable = True
        Dim debug As String = KernelTests.HostOutput(Sub()
                                       app.Eventstarter_DebugDrawPolyAr(New TORTERIOArray From {Ring(0, 0, 1, 0, 1, 1)}, 3)
                                       app.Eventstarter_DebugDrawIslandLines(Ring(0, 0), Ring(5, 5), 14)
                                       app.EventStarter_DebugDrawPoly(Ring(0, 0, 1, 1), 300)
                                       app.EventStarter_DebugDrawPoints(Ring(0, 0, 1, 1), 2)
                                   End Sub)
        Assert.Contains("colour 3", debug)
        Assert.Contains("colour 14", debug)
        ' Colour 300 is passed to EventStarter_DebugDrawPoly, but the host receives 255, so debug
        ' colours are capped at 255.
        Assert.Contains("colour 255", debug)
        Assert.Contains("DEBUGPOINTS msg -: 2 objects [(0 0) (1 1)] colour 2", debug)
        ' Without a draw handler address, Draw_ID raises no event and writes the named message to
        ' stderr instead.
        app.GeomDrawHandlerAdress = Nothing
        Assert.Contains("No Eventhandleraddress for pGeomDrawHandlerAdress defined!", Log(Sub() app.Draw_ID(New OOCKernelMessage, 12, 1201L)))
    End Sub

    <Fact>
    Public Sub K8_KernelFormShowAndDispose()
        Dim app As Application = Start()
        ' Counts the forms already open, so the test also holds when other windows exist in the
        ' process.
        Dim before As Integer = System.Windows.Forms.Application.OpenForms.Count
        app.KernelFormShow()
        Assert.Equal(before + 1, System.Windows.Forms.Application.OpenForms.Count)
        ' The new form is the one added after the earlier ones, and its BaseApp is the kernel that
        ' showed it.
        Assert.Same(app, CType(System.Windows.Forms.Application.OpenForms(before), F_Kernel).BaseApp)
        app.KernelFormDispose()
        Assert.Equal(before, System.Windows.Forms.Application.OpenForms.Count)
        ' A second KernelFormDispose has no form left to close, and reports an error on stderr
        ' without throwing.
        Assert.Contains("Error disposing the Kernelform.", Log(Sub() app.KernelFormDispose()))
    End Sub
#End Region

#Region "K9-K18 edit geometry"
    <Fact>
    Public Sub K9_GeomAdd_CutsGisNeighbour_RegistersChild_SplitsSelfTouchingRing()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        ' The first box goes in untouched, and the call returns 1 object.
        Assert.Equal(1, app.GeomAdd(New OOCKernelMessage, 4000001, 9001, Ring(700, 0, 720, 0, 720, 20, 700, 20), New Collection))
        ' The second box overlaps the first on x 710 to 720. The kernel cuts the two against each
        ' other and sends the result to the host as a draw.
        Dim drawn As String = KernelTests.HostOutput(Sub() app.GeomAdd(New OOCKernelMessage, 4000001, 9002, Ring(710, 0, 730, 0, 730, 20, 710, 20), KernelTests.Atts("OOCObjectID", "N")))
        Assert.Contains("DRAW msg", drawn)
        Dim pieces As List(Of OOCGeomPoly) = InWindow(th, 700, 730)
        ' The union of 700..720 and 710..730 over y 0..20 is 30 × 20 = 600. The pieces must sum to
        ' exactly that with no cell counted twice, so the shared strip appears once.
        Assert.Equal(600.0, pieces.Sum(Function(p) p.Area), 6)
        Assert.Equal(0, Overlap(pieces, 700, 730, 0, 20))
        ' Every piece made by the cut gets a negative ExternalID rather than 9001 or 9002.
        Assert.True(pieces.All(Function(p) p.ExternalID < 0))
        ' A polygon inside another becomes its child.
        app.GeomAdd(New OOCKernelMessage, 4000001, 9003, Ring(702, 2, 705, 2, 705, 5, 702, 5), New Collection)
        ' The 3 × 3 box at 702..705 is the only object with area 9. Its smallest parent must be
        ' the 10 × 20 piece on x 700..710, area 200, and the parent must list it among its
        ' children.
        Dim child As OOCGeomPoly = InWindow(th, 700, 730).Single(Function(p) Math.Abs(p.Area - 9) < 0.000001)
        Assert.Equal(200.0, child.SmallestParent.Area, 6)
        Assert.Contains(child, child.SmallestParent.ChildObjects.Cast(Of OOCGeomPoly))
        ' A ring touching itself is split into its loops (GeomAddM: one call, several outlines).
        app.GeomAddM(New OOCKernelMessage, 4000001, 9004, New TORTERIOArray From {Ring(800, 0, 810, 0, 810, 10, 805, 10, 805, 0, 805, -5, 800, -5)}, New Collection)
        ' The loop (805,0)-(810,0)-(810,10)-(805,10) has area 5 × 10 = 50. The loop
        ' (800,0)-(805,0)-(805,-5)-(800,-5) has area 5 × 5 = 25. GeomAddM splits the one outline
        ' into these two.
        Assert.Equal({25.0, 50.0}, InWindow(th, 800, 810).Select(Function(p) p.Area).OrderBy(Function(a) a).ToArray)
    End Sub

    <Fact>
    Public Sub K9_Fault_SelfCutInsertsTheCrossingOnTheRightEdge()
        ' The new outline touches itself where its vertex (705,0) lies on the part (710,0)-(700,0).
        Dim app As Application = Start()
        ' Adds the box with modification off so that it keeps ID 9101. The later GeomModified call
        ' can then find it.
        app.GeomModifyEnable = False
        app.GeomAdd(New OOCKernelMessage, 4000001, 9101, Ring(700, 0, 710, 0, 710, 5, 700, 5), New Collection)
        app.GeomModifyEnable = True
        ' In the new outline, vertex (705,0) lies on the closing edge (710,0)-(700,0). Splitting
        ' there gives the triangles (700,5)-(705,0)-(700,0) and (705,0)-(710,5)-(710,0), each 5 ×
        ' 5 / 2 = 12.5.
        KernelTests.HostOutput(Sub() app.GeomModified(New OOCKernelMessage, 4000001, 9101, Ring(700, 5, 705, 0, 710, 5, 710, 0, 700, 0), Nothing))
        Dim loops As List(Of OOCGeomPoly) = InWindow(KernelTests.Theme(app, 4000001), 700, 710)
        Assert.Equal({12.5, 12.5}, loops.Select(Function(p) p.Area).ToArray)
    End Sub

    <Fact>
    Public Sub K9_Fault_SegmentedArcsUseTheArcHeightAndTheGivenTolerance()
        ' Chord 100 with bulge 0.008: the arc stands 0.4 off the chord, far over MaxBulgeDist 0.01.
        Dim app As Application = Start()
        ' The box is 100 × 10 = 1000. The arc on its bottom edge stands 0.008 × 100 / 2 = 0.4 off
        ' the chord, and a parabola-like segment adds about 2/3 × 100 × 0.4 ≈ 26.7, so the area
        ' must fall between 1025 and 1027.
        app.GeomAdd(New OOCKernelMessage, 12, 9201, BRing(700, 0, 0.008, 800, 0, 0, 800, 10, 0, 700, 10, 0), New Collection)
        Assert.InRange(InWindow(KernelTests.Theme(app, 12), 700, 800).Single.Area, 1025.0, 1027.0)
        Dim semicircle As TORTERIOArray = BRing(0, 0, 0.5, 10, 0, 0)
        ' The same arc segmented with tolerance 0.5 must yield fewer vertices than with tolerance
        ' 0.01.
        Assert.True(M_Math.GetSegmentedVertizes(semicircle, 0.5).Count < M_Math.GetSegmentedVertizes(semicircle, 0.01).Count)
    End Sub

    <Fact>
    Public Sub K9_Fault_SegmentedLineHasNoRepeatedPointsAndNoBulges()
        ' As the theme store loads it: modification off, lines are still segmented.
        Dim app As Application = Start()
        app.GeomModifyEnable = False
        ' The open line starts with an arc from (700,0) to (710,0) and ends with a straight run to
        ' (720,0). Even with modification off, the arc has to be replaced by points.
        app.GeomAdd(New OOCKernelMessage, 11, 9301, BRing(700, 0, 0.5, 710, 0, 0, 720, 0, 0), New Collection)
        Dim v As TORTERIOArray = KernelTests.Geom(app, 11, 9301).Vertizes
        Assert.True(v.Count > 5)
        ' After segmentation, no vertex may carry a bulge, and no two neighbouring vertices may be
        ' the same point.
        Assert.True(v.ToArray.All(Function(p) CType(p, OOCGeomBaseXYZR).Buldge = 0))
        For i As Integer = 1 To v.Count - 1
            Assert.False(M_Math.CmpPoint(v(i - 1), v(i)), "repeated point at " & i)
        Next
        ' The last two vertices must stay the original straight segment (710,0)-(720,0), so
        ' segmenting the arc may not disturb the plain tail.
        Assert.Equal("710,0 720,0", XY(New TORTERIOArray From {v(v.Count - 2), v(v.Count - 1)}))
    End Sub

    <Fact>
    Public Sub K9_Fault_NeighbourWithoutVerticesDoesNotStopTheCut()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 3010000)
        app.GeomModifyEnable = False
        ' Both neighbours are added with modification off, so they keep IDs 9401 and 9402 for the
        ' lookups below.
        app.GeomAdd(New OOCKernelMessage, 3010000, 9401, Ring(0, -10, 20, -10, 20, 10, 0, 10), New Collection)
        app.GeomAdd(New OOCKernelMessage, 3010000, 9402, Ring(30, 0, 40, 0, 40, 10, 30, 10), New Collection)
        app.GeomModifyEnable = True
        ' Object 9402 is left in the theme with Vertizes set to Nothing. The next cut meets it
        ' while going through the theme's objects.
        KernelTests.Geom(app, 3010000, 9402).Vertizes = Nothing   ' a polygon left without outline
        ' The new box overlaps 9401 on x 0 to 10. The union is x -10..20 by y -10..10 = 30 × 20 =
        ' 600. The outline-less 9402 must not stop the cut, and it is gone from the theme
        ' afterwards.
        app.GeomAdd(New OOCKernelMessage, 3010000, 9403, Ring(-10, -10, 10, -10, 10, 10, -10, 10), New Collection)
        Dim pieces As List(Of OOCGeomPoly) = InWindow(th, -10, 20)
        Assert.Equal(600.0, pieces.Sum(Function(p) p.Area), 6)
        Assert.Equal(0, Overlap(pieces, -10, 20, -10, 10))
        Assert.Null(KernelTests.Geom(app, 3010000, 9402))
    End Sub

    <Fact>
    Public Sub K9_Fault_EveryPieceOfTheNewAreaIsCutByTheNextNeighbour()
        ' The box 9902 splits the new area in three; the U 9903 under it reaches into the pieces left
        ' and right of it. The left piece kept the U's corner: 6 cells in two pieces.
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        app.GeomModifyEnable = False
        ' 9901 is a 5 × 16 strip (area 80). 9902 is a 26 × 7 block with a 15 × 4 notch, 182 - 60 =
        ' 122. Both keep their IDs because modification is off.
        app.GeomAdd(New OOCKernelMessage, 4000001, 9901, Ring(710, -1, 715, -1, 715, 15, 710, 15), New Collection)
        app.GeomAdd(New OOCKernelMessage, 4000001, 9902, Ring(702, -5, 728, -5, 728, 2, 720, 2, 720, -2, 705, -2, 705, 2, 702, 2), New Collection)
        app.GeomModifyEnable = True
        ' The new area is 30 × 10 = 300. Inside it, 9901 covers 5 × 10 = 50, and 9902 covers 3 × 2
        ' + 8 × 2 = 22 in y 0..2. That leaves 228, and 228 + 80 + 122 = 430, with no sample cell
        ' in two pieces.
        KernelTests.HostOutput(Sub() app.GeomAdd(New OOCKernelMessage, 4000001, 9903, Ring(700, 0, 730, 0, 730, 10, 700, 10), KernelTests.Atts("OOCObjectID", "N")))
        Dim pieces As List(Of OOCGeomPoly) = InWindow(th, 700, 730)
        Assert.Equal(0, Overlap(pieces, 700, 730, -5, 15))
        Assert.Equal(430.0, pieces.Sum(Function(p) p.Area), 6)
    End Sub

    <Fact>
    Public Sub K9_Fault_FigureEightKeepsBothLoops()
        ' The loops run opposite ways and cancel out (area 0, nothing added); the rebuilt outline
        ' without the crossing was thrown away.
        Dim app As Application = Start()
        app.DoSelfCut = False
        ' The ring crosses itself at (705,5) into two triangles of area 25 each, run in opposite
        ' directions, so the signed sum is 0. With DoSelfCut off, the kernel must still keep one
        ' object whose area is 25 + 25 = 50.
        Assert.Equal(1, app.GeomAdd(New OOCKernelMessage, 12, 9601, Ring(700, 0, 705, 5, 710, 10, 710, 0, 705, 5, 700, 10, 700, 0), New Collection))
        Assert.Equal(50.0, InWindow(KernelTests.Theme(app, 12), 700, 710).Single.Area, 6)
    End Sub

    <Fact>
    Public Sub K9_Fault_PointInAreaOnTheBoundaryDoesNotDependOnRingDirection()
        Dim ccw As TORTERIOArray = Ring(700, 0, 720, 0, 720, 20, 700, 20, 700, 0)
        Dim cw As TORTERIOArray = Ring(700, 0, 700, 20, 720, 20, 720, 0, 700, 0)
        ' Tests a point on the left edge, one on the top edge and the corner (720,20). Each must
        ' count as inside (1) whether the ring runs counter-clockwise or clockwise.
        For Each p As OOCGeomBaseXYZR In {Pnt(700, 5), Pnt(710, 20), Pnt(720, 20)}
            Assert.Equal(1, M_Math.PointInArea(p, ccw))
            Assert.Equal(1, M_Math.PointInArea(p, cw))
        Next
        ' One unit outside the left edge gives 0, and one unit inside gives 1. The boundary rule
        ' therefore does not spill over onto nearby points.
        Assert.Equal(0, M_Math.PointInArea(Pnt(699, 5), cw))
        Assert.Equal(1, M_Math.PointInArea(Pnt(701, 5), cw))
    End Sub

    <Fact>
    Public Sub K9_Fault_HalfCircleBulgesToTheSideOfItsSign()
        ' Bulge 1 on an edge of a 20x20 box bulges outward (400 + 50 pi), -1 inward, on every edge.
        Dim app As Application = Start()
        For edge As Integer = 0 To 3
            For Each sign As Integer In {1, -1}
                ' Sign 1 places the box at offset 0 and sign -1 at offset 50, and each edge gets
                ' its own block of 100. The eight boxes therefore lie at 700, 750, 800 … 1050, far
                ' enough apart that each window x-10..x+30 holds only its own box.
                Dim x As Double = 700 + 100 * edge + 25 * (1 - sign)
                Dim b() As Double = {0, 0, 0, 0}
                b(edge) = sign
                ' The ID 9500 + 10 × edge + sign is unique per case: edge 2 with sign -1 gives
                ' 9519. Only the bulge of the chosen edge is non-zero, and the ring is closed back
                ' at (x,0).
                app.GeomAdd(New OOCKernelMessage, 12, 9500 + 10 * edge + sign, BRing(x, 0, b(0), x + 20, 0, b(1), x + 20, 20, b(2), x, 20, b(3), x, 0, 0), New Collection)
                ' A half circle over a 20-long edge has radius 10 and area π × 10² / 2 = 50π ≈
                ' 157.1. The box must end at 400 + 157.1 with bulge 1 and 400 - 157.1 with bulge
                ' -1, within ±1.
                Assert.InRange(InWindow(KernelTests.Theme(app, 12), x - 10, x + 30).Single.Area, 400 + sign * 50 * Math.PI - 1, 400 + sign * 50 * Math.PI + 1)
            Next
        Next
    End Sub

    <Fact>
    Public Sub K9_Fault_GeomAddStopsItsStatusTimer()
        ' The theme store loads with GeomAdd; a timer left running keeps that kernel alive.
        Dim started As Func(Of WeakReference) = Function() New WeakReference(Start())
        ' The kernel is created inside the lambda, so no local variable in this method keeps it
        ' reachable. Only the WeakReference points at it.
        Dim kernel As WeakReference = started()
        ' Constructing or activating an Application stores it in M_Math.MABaseApp (K1), so that
        ' static reference is cleared first.
        M_Math.MABaseApp = Nothing
        GC.Collect() : GC.WaitForPendingFinalizers() : GC.Collect()
        ' After two collections with finalizers in between, the kernel must be gone. Anything
        ' still referring to it, such as a running timer, would keep IsAlive True.
        Assert.False(kernel.IsAlive)
    End Sub

    <Fact>
    Public Sub K10_FastGeomAddAndFastGeomAnnAdd()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 12)
        ' Both boxes are built directly against theme 12, outside the kernel's add path, and are
        ' handed over in one Fast_GeomAdd call.
        Dim g1 As New OOCGeomPoly(th, 7001, Ring(700, 0, 710, 0, 710, 10, 700, 10), KernelTests.Atts("OOCObjectID", "1"), 0)
        Dim g2 As New OOCGeomPoly(th, 7002, Ring(720, 0, 730, 0, 730, 10, 720, 10), KernelTests.Atts("OOCObjectID", "2"), 0)
        ' With the second argument True, the host gets one draw event that holds both objects.
        Assert.Contains("2 objects [12:7001 12:7002]", KernelTests.HostOutput(Sub() app.Fast_GeomAdd(New TORTERIOArray From {g1, g2}, True)))
        ' Without that flag, nothing is drawn. Adding g1 again leaves the count at 5: theme 12's
        ' three loaded objects plus g1 and g2.
        Assert.Equal("", KernelTests.HostOutput(Sub() app.Fast_GeomAdd(New TORTERIOArray From {g1})))
        Assert.Equal(5, th.GeomObjects.Count)
        ' The point (705,5) lies only in g1 (700..710), so the tree lookup must see the fast-added
        ' object.
        Assert.Equal("7001", IDs(app.GetElementsByPoint(th, Pnt(705, 5))))
        Dim ann As New OOCGeomAnnotation(th, 7101, Ring(725, 5))
        app.Fast_GeomAnnAdd(New TORTERIOArray From {ann})
        ' The label at (725,5) lies in g2 (720..730), and Fast_GeomAnnAdd gives it g2 as parent.
        Assert.Same(g2, ann.ParentObject)
    End Sub

    <Fact>
    Public Sub K11_GeomModified_SingleAndBatchKeepEachObjectsOwnData()
        Dim app As Application = Start()
        ' Single: Attributes Nothing leaves them.
        Assert.Contains("[12:1201]", KernelTests.HostOutput(Sub() app.GeomModified(New OOCKernelMessage, 12, 1201, Ring(300, 0, 320, 0, 320, 25, 300, 25), Nothing)))
        Assert.Equal(500.0, KernelTests.Geom(app, 12, 1201).Area, 6)
        Assert.Equal("1201", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "OOCObjectID"))
        ' Batch: outline with attributes Nothing, new attributes with outline Nothing, and a missing object.
        app.GeomModified(New OOCKernelMessage, Arr(12, 12, 12), Arr(1201L, 9999L, 1202L),
                         Arr(Ring(300, 0, 320, 0, 320, 22, 300, 22), Ring(0, 0, 1, 0, 1, 1), Nothing),
                         Arr(Nothing, KernelTests.Atts("OOCObjectID", "X9"), KernelTests.Atts("OOCObjectID", "X2")))
        ' The three lists pair up by index. 1201 takes the 20 × 22 = 440 outline and keeps its
        ' attributes. 9999 does not exist. 1202 keeps its 200 outline and takes "X2", not the "X9"
        ' that belonged to the missing entry.
        Assert.Equal(440.0, KernelTests.Geom(app, 12, 1201).Area, 6)
        Assert.Equal("1201", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "OOCObjectID"))
        Assert.Equal(200.0, KernelTests.Geom(app, 12, 1202).Area, 6)
        Assert.Equal("X2", KernelTests.Att(KernelTests.Geom(app, 12, 1202), "OOCObjectID"))
    End Sub

    <Fact>
    Public Sub K11_Fault_BatchWithNothingAttributesKeepsThemAndSetsTheOutline()
        Dim app As Application = Start()
        ' 1201 gets 440 with attributes Nothing. Its other attributes, such as FileNameLocal from
        ' the loaded drawing, must stay as they were.
        app.GeomModified(New OOCKernelMessage, Arr(12, 12), Arr(1201L, 1202L), Arr(Ring(300, 0, 320, 0, 320, 22, 300, 22), Ring(330, 0, 350, 0, 350, 12, 330, 12)), Arr(Nothing, KernelTests.Atts("OOCObjectID", "X2")))
        Assert.Equal(440.0, KernelTests.Geom(app, 12, 1201).Area, 6)
        Assert.Equal("t1201.dwg", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "FileNameLocal"))
        Assert.Equal("X2", KernelTests.Att(KernelTests.Geom(app, 12, 1202), "OOCObjectID"))
    End Sub

    <Fact>
    Public Sub K11_Fault_BatchWithAMissingObjectGivesTheOthersTheirOwnData()
        Dim app As Application = Start()
        ' The missing 9999 sits between the other two. 1201 still gets 20 × 23 = 460 with "Y1",
        ' and 1203 gets "Y3", not "Y9".
        app.GeomModified(New OOCKernelMessage, Arr(12, 12, 12), Arr(1201L, 9999L, 1203L), Arr(Ring(300, 0, 320, 0, 320, 23, 300, 23), Ring(0, 0, 1, 0, 1, 1), Ring(300, 30, 310, 30, 310, 55, 300, 55)), Arr(KernelTests.Atts("OOCObjectID", "Y1"), KernelTests.Atts("OOCObjectID", "Y9"), KernelTests.Atts("OOCObjectID", "Y3")))
        Assert.Equal(460.0, KernelTests.Geom(app, 12, 1201).Area, 6)
        Assert.Equal("Y1", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "OOCObjectID"))
        Assert.Equal("Y3", KernelTests.Att(KernelTests.Geom(app, 12, 1203), "OOCObjectID"))
    End Sub

    <Fact>
    Public Sub K11_Fault_GisBatchKeepsANothingOutlineAndRedrawsTheNewOne()
        Dim app As Application = Start()
        ' In theme 4000001, 1050 has outline Nothing and keeps its 20 × 30 = 600. 1043 gets the
        ' new 7 × 7 = 49 and must appear in the draw sent to the host.
        Dim drawn As String = KernelTests.HostOutput(Sub() app.GeomModified(New OOCKernelMessage, Arr(4000001, 4000001), Arr(1050L, 1043L), Arr(Nothing, Ring(10, 5, 17, 5, 17, 12, 10, 12)), Arr(KernelTests.Atts("OOCObjectID", "N1"), KernelTests.Atts("OOCObjectID", "X3"))))
        Assert.Equal(600.0, KernelTests.Geom(app, 4000001, 1050).Area, 6)
        Assert.Equal("N1", KernelTests.Att(KernelTests.Geom(app, 4000001, 1050), "OOCObjectID"))
        Assert.Equal(49.0, KernelTests.Geom(app, 4000001, 1043).Area, 6)
        Assert.Contains("4000001:1043", drawn)
    End Sub

    <Fact>
    Public Sub K11_Fault_GisAreaLosingItsFirstVertexIsRedrawnWithItsNeighbour()
        Dim app As Application = Start()
        ' The new triangle (640,0)-(640,20)-(620,20) has area 20 × 20 / 2 = 200. Object 4102 is
        ' redrawn with it.
        Dim drawn As String = KernelTests.HostOutput(Sub() app.GeomModified(New OOCKernelMessage, 4000100, 4102, Ring(640, 0, 640, 20, 620, 20), Nothing))
        Assert.Contains("4000100:4102", drawn)
        Assert.Equal(200.0, KernelTests.Geom(app, 4000100, 4102).Area, 6)
        ' The test requires the neighbour 4101 to end at 800 - 200 = 600.
        Assert.Equal(800.0, KernelTests.Geom(app, 4000100, 4101).Area + 200.0, 6)
    End Sub

    <Fact>
    Public Sub K11_Fault_LineLabelFollowsTheNewSegmentAngle()
        Dim app As Application = Start()
        app.GeomModifyEnable = False
        ' A diagonal line at 45°, kept under its own ID because modification is off. The label
        ' placed on it has rotation π/4.
        app.GeomAdd(New OOCKernelMessage, 11, 9601, Ring(700, 700, 710, 710), New Collection)
        app.GeomAnnotationAdd(New OOCKernelMessage, 11, 801, New TORTERIOArray From {New OOCGeomBaseXYZR(705, 705, 0, Math.PI / 4)})
        ' Turning the line vertical must turn the label to π/2 and move it onto x = 700, the new
        ' line.
        KernelTests.HostOutput(Sub() app.GeomModified(New OOCKernelMessage, 11, 9601, Ring(700, 700, 700, 720), Nothing))
        Dim label As OOCGeomBaseXYZR = KernelTests.Theme(app, 11).AnnotationObjects.Geom_GetByExternalID(801).Vertizes(0)
        Assert.Equal(Math.PI / 2, label.Rotation, 6)
        Assert.Equal(700.0, label.X, 6)
    End Sub

    <Fact>
    Public Sub K12_GeomModifiedAttributes_AllForms()
        Dim app As Application = Start()
        ' The single form draws the changed object and replaces its OOCObjectID.
        Assert.Contains("[12:1203]", KernelTests.HostOutput(Sub() app.GeomModified_Attributes(New OOCKernelMessage, 12, 1203L, KernelTests.Atts("OOCObjectID", "A3"))))
        Assert.Equal("A3", KernelTests.Att(KernelTests.Geom(app, 12, 1203), "OOCObjectID"))
        ' In the list form, attributes pair with IDs by index. A Nothing entry leaves 1203 at
        ' "A3".
        app.GeomModified_Attributes(New OOCKernelMessage, 12, Arr(1201L, 1203L), Arr(KernelTests.Atts("OOCObjectID", "B1"), Nothing))
        Assert.Equal("B1", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "OOCObjectID"))
        Assert.Equal("A3", KernelTests.Att(KernelTests.Geom(app, 12, 1203), "OOCObjectID"))
        Dim common As Collection = KernelTests.Atts("OOCObjectID", "C")
        ' In the form with one Collection, the very same instance becomes the Attributes of every
        ' listed object, as Assert.Same checks. A later change to it would show on both objects.
        app.GeomModified_Attributes(New OOCKernelMessage, 12, Arr(1201L, 1202L), common)
        Assert.Same(common, KernelTests.Geom(app, 12, 1201).Attributes)
        Assert.Same(common, KernelTests.Geom(app, 12, 1202).Attributes)
        ' An unknown theme is reported on stderr with "Theme not found!".
        Assert.Contains("Theme not found!", Log(Sub() app.GeomModified_Attributes(New OOCKernelMessage, 77, 1201L, common)))
    End Sub

    <Fact>
    Public Sub K12_Fault_NothingAttributesAndMissingObjects()
        Dim app As Application = Start()
        ' Nothing attributes still draw the object but keep its OOCObjectID.
        Assert.Contains("[12:1201]", KernelTests.HostOutput(Sub() app.GeomModified_Attributes(New OOCKernelMessage, 12, 1201L, Nothing)))
        Assert.Equal("1201", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "OOCObjectID"))
        ' Nothing is passed as Collection so that the shared-collection overload is chosen. Both
        ' objects are drawn and keep their own attributes.
        Assert.Contains("[12:1201 12:1202]", KernelTests.HostOutput(Sub() app.GeomModified_Attributes(New OOCKernelMessage, 12, Arr(1201L, 1202L), CType(Nothing, Collection))))
        Assert.Equal("1202", KernelTests.Att(KernelTests.Geom(app, 12, 1202), "OOCObjectID"))
        ' The missing 9999 must not shift "M3" off 1203.
        app.GeomModified_Attributes(New OOCKernelMessage, 12, Arr(1201L, 9999L, 1203L), Arr(KernelTests.Atts("OOCObjectID", "M1"), KernelTests.Atts("OOCObjectID", "M9"), KernelTests.Atts("OOCObjectID", "M3")))
        Assert.Equal("M1", KernelTests.Att(KernelTests.Geom(app, 12, 1201), "OOCObjectID"))
        Assert.Equal("M3", KernelTests.Att(KernelTests.Geom(app, 12, 1203), "OOCObjectID"))
    End Sub

    <Fact>
    Public Sub K13_GeomResetAtts_ToTheThemeDefault()
        Dim app As Application = Start()
        Dim r As Integer
        ' With only an ID, the kernel finds the owning theme 4000650 itself, draws the object and
        ' returns 0.
        Assert.Contains("[4000650:2001]", KernelTests.HostOutput(Sub() r = app.GeomResetAtts(New OOCKernelMessage, 2001L)))
        Assert.Equal(0, r)
        ' The reset gives back the theme's default attributes. For this object, OOCObjectID
        ' becomes "400065001".
        Assert.Equal("400065001", KernelTests.Att(KernelTests.Geom(app, 4000650, 2001), "OOCObjectID"))
        ' An unknown ID returns -1, and so does a known ID paired with the unknown theme 77.
        Assert.Equal(-1, app.GeomResetAtts(New OOCKernelMessage, 99999L))
        Assert.Equal(-1, app.GeomResetAtts(New OOCKernelMessage, 77, 2001L))
    End Sub

    <Fact>
    Public Sub K14_GeomModifiedID_AndAnnotationID()
        Dim app As Application = Start()
        Dim r As Integer
        ' The new ID comes before the old one in the call. The host receives "CHANGEDID old ->
        ' new", and the method returns 1.
        Assert.Contains("CHANGEDID 1202 -> 1299", KernelTests.HostOutput(Sub() r = app.GeomModified_ID(New OOCKernelMessage, 12, 1299, 1202)))
        Assert.Equal(1, r)
        Assert.Null(KernelTests.Geom(app, 12, 1202))
        ' The object is found in the tree under its new ID at (340,5). The old ID is gone, so the
        ' lookup entries moved with it.
        Assert.Equal("1299", IDs(app.GetElementsByPoint(KernelTests.Theme(app, 12), Pnt(340, 5))))
        app.GeomAnnotationAdd(New OOCKernelMessage, 12, 501, Ring(340, 5))
        ' GeomAnnotationModified_ID renames label 501 to 601 and returns 1. GetAnnotations then
        ' finds it under the object's new ID 1299.
        Assert.Equal(1, app.GeomAnnotationModified_ID(New OOCKernelMessage, 12, 601, 501))
        Assert.Equal("601", IDs(app.GetAnnotations(New OOCKernelMessage, 12, 1299)))
        ' The test expects 1 here as well, even with the unknown theme 77.
        Assert.Equal(1, app.GeomModified_ID(New OOCKernelMessage, 77, 1, 2))
    End Sub

    <Fact>
    Public Sub K14_Fault_LabelsFollowTheirObjectToItsNewID()
        Dim app As Application = Start()
        app.GeomAnnotationAdd(New OOCKernelMessage, 4000001, 501, Ring(30, 10))
        ' Label 501 at (30,10) lies in 1041. After the ID change to 1099, the label must be
        ' returned for 1099.
        KernelTests.HostOutput(Sub() app.GeomModified_ID(New OOCKernelMessage, 4000001, 1099, 1041))
        Assert.Equal("501", IDs(app.GetAnnotations(New OOCKernelMessage, 4000001, 1099)))
    End Sub

    <Fact>
    Public Sub K15_AddVertexToPoly_OnASharedEdge()
        Dim app As Application = Start()
        ' (40,10) lies on the edge x = 40 that 1041 (0..40) and 1050 (40..70) share. The vertex
        ' goes into both outlines, and the neighbour 1041 is redrawn too.
        Dim drawn As String = KernelTests.HostOutput(Sub() app.AddVertexToPoly(New OOCKernelMessage, 4000001, 1050, Pnt(40, 10)))
        ' In 1050, the point appears between (40,20) and (40,0). In 1041, it appears between
        ' (40,0) and (40,20), each following its own ring direction.
        Assert.Equal("40,0 70,0 70,20 40,20 40,10 40,0", XY(KernelTests.Geom(app, 4000001, 1050).Vertizes))
        Assert.Equal("0,0 40,0 40,10 40,20 0,20 0,0", XY(KernelTests.Geom(app, 4000001, 1041).Vertizes))
        Assert.Contains("4000001:1041", drawn)
    End Sub

    <Fact>
    Public Sub K15_Fault_APointOffTheOutlineIsNotInserted()
        Dim app As Application = Start()
        ' (310,5) lies inside 1201 but not on its outline, so the call returns 0 and the outline
        ' keeps its five points.
        Assert.Equal(0, app.AddVertexToPoly(New OOCKernelMessage, 12, 1201, Pnt(310, 5)))
        Assert.Equal("300,0 320,0 320,20 300,20 300,0", XY(KernelTests.Geom(app, 12, 1201).Vertizes))
    End Sub

    <Fact>
    Public Sub K16_GeomRemoved_LeavesThemeTreeAndParent()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        Dim parent As OOCGeomPoly = KernelTests.Geom(app, 4000001, 1041)
        ' 1041 starts with two children, 1042 and 1043.
        Assert.Equal(2, parent.ChildObjects.Count)
        ' Removal returns 0. The object leaves the theme, the tree and its parent's child list.
        Assert.Equal(0, app.GeomRemoved(New OOCKernelMessage, 4000001, 1042L))
        Assert.Null(KernelTests.Geom(app, 4000001, 1042))
        ' The tree lookup at (3,2), a point that was inside 1042, no longer returns it.
        Assert.DoesNotContain(1042L, th.GeomObjects.TreeGetElementsByPoint(Pnt(3, 2)).ToArray.Select(Function(o) CType(o, OOCGeomBase).ExternalID))
        Assert.Equal("1043", IDs(parent.ChildObjects))
        Assert.Equal("1041", IDs(app.GetElementsByPoint(th, Pnt(3, 2))))
        ' The list form takes no theme and returns 1 here for two IDs. Both removed objects also
        ' leave the children of 1060.
        Assert.Equal(1, app.GeomRemoved(New OOCKernelMessage, New TORTERIOArray From {1061L, 1062L}))
        Assert.Equal(0, KernelTests.Geom(app, 4000001, 1060).ChildObjects.Count)
        ' An unknown ID returns -1.
        Assert.Equal(-1, app.GeomRemoved(New OOCKernelMessage, 4000001, 99999L))
    End Sub

    <Fact>
    Public Sub K17_EmptyThemeAndEmptyAll_LeaveUsableThemes()
        Dim app As Application = Start()
        ' Empty_Theme returns 0 and leaves the theme with no objects. The theme stays registered
        ' and usable.
        Assert.Equal(0, app.Empty_Theme(New OOCKernelMessage, 12, False))
        Dim th As cOOCTheme = KernelTests.Theme(app, 12)
        Assert.Equal(0, th.GeomObjects.Count)
        app.GeomAdd(New OOCKernelMessage, 12, 1250, Ring(300, 0, 320, 0, 320, 20, 300, 20), New Collection)
        ' A new object in the emptied theme is found at once, so the tree was reset and not left
        ' holding the old objects.
        Assert.Equal(1, app.GetElementsByPoint(th, Pnt(310, 5)).Count)
        ' Empty_All returns 7 here, the theme count from K1, and every theme then holds zero
        ' objects.
        Assert.Equal(7, app.Empty_All(New OOCKernelMessage, False))
        Assert.Equal(0, app.Themes.ToArray.Sum(Function(t) CType(t, cOOCTheme).GeomObjects.Count))
        app.GeomAdd(New OOCKernelMessage, 12, 1251, Ring(300, 0, 320, 0, 320, 20, 300, 20), New Collection)
        app.GeomAdd(New OOCKernelMessage, 12, 1252, Ring(900, 0, 920, 0, 920, 20, 900, 20), New Collection)
        Assert.Equal(1, app.GetElementsByPoint(KernelTests.Theme(app, 12), Pnt(310, 5)).Count)
        ' An object far from the old contents, at x 900, is also found. The emptied tree accepts
        ' positions outside what was loaded before.
        Assert.Equal(1, app.GetElementsByPoint(KernelTests.Theme(app, 12), Pnt(910, 5)).Count)
    End Sub

    <Fact>
    Public Sub K17_Fault_EmptyThemeWithBackupGivesReaddedAreasTheirAttributes()
        Dim app As Application = Start()
        ' Emptying with backup True keeps the removed objects' data for later adds.
        Assert.Equal(0, app.Empty_Theme(New OOCKernelMessage, 4000100, True))
        Dim n As Integer
        ' The array form of GeomAdd: theme, ID, outline and attributes lists, followed by options.
        ' It counts 1 added object even though only an empty Collection is passed.
        KernelTests.HostOutput(Sub() n = app.GeomAdd(New OOCKernelMessage, Arr(4000100), Arr(4201L), Arr(Ring(600, 0, 620, 0, 620, 20, 600, 20)), Arr(New Collection), Nothing, True, False, True))
        Assert.Equal(1, n)
        ' The re-added area gets "Widmung" = "Wiese" from the backup, not the empty attributes it
        ' was given.
        Assert.Equal("Wiese", KernelTests.Att(KernelTests.Theme(app, 4000100).GeomObjects(0), "Widmung"))
    End Sub

    <Fact>
    Public Sub K18_GeomReverseDirection()
        Dim app As Application = Start()
        ' The form with only an ID looks up the theme, reverses the ring and draws it. The start
        ' point stays at (300,30).
        Assert.Contains("[12:1203]", KernelTests.HostOutput(Sub() app.GeomReverseDirection(New OOCKernelMessage, 1203L)))
        Assert.Equal("300,30 300,50 310,50 310,30 300,30", XY(KernelTests.Geom(app, 12, 1203).Vertizes))
        Dim r As Integer
        ' The form with a theme reverses back to the original order but sends nothing to the host,
        ' and it returns 0.
        Assert.Equal("", KernelTests.HostOutput(Sub() r = app.GeomReverseDirection(New OOCKernelMessage, 12, 1203L)))
        Assert.Equal(0, r)
        Assert.Equal("300,30 310,30 310,50 300,50 300,30", XY(KernelTests.Geom(app, 12, 1203).Vertizes))
    End Sub
#End Region

#Region "K19-K23 labels"
    <Fact>
    Public Sub K19_GeomAnnotationAdd_SingleAndBatch()
        Dim app As Application = Start()
        Dim r As Integer
        ' A label at (30,10) falls in 1041. The call returns 1 and draws the parent object.
        Assert.Contains("[4000001:1041]", KernelTests.HostOutput(Sub() r = app.GeomAnnotationAdd(New OOCKernelMessage, 4000001, 501, Ring(30, 10))))
        Assert.Equal(1, r)
        ' A label at (500,500) has no parent, and the call returns 0. It is still stored, as the
        ' ID list below shows 502.
        Assert.Equal(0, app.GeomAnnotationAdd(New OOCKernelMessage, 4000001, 502, Ring(500, 500)))
        ' The batch form returns the number of labels that found a parent, here 2.
        Assert.Equal(2, app.GeomAnnotationAdd(New OOCKernelMessage, Arr(4000001, 4000001), Arr(504L, 505L), Arr(Ring(50, 10), Ring(30, 50))))
        ' ID 0 makes the kernel assign the next object ID, which is 3 on a fresh kernel (K1).
        ' Pnt(1,2) sets the offset, and the string "1,5" is read as 1.5 with a comma decimal.
        Assert.Equal(1, app.GeomAnnotationAdd(New OOCKernelMessage, Arr(4000001), Arr(0L), Arr(Ring(35, 55)), True, Arr(Pnt(1, 2)), Arr("500"), Arr("1,5")))
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        Assert.Equal("501,502,504,505,3", IDs(th.AnnotationObjects))
        Dim marked As OOCGeomAnnotation = th.AnnotationObjects.Geom_GetByExternalID(3)
        Assert.Equal(1.5, marked.ScaleFactor)
        Assert.Equal(2.0, marked.OffsetY)
        ' The point (35,55) lies in 1060, which becomes the parent of the label with the assigned
        ' ID.
        Assert.Equal(1060L, marked.ParentObject.ExternalID)
    End Sub

    <Fact>
    Public Sub K20_K22_LabelsAreFoundWhereTheyLieBeforeAndAfterTheyMove()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        app.GeomAnnotationAdd(New OOCKernelMessage, Arr(4000001, 4000001, 4000001), Arr(501L, 502L, 504L), Arr(Ring(30, 10), Ring(3, 2), Ring(50, 10)))
        ' GetAnnotationsInPoly checks position within the polygon. 502 at (3,2) belongs to the
        ' child 1042, not to 1041.
        Assert.Equal("501", IDs(app.GetAnnotationsInPoly(4000001, 1041)))
        Assert.Equal("502", IDs(app.GetAnnotationsInPoly(4000001, 1042)))
        Assert.Equal("501", IDs(app.GetAnnotations(New OOCKernelMessage, 4000001, 1041)))
        Assert.Equal("501", IDs(app.GetAnnotationsByPoint(th, Pnt(30, 10))))
        Dim r As Integer
        ' Moving 501 from (30,10) to (60,5) redraws both the old parent 1041 and the new parent
        ' 1050, and returns 2.
        Assert.Contains("[4000001:1041 4000001:1050]", KernelTests.HostOutput(Sub() r = app.GeomAnnotationModified(New OOCKernelMessage, 4000001, 501L, Pnt(60, 5))))
        Assert.Equal(2, r)
        ' With no labels left, GetAnnotationsInPoly and GetAnnotationsByPoint return Nothing,
        ' while GetAnnotations returns an empty list. IDs shows these as "Nothing" and "".
        Assert.Equal("Nothing", IDs(app.GetAnnotationsInPoly(4000001, 1041)))
        Assert.Equal("501,504", IDs(app.GetAnnotationsInPoly(4000001, 1050)))
        Assert.Equal("", IDs(app.GetAnnotations(New OOCKernelMessage, 4000001, 1041)))
        Assert.Equal("Nothing", IDs(app.GetAnnotationsByPoint(th, Pnt(30, 10))))
        Assert.Equal("501", IDs(app.GetAnnotationsByPoint(th, Pnt(60, 5))))
        ' Moving an unknown label returns 0.
        Assert.Equal(0, app.GeomAnnotationModified(New OOCKernelMessage, 4000001, 999L, Pnt(60, 5)))
    End Sub

    <Fact>
    Public Sub K20_Fault_LabelWithALongIDMoves()
        Dim app As Application = Start()
        ' The ID 5000000001 is larger than the Int32 range, so this label exists only as a Long.
        app.GeomAnnotationAdd(New OOCKernelMessage, 4000001, 5000000001L, Ring(30, 10))
        KernelTests.HostOutput(Sub() Assert.Equal(2, app.GeomAnnotationModified(New OOCKernelMessage, 4000001, 5000000001L, Pnt(60, 5))))
        Assert.Equal("5000000001", IDs(app.GetAnnotationsInPoly(4000001, 1050)))
    End Sub

    <Fact>
    Public Sub K21_GeomAnnotationRemoved_ByIDListAndPoint()
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        app.GeomAnnotationAdd(New OOCKernelMessage, Arr(4000001, 4000001, 4000001, 4000001), Arr(501L, 502L, 504L, 505L), Arr(Ring(30, 10), Ring(3, 2), Ring(50, 10), Ring(30, 50)))
        ' Removing by theme and ID returns 1 and draws nothing. Removing the same label again
        ' returns 0.
        Assert.Equal("", KernelTests.HostOutput(Sub() Assert.Equal(1, app.GeomAnnotationRemoved(New OOCKernelMessage, 4000001, 501L))))
        Assert.Equal(0, app.GeomAnnotationRemoved(New OOCKernelMessage, 4000001, 501L))
        ' The list form returns how many labels it removed: 504 is removed and 999 is absent, so
        ' the result is 1.
        Assert.Equal(1, app.GeomAnnotationRemoved(New OOCKernelMessage, Arr(4000001, 4000001), Arr(504L, 999L)))
        ' The point form returns 0 here, yet 505 at (30,50) is gone, since only 502 remains at the
        ' end.
        Assert.Equal(0, app.GeomAnnotationRemoved(New OOCKernelMessage, 4000001, Pnt(30, 50)))
        Assert.Equal("502", IDs(th.AnnotationObjects))
    End Sub

    <Fact>
    Public Sub K23_MissingAnnotationPoints_OnePerUnlabelledObject()
        Dim app As Application = Start()
        ' Labels 502 and 503 are placed and then marked with TempStr "V", which is how the kernel
        ' tells placed labels from others in this search.
        app.GeomAnnotationAdd(New OOCKernelMessage, Arr(4000001, 4000001), Arr(502L, 503L), Arr(Ring(3, 2), Ring(30, 50)))
        For Each ann As OOCGeomAnnotation In KernelTests.Theme(app, 4000001).AnnotationObjects
            ann.TempStr = "V"   ' the host marks its placed labels
        Next
        ' Each returned point is mapped to the object containing it. The list must hold exactly
        ' the unlabelled objects in the window, one point each.
        Dim pts As TORTERIOArray = app.getMissingAnnotationsCoords(4000001, {-10.0, -10.0}, {100.0, 100.0})
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        Dim owners As List(Of Long) = pts.ToArray.Select(Function(p) app.GetElementsByPoint(th, CType(p, OOCGeomBaseXYZR))).Where(Function(h) h.Count > 0).Select(Function(h) CType(h(0), OOCGeomBase).ExternalID).OrderBy(Function(i) i).ToList
        Assert.Equal({1041L, 1043L, 1050L, 1061L, 1062L, 1070L, 1071L, 1080L, 1081L, 1082L}, owners)
        Assert.Equal(owners.Count, pts.Count)
        ' The search must leave the theme count at 7.
        Assert.Equal(7, app.Themes.Count)
        ' For the line theme 11, one point at (425,0) is expected.
        Assert.Equal("425,0", XY(app.getMissingAnnotationsCoords(11, {0.0, -10.0}, {1000.0, 100.0})))
        ' A window that holds nothing returns Nothing rather than an empty list.
        Assert.Null(app.getMissingAnnotationsCoords(4000001, {2000.0, 2000.0}, {2100.0, 2100.0}))
    End Sub

    <Fact>
    Public Sub K23_Fault_TheWindowsOwnPiecesGetNoPoint()
        ' Three boxes, the middle one labelled; the window cuts the first in half.
        Dim app As Application = Start()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        For Each x As Integer In {700, 720, 740}
            ' Three 10 × 10 boxes at x 700, 720 and 740, each tagged with its x as OOCObjectID, so
            ' a returned point can be traced back to its box.
            app.GeomAdd(New OOCKernelMessage, 4000001, 9700 + x, Ring(x, 700, x + 10, 700, x + 10, 710, x, 710), KernelTests.Atts("OOCObjectID", CStr(x)))
        Next
        app.GeomAnnotationAdd(New OOCKernelMessage, 4000001, 801, Ring(725, 705))
        th.AnnotationObjects.Geom_GetByExternalID(801).TempStr = "V"
        ' The window starts at x 705 and cuts box 700 in half. Box 720 carries the marked label
        ' 801, so points are expected only for boxes 700 and 740.
        Dim pts As TORTERIOArray = app.getMissingAnnotationsCoords(4000001, {705.0, 695.0}, {760.0, 715.0})
        Assert.Equal({"700", "740"}, pts.ToArray.Select(Function(p) KernelTests.Att(app.GetElementsByPoint(th, CType(p, OOCGeomBaseXYZR))(0), "OOCObjectID")).OrderBy(Function(a) a).ToArray)
    End Sub

    <Fact>
    Public Sub K23_Fault_ALineCutByTheWindowGetsOnePointOnItself()
        Dim app As Application = Start()
        ' With the window ending at 440, the line gets a single point at (420,0) on itself. K23
        ' gives (425,0) without that limit.
        Assert.Equal("420,0", XY(app.getMissingAnnotationsCoords(11, {-10.0, -10.0}, {440.0, 100.0})))
    End Sub

    ''' <summary>A piece cut by the first hole stayed whole beside the parts the second hole cut it into.</summary>
    <Fact>
    Public Sub K23_Fault_LineCutByTwoHolesGivesEachPieceOnce()
        Dim th As cOOCTheme = KernelTests.Theme(Start(), 4000001)
        Dim holes As TORTERIOArray = Arr(New OOCGeomPoly(th, 1, Ring(5, 0, 10, 0, 10, 10, 5, 10, 5, 0)), New OOCGeomPoly(th, 2, Ring(20, 0, 25, 0, 25, 10, 20, 10, 20, 0)))
        ' Holes at x 5..10 and 20..25 cut the line y = 5 at 5, 10, 20 and 25. The result is five
        ' pieces, each listed once, none left whole beside its parts.
        Dim pieces As TORTERIOArray = M_Math.SplitLineMulti(Ring(0, 5, 30, 5), holes)
        ' Only the first two points of each piece are compared, so any extra points on a piece do
        ' not matter.
        Assert.Equal({"0,5 5,5", "5,5 10,5", "10,5 20,5", "20,5 25,5", "25,5 30,5"}, pieces.Cast(Of TORTERIOArray).Select(Function(p) String.Join(" ", XY(p).Split(" "c).Take(2))).ToArray)
    End Sub

    <Fact>
    Public Sub K23_Fault_ArcCutGivesEachPieceOnceAndForgetsEarlierCuts()
        Dim line As TORTERIOArray = Ring(0, 0, 5, 0, 10, 0, 10, 5)
        ' Cutting at (5,0) gives (0,0)-(5,0) and (5,0)-(10,0)-(10,5). The cut point ends the first
        ' piece and starts the second.
        Dim pieces As TORTERIOArray = M_Math.ArcCut(line, Ring(5, 0))
        Assert.Equal({"0,0 5,0", "5,0 10,0 10,5"}, pieces.ToArray.Select(Function(p) XY(CType(p, TORTERIOArray))).ToArray)
        ' A second cut on the same line at (10,0) gives pieces based on that point alone. Nothing
        ' of the first cut at (5,0) carries over.
        pieces = M_Math.ArcCut(line, Ring(10, 0))
        Assert.Equal({"0,0 5,0 10,0", "10,0 10,5"}, pieces.ToArray.Select(Function(p) XY(CType(p, TORTERIOArray))).ToArray)
    End Sub
#End Region

#Region "K24 draw"
    <Fact>
    Public Sub K24_DrawIDThemeAndAll()
        Dim app As Application = Start()
        Dim r As Long
        ' Draw_ID returns 0 for a found object. With both flags True, it marks the object IsNew
        ' and IsChanged.
        Assert.Contains("1 objects [12:1201]", KernelTests.HostOutput(Sub() r = app.Draw_ID(New OOCKernelMessage, 12, 1201L, True, True)))
        Assert.Equal(0L, r)
        Assert.True(KernelTests.Geom(app, 12, 1201).IsNew AndAlso KernelTests.Geom(app, 12, 1201).IsChanged)
        ' A missing object returns -1.
        Assert.Equal(-1L, app.Draw_ID(New OOCKernelMessage, 12, 9999L))
        ' The list form skips the entry in theme 77 and returns the number drawn, 2.
        Assert.Contains("2 objects [12:1201 12:1203]", KernelTests.HostOutput(Sub() r = app.Draw_ID(New OOCKernelMessage, Arr(12, 12, 77), Arr(1201L, 1203L, 1L))))
        Assert.Equal(2L, r)
        Assert.Contains("3 objects [12:1201 12:1202 12:1203]", KernelTests.HostOutput(Sub() r = app.Draw_Theme(New OOCKernelMessage, 12)))
        Assert.Equal(3L, r)
        ' Draw_Theme returns the number of objects drawn, or -1 for an unknown theme. For the list
        ' 12, 13, 77 it returns 6, so theme 13 contributes 3 and 77 is skipped.
        Assert.Equal(-1L, app.Draw_Theme(New OOCKernelMessage, 77))
        Assert.Equal(6L, app.Draw_Theme(New OOCKernelMessage, Arr(12, 13, 77)))
        Dim all As String = KernelTests.HostOutput(Sub() r = app.Draw_All(New OOCKernelMessage))
        ' Draw_All draws 28 objects and sends one host line per theme: 7 lines for 7 themes.
        Assert.Equal(28L, r)
        Assert.Equal(7, all.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' With an attribute filter, only the 6 objects whose OOCObjectID matches "400010202" are
        ' counted.
        Assert.Equal(6L, app.Draw_All(New OOCKernelMessage, False, False, -1, KernelTests.Atts("OOCObjectID", "400010202")))
    End Sub

    <Fact>
    Public Sub K24_Fault_DrawIDByExternalIDDrawsThatObject()
        Dim app As Application = Start()
        Dim r As Long
        ' Given only an external ID, Draw_ID searches all themes and finds 1201 in theme 12.
        Assert.Contains("1 objects [12:1201]", KernelTests.HostOutput(Sub() r = app.Draw_ID(New OOCKernelMessage, 1201L)))
        Assert.Equal(0L, r)
        ' The list form can draw objects from different themes in one event, here 12 and 4000001.
        ' The unknown 9999 is skipped, so the count is 2.
        Assert.Contains("2 objects [12:1201 4000001:1041]", KernelTests.HostOutput(Sub() r = app.Draw_ID(New OOCKernelMessage, New TORTERIOArray From {1201L, 1041L, 9999L})))
        Assert.Equal(2L, r)
        ' An external ID found in no theme returns -1.
        Assert.Equal(-1L, app.Draw_ID(New OOCKernelMessage, 9999L))
    End Sub
#End Region

End Class
