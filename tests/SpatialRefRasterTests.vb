Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports solbeZa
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

    Private Function Folder() As String
        Return m_strDir
    End Function

    ' ---- Job 1: build spatial references -------------------------------------------------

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
        Dim x As Double = -96, y As Double = 37.5
        SpatialReferenceBridge.ProjectXY(x, y, pGcs, pAlbers)
        Assert.Equal(0, x, 6)
        Assert.Equal(0, y, 6)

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
        ' reference read from a .prj that has no authority code clones as well.
        Dim strPrj As String = Path.Combine(m_strDir, "a.prj")
        File.WriteAllText(strPrj, Utm13)
        Dim pFromPrj As ISpatialReference = SpatialReferenceBridge.FromPrjFile(strPrj)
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
        Assert.Null(m_SR.UTMProjectionByZoneNorth(61))
        Assert.Null(m_SR.UTMProjectionByZoneSouth(-1))
        ' Not a projected code, the sentinel, a code no one knows.
        Assert.Null(m_SR.ProjectionByCode(4269))
        Assert.Null(m_SR.ProjectionByCode(-9999))
        Assert.Null(m_SR.ProjectionByCode(123456))
        ' Fewer than four bounds.
        Assert.Null(m_SR.CreateUnknownSpatialRef(New Collection From {1.0, 2.0, 3.0}))
        ' A zero-size extent has no domain.
        Assert.Null(m_SR.CreateUnknownSpatialRef(New Collection From {5.0, 5.0, 7.0, 7.0}))
        Assert.Null(m_SR.CloneSpatialRef(Nothing))
    End Sub

    ' ---- Job 3: inspect and compare ------------------------------------------------------

    <Fact>
    Public Sub InspectsAndComparesSpatialReferences()
        Assert.Equal("Degree", m_SR.GetHorizontalUnits(m_SR.GeographicProjection()))
        Assert.Equal("Meter", m_SR.GetHorizontalUnits(m_SR.UTMProjectionByZoneNorth(13)))
        Assert.Null(m_SR.GetHorizontalUnits(New UnknownCoordinateSystemClass()))

        ' Same projection under another name is the same; another zone, another kind or other
        ' precision is not.
        Dim strPrj As String = Path.Combine(m_strDir, "b.prj")
        File.WriteAllText(strPrj, Utm13.Replace("WGS_1984_UTM_Zone_13N", "My UTM"))
        Dim pRenamed As ISpatialReference = SpatialReferenceBridge.FromPrjFile(strPrj)
        Assert.True(m_SR.AreSPRefsTheSame(m_SR.UTMProjectionByZoneNorth(13), pRenamed))
        Assert.False(m_SR.AreSPRefsTheSame(m_SR.UTMProjectionByZoneNorth(13), m_SR.UTMProjectionByZoneNorth(14)))
        Assert.True(m_SR.AreSPRefsTheSame(m_SR.GeographicProjection(), m_SR.GeographicProjection()))
        Assert.False(m_SR.AreSPRefsTheSame(m_SR.GeographicProjection(), m_SR.UTMProjectionByZoneNorth(13)))
        Dim pFiner As ISpatialReference = m_SR.UTMProjectionByZoneNorth(13)
        pFiner.SetFalseOriginAndUnits(0, 0, 100000)
        Assert.False(m_SR.AreSPRefsTheSame(m_SR.UTMProjectionByZoneNorth(13), pFiner))
        Assert.False(m_SR.AreSPRefsTheSame(New UnknownCoordinateSystemClass(), New UnknownCoordinateSystemClass()))

        ' A raster in meters: 1 meter per unit.
        WriteDem()
        Assert.Equal(1, m_SR.MetersPerUnit(Nothing, m_strDir, "dem"))
        ' An arc second at the DEM's latitude (39.7503) is about 23.77 m east-west.
        Dim pDem As IGeoDataset = m_Raster.OpenRasterDataset(m_strDir, "dem")
        Assert.Equal(6378137 * Math.Cos(39.7503 * Math.PI / 180) * Math.PI / 648000, m_SR.ArcSecInMeters(pDem), 2)
    End Sub

End Class
