Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Xunit

''' <summary>Window jobs W18-W27 and their kernel calls, on the shipped sample data.</summary>
Public Class AreaJobsTests


    ''' <summary>
    ''' Formats a vertex as "X Y" through the default Double-to-string conversion, so integral
    ''' coordinates such as 10 and 80 give "10 80". The tests compare these strings rather than the
    ''' point objects.
    ''' </summary>
    Private Shared Function Pnt(ByVal P As Object) As String
        Return CType(P, OOCGeomBaseXYZR).X & " " & CType(P, OOCGeomBaseXYZR).Y
    End Function

    ''' <summary>Areas of the rings in a list, rounded and sorted.</summary>
    Private Shared Function Areas(ByVal Rings As TORTERIOArray) As Double()
        ' Rounding to four decimals absorbs floating-point noise from CalcArea. Sorting ascending
        ' lets the asserts compare areas whatever order the rings come back in.
        Return Rings.Cast(Of TORTERIOArray).Select(Function(r) Math.Round(M_Math.CalcArea(r), 4)).OrderBy(Function(a) a).ToArray
    End Function


    <Fact>
    Public Sub W18_Dissolve_MergesEachGroupOfEqualNeighbours()
        Dim app As Application = KernelTests.StartKernel()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000100)
        ' The string returned by HostOutput for the dissolve must contain both a delete message
        ' and a draw message.
        Dim host As String = KernelTests.HostOutput(Sub() app.DissolvePolys(Nothing, th.ID, Nothing, True, Nothing))
        Assert.Contains("DELETE msg", host)
        Assert.Contains("DRAW msg", host)
        ' 4101 and 4102 differ in FileNameLocal and stay apart; 4103-4105 become one polygon.
        Dim polys As List(Of OOCGeomBase) = th.GeomObjects.Cast(Of OOCGeomBase).ToList
        ' Expected: 4101 and 4102 keep 400 each, and the merged group 4103-4105 gives one polygon
        ' of 1200.
        Assert.Equal({400.0, 400.0, 1200.0}, polys.Select(Function(g) g.Area).OrderBy(Function(a) a).ToArray)
        ' Every polygon left after the dissolve carries a negative ExternalID, including the two
        ' that were not merged. The other tests use that same sign to pick out newly created
        ' objects.
        Assert.All(polys, Sub(g) Assert.True(g.ExternalID < 0))
        ' Only the merged 1200 polygon is checked for its Widmung value.
        Assert.Equal("Wald", KernelTests.Att(polys.Single(Function(g) g.Area = 1200), "Widmung"))
    End Sub

    <Fact>
    Public Sub K47_DissolveByAttributeNames_MergesPolygonsDifferingElsewhere()
        ' 4101 and 4102 differ only in FileNameLocal.
        Dim app As Application = KernelTests.StartKernel()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000100)
        ' Comparing only Widmung and OOCObjectID ignores FileNameLocal. So 4101 and 4102 (400
        ' each) merge into 800, next to the 1200 group; the fourth argument is False here, not
        ' True as in W18.
        KernelTests.HostOutput(Sub() app.DissolvePolys(Nothing, th.ID, {"Widmung", "OOCObjectID"}, False, Nothing))
        Assert.Equal({800.0, 1200.0}, th.GeomObjects.Cast(Of OOCGeomBase).Select(Function(g) g.Area).OrderBy(Function(a) a).ToArray)
    End Sub

    <Fact>
    Public Sub W19_IslandPoints_AreTheUnsharedEdgesInsideTheOutline()
        Dim app As Application = KernelTests.StartKernel()
        Dim ids As New TORTERIOArray
        ids.Add(4000001)
        app.DebugDrawEnable = True
        Dim res As TORTERIOArray = Nothing
        Dim host As String = KernelTests.HostOutput(Sub() res = app.GetIslandPoints(New OOCKernelMessage, ids, True))
        ' GetIslandPoints returns two parallel lists, starts in res(0) and ends in res(1). Entry i
        ' of both lists forms one edge, and the loop joins each pair into "x y-x y".
        Dim starts As TORTERIOArray = CType(res(0), TORTERIOArray), ends As TORTERIOArray = CType(res(1), TORTERIOArray)
        Dim edges As New List(Of String)
        ' The edge strings are sorted before the assert, so the order the kernel lists them in
        ' does not matter. The four expected edges trace the 10x10 square 10..20 by 80..90.
        For i As Integer = 0 To starts.Count - 1
            edges.Add(Pnt(starts(i)) & "-" & Pnt(ends(i)))
        Next
        ' The hole between 1070 and 1071.
        Assert.Equal({"10 80-10 90", "10 90-20 90", "20 80-10 80", "20 90-20 80"}, edges.OrderBy(Function(e) e).ToArray)
        ' The host output of this call, made with DebugDrawEnable on, must name 4 objects and
        ' colour 14.
        Assert.Contains("4 objects", host)
        Assert.Contains("colour 14", host)
    End Sub

    ''' <summary>Four rings framing the hole x+s..x+2s, y+s..y+2s, with vertices at the hole's corners.</summary>
    Private Shared Function Frame(x As Double, y As Double, s As Double) As TORTERIOArray()
        ' Worked with x=700, y=700, s=10: the bottom band 700..730 by 700..710 carries extra
        ' vertices at (710,710) and (720,710). The top band is 700..730 by 720..730, the left
        ' square 700..710 by 710..720 and the right square 720..730 by 710..720. Together they
        ' cover 800 around the empty 100 hole 710..720 by 710..720.
        Return {KernelTests.Ring(x, y, x + 3 * s, y, x + 3 * s, y + s, x + 2 * s, y + s, x + s, y + s, x, y + s),
                KernelTests.Ring(x, y + 2 * s, x + s, y + 2 * s, x + 2 * s, y + 2 * s, x + 3 * s, y + 2 * s, x + 3 * s, y + 3 * s, x, y + 3 * s),
                KernelTests.Ring(x, y + s, x + s, y + s, x + s, y + 2 * s, x, y + 2 * s),
                KernelTests.Ring(x + 2 * s, y + s, x + 3 * s, y + s, x + 3 * s, y + 2 * s, x + 2 * s, y + 2 * s)}
    End Function

    <Fact>
    Public Sub K48_IslandPointsOfTwoThemesComeAsOnePairOfLists()
        Dim app As Application = KernelTests.StartKernel()
        ' Modification is off while adding, as LoadTheme in OracleStandIn does for stored objects.
        ' Each ring gets its own ID from GetNewObjID.
        app.GeomModifyEnable = False
        ' Each pair is a theme ID and the frame's x. Theme 3010000 gets a frame at 700..730 and
        ' theme 12 one at 800..830, both at y 700..730 with s = 10.
        For Each t As Integer() In {({3010000, 700}), ({12, 800})}
            For Each r As TORTERIOArray In Frame(t(1), 700, 10)
                app.GeomAdd(New OOCKernelMessage, t(0), app.GetNewObjID, r, KernelTests.Atts("OOCObjectID", "1"))
            Next
        Next
        Dim res As TORTERIOArray = app.GetIslandPoints(New OOCKernelMessage, New TORTERIOArray From {3010000, 12}, True)
        ' Both themes come back as one pair of lists, not one pair per theme. Eight entries in
        ' each list match the four hole edges of each of the two frames.
        Assert.Equal(2, res.Count)
        Assert.Equal(8, CType(res(0), TORTERIOArray).Count)
        Assert.Equal(8, CType(res(1), TORTERIOArray).Count)
    End Sub

    <Fact>
    Public Sub W20_AngleSegmentedPoly_StripsAddUpToTheNetArea()
        Dim app As Application = KernelTests.StartKernel()
        Dim dist As New TORTERIOArray
        dist.Add(5)
        dist.Add(10)
        ' The call gets distances 5 and 10 and an angle of pi/4. The result is a list of strips,
        ' each itself a list of pieces, which the loop flattens into pieces.
        Dim strips As TORTERIOArray = app.GetAngleSegmentedPoly(New OOCKernelMessage, 4000001, 1041, dist, Math.PI / 4)
        Dim pieces As New TORTERIOArray
        For Each strip As TORTERIOArray In strips
            TORTERIOArray.ArrayAdd(pieces, strip)
        Next
        Assert.Equal(6, pieces.Count)
        ' 1041 (800) less its islands 1042 (12) and 1043 (42).
        Assert.Equal(KernelTests.Theme(app, 4000001).GeomObjects.Geom_GetByExternalID(1041).AreaNetto, Areas(pieces).Sum, 6)
        ' 746 = 800 - 12 - 42 is checked both against AreaNetto and as a fixed number. A wrong
        ' AreaNetto alone therefore cannot make the test pass.
        Assert.Equal(746.0, Areas(pieces).Sum, 6)
    End Sub

    ''' <summary>The cut lines were laid out by moving the caller's first line vertex.</summary>
    <Fact>
    Public Sub W20_SegmentPolyWithIslands_LeavesTheLineAsItIs()
        Dim app As Application = KernelTests.StartKernel()
        Dim poly As OOCGeomPoly = CType(KernelTests.Geom(app, 4000001, 1041), OOCGeomPoly)
        ' The line from GetAngleFakeCenterline is cut at distances 5 and 10 below. Its first
        ' vertex is kept as a string, not a reference, so a change made in place to that point
        ' object shows up in the comparison.
        Dim line As TORTERIOArray = M_Math.GetAngleFakeCenterline(poly, Math.PI / 4)
        Dim start As String = Pnt(line(0))
        Assert.Equal(6, M_Math.SegmentPolyWithIslands(line, poly, New TORTERIOArray From {5, 10}).Count)
        Assert.Equal(start, Pnt(line(0)))
    End Sub

    ''' <summary>With doCutting the crossings were overwritten by later edges; piece B then lacked the first crossing.</summary>
    <Fact>
    Public Sub AreaCut_DoCuttingCutsWhereTheLineCrossesTheOutline()
        KernelTests.StartKernel()
        ' Worked: the 10x10 square (area 100) is crossed by the vertical path x=5 from y=-5 to
        ' y=15, which sticks out at both ends. Cutting at the crossings (5,0) and (5,10) leaves
        ' two halves of 50; the last argument True is the doCutting of the summary.
        Dim pieces As TORTERIOArray = M_Math.AreaCut(KernelTests.Ring(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), KernelTests.Ring(5, -5, 5, 5, 5, 15), Nothing, False, True)
        Assert.Equal({50.0, 50.0}, Areas(pieces))
    End Sub

    <Fact>
    Public Sub AreaCut_RejectsACutPathWhoseLastInnerVertexLiesOutside()
        KernelTests.StartKernel()
        ' The path enters at (0,0), leaves the square through (10,5) and comes back to (10,10).
        Dim pieces As TORTERIOArray = M_Math.AreaCut(KernelTests.Ring(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), KernelTests.Ring(0, 0, 5, 5, 15, 5, 10, 10))
        ' A rejected path gives Nothing, not an empty list.
        Assert.Null(pieces)
    End Sub

    <Fact>
    Public Sub W21_ChildrenAndParents_OfTheBuildingFields()
        Dim app As Application = KernelTests.StartKernel()
        Dim th As cOOCTheme = KernelTests.Theme(app, 3010000)
        For Each poly As OOCGeomPoly In th.GeomObjects
            ' Called on every polygon of the theme before the links of 3001 and 3003 are read.
            poly.SetParentChildsInActive()
        Next
        Dim p3001 As OOCGeomPoly = CType(th.GeomObjects.Geom_GetByExternalID(3001), OOCGeomPoly)
        ' 3001 holds 3002 and 3003 as children, 3003's smallest enclosing parent is 3001, and 3001
        ' itself has no parent.
        Assert.Equal({3002L, 3003L}, p3001.ChildObjects.Cast(Of OOCGeomBase).Select(Function(g) g.ExternalID).OrderBy(Function(i) i).ToArray)
        Assert.Equal(3001L, CType(th.GeomObjects.Geom_GetByExternalID(3003), OOCGeomPoly).SmallestParent.ExternalID)
        Assert.Empty(p3001.ParentObjects)
    End Sub

    <Fact>
    Public Sub W22_ElementsByPoint_GivesTheSmallestPolygonAroundIt()
        Dim app As Application = KernelTests.StartKernel()
        ' (3,2) lies in island 1042, which lies in 1041. Single requires the hits to hold 1042
        ' alone, without the enclosing 1041.
        Dim hits As TORTERIOArray = app.GetElementsByPoint(KernelTests.Theme(app, 4000001), New OOCGeomBaseXYZR(3, 2, 0))
        Assert.Equal(1042L, CType(hits.Cast(Of OOCGeomBase).Single, OOCGeomBase).ExternalID)
    End Sub

    <Fact>
    Public Sub W23_InsertChildIslands_FillsTheHoleLeftByTwoChildren()
        Dim app As Application = KernelTests.StartKernel()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        Dim host As String = KernelTests.HostOutput(Sub() app.InsertChildIslands(New OOCKernelMessage, 4000001, True))
        ' Single proves the call adds exactly one object with a negative ExternalID, the new
        ' island.
        Dim added As OOCGeomBase = th.GeomObjects.Cast(Of OOCGeomBase).Single(Function(g) g.ExternalID < 0)
        Assert.Equal(100.0, added.Area, 6)
        ' Extents(0) and Extents(1) give 65..75 by 80..90, a 10x10 box whose 100 matches the area.
        Assert.Equal({65.0, 80.0, 75.0, 90.0}, {CType(added.Extents(0), OOCGeomBaseXYZR).X, CType(added.Extents(0), OOCGeomBaseXYZR).Y, CType(added.Extents(1), OOCGeomBaseXYZR).X, CType(added.Extents(1), OOCGeomBaseXYZR).Y})
        Assert.Equal("C", KernelTests.Att(added, "Baulandreserve"))
        Assert.Equal("400010201", KernelTests.Att(added, "OOCObjectID"))
        ' The host output names the new object as "themeID:ExternalID".
        Assert.Contains("4000001:" & added.ExternalID, host)
    End Sub

    <Fact>
    Public Sub K49_InsertChildIslands_InsertsOnlyWhenAsked()
        ' Beside 1080 and its hole: a parent whose four children ring a 20x20 hole.
        Dim app As Application = KernelTests.StartKernel()
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        app.GeomModifyEnable = False
        ' Parent 9800 covers 690..770 both ways (80x80 = 6400). Frame(700,700,20) puts its four
        ' children over 700..760 around the hole 720..740, 20x20 = 400.
        app.GeomAdd(New OOCKernelMessage, 4000001, 9800, KernelTests.Ring(690, 690, 770, 690, 770, 770, 690, 770), KernelTests.Atts("OOCObjectID", "P"))
        For Each r As TORTERIOArray In Frame(700, 700, 20)
            app.GeomAdd(New OOCKernelMessage, 4000001, app.GetNewObjID, r, KernelTests.Atts("OOCObjectID", "C"))
        Next
        app.GeomModifyEnable = True
        Dim count As Integer = th.GeomObjects.Count
        ' With False the call only returns the hole rings: 100 is the sample hole that W23 fills,
        ' 400 the new one. Abs makes the check independent of the ring's sign, and the unchanged
        ' count proves nothing was inserted.
        Assert.Equal({100.0, 400.0}, Areas(app.InsertChildIslands(New OOCKernelMessage, 4000001, False)).Select(Function(a) Math.Abs(a)).OrderBy(Function(a) a).ToArray)
        Assert.Equal(count, th.GeomObjects.Count)
        Dim rings As TORTERIOArray = Nothing
        KernelTests.HostOutput(Sub() rings = app.InsertChildIslands(New OOCKernelMessage, 4000001, True))
        Assert.Equal(2, rings.Count)
        ' With True both holes are inserted as two new objects.
        Assert.Equal(count + 2, th.GeomObjects.Count)
    End Sub

    ''' <summary>With GeomModifyEnable off the new island was stored under a positive ID, as if loaded from the store.</summary>
    <Fact>
    Public Sub K49_NewIslandGetsAnUnstoredID()
        Dim app As Application = KernelTests.StartKernel()
        app.GeomModifyEnable = False
        KernelTests.HostOutput(Sub() app.InsertChildIslands(New OOCKernelMessage, 4000001, True))
        ' With modification off the inserted island must still get a negative ID; it is picked out
        ' with Single as in W23.
        Assert.Equal(100.0, KernelTests.Theme(app, 4000001).GeomObjects.Cast(Of OOCGeomBase).Single(Function(g) g.ExternalID < 0).Area, 6)
    End Sub

    <Fact>
    Public Sub W24_TempCheckBPL_RedrawsObjectsWithoutLocalFile()
        KernelTests.StartKernel()
        Dim host As String = KernelTests.HostOutput(Sub() M_Math.TempCheckBPL())
        ' The regex collects "themeID:ExternalID" pairs, the ID possibly negative, from the host
        ' output. Sorting makes the comparison independent of drawing order.
        Dim drawn As String() = Text.RegularExpressions.Regex.Matches(host, "\d+:-?\d+").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value).OrderBy(Function(s) s).ToArray
        Assert.Equal({"3010000:3003", "4000001:1041", "4000001:1060"}, drawn)
    End Sub

    <Fact>
    Public Sub W25_SmallAreas_FindsSmallPolygonsAndLoops()
        Dim app As Application = KernelTests.StartKernel()
        app.DebugDrawEnable = True
        Dim res As TORTERIOArray = Nothing
        ' Both findings have area 0.0025, below the limit 0.01 passed here.
        Dim host As String = KernelTests.HostOutput(Sub() res = app.GetSmallAreas(0.01, -1))
        Assert.Equal(2, res.Count)
        ' res(0) is a small polygon, whose TempStr is not "V". res(1) is a loop flagged "V" with
        ' TempDbl 13.
        Dim poly As TORTERIOArray = CType(res(0), TORTERIOArray), loopRing As TORTERIOArray = CType(res(1), TORTERIOArray)
        Assert.NotEqual("V", poly.TempStr)
        Assert.Equal(0.0025, M_Math.CalcArea(poly), 6)
        Assert.Equal("V", loopRing.TempStr)
        Assert.Equal(0.0025, M_Math.CalcArea(loopRing), 6)
        Assert.Equal(13.0, loopRing.TempDbl)
        ' In .NET the dot matches no newline. So "colour 1" must appear on the line right after
        ' the one ending in "colour 2".
        Assert.Matches("colour 2\r?\n.*colour 1", host)
    End Sub

    <Fact>
    Public Sub W26_CompareThemes_GivesPiecesNonStandardInBothThemes()
        Dim app As Application = KernelTests.StartKernel()
        ' 4000001 has no default object in the settings; give it one so its pieces can differ.
        KernelTests.Theme(app, 4000001).StandardValCol = KernelTests.Atts("OOCObjectID", "400010201")
        ' CompareThemes returns pieces in res(0) and outlines in res(1).
        Dim res As TORTERIOArray = app.CompareThemes(4000001, 4000650, False)
        ' Only the overlap of 1050 and 2001 lies in non-standard polygons of both themes.
        Dim pieces As TORTERIOArray = CType(res(0), TORTERIOArray)
        ' Distinct drops repeated vertices such as a closing point, leaving the four corners of
        ' the square 60..70 by 5..15. Single requires exactly one piece.
        Assert.Equal({"60 15", "60 5", "70 15", "70 5"}, CType(pieces.Cast(Of TORTERIOArray).Single, TORTERIOArray).Cast(Of Object).Select(Function(p) Pnt(p)).Distinct.OrderBy(Function(s) s).ToArray)
        ' Outlines of the overlay's parts other than the largest, and the hole between 1070 and 1071.
        Assert.Equal({100.0, 900.0, 1200.0, 1200.0}, Areas(CType(res(1), TORTERIOArray)))
    End Sub

    <Fact>
    Public Sub W27_TmpThemeSplit_CutsThePlanIntoTheUseTheme()
        Dim app As Application = KernelTests.StartKernel()
        Dim dest As New Collection
        ' The destination attributes go into a Collection keyed by each attribute's Key, as
        ' LoadTheme builds them. OOCObjectID is given as the number 400010202 and read back below
        ' as the string "400010202".
        For Each a As TORTERIOAttribute In {New TORTERIOAttribute("Baulandreserve", ""), New TORTERIOAttribute("NutzungsUeberschreibung", ""), New TORTERIOAttribute("OOCObjectID", 400010202)}
            dest.Add(a, a.Key)
        Next
        app.TmpThemeSplit(4000650, New TORTERIOArray, 4000001, dest)
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        Assert.Null(th.GeomObjects.Geom_GetByExternalID(1050))
        ' The pieces of 2001, inside and outside the former 1050; with the rest of 1050 they cover 700.
        For Each x As Double In {65, 75}
            ' (65,10) and (75,10) probe the two pieces. Each must measure 100 and carry the
            ' destination attributes, with Baulandreserve emptied.
            Dim piece As OOCGeomBase = CType(app.GetElementsByPoint(th, New OOCGeomBaseXYZR(x, 10, 0))(0), OOCGeomBase)
            Assert.Equal(100.0, piece.Area, 6)
            Assert.Equal("400010202", KernelTests.Att(piece, "OOCObjectID"))
            Assert.Equal("", KernelTests.Att(piece, "Baulandreserve"))
        Next
        ' The sum covers every object whose lower X is at least 40 and whose upper Y is at most
        ' 20, the area of the former 1050. 1041 keeps its "A".
        Assert.Equal(700.0, th.GeomObjects.Cast(Of OOCGeomBase).Where(Function(g) CType(g.Extents(0), OOCGeomBaseXYZR).X >= 40 AndAlso CType(g.Extents(1), OOCGeomBaseXYZR).Y <= 20).Sum(Function(g) g.Area), 6)
        Assert.Equal("A", KernelTests.Att(th.GeomObjects.Geom_GetByExternalID(1041), "Baulandreserve"))
    End Sub

    <Fact>
    Public Sub K52_TmpThemeSplit_ReassignsOnlyWhatLiesUnderThePlan()
        ' A planning box inside 9301 on its edge to 9302.
        Dim app As Application = KernelTests.StartKernel()
        app.GeomModifyEnable = False
        ' Layout: 9301 spans 700..760 by 700..740 and 9302 spans 760..780 by 700..740. The plan
        ' 9303 spans 740..760 by 710..730, with its right side on the shared edge x=760.
        app.GeomAdd(New OOCKernelMessage, 4000001, 9301, KernelTests.Ring(700, 700, 760, 700, 760, 740, 700, 740), KernelTests.Atts("OOCObjectID", "B"))
        app.GeomAdd(New OOCKernelMessage, 4000001, 9302, KernelTests.Ring(760, 700, 780, 700, 780, 740, 760, 740), KernelTests.Atts("OOCObjectID", "N"))
        app.GeomAdd(New OOCKernelMessage, 4000650, 9303, KernelTests.Ring(740, 710, 760, 710, 760, 730, 740, 730), KernelTests.Atts("OOCObjectID", "400065002"))
        app.GeomModifyEnable = True
        KernelTests.HostOutput(Sub() app.TmpThemeSplit(4000650, New TORTERIOArray, 4000001, KernelTests.Atts("OOCObjectID", "D")))
        Dim th As cOOCTheme = KernelTests.Theme(app, 4000001)
        Dim at As Func(Of Double, Double, String) = Function(x, y) KernelTests.Att(app.GetElementsByPoint(th, New OOCGeomBaseXYZR(x, y, 0))(0), "OOCObjectID")
        ' (750,720) lies in the plan and takes "D", and (720,720) in the rest of 9301 keeps "B".
        ' (770,720) in 9302 keeps "N" though the plan touches it, and (45,10) in the sample data
        ' must read "400010203".
        Assert.Equal({"D", "B", "N", "400010203"}, {at(750, 720), at(720, 720), at(770, 720), at(45, 10)})
    End Sub

    <Fact>
    Public Sub K34_FindDoublePolys_ReportsOverlapsButNotChildren()
        Dim app As Application = KernelTests.StartKernel()
        ' The unchanged sample theme must report no overlapping polygons at all.
        Assert.Empty(app.FindDoublePolys(4000001))
        app.GeomModifyEnable = False
        ' Strip 1099, 10..60 by 50..55, overlaps 1060. Every reported group must be exactly the
        ' pair 1060 and 1099.
        app.GeomAdd(New OOCKernelMessage, 4000001, 1099, KernelTests.Ring(10, 50, 60, 50, 60, 55, 10, 55), KernelTests.Atts("OOCObjectID", "1"))
        Dim found As TORTERIOArray = app.FindDoublePolys(4000001)
        Assert.NotEmpty(found)
        Assert.All(found.Cast(Of TORTERIOArray), Sub(g) Assert.Equal({1060L, 1099L}, g.Cast(Of OOCGeomBase).Select(Function(p) p.ExternalID).OrderBy(Function(i) i).ToArray))
    End Sub

    ''' <summary>An unknown theme ID left the tolerance ten times finer for all later work.</summary>
    <Fact>
    Public Sub K34_K48_UnknownThemeLeavesTheToleranceAsItWas()
        Dim app As Application = KernelTests.StartKernel()
        ' The tolerance is read once and compared after each call with the unknown theme 99.
        ' Record.Exception catches whatever FindDoublePolys throws, so the second check still
        ' runs.
        Dim tol As Double = app.GeomTolerance
        Assert.Null(app.GetIslandPoints(New OOCKernelMessage, New TORTERIOArray From {99}, True))
        Assert.Equal(tol, app.GeomTolerance)
        Record.Exception(Function() app.FindDoublePolys(99))
        Assert.Equal(tol, app.GeomTolerance)
    End Sub

    <Fact>
    Public Sub K41_DissolvedOutlines_MergeMatchingNeighboursAndChildren()
        Dim app As Application = KernelTests.StartKernel()
        ' 4104 belongs to the Wald group, which comes back as one 1200 ring. TempStr lists the
        ' merged IDs in hex separated by ";": 4103 = 0x1007, 4104 = 0x1008, 4105 = 0x1009; empty
        ' entries are dropped before comparing.
        Dim wald As TORTERIOArray = app.GetDisolvedOutline(Nothing, 4000100, 4104, KernelTests.Atts("OOCObjectID", "400010002"))
        Assert.Equal({1200.0}, Areas(wald))
        Assert.Equal({"1007", "1008", "1009"}, wald.TempStr.Split(";"c).Where(Function(s) s <> "").OrderBy(Function(s) s).ToArray)
        ' Body 1060 plus its two children merged into one island outline.
        Dim withIslands As New TORTERIOArray
        withIslands.Add(KernelTests.Atts("OOCObjectID", "400010201"))
        ' GetDisolvedOutlineAttributeAr takes a list of attribute collections, here a single one
        ' matching 1060's body.
        Assert.Equal({200.0, 1200.0}, Areas(app.GetDisolvedOutlineAttributeAr(Nothing, 4000001, 1060, withIslands)))
        ' The children of 1080 enclose a hole: their outline covers 400, the children 300.
        Assert.Equal({400.0}, Areas(app.GetChildDisolvedOutline(Nothing, 4000001, 1080, Nothing, True)))
    End Sub

    ''' <summary>With attributes, a lone differing child was dropped and a lone matching child came back.</summary>
    <Fact>
    Public Sub K41_ChildOutlineWithAttributesIsThatOfTheDifferingChildren()
        Dim app As Application = KernelTests.StartKernel()
        app.GeomModifyEnable = False
        app.GeomAdd(New OOCKernelMessage, 3010000, 9500, KernelTests.Ring(700, 700, 760, 700, 760, 740, 700, 740), KernelTests.Atts("OOCObjectID", "P"))
        app.GeomAdd(New OOCKernelMessage, 3010000, 9501, KernelTests.Ring(710, 710, 720, 710, 720, 720, 710, 720), KernelTests.Atts("OOCObjectID", "X"))
        app.GeomAdd(New OOCKernelMessage, 3010000, 9502, KernelTests.Ring(730, 710, 745, 710, 745, 720, 730, 720), KernelTests.Atts("OOCObjectID", "Y"))
        app.GeomAdd(New OOCKernelMessage, 3010000, 9600, KernelTests.Ring(800, 700, 860, 700, 860, 740, 800, 740), KernelTests.Atts("OOCObjectID", "P"))
        app.GeomAdd(New OOCKernelMessage, 3010000, 9601, KernelTests.Ring(810, 710, 820, 710, 820, 720, 810, 720), KernelTests.Atts("OOCObjectID", "X"))
        ' 9500 is 60x40. Child 9501 (10x10) has the given X, and 9502 (15x10 = 150) has Y, so the
        ' outline is that of 9502 alone. 9600's only child 9601 matches X, so there is no outline
        ' and the result is Nothing.
        Assert.Equal({150.0}, Areas(app.GetChildDisolvedOutline(Nothing, 3010000, 9500, KernelTests.Atts("OOCObjectID", "X"))))
        Assert.Null(app.GetChildDisolvedOutline(Nothing, 3010000, 9600, KernelTests.Atts("OOCObjectID", "X")))
    End Sub

    ''' <summary>Islands 289 (hex 121) and 33 (hex 21) inside their parent 9800.</summary>
    <Fact>
    Public Sub K41_IslandWhoseHexIDLiesInsideAnEarlierOneIsOutlinedToo()
        Dim app As Application = KernelTests.StartKernel()
        app.GeomModifyEnable = False
        app.GeomAdd(New OOCKernelMessage, 4000001, 9800, KernelTests.Ring(700, 700, 760, 700, 760, 740, 700, 740), KernelTests.Atts("OOCObjectID", "P"))
        app.GeomAdd(New OOCKernelMessage, 4000001, 289, KernelTests.Ring(705, 705, 710, 705, 710, 710, 705, 710), KernelTests.Atts("OOCObjectID", "C"))
        app.GeomAdd(New OOCKernelMessage, 4000001, 33, KernelTests.Ring(720, 705, 725, 705, 725, 710, 720, 710), KernelTests.Atts("OOCObjectID", "C"))
        app.GeomModifyEnable = True
        Dim body As New TORTERIOArray From {KernelTests.Atts("OOCObjectID", "P")}
        ' 2400 is the 60x40 body of 9800, and each island is 5x5 = 25. The text "21" appears
        ' inside "121", yet both islands are outlined.
        Assert.Equal({25.0, 25.0, 2400.0}, Areas(app.GetDisolvedOutlineAttributeAr(Nothing, 4000001, 9800, body)))
    End Sub

    ''' <summary>Body 289 (hex 121) holds island 9801; in it 9802 and 33 (hex 21) carry the body's attributes.</summary>
    <Fact>
    Public Sub K41_IDsHandledWithAnIslandLeaveLongerIDsWhole()
        Dim app As Application = KernelTests.StartKernel()
        app.GeomModifyEnable = False
        For Each p As Object() In {New Object() {289L, "P", 700, 760}, New Object() {9801L, "C", 705, 730}, New Object() {9802L, "P", 708, 720}, New Object() {33L, "P", 710, 715}}
            ' Each entry holds the ID, the OOCObjectID and the square's low and high coordinate.
            ' 289 spans 700..760, 9801 705..730, 9802 708..720 and 33 710..715, nested in that
            ' order.
            app.GeomAdd(New OOCKernelMessage, 4000001, CLng(p(0)), KernelTests.Ring(p(2), p(2), p(3), p(2), p(3), p(3), p(2), p(3)), KernelTests.Atts("OOCObjectID", CStr(p(1))))
        Next
        app.GeomModifyEnable = True
        Dim body As New TORTERIOArray From {KernelTests.Atts("OOCObjectID", "P")}
        ' The first ";"-separated entry must be exactly "121", 289 in hex. It stays whole even
        ' though "21", the hex form of 33, lies inside it.
        Assert.Equal("121", app.GetDisolvedOutlineAttributeAr(Nothing, 4000001, 289, body).TempStr.Split(";"c)(0))
    End Sub

    ''' <summary>9501 and 9502 side by side inside their parent 9500; inside IDs are given in hex.</summary>
    <Fact>
    Public Sub K32_K41_NeighbourIDsInsideAParent()
        Dim app As Application = KernelTests.StartKernel()
        app.GeomModifyEnable = False
        ' These rings repeat their first vertex to close, so each has five vertices.
        app.GeomAdd(New OOCKernelMessage, 3010000, 9500, KernelTests.Ring(700, 700, 760, 700, 760, 740, 700, 740, 700, 700), KernelTests.Atts("OOCObjectID", "P"))
        app.GeomAdd(New OOCKernelMessage, 3010000, 9501, KernelTests.Ring(710, 710, 720, 710, 720, 720, 710, 720, 710, 710), KernelTests.Atts("OOCObjectID", "X"))
        app.GeomAdd(New OOCKernelMessage, 3010000, 9502, KernelTests.Ring(720, 710, 730, 710, 730, 720, 720, 720, 720, 710), KernelTests.Atts("OOCObjectID", "X"))
        app.GeomModifyEnable = True
        ' Lists each vertex's TempStr in ring order.
        Dim tags As Func(Of Object, String()) = Function(v) CType(v, TORTERIOArray).Cast(Of OOCGeomBaseXYZR).Select(Function(p) p.TempStr).ToArray
        Dim ring As TORTERIOArray = KernelTests.Ring(710, 710, 720, 710, 720, 720, 710, 720, 710, 710)
        ' Tag i names the neighbour across the edge from vertex i to i+1. Only the edge
        ' (720,710)-(720,720) is shared with 9502, and every other edge borders the parent 9500;
        ' the ID goes in as Hex(9501), "251D".
        Assert.Equal({"9500", "9502", "9500", "9500", "9500"}, tags(app.getNeighboursIs2Poly(KernelTests.Theme(app, 3010000), ring, Hex(9501))))
        ' Dissolving 9501 with its matching neighbour 9502 gives 20x10 = 200. The merged outline
        ' borders only the parent.
        Dim outline As TORTERIOArray = app.GetDisolvedOutline(Nothing, 3010000, 9501, KernelTests.Atts("OOCObjectID", "X"), True, True)
        Assert.Equal(200.0, M_Math.CalcArea(outline(0)), 6)
        Assert.All(tags(outline(0)), Sub(t) Assert.Equal("9500", t))
    End Sub

    <Fact>
    Public Sub K41_DisolvedOutlineFromAll_DissolvesEachGroupOnce()
        KernelTests.StartKernel()
        ' The filter keeps rings whose vertices all lie at x 640..700, where the Wald group lies.
        Dim all As TORTERIOArray = M_Math.MABaseApp.GetDisolvedOutlineFromAll()
        ' The Wald group 4103-4105 comes back once, not once per member.
        Assert.Single(all.Cast(Of TORTERIOArray).Where(Function(r) r.Cast(Of OOCGeomBaseXYZR).All(Function(v) v.X >= 640 AndAlso v.X <= 700)))
    End Sub

End Class
