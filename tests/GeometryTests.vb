Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports solbeZa
Imports Xunit

''' <summary>
''' The geometry jobs of solbeZa's CGeometry, called as a caller would, on shapes built here
''' through the same interfaces the code uses (a 0.001 grid: false origin 0,0 and 1000 units).
''' </summary>
Public Class GeometryTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so m_Geo and m_SR are fresh each
    ''' time, and Assert.Same checks against this run's m_SR compare with the exact object the
    ''' shapes were given.
    ''' </summary>
    Private ReadOnly m_Geo As New CGeometry("GeometryTests", norbelorLogCategory.norbelorUtilities, norbelorLogPath.norbelorLogPath)
    Private ReadOnly m_SR As ISpatialReference = Grid()

    ''' <summary>
    ''' Units are cells per map unit, so the default of 1000 gives a 0.001 resolution and Grid(100)
    ''' gives 0.01. The false origin at 0,0 places every test coordinate in the positive quadrant
    ''' the grid covers.
    ''' </summary>
    Private Shared Function Grid(Optional ByVal dblUnits As Double = 1000) As ISpatialReference
        Dim pSR As ISpatialReference = New UnknownCoordinateSystemClass
        pSR.SetFalseOriginAndUnits(0, 0, dblUnits)
        Return pSR
    End Function

    ''' <summary>A shape of the given kind through x0, y0, x1, y1, ... (polygons closed).</summary>
    Private Shared Function Shape(ByVal pShape As IPointCollection, ByVal pSR As ISpatialReference, ParamArray xy As Double()) As IGeometry
        ' The spatial reference is set before any point is added, so each vertex joins a shape
        ' that already has its grid.
        CType(pShape, IGeometry).SpatialReference = pSR
        ' Values are read in x, y pairs stepping by two, and a trailing odd value is ignored; for
        ' example, 0, 0, 10, 0 gives the points (0,0) and (10,0).
        For i As Integer = 0 To xy.Length - 2 Step 2
            pShape.AddPoint(MapPoint(xy(i), xy(i + 1), pSR))
        Next
        ' Only polygons are closed. Polylines keep their vertices as given, which lets tests build
        ' closed paths such as the triangle used in the RemoveDangles test.
        If TypeOf pShape Is IPolygon Then CType(pShape, IPolygon).Close()
        Return CType(pShape, IGeometry)
    End Function

    ''' <summary>A square drawn clockwise from its lower left corner.</summary>
    Private Shared Function Square(ByVal x As Double, ByVal y As Double, ByVal s As Double, ByVal pSR As ISpatialReference) As IGeometry
        ' The path goes up, right, then down, which is clockwise and so gives an exterior ring. It
        ' repeats the first corner, so each square holds 5 points, which the clone and union tests
        ' count on.
        Return Shape(New Polygon, pSR, x, y, x, y + s, x + s, y + s, x + s, y, x, y)
    End Function

    Private Shared Function Area(ByVal g As IGeometry) As Double
        ' Polygons report a positive area for exterior rings and subtract the area of holes.
        Return CType(g, IArea).Area
    End Function

    Private Shared Function Parts(ByVal g As IGeometry) As Integer
        ' Counts the rings of a polygon or the paths of a polyline, including holes.
        Return CType(g, IGeometryCollection).GeometryCount
    End Function

    ''' <summary>How often the precision search for strOp starts while action runs (its lines in Workflow.txt).</summary>
    Private Shared Function PrecisionSearches(ByVal strOp As String, ByVal action As Action) As Integer
        ' The log is looked for in Data\Log\Workflow.txt, one folder above the folder of the
        ' assembly that holds CGeometry.
        Dim strLog As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(CGeometry).Assembly.Location), "..", "Data", "Log", "Workflow.txt"))
        ' Lines already in the log are counted first and skipped afterwards, so only entries
        ' written while the action runs are counted. A missing log counts as zero lines.
        Dim before As Integer = If(File.Exists(strLog), File.ReadAllLines(strLog).Length, 0)
        action()
        ' An entry counts only when it ends with the entering message for exactly this operation
        ' name, so searches started by other operations are not included.
        Return File.ReadAllLines(strLog).Skip(before).Count(Function(l) l.EndsWith("solbeZa.AlterPrecision - " & strOp & ": Entering"))
    End Function

    ' ---- Overlay two shapes ----

    <Fact>
    Public Sub IntersectsTwoPolygonsAsUpdateHydroDoes()
        Dim pSub As IGeometry = Square(0, 0, 100, m_SR)
        Dim pLand As IGeometry = Square(50, 50, 100, m_SR)
        ' Both inputs are simplified first, as a caller would do before overlaying them.
        m_Geo.SimplifyNorbelor(pSub)
        m_Geo.SimplifyNorbelor(pLand)
        Dim pOut As IGeometry = m_Geo.IntersectNorbelor(pSub, pLand, esriGeometryDimension.esriGeometry2Dimension)
        ' The squares overlap in [50,100] x [50,100], so the intersection has an area of 50 x 50 =
        ' 2500.
        Assert.Equal(2500, Area(pOut), 6)
        ' The result carries the input's own spatial reference object, not a copy of it.
        Assert.Same(m_SR, pOut.SpatialReference)

        ' Shapes that only touch give an empty polygon of area 0, never Nothing.
        Dim pNext As IGeometry = Square(100, 0, 100, m_SR)
        Dim blnOK As Boolean
        ' blnOK is passed ByRef and reports whether the overlay succeeded, even when the result is
        ' empty.
        Dim pNone As IGeometry = m_Geo.IntersectNorbelor(pSub, pNext, esriGeometryDimension.esriGeometry2Dimension, blnOK)
        Assert.True(blnOK)
        Assert.Equal(esriGeometryType.esriGeometryPolygon, pNone.GeometryType)
        Assert.True(pNone.IsEmpty)
        Assert.Equal(0, CInt(Area(pNone)))
    End Sub

    ''' <summary>
    ''' Both squares are 100 x 100 and overlap in 2500. The union is 10000 + 10000 - 2500 = 17500
    ''' and forms one ring. Each difference is 10000 - 2500 = 7500. The symmetric difference is two
    ''' such L-shapes, 15000 in total, in two parts.
    ''' </summary>
    <Fact>
    Public Sub UnionDifferenceAndSymmetricDifferenceOfTwoPolygons()
        Dim pA As IGeometry = Square(0, 0, 100, m_SR)
        Dim pB As IGeometry = Square(50, 50, 100, m_SR)
        Dim pOut As IGeometry = m_Geo.UnionNorbelor(pA, pB)
        Assert.Equal(17500, Area(pOut), 6)
        Assert.Equal(1, Parts(pOut))
        ' The inputs are not touched.
        Assert.Equal(5, CType(pA, IPointCollection).PointCount)

        Assert.Equal(7500, Area(m_Geo.DifferenceNorbelor(pA, pB)), 6)
        Dim pSym As IGeometry = m_Geo.SymmetricDiffNorbelor(pA, pB)
        Assert.Equal(15000, Area(pSym), 6)
        Assert.Equal(2, Parts(pSym))
    End Sub

    <Fact>
    Public Sub CutsAPolygonAndAPolylineIntoLeftAndRight()
        ' The cutter runs north along x = 30: the left side is west of it.
        Dim pCutter As IPolyline = Shape(New Polyline, m_SR, 30, -10, 30, 110)
        ' The outputs are passed ByRef and filled by CutNorbelor. They are reused for the polyline
        ' cut below, which overwrites them.
        Dim pLeft As IGeometry = Nothing
        Dim pRight As IGeometry = Nothing
        m_Geo.CutNorbelor(Square(0, 0, 100, m_SR), pCutter, pLeft, pRight)
        ' The cutter at x = 30 splits the 100 x 100 square into a 30 x 100 strip of 3000 and a 70
        ' x 100 strip of 7000.
        Assert.Equal(3000, Area(pLeft), 6)
        Assert.Equal(7000, Area(pRight), 6)
        Assert.Equal(30, pLeft.Envelope.XMax, 6)

        ' A horizontal line from 0 to 100 at y = 50 is cut into a 30-long piece west of the cutter
        ' and a 70-long piece east of it.
        m_Geo.CutNorbelor(Shape(New Polyline, m_SR, 0, 50, 100, 50), pCutter, pLeft, pRight)
        Assert.Equal(30, CType(pLeft, IPolyline).Length, 6)
        Assert.Equal(70, CType(pRight, IPolyline).Length, 6)
    End Sub

    ' ---- Relational tests ----

    <Fact>
    Public Sub CrossesTellsCrossingLines()
        ' The two diagonals meet inside both lines at (5,5), so they cross. The parallel lines at
        ' y = 0 and y = 5 never meet.
        Assert.True(m_Geo.CrossesNorbelor(Shape(New Polyline, m_SR, 0, 0, 10, 10), Shape(New Polyline, m_SR, 0, 10, 10, 0)))
        Assert.False(m_Geo.CrossesNorbelor(Shape(New Polyline, m_SR, 0, 0, 10, 0), Shape(New Polyline, m_SR, 0, 5, 10, 5)))
    End Sub

    <Fact>
    Public Sub AlterPrecisionRelRunsEachRelation()
        Dim pBig As IGeometry = Square(0, 0, 100, m_SR)
        ' Each case holds the operation name, the other shape and the expected answer, with pBig
        ' as the first shape. The mixed-case "Within" shows the name is matched without regard to
        ' case. The square at -10 with side 200 encloses pBig, so pBig lies within it. The square
        ' at 100,0 shares the edge x = 100, so it touches. A point on the edge at (50,0) is not
        ' contained.
        Dim cases As New List(Of Tuple(Of String, IGeometry, Boolean)) From {
            Tuple.Create("CONTAINS", Square(10, 10, 10, m_SR), True),
            Tuple.Create("Within", Square(-10, -10, 200, m_SR), True),
            Tuple.Create("DISJOINT", Square(200, 200, 10, m_SR), True),
            Tuple.Create("EQUALS", Square(0, 0, 100, m_SR), True),
            Tuple.Create("OVERLAPS", Square(50, 50, 100, m_SR), True),
            Tuple.Create("TOUCHES", Square(100, 0, 50, m_SR), True),
            Tuple.Create("CROSSES", Shape(New Polyline, m_SR, -10, 50, 110, 50), True),
            Tuple.Create("TOUCHES", Square(10, 10, 10, m_SR), False),
            Tuple.Create("CONTAINS", CType(MapPoint(50, 50, m_SR), IGeometry), True),
            Tuple.Create("CONTAINS", CType(MapPoint(50, 0, m_SR), IGeometry), False)}
        For Each c In cases
            Dim strOp As String = c.Item1
            ' The result is seeded with the opposite of the expected value, so a pass proves the
            ' call wrote to it.
            Dim blnResult As Boolean = Not c.Item3
            m_Geo.AlterPrecisionRel(strOp, pBig, c.Item2, blnResult)
            Assert.True(c.Item3 = blnResult, c.Item1)
            ' On success the operation name comes back unchanged, case included. A failed search
            ' replaces it with "failed", as the retry test shows.
            Assert.Equal(c.Item1, strOp)
        Next
        ' The input keeps its own spatial reference object.
        Assert.Same(m_SR, pBig.SpatialReference)
        ' A polygon does not hold its boundary: a point on the edge is not within it either.
        Dim strWithin As String = "WITHIN"
        ' The result is seeded True, so False can only come from the call itself.
        Dim blnWithin As Boolean = True
        m_Geo.AlterPrecisionRel(strWithin, MapPoint(50, 0, m_SR), pBig, blnWithin)
        Assert.False(blnWithin)
    End Sub

    ' ---- Simplify and clone ----

    <Fact>
    Public Sub SimplifyReplacesTheCallersVariableWithASimplifiedCopy()
        ' A bow tie: its two triangles cross at (5,5).
        Dim pBow As IGeometry = Shape(New Polygon, m_SR, 0, 0, 10, 10, 10, 0, 0, 10)
        ' The original reference is kept so the test can show that SimplifyNorbelor replaced the
        ' caller's ByRef variable rather than changing the shape in place.
        Dim pOriginal As IGeometry = pBow
        Dim blnOK As Boolean
        m_Geo.SimplifyNorbelor(pBow, False, blnOK)
        Assert.True(blnOK)
        Assert.NotSame(pOriginal, pBow)
        ' The crossing splits the bow tie into triangles (0,0),(5,5),(0,10) and
        ' (5,5),(10,10),(10,0). Each has a base of 10 and a height of 5, so each area is 25, for
        ' 50 in total.
        Assert.Equal(50, Area(pBow), 6)
        Assert.Equal(2, Parts(pBow))
        Assert.All(Enumerable.Range(0, 2), Sub(i) Assert.True(CType(CType(pBow, IGeometryCollection).Geometry(i), IRing).IsExterior))
        Assert.Equal(1, Parts(pOriginal))

        ' The copy is snapped to the 0.001 grid first.
        Dim pLine As IGeometry = Shape(New Polyline, m_SR, 0.00049, 0, 10.0004, 0)
        ' On the 0.001 grid, 0.00049 rounds to 0 and 10.0004 rounds to 10, so the snapped copy
        ' starts at exactly 0 and ends at exactly 10.
        m_Geo.ForceSimplifyNorbelor(pLine)
        Assert.Equal(0, CType(pLine, IPolyline).FromPoint.X)
        Assert.Equal(10, CType(pLine, IPolyline).ToPoint.X)
    End Sub

    <Fact>
    Public Sub SimplifyLeavesWhatItCannotSimplify()
        ' The inputs are a point, an empty polygon, a square with no spatial reference, and
        ' Nothing. For each one the variable stays the same object and both flags come back False,
        ' although they were seeded True.
        Dim inputs As IGeometry() = {MapPoint(1, 2, m_SR), New Polygon With {.SpatialReference = m_SR}, Square(0, 0, 10, Nothing), Nothing}
        For Each pIn As IGeometry In inputs
            Dim g As IGeometry = pIn
            Dim blnOK As Boolean = True
            Dim blnEmpty As Boolean = True
            m_Geo.SimplifyNorbelor(g, False, blnOK, blnEmpty)
            Assert.Same(pIn, g)
            Assert.False(blnOK)
            Assert.False(blnEmpty)
        Next
    End Sub

    <Fact>
    Public Sub CloneGeometryGivesAnIndependentCopy()
        Dim pA As IGeometry = Square(0, 0, 10, m_SR)
        ' The clone gets one extra vertex. The source keeps its 5 points while the clone has 6,
        ' and the clone shares the source's spatial reference object.
        Dim pB As IGeometry = m_Geo.CloneGeometry(pA)
        CType(pB, IPointCollection).AddPoint(MapPoint(20, 20, m_SR))
        Assert.Equal(5, CType(pA, IPointCollection).PointCount)
        Assert.Equal(6, CType(pB, IPointCollection).PointCount)
        Assert.Same(m_SR, pB.SpatialReference)
        ' A Nothing input gives Nothing back rather than an error.
        Assert.Null(m_Geo.CloneGeometry(Nothing))
    End Sub

    ''' <summary>
    ''' The precision retries: a non-simple input fails every grid AlterPrecision tries, so it
    ''' gives up and the caller retries on simplified inputs; vertices beyond the integer grid
    ''' (2^53 cells) succeed once AlterPrecision has coarsened the units.
    ''' </summary>
    <Fact>
    Public Sub PrecisionRetriesRecoverFailedOperations()
        Dim pBow As IGeometry = Shape(New Polygon, m_SR, 0, 0, 10, 10, 10, 0, 0, 10)
        Dim pSq As IGeometry = Square(0, 0, 10, m_SR)
        Dim blnOK As Boolean
        Dim pOut As IGeometry = Nothing
        ' The search gives up once; the retry then runs on the simplified inputs and needs no second one.
        Assert.Equal(1, PrecisionSearches("Intersection", Sub() pOut = m_Geo.IntersectNorbelor(pBow, pSq, esriGeometryDimension.esriGeometry2Dimension, blnOK)))
        Assert.True(blnOK)
        Assert.Equal(50, Area(pOut), 6)
        Assert.Equal(2, Parts(pBow))
        ' The same for the other operations, and when the bow tie, on the finer grid, is the operator.
        Dim Bow As Func(Of IGeometry) = Function() Shape(New Polygon, m_SR, 0, 0, 10, 10, 10, 0, 0, 10)
        ' The square here uses Grid(100), a 0.01 grid, while the bow tie on the 0.001 grid is the
        ' operator. Only one search still starts.
        Assert.Equal(1, PrecisionSearches("Intersection", Sub() pOut = m_Geo.IntersectNorbelor(Square(0, 0, 10, Grid(100)), Bow(), esriGeometryDimension.esriGeometry2Dimension)))
        Assert.Equal(50, Area(pOut), 6)
        ' Only the left triangle meets the 5 x 5 square, and it overlaps it in the half below the
        ' diagonal, (0,0),(5,5),(0,5), an area of 12.5. The right triangle touches the square only
        ' at (5,5). So the difference is 50 - 12.5 = 37.5.
        Assert.Equal(1, PrecisionSearches("Difference", Sub() pOut = m_Geo.DifferenceNorbelor(Bow(), Square(0, 0, 5, m_SR))))
        Assert.Equal(37.5, Area(pOut), 6)
        ' The symmetric difference is 37.5 from the bow tie plus the 25 - 12.5 = 12.5 of the
        ' square outside it, 50 in total.
        Assert.Equal(1, PrecisionSearches("SymmetricDiff", Sub() pOut = m_Geo.SymmetricDiffNorbelor(Bow(), Square(0, 0, 5, m_SR))))
        Assert.Equal(50, Area(pOut), 6)
        ' Cut simplifies the cutter for its retry too: the caller's variable gets the copy.
        Dim pCutter As IPolyline = Shape(New Polyline, m_SR, 2, -10, 2, 20)
        Dim pCutterIn As IPolyline = pCutter
        Dim pLeft As IGeometry = Nothing
        Dim pRight As IGeometry = Nothing
        Assert.Equal(1, PrecisionSearches("Cut", Sub() m_Geo.CutNorbelor(Bow(), pCutter, pLeft, pRight)))
        ' At a given x, the left triangle spans y from x to 10 - x, a height of 10 - 2x.
        ' Integrating that height from x = 0 to x = 2 gives 20 - 4 = 16, which leaves 50 - 16 = 34
        ' on the right.
        Assert.Equal(16, Area(pLeft), 6)
        Assert.Equal(34, Area(pRight), 6)
        ' The cutter is passed ByRef, and the retry leaves a simplified copy in the caller's
        ' variable.
        Assert.NotSame(pCutterIn, pCutter)
        ' The hull of the bow tie's four corners is the full 10 x 10 square, with an area of 100.
        Assert.Equal(100, Area(m_Geo.ConvexHullNorbelor(Bow())), 6)

        Dim strOp As String = "CONTAINS"
        Dim blnResult As Boolean = True
        ' On a non-simple first shape the relation cannot be evaluated. The name comes back as
        ' "failed" and the result as False, even though (1,5) lies inside the left triangle.
        m_Geo.AlterPrecisionRel(strOp, Shape(New Polygon, m_SR, 0, 0, 10, 10, 10, 0, 0, 10), MapPoint(1, 5, m_SR), blnResult)
        Assert.Equal("failed", strOp)
        Assert.False(blnResult)
        ' On units past the upper bound the search turns downward once, and still gives up.
        Dim pHuge As ISpatialReference = Grid(1000000000000.0)
        strOp = "CONTAINS"
        m_Geo.AlterPrecisionRel(strOp, Shape(New Polygon, pHuge, 0, 0, 10, 10, 10, 0, 0, 10), Square(0, 0, 10, pHuge), blnResult)
        Assert.Equal("failed", strOp)

        ' With 1E10 units, vertices 3,000,000 from the origin lie beyond the grid.
        Dim pFine As ISpatialReference = Grid(10000000000.0)
        ' 3,000,000 x 1E10 = 3E16 cells, which is more than 2^53 (about 9.007E15), so these
        ' vertices cannot be stored as integers on the given grid.
        Dim pA As IGeometry = Square(3000000, 0, 100, pFine)
        pOut = m_Geo.IntersectNorbelor(pA, Square(3000050, 50, 100, pFine), esriGeometryDimension.esriGeometry2Dimension)
        Assert.Equal(2500, Area(pOut), 6)
        ' The result keeps the caller's spatial reference object.
        Assert.Same(pFine, pOut.SpatialReference)
        Dim x0, y0, dblUnits As Double
        pFine.GetFalseOriginAndUnits(x0, y0, dblUnits)
        ' The units read back as 1E10, so the coarsened grid the search used did not change the
        ' caller's reference.
        Assert.Equal(10000000000.0, dblUnits)
        Assert.Equal(7500, Area(m_Geo.DifferenceNorbelor(pA, Square(3000050, 50, 100, pFine))), 6)

        strOp = "WITHIN"
        ' The 10 x 10 square at 3000010,10 lies inside pA. The relation succeeds, so the name
        ' comes back unchanged.
        m_Geo.AlterPrecisionRel(strOp, Square(3000010, 10, 10, pFine), pA, blnResult)
        Assert.Equal("WITHIN", strOp)
        Assert.True(blnResult)
    End Sub

    ''' <summary>Nothing, empty or unreferenced inputs: the overlays return Nothing, Union a copy of the other shape.</summary>
    <Fact>
    Public Sub OverlaysRefuseMissingInputs()
        Dim pA As IGeometry = Square(0, 0, 100, m_SR)
        Dim pEmpty As IGeometry = New Polygon With {.SpatialReference = m_SR}
        Dim pNoSR As IGeometry = Square(0, 0, 100, Nothing)
        ' Each missing, empty or unreferenced operand makes Intersect, Difference and
        ' SymmetricDiff return Nothing.
        For Each pOther As IGeometry In {Nothing, pEmpty, pNoSR}
            Assert.Null(m_Geo.IntersectNorbelor(pA, pOther, esriGeometryDimension.esriGeometry2Dimension))
            Assert.Null(m_Geo.DifferenceNorbelor(pA, pOther))
            Assert.Null(m_Geo.SymmetricDiffNorbelor(pA, pOther))
        Next
        ' With one side Nothing, the union returns a new copy of the other side, with the same
        ' area of 10000.
        Dim pCopy As IGeometry = m_Geo.UnionNorbelor(Nothing, pA)
        Assert.NotSame(pA, pCopy)
        Assert.Equal(10000, Area(pCopy), 6)
        Assert.Equal(10000, Area(m_Geo.UnionNorbelor(pA, pEmpty)), 6)
        ' A polygon joined with a polyline, or with a shape that has no spatial reference, gives
        ' Nothing.
        Assert.Null(m_Geo.UnionNorbelor(pA, Shape(New Polyline, m_SR, 0, 0, 1, 1)))
        Assert.Null(m_Geo.UnionNorbelor(pA, pNoSR))
        ' Two empty shapes give an empty shape of their own type.
        Dim pNone As IGeometry = m_Geo.UnionNorbelor(New Polyline With {.SpatialReference = m_SR}, New Polyline With {.SpatialReference = m_SR})
        Assert.Equal(esriGeometryType.esriGeometryPolyline, pNone.GeometryType)
        Assert.True(pNone.IsEmpty)
    End Sub

    ' ---- Union of a cursor's features ----

    Private Shared Function SquaresCursor(ByVal intColumns As Integer, ByVal intRows As Integer) As IFeatureCursor
        ' The square grid is written as a shapefile in a new temporary folder, so each call reads
        ' features of its own.
        Dim strFolder As String = TestData.NewTempFolder()
        Dim geoms As New List(Of NetTopologySuite.Geometries.Geometry)
        Dim rows As New List(Of Object())
        For i As Integer = 0 To intColumns - 1
            For j As Integer = 0 To intRows - 1
                ' Square i, j covers [10i, 10i + 10] x [10j, 10j + 10], so neighbours share edges
                ' and the whole grid is intColumns x intRows x 100 in area.
                geoms.Add(TestData.Rect(i * 10, j * 10, i * 10 + 10, j * 10 + 10))
                ' The Id is the running count after the add, so ids run from 1 to intColumns x
                ' intRows.
                rows.Add(New Object() {geoms.Count})
            Next
        Next
        TestData.WriteShapefile(Path.Combine(strFolder, "squares.shp"), geoms.ToArray(), {"Id:I"}, rows.ToArray(), TestData.PrjFeet)
        Dim pWorkspace As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(strFolder, 0)
        ' A Nothing filter returns every feature. Passing False means the cursor does not recycle
        ' rows, so each fetched feature is its own object.
        Return pWorkspace.OpenFeatureClass("squares").Search(Nothing, False)
    End Function

    <Fact>
    Public Sub ConstructUnionMergesTheFeaturesOfAShapefile()
        Dim pSR As ISpatialReference = Nothing
        ' pSR is passed ByRef as Nothing and comes back set to the reference carried by the
        ' result.
        Dim pOut As IGeometry = m_Geo.ConstructUnionNorbelor(SquaresCursor(3, 1), pSR)
        Assert.Equal(esriGeometryType.esriGeometryPolygon, pOut.GeometryType)
        ' Three adjacent 10 x 10 squares merge into one 30 x 10 polygon with an area of 300.
        Assert.Equal(300, Area(pOut), 6)
        Assert.Equal(1, Parts(pOut))
        Assert.NotNull(pSR)
        Assert.Same(pSR, pOut.SpatialReference)

        ' Point features are gathered into one multipoint.
        Dim strFolder As String = TestData.NewTempFolder()
        TestData.WriteShapefile(Path.Combine(strFolder, "pts.shp"), {New NetTopologySuite.Geometries.Point(1, 2), New NetTopologySuite.Geometries.Point(3, 4)}, _
                                {"Id:I"}, {New Object() {1}, New Object() {2}}, TestData.PrjFeet)
        Dim pWorkspace As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(strFolder, 0)
        pOut = m_Geo.ConstructUnionNorbelor(pWorkspace.OpenFeatureClass("pts").Search(Nothing, False))
        Assert.Equal(esriGeometryType.esriGeometryMultipoint, pOut.GeometryType)
        Assert.Equal(2, CType(pOut, IPointCollection).PointCount)
    End Sub

    ''' <summary>250 features: two full runs of 100 and a run of 50 are unioned, then joined.</summary>
    <Fact>
    Public Sub ConstructUnion2MergesFeaturesInRuns()
        ' A 25 x 10 grid gives 250 squares of 100 each, 25000 in total. They join into one part
        ' reaching x = 25 x 10 = 250.
        Dim pOut As IGeometry = m_Geo.ConstructUnionNorbelor2(SquaresCursor(25, 10))
        Assert.Equal(25000, Area(pOut), 6)
        Assert.Equal(1, Parts(pOut))
        Assert.Equal(250, pOut.Envelope.XMax, 6)
    End Sub

    ' ---- Build a shape from one input ----

    <Fact>
    Public Sub BuffersAPolygonAndVerifiesIt()
        Dim pSq As IGeometry = Square(0, 0, 100, m_SR)
        Dim dblDist As Double = 10
        Dim blnVerified As Boolean
        ' dblDist is passed by reference but stays at 10. blnVerified reports the check of the
        ' buffer against the input.
        Dim pOut As IGeometry = m_Geo.BufferNorbelor(pSq, dblDist, True, blnVerified)
        Assert.True(blnVerified)
        Assert.Equal(10, dblDist)
        ' A square, four 100 x 10 strips and four rounded corners.
        Assert.InRange(Area(pOut), 14300, 10000 + 4000 + Math.PI * 100)
        Assert.Equal(-10, pOut.Envelope.XMin, 3)

        ' A negative buffer shrinks the square and is verified to lie inside it.
        dblDist = -10
        blnVerified = False
        ' A buffer of -10 leaves an 80 x 80 square, 6400 in area.
        Assert.Equal(6400, Area(m_Geo.BufferNorbelor(pSq, dblDist, True, blnVerified)), 6)
        Assert.True(blnVerified)
    End Sub

    <Fact>
    Public Sub ConvexHullOfABentAndAStraightLine()
        ' The bent line's hull is the triangle (0,0),(10,0),(10,10), half of a 10 x 10 square, so
        ' 50.
        Assert.Equal(50, Area(m_Geo.ConvexHullNorbelor(Shape(New Polyline, m_SR, 0, 0, 10, 0, 10, 10))), 6)
        ' A straight line has no area, so it gets a buffer of a thousandth of its length.
        Dim pThin As IGeometry = m_Geo.ConvexHullNorbelor(Shape(New Polyline, m_SR, 0, 0, 500, 0))
        Assert.Equal(esriGeometryType.esriGeometryPolygon, pThin.GeometryType)
        ' 500 / 1000 = 0.5 on each side gives a strip 500 long and 1 wide, about 500 in area,
        ' which reaches y = 0.5.
        Assert.InRange(Area(pThin), 499, 501)
        Assert.Equal(0.5, pThin.Envelope.YMax, 3)
    End Sub

    <Fact>
    Public Sub CircleIsARegularPolygonOfTheAskedVertexCount()
        For Each n As Integer In {8, 11}
            ' The centre is (100,100) with a radius of 10, drawn once with 8 vertices and once
            ' with 11.
            Dim pCircle As IPolygon = m_Geo.CircleNorbelor(MapPoint(100, 100, m_SR), 10, n)
            ' Closed rings repeat their first vertex.
            Assert.Equal(n + 1, CType(pCircle, IPointCollection).PointCount)
            ' A regular n-gon with circumradius r has area n / 2 x r^2 x sin(2 pi / n). For n = 8
            ' this is 4 x 100 x sin(pi / 4), about 282.84.
            Assert.Equal(n / 2 * 100 * Math.Sin(2 * Math.PI / n), Area(pCircle), 2)
            ' An XMax of exactly 110 means one vertex lies due east of the centre.
            Assert.Equal(110, pCircle.Envelope.XMax, 3)
        Next
        ' Two vertices cannot form a polygon, so the result is Nothing.
        Assert.Null(m_Geo.CircleNorbelor(MapPoint(0, 0, m_SR), 10, 2))
    End Sub

    <Fact>
    Public Sub EnvelopeToPolygonDrawsTheRectangleClockwise()
        Dim pEnv As IEnvelope = New EnvelopeClass
        pEnv.PutCoords(0, 0, 30, 20)
        pEnv.SpatialReference = m_SR
        Dim pPoly As IPolygon = m_Geo.EnvelopeToPolygon(pEnv)
        ' The 30 x 20 envelope gives an area of 600, with 4 corners plus the repeated first point.
        Assert.Equal(600, Area(pPoly), 6)
        Assert.Equal(5, CType(pPoly, IPointCollection).PointCount)
        ' The first vertex has Y = 20, so the ring starts on the envelope's top edge.
        Assert.Equal(20, CType(pPoly, IPointCollection).Point(0).Y)
        Assert.True(CType(CType(pPoly, IGeometryCollection).Geometry(0), IRing).IsExterior)
        Assert.True(CType(pPoly, ITopologicalOperator).IsKnownSimple)
        ' A zero-height envelope gives Nothing rather than a flat polygon.
        pEnv.PutCoords(0, 0, 30, 0)
        Assert.Null(m_Geo.EnvelopeToPolygon(pEnv))
    End Sub

    <Fact>
    Public Sub ConvertsPartsToPolygonsAndPolylines()
        Dim pRing As IRing = CType(Square(0, 0, 10, m_SR), IGeometryCollection).Geometry(0)
        ' The outer ring of a 10 x 10 square becomes a polygon of area 100.
        Assert.Equal(100, Area(m_Geo.RingToPolygon(pRing)), 6)

        Dim pLines As IGeometryCollection = Shape(New Polyline, m_SR, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0)
        Dim pClosed As IPath = pLines.Geometry(0)
        ' The path returns to its start, so it can become a polygon of area 100. Its polyline
        ' length is 4 x 10 = 40.
        Assert.Equal(100, Area(m_Geo.PathToPolygon(pClosed)), 6)
        Assert.Equal(40, m_Geo.PathToPolyline(pClosed).Length, 6)

        Dim pOpen As IPath = CType(Shape(New Polyline, m_SR, 0, 0, 10, 0), IGeometryCollection).Geometry(0)
        ' A path whose ends differ gives Nothing as a polygon.
        Assert.Null(m_Geo.PathToPolygon(pOpen))
        Assert.Null(m_Geo.PathToPolyline(Nothing))
    End Sub

    <Fact>
    Public Sub ExtendedPolylineGrowsATenthAtEachEnd()
        Dim pOut As IPolyline = m_Geo.ExtendedPolyline(Shape(New Polyline, m_SR, 0, 0, 200, 0))
        ' A tenth of the 200 length is 20. Each end moves out by 20, giving 240 from x = -20 to x
        ' = 220.
        Assert.Equal(240, pOut.Length, 6)
        Assert.Equal(-20, pOut.FromPoint.X, 6)
        Assert.Equal(220, pOut.ToPoint.X, 6)
    End Sub

    ' ---- Clean polygons and polylines ----

    ''' <summary>A 100 x 100 square with a 10 x 10 hole (counter-clockwise) at 20,20.</summary>
    Private Shared Function Holed(ByVal pSR As ISpatialReference) As IPolygon
        ' The polygon is built as Square's clockwise outer ring, to which the hole is added as a
        ' second ring.
        Dim pPoly As IGeometryCollection = Square(0, 0, 100, pSR)
        ' Drawn counter-clockwise, the 10 x 10 ring is a hole, which leaves 10000 - 100 = 9900.
        pPoly.AddGeometry(Shape(New Ring, pSR, 20, 20, 30, 20, 30, 30, 20, 30, 20, 20))
        Return pPoly
    End Function

    <Fact>
    Public Sub CleanPolygonIslandsDropsTheHoles()
        Dim pIn As IPolygon = Holed(m_SR)
        Assert.Equal(9900, Area(pIn), 6)
        Dim pOut As IPolygon = m_Geo.CleanPolygonIslands(pIn)
        ' Without the hole the area returns to 10000 with one ring. The input still has 2 parts,
        ' so it was not changed.
        Assert.Equal(10000, Area(pOut), 6)
        Assert.Equal(1, Parts(pOut))
        Assert.Equal(2, Parts(pIn))
    End Sub

    <Fact>
    Public Sub RemoveBayAreasFillsEnclosedRings()
        Dim pOut As IPolygon = m_Geo.RemoveBayAreas(Holed(m_SR))
        Assert.Equal(10000, Area(pOut), 6)
        Assert.Equal(1, Parts(pOut))
        ' An empty polygon gives Nothing.
        Assert.Null(m_Geo.RemoveBayAreas(New Polygon With {.SpatialReference = m_SR}))
    End Sub

    <Fact>
    Public Sub RemoveDanglesDropsClosedPartsAndTheShorterOfTwoFromOnePoint()
        Dim pLine As IGeometryCollection = Shape(New Polyline, m_SR, 0, 0, 10, 0)
        ' The 3-long part starts at (0,0), the same point as the 10-long part, so it is the
        ' shorter of two parts from one point.
        pLine.AddGeometry(CType(Shape(New Polyline, m_SR, 0, 0, 0, 3), IGeometryCollection).Geometry(0))
        ' This part returns to (50,50), so it is closed. It and the 3-long part are dropped,
        ' leaving only the 10-long part.
        pLine.AddGeometry(CType(Shape(New Polyline, m_SR, 50, 50, 60, 50, 60, 60, 50, 50), IGeometryCollection).Geometry(0))
        Dim pOut As IPolyline = m_Geo.RemoveDangles(pLine)
        Assert.Equal(1, Parts(pOut))
        Assert.Equal(10, pOut.Length, 6)
    End Sub

    ' ---- Distances and positions on lines ----

    <Fact>
    Public Sub MeasuresAPointAgainstALine()
        Dim pLine As IPolyline = Shape(New Polyline, m_SR, 0, 0, 10, 0, 10, 10)
        Dim pP As IPoint = MapPoint(4, 3, m_SR)
        ' The nearest point on the line to (4,3) is (4,0), 3 away.
        Assert.Equal(3, m_Geo.DistBtwn2Shapes(pLine, pP), 6)
        Assert.Equal(3, m_Geo.DistBtwnPointAndLine(pP, pLine), 6)
        ' The line is 10 + 10 = 20 long, and (4,0) lies 4 along it, so its position is 4 / 20 =
        ' 0.2.
        Assert.Equal(0.2, m_Geo.PointPosition(pLine, pP), 6)
        Assert.Equal(0.2, m_Geo.PointPositionQPD(pLine, pP), 6)
        ' The line runs east first: (4,3) lies on its left, (4,-3) on its right.
        Assert.False(m_Geo.RightSideTest(pP, pLine))
        Assert.True(m_Geo.RightSideTest(MapPoint(4, -3, m_SR), pLine))
    End Sub

    <Fact>
    Public Sub SnapPointToPolylineFindsTheNearestPoint()
        Dim pLine As IPolyline = Shape(New Polyline, m_SR, 0, 0, 10, 0, 10, 10)
        Dim dblDist As Double = 0
        Dim dblAlong As Double = 0
        ' dblDist and dblAlong are passed ByRef and receive the distance to the snap point and the
        ' fraction of length before it.
        Dim pOut As IPoint = m_Geo.SnapPointToPolyline(pLine, MapPoint(4, 3, m_SR), dblDist, dblAlong)
        Assert.Equal(4, pOut.X, 6)
        Assert.Equal(0, pOut.Y, 6)
        Assert.Equal(3, dblDist, 6)
        Assert.Equal(0.2, dblAlong, 6)

        ' Beyond the end the last vertex is nearest; on the line the point is its own snap (distance 0).
        pOut = m_Geo.SnapPointToPolyline(pLine, MapPoint(12, 14, m_SR), dblDist, dblAlong)
        Assert.Equal(10, pOut.X, 6)
        Assert.Equal(10, pOut.Y, 6)
        ' (12,14) lies beyond the end, so it snaps to the last vertex (10,10) at fraction 1.
        Assert.Equal(1, dblAlong, 6)
        pOut = m_Geo.SnapPointToPolyline(pLine, MapPoint(10, 5, m_SR), dblDist, dblAlong)
        Assert.Equal(5, pOut.Y, 6)
        Assert.Equal(0, dblDist)
        ' (10,5) is already on the second segment: 10 + 5 = 15 along a length of 20 gives 0.75.
        Assert.Equal(0.75, dblAlong, 6)

        ' A two-vertex line takes the projection directly.
        Dim dblUnused As Double = -9999
        ' Only the distance is passed here. On a two-vertex line it is left as -9999.
        pOut = m_Geo.SnapPointToPolyline(Shape(New Polyline, m_SR, 0, 0, 10, 0), MapPoint(4, 3, m_SR), dblUnused)
        Assert.Equal(4, pOut.X, 6)
        Assert.Equal(-9999, dblUnused)
    End Sub

    ' ---- Vertex intersections ----

    <Fact>
    Public Sub VertexIntersectFindsTheMeetingPoint()
        ' The diagonals of the 10 x 10 square meet at its centre (5,5).
        Dim pOut As IPoint = m_Geo.VertexIntersectNorbelor(Nothing, Shape(New Polyline, m_SR, 0, 0, 10, 10), Shape(New Polyline, m_SR, 0, 10, 10, 0), m_SR)
        Assert.Equal(5, pOut.X, 6)
        Assert.Equal(5, pOut.Y, 6)

        ' A vertex within the snap tolerance (2 / 1000 * 5 = 0.01) of the other line wins.
        pOut = m_Geo.VertexIntersectNorbelor(Nothing, Shape(New Polyline, m_SR, 0, 0, 10, 0), Shape(New Polyline, m_SR, 3, 0.008, 3, 10), m_SR)
        ' The vertex (3,0.008) lies 0.008 from y = 0, within the 0.01 tolerance, so the vertex
        ' itself is returned rather than the exact crossing (3,0).
        Assert.Equal(3, pOut.X, 6)
        Assert.Equal(0.008, pOut.Y, 6)

        ' Lines in degrees are projected into the master reference first: an X centred on the
        ' central meridian of UTM zone 13 meets at its false easting.
        Dim pSRs As New CSpatialRef("GeometryTests", norbelorLogCategory.norbelorUtilities, norbelorLogPath.norbelorLogPath)
        Dim pDeg As ISpatialReference = pSRs.GeographicProjection()
        ' Both lines are centred on (-105,40). Longitude -105 is the central meridian of UTM zone
        ' 13, so the crossing projects to an easting of 500000.
        pOut = m_Geo.VertexIntersectNorbelor(Nothing, Shape(New Polyline, pDeg, -105.1, 39.9, -104.9, 40.1), _
                                             Shape(New Polyline, pDeg, -105.1, 40.1, -104.9, 39.9), pSRs.UTMProjectionByZoneNorth(13))
        Assert.Equal(500000, pOut.X, 2)
        ' Latitude 40 degrees north lies about 4.43 million metres north of the equator in UTM.
        Assert.InRange(pOut.Y, 4420000, 4440000)
        ' 32613 is the EPSG code for WGS 84 / UTM zone 13N, so the point carries the reference it
        ' was projected into.
        Assert.Equal(32613, pOut.SpatialReference.FactoryCode)
    End Sub

End Class
