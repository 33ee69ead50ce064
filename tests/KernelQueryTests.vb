Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Xunit

''' <summary>
''' Kernel jobs K25-K58 and M1-M3 (queries, area balance, offsets, centre lines, segments, GIS
''' cut/connect, clip, split, formulas, editor picks) through the kernel's public calls.
''' </summary>
Public Class KernelQueryTests
    Implements IDisposable

    ''' <summary>What the CAD-host stand-in prints (stdout) while a test runs.</summary>
    Private ReadOnly pHost As New IO.StringWriter
    ''' <summary>
    ''' Console.Out is captured when the instance is built, before Kernel redirects output, so
    ''' Dispose can put the real console back. xUnit builds a new instance for each fact, so each
    ''' fact gets its own pHost and its own saved writer.
    ''' </summary>
    Private ReadOnly pOut As IO.TextWriter = Console.Out

    ''' <summary>
    ''' xUnit calls Dispose after every fact. Restoring the writer saved in pOut keeps later facts
    ''' and the runner from writing into this instance's pHost.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(pOut)
    End Sub

    ''' <summary>
    ''' A kernel configured as the program does it (OOCConfigData themes, CAD-host stand-in):
    ''' 21 GIS polygons (default object 999), 22 arcs, 23 nodes, 11 test lines, 13 pick polygons.
    ''' </summary>
    Private Function Kernel() As Application
        Dim cfg As New OOCConfigData
        ' Each pair is {theme ID, DefThemeTypeVID}. Only the first value is tested: ID 21 alone
        ' gets IsGisControlled and the default object "Std". Every theme gets DefaultObjectVID
        ' 999.
        For Each t As Integer() In {({21, 3}), ({22, 2}), ({23, 1}), ({11, 2}), ({13, 3})}
            cfg.OOCThemeColl.Add(New OOCConfigData.OOCTheme With {.ID = t(0), .Name = "T" & t(0), .DefThemeTypeVID = t(1),
                .IsGisControlled = (t(0) = 21), .DefaultObject = If(t(0) = 21, "Std", Nothing), .DefaultObjectVID = 999})
        Next
        Dim app As New Application(cfg, New Double() {-1000, -1000, 1000, 1000})
        Dim host As New CadHostStandIn(app)
        ' InitializeValues runs after the host object has been built on the same Application and
        ' before output is redirected.
        app.InitializeValues()
        ' Output is redirected only after setup, so pHost holds only what is printed while the
        ' fact body runs. Assertions later search pHost.ToString for the "DRAW msg", "DELETE msg"
        ' and "n objects [theme:id]" lines.
        Console.SetOut(pHost)
        Return app
    End Function


    ''' <summary>Adds one object as the theme store does (no renumbering, no cutting, no draw).</summary>
    Private Shared Sub Add(app As Application, theme As Integer, id As Long, v As TORTERIOArray, Optional att As Collection = Nothing)
        ' Both flags are switched back on after GeomAdd, so the kernel calls under test run with
        ' modify and draw enabled.
        app.GeomModifyEnable = False : app.GeomDrawEnable = False
        ' When att is Nothing, the object gets OOCObjectID equal to its external ID. For example,
        ' Add(app, 21, 2, ...) carries OOCObjectID "2", and the attribute query in K29 finds it by
        ' that value.
        app.GeomAdd(New OOCKernelMessage, theme, id, v, If(att, KernelTests.Atts("OOCObjectID", CStr(id))))
        app.GeomModifyEnable = True : app.GeomDrawEnable = True
    End Sub

    ''' <summary>
    ''' Turns a flat x, y list into a vertex array through KernelTests.Ring. Some rings here repeat
    ''' the first point at the end and some do not.
    ''' </summary>
    Private Shared Function R(ParamArray xy As Double()) As TORTERIOArray
        Return KernelTests.Ring(xy)
    End Function

    ''' <summary>
    ''' External IDs are sorted as strings and joined with commas, so assertions do not depend on
    ''' the order results come back in. String order means "10" would sort before "2".
    ''' </summary>
    Private Shared Function IDs(list As IEnumerable) As String
        Dim l As New List(Of String)
        For Each o As Object In list
            l.Add(CType(o, OOCGeomBase).ExternalID.ToString)
        Next
        l.Sort()
        Return String.Join(",", l)
    End Function

    ''' <summary>
    ''' Keeps list order, with no sorting, because vertex order is what the offset and centre-line
    ''' facts check. Rounding to 3 decimals absorbs floating noise; for example, 9.59499 becomes
    ''' 9.595.
    ''' </summary>
    Private Shared Function Pts(list As IEnumerable) As String
        Dim l As New List(Of String)
        For Each p As OOCGeomBaseXYZR In list
            l.Add(Math.Round(p.X, 3) & " " & Math.Round(p.Y, 3))
        Next
        Return String.Join(";", l)
    End Function

    ''' <summary>
    ''' Areas are rounded, then sorted as strings. That is why expected lists read like
    ''' "100,100,50,50": "100" sorts before "50".
    ''' </summary>
    Private Shared Function Areas(app As Application, theme As Integer) As String
        Dim l As New List(Of String)
        For Each g As OOCGeomBase In KernelTests.Theme(app, theme).GeomObjects
            l.Add(Math.Round(g.Area, 3).ToString)
        Next
        l.Sort()
        Return String.Join(",", l)
    End Function

    ''' <summary>Squares 1 (0..10), 2 (20..30) and island 3 (2..4), arcs 5 and 6, node 7.</summary>
    Private Function QueryKernel() As Application
        ' Square 3 lies wholly inside square 1, so it is an island. Node 7 at (5,20) lies on the
        ' first segment of arc 5, (0,20)-(10,20). The point query relies on that.
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 10, 0, 10, 10, 0, 10))
        Add(app, 21, 2, R(20, 0, 30, 0, 30, 10, 20, 10))
        Add(app, 21, 3, R(2, 2, 4, 2, 4, 4, 2, 4))
        Add(app, 22, 5, R(0, 20, 10, 20, 20, 25))
        Add(app, 22, 6, R(40, 40, 50, 40))
        Add(app, 23, 7, R(5, 20))
        Return app
    End Function

    <Fact>
    Public Sub K25_K26_ObjectsAndIDsByTheme()
        Dim app As Application = QueryKernel()
        Assert.Equal(2L, CType(app.GetObjectByExternalID(2), OOCGeomBase).ExternalID)
        Assert.Equal(22, app.GetThemeByExternalID(6).ID)
        Assert.Null(app.GetObjectByExternalID(99))
        Assert.Equal(5L, CType(app.GetObjectByExternalID(KernelTests.Theme(app, 22), 5), OOCGeomBase).ExternalID)
        ' The expected arrays list the IDs in reverse order of the Add calls in QueryKernel (3,2,1
        ' and 7,6,5), so these asserts also fix that order.
        Assert.Equal(New Long() {3, 2, 1}, app.GetObjectsInTheme(KernelTests.Theme(app, 21)))
        Assert.Equal(New Long() {7, 6, 5}, app.GetObjectsNotInTheme(KernelTests.Theme(app, 21)))
    End Sub

    <Fact>
    Public Sub K27_ElementsByPoint()
        Dim app As Application = QueryKernel()
        ' (3,3) lies inside square 1 as well as island 3, yet only "3" is expected for theme 21.
        ' The lookup must therefore give the island, not its enclosing square.
        Assert.Equal("3", IDs(app.GetElementsByPoint(21, New OOCGeomBaseXYZR(3, 3, 0))))
        ' Without a theme, every theme is searched. Arc 5 and node 7 both pass through (5,20).
        Assert.Equal("5,7", IDs(app.GetElementsByPoint(New OOCGeomBaseXYZR(5, 20, 0))))
        ' An unknown theme ID gives Nothing, not an empty list.
        Assert.Null(app.GetElementsByPoint(99, New OOCGeomBaseXYZR(3, 3, 0)))
        ' Whatever point GetPointInPolygon returns, PointInArea must report it as inside (1) for
        ' the same square ring.
        Dim inside As OOCGeomBaseXYZR = app.GetPointInPolygon(R(0, 0, 10, 0, 10, 10, 0, 10, 0, 0))
        Assert.Equal(1, M_Math.PointInArea(inside, R(0, 0, 10, 0, 10, 10, 0, 10, 0, 0)))
    End Sub

    <Fact>
    Public Sub K28_ElementsByPolygon_WindowAndCrossing()
        Dim app As Application = QueryKernel()
        ' Window mode (False): the box from -1 to 11 encloses squares 1 and 3. Square 2, at x
        ' 20..30, lies outside.
        Assert.Equal("1,3", IDs(app.GetElementsByPoly(R(-1, -1, 11, -1, 11, 11, -1, 11, -1, -1), False)))
        ' Crossing mode (True): the band x 8..15 cuts square 1's edges. It misses island 3 (x
        ' 2..4) and square 2 (x 20..30), so only 1 is found, with or without the theme argument.
        Assert.Equal("1", IDs(app.GetElementsByPoly(R(8, -1, 15, -1, 15, 11, 8, 11, 8, -1), True)))
        Assert.Equal("1", IDs(app.GetElementsByPoly(R(8, -1, 15, -1, 15, 11, 8, 11, 8, -1), KernelTests.Theme(app, 21), True)))
        ' A two-point "polygon" gives an empty result, not Nothing.
        Assert.Empty(app.GetElementsByPoly(R(8, -1, 15, -1), True))
    End Sub

    ''' <summary>IsCrossing took the polygon's edges as endless lines: the edge (16,-4)-(12,-8) points at square 2.</summary>
    <Fact>
    Public Sub K28_CrossingIgnoresSquaresOnlyAnEdgeExtensionMeets()
        Dim app As Application = QueryKernel()
        ' Every edge of this hook lies at y ≤ -4, except its arm between x 38 and 40, which rises
        ' to y 12. Square 2 ends at x 30, so no square is inside the hook or cut by it.
        Dim hook As TORTERIOArray = R(10.5, -10, 40, -10, 40, 12, 38, 12, 38, -8, 16, -4, 12, -8, 10.5, -8, 10.5, -10)
        Assert.Empty(app.GetElementsByPoly(hook, True))
    End Sub

    <Fact>
    Public Sub K29_K31_ObjectsByAttributesAndArcsInPolygon()
        Dim app As Application = QueryKernel()
        ' The match is on the OOCObjectID that Add wrote by default. A value no object has gives
        ' an empty result, not Nothing.
        Assert.Equal("2", IDs(app.GetObjsByAttributes(Nothing, 21, KernelTests.Atts("OOCObjectID", "2"))))
        Assert.Empty(app.GetObjsByAttributes(Nothing, 21, KernelTests.Atts("OOCObjectID", "9")))
        ' This area spans x -5..25 and y 15..30. It holds all of arc 5, (0,20) to (20,25), but not
        ' arc 6 at y 40. Node 7 is inside too, but it belongs to theme 23.
        Dim big As New OOCGeomPoly(Nothing, 100, R(-5, 15, 25, 15, 25, 30, -5, 30, -5, 15), Nothing, 0)
        Assert.Equal("5", IDs(app.GetArcsInPolygon(big, 22, True)))
        Assert.Empty(app.GetArcsInPolygon(big, 21, True))
    End Sub

    ''' <summary>The ID filter worked only with two or more IDs, and then every ID had to match.</summary>
    <Fact>
    Public Sub K30_GISElementsByAreaAndObjectIDs()
        Dim app As Application = QueryKernel()
        ' Each expected array starts with a 0 ahead of the matched IDs.
        Assert.Equal(New Long() {0, 3}, app.GetGISElementsByProp(Nothing, 21, 50, 1, Nothing))
        ' With -1, -1 the ID list alone decides the result: {2} gives 2, and {2, 3} gives both,
        ' not only IDs matching every entry.
        Assert.Equal(New Long() {0, 2}, app.GetGISElementsByProp(Nothing, 21, -1, -1, New Long() {2}))
        Assert.Equal(New Long() {0, 2, 3}, app.GetGISElementsByProp(Nothing, 21, -1, -1, New Long() {2, 3}))
    End Sub

    ''' <summary>The neighbour IDs were never written onto the vertices.</summary>
    <Fact>
    Public Sub K32_NeighbourIDsOnTheOutline()
        Dim app As Application = QueryKernel()
        ' The outline runs (10,0), (20,0), (20,10), (10,10), (10,0) around the gap between squares
        ' 1 and 2. A neighbour's ID lands on the vertex that starts the shared edge: "2" on (20,0)
        ' for the edge x=20, and "1" on (10,10) for the edge x=10. Vertices of free edges get "".
        Dim v As TORTERIOArray = app.getNeighboursIs2Poly(21, R(10, 0, 20, 0, 20, 10, 10, 10, 10, 0), "")
        Dim ids As New List(Of String)
        For Each p As OOCGeomBaseXYZR In v
            ids.Add(p.TempStr)
        Next
        Assert.Equal({"", "2", "", "1", ""}, ids.ToArray)
    End Sub

    ''' <summary>
    ''' Two steps out, box 4 (above 1 and 2, touching 2 only) was marked as visited from 1, so the
    ''' step from 2 and every later search skipped it; the second step also raised (list changed
    ''' while read) and gave Nothing.
    ''' </summary>
    <Fact>
    Public Sub K32_NeighboursTwoStepsOutAndAfterwards()
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 10, 0, 10, 10, 0, 10))
        Add(app, 21, 2, R(10, 0, 20, 0, 20, 10, 10, 10))
        ' This L-shaped box shares the edge x=20, y 0..10, with square 2. Its upper arm starts at
        ' y 12, two units above squares 1 and 2, so it does not touch square 1.
        Add(app, 21, 4, R(20, 0, 30, 0, 30, 20, 0, 20, 0, 12, 20, 12))
        Dim objs As TORTERIOArray = KernelTests.Theme(app, 21).GeomObjects
        ' With depth 2 from square 1, the path is 1 → 2 → 4. Square 1 itself is part of the
        ' result.
        Assert.Equal("1,2,4", IDs(M_Math.CalcNeighbours(objs.Geom_GetByExternalID(1), objs, Nothing, 2)))
        ' With the default depth, a single step from square 2 reaches both 1 and 4. This call runs
        ' after the depth-2 search, so it also shows that nothing marked during that search
        ' carries over.
        Assert.Equal("1,4", IDs(M_Math.CalcNeighbours(objs.Geom_GetByExternalID(2), objs)))
    End Sub

    ''' <summary>A run joined to the first one held the joint vertex twice.</summary>
    <Fact>
    Public Sub K33_FreeEdgeRunsOfARing()
        Dim app As Application = QueryKernel()
        Dim themes As New TORTERIOArray : themes.Add(21)
        ' The ring starts at (10,10). Its left and right sides lie on squares 1 and 2, so the free
        ' runs are the bottom edge and the top edge, each listed from its own start.
        Dim parts As TORTERIOArray = app.SplitPolyByNeighbourV02(R(10, 10, 10, 0, 20, 0, 20, 10, 10, 10), themes, Nothing)
        Assert.Equal({"10 0;20 0", "20 10;10 10"}, {Pts(parts(0)), Pts(parts(1))})
        ' With "TORTERIOKey_1" as the fourth argument, the left side along square 1 is no longer
        ' taken as shared. Top, left and bottom then form one run from (20,10), and the joint
        ' vertex (10,10) appears once.
        parts = app.SplitPolyByNeighbourV02(R(10, 10, 10, 0, 20, 0, 20, 10, 10, 10), themes, Nothing, "TORTERIOKey_1")
        Assert.Equal("20 10;10 10;10 0;20 0", Pts(parts(0)))
        ' SplitPolyByNeighbour gives the same single run as SplitPolyByNeighbourV02 for the same
        ' input.
        parts = app.SplitPolyByNeighbour(R(10, 10, 10, 0, 20, 0, 20, 10, 10, 10), themes, Nothing, "TORTERIOKey_1")
        Assert.Equal("20 10;10 10;10 0;20 0", Pts(parts(0)))
    End Sub

    <Fact>
    Public Sub K37_AreaBalancePerObjectID()
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 10, 0, 10, 10, 0, 10), KernelTests.Atts("OOCObjectID", "7", "K", "a"))
        Add(app, 21, 2, R(20, 0, 30, 0, 30, 10, 20, 10), KernelTests.Atts("OOCObjectID", "7", "K", "b"))
        Add(app, 21, 3, R(2, 2, 4, 2, 4, 4, 2, 4), KernelTests.Atts("OOCObjectID", "8", "K", "a"))
        ' Island 3 is taken out of 1: nets 96 + 100 for ID 7, 4 for ID 8.
        Assert.Equal(196.0, app.GetAreaBalance(Nothing, 21, 7), 6)
        ' Island 3, with area 4, counts in full for ID 8 while the same 4 is taken out of polygon
        ' 1's area under ID 7.
        Assert.Equal(4.0, app.GetAreaBalance(Nothing, 21, 8), 6)
        ' An OOCObjectID that no polygon carries gives 0.0, not Nothing.
        Assert.Equal(0.0, app.GetAreaBalance(Nothing, 21, 9), 6)
        ' The filter formula substitutes each polygon's K value. Only polygon 1 has "a", so the
        ' balance keeps its net 96. An always-true filter gives the same 196 as no filter.
        Assert.Equal(96.0, app.GetAreaBalance(Nothing, 21, 7, "'<<K>>'=='a'"), 6)
        Assert.Equal(196.0, app.GetAreaBalance(Nothing, 21, 7, "1==1"), 6)
    End Sub

    ''' <summary>One polygon without OOCObjectID left Err set: every later polygon was skipped, the balance was Nothing.</summary>
    <Fact>
    Public Sub K37_PolygonWithoutObjectIDDoesNotStopTheBalance()
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 10, 0, 10, 10, 0, 10), KernelTests.Atts("X", "1"))
        Add(app, 21, 2, R(20, 0, 30, 0, 30, 10, 20, 10), KernelTests.Atts("OOCObjectID", "7"))
        ' Polygon 1 has no OOCObjectID and is left out. The balance for ID 7 is square 2's 100.
        Assert.Equal(100.0, app.GetAreaBalance(Nothing, 21, 7), 6)
        ' AreaBalance holds one entry, for ID 7. The polygon without an ID adds no entry.
        Assert.Equal(1, KernelTests.Theme(app, 21).AreaBalance.Count)
    End Sub

    <Fact>
    Public Sub K38_OffsetsOfSquaresAndLines()
        Dim app As Application = Kernel()
        ' A positive distance grows the closed square by 1 on every side. A negative distance
        ' shrinks it by 1, and the ring stays closed on its first point.
        Assert.Equal("-1 -1;11 -1;11 11;-1 11;-1 -1", Pts(app.GetPolyOffset(Nothing, R(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), 1)))
        Assert.Equal("1 1;9 1;9 9;1 9;1 1", Pts(app.GetPolyOffset(Nothing, R(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), -1)))
        ' For a line heading +x, a positive distance lands on its right, at y -2, and a negative
        ' one on its left, at y +2.
        Assert.Equal("0 -2;10 -2;20 -2", Pts(app.GetArcOffset(Nothing, R(0, 0, 10, 0, 20, 0), 2)))
        Assert.Equal("0 2;10 2;20 2", Pts(app.GetArcOffset(Nothing, R(0, 0, 10, 0, 20, 0), -2)))
        ' Heading south from (10,10), the right side is west, so x becomes 8. Heading west from
        ' (10,0), the right side is north, so y becomes 2. The corner lands at (8,2).
        Assert.Equal("8 10;8 2;0 2", Pts(app.GetArcOffset(Nothing, R(10, 10, 10, 0, 0, 0), 2)))
    End Sub

    ''' <summary>With the second leg at the larger angle the bisector point went behind the corner (-20,-20).</summary>
    <Fact>
    Public Sub K38_BisectorPointLiesInTheAngleAtLengthFromBothLegs()
        Dim corner As New OOCGeomBaseXYZR(0, 0, 0)
        ' The legs run along +x and +y from the origin. The point at distance 20 from both legs is
        ' (20,20), on the 45° bisector inside the angle.
        Assert.Equal("20 20", Pts({M_Math.AngleSymetrale(corner, New OOCGeomBaseXYZR(10, 0, 0), New OOCGeomBaseXYZR(0, 10, 0), 20, True)}))
    End Sub

    ''' <summary>GetPointPosition put a point behind and left of a line heading 225° on its right side.</summary>
    <Fact>
    Public Sub K38_LineOffsetKeepsItsSideAfterASharpTurn()
        Dim app As Application = Kernel()
        ' Heading 225° then back up: the right offset of the turn vertex lies outside the spike.
        Dim off As TORTERIOArray = app.GetArcOffset(Nothing, R(10, 10, 0, 0, 12, 10), 1)
        Dim turn As OOCGeomBaseXYZR = off(1)
        Assert.True(turn.X < -10 AndAlso turn.Y < -10, Pts(off))
    End Sub

    ''' <summary>Intersection2 took a horizontal line for a vertical one: the inset corner went to (-7, 26.4).</summary>
    <Fact>
    Public Sub K38_InsetCutsOffASpike()
        Dim app As Application = Kernel()
        ' (-24,7), (-7,7) and (13,7) lie on one horizontal line. Their inset counterparts all sit
        ' at y 9, since -2 moves inward, as with the square.
        Dim inset As TORTERIOArray = app.GetPolyOffset(Nothing, R(25, 0, 3, 20, -24, 7, -7, 7, 13, 7, 25, 0), -2)
        Assert.Equal("9.595 11.302;2.653 17.613;-15.236 9;-7 9;12.127 9;9.595 11.302", Pts(inset))
    End Sub

    ''' <summary>M1/W8: CenterLine(vertices) gave Nothing (no Nothing check after Intersection).</summary>
    <Fact>
    Public Sub M1_CenterLineOfALongRectangleAndAStrip()
        ' For a 100 by 10 rectangle, the line runs at y 5 from the right end to the left. The
        ' inner points 95 and 5 lie half the width in from each short end.
        Assert.Equal("100 5;95 5;5 5;0 5", Pts(M_Math.CenterLine(R(0, 0, 100, 0, 100, 10, 0, 10, 0, 0))))
        ' The bottom runs at y 0..3 and the top at y 10..13, so the middle stays between 4 and 9.
        ' The ends must land on the short sides at x 120 and x 0.
        Dim strip As TORTERIOArray = M_Math.CenterLine(R(0, 0, 40, 2, 80, 0, 120, 3, 120, 13, 80, 10, 40, 12, 0, 10, 0, 0))
        Assert.Equal(120.0, CType(strip(0), OOCGeomBaseXYZR).X, 6)
        Assert.Equal(0.0, CType(strip(strip.Count - 1), OOCGeomBaseXYZR).X, 6)
        For Each p As OOCGeomBaseXYZR In strip
            Assert.InRange(p.Y, 4.0, 9.0)
        Next
    End Sub

    ''' <summary>M1: the chain ran straight through a notch; crossings with level or upright edges went unseen.</summary>
    <Fact>
    Public Sub M1_CenterLineGoesRoundANotch()
        ' The notch is 2 wide (x 49..51) and reaches down to y 5, leaving a passage 5 high. Around
        ' it the line drops to y 2.5, the middle of 0..5, between x 46.5 and 53.5. Elsewhere it
        ' stays at y 10.
        Dim notched As TORTERIOArray = R(0, 0, 100, 0, 100, 20, 51, 20, 51, 5, 49, 5, 49, 20, 0, 20, 0, 0)
        Assert.Equal("100 10;90 10;61 10;53.5 2.5;46.5 2.5;39 10;10 10;0 10", Pts(M_Math.CenterLine(notched)))
    End Sub

    ''' <summary>K39: the chain stopped after one step (straight-ahead point never picked, vertical x horizontal missed).</summary>
    <Fact>
    Public Sub K39_CenterLineBetweenTwoPointsRunsEndToEnd()
        Dim app As Application = Kernel()
        Dim verts As TORTERIOArray = R(0, 0, 100, 0, 100, 10, 0, 10, 0, 0)
        ' The two points are the ends of the left short side. The line therefore starts at their
        ' midpoint, (0,5), and runs to (100,5), the reverse of CenterLine's order for the same
        ' rectangle.
        Assert.Equal("0 5;5 5;95 5;100 5", Pts(app.getCenterLine(Nothing, verts, New OOCGeomBaseXYZR(0, 0, 0), New OOCGeomBaseXYZR(0, 10, 0))))
    End Sub

    <Fact>
    Public Sub K40_K42_SegmentsAndDividePositions()
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 100, 0, 100, 10, 0, 10))
        Add(app, 22, 5, R(0, 5, 50, 5, 100, 5))
        Add(app, 22, 6, R(0, 50, 7, 50, 27, 50))
        ' The polygon is 100 by 10, and arc 5 runs along its middle from x 0. The strip areas 300,
        ' 300, 300 and 100 put cuts at x 30, 60 and 90: two lengths given, three cuts made.
        Dim d As New TORTERIOArray : d.Add(30.0) : d.Add(30.0)
        Dim areas As New List(Of Double)
        For Each piece As TORTERIOArray In app.GetSegmentetPoly(Nothing, 22, 21, 1, d)
            areas.Add(M_Math.CalcArea(piece))
        Next
        Assert.Equal({300.0, 300.0, 300.0, 100.0}, areas.ToArray)
        Dim d1 As New TORTERIOArray : d1.Add(10.0)
        ' Arc 6 is 27 long. The positions step by 10 along it and stay within that length. An ID
        ' that no arc has gives Nothing.
        Assert.Equal("5 50;15 50;25 50", Pts(app.GetArcDividePositions(Nothing, 6, d1, 1)))
        ' Called with a vertex list instead of an arc ID and a last argument of 11, the positions
        ' fall at 12 and 22.
        Assert.Equal("12 0;22 0", Pts(app.GetArcDividePositions(Nothing, R(0, 0, 7, 0, 27, 0), d1, 11)))
        Assert.Null(app.GetArcDividePositions(Nothing, 99, d1, 1))
    End Sub

    ''' <summary>The last cut only shaved the tip off the rest; the second piece was read anyway and the segmentation gave Nothing.</summary>
    <Fact>
    Public Sub K40_CutNearAPointedEndKeepsTheRestAsLastStrip()
        Dim app As Application = Kernel()
        ' The pentagon's tip is at (110,5), so its area is 1000 + 50 = 1050. A cut at 50 gives
        ' 500. The next cut, at 50 + 59.99 = 109.99, would shave only a sliver off the tip, so the
        ' remaining 550 stays one strip.
        Add(app, 21, 1, R(0, 0, 100, 0, 110, 5, 100, 10, 0, 10))
        Add(app, 22, 5, R(0, 5, 20, 5, 130, 5))
        Dim d As New TORTERIOArray : d.Add(50.0) : d.Add(59.99)
        Dim areas As New List(Of Double)
        For Each piece As TORTERIOArray In app.GetSegmentetPoly(Nothing, 22, 21, 1, d)
            areas.Add(Math.Round(M_Math.CalcArea(piece), 3))
        Next
        Assert.Equal({500.0, 550.0}, areas.ToArray)
    End Sub

    <Fact>
    Public Sub K40_PolygonWithoutAnArcStartingInsideIsNotSegmented()
        Dim app As Application = Kernel()
        ' Arc 6 lies at y 50, wholly outside polygon 1. No arc starts inside the polygon, so the
        ' result is Nothing.
        Add(app, 21, 1, R(0, 0, 100, 0, 100, 10, 0, 10))
        Add(app, 22, 6, R(0, 50, 7, 50, 27, 50))
        Dim d As New TORTERIOArray : d.Add(30.0) : d.Add(30.0)
        Assert.Null(app.GetSegmentetPoly(Nothing, 22, 21, 1, d))
    End Sub

    <Fact>
    Public Sub K43_K44_CutAndConnectArcs()
        Dim app As Application = Kernel()
        Add(app, 22, 5, R(0, 0, 10, 0, 20, 0, 30, 0))
        Add(app, 22, 9, R(30, 8, 40, 8))
        Add(app, 22, 10, R(50, 8, 40, 8))
        Add(app, 22, 11, R(90, 90, 95, 95))
        ' (15,0) lies on arc 5's middle segment. The arc keeps (0,0) to (15,0) under its own ID.
        ' The rest becomes a new object with a negative external ID, which is how it is picked out
        ' below.
        Assert.Equal(0, app.GISArcCut(New OOCKernelMessage, 22, 5, New OOCGeomBaseXYZR(15, 0, 0), Nothing))
        Assert.Equal("0 0;10 0;15 0", Pts(KernelTests.Geom(app, 22, 5).Vertizes))
        Dim piece As OOCGeomBase = KernelTests.Theme(app, 22).GeomObjects.Cast(Of OOCGeomBase).Single(Function(g) g.ExternalID < 0)
        Assert.Equal("15 0;20 0;30 0", Pts(piece.Vertizes))
        Dim ids As New TORTERIOArray : ids.Add(9L) : ids.Add(10L) : ids.Add(11L)
        ' Arcs 9 and 10 both end at (40,8), with 10 running backwards from x 50. Within tolerance
        ' 0.5 they merge into 9, running 30 → 50, and 10 is deleted. Arc 11 is far away and is
        ' left as it is.
        Assert.Equal(0, app.GISArcConnect(New OOCKernelMessage, 22, ids, 0.5))
        Assert.Equal("30 8;40 8;50 8", Pts(KernelTests.Geom(app, 22, 9).Vertizes))
        Assert.Null(KernelTests.Geom(app, 22, 10))
        Assert.NotNull(KernelTests.Geom(app, 22, 11))
        ' The host prints a DRAW for the new piece, quoting its negative ID, and a DELETE for arc
        ' 10.
        Dim out As String = pHost.ToString
        Assert.Contains("DRAW msg", out)
        Assert.Contains("1 objects [22:" & piece.ExternalID & "] rep 1", out)
        Assert.Contains("DELETE msg", out)
        Assert.Contains("1 objects [22:10]", out)
    End Sub

    ''' <summary>The second cut gave its piece the ID -9102 again: the piece was in no theme.</summary>
    <Fact>
    Public Sub K43_SecondCutOfAnArcKeepsAllThreePieces()
        Dim app As Application = Nothing
        KernelTests.HostOutput(Sub() app = KernelTests.StartKernel())
        Add(app, 11, 9102, R(800, 700, 900, 700))
        KernelTests.HostOutput(Sub()
                                   ' The first cut leaves 9102 as 800..830. The second point, 815,
                                   ' lies on that remaining part, so the same ID is cut twice and
                                   ' three pieces must exist.
                                   Assert.Equal(0, app.GISArcCut(New OOCKernelMessage, 11, 9102, New OOCGeomBaseXYZR(830, 700, 0), Nothing))
                                   Assert.Equal(0, app.GISArcCut(New OOCKernelMessage, 11, 9102, New OOCGeomBaseXYZR(815, 700, 0), Nothing))
                               End Sub)
        ' Only pieces starting at x ≥ 800 are kept, which separates this arc's pieces from
        ' anything else theme 11 holds after StartKernel.
        Dim pieces As List(Of String) = KernelTests.Theme(app, 11).GeomObjects.Cast(Of OOCGeomBase).Where(Function(g) g.Vertizes(0).X >= 800).Select(Function(g) Pts(g.Vertizes)).ToList
        pieces.Sort()
        Assert.Equal({"800 700;815 700", "815 700;830 700", "830 700;900 700"}, pieces.ToArray)
    End Sub

    ''' <summary>LineCut reported a cut for a point off the arc: the arc lost its vertices and an empty arc was added.</summary>
    <Fact>
    Public Sub K43_PointOffTheArcLeavesItWhole()
        Dim app As Application = Kernel()
        Add(app, 22, 8, R(0, 8, 10, 8, 20, 8))
        ' (50,50) is off the arc. The call still returns 0, but the arc keeps all three vertices
        ' and the theme still holds one object.
        Assert.Equal(0, app.GISArcCut(New OOCKernelMessage, 22, 8, New OOCGeomBaseXYZR(50, 50, 0), Nothing))
        Assert.Equal("0 8;10 8;20 8", Pts(KernelTests.Geom(app, 22, 8).Vertizes))
        Assert.Equal(1, KernelTests.Theme(app, 22).GeomObjects.Count)
    End Sub

    ''' <summary>
    ''' K45 by a closed area and by an open line (the line was closed as a polygon and lost in
    ''' AddAlignmentPoints: NullReferenceException), K46 merges two neighbours.
    ''' </summary>
    <Fact>
    Public Sub K45_K46_CutPolygonsAndMergeNeighbours()
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 10, 0, 10, 10, 0, 10))
        Add(app, 21, 2, R(10, 0, 20, 0, 20, 10, 10, 10))
        Add(app, 21, 3, R(40, 0, 50, 0, 50, 10, 40, 10))
        Add(app, 21, 4, R(40, 20, 50, 20, 50, 30, 40, 30))
        Dim ids As New TORTERIOArray : ids.Add(3L)
        ' The closed area covers x 45..60, so polygon 3 (x 40..50) splits into two halves of 50.
        ' Its ID 3 disappears.
        app.GISPolyCut(New OOCKernelMessage, 21, ids, R(45, -5, 60, -5, 60, 15, 45, 15, 45, -5))
        ids = New TORTERIOArray : ids.Add(4L)
        ' The open line x = 45 runs from y 15 to 35, crossing square 4 (y 20..30) all the way, so
        ' 4 also splits into two halves of 50.
        app.GISPolyCut(New OOCKernelMessage, 21, ids, R(45, 15, 45, 35))
        Assert.Null(KernelTests.Geom(app, 21, 3))
        Assert.Null(KernelTests.Geom(app, 21, 4))
        Assert.Equal("100,100,50,50,50,50", Areas(app, 21))
        ids = New TORTERIOArray : ids.Add(1L) : ids.Add(2L)
        ' Squares 1 and 2 merge into one square of 200. Neither external ID remains.
        app.GISPolyConnect(New OOCKernelMessage, 21, ids)
        Assert.Null(KernelTests.Geom(app, 21, 1))
        Assert.Null(KernelTests.Geom(app, 21, 2))
        Assert.Equal("200,50,50,50,50", Areas(app, 21))
        Dim out As String = pHost.ToString
        ' The output must name 21:3 and 21:1, the IDs that the cut and the merge removed.
        Assert.Contains("1 objects [21:3]", out)
        Assert.Contains("1 objects [21:1]", out)
    End Sub

    ''' <summary>The third ID was merged with the second after the second had gone into the first pair's polygon.</summary>
    <Fact>
    Public Sub K46_ThreePolygonsInARowBecomeOne()
        Dim app As Application = Nothing
        KernelTests.HostOutput(Sub() app = KernelTests.StartKernel())
        ' The three rectangles are 20, 30 and 20 wide and all 20 high: 400 + 600 + 400 = 1400
        ' after merging. The merged object carries the first ID's OOCObjectID.
        Add(app, 4000001, 9221, R(700, 700, 720, 700, 720, 720, 700, 720))
        Add(app, 4000001, 9222, R(720, 700, 750, 700, 750, 720, 720, 720))
        Add(app, 4000001, 9223, R(750, 700, 770, 700, 770, 720, 750, 720))
        KernelTests.HostOutput(Sub() app.GISPolyConnect(New OOCKernelMessage, 4000001, New TORTERIOArray From {9221L, 9222L, 9223L}))
        ' Filtering on x ≥ 700 separates the merged polygon from other objects in that theme.
        Dim merged As OOCGeomBase = KernelTests.Theme(app, 4000001).GeomObjects.Cast(Of OOCGeomBase).Single(Function(g) g.Vertizes(0).X >= 700)
        Assert.Equal(1400.0, merged.Area, 6)
        Assert.Equal("9221", KernelTests.Att(merged, "OOCObjectID"))
    End Sub

    ''' <summary>The second ID lay inside the first and was deleted; the third pair then looked it up (NullReferenceException).</summary>
    <Fact>
    Public Sub K46_ThreeIDsWhereTheSecondLiesInTheFirst()
        Dim app As Application = QueryKernel()
        ' Square 4 touches square 1, and island 3 lies inside 1. Connecting 1, 3 and 4 leaves one
        ' polygon of 200 beside the untouched square 2 (100).
        Add(app, 21, 4, R(10, 0, 20, 0, 20, 10, 10, 10))
        app.GISPolyConnect(New OOCKernelMessage, 21, New TORTERIOArray From {1L, 3L, 4L})
        Assert.Equal("100,200", Areas(app, 21))
    End Sub

    ''' <summary>RedrawParent added the grandparent to the list being enumerated (InvalidOperationException).</summary>
    <Fact>
    Public Sub K45_RedrawParentOfANestedPolygon()
        Dim app As Application = Kernel()
        ' Polygon 100 (100 by 100) contains 102 (40 by 40), which contains 101 (20 by 20). Cutting
        ' 101 with the last argument True must redraw its parent, 102.
        Add(app, 21, 100, R(100, 0, 200, 0, 200, 100, 100, 100))
        Add(app, 21, 102, R(130, 30, 170, 30, 170, 70, 130, 70))
        Add(app, 21, 101, R(140, 40, 160, 40, 160, 60, 140, 60))
        Dim ids As New TORTERIOArray : ids.Add(101L)
        app.GISPolyCut(New OOCKernelMessage, 21, ids, R(150, 30, 150, 70), True)
        Assert.Null(KernelTests.Geom(app, 21, 101))
        Assert.Contains("21:102", pHost.ToString)
    End Sub

    <Fact>
    Public Sub K50_ClipDeletesInsideNodesAndPolygons()
        Dim app As Application = Kernel()
        Add(app, 21, 1, R(0, 0, 10, 0, 10, 10, 0, 10))
        Add(app, 21, 2, R(10, 0, 20, 0, 20, 10, 10, 10))
        Add(app, 21, 3, R(40, 0, 50, 0, 50, 10, 40, 10))
        Add(app, 23, 7, R(5, 5))
        Add(app, 23, 8, R(45, 45))
        ' The boundary covers x -1..15. Square 1 lies inside and is deleted. Square 2 is clipped
        ' to x 15..20, leaving 50. Square 3 is untouched at 100. Node 7 at (5,5) is removed, and
        ' node 8 at (45,45) stays.
        Dim b As New TORTERIOArray : b.Add(R(-1, -1, 15, -1, 15, 11, -1, 11, -1, -1))
        app.ClipObjectsAll(b, False, True, True, True)
        Assert.Equal("100,50", Areas(app, 21))
        Assert.Null(KernelTests.Geom(app, 23, 7))
        Assert.NotNull(KernelTests.Geom(app, 23, 8))
        Assert.Contains("1 objects [23:7]", pHost.ToString)
    End Sub

    ''' <summary>With Atts2Change the vertex lists were cast to OOCGeomPoly (InvalidCastException).</summary>
    <Fact>
    Public Sub K51_SplitPolysWithAttributesToChange()
        Dim app As Application = Kernel()
        Add(app, 21, 3, R(40, 0, 50, 0, 50, 10, 40, 10))
        Add(app, 21, 4, R(52, 2, 54, 2, 54, 4, 52, 4), KernelTests.Atts("OOCObjectID", "0"))
        Dim g As New TORTERIOArray : g.Add(R(45, -5, 60, -5, 60, 15, 45, 15, 45, -5))
        ' Polygon 3 splits as in the cut above. The 250 equals the 15 by 20 splitting area minus
        ' the 50 it shares with polygon 3. Polygon 4 lies inside the splitting area, keeps its
        ' area of 4, and takes OOCObjectID 55 from the attributes to change.
        app.SplitPolys(New OOCKernelMessage, 21, g, KernelTests.Atts("OOCObjectID", "55"))
        Assert.Null(KernelTests.Geom(app, 21, 3))
        Assert.Equal("250,4,50,50", Areas(app, 21))
        ' The changed attribute is stored under the key "TORTERIOKey_OOCObjectID".
        Assert.Equal("55", CType(KernelTests.Geom(app, 21, 4).Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value)
    End Sub

    <Fact>
    Public Sub K53_FormulaEvaluationJScript()
        Dim app As Application = Kernel()
        Dim a As Collection = KernelTests.Atts("A", "21", "B", "Haus", "C", "1234.5", "D", "<<D>>")
        ' <<A>> is replaced by the attribute's value before evaluation. A leading "=" is optional.
        Assert.Equal("42", app.OOCFormulaEvalJS("<<A>>*2", a, Nothing, 0))
        Assert.Equal("42", app.OOCFormulaEvalJS("=<<A>>*2", a, Nothing, 0))
        Assert.Equal("Haus", app.OOCFormulaEvalJS("<<B>>", a, Nothing, 0))
        Assert.Equal("xHaus", app.OOCFormulaEvalJS("'x'+'<<B>>'", a, Nothing, 0))
        ' The text after ";" inside a placeholder is a number format: 1234.5 becomes 1234.50.
        Assert.Equal("1234.50", app.OOCFormulaEvalJS("<<C;0.00>>", a, Nothing, 0))
        ' When an attribute's value is its own placeholder, the result is **D**. Text that is not
        ' valid JavaScript, such as an open bracket, comes back substituted but unevaluated.
        Assert.Equal("**D**", app.OOCFormulaEvalJS("<<D>>", a, Nothing, 0))
        Assert.Equal("21*(2", app.OOCFormulaEvalJS("<<A>>*(2", a, Nothing, 0))
        ' OOCDISPREPSCALE takes the last argument, 2, so the formula gives 2 * 21 * 2 = 84.
        Assert.Equal("84", app.OOCFormulaEvalJS("<<OOCDISPREPSCALE>>*<<A>>*<<OOCDISPREPSCALE>>", a, Nothing, 2))
    End Sub

    ''' <summary>The scale and formatted values were written in the current culture ("0,5": JS comma operator; "1.234.50"), a JScript text "6.8999999999999995" was read in it ("6,9E+16").</summary>
    <Fact>
    Public Sub K53_ScaleAndFormatDoNotDependOnTheCulture()
        Dim app As Application = Kernel()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma and groups with a dot. Every expected value below
        ' uses invariant dot notation all the same.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim a As Collection = KernelTests.Atts("A", "20", "C", "1234.5")
            ' The scale 0.5 must reach the script as "0.5", giving 20 * 0.5 = 10.
            Assert.Equal("10", app.OOCFormulaEvalJS("<<A>>*<<OOCDISPREPSCALE>>", a, Nothing, 0.5))
            Assert.Equal("1,234.50", app.OOCFormulaEvalJS("<<C;#,##0.00>>", a, Nothing, 0))
            Assert.Equal("6.9", app.OOCFormulaEvalJS("(2.3*3).toString()", a, Nothing, 0))
        Finally
            ' The Finally block restores the thread's culture even when an assertion fails, so
            ' later facts on the same thread do not run under de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' VB path: VBX_ functions, text, a syntax mistake; text results of VBX_replace/TVN/TNN were
    ''' unquoted and "&amp;" was not taken for a formula, so joined texts failed.
    ''' </summary>
    <Fact>
    Public Sub K53_FormulaEvaluationVBScript()
        ' On the VB path, text results come back wrapped in quotes, while numbers and booleans
        ' come back bare, as "3" and "True" show.
        Assert.Equal("""yes""", M_FormulaEvalVB.OOCFormulaEval("VBX_iif(2>1,""yes"",""no"")"))
        Assert.Equal("3", M_FormulaEvalVB.OOCFormulaEval("1+VBX_iif(1=1,2,3)"))
        Assert.Equal("""Nr. A""", M_FormulaEvalVB.OOCFormulaEval("""Nr. "" + VBX_iif(2>1,""A"",""B"")"))
        Assert.Equal("""b""", M_FormulaEvalVB.OOCFormulaEval("VBX_StringPart(""a;b;c"",1,"";"")"))
        ' Input that is not a formula comes back unchanged.
        Assert.Equal("Haus Nr", M_FormulaEvalVB.OOCFormulaEval("Haus Nr"))
        Assert.Equal("True", M_FormulaEvalVB.OOCFormulaEval("2 > 1"))
        Assert.Equal("""aaxc""", M_FormulaEvalVB.OOCFormulaEval("""a"" & VBX_replace(""abc"",""b"",""x"")"))
        Assert.Equal("""Nr. abcxy""", M_FormulaEvalVB.OOCFormulaEval("""Nr. "" & VBX_TVN(""abc12"") & VBX_TNN(""12xy"")"))
        ' A missing closing bracket yields an error text naming the VBX_ function where parsing
        ' stopped.
        Assert.StartsWith("TORTERIO_VBExtender SyntaxError at 'VBX_iif' (missing matching bracket", M_FormulaEvalVB.OOCFormulaEval("1+VBX_iif(1=1,2,3"))
        Assert.StartsWith("TORTERIO_VBExtender SyntaxError at 'VBX_abc' (missing matching bracket", M_FormulaEvalVB.OOCFormulaEval("""Nr. "" & VBX_abc"))
    End Sub

    ''' <summary>OOCFormulaEval with a time limit: a hang fails the test instead of stalling the run.</summary>
    Private Shared Function EvalVB(FormulaStr As String) As String
        Dim res As String = Nothing
        ' A background thread does not keep the process alive if the evaluation never returns.
        ' Join with a limit lets the assertion fail after 10 s instead.
        Dim t As New Threading.Thread(Sub() res = M_FormulaEvalVB.OOCFormulaEval(FormulaStr)) With {.IsBackground = True}
        t.Start()
        ' Join returning True also guarantees that res, written on the other thread, is visible
        ' here.
        Assert.True(t.Join(10000), "no answer within 10 s: " & FormulaStr)
        Return res
    End Function

    ''' <summary>The blank after a comma or bracket stayed on the parameter: the VBX_ call failed and was evaluated again for ever.</summary>
    <Fact>
    Public Sub K53_VBXCallWithBlanksAfterCommasAndBrackets()
        ' Blanks after commas and after "(" must not change the arguments. VBX_TNR's result is
        ' joined without quotes ("x12").
        Assert.Equal("""Nr. 12""", EvalVB("""Nr. "" & VBX_StringPart(""A-12-B"", 1, ""-"")"))
        Assert.Equal("x12", EvalVB("""x"" & VBX_TNR( ""a12"")"))
    End Sub

    <Fact>
    Public Sub K53_SyntaxErrorInAVBXArgumentComesBack()
        ' Two string arguments with no comma between them must come back as a syntax error text,
        ' not loop.
        Assert.StartsWith("TORTERIO_VBExtender SyntaxError", EvalVB("""x"" & VBX_TNR(""a12"" ""b"")"))
    End Sub

    <Fact>
    Public Sub K54_EditorPicksHighlight()
        Dim app As Application = Kernel()
        Add(app, 13, 1, R(0, 0, 10, 0, 10, 10, 0, 10))
        Add(app, 13, 2, R(5, 5, 30, 5, 30, 30, 5, 30))
        Add(app, 13, 3, R(40, 0, 50, 0, 50, 10, 40, 10))
        Add(app, 21, 11, R(100, 0, 120, 0, 120, 10, 100, 10))
        Add(app, 21, 12, R(120, 0, 125, 0, 125, 10, 120, 10))
        Add(app, 21, 13, R(130, 0, 160, 0, 160, 10, 130, 10))
        ' (7,7) lies in both polygon 13:1 and polygon 13:2, where they overlap at 5..10.
        Assert.Equal(3, app.AcadPoint_FromEditor(New OOCGeomBaseXYZR(7, 7, 0)))
        Assert.Equal(0, app.AcadObject_FromEditor(11))
        ' The host lines are split on LF. Everything up to ": " is cut off each line, and Trim
        ' drops any CR left at the end.
        Dim lines As String() = pHost.ToString.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Expected order: the point pick highlights 13:1, then 13:2, then an empty highlight.
        ' Picking 11 highlights 21:11 and 21:13, but not 21:12, which touches 11.
        Assert.Equal({"1 objects [13:1]", "1 objects [13:2]", "0 objects []", "1 objects [21:11]", "1 objects [21:13]"},
                     Array.ConvertAll(lines, Function(l) l.Substring(l.IndexOf(": ") + 2).Trim))
    End Sub

    <Fact>
    Public Sub M2_M3_SimilarChildAndNormalDistance()
        Dim app As Application = Kernel()
        ' The child lies inside the parent. IsSimilar returns 1 and makes the host draw in theme
        ' 11.
        Dim parent As New OOCGeomPoly(KernelTests.Theme(app, 13), 1, R(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), Nothing, 0)
        Dim child As New OOCGeomPoly(Nothing, 50, R(2, 2, 8, 2, 8, 8, 2, 8, 2, 2), Nothing, 0)
        Assert.Equal(1, M_Math.IsSimilar(parent, child, app))
        Assert.Contains("DRAW msg", pHost.ToString)
        Assert.Contains("[11:", pHost.ToString)
        Dim foot As OOCGeomBaseXYZR = Nothing
        ' The point (3,1) is 1 away from the line through (1,2) and (5,2), and foot receives
        ' (3,2). For (8,1) the foot's x of 8 lies beyond the segment end at x 5, and the result is
        ' -1.
        Assert.Equal(1.0, M_Math.NormalDist(New OOCGeomBaseXYZR(1, 2, 0), New OOCGeomBaseXYZR(5, 2, 0), New OOCGeomBaseXYZR(3, 1, 0), foot), 6)
        Assert.Equal("3 2", Pts({foot}))
        Assert.Equal(-1.0, M_Math.NormalDist(New OOCGeomBaseXYZR(1, 2, 0), New OOCGeomBaseXYZR(5, 2, 0), New OOCGeomBaseXYZR(8, 1, 0), foot), 6)
    End Sub

End Class
