' Stand-in for part of ESRI ArcObjects (see README.md): personal geodatabase, names, converters.
' Declares only what the project's code calls, written from its callers.
' A personal geodatabase <folder>\<name>.mdb keeps its data in a plain form: the .mdb file is a text
' catalogue (one line per feature dataset, feature class and table: kind, name, its dataset), and the
' folder <name>.mdb.data beside it holds each class as a shapefile, each table as a .dbf file and each
' feature dataset's spatial reference as <dataset>.prj (a folder left by a deleted .mdb is cleared when
' one of that name is created again). A CAD drawing <folder>\<drawing>.dwg stands as a
' folder holding one shapefile per CAD feature class (Point, Polyline, Polygon ...); it is read only.

Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace DataSourcesGDB

    Public Class AccessWorkspaceFactory
        Implements IWorkspaceFactory

        Public Const ProgID As String = "esriDataSourcesGDB.AccessWorkspaceFactory"

        ''' <summary>The geodatabase at that .mdb path; an error when the file is missing.</summary>
        Public Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not File.Exists(ShapefileWorkspace.LocalPath(FileName)) Then
                Throw New COMException("The personal geodatabase cannot be found: " & FileName)
            End If
            Return New AccessWorkspace(FileName)
        End Function

        ''' <summary>Writes an empty geodatabase <Name>.mdb in the folder (".mdb" added when missing).</summary>
        Public Function Create(ByVal WorkspaceDirectory As String, ByVal Name As String, _
                ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim strName As String = Name
            If Not strName.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then strName &= ".mdb"
            Dim strFile As String = Path.Combine(ShapefileWorkspace.LocalPath(WorkspaceDirectory), strName)
            Dim strData As String = strFile & AccessWorkspace.DataSuffix
            ' Files left by a geodatabase of that name deleted earlier go with it.
            If Directory.Exists(strData) Then Directory.Delete(strData, True)
            Directory.CreateDirectory(strData)
            AccessWorkspace.WriteCatalogue(strFile, New List(Of AccessWorkspace.Entry))
            Return New AccessWorkspace(strFile).MakeWorkspaceName()
        End Function
    End Class

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

    ''' <summary>
    ''' An open personal geodatabase: lists, opens, creates and deletes its items through the
    ''' catalogue, the data going to shapefiles and .dbf files in its data folder.
    ''' </summary>
    Public Class AccessWorkspace
        Inherits WorkspaceBase
        Implements IFeatureWorkspace, IFeatureWorkspaceManage, IDatabaseCompact

        Friend Const DataSuffix As String = ".data"
        Private Const Header As String = "Personal geodatabase stand-in catalogue: kind, name, feature dataset"

        Friend Class Entry
            Public Kind As esriDatasetType
            Public Name As String
            Public Dataset As String = ""
        End Class

        ''' <summary>The geodatabase at that .mdb path (which may use "\"), kept as given.</summary>
        Public Sub New(ByVal strMdbPath As String)
            MyBase.New(strMdbPath, esriWorkspaceType.esriLocalDatabaseWorkspace, AccessWorkspaceFactory.ProgID)
        End Sub

        '---------------------------------------------------------- catalogue

        Private ReadOnly Property CatalogueFile As String
            Get
                Return ShapefileWorkspace.LocalPath(PathName)
            End Get
        End Property

        Friend ReadOnly Property DataFolder As String
            Get
                Dim strData As String = CatalogueFile & DataSuffix
                If Not Directory.Exists(strData) Then Directory.CreateDirectory(strData)
                Return strData
            End Get
        End Property

        Friend Shared Function ReadCatalogue(ByVal strFile As String) As List(Of Entry)
            Dim colEntries As New List(Of Entry)
            For Each strLine As String In File.ReadAllLines(ShapefileWorkspace.LocalPath(strFile))
                Dim parts() As String = strLine.Split(ControlChars.Tab)
                If parts.Length < 3 Then Continue For
                Dim pEntry As New Entry With {.Name = parts(1), .Dataset = parts(2)}
                Select Case parts(0)
                    Case "DATASET" : pEntry.Kind = esriDatasetType.esriDTFeatureDataset
                    Case "CLASS" : pEntry.Kind = esriDatasetType.esriDTFeatureClass
                    Case "TABLE" : pEntry.Kind = esriDatasetType.esriDTTable
                    Case Else : Continue For
                End Select
                colEntries.Add(pEntry)
            Next
            Return colEntries
        End Function

        Friend Shared Sub WriteCatalogue(ByVal strFile As String, ByVal colEntries As List(Of Entry))
            Dim lines As New List(Of String) From {Header}
            For Each pEntry As Entry In colEntries
                Dim strKind As String = If(pEntry.Kind = esriDatasetType.esriDTFeatureDataset, "DATASET", _
                                        If(pEntry.Kind = esriDatasetType.esriDTFeatureClass, "CLASS", "TABLE"))
                lines.Add(strKind & ControlChars.Tab & pEntry.Name & ControlChars.Tab & pEntry.Dataset)
            Next
            File.WriteAllLines(ShapefileWorkspace.LocalPath(strFile), lines)
        End Sub

        Private Function Entries() As List(Of Entry)
            Return ReadCatalogue(CatalogueFile)
        End Function

        ''' <summary>The line of that kind and name (ignoring case); an error naming strWhat when there is none.</summary>
        Private Function FindEntry(ByVal kind As esriDatasetType, ByVal strName As String, ByVal strWhat As String) As Entry
            Dim pEntry As Entry = Entries().FirstOrDefault(Function(e) e.Kind = kind AndAlso String.Equals(e.Name, strName, StringComparison.OrdinalIgnoreCase))
            If pEntry Is Nothing Then Throw New COMException("The " & strWhat & " cannot be found: " & strName)
            Return pEntry
        End Function

        Private Function FileOf(ByVal pEntry As Entry) As String
            Dim strExt As String = If(pEntry.Kind = esriDatasetType.esriDTFeatureDataset, ".prj", _
                                   If(pEntry.Kind = esriDatasetType.esriDTFeatureClass, ".shp", ".dbf"))
            Return Path.Combine(DataFolder, pEntry.Name & strExt)
        End Function

        Private Function MakeName(ByVal pEntry As Entry) As IDatasetName
            Select Case pEntry.Kind
                Case esriDatasetType.esriDTFeatureDataset : Return NameFor(New FeatureDatasetName, pEntry.Name)
                Case esriDatasetType.esriDTFeatureClass : Return NameFor(New FeatureClassName, pEntry.Name)
            End Select
            Return NameFor(New TableName, pEntry.Name)
        End Function

        ''' <summary>The names of the lines that pass the test, as a list taken now.</summary>
        Private Function NamesWhere(ByVal test As Func(Of Entry, Boolean)) As IEnumDatasetName
            Return New EnumDatasetName(Entries().Where(test).Select(Function(e) MakeName(e)))
        End Function

        Friend Overrides Function ClassNamesIn(ByVal strDataset As String) As IEnumDatasetName
            Return NamesWhere(Function(e) e.Kind = esriDatasetType.esriDTFeatureClass AndAlso _
                String.Equals(e.Dataset, strDataset, StringComparison.OrdinalIgnoreCase))
        End Function

        '---------------------------------------------------------- IWorkspace

        ''' <summary>Standalone classes, feature datasets or tables, as a list taken now.</summary>
        Public Overrides ReadOnly Property DatasetNames(ByVal DatasetType As esriDatasetType) As IEnumDatasetName
            Get
                Return NamesWhere(Function(e) e.Kind = DatasetType AndAlso e.Dataset = "")
            End Get
        End Property

        '---------------------------------------------------------- IFeatureWorkspace

        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim pEntry As Entry = FindEntry(esriDatasetType.esriDTFeatureClass, Name, "feature class")
            Dim pDataset As IFeatureDataset = Nothing
            If pEntry.Dataset <> "" Then pDataset = OpenFeatureDataset(pEntry.Dataset)
            Return New ContainedFeatureClass(FileOf(pEntry), Me, pDataset)
        End Function

        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim pEntry As Entry = FindEntry(esriDatasetType.esriDTTable, Name, "table")
            Return New ShapefileTable(FileOf(pEntry)) With {.OwnerWorkspace = Me}
        End Function

        ''' <summary>The named feature dataset; an error when there is none (names ignore case).</summary>
        Public Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim pEntry As Entry = FindEntry(esriDatasetType.esriDTFeatureDataset, Name, "feature dataset")
            Return New ContainedFeatureDataset(Me, pEntry.Name, SpatialReferenceBridge.FromPrjFile(FileOf(pEntry)))
        End Function

        Private Sub AddEntry(ByVal kind As esriDatasetType, ByVal strName As String, ByVal strDataset As String)
            Dim colEntries As List(Of Entry) = Entries()
            If colEntries.Any(Function(e) String.Equals(e.Name, strName, StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("The name is already in use: " & strName)
            End If
            colEntries.Add(New Entry With {.Kind = kind, .Name = strName, .Dataset = strDataset})
            WriteCatalogue(CatalogueFile, colEntries)
        End Sub

        Public Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            AddEntry(esriDatasetType.esriDTTable, Name, "")
            Dim pTable As ShapefileTable = ShapefileTable.Create(Path.Combine(DataFolder, Name & ".dbf"), Fields)
            pTable.OwnerWorkspace = Me
            Return pTable
        End Function

        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, _
                ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Return CreateClassIn(Name, Fields, "")
        End Function

        ''' <summary>A new class, standalone or in a feature dataset, whose spatial reference it takes.</summary>
        Friend Function CreateClassIn(ByVal strName As String, ByVal pFields As IFields, ByVal strDataset As String) As IFeatureClass
            Dim pDataset As IFeatureDataset = Nothing
            If strDataset <> "" Then
                pDataset = OpenFeatureDataset(strDataset)
                For i As Integer = 0 To pFields.FieldCount - 1
                    If pFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                        CType(pFields.Field(i).GeometryDef, IGeometryDefEdit).SpatialReference = CType(pDataset, IGeoDataset).SpatialReference
                    End If
                Next
            End If
            AddEntry(esriDatasetType.esriDTFeatureClass, strName, If(pDataset Is Nothing, "", pDataset.Name))
            Dim strFile As String = Path.Combine(DataFolder, strName & ".shp")
            ShapefileFeatureClass.Create(strFile, pFields)
            Return New ContainedFeatureClass(strFile, Me, pDataset)
        End Function

        Public Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            AddEntry(esriDatasetType.esriDTFeatureDataset, Name, "")
            File.WriteAllText(Path.Combine(DataFolder, Name & ".prj"), SpatialReferenceBridge.ToWkt(SpatialReference))
            Return OpenFeatureDataset(Name)
        End Function

        '---------------------------------------------------------- IFeatureWorkspaceManage

        ''' <summary>Deletes a class, table or feature dataset by name; a dataset takes its classes.</summary>
        Public Sub DeleteByName(ByVal aName As IDatasetName) Implements IFeatureWorkspaceManage.DeleteByName
            Dim colEntries As List(Of Entry) = Entries()
            Dim pEntry As Entry = colEntries.FirstOrDefault(Function(e) String.Equals(e.Name, aName.Name, StringComparison.OrdinalIgnoreCase))
            If pEntry Is Nothing Then Throw New COMException("The dataset cannot be found: " & aName.Name)
            Dim colGone As New List(Of Entry) From {pEntry}
            If pEntry.Kind = esriDatasetType.esriDTFeatureDataset Then
                colGone.AddRange(colEntries.Where(Function(e) String.Equals(e.Dataset, pEntry.Name, StringComparison.OrdinalIgnoreCase)))
            End If
            For Each pGone As Entry In colGone
                If pGone.Kind = esriDatasetType.esriDTFeatureDataset Then
                    File.Delete(FileOf(pGone))
                Else
                    ShapefileWorkspace.DeleteFiles(FileOf(pGone))
                End If
                colEntries.Remove(pGone)
            Next
            WriteCatalogue(CatalogueFile, colEntries)
        End Sub

        '---------------------------------------------------------- IDatabaseCompact

        Public Function CanCompact() As Boolean Implements IDatabaseCompact.CanCompact
            Return True
        End Function

        ''' <summary>Drops catalogue lines whose data are gone and data files that no line names.</summary>
        Public Sub Compact() Implements IDatabaseCompact.Compact
            Dim colKept As List(Of Entry) = Entries().Where(Function(e) File.Exists(FileOf(e))).ToList()
            For Each strFile As String In Directory.GetFiles(DataFolder)
                Dim strBase As String = Path.GetFileName(strFile)
                If strBase.Contains(".") Then strBase = strBase.Substring(0, strBase.IndexOf("."c))
                If Not colKept.Any(Function(e) String.Equals(e.Name, strBase, StringComparison.OrdinalIgnoreCase)) Then File.Delete(strFile)
            Next
            WriteCatalogue(CatalogueFile, colKept)
        End Sub
    End Class

End Namespace

Namespace DataSourcesFile

    ''' <summary>Opens a folder of CAD drawings (each a folder <drawing>.dwg of shapefiles).</summary>
    Public Class CadWorkspaceFactory
        Implements IWorkspaceFactory

        Public Const ProgID As String = "esriDataSourcesFile.CADWorkspaceFactory"

        Public Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not Directory.Exists(ShapefileWorkspace.LocalPath(FileName)) Then Throw New COMException("The folder cannot be found: " & FileName)
            Return New CadWorkspace(FileName)
        End Function

        Public Function Create(ByVal WorkspaceDirectory As String, ByVal Name As String, _
                ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New COMException(CadWorkspace.ReadOnlyText)
        End Function
    End Class

    ''' <summary>
    ''' A folder of CAD drawings: each drawing is a feature dataset, its classes are opened as
    ''' "drawing:class" (or by the class name alone when only one drawing holds it).
    ''' </summary>
    Public Class CadWorkspace
        Inherits WorkspaceBase
        Implements IFeatureWorkspace

        Friend Const ReadOnlyText As String = "CAD drawings are read only."

        Public Sub New(ByVal strFolder As String)
            MyBase.New(strFolder, esriWorkspaceType.esriFileSystemWorkspace, CadWorkspaceFactory.ProgID)
        End Sub

        Private ReadOnly Property Folder As String
            Get
                Return ShapefileWorkspace.LocalPath(PathName)
            End Get
        End Property

        Private Function Drawings() As String()
            Return Directory.GetDirectories(Folder).Where(Function(d) {".dwg", ".dxf", ".dgn"}.Contains(Path.GetExtension(d).ToLowerInvariant())).ToArray()
        End Function

        Private Function DrawingFolder(ByVal strDrawing As String) As String
            Dim strFound As String = Drawings().FirstOrDefault(Function(d) String.Equals(Path.GetFileName(d), strDrawing, StringComparison.OrdinalIgnoreCase))
            If strFound Is Nothing Then Throw New COMException("The drawing cannot be found: " & strDrawing)
            Return strFound
        End Function

        Friend Overrides Function ClassNamesIn(ByVal strDrawing As String) As IEnumDatasetName
            Return New EnumDatasetName(Directory.GetFiles(DrawingFolder(strDrawing), "*.shp").Select(Function(f) _
                NameFor(New FeatureClassName, Path.GetFileNameWithoutExtension(f))))
        End Function

        ''' <summary>The drawings (esriDTFeatureDataset); a CAD folder has no standalone classes or tables.</summary>
        Public Overrides ReadOnly Property DatasetNames(ByVal DatasetType As esriDatasetType) As IEnumDatasetName
            Get
                Dim names As New List(Of IDatasetName)
                If DatasetType = esriDatasetType.esriDTFeatureDataset Then
                    names.AddRange(Drawings().Select(Function(d) NameFor(New FeatureDatasetName, Path.GetFileName(d))))
                End If
                Return New EnumDatasetName(names)
            End Get
        End Property

        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim strDrawing As String
            Dim strClass As String
            If Name.Contains(":") Then
                strDrawing = Name.Substring(0, Name.IndexOf(":"c))
                strClass = Name.Substring(Name.IndexOf(":"c) + 1)
            Else
                strClass = Name
                strDrawing = Drawings().Select(Function(d) Path.GetFileName(d)).FirstOrDefault(Function(d) _
                    New ShapefileWorkspace(Path.Combine(Folder, d)).FindFile(strClass, ".shp") <> "")
                If strDrawing Is Nothing Then Throw New COMException("The CAD feature class cannot be found: " & Name)
            End If
            Dim strShp As String = New ShapefileWorkspace(DrawingFolder(strDrawing)).FindFile(strClass, ".shp")
            If strShp = "" Then Throw New COMException("The CAD feature class cannot be found: " & Name)
            Return New ContainedFeatureClass(strShp, Me, OpenFeatureDataset(strDrawing))
        End Function

        Public Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim strDrawing As String = DrawingFolder(Name)
            Dim strPrj As String = Directory.GetFiles(strDrawing, "*.prj").FirstOrDefault()
            Return New ContainedFeatureDataset(Me, Path.GetFileName(strDrawing), If(strPrj Is Nothing, Nothing, SpatialReferenceBridge.FromPrjFile(strPrj)))
        End Function

        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Throw New COMException("A CAD drawing holds no tables: " & Name)
        End Function

        Public Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Throw New COMException(ReadOnlyText)
        End Function

        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, _
                ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Throw New COMException(ReadOnlyText)
        End Function

        Public Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            Throw New COMException(ReadOnlyText)
        End Function
    End Class

End Namespace

Namespace Geodatabase

    Public Interface IDatabaseCompact
        Function CanCompact() As Boolean
        Sub Compact()
    End Interface

    ''' <summary>
    ''' Declares only PathName and WorkspaceFactoryProgID. ArcObjects' IWorkspaceName also has
    ''' members such as ConnectionProperties, Type and WorkspaceFactory, which callers of this stub
    ''' cannot use.
    ''' </summary>
    Public Interface IWorkspaceName
        Property PathName As String
        Property WorkspaceFactoryProgID As String
    End Interface

    Public Interface IFeatureClassName
        Property FeatureDatasetName As IDatasetName
        Property FeatureType As esriFeatureType
        Property ShapeType As esriGeometryType
        Property ShapeFieldName As String
    End Interface

    Public Interface IFeatureDatasetName
        ReadOnly Property FeatureClassNames As IEnumDatasetName
    End Interface

    ''' <summary>
    ''' Declares only Validate. ArcObjects' IFieldChecker also has members such as ValidateWorkspace
    ''' and InputWorkspace that tie the checks to a target workspace; this stub always checks
    ''' against its own fixed rules.
    ''' </summary>
    Public Interface IFieldChecker
        Sub Validate(ByVal Fields As IFields, ByRef Errors As IEnumFieldError, ByRef FixedFields As IFields)
    End Interface

    Public Interface IEnumFieldError
        Inherits IEnumItems(Of IFieldError)
    End Interface

    ''' <summary>
    ''' Only the error type is kept. ArcObjects' IFieldError also has FieldIndex, the position of
    ''' the field at fault, so errors here cannot be matched to their fields.
    ''' </summary>
    Public Interface IFieldError
        ReadOnly Property FieldError As esriFieldNameErrorType
    End Interface

    Public Interface IFeatureDataConverter
        ''' <summary>
        ''' This is a Sub here. ArcObjects' ConvertFeatureClass is a function that returns an
        ''' IEnumInvalidObject listing the features that could not be converted; this stub reports
        ''' none.
        ''' </summary>
        Sub ConvertFeatureClass(ByVal InputDatasetName As IFeatureClassName, ByVal InputQueryFilter As IQueryFilter, _
                                ByVal OutputFDatasetName As IFeatureDatasetName, ByVal OutputFClassName As IFeatureClassName, _
                                ByVal OutputGeometryDef As IGeometryDef, ByVal OutputFields As IFields, _
                                ByVal ConfigKey As String, ByVal FlushInterval As Integer, ByVal ParentHWnd As Integer)
    End Interface

    '================================================================ names

    ''' <summary>
    ''' Names a workspace by path and factory ProgID; Open picks the factory by the ProgID, ignoring
    ''' case and a ".1" version suffix.
    ''' </summary>
    Public Class WorkspaceName
        Implements IWorkspaceName, IName

        Public Property PathName As String Implements IWorkspaceName.PathName
        Public Property WorkspaceFactoryProgID As String Implements IWorkspaceName.WorkspaceFactoryProgID

        Public Function Open() As Object Implements IName.Open
            Dim strProgID As String = If(WorkspaceFactoryProgID, "")
            If strProgID.EndsWith(".1") Then strProgID = strProgID.Substring(0, strProgID.Length - 2)
            Dim pFactory As IWorkspaceFactory
            ' Only these three ProgIDs open here. ArcObjects creates whatever workspace factory is
            ' registered under the ProgID, so any other ProgID fails in this stub even where a
            ' real factory would exist.
            If strProgID.Equals(DataSourcesGDB.AccessWorkspaceFactory.ProgID, StringComparison.OrdinalIgnoreCase) Then
                pFactory = New DataSourcesGDB.AccessWorkspaceFactoryClass
            ElseIf strProgID.Equals(DataSourcesFile.ShapefileWorkspaceFactory.ProgID, StringComparison.OrdinalIgnoreCase) Then
                pFactory = New DataSourcesFile.ShapefileWorkspaceFactoryClass
            ElseIf strProgID.Equals(DataSourcesFile.CadWorkspaceFactory.ProgID, StringComparison.OrdinalIgnoreCase) Then
                pFactory = New DataSourcesFile.CadWorkspaceFactory
            Else
                Throw New COMException("No workspace factory is registered as " & WorkspaceFactoryProgID)
            End If
            Return pFactory.OpenFromFile(PathName, 0)
        End Function
    End Class

    ''' <summary>What the dataset names share: a name and the name of its workspace.</summary>
    Public MustInherit Class DatasetNameBase
        Implements IDatasetName, IName

        Public Property Name As String Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName

        Public Overridable ReadOnly Property SubsetNames As IEnumDatasetName Implements IDatasetName.SubsetNames
            Get
                Return New EnumDatasetName(New List(Of IDatasetName))
            End Get
        End Property

        Protected Function OpenWorkspace() As IFeatureWorkspace
            Return CType(CType(WorkspaceName, IName).Open(), IFeatureWorkspace)
        End Function

        Public MustOverride Function Open() As Object Implements IName.Open
    End Class

    Public Class FeatureClassName
        Inherits DatasetNameBase
        Implements IFeatureClassName

        Public Property FeatureDatasetName As IDatasetName Implements IFeatureClassName.FeatureDatasetName
        Public Property FeatureType As esriFeatureType Implements IFeatureClassName.FeatureType
        Public Property ShapeType As esriGeometryType = esriGeometryType.esriGeometryAny Implements IFeatureClassName.ShapeType
        Public Property ShapeFieldName As String = "Shape" Implements IFeatureClassName.ShapeFieldName

        ''' <summary>Opens the class; in a CAD workspace within its drawing (the feature dataset name).</summary>
        Public Overrides Function Open() As Object
            Dim pWorkspace As IFeatureWorkspace = OpenWorkspace()
            If TypeOf pWorkspace Is DataSourcesFile.CadWorkspace AndAlso FeatureDatasetName IsNot Nothing Then
                Return pWorkspace.OpenFeatureClass(FeatureDatasetName.Name & ":" & Name)
            End If
            Return pWorkspace.OpenFeatureClass(Name)
        End Function
    End Class

    Public Class FeatureDatasetName
        Inherits DatasetNameBase
        Implements IFeatureDatasetName

        Public ReadOnly Property FeatureClassNames As IEnumDatasetName Implements IFeatureDatasetName.FeatureClassNames
            Get
                Return SubsetNames
            End Get
        End Property

        ''' <summary>The names of the classes in the dataset, as a list taken now.</summary>
        Public Overrides ReadOnly Property SubsetNames As IEnumDatasetName
            Get
                Return CType(OpenWorkspace(), WorkspaceBase).ClassNamesIn(Name)
            End Get
        End Property

        Public Overrides Function Open() As Object
            Return OpenWorkspace().OpenFeatureDataset(Name)
        End Function
    End Class

    ''' <summary>The name of a table in a personal geodatabase or a folder of .dbf tables.</summary>
    Public Class TableName
        Inherits DatasetNameBase

        Public Overrides Function Open() As Object
            Return OpenWorkspace().OpenTable(Name)
        End Function
    End Class

    '================================================================ contained datasets

    ''' <summary>
    ''' A shapefile that stands for a class of a personal geodatabase or a CAD drawing: the workspace,
    ''' feature dataset and full name are the container's. In a geodatabase its object id field is
    ''' OBJECTID.
    ''' </summary>
    Public Class ContainedFeatureClass
        Inherits ShapefileFeatureClass

        Public Sub New(ByVal strShpPath As String, ByVal pWorkspace As WorkspaceBase, ByVal pDataset As IFeatureDataset)
            MyBase.New(strShpPath)
            OwnerWorkspace = pWorkspace
            FeatureDataset = pDataset
        End Sub

        Protected Overrides Sub ReadFile()
            MyBase.ReadFile()
            If TypeOf OwnerWorkspace Is DataSourcesGDB.AccessWorkspace Then CType(m_fields.Field(OidIndex), IFieldEdit).Name = "OBJECTID"
        End Sub

        ''' <summary>Deletes the class and its catalogue line in a geodatabase; a CAD class is read only.</summary>
        Public Overrides Sub Delete()
            If TypeOf OwnerWorkspace Is DataSourcesGDB.AccessWorkspace Then
                CType(OwnerWorkspace, IFeatureWorkspaceManage).DeleteByName(CType(FullName, IDatasetName))
            Else
                Throw New COMException(DataSourcesFile.CadWorkspace.ReadOnlyText)
            End If
        End Sub
    End Class

    ''' <summary>A feature dataset of a personal geodatabase, or a CAD drawing.</summary>
    Public Class ContainedFeatureDataset
        Implements IFeatureDataset, IDataset, IGeoDataset

        Private ReadOnly m_workspace As WorkspaceBase
        Private ReadOnly m_name As String
        Private ReadOnly m_sr As ISpatialReference

        Public Sub New(ByVal pWorkspace As WorkspaceBase, ByVal strName As String, ByVal pSR As ISpatialReference)
            m_workspace = pWorkspace
            m_name = strName
            m_sr = pSR
        End Sub

        Public ReadOnly Property Name As String Implements IFeatureDataset.Name, IDataset.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property

        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return m_workspace.NameFor(New FeatureDatasetName, m_name)
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return TypeOf m_workspace Is DataSourcesGDB.AccessWorkspace
        End Function

        ''' <summary>Deletes the dataset with its classes.</summary>
        Public Sub Delete() Implements IDataset.Delete
            If Not CanDelete() Then Throw New COMException(DataSourcesFile.CadWorkspace.ReadOnlyText)
            CType(m_workspace, IFeatureWorkspaceManage).DeleteByName(CType(FullName, IDatasetName))
        End Sub

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_sr
            End Get
        End Property

        ''' <summary>The extent of all its classes together.</summary>
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New NetTopologySuite.Geometries.Envelope()
                Dim pNames As IEnumDatasetName = CType(FullName, IDatasetName).SubsetNames
                Dim pName As IDatasetName = pNames.Next
                Do Until pName Is Nothing
                    Dim pClassEnv As IEnvelope = CType(CType(pName, IName).Open(), IGeoDataset).Extent
                    If Not pClassEnv.IsEmpty Then env.ExpandToInclude(New NetTopologySuite.Geometries.Envelope(pClassEnv.XMin, pClassEnv.XMax, pClassEnv.YMin, pClassEnv.YMax))
                    pName = pNames.Next
                Loop
                Return ShapefileTable.EnvelopeOf(env, m_sr)
            End Get
        End Property

        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, _
                ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureDataset.CreateFeatureClass
            If Not CanDelete() Then Throw New COMException(DataSourcesFile.CadWorkspace.ReadOnlyText)
            Return CType(m_workspace, DataSourcesGDB.AccessWorkspace).CreateClassIn(Name, Fields, m_name)
        End Function
    End Class

    '================================================================ field checker

    ''' <summary>
    ''' Checks field names for a personal geodatabase and writes a copy of the fields with each bad
    ''' name mended: characters other than letters, digits and "_" (and a leading digit), SQL reserved
    ''' words, names over 64 characters and repeated names; each mend is listed as a field error.
    ''' </summary>
    Public Class FieldChecker
        Implements IFieldChecker

        Private Shared ReadOnly s_reserved As String() = {"ADD", "ALL", "ALTER", "AND", "AS", "ASC", "BETWEEN", "BY", "CHECK", _
            "COLUMN", "CREATE", "DATE", "DELETE", "DESC", "DISTINCT", "DROP", "EXISTS", "FROM", "GROUP", "HAVING", "IN", "INDEX", _
            "INSERT", "INTO", "IS", "JOIN", "KEY", "LIKE", "NOT", "NULL", "OR", "ORDER", "SELECT", "SET", "TABLE", "TO", "UNION", _
            "UNIQUE", "UPDATE", "VALUES", "VIEW", "WHERE"}
        Private Const MaxLength As Integer = 64

        Public Sub Validate(ByVal Fields As IFields, ByRef Errors As IEnumFieldError, ByRef FixedFields As IFields) Implements IFieldChecker.Validate
            Dim colErrors As New List(Of IFieldError)
            Dim colNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim pOut As IFields = New FieldsClass
            For i As Integer = 0 To Fields.FieldCount - 1
                Dim pField As IField = Fields.Field(i)
                Dim strName As String = pField.Name
                Dim errorType As esriFieldNameErrorType = esriFieldNameErrorType.esriNoFieldError
                If strName.Any(Function(c) Not (Char.IsLetterOrDigit(c) OrElse c = "_"c)) OrElse (strName <> "" AndAlso Char.IsDigit(strName(0))) Then
                    errorType = esriFieldNameErrorType.esriInvalidCharacter
                    strName = New String(strName.Select(Function(c) If(Char.IsLetterOrDigit(c), c, "_"c)).ToArray())
                    If strName = "" OrElse Char.IsDigit(strName(0)) Then strName = "F" & strName
                End If
                If s_reserved.Contains(strName.ToUpperInvariant()) Then
                    errorType = esriFieldNameErrorType.esriSQLReservedWord
                    strName &= "_"
                End If
                If strName.Length > MaxLength Then
                    errorType = esriFieldNameErrorType.esriInvalidFieldNameLength
                    strName = strName.Substring(0, MaxLength)
                End If
                If colNames.Contains(strName) Then
                    errorType = esriFieldNameErrorType.esriDuplicatedWord
                    Dim strBase As String = strName
                    Dim intSuffix As Integer = 1
                    Do
                        Dim strSuffix As String = "_" & intSuffix
                        strName = strBase.Substring(0, Math.Min(strBase.Length, MaxLength - strSuffix.Length)) & strSuffix
                        intSuffix += 1
                    Loop While colNames.Contains(strName)
                End If
                colNames.Add(strName)
                If errorType <> esriFieldNameErrorType.esriNoFieldError Then colErrors.Add(New FieldError(errorType))
                CType(pOut, IFieldsEdit).AddField(CopyField(pField, strName))
            Next
            Errors = New EnumFieldError(colErrors)
            FixedFields = pOut
        End Sub

        ''' <summary>A new field like pField under strName, with a geometry definition of its own.</summary>
        Friend Shared Function CopyField(ByVal pField As IField, ByVal strName As String) As IField
            Dim pCopy As IFieldEdit = New FieldClass
            pCopy.Name = strName
            pCopy.AliasName = pField.AliasName
            pCopy.Type = pField.Type
            pCopy.Length = pField.Length
            pCopy.Precision = pField.Precision
            pCopy.Scale = pField.Scale
            pCopy.IsNullable = pField.IsNullable
            pCopy.Editable = pField.Editable
            If pField.GeometryDef IsNot Nothing Then
                Dim pDef As IGeometryDef = pField.GeometryDef
                Dim pDefEdit As IGeometryDefEdit = New GeometryDefClass
                pDefEdit.GeometryType = pDef.GeometryType
                pDefEdit.HasM = pDef.HasM
                pDefEdit.HasZ = pDef.HasZ
                pDefEdit.SpatialReference = pDef.SpatialReference
                pCopy.GeometryDef = CType(pDefEdit, IGeometryDef)
            End If
            Return CType(pCopy, IField)
        End Function
    End Class

    Public Class FieldError
        Implements IFieldError

        Private ReadOnly m_type As esriFieldNameErrorType

        Public Sub New(ByVal errorType As esriFieldNameErrorType)
            m_type = errorType
        End Sub

        Public ReadOnly Property FieldError As esriFieldNameErrorType Implements IFieldError.FieldError
            Get
                Return m_type
            End Get
        End Property
    End Class

    Public Class EnumFieldError
        Inherits EnumItems(Of IFieldError)
        Implements IEnumFieldError

        Public Sub New(ByVal errors As List(Of IFieldError))
            MyBase.New(errors)
        End Sub
    End Class

    '================================================================ converter

    ''' <summary>Copies the features of a class that match the filter into a new class.</summary>
    Public Class FeatureDataConverter
        Implements IFeatureDataConverter

        Public Sub ConvertFeatureClass(ByVal InputDatasetName As IFeatureClassName, ByVal InputQueryFilter As IQueryFilter, _
                                       ByVal OutputFDatasetName As IFeatureDatasetName, ByVal OutputFClassName As IFeatureClassName, _
                                       ByVal OutputGeometryDef As IGeometryDef, ByVal OutputFields As IFields, _
                                       ByVal ConfigKey As String, ByVal FlushInterval As Integer, ByVal ParentHWnd As Integer) _
                                       Implements IFeatureDataConverter.ConvertFeatureClass
            Dim pInClass As IFeatureClass = CType(CType(InputDatasetName, IName).Open(), IFeatureClass)
            Dim pOutName As IDatasetName = CType(OutputFClassName, IDatasetName)
            Dim pWorkspace As IFeatureWorkspace = CType(CType(pOutName.WorkspaceName, IName).Open(), IFeatureWorkspace)
            ' OutputGeometryDef and ParentHWnd are never read. ArcObjects applies a given
            ' OutputGeometryDef to the output class. Here the output takes its geometry definition
            ' from OutputFields, or from the feature dataset's spatial reference in CreateClassIn.
            Dim strShapeField As String = FeatureCopier.GeometryFieldName(OutputFields)
            Dim pOutClass As IFeatureClass
            If OutputFDatasetName Is Nothing Then
                pOutClass = pWorkspace.CreateFeatureClass(pOutName.Name, OutputFields, Nothing, Nothing, esriFeatureType.esriFTSimple, strShapeField, ConfigKey)
            Else
                Dim pDataset As IFeatureDataset = pWorkspace.OpenFeatureDataset(CType(OutputFDatasetName, IDatasetName).Name)
                pOutClass = pDataset.CreateFeatureClass(pOutName.Name, OutputFields, Nothing, Nothing, esriFeatureType.esriFTSimple, strShapeField, ConfigKey)
            End If
            FeatureCopier.Copy(pInClass, pInClass.Search(InputQueryFilter, False), pOutClass, FlushInterval)
        End Sub
    End Class

    ''' <summary>
    ''' Copies features into another class: attributes by position among the fields other than the
    ''' object id and shape, shapes projected to the target's spatial reference where it differs.
    ''' </summary>
    Friend Module FeatureCopier
        Public Function GeometryFieldName(ByVal pFields As IFields) As String
            For i As Integer = 0 To pFields.FieldCount - 1
                If pFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then Return pFields.Field(i).Name
            Next
            Return "Shape"
        End Function

        Private Function AttributeIndexes(ByVal pFields As IFields) As List(Of Integer)
            Dim colIndexes As New List(Of Integer)
            For i As Integer = 0 To pFields.FieldCount - 1
                If pFields.Field(i).Type < esriFieldType.esriFieldTypeOID Then colIndexes.Add(i)
            Next
            Return colIndexes
        End Function

        Public Sub Copy(ByVal pInClass As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pOutClass As IFeatureClass, ByVal intFlush As Integer)
            Dim colIn As List(Of Integer) = AttributeIndexes(pInClass.Fields)
            Dim colOut As List(Of Integer) = AttributeIndexes(pOutClass.Fields)
            Dim pOutSR As ISpatialReference = CType(pOutClass, IGeoDataset).SpatialReference
            Dim strOutWkt As String = If(pOutSR Is Nothing, "", SpatialReferenceBridge.ToWkt(pOutSR))
            Dim pInsert As IFeatureCursor = pOutClass.Insert(True)
            Dim pBuffer As IFeatureBuffer = pOutClass.CreateFeatureBuffer
            Dim intCount As Integer = 0
            Dim pFeature As IFeature = pCursor.NextFeature
            Do Until pFeature Is Nothing
                For k As Integer = 0 To Math.Min(colIn.Count, colOut.Count) - 1
                    pBuffer.Value(colOut(k)) = pFeature.Value(colIn(k))
                Next
                Dim pShape As IGeometry = pFeature.ShapeCopy
                If pShape IsNot Nothing AndAlso strOutWkt <> "" AndAlso pShape.SpatialReference IsNot Nothing AndAlso _
                        SpatialReferenceBridge.ToWkt(pShape.SpatialReference) <> "" AndAlso _
                        SpatialReferenceBridge.ToWkt(pShape.SpatialReference) <> strOutWkt Then
                    pShape.Project(pOutSR)
                End If
                pBuffer.Shape = pShape
                pInsert.InsertFeature(pBuffer)
                intCount += 1
                If intFlush > 0 AndAlso intCount Mod intFlush = 0 Then pInsert.Flush()
                pFeature = pCursor.NextFeature
            Loop
            pInsert.Flush()
        End Sub
    End Module

    Public Enum esriFieldNameErrorType
        esriNoFieldError
        esriSQLReservedWord
        esriDuplicatedWord
        esriInvalidCharacter
        esriInvalidFieldNameLength
    End Enum

End Namespace

Namespace esriSystem

    Public Interface IName
        Function Open() As Object
    End Interface

End Namespace

Namespace GeoDatabaseUI

    Public Interface IExportOperation
        Sub ExportFeatureClass(ByVal InputDatasetName As IDatasetName, ByVal InputQueryFilter As IQueryFilter, _
                               ByVal InputSelectionSet As ISelectionSet, ByVal OutputGeometryDef As IGeometryDef, _
                               ByVal OutputFClassName As IFeatureClassName, ByVal ParentHWnd As Integer)
    End Interface

    ''' <summary>
    ''' Writes the features of a class that are in the selection set (when one is given) and match the
    ''' filter into a new class named by OutputFClassName, with the input's attribute fields. A shape
    ''' type of esriGeometryAny keeps the input's type.
    ''' </summary>
    Public Class ExportOperation
        Implements IExportOperation

        Public Sub ExportFeatureClass(ByVal InputDatasetName As IDatasetName, ByVal InputQueryFilter As IQueryFilter, _
                                      ByVal InputSelectionSet As ISelectionSet, ByVal OutputGeometryDef As IGeometryDef, _
                                      ByVal OutputFClassName As IFeatureClassName, ByVal ParentHWnd As Integer) _
                                      Implements IExportOperation.ExportFeatureClass
            Dim pInClass As IFeatureClass = CType(CType(InputDatasetName, IName).Open(), IFeatureClass)
            Dim pOutName As IDatasetName = CType(OutputFClassName, IDatasetName)
            Dim pWorkspace As IFeatureWorkspace = CType(CType(pOutName.WorkspaceName, IName).Open(), IFeatureWorkspace)

            Dim pFields As IFields = New FieldsClass
            Dim pInFields As IFields = pInClass.Fields
            Dim strShapeField As String = If(OutputFClassName.ShapeFieldName, "Shape")
            For i As Integer = 0 To pInFields.FieldCount - 1
                Dim pField As IField = pInFields.Field(i)
                If pField.Type = esriFieldType.esriFieldTypeGeometry Then
                    Dim pShapeField As IField = FieldChecker.CopyField(pField, strShapeField)
                    Dim pDefEdit As IGeometryDefEdit = CType(pShapeField.GeometryDef, IGeometryDefEdit)
                    If OutputGeometryDef IsNot Nothing Then pDefEdit.SpatialReference = OutputGeometryDef.SpatialReference
                    If OutputFClassName.ShapeType <> esriGeometryType.esriGeometryAny Then pDefEdit.GeometryType = OutputFClassName.ShapeType
                    CType(pFields, IFieldsEdit).AddField(pShapeField)
                ElseIf pField.Type < esriFieldType.esriFieldTypeOID Then
                    CType(pFields, IFieldsEdit).AddField(FieldChecker.CopyField(pField, pField.Name))
                End If
            Next
            Dim pOutClass As IFeatureClass = pWorkspace.CreateFeatureClass(pOutName.Name, pFields, Nothing, Nothing, _
                esriFeatureType.esriFTSimple, strShapeField, "")

            Dim pCursor As IFeatureCursor
            If InputSelectionSet IsNot Nothing Then
                Dim pRows As ICursor = Nothing
                InputSelectionSet.Search(InputQueryFilter, False, pRows)
                pCursor = CType(pRows, IFeatureCursor)
            Else
                pCursor = pInClass.Search(InputQueryFilter, False)
            End If
            FeatureCopier.Copy(pInClass, pCursor, pOutClass, 1000)
        End Sub
    End Class

End Namespace

Namespace Carto

    ''' <summary>
    ''' Both interfaces declare no members here, unlike the ArcObjects interfaces of these names,
    ''' which carry members. Code written against this stub can only use them as type markers.
    ''' </summary>
    Public Interface ICadDrawingLayers
    End Interface

    Public Interface ICadLayer
    End Interface

End Namespace
