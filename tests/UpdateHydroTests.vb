Imports System.IO
Imports NetTopologySuite.Geometries
Imports solbeZa
Imports UpdateHydro
Imports Xunit

''' <summary>
''' UpdateHydro's steps, called as frmUpdateHydro's Load calls them, on shapefiles written here.
''' Sub basins A1 (0,0)-(100,100) and A2 (100,0)-(200,100) of basin 01, B1 (0,100)-(100,200) of
''' basin 02; code polygons R (0,0)-(50,100), C (50,0)-(100,50), C (50,50)-(100,100),
''' F (100,0)-(200,100).
''' </summary>
Public Class UpdateHydroTests

    Private Shared ReadOnly CodeShapes As Geometry() = {
        TestData.Rect(0, 0, 50, 100), TestData.Rect(50, 0, 100, 50), TestData.Rect(50, 50, 100, 100), TestData.Rect(100, 0, 200, 100)}

    Private m_folder As String
    Private m_bar As ProgressBar

    ''' <summary>A fresh folder with the sub basins, land use, soils, rainfall and Tc layers; the
    ''' module state as frmUpdateHydro.New and Load leave it; parameters for every step.</summary>
    Private Function Setup(Optional ByVal strLandUseCode As String = "LU_CODE:C10", Optional ByVal strB1Id As String = "B1") As CInputParams
        m_folder = TestData.NewTempFolder()
        TestData.WriteShapefile(Path.Combine(m_folder, "subbasins.shp"),
            {TestData.Rect(0, 0, 100, 100), TestData.Rect(100, 0, 200, 100), TestData.Rect(0, 100, 100, 200)},
            {"BasinId:C2", "SUB_ID:C10", "AreaSF:D"},
            {New Object() {"01", "A1", 0.0}, New Object() {"01", "A2", 0.0}, New Object() {"02", strB1Id, 0.0}}, TestData.PrjFeet)
        Dim codes As Object() = If(strLandUseCode.EndsWith(":I"), New Object() {1, 2, 2, 3}, New Object() {"R", "C", "C", "F"})
        TestData.WriteShapefile(Path.Combine(m_folder, "landuse.shp"), CodeShapes, {strLandUseCode},
            codes.Select(Function(c) New Object() {c}).ToArray(), TestData.PrjFeet)
        TestData.WriteShapefile(Path.Combine(m_folder, "soils.shp"), CodeShapes, {"SOIL_CODE:D"},
            {New Object() {1.5}, New Object() {2.0}, New Object() {2.0}, New Object() {3.0}}, TestData.PrjFeet)
        TestData.WriteShapefile(Path.Combine(m_folder, "rainfall.shp"), CodeShapes, {"RAIN_CODE:C10", "Supplement:D"},
            {New Object() {"A", 1.25}, New Object() {"B'1", 2.0}, New Object() {"B'1", 2.0}, New Object() {"C", 3.0}}, TestData.PrjFeet)
        TestData.WriteShapefile(Path.Combine(m_folder, "tc.shp"),
            {TestData.Line(10, 10, 40, 40), TestData.Line(90, 50, 110, 50), TestData.Line(10, 110, 10, 190)},
            {"TC_SUBID:C10", "BasinId:C2", "Length:D"},
            {New Object() {"", "", 0.0}, New Object() {"", "", 0.0}, New Object() {"", "", 0.0}}, TestData.PrjFeet)

        modUpdateHydro.g_CLogMessage = New CLogMessage("UpdateHydro.frmUpdateHydro.frmUpdateHydro_Load",
            norbelorLogCategory.norbelorUpdateHydroLog, norbelorLogPath.norbelorLogPath)
        modUpdateHydro.g_blnNoErrors = True
        modUpdateHydro.g_blnCancelled = False
        m_bar = New ProgressBar()

        Return New CInputParams With {
            .MajorBasinId = "01", .OutputFolderPath = m_folder,
            .LandUseFolderPath = m_folder, .LandUseShapefileName = "landuse",
            .SoilsFolderPath = m_folder, .SoilsShapefileName = "soils",
            .TcFolderPath = m_folder, .TcShapefileName = "tc",
            .SubBasinsFolderPath = m_folder, .SubBasinsShapefileName = "subbasins",
            .RainFolderPath = m_folder, .RainShapefileName = "rainfall",
            .LandUseField = "LU_CODE", .SoilsField = "SOIL_CODE", .TcField = "TC_SUBID",
            .SubBasinsField = "SUB_ID", .RainField = "RAIN_CODE",
            .UpdateLandUse = True, .UpdateSoils = True, .UpdateTc = True, .UpdateSubBasins = True, .UpdateRain = True}
    End Function

    ''' <summary>The rows of an output table as "BasinId SubBasinId code area [supplement]", sorted.</summary>
    Private Function Rows(ByVal strTable As String, ByVal strCode As String, Optional ByVal blnSupplement As Boolean = False) As String()
        Return TestData.ReadDbf(Path.Combine(m_folder, strTable & ".dbf")).Select(
            Function(r) String.Join(" ", r("BasinId"), r("SubBasinId"), r(strCode), r("AreaSF")) &
                If(blnSupplement, " " & CStr(r("Supplement")), "")).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    Private Function SubBasinAreas() As IEnumerable(Of Double)
        Return TestData.ReadDbf(Path.Combine(m_folder, "subbasins.dbf")).Select(Function(r) CDbl(r("AreaSF")))
    End Function

    ''' <summary>Runs a step and gives the texts of the message boxes it showed, each answered OK.</summary>
    Private Shared Function Boxes(ByVal action As Action) As List(Of String)
        Dim box As New MsgBoxAnswer()
        Using box
            action()
        End Using
        Return box.Texts
    End Function

    ''' <summary>Writes MapsPath.txt beside the program, runs LoadData on it, and removes it (a
    ''' read, failed or not, leaves it closed: no one else may then hold it).</summary>
    Private Function LoadMapsPath(ByVal lines As String()) As CInputParams
        Dim strFile As String = Path.Combine(Path.GetDirectoryName(GetType(frmUpdateHydro).Assembly.Location), "MapsPath.txt")
        If File.Exists(strFile) Then File.Delete(strFile)
        File.WriteAllLines(strFile, lines)
        Dim p As New CInputParams
        modUpdateHydro.LoadData(p)
        File.Open(strFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        File.Delete(strFile)
        Return p
    End Function

    <Fact>
    Public Sub LoadDataReadsTheSettingsFile()
        Setup()
        ' Value 4 is read with LineInput, so the comma in its folder stays.
        Dim p = LoadMapsPath({"01", "/srv/hydro/out\", "/srv/hydro/data\project.prj", "/srv/hydro/lu, 2020\landuse.shp",
            "/srv/hydro/data\soils.shp", "/srv/hydro/data\tc.shp", "/srv/hydro/data\subbasins.shp", "/srv/rain data\rainfall.shp",
            "LU_CODE", "SOIL_CODE", "TC_SUBID", "SUB_ID", "RAIN_CODE", "True", "false", "1", "0", "TRUE", "120", "80"})

        Assert.True(modUpdateHydro.g_blnNoErrors)
        Assert.Equal({"01", "/srv/hydro/out", "/srv/hydro/data", "project.prj", "/srv/hydro/lu, 2020", "landuse",
                      "/srv/hydro/data", "soils", "/srv/hydro/data", "tc", "/srv/hydro/data", "subbasins", "/srv/rain data", "rainfall",
                      "LU_CODE", "SOIL_CODE", "TC_SUBID", "SUB_ID", "RAIN_CODE"},
                     {p.MajorBasinId, p.OutputFolderPath, p.ProjectionFolderPath, p.ProjectionFileName, p.LandUseFolderPath,
                      p.LandUseShapefileName, p.SoilsFolderPath, p.SoilsShapefileName, p.TcFolderPath, p.TcShapefileName,
                      p.SubBasinsFolderPath, p.SubBasinsShapefileName, p.RainFolderPath, p.RainShapefileName,
                      p.LandUseField, p.SoilsField, p.TcField, p.SubBasinsField, p.RainField})
        Assert.Equal({True, False, True, False, True}, {p.UpdateLandUse, p.UpdateSoils, p.UpdateTc, p.UpdateSubBasins, p.UpdateRain})
        Assert.Equal({120, 80}, {p.DialogLeftX, p.DialogTopY})
    End Sub

    <Fact>
    Public Sub ValidateSpRefsAcceptsLayersOfOneReference()
        Dim p = Setup()
        Dim blnValid As Boolean
        Dim texts As List(Of String) = Boxes(Sub() blnValid = modUpdateHydro.ValidateSpRefs(p))
        Assert.True(blnValid)
        Assert.Empty(texts)
    End Sub

    <Fact>
    Public Sub UpdateLandUseWritesMergedOverlaps()
        Dim p = Setup()
        modUpdateHydro.UpdateLandUse(p, m_bar)

        Assert.True(modUpdateHydro.g_blnNoErrors)
        ' A1: the two C parts (2500 each) merged; F only touches A1 and the C parts only touch A2.
        Assert.Equal({"01 A1 C 5000", "01 A1 F 0", "01 A1 R 5000", "01 A2 C 0", "01 A2 F 10000"}, Rows("TempLuData", "LuCode"))
    End Sub

    <Fact>
    Public Sub UpdateSoilsWritesMergedOverlapsWithNumericCodes()
        Dim p = Setup()
        modUpdateHydro.UpdateSoils(p, m_bar)

        Assert.True(modUpdateHydro.g_blnNoErrors)
        Assert.Equal({"01 A1 1.5 5000", "01 A1 2 5000", "01 A1 3 0", "01 A2 2 0", "01 A2 3 10000"}, Rows("TempSoilData", "SoilCode"))
    End Sub

    <Fact>
    Public Sub UpdateRainfallWritesOverlapsOfAllSubBasins()
        Dim p = Setup()
        modUpdateHydro.UpdateRainfall(p, m_bar)

        Assert.True(modUpdateHydro.g_blnNoErrors)
        ' B1 of basin 02 is taken too; it only touches A, the upper B'1 and (at a corner) C. The
        ' two B'1 parts of A1 merge through a where clause with the quote doubled.
        Assert.Equal({"01 A1 A 5000 1.25", "01 A1 B'1 5000 2", "01 A1 C 0 3", "01 A2 B'1 0 2", "01 A2 C 10000 3",
                      "02 B1 A 0 1.25", "02 B1 B'1 0 2", "02 B1 C 0 3"}, Rows("TempRainData", "RainCode", True))

        ' Basin 02's sub basin under the id A1 keeps rows of its own.
        p = Setup(strB1Id:="A1")
        modUpdateHydro.UpdateRainfall(p, m_bar)
        Assert.Equal({"01 A1 A 5000 1.25", "01 A1 B'1 5000 2", "01 A1 C 0 3", "01 A2 B'1 0 2", "01 A2 C 10000 3",
                      "02 A1 A 0 1.25", "02 A1 B'1 0 2", "02 A1 C 0 3"}, Rows("TempRainData", "RainCode", True))
    End Sub

    <Fact>
    Public Sub UpdateTcWritesLengthsAndContainingSubBasin()
        Dim p = Setup()
        modUpdateHydro.UpdateTc(p, m_bar)

        Assert.True(modUpdateHydro.g_blnNoErrors)
        Dim recs = TestData.ReadDbf(Path.Combine(m_folder, "tc.dbf"))
        Assert.Equal(30 * Math.Sqrt(2), CDbl(recs(0)("Length")), 6)
        Assert.Equal({"01", "A1"}, {recs(0)("BasinId"), recs(0)("TC_SUBID")})
        ' The second line crosses from A1 into A2, so no sub basin contains it.
        Assert.Equal(20.0, CDbl(recs(1)("Length")), 6)
        Assert.Equal({"", ""}, {recs(1)("BasinId"), recs(1)("TC_SUBID")})
        Assert.Equal(80.0, CDbl(recs(2)("Length")), 6)
        Assert.Equal({"02", "B1"}, {recs(2)("BasinId"), recs(2)("TC_SUBID")})
    End Sub

    <Fact>
    Public Sub UpdateSubBasinsWritesAreas()
        Dim p = Setup()
        TestData.WriteShapefile(Path.Combine(m_folder, "subbasins.shp"),
            {TestData.Rect(0, 0, 100, 100), TestData.Rect(100, 0, 250, 40)},
            {"BasinId:C2", "SUB_ID:C10", "AreaSF:D"},
            {New Object() {"01", "A1", 0.0}, New Object() {"01", "A2", 0.0}}, TestData.PrjFeet)
        modUpdateHydro.UpdateSubBasins(p, m_bar)

        Assert.True(modUpdateHydro.g_blnNoErrors)
        Assert.Equal({10000.0, 6000.0}, SubBasinAreas())
    End Sub

    ''' <summary>A missing layer and layers of different references each stop the run with their
    ''' message.</summary>
    <Fact>
    Public Sub ValidateSpRefsRejectsMissingLayersAndMixedReferences()
        Dim p = Setup()
        p.LandUseShapefileName = "nolanduse"
        Dim blnValid As Boolean
        Dim texts As List(Of String) = Boxes(Sub() blnValid = modUpdateHydro.ValidateSpRefs(p))
        Assert.False(blnValid)
        Assert.Equal({"The input land use shapefile 'nolanduse'" & vbCrLf & "cannot be found at path " & m_folder & vbCrLf &
                      "Please remedy this error and begin again."}, texts)

        p.LandUseShapefileName = "landuse"
        File.WriteAllText(Path.Combine(m_folder, "tc.prj"), TestData.PrjWgs84)
        texts = Boxes(Sub() blnValid = modUpdateHydro.ValidateSpRefs(p))
        Assert.False(blnValid)
        Assert.Equal({"The input shapefiles to be applied have inconsistent spatial" & vbCrLf &
                      "references.  Please remedy this error and begin again."}, texts)
    End Sub

    ''' <summary>An Integer code field and a missing code field are refused with their message
    ''' naming the field, and the step reports the failure.</summary>
    <Fact>
    Public Sub UpdateStepsRefuseWrongOrMissingCodeField()
        Dim p = Setup("LU_CODE:I")
        Dim texts As List(Of String) = Boxes(Sub() modUpdateHydro.UpdateLandUse(p, m_bar))
        Assert.Single(texts)
        Assert.StartsWith("The type of the 'LU_CODE' field in the land use shapefile" & vbCrLf & "should be character or decimal.", texts(0))
        Assert.False(modUpdateHydro.g_blnNoErrors)
        Assert.False(File.Exists(Path.Combine(m_folder, "TempLuData.dbf")))

        modUpdateHydro.g_blnNoErrors = True
        p.LandUseField = "LANDUSE"
        texts = Boxes(Sub() modUpdateHydro.UpdateLandUse(p, m_bar))
        Assert.Single(texts)
        Assert.StartsWith("The land use shapefile is missing the 'LANDUSE' field.", texts(0))
        Assert.Contains("Path: " & m_folder, texts(0))
        Assert.False(modUpdateHydro.g_blnNoErrors)

        modUpdateHydro.g_blnNoErrors = True
        TestData.WriteShapefile(Path.Combine(m_folder, "soils.shp"), CodeShapes, {"SOIL_CODE:I"},
            {New Object() {1}, New Object() {2}, New Object() {2}, New Object() {3}}, TestData.PrjFeet)
        texts = Boxes(Sub() modUpdateHydro.UpdateSoils(p, m_bar))
        Assert.Single(texts)
        Assert.StartsWith("The type of the 'SOIL_CODE' field in the soil shapefile" & vbCrLf & "should be character or decimal.", texts(0))
        Assert.False(modUpdateHydro.g_blnNoErrors)
    End Sub

    <Fact>
    Public Sub LoadDataFailsOnAnUpdateFlagThatIsNotBoolean()
        Setup()
        Dim p = LoadMapsPath({"01", "/o", "/d\p.prj", "/d\landuse.shp", "/d\soils.shp", "/d\tc.shp", "/d\subbasins.shp", "/d\rainfall.shp",
            "LU_CODE", "SOIL_CODE", "TC_SUBID", "SUB_ID", "RAIN_CODE", "Yes", "True", "True", "True", "True", "100", "100"})

        Assert.False(modUpdateHydro.g_blnNoErrors)
        Assert.Equal("RAIN_CODE", p.RainField)
        Assert.False(p.UpdateSoils)
    End Sub

    ''' <summary>Cancelling stops the soils and sub basin loops after the first sub basin.</summary>
    <Fact>
    Public Sub CancelStopsSoilsAndSubBasins()
        Dim p = Setup()
        modUpdateHydro.g_blnCancelled = True
        modUpdateHydro.UpdateSoils(p, m_bar)
        Assert.False(modUpdateHydro.g_blnNoErrors)
        ' Two sub basins and the merge would have stepped the bar twice.
        Assert.Equal(1, m_bar.Value)

        modUpdateHydro.g_blnNoErrors = True
        modUpdateHydro.UpdateSubBasins(p, m_bar)
        Assert.False(modUpdateHydro.g_blnNoErrors)
        Assert.Equal({10000.0, 0.0, 0.0}, SubBasinAreas())
    End Sub

End Class
