Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports solbeZa
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports NF = NetTopologySuite.Features
Imports NTS = NetTopologySuite.Geometries
Imports Xunit

''' <summary>
''' The jobs of CSpatialRef and CRaster, through their own public calls, on data written here.
''' Rasters are written in the stand-in's file format: a folder holding name.asc and name.prj.
''' </summary>
Public Class SpatialRefRasterTests
    Implements IDisposable

    Private Const Nad83 As String = "GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983""," & _
        "SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
    Private Const Utm13 As String = "PROJCS[""WGS_1984_UTM_Zone_13N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984""," & _
        "SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]," & _
        "PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0]," & _
        "PARAMETER[""Central_Meridian"",-105.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0]," & _
        "UNIT[""Meter"",1.0]]"

    Private ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "srr" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_SR As New CSpatialRef("SpatialRefRasterTests", norbelorLogCategory.norbelorUtilities, norbelorLogPath.norbelorLogPath)
    Private ReadOnly m_Raster As New CRaster("SpatialRefRasterTests", norbelorLogCategory.norbelorUtilities, norbelorLogPath.norbelorLogPath)

    Public Sub New()
        Directory.CreateDirectory(m_strDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(m_strDir, True)
        Catch
        End Try
    End Sub

    ''' <summary>Writes raster strName (a folder with strName.asc and strName.prj) into m_strDir.</summary>
    Private Sub WriteGrid(ByVal strName As String, ByVal strWkt As String, ByVal xll As Double, ByVal yll As Double, _
                          ByVal dblCell As Double, ByVal rows As Double()())
        Dim strFolder As String = Path.Combine(m_strDir, strName)
        Directory.CreateDirectory(strFolder)
        Dim lines As New List(Of String) From {
            "ncols " & rows(0).Length, "nrows " & rows.Length,
            "xllcorner " & xll.ToString(CultureInfo.InvariantCulture), "yllcorner " & yll.ToString(CultureInfo.InvariantCulture),
            "cellsize " & dblCell.ToString(CultureInfo.InvariantCulture), "NODATA_value -9999"}
        For Each r As Double() In rows
            lines.Add(String.Join(" ", r.Select(Function(v) v.ToString(CultureInfo.InvariantCulture))))
        Next
        File.WriteAllLines(Path.Combine(strFolder, strName & ".asc"), lines)
        File.WriteAllText(Path.Combine(strFolder, strName & ".prj"), strWkt)
    End Sub

    ''' <summary>A 4 x 3 DEM in UTM 13N, 30 m cells, lower left at (500000, 4400000).</summary>
    Private Sub WriteDem(Optional ByVal strName As String = "dem")
        WriteGrid(strName, Utm13, 500000, 4400000, 30, {
            New Double() {1, 2, 3, 4},
            New Double() {5, 6, -9999, 8},
            New Double() {9, 10, 11, 12}})
    End Sub

    ''' <summary>Writes shapefile strName with a NAME and a LEN field and strWkt as its .prj.</summary>
    Private Sub WriteShapefile(ByVal strName As String, ByVal strWkt As String, ByVal ParamArray geoms As NTS.Geometry())
        Dim feats As New List(Of NF.IFeature)
        For i As Integer = 0 To geoms.Length - 1
            feats.Add(New NF.Feature(geoms(i), New NF.AttributesTable From {{"NAME", "f" & i}, {"LEN", i + 0.5}}))
        Next
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(feats, Path.Combine(m_strDir, strName & ".shp"), strWkt)
    End Sub

    Private Shared Function Line(ByVal ParamArray xy As Double()) As NTS.Geometry
        Dim pts As New List(Of NTS.Coordinate)
        For i As Integer = 0 To xy.Length - 1 Step 2
            pts.Add(New NTS.Coordinate(xy(i), xy(i + 1)))
        Next
        Return New NTS.LineString(pts.ToArray())
    End Function

    Private Function RasterOf(ByVal strName As String) As IRaster
        Return m_Raster.OpenRasterDataset(m_strDir, strName).CreateDefaultRaster()
    End Function

    ''' <summary>A raster layer over raster strName, as the map would hold it.</summary>
    Private Function LayerOver(ByVal strName As String) As IRasterLayer
        Dim pLayer As IRasterLayer = New RasterLayer()
        pLayer.CreateFromRaster(RasterOf(strName))
        Return pLayer
    End Function

    ''' <summary>A map application whose map holds a feature layer for each named shapefile.</summary>
    Private Function MapWithLayers(ByVal ParamArray names As String()) As IApplication
        Dim pApp As IApplication = New MxApplication()
        For Each strName As String In names
            Dim pLayer As New FeatureLayer()
            pLayer.Name = strName
            pLayer.FeatureClass = NewGdb().OpenFClassFromShapefile(m_strDir, strName)
            CType(pApp.Document, IMxDocument).FocusMap.AddLayer(pLayer)
        Next
        Return pApp
    End Function

    Private Function NewGdb() As CGDB
        Return New CGDB("SpatialRefRasterTests", norbelorLogCategory.norbelorUtilities, norbelorLogPath.norbelorLogPath)
    End Function

    ' ---- build spatial references -------------------------------------------------

    <Fact>
    Public Sub BuildsSpatialReferences()
        Dim pGcs As ISpatialReference = m_SR.GeographicProjection()
        Assert.True(TypeOf pGcs Is IGeographicCoordinateSystem)
        Assert.Equal(4269, pGcs.FactoryCode)
        Assert.Equal("GCS_North_American_1983", pGcs.Name)

        Dim pAlbers As ISpatialReference = m_SR.AlbersProjection()
        Assert.True(TypeOf pAlbers Is IProjectedCoordinateSystem)
        Assert.Equal(102003, pAlbers.FactoryCode)
        ' The Albers origin (-96, 37.5) is at (0, 0).
        Dim pOrigin As IGeometry = MapPoint(-96, 37.5, pGcs)
        m_SR.ProjectVector(pOrigin, pAlbers)
        Assert.Equal(0, CType(pOrigin, IPoint).X, 3)
        Assert.Equal(0, CType(pOrigin, IPoint).Y, 3)

        Assert.Equal(32613, m_SR.UTMProjectionByZoneNorth(13).FactoryCode)
        Assert.Equal(32713, m_SR.UTMProjectionByZoneSouth(13).FactoryCode)
        Assert.Equal("WGS_1984_UTM_Zone_60S", m_SR.UTMProjectionByZoneSouth(60).Name)
        Assert.Equal(32614, m_SR.ProjectionByCode(32614).FactoryCode)

        ' The domain of an unknown reference is the extent widened by its size on each side.
        Dim pBounds As New Collection From {100.0, 200.0, 0.0, 50.0}
        Dim pUnknown As ISpatialReference = m_SR.CreateUnknownSpatialRef(pBounds)
        Assert.False(TypeOf pUnknown Is IGeographicCoordinateSystem OrElse TypeOf pUnknown Is IProjectedCoordinateSystem)
        Dim x0, y0, dblUnits As Double
        pUnknown.GetFalseOriginAndUnits(x0, y0, dblUnits)
        Assert.Equal(0, x0)
        Assert.Equal(-50, y0)
        Assert.Equal(300, (Math.Pow(2, 53) - 2) / dblUnits, 6)

        ' A clone is a new object of the same system with the same false origin and units; a
        ' shapefile's reference (a .prj without an authority code) clones as well.
        WriteShapefile("a", Utm13, Line(500000, 4400000, 500100, 4400100))
        Dim pFromPrj As ISpatialReference = m_SR.GetSPRefofShapefile(m_strDir, "a")
        pFromPrj.SetFalseOriginAndUnits(400000, 4000000, 1000)
        Dim pClone As ISpatialReference = m_SR.CloneSpatialRef(pFromPrj)
        Assert.NotSame(pFromPrj, pClone)
        Assert.Equal(32613, pClone.FactoryCode)
        pClone.GetFalseOriginAndUnits(x0, y0, dblUnits)
        Assert.Equal({400000.0, 4000000.0, 1000.0}, {x0, y0, dblUnits})
        Assert.True(TypeOf m_SR.CloneSpatialRef(pUnknown) Is UnknownCoordinateSystemClass)
    End Sub

    <Fact>
    Public Sub BuildingRefusesCodesOutsideItsRange()
        Assert.Null(m_SR.UTMProjectionByZoneNorth(0))
        Assert.Null(m_SR.UTMProjectionByZoneSouth(-1))
        ' Not a projected code, the sentinel.
        Assert.Null(m_SR.ProjectionByCode(4269))
        Assert.Null(m_SR.ProjectionByCode(-9999))
        ' Fewer than four bounds.
        Assert.Null(m_SR.CreateUnknownSpatialRef(New Collection From {1.0, 2.0, 3.0}))
        Assert.Null(m_SR.CloneSpatialRef(Nothing))
    End Sub

    ' ---- inspect and compare ------------------------------------------------------

    <Fact>
    Public Sub InspectsAndComparesSpatialReferences()
        Assert.Equal("Degree", m_SR.GetHorizontalUnits(m_SR.GeographicProjection()))
        Assert.Equal("Meter", m_SR.GetHorizontalUnits(m_SR.UTMProjectionByZoneNorth(13)))
        Assert.Null(m_SR.GetHorizontalUnits(New UnknownCoordinateSystemClass()))

        ' Same projection under another name is the same; another zone, another kind or other
        ' precision is not.
        WriteShapefile("b", Utm13.Replace("WGS_1984_UTM_Zone_13N", "My UTM"), Line(500000, 4400000, 500100, 4400100))
        Dim pRenamed As ISpatialReference = m_SR.GetSPRefofShapefile(m_strDir, "b")
        Assert.True(m_SR.AreSPRefsTheSame(m_SR.UTMProjectionByZoneNorth(13), pRenamed))
        Assert.False(m_SR.AreSPRefsTheSame(m_SR.UTMProjectionByZoneNorth(13), m_SR.UTMProjectionByZoneNorth(14)))
        Assert.True(m_SR.AreSPRefsTheSame(m_SR.GeographicProjection(), m_SR.GeographicProjection()))
        Assert.False(m_SR.AreSPRefsTheSame(m_SR.GeographicProjection(), m_SR.UTMProjectionByZoneNorth(13)))
        Dim pFiner As ISpatialReference = m_SR.UTMProjectionByZoneNorth(13)
        pFiner.SetFalseOriginAndUnits(0, 0, 100000)
        Assert.False(m_SR.AreSPRefsTheSame(m_SR.UTMProjectionByZoneNorth(13), pFiner))
        Assert.False(m_SR.AreSPRefsTheSame(New UnknownCoordinateSystemClass(), New UnknownCoordinateSystemClass()))

        ' The XY units of a geometry's reference; none without a reference.
        Dim pCoarse As ISpatialReference = m_SR.UTMProjectionByZoneNorth(13)
        pCoarse.SetFalseOriginAndUnits(0, 0, 1000)
        Assert.Equal(1000, m_SR.ReturnPrecision(MapPoint(1, 2, pCoarse)))
        Assert.Equal(0, m_SR.ReturnPrecision(New PointClass()))

        ' Feet per unit of a map layer in meters; a geographic layer has none.
        WriteShapefile("roads", Utm13, Line(500000, 4400000, 500100, 4400100))
        WriteShapefile("pts", Nad83, Line(-105, 40, -104, 41))
        Dim pApp As IApplication = MapWithLayers("roads", "pts")
        Assert.Equal(3.28, m_SR.FeetPerUnit(pApp, "roads", ""), 9)
        Assert.Equal(0, m_SR.FeetPerUnit(pApp, "pts", ""))
        Assert.Equal("GCS_North_American_1983", m_SR.GetSPRefofShapefile(m_strDir, "pts").Name)
        ' An arc second at a geographic dataset's mid latitude (40.5).
        Assert.Equal(6378137 * Math.Cos(40.5 * Math.PI / 180) * Math.PI / 648000, _
                     m_SR.ArcSecInMeters(NewGdb().OpenFClassFromShapefile(m_strDir, "pts")), 6)

        ' A raster in meters: 1 meter per unit.
        WriteDem()
        Assert.Equal(1, m_SR.MetersPerUnit(Nothing, m_strDir, "dem"))
        ' An arc second at the DEM's latitude (39.7503) is about 23.77 m east-west.
        Dim pDem As IGeoDataset = m_Raster.OpenRasterDataset(m_strDir, "dem")
        Assert.Equal(6378137 * Math.Cos(39.7503 * Math.PI / 180) * Math.PI / 648000, m_SR.ArcSecInMeters(pDem), 2)
    End Sub

    ' ---- pick the UTM zone of a dataset ---------------------------------------------

    <Fact>
    Public Sub PicksTheUtmZoneOfADataset()
        ' A projected raster: its corners are taken to NAD83 first.
        WriteDem()
        Dim pDem As IGeoDataset = m_Raster.OpenRasterDataset(m_strDir, "dem")
        Assert.Equal(32613, m_SR.UTMProjection(pDem).FactoryCode)
        ' A geographic shapefile around (16 E, 29.5 S): zone 33 south.
        WriteShapefile("pts", Nad83, Line(15.5, -30, 16.5, -29))
        Dim pShp As IGeoDataset = NewGdb().OpenFClassFromShapefile(m_strDir, "pts")
        Assert.Equal(32733, m_SR.UTMProjection(pShp).FactoryCode)

        ' The precision variants read the reference back from a temporary shapefile they delete.
        Dim pUtm As ISpatialReference = m_SR.UTMProjectionWithPrecision(Nothing, pShp, m_strDir, "tmp1")
        Assert.Equal(32733, pUtm.FactoryCode)
        Assert.True(pUtm.HasXYPrecision())
        Assert.Equal(32613, m_SR.GetRasterProjectionWithPrecision(Nothing, pDem, m_strDir, "tmp2").FactoryCode)
        Assert.Empty(Directory.GetFiles(m_strDir, "tmp*"))
    End Sub

    ' ---- focus map projection -----------------------------------------------------

    <Fact>
    Public Sub SetsTheFocusMapProjectionFromTheFirstFeatureLayer()
        WriteShapefile("pts", Nad83, Line(15.5, -30, 16.5, -29))
        Dim pApp As IApplication = MapWithLayers("pts")
        m_SR.SetFocusMapProjection(pApp)
        Assert.Equal(32733, m_SR.GetFocusMapProjection(pApp).FactoryCode)
    End Sub

    <Fact>
    Public Sub FocusMapWithoutFeatureLayersKeepsItsProjection()
        Dim pApp As IApplication = New MxApplication()
        CType(pApp.Document, IMxDocument).FocusMap.SpatialReference = m_SR.AlbersProjection()
        Dim box As New MsgBoxAnswer()
        Using box
            m_SR.SetFocusMapProjection(pApp)
        End Using
        Assert.Equal({"No feature classes in the map!"}, box.Texts)
        Assert.Equal(102003, m_SR.GetFocusMapProjection(pApp).FactoryCode)
        Assert.Null(m_SR.GetFocusMapProjection(Nothing))
    End Sub

    ' ---- reproject vectors --------------------------------------------------------

    <Fact>
    Public Sub ReprojectsVectors()
        ' A point moves into UTM 13N in place: (-105, 40) is (500000, 4427757.22).
        Dim pGeom As IGeometry = MapPoint(-105, 40, m_SR.GeographicProjection())
        m_SR.ProjectVector(pGeom, m_SR.UTMProjectionByZoneNorth(13))
        Assert.Equal(32613, pGeom.SpatialReference.FactoryCode)
        Assert.Equal(500000, CType(pGeom, IPoint).X, 2)
        Assert.Equal(4427757.22, CType(pGeom, IPoint).Y, 2)

        ' A shapefile into a new shapefile: every feature projected, attributes copied, .prj written.
        WriteShapefile("roads", Nad83, Line(-105, 39, -105, 40), Line(-105, 40, -104.9, 40.1))
        Dim pOutSR As ISpatialReference = m_SR.UTMProjectionByZoneNorth(13)
        m_SR.ProjectFClass(Nothing, pOutSR, New Specialized.StringCollection From {m_strDir, "", "roads", m_strDir, "", "", "roads_utm"}, False, False)
        Dim feats = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(m_strDir, "roads_utm.shp"))
        Assert.Equal(2, feats.Length)
        Assert.Equal("f1", feats(1).Attributes("NAME"))
        Assert.Equal(1.5, CDbl(feats(1).Attributes("LEN")))
        Dim c As NTS.Coordinate() = feats(0).Geometry.Coordinates
        Assert.Equal({500000, 4316776.59, 500000, 4427757.22}, {Math.Round(c(0).X, 2), Math.Round(c(0).Y, 2), Math.Round(c(1).X, 2), Math.Round(c(1).Y, 2)})
        Assert.Equal(508523.51, feats(1).Geometry.Coordinates(1).X, 2)
        Assert.Equal(32613, m_SR.GetSPRefofShapefile(m_strDir, "roads_utm").FactoryCode)

        ' One geometry into a one-feature shapefile in the geometry's reference.
        Dim pClass As IFeatureClass = m_SR.GeometryToFClassSPREF(Nothing, MapPoint(500000, 4427757, pOutSR), m_strDir, "one")
        Assert.Equal(1, pClass.FeatureCount(Nothing))
        pClass = Nothing
        Assert.Equal("WGS_1984_UTM_Zone_13N", m_SR.GetSPRefofShapefile(m_strDir, "one").Name)
    End Sub

    <Fact>
    Public Sub ReprojectsGeodatabaseClasses()
        WriteShapefile("roads", Nad83, Line(-105, 39, -105, 40), Line(-105, 40, -104.9, 40.1))
        Dim gdb As CGDB = NewGdb()
        gdb.CreateGeodatabase(Nothing, m_strDir, "hydro")
        gdb.CreateGDBFDataset(Nothing, m_strDir, "hydro", "utm", m_SR.UTMProjectionByZoneNorth(13))
        ' Into a dataset: the dataset's reference replaces the caller's.
        Dim pOutSR As ISpatialReference = m_SR.AlbersProjection()
        m_SR.ProjectFClass(Nothing, pOutSR, New Specialized.StringCollection From {m_strDir, "", "roads", m_strDir, "hydro", "utm", "roads"}, False, True)
        Assert.Equal(32613, pOutSR.FactoryCode)
        Dim pCursor As IFeatureCursor = gdb.OpenGDBFClass(m_strDir & "\hydro", "roads").Search(Nothing, False)
        pCursor.NextFeature()
        Assert.Equal(508523.51, CType(pCursor.NextFeature.ShapeCopy, IPolyline).ToPoint.X, 2)
        Assert.Null(pCursor.NextFeature)

        ' A geodatabase class as input, back into a geographic shapefile.
        m_SR.ProjectFClass(Nothing, m_SR.GeographicProjection(), New Specialized.StringCollection From {m_strDir, "hydro", "roads", m_strDir, "", "", "back"}, True, False)
        Dim feats = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(m_strDir, "back.shp"))
        Assert.Equal(2, feats.Length)
        Assert.Equal(-104.9, feats(1).Geometry.Coordinates(1).X, 6)
        Assert.Equal(40.1, feats(1).Geometry.Coordinates(1).Y, 6)

        ' The same class as input and output is left as it is.
        m_SR.ProjectFClass(Nothing, Nothing, New Specialized.StringCollection From {m_strDir, "hydro", "roads", m_strDir, "hydro", "utm", "roads"}, True, True)
        Assert.Equal(2, gdb.OpenGDBFClass(m_strDir & "\hydro", "roads").FeatureCount(Nothing))
        ' Also when the output name differs only in case.
        m_SR.ProjectFClass(Nothing, Nothing, New Specialized.StringCollection From {m_strDir, "hydro", "roads", m_strDir, "hydro", "utm", "ROADS"}, True, True)
        Assert.Equal(2, gdb.OpenGDBFClass(m_strDir & "\hydro", "roads").FeatureCount(Nothing))
    End Sub

    ' ---- reproject a raster, save it as a grid ------------------------------

    <Fact>
    Public Sub ReprojectsARasterAndSavesItAsAGrid()
        WriteDem()
        Dim pDem As IRaster = RasterOf("dem")
        Dim dblCell As Double = 0.0001
        Dim pGeo As IRaster = m_SR.ProjectRaster(pDem, m_SR.GeographicProjection(), 0, True, dblCell)
        ' The DEM spans -105 .. -104.9986 by 39.7499 .. 39.7507: 14 by 8 whole cells.
        Dim pProps As IRasterProps = pGeo
        Assert.Equal(4269, pProps.SpatialReference.FactoryCode)
        Assert.Equal({14, 8}, {pProps.Width, pProps.Height})
        Assert.Equal(0.0001, m_Raster.GetCellSizeFromRaster(pGeo), 12)
        Assert.Equal(-105, pProps.Extent.XMin, 6)
        Assert.Equal(39.749908, pProps.Extent.YMin, 6)

        Dim blnSaved As Boolean
        m_Raster.MakePermanent(pGeo, m_strDir, "demgeo", blnSaved)
        Assert.True(blnSaved)
        Assert.Equal(0.0001, m_Raster.GetCellSizeFromDisk(m_strDir, "demgeo"), 12)
        ' The saved cells hold the DEM's values: the centre of its lower-left cell is 9 there,
        ' its NoData cell stays NoData.
        Dim pLayer As IRasterLayer = LayerOver("demgeo")
        Dim pGeoSR As ISpatialReference = m_SR.GeographicProjection()
        Assert.Equal(9, m_Raster.RasterElev(pLayer, MapPoint(-104.99982491, 39.75004271, pGeoSR), 0, 1))
        Assert.Equal(0, m_Raster.RasterElev(pLayer, MapPoint(-104.99912455, 39.75031302, pGeoSR), 0, 1))

        ' Saving again over it replaces it.
        m_Raster.MakePermanent(pGeo, m_strDir, "demgeo", blnSaved)
        Assert.True(blnSaved)
    End Sub

    <Fact>
    Public Sub ProjectRasterDerivesTheCellSizeOrRefuses()
        ' Unspecified: the input's cell in meters, written back to the caller.
        WriteDem()
        Dim pDem As IRaster = RasterOf("dem")
        Dim dblCell As Double = 0
        Dim pUtm14 As IRaster = m_SR.ProjectRaster(pDem, m_SR.UTMProjectionByZoneNorth(14), 1, False, dblCell)
        Assert.Equal(30, dblCell)
        Assert.Equal(30, m_Raster.GetCellSizeFromRaster(pUtm14), 9)
        ' A geographic input: one arc second cells at latitude 45 are about 21.87 m.
        WriteGrid("geo", Nad83, -105, 45 - 1 / 3600.0, 1 / 3600.0, {New Double() {1, 2}, New Double() {3, 4}})
        m_SR.ProjectRaster(RasterOf("geo"), m_SR.UTMProjectionByZoneNorth(13), 0, False, dblCell)
        Assert.Equal(6378137 * Math.Cos(45 * Math.PI / 180) * Math.PI / 648000, dblCell, 6)

        ' A cell size of zero, and a raster of unknown reference, are refused with a message.
        WriteGrid("plain", "", 0, 0, 1, {New Double() {1, 2}})
        Dim pPlain As IRaster = RasterOf("plain")
        Dim box As New MsgBoxAnswer()
        Using box
            Assert.Null(m_SR.ProjectRaster(pDem, m_SR.GeographicProjection(), 0, True, 0))
            Assert.Null(m_SR.ProjectRaster(pPlain, m_SR.GeographicProjection(), 0, False, dblCell))
        End Using
        Assert.Equal({"Cellsize must be greater than zero", "Can not determine coordinate system of input raster"}, box.Texts)
    End Sub

    ' ---- open rasters and read their properties -----------------------------------

    <Fact>
    Public Sub OpensRastersAndReadsTheirProperties()
        WriteDem()
        Assert.NotNull(m_Raster.SetRasterWorkspace(m_strDir))
        Dim pDataset As IRasterDataset = m_Raster.OpenRasterDataset(m_strDir, "dem")
        Assert.Equal(30, m_Raster.GetCellSizeFromRasterDataset(pDataset))
        Assert.Equal(30, m_Raster.GetCellSizeFromDisk(m_strDir, "dem"))
        Assert.Equal(30, m_Raster.GetCellSizeFromRaster(pDataset.CreateDefaultRaster()))
        Dim pExtent As IEnvelope = m_Raster.GetGridExtent(pDataset)
        Assert.Equal({500000.0, 4400000.0, 500120.0, 4400090.0}, {pExtent.XMin, pExtent.YMin, pExtent.XMax, pExtent.YMax})

        ' The dataset behind a raster layer, and the layer's folder.
        Dim pLayer As ILayer = LayerOver("dem")
        Dim strFolder As String = ""
        Assert.Equal(30, m_Raster.GetCellSizeFromRasterDataset(m_Raster.GetRasterDataset(pLayer, strFolder)))
        Assert.Equal(m_strDir, strFolder)
    End Sub

    <Fact>
    Public Sub MissingRastersGiveNothingOrZero()
        WriteDem()
        Dim strMissing As String = Path.Combine(m_strDir, "none")
        Assert.Null(m_Raster.SetRasterWorkspace(strMissing))
        Assert.Null(m_Raster.OpenRasterDataset(strMissing, "dem"))
        Assert.Null(m_Raster.OpenRasterDataset(m_strDir, "nodem"))
        Assert.Equal(0, m_Raster.GetCellSizeFromDisk(m_strDir, "nodem"))
        Assert.Null(m_Raster.GetGridExtent(Nothing))
        Assert.Equal(0, m_SR.MetersPerUnit(Nothing, m_strDir, "nodem"))
        ' A feature layer has no raster dataset.
        Dim strFolder As String = "unchanged"
        Assert.Null(m_Raster.GetRasterDataset(New FeatureLayer(), strFolder))
        Assert.Equal("unchanged", strFolder)
        ' Saving needs an existing folder and a raster.
        Dim blnSaved As Boolean = True
        m_Raster.MakePermanent(RasterOf("dem"), strMissing, "x", blnSaved)
        Assert.False(blnSaved)
        blnSaved = True
        m_Raster.MakePermanent(Nothing, m_strDir, "x", blnSaved)
        Assert.False(blnSaved)
        Assert.False(Directory.Exists(Path.Combine(m_strDir, "x")))
    End Sub

    ' ---- delete a grid ------------------------------------------------------------

    <Fact>
    Public Sub DeletesAGridItsSideFilesAndItsLayer()
        WriteDem()
        File.WriteAllText(Path.Combine(m_strDir, "dem.aux"), "")
        File.WriteAllText(Path.Combine(m_strDir, "dem.rrd"), "")
        Dim pApp As IApplication = New MxApplication()
        Dim pMap As IMap = CType(pApp.Document, IMxDocument).FocusMap
        pMap.AddLayer(LayerOver("dem"))
        Dim blnCanDelete As Boolean
        m_Raster.DeleteGrid(m_strDir, "dem", blnCanDelete, pApp)
        Assert.True(blnCanDelete)
        Assert.Empty(Directory.GetFileSystemEntries(m_strDir))
        Assert.Equal(0, pMap.LayerCount)
    End Sub

    ' ---- cell value under a point -------------------------------------------------

    <Fact>
    Public Sub ReadsTheCellValueUnderAPoint()
        WriteDem()
        Dim pLayer As IRasterLayer = LayerOver("dem")
        Dim pUtm As ISpatialReference = m_SR.UTMProjectionByZoneNorth(13)
        ' (value + 2) * 2: 6 in the middle row, NoData and outside count as 0.
        Assert.Equal(16, m_Raster.RasterElev(pLayer, MapPoint(500045, 4400045, pUtm), 2, 2))
        Assert.Equal(4, m_Raster.RasterElev(pLayer, MapPoint(500075, 4400045, pUtm), 2, 2))
        Assert.Equal(4, m_Raster.RasterElev(pLayer, MapPoint(600000, 4400045, pUtm), 2, 2))
    End Sub

End Class
