Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Xunit
Imports NG = NetTopologySuite.Geometries

''' <summary>
''' The geodatabase jobs of solbeZa.CGDB, called as a caller would (no map application unless the
''' job needs one), on shapefiles, tables and personal geodatabases the tests write.
''' </summary>
Public Class GdbTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a folder of its own to write into; xUnit builds a new instance of the class
    ''' per test, and Dispose deletes the folder afterwards.
    ''' </summary>
    Private ReadOnly m_dir As String = TestData.NewTempFolder()
    ''' <summary>
    ''' The object under test. The log category and path passed here decide where its error lines
    ''' go, and MissingStorageGivesNothingAndALogLine reads them from m_log.
    ''' </summary>
    Private ReadOnly m_gdb As New solbeZa.CGDB("GdbTests", solbeZa.norbelorLogCategory.norbelorSewerSystems, solbeZa.norbelorLogPath.norbelorLogPath)
    ''' <summary>
    ''' The log file is found from the folder of the assembly that holds CGDB, one level up, then
    ''' Data\Log\SewerSystems.txt. GetFullPath collapses the "..", so an assembly in C:\app\bin
    ''' gives C:\app\Data\Log\SewerSystems.txt.
    ''' </summary>
    Private ReadOnly m_log As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(solbeZa.CGDB).Assembly.Location), "..", "Data", "Log", "SewerSystems.txt"))
    ''' <summary>
    ''' The log's line count when the test began. Lines written by earlier tests are skipped by
    ''' NewLogLines.
    ''' </summary>
    Private ReadOnly m_logStart As Integer

    Public Sub New()
        ' A log that does not exist yet counts as 0 lines, so every line written later counts as
        ' new.
        m_logStart = If(File.Exists(m_log), File.ReadAllLines(m_log).Length, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything the test wrote: shapefiles, .dbf tables, .mdb
        ' files and the folders beside them.
        Directory.Delete(m_dir, True)
    End Sub

    '---------------------------------------------------------------- data the tests write

    ''' <summary>The log lines written since the test began.</summary>
    Private Function NewLogLines() As String()
        ' No log file means nothing has been logged.
        If Not File.Exists(m_log) Then Return New String() {}
        ' Skips the lines counted at the start. A log of 12 lines at the start and 15 now gives
        ' the last 3. This relies on the log only growing while the test runs.
        Return File.ReadAllLines(m_log).Skip(m_logStart).ToArray()
    End Function

    ''' <summary>Writes <name>.shp into the folder: the geometries with ID, NAME and AREA.</summary>
    Private Sub WriteShapes(ByVal strName As String, ByVal geoms As NG.Geometry(), Optional ByVal strFolder As String = Nothing)
        ' Row i (from 0) gets ID i+1, NAME "n" & (i+1) and the geometry's own area. Later tests
        ' rely on this: "ID IN(1,3)" selects the features named n1 and n3.
        Dim rows As Object()() = geoms.Select(Function(g, i) New Object() {i + 1, "n" & (i + 1), g.Area}).ToArray()
        ' The NAME spec C10 is why FieldSets expects a text field of length 10. With no folder
        ' given, the file goes into m_dir.
        TestData.WriteShapefile(Path.Combine(If(strFolder, m_dir), strName & ".shp"), geoms, {"ID:I", "NAME:C10", "AREA:D"}, rows, TestData.PrjFeet)
    End Sub

    ''' <summary>Writes <name>.shp holding intCount squares of side 10, 100 apart.</summary>
    Private Sub WriteSquares(ByVal strName As String, ByVal intCount As Integer)
        ' Square i spans x from 100*i to 100*i+10 and y from 0 to 10: i=0 gives (0,0)-(10,10), i=1
        ' gives (100,0)-(110,10). Each has area 100. The CType widens each rectangle to Geometry,
        ' so the array has the element type that WriteShapes takes.
        WriteShapes(strName, Enumerable.Range(0, intCount).Select(Function(i) CType(TestData.Rect(100 * i, 0, 100 * i + 10, 10), NG.Geometry)).ToArray())
    End Sub

    ''' <summary>Writes a standalone <name>.dbf with one row (CODE = "A").</summary>
    Private Sub WriteTable(ByVal strName As String)
        ' A standalone table is made by writing a whole one-square shapefile and then deleting its
        ' .shp and .shx, which leaves the .dbf without a shape file.
        TestData.WriteShapefile(Path.Combine(m_dir, strName & ".shp"), {TestData.Rect(0, 0, 1, 1)}, {"CODE:C2"}, {New Object() {"A"}})
        File.Delete(Path.Combine(m_dir, strName & ".shp"))
        File.Delete(Path.Combine(m_dir, strName & ".shx"))
    End Sub

    ''' <summary>
    ''' Reads geometries from the file on disk through TestData, not through CGDB, so assertions
    ''' check what was actually written.
    ''' </summary>
    Private Function Shapes(ByVal strName As String) As List(Of NG.Geometry)
        Return TestData.ReadGeometries(Path.Combine(m_dir, strName & ".shp"))
    End Function

    ''' <summary>The values of one text field of <name>.dbf, in record order.</summary>
    Private Function Column(ByVal strName As String, ByVal strField As String) As String()
        ' Each record's value is turned into a string with CStr, in record order.
        Return TestData.ReadDbf(Path.Combine(m_dir, strName & ".dbf")).Select(Function(r) CStr(r(strField))).ToArray()
    End Function

    Private Function FClass(ByVal strName As String) As IFeatureClass
        ' Opens through the code under test. OpenAndFindData shows this gives Nothing when the
        ' shapefile is missing.
        Return m_gdb.OpenFClassFromShapefile(m_dir, strName)
    End Function

    Private Function Fields(ByVal strName As String) As IFields
        ' For a shapefile written by WriteShapes the fields are FID, Shape, ID, NAME and AREA, in
        ' that order.
        Return FClass(strName).Fields
    End Function

    Private Shared Function FieldNames(ByVal pFields As IFields) As String()
        ' Names in field order, so assertions can compare whole arrays.
        Return Enumerable.Range(0, pFields.FieldCount).Select(Function(i) pFields.Field(i).Name).ToArray()
    End Function

    Private Function SpatialRef(ByVal strShapefile As String) As ISpatialReference
        ' The spatial reference is read through IGeoDataset, which the feature class is cast to.
        Return CType(FClass(strShapefile), IGeoDataset).SpatialReference
    End Function

    ''' <summary>Geodatabase g.mdb: dataset "ds" holding class "inds" (2 squares), class "alone" (3).</summary>
    Private Sub MakeGeodatabase()
        ' The shapefiles must exist before the geodatabase steps: one lends its spatial reference
        ' to the dataset, and both are copied in.
        WriteSquares("inds", 2)
        WriteSquares("alone", 3)
        ' Geodatabase paths below are the folder plus "\g", without .mdb. The Delete calls later
        ' take the full .mdb path instead.
        m_gdb.CreateGeodatabase(Nothing, m_dir, "g")
        ' The dataset is created before ShapefileToGDBFClass copies a class into it.
        m_gdb.CreateGDBFDataset(Nothing, m_dir, "g", "ds", SpatialRef("inds"))
        m_gdb.ShapefileToGDBFClass(Nothing, m_dir, "inds", m_dir & "\g", "ds")
        ' An empty dataset name makes "alone" a standalone class.
        m_gdb.ShapefileToGDBFClass(Nothing, m_dir, "alone", m_dir & "\g", "")
    End Sub

    ''' <summary>The names of the classes and tables, then the feature datasets as "name:class,...", in the geodatabase.</summary>
    Private Function GdbContents(ByVal strGDB As String) As String()
        ' Opens the .mdb directly with the Access workspace factory, bypassing CGDB, so its
        ' contents are checked independently.
        Dim pWks As IWorkspace = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(Path.Combine(m_dir, strGDB & ".mdb"), 0)
        Dim result As New List(Of String)
        ' The order of these three types fixes the order of the result: standalone classes, then
        ' tables, then datasets. Every GdbContents assertion depends on it. Classes inside
        ' datasets show up only under their dataset.
        For Each t In {esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTTable, esriDatasetType.esriDTFeatureDataset}
            Dim pEnum As IEnumDatasetName = pWks.DatasetNames(t)
            Dim pName As IDatasetName = pEnum.Next
            Do Until pName Is Nothing
                Dim strEntry As String = pName.Name
                ' A dataset entry is its name, a colon and its classes joined by commas. An empty
                ' dataset still gets the colon, as in "ds:".
                If t = esriDatasetType.esriDTFeatureDataset Then
                    Dim colSub As New List(Of String)
                    Dim pSubs As IEnumDatasetName = pName.SubsetNames
                    Dim pSub As IDatasetName = pSubs.Next
                    Do Until pSub Is Nothing
                        colSub.Add(pSub.Name)
                        pSub = pSubs.Next
                    Loop
                    strEntry &= ":" & String.Join(",", colSub)
                End If
                result.Add(strEntry)
                ' Next gives Nothing after the last name, which ends the loop.
                pName = pEnum.Next
            Loop
        Next
        Return result.ToArray()
    End Function

    Private Function TextField(ByVal strName As String, ByVal intLength As Integer) As IField
        ' The field is filled through IFieldEdit and returned as the read-only IField.
        Dim pField As IFieldEdit = New Field
        pField.Name = strName
        pField.Type = esriFieldType.esriFieldTypeString
        pField.Length = intLength
        Return pField
    End Function

    Private Function DoubleField(ByVal strName As String) As IField
        ' A double field is given no length.
        Dim pField As IFieldEdit = New Field
        pField.Name = strName
        pField.Type = esriFieldType.esriFieldTypeDouble
        Return pField
    End Function

    ''' <summary>Table strName (one text field NOTE) in g.mdb.</summary>
    Private Sub NotesTable(ByVal strName As String)
        ' The table goes into g.mdb, so the geodatabase must already exist when this is called.
        Dim pFields As IFieldsEdit = New Fields
        pFields.AddField(TextField("NOTE", 20))
        m_gdb.CreateGDBTable(Nothing, m_dir, "g", strName, pFields)
    End Sub

    Private Function PolygonFields(Optional ByVal strLike As String = "alone") As IFields
        ' A polygon field set holding only Shape, with the spatial reference of an existing
        ' shapefile ("alone" by default), so that shapefile must be written first. The fourth
        ' argument is False here; in FieldSets, True gave a geometry definition with M.
        Return m_gdb.SetupFieldsNoAttributes(Nothing, SpatialRef(strLike), esriGeometryType.esriGeometryPolygon, False, False)
    End Function

    '---------------------------------------------------------------- open and find data

    <Fact>
    Public Sub OpenAndFindData()
        WriteSquares("sub", 3)
        WriteTable("tbl")
        MakeGeodatabase()
        NotesTable("gtbl")

        ' The shapefile, table and class names below are given in a different case from how they
        ' were written ("SUB", "TBL", "INDS", "GTBL") and are still found.
        Assert.Equal(3, m_gdb.OpenFClassFromShapefile(m_dir, "SUB").FeatureCount(Nothing))
        ' Opens the standalone .dbf that WriteTable left without its shape files.
        Assert.Equal(1, m_gdb.OpenDBFTable(m_dir, "TBL").RowCount(Nothing))
        Assert.Equal(m_dir, m_gdb.GetShapefileWorkspace(m_dir).PathName)
        Assert.Equal(2, m_gdb.OpenGDBFClass(m_dir & "\g", "INDS").FeatureCount(Nothing))
        Assert.Equal(3, m_gdb.OpenGDBFClass(m_dir & "\g", "alone").FeatureCount(Nothing))
        Assert.NotNull(m_gdb.OpenGDBTable(m_dir & "\g", "GTBL"))
        ' Unlike OpenGDBFClass, this call takes the folder and the geodatabase name as separate
        ' arguments.
        Dim pDataset As IFeatureDataset = m_gdb.OpenFeatureDataset(m_dir, "g", "ds")
        Assert.Equal("ds", pDataset.Name)
        ' The two spatial references are compared as WKT text rather than as objects.
        Assert.Equal(ESRI.ArcGIS.Geometry.SpatialReferenceBridge.ToWkt(SpatialRef("inds")), _
                     ESRI.ArcGIS.Geometry.SpatialReferenceBridge.ToWkt(CType(pDataset, IGeoDataset).SpatialReference))
        Assert.True(m_gdb.VerifyGDBFeatureClass(Nothing, m_dir, "g", "inds"))
        ' Geodatabase names come back without the .mdb extension.
        Assert.Equal({"g"}, m_gdb.GDBNames(m_dir).Cast(Of String)().ToArray())

        ' What is missing gives Nothing or False.
        Assert.Null(m_gdb.OpenFClassFromShapefile(m_dir & "\nofolder", "sub"))
        ' A missing shapefile in an existing folder also gives Nothing.
        Assert.Null(m_gdb.OpenFClassFromShapefile(m_dir, "none"))
        ' sub.dbf exists as part of the sub shapefile, yet opening it as a table gives Nothing.
        Assert.Null(m_gdb.OpenDBFTable(m_dir, "sub"))
        Assert.Null(m_gdb.GetShapefileWorkspace(m_dir & "\nofolder"))
        Assert.Null(m_gdb.OpenGDBFClass(m_dir & "\g", "none"))
        Assert.Null(m_gdb.OpenGDBFClass(m_dir & "\nogdb", "inds"))
        Assert.Null(m_gdb.OpenGDBTable(m_dir & "\g", "none"))
        ' The dataset was created as "ds". Unlike the class and table lookups above, "DS" is not
        ' found.
        Assert.Null(m_gdb.OpenFeatureDataset(m_dir, "g", "DS"))
        Assert.False(m_gdb.VerifyGDBFeatureClass(Nothing, m_dir, "g", "none"))
        Assert.False(m_gdb.VerifyGDBFeatureClass(Nothing, m_dir, "nogdb", "inds"))
        ' A missing folder gives an empty list, not an error.
        Assert.Empty(m_gdb.GDBNames(m_dir & "\nofolder"))
    End Sub

    '---------------------------------------------------------------- field sets

    <Fact>
    Public Sub FieldSets()
        WriteSquares("sq", 1)
        Dim pSR As ISpatialReference = SpatialRef("sq")

        ' A polyline field set with True as the fourth argument. It must hold only Shape, aliased
        ' Geometry, with M values.
        Dim pShapeOnly As IFields = m_gdb.SetupFieldsNoAttributes(Nothing, pSR, esriGeometryType.esriGeometryPolyline, True, False)
        Assert.Equal({"Shape"}, FieldNames(pShapeOnly))
        Assert.Equal("Geometry", pShapeOnly.Field(0).AliasName)
        Assert.Equal(esriGeometryType.esriGeometryPolyline, pShapeOnly.Field(0).GeometryDef.GeometryType)
        Assert.True(pShapeOnly.Field(0).GeometryDef.HasM)
        ' Assert.Same requires the very object passed in, not a copy of it.
        Assert.Same(pSR, pShapeOnly.Field(0).GeometryDef.SpatialReference)

        ' From a shapefile's [FID, Shape, ID, NAME, AREA]: Shape first, the OID left out.
        Dim pCopied As IFields = m_gdb.SetupCopiedFields(Fields("sq"), pSR)
        ' The FID field is dropped and Shape is placed first; the attribute fields keep their
        ' order.
        Assert.Equal({"Shape", "ID", "NAME", "AREA"}, FieldNames(pCopied))
        Assert.Equal(esriGeometryType.esriGeometryPolygon, pCopied.Field(0).GeometryDef.GeometryType)
        ' Field(2) is NAME, so its text type and its length of 10 carry over from the shapefile.
        Assert.Equal(esriFieldType.esriFieldTypeString, pCopied.Field(2).Type)
        Assert.Equal(10, pCopied.Field(2).Length)

        ' Field(3) of the shapefile is NAME, because FID is 0, Shape 1 and ID 2.
        Dim pField As IField = m_gdb.CopyField(Fields("sq").Field(3))
        Assert.Equal("NAME", pField.Name)
        Assert.Equal(esriFieldType.esriFieldTypeString, pField.Type)
        Assert.Equal(10, pField.Length)
        ' A text field longer than 15 characters keeps its length.
        Assert.Equal(20, m_gdb.CopyField(TextField("NOTE", 20)).Length)
    End Sub

    '---------------------------------------------------------------- create storage

    <Fact>
    Public Sub CreateStorageReplacingWhatHasTheSameName()
        ' One square provides both the spatial reference for the new field sets and a shape to
        ' store.
        WriteSquares("alone", 1)

        ' A shapefile holding only Shape; a second call replaces the first (with its features).
        Dim pShp As IFeatureClass = m_gdb.CreateShapefile(Nothing, m_dir, "made", PolygonFields())
        Dim pFeature As IFeature = pShp.CreateFeature()
        ' ShapeCopy gives the new feature its own geometry rather than the source feature's.
        pFeature.Shape = FClass("alone").Search(Nothing, False).NextFeature.ShapeCopy
        pFeature.Store()
        ' The stored feature must be on disk, as Shapes reads the file itself.
        Assert.Single(Shapes("made"))
        pShp = m_gdb.CreateShapefile(Nothing, m_dir, "made", PolygonFields())
        Assert.Equal(0, pShp.FeatureCount(Nothing))
        ' Both the returned class and the file on disk are empty after the second CreateShapefile.
        Assert.Empty(Shapes("made"))

        ' A .dbf table as UpdateHydro makes it; again a second call replaces it.
        Dim pFields As IFieldsEdit = New Fields
        pFields.AddField(TextField("LU", 2))
        pFields.AddField(TextField("DESCR", 10))
        pFields.AddField(DoubleField("PCT"))
        Dim pTable As ITable = m_gdb.CreateDBFTable(Nothing, m_dir, "TempLuData", pFields)
        ' An insert cursor writes the row buffer; only LU is given a value.
        Dim pCursor As ICursor = pTable.Insert(False)
        Dim pRow As IRowBuffer = pTable.CreateRowBuffer()
        pRow.Value(pTable.FindField("LU")) = "R1"
        pCursor.InsertRow(pRow)
        ' One record is on disk right after InsertRow, with no flush in between.
        Assert.Single(TestData.ReadDbf(Path.Combine(m_dir, "TempLuData.dbf")))
        m_gdb.CreateDBFTable(Nothing, m_dir, "TempLuData", pFields)
        Assert.Empty(TestData.ReadDbf(Path.Combine(m_dir, "TempLuData.dbf")))
        ' The reopened table has an OID field placed before the three fields passed in.
        Assert.Equal({"OID", "LU", "DESCR", "PCT"}, FieldNames(m_gdb.OpenDBFTable(m_dir, "TempLuData").Fields))

        ' A geodatabase with a dataset, a class inside it (OBJECTID last), a standalone class and a table.
        m_gdb.CreateGeodatabase(Nothing, m_dir, "g")
        ' Given the name "g", the file created is g.mdb.
        Assert.True(File.Exists(Path.Combine(m_dir, "g.mdb")))
        m_gdb.CreateGDBFDataset(Nothing, m_dir, "g", "ds", SpatialRef("alone"))
        ' A class inside a dataset is created here with Nothing as its spatial reference.
        Dim pInDS As IFeatureClass = m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "ds", "lines", _
            m_gdb.SetupFieldsNoAttributes(Nothing, Nothing, esriGeometryType.esriGeometryPolyline, False, False))
        Assert.Equal("ds", pInDS.FeatureDataset.Name)
        ' An empty dataset name makes a standalone class.
        m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "", "polys", PolygonFields())
        NotesTable("notes")
        Assert.Equal({"polys", "notes", "ds:lines"}, GdbContents("g"))
        ' In the geodatabase class, OBJECTID comes first and Shape second.
        Assert.Equal({"OBJECTID", "Shape"}, FieldNames(m_gdb.OpenGDBFClass(m_dir & "\g", "polys").Fields).Take(2))
        Assert.Equal(esriGeometryType.esriGeometryPolyline, m_gdb.OpenGDBFClass(m_dir & "\g", "lines").ShapeType)

        ' Created again: the class and the dataset are replaced, the geodatabase keeps only its tables.
        m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "", "POLYS", PolygonFields())
        ' Recreating the dataset as "DS" removes "ds" together with its class lines; the new
        ' dataset is empty.
        m_gdb.CreateGDBFDataset(Nothing, m_dir, "g", "DS", SpatialRef("alone"))
        Assert.Equal({"POLYS", "notes", "DS:"}, GdbContents("g"))
        m_gdb.CreateGeodatabase(Nothing, m_dir, "g")
        ' Recreating the geodatabase drops classes and datasets but keeps the notes table.
        Assert.Equal({"notes"}, GdbContents("g"))
    End Sub

    '---------------------------------------------------------------- delete storage

    <Fact>
    Public Sub DeleteStorage()
        WriteSquares("gone", 1)
        WriteSquares("kept", 1)
        WriteTable("tbl")
        ' Names differing in case ("GONE", "Tbl") still delete every file of the shapefile and of
        ' the table.
        m_gdb.DeleteShapefile(Nothing, m_dir, "GONE")
        m_gdb.DeleteDBFTable(Nothing, m_dir, "Tbl")
        ' Distinct collapses the several files of the kept shapefile into one name.
        Assert.Equal({"kept"}, Directory.GetFiles(m_dir).Select(Function(f) Path.GetFileNameWithoutExtension(f)).Distinct().ToArray())

        MakeGeodatabase()
        NotesTable("notes")
        m_gdb.CreateGDBFDataset(Nothing, m_dir, "g", "ds2", SpatialRef("kept"))
        m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "ds2", "lines", PolygonFields())
        ' The delete calls take the full .mdb path.
        Dim strMdb As String = m_dir & "\g.mdb"
        m_gdb.DeleteGDBFeatureClass(Nothing, strMdb, "ALONE")
        m_gdb.DeleteGDBFeatureClass(Nothing, strMdb, "inds")
        m_gdb.DeleteGDBTable(Nothing, strMdb, "Notes")
        ' Deleting inds leaves ds empty but still present. ds2 and its class are untouched.
        Assert.Equal({"ds:", "ds2:lines"}, GdbContents("g"))
        ' Deleting a dataset also removes its classes.
        m_gdb.DeleteGDBFeatureDataset(Nothing, strMdb, "DS2")
        Assert.Equal({"ds:"}, GdbContents("g"))
        ' No file of the removed class is left in g.mdb.data beside the geodatabase.
        Assert.False(File.Exists(Path.Combine(m_dir, "g.mdb.data", "lines.shp")))

        ' Compacting takes the path without .mdb and leaves the contents as they were.
        m_gdb.CompactAccessGDB(m_dir & "\g")
        Assert.Equal({"ds:"}, GdbContents("g"))
        m_gdb.DeleteGeodatabase(Nothing, m_dir, "g")
        Assert.False(File.Exists(Path.Combine(m_dir, "g.mdb")))
        ' With the .mdb gone, the folder lists no geodatabases.
        Assert.Empty(m_gdb.GDBNames(m_dir))
    End Sub

    <Fact>
    Public Sub WildcardDeletesRemoveOnlyTheNamesThatMatch()
        ' These names test the match: "tmp_a" and "TMPb" begin with tmp in some case; "tm" is
        ' shorter than three characters; "keep_tmp" contains tmp but not at the start.
        For Each strName In {"tmp_a", "TMPb", "tm", "keep_tmp"}
            WriteSquares(strName, 1)
        Next
        m_gdb.DeleteShapefileByWildcard(Nothing, m_dir, "tmp", 3)
        ' Only the two names whose first three characters are tmp, ignoring case, were removed.
        Assert.Equal({"keep_tmp.shp", "tm.shp"}, Directory.GetFiles(m_dir, "*.shp").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())

        m_gdb.CreateGeodatabase(Nothing, m_dir, "g")
        For Each strDS In {"tmpds", "keepds"}
            m_gdb.CreateGDBFDataset(Nothing, m_dir, "g", strDS, SpatialRef("tm"))
            ' Each dataset gets one class that starts with TMP and one that does not.
            m_gdb.CreateGDBFClass(Nothing, m_dir, "g", strDS, "TMP_in_" & strDS, PolygonFields("tm"))
            m_gdb.CreateGDBFClass(Nothing, m_dir, "g", strDS, "in_" & strDS, PolygonFields("tm"))
        Next
        m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "", "tmp1", PolygonFields("tm"))
        m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "", "other", PolygonFields("tm"))

        ' The class wildcard reaches standalone classes and classes in datasets.
        m_gdb.DeleteGDBFClassByWildcard(Nothing, m_dir & "\g.mdb", "TMP", 3)
        ' TMP_in_tmpds, TMP_in_keepds and tmp1 are gone. The dataset tmpds survives, because the
        ' class wildcard removes classes only.
        Assert.Equal({"other", "tmpds:in_tmpds", "keepds:in_keepds"}, GdbContents("g"))
        ' The dataset wildcard takes the matching datasets with their classes.
        m_gdb.DeleteFDatasetByWildcard(Nothing, m_dir & "\g.mdb", "tmp", 3)
        Assert.Equal({"other", "keepds:in_keepds"}, GdbContents("g"))
        ' Removing tmpds also removed the stored data of its class in_tmpds.
        Assert.False(File.Exists(Path.Combine(m_dir, "g.mdb.data", "in_tmpds.shp")))
    End Sub

    '---------------------------------------------------------------- copy and convert

    <Fact>
    Public Sub CopyAndConvertFeatureClasses()
        MakeGeodatabase()
        ' ShapefileToGDBFClass (in MakeGeodatabase) kept the features and attributes.
        Dim pInDS As IFeatureClass = m_gdb.OpenGDBFClass(m_dir & "\g", "inds")
        Assert.Equal("ds", pInDS.FeatureDataset.Name)
        Assert.Equal({"OBJECTID", "Shape", "ID", "NAME", "AREA"}, FieldNames(pInDS.Fields))
        Dim pFeature As IFeature = pInDS.Search(Nothing, False).NextFeature
        ' Value(3) is NAME, since the copy lists OBJECTID, Shape, ID, NAME, AREA.
        Assert.Equal("n1", pFeature.Value(3))
        ' The copied square keeps its area of 10 by 10, compared to 6 decimal places.
        Assert.Equal(100.0, CType(pFeature.ShapeCopy, IArea).Area, 6)

        ' A query filter picks the features written to the new shapefile.
        Dim pFilter As IQueryFilter = New QueryFilter
        pFilter.WhereClause = "ID IN(1,3)"
        ' The arguments are the filter, the new shapefile's name, then the folder.
        Dim pOut As IFeatureClass = m_gdb.QueryFilterToShapefile(Nothing, FClass("alone"), pFilter, "picked", m_dir)
        Assert.Equal(2, pOut.FeatureCount(Nothing))
        Assert.Equal({"n1", "n3"}, Column("picked", "NAME"))

        ' Converts the geodatabase class to a shapefile, with polygon as the geometry type and the
        ' last two arguments left as Nothing.
        m_gdb.GDBFClassToShape(Nothing, m_dir & "\g", "inds", m_dir, "fromgdb", esriGeometryType.esriGeometryPolygon, Nothing, Nothing)
        Assert.Equal(2, Shapes("fromgdb").Count)
        Assert.Equal({"n1", "n2"}, Column("fromgdb", "NAME"))

        m_gdb.CreateGeodatabase(Nothing, m_dir, "g2")
        m_gdb.CreateGDBFDataset(Nothing, m_dir, "g2", "target", SpatialRef("alone"))
        ' Copies across geodatabases: the class in dataset ds of g goes into dataset target of g2,
        ' and the standalone class goes to a standalone class.
        m_gdb.GDBFClassToGDBFClass(Nothing, m_dir & "\g", "ds", "inds", m_dir & "\g2", "target", "copied")
        m_gdb.GDBFClassToGDBFClass(Nothing, m_dir & "\g", "", "alone", m_dir & "\g2", "", "alone2")
        Assert.Equal({"alone2", "target:copied"}, GdbContents("g2"))
        Assert.Equal(2, m_gdb.OpenGDBFClass(m_dir & "\g2", "copied").FeatureCount(Nothing))
        Assert.Equal(3, m_gdb.OpenGDBFClass(m_dir & "\g2", "alone2").FeatureCount(Nothing))

        ' The index grid of a standalone output, from 1200 extents of 10 by 4.5 (side ratio 0.45,
        ' under one half), is half the longest side.
        WriteShapes("strips", Enumerable.Range(0, 1200).Select(Function(i) CType(TestData.Rect(20 * i, 0, 20 * i + 10, 4.5), NG.Geometry)).ToArray())
        ' DefaultIndexGrid is a non-public instance method, so it is reached by reflection. Invoke
        ' returns an Object, hence the CDbl.
        Dim pIndexGridMethod As System.Reflection.MethodInfo = GetType(solbeZa.CGDB).GetMethod("DefaultIndexGrid", _
            System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        Assert.Equal(5.0, CDbl(pIndexGridMethod.Invoke(m_gdb, {FClass("strips")})), 6)
    End Sub

    <Fact>
    Public Sub CadToShapefile()
        ' A drawing site.dwg whose Polyline class holds two lines.
        Dim strDrawing As String = Path.Combine(m_dir, "cad", "site.dwg")
        ' The drawing is written as a folder named site.dwg holding Polyline.shp, which is where
        ' the CAD workspace opened below finds its Polyline class.
        Directory.CreateDirectory(strDrawing)
        ' The first line runs from (0,0) to (10,0). The second has three points, (0,5), (5,5) and
        ' (5,10). Both are 10 long.
        TestData.WriteShapefile(Path.Combine(strDrawing, "Polyline.shp"), {TestData.Line(0, 0, 10, 0), TestData.Line(0, 5, 5, 5, 5, 10)}, _
            {"Layer:C20"}, {New Object() {"ROADS"}, New Object() {"CURBS"}}, TestData.PrjFeet)
        ' The workspace is the folder holding the drawing. The class is then named as
        ' drawing:Polyline.
        Dim pCad As IFeatureWorkspace = New ESRI.ArcGIS.DataSourcesFile.CadWorkspaceFactory().OpenFromFile(m_dir & "\cad", 0)
        Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer
        pLayer.FeatureClass = pCad.OpenFeatureClass("site.dwg:Polyline")

        ' The export goes through a feature layer wrapping the CAD class; both trailing arguments
        ' are left as Nothing.
        m_gdb.CADToShapefile(Nothing, pLayer, m_dir, "fromcad", Nothing, Nothing)
        Dim lines As List(Of NG.Geometry) = Shapes("fromcad")
        Assert.Equal(2, lines.Count)
        ' Only the first line's length is checked, and it must come out as 10.
        Assert.Equal(10.0, lines(0).Length, 6)
        Assert.Equal({"ROADS", "CURBS"}, Column("fromcad", "Layer"))

        ' A query filter picks the features exported.
        Dim pFilter As IQueryFilter = New QueryFilter
        pFilter.WhereClause = "Layer = 'CURBS'"
        m_gdb.CADToShapefile(Nothing, pLayer, m_dir, "curbs", pFilter, Nothing)
        ' Only the CURBS feature passes the filter.
        Assert.Equal({"CURBS"}, Column("curbs", "Layer"))
    End Sub

    <Fact>
    Public Sub SelectedFeaturesToShapefileAndDeleteWithTheMapLayers()
        WriteSquares("parcels", 4)
        ' This test needs a map application, since the export works from a layer's selection and
        ' the delete looks for map layers.
        Dim pApp As New ESRI.ArcGIS.Framework.MxApplication()
        Dim pMap As ESRI.ArcGIS.Carto.IMap = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer
        pLayer.Name = "parcels"
        pLayer.FeatureClass = FClass("parcels")
        pMap.AddLayer(pLayer)
        Dim pFilter As IQueryFilter = New QueryFilter
        pFilter.WhereClause = "ID IN(2,4)"
        ' Selects the features with IDs 2 and 4, that is n2 and n4, on the layer.
        CType(pLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet = pLayer.FeatureClass.Select(pFilter, _
            esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, Nothing)

        ' Only the selected features are written, not the whole class.
        Dim pOut As IFeatureClass = m_gdb.SelectedFeaturesToShapefile(pApp, pLayer, "chosen", m_dir)
        Assert.Equal(2, pOut.FeatureCount(Nothing))
        Assert.Equal({"n2", "n4"}, Column("chosen", "NAME"))

        ' Deleting the shapefile takes the map layer of that name with it.
        Dim pChosen As ESRI.ArcGIS.Carto.IFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer
        pChosen.Name = "chosen"
        pChosen.FeatureClass = pOut
        pMap.AddLayer(pChosen)
        ' Deleting by a name in another case still removes the file and the layer named "chosen".
        m_gdb.DeleteShapefile(pApp, m_dir, "CHOSEN")
        Assert.False(File.Exists(Path.Combine(m_dir, "chosen.shp")))
        ' Only the original layer remains in the map.
        Assert.Equal({"parcels"}, Enumerable.Range(0, pMap.LayerCount).Select(Function(i) pMap.Layer(i).Name).ToArray())
    End Sub

    '---------------------------------------------------------------- one geometry into a class

    <Fact>
    Public Sub GeometryToFClass()
        MakeGeodatabase()
        ' The first square of "alone", 10 by 10.
        Dim pGeometry As IGeometry = FClass("alone").Search(Nothing, False).NextFeature.ShapeCopy

        ' Without geodatabase arguments, the geometry goes into a new shapefile "one".
        Dim pShp As IFeatureClass = m_gdb.GeometryToFClass(Nothing, pGeometry, m_dir, "one")
        Assert.Equal(1, pShp.FeatureCount(Nothing))
        Assert.Equal(100.0, Shapes("one").Single().Area, 6)

        ' With a geodatabase name and a dataset, the class is created inside that dataset.
        Dim pInGdb As IFeatureClass = m_gdb.GeometryToFClass(Nothing, pGeometry, m_dir, "onegdb", "g", "ds")
        Assert.Equal(1, pInGdb.FeatureCount(Nothing))
        Assert.Equal("ds", pInGdb.FeatureDataset.Name)
        Assert.Equal(100.0, CType(m_gdb.OpenGDBFClass(m_dir & "\g", "onegdb").Search(Nothing, False).NextFeature.ShapeCopy, IArea).Area, 6)
    End Sub

    '---------------------------------------------------------------- rewrite features

    <Fact>
    Public Sub CleanShapesInPlace()
        ' A square with a repeated corner, an empty shape, a plain square, a bow tie.
        Dim repeated As NG.Geometry = NG.GeometryFactory.Default.CreatePolygon(New NG.Coordinate() {
            New NG.Coordinate(0, 0), New NG.Coordinate(0, 10), New NG.Coordinate(0, 10), New NG.Coordinate(10, 10), New NG.Coordinate(10, 0), New NG.Coordinate(0, 0)})
        Dim bowTie As NG.Geometry = NG.GeometryFactory.Default.CreatePolygon(New NG.Coordinate() {
            New NG.Coordinate(0, 0), New NG.Coordinate(10, 10), New NG.Coordinate(10, 0), New NG.Coordinate(0, 10), New NG.Coordinate(0, 0)})
        ' The empty shape is feature n2. It is expected to disappear, which is why the names left
        ' are n1, n3 and n4.
        WriteShapes("dirty", {repeated, NG.Polygon.Empty, TestData.Rect(20, 0, 30, 10), bowTie})
        m_gdb.CleanShapes(FClass("dirty"))

        Dim cleaned As List(Of NG.Geometry) = Shapes("dirty")
        Assert.Equal({"n1", "n3", "n4"}, Column("dirty", "NAME"))
        ' The repeated corner is dropped, leaving 5 points. The bow tie becomes two triangles of 4
        ' points each, 8 in all.
        Assert.Equal({5, 5, 8}, cleaned.Select(Function(g) g.NumPoints).ToArray())
        ' The bow tie's two triangles have area 25 each, so 50 in total.
        Assert.Equal({100.0, 100.0, 50.0}, cleaned.Select(Function(g) Math.Round(g.Area, 6)).ToArray())
        Assert.Equal(2, cleaned(2).NumGeometries)

        ' A line of no length is removed too.
        WriteShapes("lines", {TestData.Line(5, 5, 5, 5), TestData.Line(0, 0, 3, 4)})
        m_gdb.CleanShapes(FClass("lines"))
        ' The zero-length line is deleted. The 3-4 line has length 5.
        Assert.Equal({5.0}, Shapes("lines").Select(Function(g) Math.Round(g.Length, 6)).ToArray())
    End Sub

    <Fact>
    Public Sub ExplodeOneFeaturePerPart()
        ' Two outer rings, the first with a hole; then a plain square.
        Dim holed As NG.Polygon = NG.GeometryFactory.Default.CreatePolygon(
            CType(TestData.Rect(0, 0, 10, 10).ExteriorRing, NG.LinearRing), {CType(TestData.Rect(2, 2, 4, 4).ExteriorRing, NG.LinearRing)})
        ' The holed square has area 100 minus 4 = 96, beside a 5 by 5 square of area 25.
        Dim multi As NG.Geometry = NG.GeometryFactory.Default.CreateMultiPolygon({holed, TestData.Rect(20, 0, 25, 5)})
        WriteShapes("parts", {multi, TestData.Rect(50, 0, 51, 1)})
        m_gdb.Explode(Nothing, FClass("parts"), "exploded")

        Dim pieces As List(Of NG.Geometry) = Shapes("exploded")
        ' The parts come out in order: 96 and 25 from feature n1, then 1 from n2.
        Assert.Equal({96.0, 25.0, 1.0}, pieces.Select(Function(g) Math.Round(g.Area, 6)).ToArray())
        ' Each part carries the attributes of the feature it came from.
        Assert.Equal({"n1", "n1", "n2"}, Column("exploded", "NAME"))

        ' Lines: one feature per path.
        WriteShapes("roads", {NG.GeometryFactory.Default.CreateMultiLineString({TestData.Line(0, 0, 1, 0), TestData.Line(5, 5, 5, 8)})})
        m_gdb.Explode(Nothing, FClass("roads"), "roadparts")
        ' The two paths have lengths 1 and 3.
        Assert.Equal({1.0, 3.0}, Shapes("roadparts").Select(Function(g) Math.Round(g.Length, 6)).ToArray())

        ' Multipoints: one-point multipoints.
        Dim pAttributes As New NetTopologySuite.Features.AttributesTable()
        pAttributes.Add("NAME", "wells")
        Dim wells As New NetTopologySuite.Features.Feature(NG.GeometryFactory.Default.CreateMultiPointFromCoords(
            {New NG.Coordinate(1, 2), New NG.Coordinate(3, 4), New NG.Coordinate(5, 6)}), pAttributes)
        ' Written with NetTopologySuite directly, because WriteShapes would add ID, NAME and AREA
        ' values that this feature does not have.
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures({wells}, Path.Combine(m_dir, "wells.shp"), TestData.PrjFeet)
        m_gdb.Explode(Nothing, FClass("wells"), "wellparts")
        ' Each point of the multipoint becomes its own one-point multipoint, in the original
        ' order.
        Assert.Equal({"MULTIPOINT ((1 2))", "MULTIPOINT ((3 4))", "MULTIPOINT ((5 6))"}, Shapes("wellparts").Select(Function(g) g.AsText()).ToArray())
        Assert.Equal({"wells", "wells", "wells"}, Column("wellparts", "NAME"))
    End Sub

    <Fact>
    Public Sub FieldErrorText()
        Dim pFields As IFieldsEdit = New Fields
        pFields.AddField(TextField("GOOD", 5))
        pFields.AddField(TextField("SELECT", 5))
        pFields.AddField(TextField("BAD NAME", 5))
        Dim pErrors As IEnumFieldError = Nothing
        Dim pFixed As IFields = Nothing
        Dim pChecker As IFieldChecker = New FieldChecker
        ' Validate fills pErrors with the errors found; "SELECT" is an SQL reserved word and "BAD
        ' NAME" holds a space.
        pChecker.Validate(pFields, pErrors, pFixed)

        ' The text returned is the reserved-word message alone.
        Assert.Equal("Field name is a SQL Reserved word.", m_gdb.FieldErrorText(pErrors))
        ' Read again from the start.
        Assert.Equal("Field name is a SQL Reserved word.", m_gdb.FieldErrorText(pErrors))
        pChecker.Validate(New Fields(), pErrors, pFixed)
        ' Validating an empty field set gives no error text.
        Assert.Equal("", m_gdb.FieldErrorText(pErrors))
    End Sub

    '---------------------------------------------------------------- error paths

    <Fact>
    Public Sub MissingStorageGivesNothingAndALogLine()
        WriteSquares("sq", 1)
        ' The missing folder gives Nothing rather than an exception.
        Assert.Null(m_gdb.CreateShapefile(Nothing, m_dir & "\nofolder", "x", PolygonFields("sq")))
        ' The missing nogdb.mdb gives Nothing here and in the next call, which accounts for the
        ' two log lines counted below.
        Assert.Null(m_gdb.CreateGDBFClass(Nothing, m_dir, "nogdb", "", "x", PolygonFields("sq")))
        Assert.Null(m_gdb.CreateGDBTable(Nothing, m_dir, "nogdb", "x", New Fields()))
        m_gdb.CreateGeodatabase(Nothing, m_dir, "g")
        m_gdb.GDBFClassToShape(Nothing, m_dir & "\g", "none", m_dir, "out", esriGeometryType.esriGeometryPolygon, Nothing, Nothing)
        ' Converting a class that does not exist creates no output file.
        Assert.False(File.Exists(Path.Combine(m_dir, "out.shp")))
        ' A new dataset that cannot be made (a class holds the name) is logged, not thrown.
        m_gdb.CreateGDBFClass(Nothing, m_dir, "g", "", "taken", PolygonFields("sq"))
        m_gdb.CreateGDBFDataset(Nothing, m_dir, "g", "taken", SpatialRef("sq"))
        ' The dataset was not made, and the class of that name is still there.
        Assert.Equal({"taken"}, GdbContents("g"))
        Dim lines As String() = NewLogLines()
        Assert.Contains(lines, Function(l) l.EndsWith("solbeZa.CGDB.CreateShapefile: Error: Folder named " & m_dir & "\nofolder does not exist"))
        ' Both CreateGDBFClass and CreateGDBTable log the same missing-file text.
        Assert.Equal(2, lines.Count(Function(l) l.EndsWith(": Error: " & m_dir & "\nogdb.mdb does not exist")))
        Assert.Contains(lines, Function(l) l.EndsWith("solbeZa.CGDB.GDBFClassToShape: Error: Featureclass none not found."))
        Assert.Contains(lines, Function(l) l.EndsWith("solbeZa.CGDB.CreateGDBFDataset: Error: The name is already in use: taken"))
    End Sub

End Class
