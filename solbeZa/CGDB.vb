' Creates, opens, deletes, copies and converts feature classes, feature datasets and tables in
' personal geodatabases (.mdb files opened with the Access workspace factory), in shapefile
' folders and in dBASE tables. Most routines open a workspace from a path, often after
' CSystem.ReleaseCatalogLock, and search its dataset names. Before creating or exporting they
' remove any target of the same name, along with its map layer through CLayer.DeleteLayer. Higher
' routines chain lower ones: GeometryToFClass builds fields with SetupFieldsNoAttributes, then
' calls CreateShapefile or CreateGDBFClass, which call the delete routines. Errors are trapped
' inside the routines and written through the shared m_CLogMessage, so callers see Nothing, False
' or an early return rather than an exception.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized

''' <summary>
''' The fixed Guid attribute gives the class a stable COM identity. Path arguments follow three
''' conventions. Some routines take a folder plus a geodatabase name and append "\" and ".mdb"
''' (CreateGDBFClass, OpenFeatureDataset, GeometryToFClass). Others take the path without its
''' extension and append ".mdb" (OpenGDBFClass, OpenGDBTable, GDBFClassToShape). The delete routines
''' with a strGDBPath argument take the full .mdb path, extension included.
''' </summary>
<Guid("9011e53d-8d94-4f97-8f67-9d872ba8adbc")> _
Public Class CGDB


    ''' <summary>
    ''' Shared logger for the whole instance. Each log call first sets CallingFunction to the
    ''' routine's name. Every helper object (CSystem, CLayer, CGeometry) is constructed from the
    ''' current CallingFunction, LogCategory and LogPath, so a helper made before a routine sets the
    ''' name carries whatever name was set last.
    ''' </summary>
    Private m_CLogMessage As solbeZa.CLogMessage

    '***************************************************************************
    'Routine: CGDB (New)
    'Description: This sub sets the environment and calling function
    '***************************************************************************
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As solbeZa.norbelorLogCategory, ByVal logPath As solbeZa.norbelorLogPath)
        ' The three arguments go straight to the logger. The instance keeps no other state, so one
        ' CGDB can serve any number of calls in sequence.
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)

    End Sub

    '***************************************************************************
    'Routine: CADToShapefile
    'Description: This sub exports CAD layer to shapefile
    '***************************************************************************
    Public Sub CADToShapefile(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByRef strOutPath As String, ByRef strOutFClassName As String, ByRef pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter, ByRef pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet)

        ' intErrTracker is raised as each step begins and is appended to both catch messages, so a
        ' logged failure shows how far the export got. For example, 5 means the input class was
        ' read but its feature dataset or the dataset name failed.
        Dim intErrTracker As Integer
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CADToShapefile"
            m_CLogMessage.LogMessageNew("Entering")

            intErrTracker = 1
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' The catalog lock is released before the existing output is opened and possibly
            ' deleted below.
            pSystem.ReleaseCatalogLock()
            intErrTracker = 2
            Dim pOutFClass As IFeatureClass
            ' OpenFClassFromShapefile returns Nothing when the folder is missing or holds no
            ' shapefile of that name (matched without regard to case). So only an existing output
            ' is deleted, and the export then writes a new file under the same name.
            pOutFClass = OpenFClassFromShapefile(strOutPath, strOutFClassName)
            If Not pOutFClass Is Nothing Then
                Dim pShpDS As IDataset
                pShpDS = pOutFClass
                ' When CanDelete is False the old shapefile stays, and the export below still runs
                ' against that name.
                If pShpDS.CanDelete = True Then pShpDS.Delete()
            End If

            Dim pInFClass As IFeatureClass
            intErrTracker = 3
            pInFClass = pFLayer.FeatureClass
            intErrTracker = 4
            Dim pDS As IDataset
            Dim pWS As IWorkspace
            Dim pNewWSN As IWorkspaceName
            pDS = pInFClass
            pWS = pDS.Workspace
            ' The input is described by name objects rather than passed as the open class. A
            ' workspace name is rebuilt from the input workspace's path with the CAD workspace
            ' factory ProgID, so the layer's data is expected to come from a CAD drawing
            ' workspace.
            pNewWSN = New WorkspaceName
            With pNewWSN
                .PathName = pWS.PathName
                .WorkspaceFactoryProgID = "esriDataSourcesFile.CADWorkspaceFactory"
            End With

            intErrTracker = 5
            Dim pFDS As IFeatureDataset
            ' The class's feature dataset supplies the dataset name under which the class is
            ' addressed. A class with no feature dataset leaves pFDS as Nothing; pFDS.Name then
            ' fails and the catch logs intErrTracker = 5.
            pFDS = pInFClass.FeatureDataset

            Dim pFDSName As IFeatureDatasetName
            pFDSName = New FeatureDatasetName
            CType(pFDSName, IDatasetName).Name = pFDS.Name
            CType(pFDSName, IDatasetName).WorkspaceName = pNewWSN

            intErrTracker = 6
            Dim pInFCName As IFeatureClassName
            pInFCName = New FeatureClassName
            CType(pInFCName, IDatasetName).Name = pDS.Name
            CType(pInFCName, IDatasetName).WorkspaceName = pNewWSN
            ' Linking the class name to the feature dataset name, both on the rebuilt CAD
            ' workspace name, lets the export resolve the class inside its drawing dataset.
            pInFCName.FeatureDatasetName = pFDSName

            intErrTracker = 7
            Dim pOutWSName As IWorkspaceName
            pOutWSName = New WorkspaceName
            ' The output is described the same way: a shapefile workspace name on strOutPath, with
            ' strOutFClassName as the new class, the same name whose old copy was deleted above.
            With pOutWSName
                .PathName = strOutPath
                .WorkspaceFactoryProgID = "esriDataSourcesFile.shapefileworkspacefactory.1"
            End With

            intErrTracker = 8
            Dim pOutFCName As IFeatureClassName
            pOutFCName = New FeatureClassName
            Dim pDSName As IDatasetName
            pDSName = pOutFCName
            With pDSName
                .Name = strOutFClassName
                .WorkspaceName = pOutWSName
            End With

            intErrTracker = 9
            With pOutFCName
                ' The output is a simple feature class with the input's shape type and a geometry
                ' field named "Shape".
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeType = pInFClass.ShapeType
                .ShapeFieldName = "Shape"
            End With
            intErrTracker = 10
            Dim pExportOp As IExportOperation
            pExportOp = New ExportOperation
            ' The caller's query filter and selection set pick the features; with Nothing for
            ' both the whole class is exported. The final 0 means there is no parent window.
            pExportOp.ExportFeatureClass(pInFCName, pQueryFilter, pSelSet, Nothing, pOutFCName, 0)

            intErrTracker = 11
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CADToShapefile"
            m_CLogMessage.LogMessageNew("Leaving")
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CADToShapefile"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CADToShapefile"
            m_CLogMessage.LogMessageNew("System exception: " & Exc.Message & ": intErrTracker = " & intErrTracker)
        End Try

    End Sub
    '***************************************************************************
    'Routine: CleanShapes
    'Description: This routine cleans up shapes, removing any zero length geometries
    '             and collapsing duplicate vertices
    '             Note: this routine does not handle z or m aware geometries
    '***************************************************************************
    Public Sub CleanShapes(ByRef pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass)
        ' Every feature of the class is visited once through an update cursor. A feature whose
        ' geometry is missing, empty, or empty after cleaning is deleted through the cursor; the
        ' rest are written back with the cleaned geometry. Any exception ends the pass at the
        ' current feature and is only logged, and changes already made through the cursor are not
        ' undone here.
        Try
            'Call simplify geometry routine

            Dim pGeometryTools As New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            Dim pFeature As IFeature
            Dim pFeatureCursor As IFeatureCursor
            Dim pGeom As IGeometry
            Dim blnEmpty As Boolean

            'Create a cursor for updating
            pFeatureCursor = pFeatureClass.Update(Nothing, False)

            'Loop through each feature and update it the shape has been changed
            pFeature = pFeatureCursor.NextFeature

            ' The cursor was opened with no filter, so every row is visited. Recycling is off, so
            ' each NextFeature returns its own feature object, which can be changed and handed
            ' back to UpdateFeature.
            Do Until pFeature Is Nothing
                'Get the shape and test it
                pGeom = pFeature.ShapeCopy

                ' ShapeCopy gives a copy of the stored shape, so the cleaning works on that copy.
                ' The row changes only when the copy is assigned to Shape and passed to
                ' UpdateFeature. Nothing and empty are tested separately because IsEmpty cannot be
                ' called on a Nothing reference.
                If pGeom Is Nothing Then
                    'delete the feature
                    pFeatureCursor.DeleteFeature()
                    m_CLogMessage.CallingFunction = "solbeZa.CGDB.CleanShapes"
                    m_CLogMessage.LogMessageNew("Geometry is nothing, deleting the feature")
                ElseIf pGeom.IsEmpty = True Then
                    pFeatureCursor.DeleteFeature()
                    m_CLogMessage.CallingFunction = "solbeZa.CGDB.CleanShapes"
                    m_CLogMessage.LogMessageNew("Geometry is empty, deleting the feature")
                Else
                    'clean up the geometry
                    pGeometryTools.SimplifyNorbelor(pGeom, False, False, blnEmpty)

                    ' The feature is deleted when cleaning leaves the geometry empty or when
                    ' blnEmpty, the last argument handed to SimplifyNorbelor, is True. Otherwise
                    ' the cleaned copy replaces the shape and the row is updated in place.
                    If pGeom.IsEmpty = True Or blnEmpty Then
                        pFeatureCursor.DeleteFeature()
                    Else
                        pFeature.Shape = pGeom
                        pFeatureCursor.UpdateFeature(pFeature)
                    End If
                End If
                'get the next feature
                pFeature = pFeatureCursor.NextFeature
            Loop
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CleanShapes"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Sub

    '***************************************************************************
    'Routine: CompactAccessGDB
    'Description: This routine compacts a database
    '***************************************************************************
    Public Sub CompactAccessGDB(ByRef strPathAndName As String)
        Try
            ' strPathAndName is the database path without its extension, and ".mdb" is appended
            ' below. The catalog lock is released before the file is opened for compaction.
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pSystem.ReleaseCatalogLock()
            Dim strMDB As String
            strMDB = strPathAndName & ".mdb"
            ' Dir returns an empty string when no such file exists, so a missing database is
            ' skipped with no log entry.
            If Dir(strMDB, FileAttribute.Normal) = "" Then Exit Sub
            Dim wsFact As IWorkspaceFactory
            Dim wks As IWorkspace
            Dim pDBC As IDatabaseCompact
            wsFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            wks = wsFact.OpenFromFile(strMDB, 0)
            ' Compaction runs only when the opened workspace exposes IDatabaseCompact and reports
            ' CanCompact; otherwise the routine ends with nothing changed. Any failure, including
            ' a file that cannot be opened, is only logged.
            If TypeOf wks Is IDatabaseCompact Then
                pDBC = wks
                If pDBC.CanCompact = True Then
                    pDBC.Compact()
                End If
            End If
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CompactAccessGDB"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Sub
    '***************************************************************************
    'Routine: CopyField
    'Description: This routine returns a copy of a field
    '***************************************************************************
    Public Function CopyField(ByRef pInputField As IField) As ESRI.ArcGIS.Geodatabase.IField
        Dim intErrTracker As Integer
        Try
            Dim pReturnField As IFieldEdit
            ' A new field object is filled in, so later changes to the returned field do not touch
            ' pInputField.
            pReturnField = New FieldClass

            ' Only name, length, precision, scale and type come from the input. Alias,
            ' nullability and geometry definition keep the FieldClass defaults.
            With pReturnField
                .Length = pInputField.Length
                .Name = pInputField.Name
                .Precision = pInputField.Precision
                .Scale = pInputField.Scale
                .Type = pInputField.Type
            End With

            ' The result is returned as IField though built through IFieldEdit. When an exception
            ' is logged nothing is assigned, and the function returns Nothing.
            CopyField = pReturnField
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CopyField"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CopyField"
            m_CLogMessage.LogMessageNew("System exception: " & Exc.Message & ": intErrTracker = " & intErrTracker)
        End Try
    End Function


    '***************************************************************************
    'Routine: CreateDBFTable
    'Description: This sub creates a table in the DBF
    '***************************************************************************
    Public Function CreateDBFTable(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strFileName As String, ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields) As ESRI.ArcGIS.Geodatabase.ITable
        Try
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace
            ' DBF tables live in a plain folder, which the shapefile workspace factory opens as a
            ' workspace, so strPath must name a folder, not a file.
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass
            pFeatWorkspace = pWorkspaceFact.OpenFromFile(strPath, 0)
            'Kill the table of the same name
            DeleteDBFTable(pApp, strPath, strFileName)

            ' Any table of the same name was removed first by DeleteDBFTable, which also drops its
            ' map layer when pApp is not Nothing. No class or extension identifiers are given, and
            ' pFields is used exactly as passed. On failure the error and the table name are
            ' logged, and the function returns Nothing.
            CreateDBFTable = pFeatWorkspace.CreateTable(strFileName, pFields, _
                         Nothing, _
                         Nothing, 1)
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateDBFTable"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFileName)
        End Try
    End Function

    '***************************************************************************
    'Routine: CreateGDBFClass
    'Description: This sub creates a feature class in the GDB
    '***************************************************************************
    Public Function CreateGDBFClass(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, _
                                    ByRef strGDBName As String, ByRef strDatasetName As String, ByRef strFClassName As String, _
                                    ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        ' intErrTracker marks each step and is logged with any error. For example, 6 means the
        ' named feature dataset could not be opened, and 17 or 18 means the create call itself
        ' failed.
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1

            ' Assigned first so that every early exit and every logged failure returns Nothing.
            CreateGDBFClass = Nothing

            Dim strGDB As String = strPath & "\" & strGDBName & ".mdb"
            ' strGDB is built from folder, name and ".mdb". A missing file is logged and returns
            ' Nothing; the database is not created here.
            If Dir(strGDB, FileAttribute.Normal) = "" Then
                intErrTracker = 2
                m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateGDBFClass"
                m_CLogMessage.LogMessageNew("Error: " & strGDB & " does not exist")
                Exit Function
            End If

            intErrTracker = 3
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pSystem.ReleaseCatalogLock()
            intErrTracker = 4

            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            pFeatWorkspace = pWorkspaceFact.OpenFromFile(strGDB, 0)
            Dim pFDset As IFeatureDataset

            intErrTracker = 5
            If strDatasetName <> "" Then
                intErrTracker = 6
                ' The dataset is opened only when a name is given. A name that does not exist
                ' makes this call fail, and the catch logs intErrTracker = 6.
                pFDset = pFeatWorkspace.OpenFeatureDataset(strDatasetName)
            End If

            intErrTracker = 7
            Dim pCloneFields As IFields
            'have to clone otherwise you will change the fields
            'of the input featureclass
            Dim pClone As IClone
            pClone = pFields
            pCloneFields = pClone.Clone
            Dim pFieldsEdit As IFieldsEdit
            pFieldsEdit = pCloneFields

            Dim intFieldCount As Integer
            ' intFieldCount holds the last valid index and shrinks as OID fields are removed.
            intFieldCount = pCloneFields.FieldCount - 1

            Dim pField As IField
            Dim intCount As Integer
            intErrTracker = 8
            For intCount = 0 To intFieldCount
                intErrTracker = 9
                ' VB evaluates the For upper bound once, so this test, not the shrinking
                ' intFieldCount, ends the loop after deletions. Example: fields OBJECTID, Shape,
                ' NAME give intFieldCount 2. At index 0 OBJECTID is deleted, intCount drops to -1
                ' and Next brings it back to 0, so Shape, now at index 0, is checked. NAME follows
                ' at index 1, and at index 2 the test sees 2 > 1 and exits.
                If intCount > intFieldCount Then Exit For
                intErrTracker = 10
                pField = pCloneFields.Field(intCount)
                If pField.Type = esriFieldType.esriFieldTypeOID Then
                    intErrTracker = 11
                    pFieldsEdit.DeleteField(pField)

                    ' Deleting shifts every later field down one place, so the index steps back to
                    ' examine the field that moved into this slot.
                    intCount = intCount - 1
                    intFieldCount = intFieldCount - 1
                End If
            Next intCount
            intErrTracker = 12
            Dim pUID As UID
            pUID = New UID
            ' The class identifier for plain features; together with esriFTSimple below, the new
            ' class holds simple features.
            pUID.Value = "esriGeoDatabase.Feature"

            ' Add the object id field
            Dim pFieldID As IField
            Dim pFieldEditID As IFieldEdit
            intErrTracker = 13
            ' Every existing OID field was removed above and this one is appended at the end, so
            ' the new class has exactly one object ID field, named OBJECTID.
            pFieldID = New FieldClass
            pFieldEditID = pFieldID
            With pFieldEditID
                .Name = "OBJECTID"
                .AliasName = "object identifier"
                .Type = esriFieldType.esriFieldTypeOID
            End With
            intErrTracker = 14
            pFieldsEdit.AddField(pFieldID)

            'check for existing featureclass
            intErrTracker = 15
            ' Any class of this name is deleted first, with its map layer when pApp is not
            ' Nothing. The search ignores case and covers the whole database, standalone classes
            ' and the classes inside every feature dataset, not just strDatasetName.
            DeleteGDBFeatureClass(pApp, strGDB, strFClassName)

            intErrTracker = 16
            'create new feature class
            If strDatasetName <> "" Then
                intErrTracker = 17
                ' The geometry field name "Shape" must match the geometry field in pFields, as
                ' built by SetupFieldsNoAttributes and SetupCopiedFields. Here the class is
                ' created inside the dataset opened above.
                CreateGDBFClass = pFDset.CreateFeatureClass(strFClassName, pCloneFields, pUID, _
                               Nothing, esriFeatureType.esriFTSimple, "Shape", "")
            Else
                intErrTracker = 18
                ' Without a dataset name the class is created at the top level of the workspace,
                ' with the same fields, identifier and shape field name.
                CreateGDBFClass = pFeatWorkspace.CreateFeatureClass(strFClassName, pCloneFields, pUID, _
                           Nothing, esriFeatureType.esriFTSimple, "Shape", "")
            End If

            Exit Function
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateGDBFClass"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFClassName & ", intErrTracker = " & intErrTracker)
        End Try
    End Function
    '***************************************************************************
    'Routine: CreateGDBFDataset
    'Description: This sub creates a feature dataset in the GDB
    '***************************************************************************
    Public Sub CreateGDBFDataset(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, _
                                 ByRef strGDBName As String, ByRef strDatasetName As String, _
                                 ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference)
        Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

        ' Errors go to LogError, which logs Err.Description and leaves. The handler is switched
        ' twice below so that a missing dataset leads to creation rather than to an error.
        On Error GoTo LogError
        Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        Dim pWorkspaceFact As IWorkspaceFactory
        pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
        Dim pWksp As IWorkspace

        Dim strGDB As String
        strGDB = strPath & "\" & strGDBName & ".mdb"
        ' strGDB is folder, name and ".mdb". Unlike CreateGDBFClass, the file's existence is not
        ' checked first, so a missing database fails here and is logged by LogError.
        pWksp = pWorkspaceFact.OpenFromFile(strGDB, 0)
        Dim pFWksp As IFeatureWorkspace
        pFWksp = pWksp

        Dim pFDS As IFeatureDataset

        ' OpenFeatureDataset serves only as an existence test. If the dataset is missing it raises
        ' an error, control jumps to LogDSNotFound, and the deletion loop is skipped so creation
        ' follows at once.
        On Error GoTo LogDSNotFound
        pFDS = pFWksp.OpenFeatureDataset(strDatasetName)

        On Error GoTo LogError
        ' Once the dataset is known to exist, errors go back to LogError, and the catalog lock is
        ' released before anything is deleted.
        pSystem.ReleaseCatalogLock()

        Dim pFWorkspaceMan As IFeatureWorkspaceManage
        pFWorkspaceMan = pFWksp
        Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName

        ' Every feature dataset name is compared with strDatasetName without regard to case. For
        ' each match, each feature class loses its map layer through CLayer.DeleteLayer and is
        ' then deleted, and the dataset itself is deleted last.
        pEnumDSName = pWksp.DatasetNames(esriDatasetType.esriDTFeatureDataset)
        Dim pDSName As IDatasetName
        pDSName = pEnumDSName.Next
        Dim pFDSName As IFeatureDatasetName
        Dim pEnumName2 As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Dim pDSName2 As IDatasetName
        While Not pDSName Is Nothing
            'check for existing feature dataset
            If UCase(pDSName.Name) = UCase(strDatasetName) Then
                pFDSName = pDSName
                'Delete the feature classes in the feature dataset
                pEnumName2 = pFDSName.FeatureClassNames
                pDSName2 = pEnumName2.Next
                While Not pDSName2 Is Nothing
                    pLayer.DeleteLayer(pApp, pDSName2.Name, "")
                    pFWorkspaceMan.DeleteByName(pDSName2)
                    pDSName2 = pEnumName2.Next
                End While
                'Finally delete the feature dataset
                pFWorkspaceMan.DeleteByName(pFDSName)
            End If
            pDSName = pEnumDSName.Next
        End While

LogDSNotFound:
        ' On Error GoTo -1 clears the error raised by the failed open and ends the active
        ' error-handling state. Without it, a later error would not be trapped by LogError,
        ' because a new error raised while an earlier one is still being handled is not caught.
        ' When reached by falling through from the loop, it only clears Err.
        On Error GoTo -1
        On Error GoTo LogError
        'create new feature dataset
        pFDS = pFWksp.CreateFeatureDataset(strDatasetName, pSpatialRef)

        ' The new dataset is created with pSpatialRef whether or not an older one was just
        ' deleted; a failure in that call goes to LogError.
        Exit Sub
LogError:
        m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateGDBFDataset"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Sub
    End Sub

    '***************************************************************************
    'Routine: CreateGDBTable
    'Description: This sub creates a table in the GDB
    '***************************************************************************
    Public Function CreateGDBTable(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, _
                                   ByRef strGDBName As String, ByRef strTableName As String, _
                                   ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields) As ESRI.ArcGIS.Geodatabase.ITable
        Try
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace
            Dim strGDB As String
            Dim pUID As UID
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit
            Dim pFieldsEdit As IFieldsEdit

            CreateGDBTable = Nothing
            strGDB = strPath & "\" & strGDBName & ".mdb"
            ' A missing database is logged and the function returns Nothing.
            If Dir(strGDB, FileAttribute.Normal) = "" Then
                m_CLogMessage.CallingFunction = "solbeZa.CreateGDBFClass"
                m_CLogMessage.LogMessageNew("Error: " & strGDB & " does not exist")
                Exit Function
            End If
            pSystem.ReleaseCatalogLock()
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            pFeatWorkspace = pWorkspaceFact.OpenFromFile(strGDB, 0)
            pUID = New UID
            ' esriGeoDatabase.Object makes the table a plain object class whose rows are not
            ' features.
            pUID.Value = "esriGeoDatabase.Object"
            pField = New FieldClass
            pFieldEdit = pField
            With pFieldEdit
                .Name = "OBJECTID"
                .AliasName = "object identifier"
                .Type = esriFieldType.esriFieldTypeOID
            End With
            ' pFieldsEdit refers to the caller's own fields object, not a clone as in
            ' CreateGDBFClass. The OBJECTID field is therefore appended to the collection the
            ' caller passed in and stays there after the call.
            pFieldsEdit = pFields
            pFieldsEdit.AddField(pField)
            ' An existing table of the same name is deleted first, compared without regard to
            ' case. Only top-level tables are searched.
            DeleteGDBTable(pApp, strGDB, strTableName)

            'create new table
            CreateGDBTable = pFeatWorkspace.CreateTable(strTableName, pFields, pUID, Nothing, "")

            Exit Function
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateGDBTable"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strTableName)
        End Try
    End Function


    '***************************************************************************
    'Routine: CreateGeodatabase
    'Description: This sub creates a geodatabase
    '***************************************************************************
    Public Sub CreateGeodatabase(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strGDBName As String)
        ' An existing database is reused rather than replaced. If strPath\strGDBName.mdb exists,
        ' it is opened and emptied of its feature classes and feature datasets, while tables are
        ' left in place. intErrTracker marks the step reached for the log.
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1
            Dim pLayer As CLayer

            Dim pWorkspaceFact As IWorkspaceFactory
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass
            Dim pDS As ESRI.ArcGIS.Geodatabase.IDatasetName
            Dim strGDBFull As String = strPath & "\" & strGDBName & ".mdb"

            Dim pFWorksMan As IFeatureWorkspaceManage
            Dim pWSN As ESRI.ArcGIS.Geodatabase.IWorkspaceName
            intErrTracker = 2

            ' The Access factory creates strGDBName.mdb in strPath only when Dir finds no such
            ' file. In both cases the file is then opened by its full path below.
            If Dir(strGDBFull, FileAttribute.Normal) = "" Then
                pWSN = pWorkspaceFact.Create(strPath, strGDBName, Nothing, 0)
            End If

            intErrTracker = 3
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pSystem.ReleaseCatalogLock()
            intErrTracker = 4

            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strGDBFull, 0)
            pFWorksMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            ' First pass: every standalone feature class is deleted, each after its map layer is
            ' removed when pApp is given.
            pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            pDS = pEnumDataset.Next
            intErrTracker = 5
            pLayer = New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            intErrTracker = 6
            Do Until pDS Is Nothing 'Loop through all of the feature classes
                If Not pApp Is Nothing Then
                    intErrTracker = 7
                    pLayer.DeleteLayer(pApp, pDS.Name, "")
                End If
                intErrTracker = 8
                pFWorksMan.DeleteByName(pDS)
                'Go on to next feature class
                pDS = pEnumDataset.Next
            Loop
            intErrTracker = 9
            ' Second pass: each feature dataset has its classes removed the same way, then the
            ' dataset itself. When no step fails, the database ends with no feature classes at any
            ' level.
            pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)

            Dim pDSName As ESRI.ArcGIS.Geodatabase.IFeatureDatasetName
            pDSName = pEnumDataset.Next

            Dim pEnumName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName

            Do Until pDSName Is Nothing
                intErrTracker = 10
                pEnumName = pDSName.FeatureClassNames
                intErrTracker = 11
                pDS = pEnumName.Next
                Do Until pDS Is Nothing
                    If Not pApp Is Nothing Then
                        intErrTracker = 12
                        pLayer.DeleteLayer(pApp, pDS.Name, "")
                    End If
                    intErrTracker = 13
                    pFWorksMan.DeleteByName(pDS)
                    pDS = pEnumName.Next
                Loop
                intErrTracker = 14
                pFWorksMan.DeleteByName(pDSName)
                intErrTracker = 15
                pDSName = pEnumDataset.Next
            Loop
            intErrTracker = 16
            Exit Sub

        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateGeodatabase"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & ": intErrTracker = " & intErrTracker)
            Exit Sub
        End Try

    End Sub

    '***************************************************************************
    'Routine: CreateShapefile
    'Description: This routine exports a shapefile to a location
    '***************************************************************************
    Public Function CreateShapefile(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, _
                                    ByRef strFileName As String, ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateShapefile"
            m_CLogMessage.LogMessageNew("Entering for " & strPath & "\" & strFileName & ".shp")

            ' A missing folder is logged and Nothing is returned; the folder is not created.
            If Not System.IO.Directory.Exists(strPath) Then
                'Directory does not exist
                m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateShapefile"
                m_CLogMessage.LogMessageNew("Error: Folder named " & strPath & " does not exist")
                Exit Function
            End If

            ' Any shapefile of this name is deleted first, together with its map layer.
            DeleteShapefile(pApp, strPath, strFileName)
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass
            pFeatWorkspace = pWorkspaceFact.OpenFromFile(strPath, 0)
            Dim pFeatClass As IFeatureClass
            ' pFields must hold a geometry field named "Shape", as SetupFieldsNoAttributes builds;
            ' no class identifiers are passed. On failure the error and the file name are logged,
            ' and Nothing is returned.
            pFeatClass = pFeatWorkspace.CreateFeatureClass(strFileName, pFields, Nothing, Nothing, _
                         esriFeatureType.esriFTSimple, "Shape", "")
            CreateShapefile = pFeatClass
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.CreateShapefile"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFileName)
            Exit Function
        End Try

    End Function

    '***************************************************************************
    'Routine: DefaultIndexGrid
    'Description: This routine creates an index grid default based on the features
    '***************************************************************************
    Private Function DefaultIndexGrid(ByRef pInFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Double
        ' Suggests a spatial index grid size from the extents of a sample of features.
        ' sortcollection holds the sampled values to query; a VB Collection counts from 1, and the
        ' batch loop below relies on that.
        Dim sortcollection As Collection
        sortcollection = New Collection

        Try
            Dim dblMaxGridSize As Double
            Dim dblMinExtentSide As Double
            Dim dblRatioSum As Double
            dblMaxGridSize = 0
            dblMinExtentSide = 1000000000000.0#
            dblRatioSum = 1.0#
            Dim lngBatchSize As Integer
            Dim pCFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

            Dim lngFCount As Integer

            ' One less than the feature count, so a class with 0 or 1 feature meets the test below
            ' and gets 1000. The sampled values run from 1 up to this number.
            lngFCount = pInFClass.FeatureCount(Nothing) - 1
            Dim lngCount As Integer
            Dim lngNumFeatures As Integer
            Dim pFeat As IFeature
            Dim pCFSet As IFeatureCursor
            Dim pEnv As IEnvelope
            If lngFCount <= 0 Then
                'This shouldn't happen but just in case, set distance high
                DefaultIndexGrid = 1000
                Exit Function
            End If

            ' Point and multipoint classes are sized from the class extent instead, by
            ' DefaultIndexGridPoint.
            If pInFClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint _
                Or pInFClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                DefaultIndexGrid = DefaultIndexGridPoint(pInFClass)
                Exit Function
            End If

            ' lngNumFeatures is lngFCount capped at 1000. It sets the sampling step.
            lngNumFeatures = lngFCount
            'set max at 1000
            If lngNumFeatures > 1000 Then lngNumFeatures = 1000

            Dim pFields As IFields
            Dim pField As IField
            Dim strFieldName As String
            Dim strWhere As String
            pFields = pInFClass.Fields
            ' The first field's name is used in the IN clause, so the sampled numbers are matched
            ' against values in that field. Features whose value there is not among them are not
            ' sampled.
            pField = pFields.Field(0)
            strFieldName = pField.Name

            Dim lngFeat As Integer
            ' Samples numbers from 1 to lngFCount at an even step. Example: 5000 features give
            ' lngFCount 4999 and a step of CInt(4999 / 1000) = 5, so the values are 1, 6, 11 ...
            ' 4996, which is 1000 values. The rounded step can give more or fewer than 1000: 1500
            ' features give a step of 1 and 1499 values. With 1000 features or fewer the step is 1
            ' and every value is taken.
            For lngCount = 1 To lngFCount Step CInt(lngFCount / lngNumFeatures)
                ' vbNullString gives no key, so values are stored and read only by position.
                sortcollection.Add(lngCount, vbNullString)
            Next lngCount

            'loop through this selected number of features

            For lngCount = 0 To sortcollection.Count - 1 Step 250
                'query at most 250 features at a time
                lngBatchSize = Math.Min(sortcollection.Count - lngCount, 250)
                ' Batch example: 600 samples give batches starting at 0, 250 and 500 with sizes
                ' 250, 250 and 100. Because lngFeat starts at 1, these read items 1 to 250, 251 to
                ' 500 and 501 to 600.
                strWhere = strFieldName & " IN("
                For lngFeat = 1 To lngBatchSize
                    strWhere = strWhere & CStr(sortcollection.Item(lngCount + lngFeat)) & ","
                Next lngFeat
                ' Mid drops the trailing comma and the list is closed, giving a clause such as
                ' <first field> IN(1,6,11).
                strWhere = Mid(strWhere, 1, Len(strWhere) - 1) & ")"
                pCFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                pCFilter.WhereClause = strWhere
                ' Recycling is on because each feature is read once and only its extent is used.
                pCFSet = pInFClass.Search(pCFilter, True)
                pFeat = pCFSet.NextFeature
                Do While Not pFeat Is Nothing
                    pEnv = pFeat.Extent
                    dblMaxGridSize = System.Math.Max(dblMaxGridSize, System.Math.Max(pEnv.Width, pEnv.Height))
                    ' dblMinExtentSide keeps the shortest side of any sampled extent. It starts
                    ' at 1e12, so the first extent always replaces it.
                    dblMinExtentSide = System.Math.Min(dblMinExtentSide, System.Math.Min(pEnv.Width, pEnv.Height))
                    ' Once any sampled extent has a zero side, dblMinExtentSide stays 0 and every
                    ' later feature adds 0.0001 instead of its own ratio. While it is not 0, every
                    ' extent seen so far, the current one included, has both sides above 0, so the
                    ' division below is never by zero.
                    If dblMinExtentSide <> 0 Then
                        ' Each ratio of shortest to longest side lies between 0 and 1: a square
                        ' extent adds 1, and a 10 by 40 extent adds 0.25.
                        dblRatioSum = dblRatioSum + System.Math.Min(pEnv.Width, pEnv.Height) / System.Math.Max(pEnv.Width, pEnv.Height)
                    Else
                        dblRatioSum = dblRatioSum + 0.0001
                    End If
                    pFeat = pCFSet.NextFeature
                Loop
            Next lngCount

            ' dblRatioSum starts at 1, and dividing it by the number of samples gives roughly
            ' the average ratio. Above 0.5 (mostly squarish extents) the result is halfway between
            ' the shortest and longest side: 10 and 90 give 50. Otherwise the result is half the
            ' longest side, which is 45 for the same extents.
            If dblRatioSum / (sortcollection.Count) > 0.5 Then ' feats near one edge
                DefaultIndexGrid = dblMinExtentSide + (dblMaxGridSize - dblMinExtentSide) / 2
            Else
                DefaultIndexGrid = dblMaxGridSize / 2
            End If
            Exit Function
        Catch Exc As Exception
            ' On error the function returns 0, the Double default, and callers use that value
            ' directly as the grid size.
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DefaultIndexGrid"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Function

    '***************************************************************************
    'Routine: DefaultIndexGridPoint
    'Description: This routine creates an index grid default depending on the features
    '***************************************************************************
    Private Function DefaultIndexGridPoint(ByRef InFC As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Double
        Try
            Dim dblArea As Double

            Dim pDS As IGeoDataset
            Dim pEnv As IEnvelope
            Dim intFCount As Integer
            pDS = InFC
            ' The extent of the class as a whole is used, not the extents of individual features.
            pEnv = pDS.Extent
            intFCount = InFC.FeatureCount(Nothing)
            ' An empty class or an empty extent gets the same fallback of 1000 as
            ' DefaultIndexGrid.
            If intFCount = 0 Or pEnv.IsEmpty = True Then
                DefaultIndexGridPoint = 1000
            Else
                dblArea = pEnv.Height * pEnv.Width
                ' The result is the side of a square whose area is the extent's area divided by
                ' the feature count, about one feature per cell. Example: a 1000 by 500 extent
                ' with 50 features gives sqrt(500000 / 50) = 100. An extent with zero width or
                ' height that is not empty gives 0.
                DefaultIndexGridPoint = Math.Sqrt(dblArea / intFCount)
            End If
            pDS = Nothing
            pEnv = Nothing
            Exit Function
        Catch Exc As Exception
            ' On error the function returns 0.
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DefaultIndexGridPoint"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Function

    '***************************************************************************
    'Routine: DeleteDBFTable
    'Description: This sub deletes a table from the DBF
    '***************************************************************************
    Public Sub DeleteDBFTable(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strFileName As String)
        Try
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass

            Dim pWks As IWorkspace
            ' strPath is the folder holding the DBF files, opened with the shapefile factory.
            pWks = pWorkspaceFact.OpenFromFile(strPath, 0)
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            'Mdb has a different call
            pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTTable)
            Dim pDS As ESRI.ArcGIS.Geodatabase.IDatasetName
            pDS = pEnumDataset.Next
            Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Do Until pDS Is Nothing
                ' Names are compared without regard to case, and every match is deleted. The map
                ' layer is removed only when pApp is not Nothing, and DeleteLayer is given
                ' strFileName as the caller spelled it.
                If UCase(pDS.Name) = UCase(strFileName) Then
                    If Not pApp Is Nothing Then
                        pLayer.DeleteLayer(pApp, strFileName, "")
                    End If
                    pFWorkspaceMan.DeleteByName(pDS)
                End If
                pDS = pEnumDataset.Next
            Loop
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteDBFTable"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFileName)
        End Try
    End Sub
    '***************************************************************************
    'Routine: DeleteFDatasetByWildcard
    'Description: This sub deletes feature dataset based on the wildcard
    '***************************************************************************
    Public Sub DeleteFDatasetByWildcard(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strGDBPath As String, ByRef strWildCard As String, ByRef intNumOfCharacters As Integer)
        'Note for this version of DeleteFDatasetByWildcard, if the letters following strWildCard are less than intNumOfCharacters, they will be explicitly deleted.
        Try
            Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' strGDBPath is the full path of the .mdb file, extension included. If no such file
            ' exists, the routine does nothing and logs nothing.
            If Dir(strGDBPath, FileAttribute.Normal) = "" Then Exit Sub
            pSystem.ReleaseCatalogLock()
            Dim pWorkspaceFact As IWorkspaceFactory

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strGDBPath, 0)
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            Dim pFDSName As IDatasetName
            pFDSName = pEnumDSName.Next
            Dim pFDSChildName As IDatasetName
            Dim pEnumFDSChildName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            While Not pFDSName Is Nothing
                ' A dataset matches when its first intNumOfCharacters characters equal strWildCard
                ' without regard to case. With "TMP" and 3, "tmp_roads" and "TMP" match but "TM"
                ' does not. With "TMP" and 4, Left keeps up to four characters, so only a name
                ' that is exactly "TMP" can match.
                If UCase(Left(pFDSName.Name, intNumOfCharacters)) = UCase(strWildCard) Then
                    'Delete the children first
                    pEnumFDSChildName = pFDSName.SubsetNames
                    ' Only the children's map layers are removed here, one per child name, with
                    ' pApp passed as given. The dataset is then deleted by name in one call,
                    ' without deleting its classes one at a time as CreateGDBFDataset does.
                    pFDSChildName = pEnumFDSChildName.Next
                    Do Until pFDSChildName Is Nothing
                        pLayer.DeleteLayer(pApp, pFDSChildName.Name, "")
                        pFDSChildName = pEnumFDSChildName.Next
                    Loop
                    pFWorkspaceMan.DeleteByName(pFDSName)
                End If
                pFDSName = pEnumDSName.Next
            End While
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteFDatasetByWildcard"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strWildCard)
        End Try
    End Sub


    '***************************************************************************
    'Routine: DeleteGDBFClassByWildcard
    'Description: This sub deletes a feature class from the GDB
    '***************************************************************************
    Public Sub DeleteGDBFClassByWildcard(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strGDBPath As String, ByRef strWildCard As String, ByRef intNumOfCharacters As Integer)
        'Note for this version of DeleteGDBFClassByWildcard, if the letters following strWildCard are less than intNumOfCharacters, they will be explicitly deleted.
        Try
            Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' strGDBPath includes the .mdb extension; a missing file ends the routine silently.
            If Dir(strGDBPath, FileAttribute.Normal) = "" Then Exit Sub
            pSystem.ReleaseCatalogLock()
            Dim pWorkspaceFact As IWorkspaceFactory

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strGDBPath, 0)
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            Dim pDSName As IDatasetName
            pDSName = pEnumDSName.Next
            While Not pDSName Is Nothing
                ' The same prefix rule as DeleteFDatasetByWildcard, applied first to standalone
                ' feature classes. Each match loses its map layer and is then deleted.
                If UCase(Left(pDSName.Name, intNumOfCharacters)) = UCase(strWildCard) Then
                    pLayer.DeleteLayer(pApp, pDSName.Name, "")
                    pFWorkspaceMan.DeleteByName(pDSName)
                End If
                pDSName = pEnumDSName.Next
            End While
            'Look for feature classes inside the feature datasets
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            Dim pDSName2 As IDatasetName
            Dim pEnumSubsets As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pDSName = pEnumDSName.Next
            While Not pDSName Is Nothing
                ' Second pass, over the classes inside every feature dataset, with the same prefix
                ' test. The datasets themselves remain even when they end up empty.
                pEnumSubsets = pDSName.SubsetNames
                pDSName2 = pEnumSubsets.Next
                While Not pDSName2 Is Nothing
                    If UCase(Left(pDSName2.Name, intNumOfCharacters)) = UCase(strWildCard) Then
                        pLayer.DeleteLayer(pApp, pDSName2.Name, "")
                        pFWorkspaceMan.DeleteByName(pDSName2)
                    End If
                    pDSName2 = pEnumSubsets.Next
                End While
                pDSName = pEnumDSName.Next
            End While
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGDBFClassByWildcard"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strWildCard)
        End Try
    End Sub

    '***************************************************************************
    'Routine: DeleteGDBFeatureClass
    'Description: This sub deletes a feature class from the GDB
    '***************************************************************************
    Public Sub DeleteGDBFeatureClass(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strGDBPath As String, _
                                     ByRef strFileName As String, Optional ByRef strDatasetName As String = "")
        'pApp can be nothing
        Dim pWorkspaceFact As IWorkspaceFactory
        ' The workspace and name variables are declared outside the Try so that the Finally block
        ' can clear them on every way out.
        Dim pWks As IWorkspace
        Dim pFWorkspaceMan As IFeatureWorkspaceManage
        Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Dim pDSName As IDatasetName
        Dim pFDSChildName As IDatasetName
        Dim pEnumSubsets As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Try
            Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' strGDBPath is the full .mdb path. Exit Sub here still runs the Finally block, as
            ' does every other exit from the Try.
            If Dir(strGDBPath, FileAttribute.Normal) = "" Then Exit Sub
            pSystem.ReleaseCatalogLock()

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            pWks = pWorkspaceFact.OpenFromFile(strGDBPath, 0)
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)

            'check for existing featureclass
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            ' Every standalone class whose name matches without regard to case is deleted, after
            ' its map layer is removed when pApp is given.
            pDSName = pEnumDSName.Next
            Do Until pDSName Is Nothing
                If UCase(pDSName.Name) = UCase(strFileName) Then
                    If Not pApp Is Nothing Then
                        pLayer.DeleteLayer(pApp, strFileName, "")
                    End If
                    pFWorkspaceMan.DeleteByName(pDSName)
                End If
                pDSName = pEnumDSName.Next
            Loop
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            pDSName = pEnumDSName.Next
            Do Until pDSName Is Nothing
                ' Classes inside each feature dataset are searched next, with the same
                ' case-insensitive match and the same layer handling.
                pEnumSubsets = pDSName.SubsetNames
                pFDSChildName = pEnumSubsets.Next
                Do Until pFDSChildName Is Nothing
                    If UCase(pFDSChildName.Name) = UCase(strFileName) Then
                        If Not pApp Is Nothing Then
                            pLayer.DeleteLayer(pApp, strFileName, "")
                        End If
                        pFWorkspaceMan.DeleteByName(pFDSChildName)
                        ' ExitSub sits at the end of the Try, so the search stops after the first
                        ' match inside a feature dataset. Standalone matches found earlier have
                        ' all been deleted by then.
                        GoTo ExitSub
                    End If
                    pFDSChildName = pEnumSubsets.Next
                Loop
                pDSName = pEnumDSName.Next
            Loop
            Exit Sub
ExitSub:
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGDBFeatureClass"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFileName)
        Finally
            'Clean up the code
            pWorkspaceFact = Nothing
            pWks = Nothing
            pFWorkspaceMan = Nothing
            pEnumDSName = Nothing
            pDSName = Nothing
            pEnumSubsets = Nothing
            pFDSChildName = Nothing
            ' After the references are dropped, DoEvents lets pending Windows messages be
            ' processed before control returns to the caller.
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Sub


    '***************************************************************************
    'Routine: DeleteGDBFeatureDataset
    'Description: This sub deletes a feature dataset from the GDB
    '***************************************************************************
    Public Sub DeleteGDBFeatureDataset(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strGDBPath As String, ByRef strDatasetName As String)
        Try
            Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' strGDBPath is the full .mdb path; a missing file ends the routine silently.
            If Dir(strGDBPath, FileAttribute.Normal) = "" Then Exit Sub
            pSystem.ReleaseCatalogLock()
            Dim pWorkspaceFact As IWorkspaceFactory

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strGDBPath, 0)
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            Dim pDSName As IDatasetName
            pDSName = pEnumDSName.Next
            Dim pFDSChildName As IDatasetName
            Dim pEnumFDSChildName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            While Not pDSName Is Nothing
                ' Each dataset matching without regard to case has its children's map layers
                ' removed when pApp is given, and is then deleted by name in a single call.
                If UCase(pDSName.Name) = UCase(strDatasetName) Then
                    pEnumFDSChildName = pDSName.SubsetNames
                    pFDSChildName = pEnumFDSChildName.Next
                    While Not pFDSChildName Is Nothing
                        If Not pApp Is Nothing Then
                            pLayer.DeleteLayer(pApp, pFDSChildName.Name, "")
                        End If
                        pFDSChildName = pEnumFDSChildName.Next
                    End While
                    pFWorkspaceMan.DeleteByName(pDSName)
                End If
                pDSName = pEnumDSName.Next
            End While
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGDBFeatureDataset"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strDatasetName)
        End Try
    End Sub

    '***************************************************************************
    'Routine: DeleteGDBTable
    'Description: This sub deletes a table from the GDB
    '***************************************************************************
    Public Sub DeleteGDBTable(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strGDBPath As String, ByRef strTableName As String)
        Try
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            If Dir(strGDBPath, FileAttribute.Normal) = "" Then Exit Sub
            pSystem.ReleaseCatalogLock()
            Dim pWorkspaceFact As IWorkspaceFactory

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strGDBPath, 0)
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            ' Only top-level tables are listed, and every table whose name matches without regard
            ' to case is deleted.
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTTable)
            Dim pDSName As IDatasetName
            pDSName = pEnumDSName.Next
            While Not pDSName Is Nothing
                If UCase(pDSName.Name) = UCase(strTableName) Then
                    pFWorkspaceMan.DeleteByName(pDSName)
                End If
                pDSName = pEnumDSName.Next
            End While
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGDBTable"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strTableName)
        End Try
    End Sub

    '***************************************************************************
    'Routine: DeleteGeodatabase
    'Description: This sub deletes a gdb database
    '***************************************************************************
    Public Sub DeleteGeodatabase(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strGDBName As String)
        'MUST GO THROUGH EVERY FEATURE CLASS IN EVERY FEATURE DATASET AND DELETE THEM
        'DELETE THE FEATURE DATASETS
        'HAVE TO DELETE FEATURE CLASSES NOT IN FEATURE DATASETS
        On Error GoTo LogDSNotFound
        ' Until the existence check below, errors go to LogDSNotFound, which logs a fixed message.
        ' After it, they go to LogError, which logs Err.Description.
        Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        Dim pWorkspaceFact As IWorkspaceFactory
        pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
        Dim pWks As IWorkspace

        Dim strGDB As String
        strGDB = strPath & "\" & strGDBName & ".mdb"
        ' The database path is folder, name and ".mdb". A missing file ends the routine with
        ' nothing logged.
        If Dir(strGDB, FileAttribute.Normal) = "" Then Exit Sub
        On Error GoTo LogError

        pSystem.ReleaseCatalogLock()

        pWks = pWorkspaceFact.OpenFromFile(strGDB, 0)
        Dim pFWorksMan As IFeatureWorkspaceManage
        pFWorksMan = CType(pWks, IFeatureWorkspaceManage)
        Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        ' Contents go in this order: standalone classes first, then each feature dataset's classes
        ' followed by the dataset itself. Each class is deleted after its map layer when pApp is
        ' given.
        pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
        Dim pDS As ESRI.ArcGIS.Geodatabase.IDatasetName
        pDS = pEnumDataset.Next
        Do Until pDS Is Nothing 'Loop through all of the feature classes
            If Not pApp Is Nothing Then pLayer.DeleteLayer(pApp, pDS.Name, "")
            pFWorksMan.DeleteByName(pDS)
            'Go on to next feature class
            pDS = pEnumDataset.Next
        Loop
        pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
        Dim pDSName As ESRI.ArcGIS.Geodatabase.IFeatureDatasetName
        pDSName = pEnumDataset.Next
        Dim pEnumName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Do Until pDSName Is Nothing
            pEnumName = pDSName.FeatureClassNames
            pDS = pEnumName.Next
            Do Until pDS Is Nothing
                If Not pApp Is Nothing Then
                    pLayer.DeleteLayer(pApp, pDS.Name, "")
                End If
                pFWorksMan.DeleteByName(pDS)
                pDS = pEnumName.Next
            Loop
            pFWorksMan.DeleteByName(pDSName)
            pDSName = pEnumDataset.Next
        Loop
        ' The workspace is released, and with it the .mdb file, before the file is deleted from
        ' disk.
        If Marshal.IsComObject(pWks) Then Marshal.ReleaseComObject(pWks)
        pWks = Nothing
        ' With the workspace released, the .mdb file itself is deleted. A failure here is logged
        ' through LogError and the routine leaves.
        System.IO.File.Delete(strGDB)
        Exit Sub
LogError:
        m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGeodatabase"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Sub
LogDSNotFound:
        m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGeodatabase"
        m_CLogMessage.LogMessageNew("Error: Could not create DB")
        Exit Sub
    End Sub

    '***************************************************************************
    'Routine: DeleteShapefile
    'Description: This sub deletes a feature class from the shapefile
    '***************************************************************************
    Public Sub DeleteShapefile(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strFileName As String)
        Try
            ' CallingFunction is set at the start so that the CLayer created for a match logs
            ' under this routine's name.
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteShapefile"
            'assumes the workspace points to a shapefile folder
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass

            Dim pWks As IWorkspace
            ' strPath is the shapefile folder, opened with the shapefile factory.
            pWks = pWorkspaceFact.OpenFromFile(strPath, 0)
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            'Mdb has a different call
            pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            Dim pDS As ESRI.ArcGIS.Geodatabase.IDatasetName
            pDS = pEnumDataset.Next
            Dim pLayer As CLayer
            Do Until pDS Is Nothing
                ' Every shapefile whose name matches without regard to case is deleted. Here
                ' CLayer.DeleteLayer is called for each match with no test on pApp, unlike in
                ' DeleteDBFTable.
                If UCase(pDS.Name) = UCase(strFileName) Then
                    pLayer = New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
                    pLayer.DeleteLayer(pApp, strFileName, "")
                    pFWorkspaceMan.DeleteByName(pDS)
                End If
                pDS = pEnumDataset.Next
            Loop
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteShapefile"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFileName)
        End Try
    End Sub


    '***************************************************************************
    'Routine: DeleteShapefileByWildcard
    'Description: This sub deletes a shapefile based on wildcard
    '***************************************************************************
    Public Sub DeleteShapefileByWildcard(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strWildCard As String, ByRef intNumOfCharacters As Integer)
        'Note for this version of DeleteShapefileByWildcard, if the letters following strWildCard are less than intNumOfCharacters, they will be explicitly deleted.
        Try
            Dim pLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' There is no folder check here; a folder that cannot be opened is logged together
            ' with the wildcard.
            pSystem.ReleaseCatalogLock()
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass

            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strPath, 0)
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            'Mdb has a different call
            pEnumDataset = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            Dim pDS As ESRI.ArcGIS.Geodatabase.IDatasetName
            pDS = pEnumDataset.Next
            Do Until pDS Is Nothing
                ' The same prefix test as the other wildcard routines: the first
                ' intNumOfCharacters characters of each shapefile name are compared with
                ' strWildCard without regard to case.
                If UCase(Left(pDS.Name, intNumOfCharacters)) = UCase(strWildCard) Then
                    pLayer.DeleteLayer(pApp, pDS.Name, "")
                    pFWorkspaceMan.DeleteByName(pDS)
                End If
                pDS = pEnumDataset.Next
            Loop
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteShapefileByWildcard"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strWildCard)
        End Try
    End Sub

    '***************************************************************************
    'Routine: Explode
    'Description: This routine explodes a featureclass into a new shapefile
    '***************************************************************************
    Public Sub Explode(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef strNewFClassName As String)
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.Explode"
            m_CLogMessage.LogMessageNew("Entering")
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            ' Only the point type is turned away. Multipoint classes continue, and each of their
            ' points becomes its own one-point multipoint feature through InsertFeature.
            If pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                m_CLogMessage.CallingFunction = "solbeZa.CGDB.Explode"
                m_CLogMessage.LogMessageNew("Error: Point layers do not have multi-parts.  Exiting.")
                Exit Sub
            End If
            Dim pFields As IFields
            ' The output shapefile is created from the input's own fields. InsertFeature copies
            ' attributes by position, and it relies on this matching order.
            pFields = pFeatureClass.Fields

            Dim pDS As IDataset
            Dim pWS As IWorkspace
            Dim pNewWS As IFeatureWorkspace
            Dim strFDS As String
            Dim pOutFClass As IFeatureClass
            pDS = pFeatureClass
            pWS = pDS.Workspace
            pNewWS = CType(pWS, IFeatureWorkspace)

            If pFeatureClass.FeatureDataset Is Nothing Then
                strFDS = ""
            Else
                strFDS = pFeatureClass.FeatureDataset.Name
            End If

            Dim strPath As String
            Dim strGDBFolder As String
            ' For file-system workspaces the output shapefile goes in the same folder as the
            ' input. For other workspaces the folder is the strGDBFolder value that ParseFullName
            ' returns for the workspace path.
            If pWS.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                'for shapefile or ia or rasters
                strPath = pWS.PathName
            Else
                'for personal geodatabase or arcsde
                'get filename from the fullpathname
                pSystem.ParseFullName(pWS.PathName, strGDBFolder, strPath)
                strPath = strGDBFolder
            End If

            ' CreateShapefile deletes any shapefile of that name first. It returns Nothing when
            ' the folder is missing, in which case the Insert call below fails and the error is
            ' logged.
            pOutFClass = CreateShapefile(pApp, strPath, strNewFClassName, pFields)
            Dim pInsertFC As IFeatureCursor
            Dim pInsertFB As IFeatureBuffer
            Dim pSearchCursor As IFeatureCursor
            Dim pFeature As IFeature
            'get insert cursor
            pInsertFC = pOutFClass.Insert(True)
            ' One buffer serves every output row. InsertFeature overwrites its attribute values
            ' and shape on each call before inserting.
            pInsertFB = pOutFClass.CreateFeatureBuffer

            ' The search cursor recycles its feature object, so each feature, attributes and
            ' shape, is fully handled before NextFeature is called again.
            pSearchCursor = pFeatureClass.Search(Nothing, True)
            pFeature = pSearchCursor.NextFeature

            Dim pGeomColl As IGeometryCollection
            Dim i As Integer
            While Not pFeature Is Nothing
                'cast the geometry of the feature to the geometry coll interface
                pGeomColl = pFeature.ShapeCopy
                ' A single-part geometry is copied unchanged, passing the stored shape rather than
                ' the copy.
                If pGeomColl.GeometryCount = 1 Then
                    InsertFeature(pInsertFC, pInsertFB, pFeature, pFeature.Shape)
                Else
                    ' A multi-part polygon is split by connected components rather than by ring.
                    ' Each output polygon is one exterior ring with the interior rings it
                    ' contains, so holes are not written as separate features. Example: two outer
                    ' rings and one hole give GeometryCount 3 but two output features.
                    If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                        Dim pClonePolygon As IPolygon2
                        'cast to esriGeometry polygon from feature shape
                        pClonePolygon = pFeature.ShapeCopy
                        ' VB arrays are declared by upper bound, so this array has
                        ' ExteriorRingCount + 1 slots. GetConnectedComponents fills the first
                        ' ExteriorRingCount of them, and the loop reads only those.
                        Dim pPolyColl(pClonePolygon.ExteriorRingCount) As IPolygon
                        pClonePolygon.GetConnectedComponents(pClonePolygon.ExteriorRingCount, pPolyColl)

                        For i = 0 To pClonePolygon.ExteriorRingCount - 1
                            InsertFeature(pInsertFC, pInsertFB, pFeature, pPolyColl(i))
                        Next i
                    Else
                        'insert each part as its own feature
                        For i = 0 To pGeomColl.GeometryCount - 1
                            ' Polylines yield paths and multipoints yield points. InsertFeature
                            ' wraps each back into a one-part polyline or a one-point multipoint,
                            ' so the shapefile receives its own geometry type.
                            InsertFeature(pInsertFC, pInsertFB, pFeature, pGeomColl.Geometry(i))
                        Next i
                    End If
                End If
                pFeature = pSearchCursor.NextFeature
            End While
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.Explode"
            m_CLogMessage.LogMessageNew("Leaving")
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.Explode"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
            Exit Sub
        End Try
    End Sub

    '***************************************************************************
    'Routine: FieldErrorText
    'Description: This routine returns an error string for fielderrors
    '***************************************************************************
    Public Function FieldErrorText(ByRef pEnumFieldError As IEnumFieldError) As String
        Dim pFieldError As IFieldError
        Try
            ' Reset makes the result independent of where the caller left the enumerator. Only the
            ' first error is described, even when several fields failed.
            pEnumFieldError.Reset()
            pFieldError = pEnumFieldError.Next
            ' With no field errors, an empty string is returned.
            If pFieldError Is Nothing Then
                FieldErrorText = ""
                Exit Function
            End If
            Select Case pFieldError.FieldError
                Case esriFieldNameErrorType.esriNoFieldError
                    FieldErrorText = "No field error."
                Case esriFieldNameErrorType.esriSQLReservedWord
                    FieldErrorText = "Field name is a SQL Reserved word."
                Case esriFieldNameErrorType.esriDuplicatedWord
                    FieldErrorText = "Field name is a duplicate of another field name."
                Case esriFieldNameErrorType.esriInvalidCharacter
                    FieldErrorText = "Field name containes invalid character."
                Case esriFieldNameErrorType.esriInvalidFieldNameLength
                    FieldErrorText = "Field name is too long."
                Case Else
                    FieldErrorText = "Unknown field error."
            End Select
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.FieldErrorText"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
            Exit Function
        End Try
    End Function
    '***************************************************************************
    'Routine: GDBFClassToGDBFClass
    'Description: This sub exports a layer into another geodatabase
    '***************************************************************************
    Public Sub GDBFClassToGDBFClass(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strInGDBPath As String, ByRef strInFeatDSName As String, ByRef strInFClassName As String, _
                                    ByRef strOutGDBPath As String, ByRef strOutFeatDSName As String, ByRef strOutFClassName As String)
        Try
            Dim pWSName As IWorkspaceName
            pWSName = New WorkspaceName
            pWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
            Dim strInGDB As String
            ' Both geodatabase paths are given without extension, and ".mdb" is appended. The
            ' input and output are described by name objects for the converter.
            strInGDB = strInGDBPath & ".mdb"
            pWSName.PathName = strInGDB

            Dim pInFeatDSName As IFeatureDatasetName
            pInFeatDSName = New FeatureDatasetName
            ' An empty dataset name leaves the name object as Nothing, meaning the class is not in
            ' a feature dataset.
            If strInFeatDSName = "" Then
                pInFeatDSName = Nothing
            Else
                With CType(pInFeatDSName, IDatasetName)
                    .WorkspaceName = pWSName
                    .Name = strInFeatDSName
                End With
            End If

            Dim pInFClassName As IFeatureClassName
            pInFClassName = New FeatureClassName
            With CType(pInFClassName, IDatasetName)
                .WorkspaceName = pWSName
                .Name = strInFClassName
            End With
            Dim pWSName2 As IWorkspaceName
            pWSName2 = New WorkspaceName
            pWSName2.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
            Dim strOutGDB As String
            strOutGDB = strOutGDBPath & ".mdb"
            pWSName2.PathName = strOutGDB

            Dim pOutFeatDSName As IFeatureDatasetName
            pOutFeatDSName = New FeatureDatasetName
            ' The same rule on the output side: Nothing places the converted class at the top
            ' level of the output database.
            If strOutFeatDSName = "" Then
                pOutFeatDSName = Nothing
            Else
                With CType(pOutFeatDSName, IDatasetName)
                    .WorkspaceName = pWSName2
                    .Name = strOutFeatDSName
                End With
            End If

            Dim pOutFClassName As IFeatureClassName
            pOutFClassName = New FeatureClassName
            With CType(pOutFClassName, IDatasetName)
                .WorkspaceName = pWSName2
                .Name = strOutFClassName
            End With

            Dim pName As IName
            Dim pFeatureClass As IFeatureClass
            pName = pInFClassName
            ' The input class is opened only to read its fields and, for a top-level output, to
            ' size the spatial index grid.
            pFeatureClass = CType(pName.Open(), IFeatureClass)
            Dim pInFields As IFields
            pInFields = pFeatureClass.Fields

            Dim pFldChk As IFieldChecker
            pFldChk = New FieldChecker

            Dim pOutFields As IFields
            ' FieldChecker.Validate fills pOutFields with a validated copy of the input fields. No
            ' error list is requested, so changes it makes to field names are not reported.
            pFldChk.Validate(pInFields, Nothing, pOutFields)
            Dim i As Integer
            Dim pField As IField
            ' The first geometry field of the validated fields supplies the geometry definition.
            For i = 0 To pOutFields.FieldCount
                If pOutFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                    pField = pOutFields.Field(i)
                    Exit For
                End If
            Next
            Dim pGeomDef As IGeometryDef
            Dim pGeomDefEdit As IGeometryDefEdit
            ' For a top-level output, the validated field's own geometry definition is edited in
            ' place and given one spatial index grid sized by DefaultIndexGrid. For output inside
            ' a feature dataset, Nothing is passed instead.
            If strOutFeatDSName = "" Then
                pGeomDef = pField.GeometryDef
                pGeomDefEdit = pGeomDef
                pGeomDefEdit.GridCount = 1
                pGeomDefEdit.GridSize(0) = DefaultIndexGrid(pFeatureClass)
                pGeomDefEdit.SpatialReference = pField.GeometryDef.SpatialReference
            Else
                pGeomDef = Nothing
            End If
            ' Any class with the output name is deleted first, searched across the whole output
            ' database, with its map layer when pApp is given.
            DeleteGDBFeatureClass(pApp, strOutGDB, strOutFClassName)

            Dim pFeatDataConvert As IFeatureDataConverter
            pFeatDataConvert = New FeatureDataConverter
            ' With no query filter, every feature is converted. 1000 is the flush interval and 0
            ' the parent window handle.
            pFeatDataConvert.ConvertFeatureClass(pInFClassName, Nothing, pOutFeatDSName, pOutFClassName, _
                pGeomDef, pOutFields, "", 1000, 0)
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.GDBFClassToGDBFClass"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strInFClassName)
        End Try
    End Sub

    '***************************************************************************
    'Routine: GDBFClassToShape
    'Description: This sub exports a feature class to shapefile
    '***************************************************************************
    Public Sub GDBFClassToShape(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strGDBPath As String, ByRef strInFClassName As String, ByRef strOutPath As String, ByRef strOutFClassName As String, _
                                ByRef esriGeometryConstant As Integer, ByRef pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter, ByRef pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet)

        Dim pExportOp As IExportOperation
        Dim pOutFCName As IFeatureClassName
        Dim pDSName As IDatasetName
        Dim pOutWSName As IWorkspaceName
        Try

            Dim pWrkSpFact As IWorkspaceFactory
            Dim pWrkSp As IWorkspace

            pWrkSpFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            ' strGDBPath is given without extension. The input class is looked up first among
            ' standalone classes and then inside each feature dataset. Unlike most lookups in this
            ' class, the name comparison is case-sensitive.
            pWrkSp = pWrkSpFact.OpenFromFile(strGDBPath & ".mdb", 0)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWrkSp.DatasetNames(esriDatasetType.esriDTFeatureClass)
            Dim pDSName1 As IDatasetName
            pDSName1 = pEnumDSName.Next
            Dim blnFound As Boolean = False
            While Not pDSName1 Is Nothing
                If pDSName1.Name = strInFClassName Then
                    blnFound = True
                    Exit While
                End If
                pDSName1 = pEnumDSName.Next
            End While
            If blnFound = False Then
                Dim pFeatDSName As IFeatureDatasetName
                Dim pEnumDSNameTmp As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
                pEnumDSNameTmp = pWrkSp.DatasetNames(esriDatasetType.esriDTFeatureDataset)
                pFeatDSName = pEnumDSNameTmp.Next
                Do Until pFeatDSName Is Nothing
                    pEnumDSName = pFeatDSName.FeatureClassNames
                    pDSName1 = pEnumDSName.Next
                    Do Until pDSName1 Is Nothing
                        If pDSName1.Name = strInFClassName Then
                            blnFound = True
                            Exit Do
                        End If
                        pDSName1 = pEnumDSName.Next
                    Loop
                    If blnFound = True Then Exit Do
                    pFeatDSName = pEnumDSNameTmp.Next
                Loop

                ' When the class is not found at any level, the error is logged and nothing is
                ' exported.
                If blnFound = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.CGDB.GDBFClassToShape"
                    m_CLogMessage.LogMessageNew("Error: Featureclass " & strInFClassName & " not found.")
                    Exit Sub
                End If
            End If

            pOutFCName = New FeatureClassName
            pDSName = pOutFCName
            pDSName.Name = strOutFClassName

            pOutWSName = New WorkspaceName
            pOutWSName.PathName = strOutPath
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.shapefileworkspacefactory.1"
            pDSName.WorkspaceName = pOutWSName

            With pOutFCName
                .FeatureType = esriFeatureType.esriFTSimple
                ' The caller supplies the output shape type as an esriGeometryType value in
                ' esriGeometryConstant.
                .ShapeType = esriGeometryConstant
                .ShapeFieldName = "Shape"
            End With

            pExportOp = New ExportOperation
            ' pDSName1 still holds the name the search found and is exported with the caller's
            ' filter and selection set. An existing shapefile of the output name is not deleted
            ' first here.
            pExportOp.ExportFeatureClass(pDSName1, pQueryFilter, pSelSet, Nothing, pOutFCName, 0)
            Exit Sub
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.GDBFClassToShape"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strInFClassName)
        End Try
    End Sub

    '***************************************************************************
    'Routine: GDBNames
    'Description: This routine returns a collection of gdb names
    '***************************************************************************
    Public Function GDBNames(ByRef strPath As String) As System.Collections.Specialized.StringCollection
        Try
            Dim colGDB As New StringCollection
            Dim strTemp As String
            Dim strFileName As String
            Dim strFullName As String
            ' Dir with a *.mdb pattern starts a search in strPath. Each later Dir() call with no
            ' arguments returns the next match, and an empty string ends the search.
            strFullName = strPath & "\*.mdb"
            strTemp = Dir(strFullName, FileAttribute.Normal)


            Do Until strTemp = ""
                If (GetAttr(strPath & "\" & strTemp) And FileAttribute.Normal) = 0 Then
                    ' The last four characters, the ".mdb" extension, are dropped, so roads.mdb is
                    ' returned as roads, the form that routines appending ".mdb" themselves
                    ' expect.
                    strFileName = Left(strTemp, Len(strTemp) - 4)
                    colGDB.Add(strFileName)
                End If
                strTemp = Dir()
            Loop
            GDBNames = colGDB
        Catch Exc As Exception
            ' On error nothing is assigned, and the function returns Nothing.
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.GDBNames"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try


    End Function
    '***************************************************************************
    'Routine: GeometryToFClass
    'Description: This sub converts a geometry into a feature class in a geodatabase
    '             or creates a shapefile
    '***************************************************************************
    Public Function GeometryToFClass( _
                    ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                    ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                    ByRef strPath As String, _
                    ByRef strFClassName As String, _
                    Optional ByRef strGDBName As String = "", _
                    Optional ByRef strDatasetName As String = "", _
                    Optional ByRef blnHasM As Boolean = False, _
                    Optional ByRef blnHasZ As Boolean = False, _
                    Optional ByRef blnSkipSimplify As Boolean = False _
                ) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        ' Writes one geometry as the only feature of a new shapefile when strGDBName is empty, or
        ' of a new class in strPath\strGDBName.mdb otherwise. intErrTracker marks the step reached
        ' for the log.
        Dim intErrTracker As Integer
        Dim pSpatialRef As ISpatialReference
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.GeometryToFClass"
            m_CLogMessage.LogMessageNew("Feature class: " & strFClassName)
            Dim pGeometryTools As New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            intErrTracker = 1
            Dim pClone As IClone
            Dim pFeatGeom As IGeometry
            pClone = pGeometry
            ' The geometry is cloned, so simplifying and projecting below never change the
            ' caller's object.
            pFeatGeom = pClone.Clone

            intErrTracker = 2
            If blnSkipSimplify = False Then
                pGeometryTools.SimplifyNorbelor(pFeatGeom, False, False, False)
            End If
            ' How the spatial reference is chosen: with no dataset name, the geometry keeps its
            ' own. With a dataset and a geodatabase, the dataset's is used and the geometry is
            ' projected into it. With a dataset but no geodatabase, pSpatialRef stays Nothing.
            If strDatasetName = "" Then
                intErrTracker = 3
                pSpatialRef = pFeatGeom.SpatialReference
            Else
                If strGDBName <> "" Then
                    intErrTracker = 4
                    Dim pFDsOpen As IFeatureDataset
                    Dim pGeoDS As IGeoDataset

                    ' OpenFeatureDataset returns Nothing when the database or dataset is missing.
                    ' Reading SpatialReference from it then fails, logged as intErrTracker = 6.
                    pFDsOpen = OpenFeatureDataset(strPath, strGDBName, strDatasetName)

                    'change the feature into the appropriate spatial reference
                    intErrTracker = 5
                    pGeoDS = pFDsOpen
                    intErrTracker = 6
                    pSpatialRef = pGeoDS.SpatialReference
                    intErrTracker = 7
                    pFeatGeom.Project(pSpatialRef)
                End If
            End If

            intErrTracker = 8
            Dim pFields As IFields
            ' The schema holds only the Shape field, typed from the prepared geometry and carrying
            ' the requested M and Z flags.
            pFields = SetupFieldsNoAttributes(pApp, pSpatialRef, pFeatGeom.GeometryType, blnHasM, blnHasZ)

            Dim pFClass As IFeatureClass
            ' Both creators delete an existing target of the same name first, so a new class
            ' receives the feature. A creator that returns Nothing makes CreateFeature fail,
            ' logged as intErrTracker = 11.
            If strGDBName = "" Then
                intErrTracker = 9
                pFClass = CreateShapefile(pApp, strPath, strFClassName, pFields)
            Else
                intErrTracker = 0
                pFClass = CreateGDBFClass(pApp, strPath, strGDBName, strDatasetName, strFClassName, pFields)
            End If


            intErrTracker = 11
            Dim pFeat As IFeature
            pFeat = pFClass.CreateFeature

            ' When the schema has no Z, Z awareness is switched off on the geometry so that it
            ' matches the Shape field.
            If blnHasZ = False Then
                Dim pZAware As IZAware
                pZAware = pFeatGeom
                pZAware.ZAware = False
            End If

            With pFeat
                .Shape = pFeatGeom
                ' Store writes the row, and the class, not the feature, is returned. Any failure
                ' is logged and the function returns Nothing.
                .Store()
            End With
            intErrTracker = 11
            GeometryToFClass = pFClass
            Exit Function
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.GeometryToFClass"
            m_CLogMessage.LogMessageNew("ERROR: " & Exc.Message & ": intErrTracker = " & intErrTracker)
        End Try
    End Function
    '***************************************************************************
    'Routine: GetShapefileWorkspace
    'Description: This function returns the workspace given path
    '***************************************************************************
    Public Function GetShapefileWorkspace(ByRef strPath As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Try
            Dim pWorkspaceFact As IWorkspaceFactory
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass
            ' Returns Nothing when the folder does not exist or cannot be opened; neither case is
            ' logged.
            If System.IO.Directory.Exists(strPath) Then
                GetShapefileWorkspace = pWorkspaceFact.OpenFromFile(strPath, 0)
                pWorkspaceFact = Nothing
            End If
        Catch Exc As Exception
            GetShapefileWorkspace = Nothing
        End Try
    End Function

    '***************************************************************************
    'Routine: InsertFeature
    'Description: This sub inserts a feature into the feature class
    '***************************************************************************
    Private Sub InsertFeature(ByRef pInsertFeatureCursor As IFeatureCursor, ByRef pInsertFeatureBuffer As IFeatureBuffer, ByRef pOrigFeature As IFeature, ByRef pGeometry As IGeometry)
        Dim i As Integer
        Dim pField As IField
        Dim pFields As IFields
        Try

            ' Attributes are copied by index from the source feature into the buffer, so the
            ' target class needs its fields in the same order as the source. Explode creates its
            ' output from the source's own fields.
            pFields = pOrigFeature.Fields

            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                ' Only editable fields of types that come before esriFieldTypeOID are copied:
                ' small and long integers, singles, doubles, strings and dates. Object IDs,
                ' geometry, and later types such as blobs are skipped.
                If pField.Type < esriFieldType.esriFieldTypeOID And pField.Editable Then
                    'Need to check for workspaces that do not support the type of data
                    pInsertFeatureBuffer.Value(i) = pOrigFeature.Value(i)
                End If
            Next i

            ' A path taken from a split polyline is wrapped in a new one-part polyline.
            If pGeometry.GeometryType = esriGeometryType.esriGeometryPath Then
                Dim pPolyline As IGeometryCollection
                pPolyline = New Polyline
                pPolyline.AddGeometries(1, pGeometry)
                pGeometry = pPolyline
            Else
                If pOrigFeature.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint Then
                    ' A whole multipoint, which Explode passes for a one-point feature, is first
                    ' reduced to its first point and then wrapped. A single point from a split
                    ' multipoint goes straight to the wrapper.
                    If TypeOf pGeometry Is IMultipoint Then
                        Dim pMulti As IPointCollection
                        pMulti = pGeometry
                        pGeometry = pMulti.Point(0)
                    End If

                    Dim pMultipoint As IGeometryCollection
                    pMultipoint = New Multipoint
                    pMultipoint.AddGeometries(1, pGeometry)
                    pGeometry = pMultipoint
                End If
            End If


            ' The shape is set on the shared buffer, inserted and flushed at once, so each row is
            ' written before the next call.
            pInsertFeatureBuffer.Shape = pGeometry
            pInsertFeatureCursor.InsertFeature(pInsertFeatureBuffer)
            pInsertFeatureCursor.Flush()
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.InsertFeature"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Sub

    '***************************************************************************
    'Routine: OpenDBFTable
    'Description: This sub opens a table in the DBF
    '***************************************************************************
    Public Function OpenDBFTable(ByRef strPath As String, ByRef strTableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Try
            OpenDBFTable = Nothing
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass
            ' A missing folder returns Nothing with no log entry.
            If Not System.IO.Directory.Exists(strPath) Then
                GoTo ExitFunction
            End If
            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strPath, 0)
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTTable)
            Dim pDSName As IDatasetName
            pDSName = pEnumDSName.Next
            Do Until pDSName Is Nothing
                ' The name is matched without regard to case but opened with the caller's
                ' spelling. The GoTo jumps to the label at the end of the Try, so a found table is
                ' returned at once; no match returns Nothing.
                If UCase(pDSName.Name) = UCase(strTableName) Then
                    pFeatWorkspace = CType(pWks, IFeatureWorkspace)
                    OpenDBFTable = pFeatWorkspace.OpenTable(strTableName)
                    GoTo ExitFunction
                End If
                pDSName = pEnumDSName.Next
            Loop
ExitFunction:
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.OpenDBFTable"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strTableName)
        End Try
    End Function

    '***************************************************************************
    'Routine: OpenFClassFromShapefile
    'Description: This sub opens a feature class from a shapefile
    '***************************************************************************
    Public Function OpenFClassFromShapefile(ByRef strPath As String, ByRef strShapefileName As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            OpenFClassFromShapefile = Nothing
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass
            If Not System.IO.Directory.Exists(strPath) Then
                'path does not exist
                GoTo ExitFunction
            End If
            Dim pWks As IWorkspace
            pWks = pWorkspaceFact.OpenFromFile(strPath, 0)
            Dim pFWorkspaceMan As IFeatureWorkspaceManage
            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            Dim pDSName As IDatasetName
            pDSName = pEnumDSName.Next
            Do Until pDSName Is Nothing
                If UCase(pDSName.Name) = UCase(strShapefileName) Then
                    pFeatWorkspace = CType(pWks, IFeatureWorkspace)
                    ' After a case-insensitive match, the class is opened with ".shp" appended to
                    ' the caller's spelling. A missing folder or no match returns Nothing.
                    OpenFClassFromShapefile = pFeatWorkspace.OpenFeatureClass(strShapefileName & ".shp")
                    GoTo ExitFunction
                End If
                pDSName = pEnumDSName.Next
            Loop
ExitFunction:
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.OpenFClassFromShapefile"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strShapefileName)
        End Try
    End Function
    '***************************************************************************
    'Routine: OpenFeatureDataset
    'Description: This function opens a feature dataset
    '***************************************************************************
    Public Function OpenFeatureDataset(ByRef strPath As String, ByRef strGDBName As String, ByRef strFDatasetName As String) As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Try
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            OpenFeatureDataset = Nothing
            Dim strGDB As String
            ' The path is folder, name and ".mdb"; a missing file returns Nothing.
            strGDB = strPath & "\" & strGDBName & ".mdb"
            If Dir(strGDB, FileAttribute.Normal) = "" Then Exit Function

            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pWks As IWorkspace
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            pWks = pWorkspaceFact.OpenFromFile(strGDB, 0)
            ' Here the catalog lock is released after the workspace is opened, not before it as in
            ' the other routines.
            pSystem.ReleaseCatalogLock()
            Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            Dim pDSName As IDatasetName
            pDSName = pEnumDSName.Next
            Dim pName As IName
            While Not pDSName Is Nothing
                ' The dataset name must match exactly, case included. Any exception returns
                ' Nothing and is not logged.
                If pDSName.Name = strFDatasetName Then
                    pName = pDSName
                    'Open the feature dataset
                    OpenFeatureDataset = pName.Open
                    GoTo ExitFunction
                End If
                pDSName = pEnumDSName.Next
            End While
ExitFunction:
        Catch Exc As Exception
            OpenFeatureDataset = Nothing
        End Try

    End Function

    '***************************************************************************
    'Routine: OpenGDBFClass
    'Description: This sub opens a feature class from a gbd
    '***************************************************************************
    Public Function OpenGDBFClass(ByRef strGDBPath As String, ByRef strFClassName As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pWorkspaceFact As IWorkspaceFactory
        Dim pFeatWorkspace As IFeatureWorkspace
        Dim pWks As IWorkspace
        Dim pFWorkspaceMan As IFeatureWorkspaceManage
        Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Dim pDSName As IDatasetName
        Dim pFDSName As IFeatureDatasetName
        Dim pEnumFDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Try
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            OpenGDBFClass = Nothing

            ' strGDBPath is given without extension; a missing file returns Nothing.
            If Dir(strGDBPath & ".mdb", FileAttribute.Normal) = "" Then Exit Function

            pSystem.ReleaseCatalogLock()

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            pWks = pWorkspaceFact.OpenFromFile(strGDBPath & ".mdb", 0)
            pFeatWorkspace = CType(pWks, IFeatureWorkspace)

            pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
            ' Standalone classes are searched first, then the classes inside each feature dataset,
            ' both without regard to case. In both cases the class is opened by its name from the
            ' workspace, and the dataset is not named in the call.
            pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureClass)
            pDSName = pEnumDSName.Next
            'Try to open as stand alone objectclass which is not in a feature dataset
            Do Until pDSName Is Nothing
                If UCase(pDSName.Name) = UCase(strFClassName) Then
                    OpenGDBFClass = pFeatWorkspace.OpenFeatureClass(strFClassName)
                    GoTo ExitFunction
                End If
                pDSName = pEnumDSName.Next
            Loop
            'Try to open as an objectclass in a feature dataset
            pEnumFDSName = pWks.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            pFDSName = pEnumFDSName.Next
            Do Until pFDSName Is Nothing
                pEnumDSName = pFDSName.FeatureClassNames
                pDSName = pEnumDSName.Next
                Do Until pDSName Is Nothing
                    If UCase(pDSName.Name) = UCase(strFClassName) Then
                        'open the feature class
                        OpenGDBFClass = pFeatWorkspace.OpenFeatureClass(strFClassName)
                        GoTo ExitFunction
                    End If
                    pDSName = pEnumDSName.Next
                Loop
                pFDSName = pEnumFDSName.Next
            Loop
ExitFunction:
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.OpenGDBFClass"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strFClassName)
        Finally
            'Clean up the code
            pWorkspaceFact = Nothing
            ' The Finally block drops every reference and processes pending window messages on
            ' each exit, whether or not the class was found.
            pFeatWorkspace = Nothing
            pWks = Nothing
            pFWorkspaceMan = Nothing
            pEnumDSName = Nothing
            pDSName = Nothing
            pFDSName = Nothing
            pEnumFDSName = Nothing
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Function


    '***************************************************************************
    'Routine: OpenGDBTable
    'Description: This function returns an opened table not in a feature dataset.
    '***************************************************************************
    Public Function OpenGDBTable(ByRef strGDBPath As String, ByRef strTableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Try
            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            OpenGDBTable = Nothing
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pFeatWorkspace As IFeatureWorkspace

            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            ' strGDBPath is given without extension; a missing file returns Nothing.
            If Not Dir(strGDBPath & ".mdb", FileAttribute.Normal) = "" Then
                Dim pWks As IWorkspace
                pWks = pWorkspaceFact.OpenFromFile(strGDBPath & ".mdb", 0)
                pFeatWorkspace = CType(pWks, IFeatureWorkspace)

                pSystem.ReleaseCatalogLock()

                Dim pFWorkspaceMan As IFeatureWorkspaceManage
                pFWorkspaceMan = CType(pWks, IFeatureWorkspaceManage)
                Dim pEnumDSName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
                ' Only top-level tables are searched. A match ignores case, and the table is
                ' opened with the caller's spelling.
                pEnumDSName = pWks.DatasetNames(esriDatasetType.esriDTTable)
                Dim pDSName As IDatasetName
                pDSName = pEnumDSName.Next
                Do Until pDSName Is Nothing
                    If UCase(pDSName.Name) = UCase(strTableName) Then
                        OpenGDBTable = pFeatWorkspace.OpenTable(strTableName)
                        GoTo ExitFunction
                    End If
                    pDSName = pEnumDSName.Next
                Loop
            End If
ExitFunction:
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.OpenGDBTable"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strTableName)
        End Try
    End Function

    '***************************************************************************
    'Routine: QueryFilterToShapefile
    'Description: This routine exports a feature class to a shapefile
    '***************************************************************************
    Public Function QueryFilterToShapefile( _
                        ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                        ByRef pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                        ByRef pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter, _
                        ByRef strNewFClassName As String, _
                        ByRef strPath As String _
                        ) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            Dim pInDS As IDataset
            pInDS = pFeatureClass
            Dim pInFCName As IFeatureClassName
            ' FullName gives the name object of the open input class, which ExportOperation takes
            ' as its source.
            pInFCName = pInDS.FullName
            Dim pInDSName As IDatasetName
            pInDSName = pInFCName

            ' Any shapefile of the new name is deleted first, together with its map layer.
            DeleteShapefile(pApp, strPath, strNewFClassName)
            Dim pOutFCName As IFeatureClassName
            pOutFCName = New FeatureClassName
            Dim pOutDSName As IDatasetName
            pOutDSName = pOutFCName
            pOutDSName.Name = strNewFClassName

            Dim pOutWSName As IWorkspaceName
            pOutWSName = New WorkspaceName
            pOutWSName.PathName = strPath
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.shapefileworkspacefactory.1"
            pOutDSName.WorkspaceName = pOutWSName

            With pOutFCName
                .FeatureType = esriFeatureType.esriFTSimple
                ' The output shape type is set to esriGeometryAny rather than copied from the
                ' input class.
                .ShapeType = esriGeometryType.esriGeometryAny
                .ShapeFieldName = "Shape"
            End With

            Dim pExportOp As IExportOperation
            pExportOp = New ExportOperation
            pExportOp.ExportFeatureClass(pInDSName, pQueryFilter, Nothing, Nothing, pOutFCName, 0)

            ' The result is the output reopened from disk. Nothing comes back when the folder or
            ' shapefile cannot be found, or when any step fails.
            QueryFilterToShapefile = OpenFClassFromShapefile(strPath, strNewFClassName)
        Catch Exc As Exception
            QueryFilterToShapefile = Nothing
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.QueryFilterToShapefile"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Function

    '***************************************************************************
    'Routine: SelectedFeaturesToShapefile
    'Description: This sub exports selected features to a shapefile
    '***************************************************************************
    Public Function SelectedFeaturesToShapefile(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, _
                                                ByRef strNewFClassName As String, ByRef strPath As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            Dim pMXD As ESRI.ArcGIS.ArcMapUI.IMxDocument
            pMXD = pApp.Document
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            pMap = pMXD.FocusMap

            Dim pInFClass As IFeatureClass
            pInFClass = pFeatureLayer.FeatureClass
            Dim pInDS As IDataset
            pInDS = pInFClass
            Dim pInFCName As IFeatureClassName
            pInFCName = pInDS.FullName
            Dim pInDSName As IDatasetName
            pInDSName = pInFCName

            'get the features that are selected
            Dim pFeatureSelect As IFeatureSelection
            pFeatureSelect = pFeatureLayer
            Dim pSelSet As ISelectionSet
            ' The layer's current selection set picks the features; the export's query filter
            ' argument is Nothing.
            pSelSet = pFeatureSelect.SelectionSet

            Dim pOutFCName As IFeatureClassName
            pOutFCName = New FeatureClassName
            Dim pOutDSName As IDatasetName
            pOutDSName = pOutFCName
            pOutDSName.Name = strNewFClassName

            ' Any shapefile of the output name is deleted first, together with its map layer.
            DeleteShapefile(pApp, strPath, pOutDSName.Name)

            Dim pOutWSName As IWorkspaceName
            pOutWSName = New WorkspaceName
            pOutWSName.PathName = strPath
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.shapefileworkspacefactory.1"
            pOutDSName.WorkspaceName = pOutWSName

            With pOutFCName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeType = esriGeometryType.esriGeometryAny
                .ShapeFieldName = "Shape"
            End With

            Dim pExportOp As IExportOperation
            pExportOp = New ExportOperation
            pExportOp.ExportFeatureClass(pInDSName, Nothing, pSelSet, Nothing, pOutFCName, 0)

            ' Returns the new shapefile reopened from strPath, or Nothing on failure.
            SelectedFeaturesToShapefile = OpenFClassFromShapefile(strPath, pOutDSName.Name)
        Catch Exc As Exception
            SelectedFeaturesToShapefile = Nothing
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.SelectedFeaturesToShapefile"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Function

    '***************************************************************************
    'Routine: SetupCopiedFields
    'Description: This function returns fields based on the input fields
    '***************************************************************************
    Public Function SetupCopiedFields(ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields, ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geodatabase.IFields
        Try
            Dim pReturnFields As IFields
            Dim i As Integer
            Dim j As Integer
            Dim pField As IField
            Dim pGeomDefEdit As IGeometryDefEdit
            Dim pGeomDef As IGeometryDef
            Dim pOutFieldsEdit As IFieldsEdit
            Dim pReturnField As IField
            Dim pReturnFieldEdit As IFieldEdit
            ' Builds a new fields collection: a Shape field first, then copies of the input's
            ' plain attribute fields. Object ID fields are not copied; CreateGDBFClass adds one,
            ' while CreateShapefile receives the fields as they are.
            pReturnFields = New FieldsClass
            pOutFieldsEdit = pReturnFields
            'Determine the field count for the copy
            j = 1
            ' j starts at 1 for the Shape slot and counts each field the copy loop will take,
            ' using the same test. Example: OBJECTID, Shape, NAME (string) and AREA (double) give
            ' j = 3, so the output holds Shape, NAME and AREA.
            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                If pField.Type < esriFieldType.esriFieldTypeOID And pField.Editable Then
                    j = j + 1
                End If
            Next i
            pOutFieldsEdit.FieldCount = j
            'Set up the geometry field for the copy
            pField = pFields.Field(1)
            ' The geometry type comes from the input field at index 1, so the input must have its
            ' geometry field in that position, as with an object ID first and Shape second.
            pGeomDef = pField.GeometryDef
            pGeomDefEdit = New GeometryDefClass
            With pGeomDefEdit
                .GeometryType = pGeomDef.GeometryType
                ' The spatial reference is taken from pSpatialRef, not from the input's geometry
                ' field.
                .SpatialReference = pSpatialRef
            End With
            'set up the shape field
            pReturnField = New FieldClass
            pReturnFieldEdit = pReturnField
            With pReturnFieldEdit
                .Name = "Shape"
                .AliasName = "Geometry"
                .Type = esriFieldType.esriFieldTypeGeometry
                .GeometryDef = pGeomDefEdit
            End With
            ' Slot 0 always holds the new Shape field, so attribute copies start at index 1.
            pOutFieldsEdit.Field(0) = pReturnField
            '---------------------------------------------------
            'Populate the other non-geometry fields
            '----------------------------------------------------
            j = 1
            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                ' This test must stay identical to the counting loop above. If they differed, j
                ' would run past the FieldCount set earlier or leave slots empty.
                If pField.Type < esriFieldType.esriFieldTypeOID And pField.Editable Then
                    pReturnField = New FieldClass
                    pReturnFieldEdit = pReturnField
                    pReturnFieldEdit.Editable = pField.Editable
                    pReturnFieldEdit.Length = pField.Length
                    pReturnFieldEdit.Name = pField.Name
                    pReturnFieldEdit.Precision = pField.Precision
                    pReturnFieldEdit.Scale = pField.Scale
                    pReturnFieldEdit.Type = pField.Type
                    pReturnFieldEdit.IsNullable = pField.IsNullable
                    pOutFieldsEdit.Field(j) = pReturnField
                    j = j + 1
                End If
            Next i
            ' On error nothing is assigned, and the function returns Nothing.
            SetupCopiedFields = pReturnFields
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.SetupCopiedFields"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
            Exit Function
        End Try
    End Function

    '***************************************************************************
    'Routine: SetupFieldsNoAttributes
    'Description: This function returns fields holding only a geometry field
    '***************************************************************************
    Public Function SetupFieldsNoAttributes( _
                        ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                        ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference, _
                        ByRef intESRIGeometryType As Integer, _
                        ByRef blnHasM As Boolean, _
                        ByRef blnHasZ As Boolean _
                    ) As ESRI.ArcGIS.Geodatabase.IFields
        'Establish a schema for the feature class (fields, geometry type, etc.)
        Try
            Dim pReturnFields As IFields
            Dim pReturnField As IField
            Dim pReturnFieldEdit As IFieldEdit
            Dim pReturnFieldsEdit As IFieldsEdit
            Dim pGeomDef As IGeometryDefEdit
            'Create fields with the desired schema, beginning with the geometry
            pReturnFields = New FieldsClass
            pReturnFieldsEdit = pReturnFields
            ' Exactly one field: the geometry, stored at index 0.
            pReturnFieldsEdit.FieldCount = 1
            '--------------------------------------------------
            'Set up the geometry field
            '--------------------------------------------------
            pGeomDef = New GeometryDefClass
            With pGeomDef
                ' intESRIGeometryType is an esriGeometryType value, such as the GeometryType of
                ' the prepared geometry in GeometryToFClass.
                .GeometryType = intESRIGeometryType
                .HasM = blnHasM
                .HasZ = blnHasZ
                .SpatialReference = pSpatialRef
            End With

            pReturnField = New FieldClass
            pReturnFieldEdit = pReturnField

            With pReturnFieldEdit
                .Name = "Shape"
                .AliasName = "Geometry"
                .Type = esriFieldType.esriFieldTypeGeometry
                .GeometryDef = pGeomDef
            End With

            ' The field is named "Shape" to match the shape field name that CreateShapefile and
            ' CreateGDBFClass pass when creating a class.
            pReturnFieldsEdit.Field(0) = pReturnField

            SetupFieldsNoAttributes = pReturnFields
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.SetupFieldsNoAttributes"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
            Exit Function
        End Try
    End Function

    '***************************************************************************
    'Routine: ShapefileToGDBFClass
    'Description: This sub exports a feature class to a geodatabase
    '***************************************************************************
    Public Sub ShapefileToGDBFClass(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strShapefileName As String, _
            ByRef strGDBPath As String, ByRef strDatasetName As String, Optional ByRef blnSucceeded As Boolean = False)
        Try

            Dim pSystem As New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' blnSucceeded starts True and is set False only by this routine's catch. Helpers such
            ' as DefaultIndexGrid and DeleteGDBFeatureClass log their own errors without
            ' rethrowing, so a failure inside them leaves blnSucceeded True.
            blnSucceeded = True
            pSystem.ReleaseCatalogLock()

            'Input shapefile workspace
            Dim pNewFClassInputWSName As IWorkspaceName
            pNewFClassInputWSName = New WorkspaceName
            pNewFClassInputWSName.PathName = strPath
            ' The input shapefile is described by name in the strPath folder and opened through
            ' that name below.
            pNewFClassInputWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1"

            Dim pInFClassName As IFeatureClassName
            pInFClassName = New FeatureClassName
            With CType(pInFClassName, IDatasetName)
                .Name = strShapefileName
                .WorkspaceName = pNewFClassInputWSName
            End With

            Dim pOutWorkSpaceName As IWorkspaceName
            pOutWorkSpaceName = New WorkspaceName
            pOutWorkSpaceName.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
            Dim strGDB As String
            strGDB = strGDBPath & ".mdb"
            pOutWorkSpaceName.PathName = strGDB

            Dim pFeatDSName As IFeatureDatasetName
            pFeatDSName = New FeatureDatasetName
            ' An empty dataset name leaves the output at the top level of the database, which
            ' strGDBPath names without extension.
            If strDatasetName = "" Then
                pFeatDSName = Nothing
            Else
                With CType(pFeatDSName, IDatasetName)
                    .WorkspaceName = pOutWorkSpaceName
                    .Name = strDatasetName
                End With
            End If

            Dim pNewFClassOutputFCName As IFeatureClassName
            pNewFClassOutputFCName = New FeatureClassName
            'Set the output attributes for the feature class
            Dim pNewFClassOutputDSName As IDatasetName
            pNewFClassOutputDSName = pNewFClassOutputFCName
            With pNewFClassOutputDSName
                .WorkspaceName = pOutWorkSpaceName
                ' The output class takes the shapefile's name.
                .Name = strShapefileName
            End With

            Dim pName As IName
            pName = pInFClassName
            Dim pInFClass As IFeatureClass
            pInFClass = pName.Open()

            'Get the schema for the input fields, because they may not
            'all be valid
            Dim pInFields As IFields
            Dim pFldChk As IFieldChecker
            Dim pOutFields As IFields
            pInFields = pInFClass.Fields
            pFldChk = New FieldChecker
            ' The validated copy goes into pOutFields, and that copy is what the converter writes;
            ' the input's own fields are not changed.
            pFldChk.Validate(pInFields, Nothing, pOutFields)

            Dim i As Integer
            Dim pField As IField
            ''Set up the output fields
            ''Set up the geometry specifications
            For i = 0 To pOutFields.FieldCount
                ' The first geometry field among the validated fields is taken.
                If pOutFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                    pField = pOutFields.Field(i)
                    Exit For
                End If
            Next
            Dim pGeomDef As IGeometryDef
            Dim pGeomDefEdit As IGeometryDefEdit
            ' For a top-level output, the validated geometry definition gets one spatial index
            ' grid sized by DefaultIndexGrid from the input features. Inside a dataset, Nothing is
            ' passed instead.
            If strDatasetName = "" Then
                pGeomDef = pField.GeometryDef
                pGeomDefEdit = pGeomDef
                pGeomDefEdit.GridCount = 1
                pGeomDefEdit.GridSize(0) = DefaultIndexGrid(pInFClass)
                pGeomDefEdit.SpatialReference = pField.GeometryDef.SpatialReference
            Else
                pGeomDef = Nothing
            End If

            ' Any class with the shapefile's name is deleted from the database first, searched at
            ' every level.
            DeleteGDBFeatureClass(pApp, strGDB, strShapefileName)

            Dim pFeatDataConvert As IFeatureDataConverter
            pFeatDataConvert = New FeatureDataConverter
            'Convert the shapefile to a feature class
            pFeatDataConvert.ConvertFeatureClass(pInFClassName, Nothing, pFeatDSName, pNewFClassOutputFCName, _
                pGeomDef, pOutFields, "", 1000, 0)

        Catch Exc As Exception
            blnSucceeded = False
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.ShapefileToGDBFClass"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message & vbCrLf & "Name: " & strShapefileName)
        End Try
    End Sub

    '***************************************************************************
    'Routine: VerifyGDBFeatureClass
    'Description: This function tests for the existence of a geodatabase
    ' and a feature class in that geodatabase.
    '***************************************************************************
    Public Function VerifyGDBFeatureClass(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strPath As String, ByRef strGDBName As String, ByRef strFClassName As String) As Boolean
        'checks for existing featureclass
        Try
            ' The result starts True. It becomes False when the .mdb file is missing or when
            ' OpenGDBFClass finds no class of that name at any level.
            VerifyGDBFeatureClass = True
            Dim pFClass As IFeatureClass
            Dim strGDB As String = strPath & "\" & strGDBName & ".mdb"

            If Dir(strGDB, FileAttribute.Normal) = "" Then
                VerifyGDBFeatureClass = False
                GoTo ExitFunction
            End If
            ' OpenGDBFClass takes the path without extension, so folder and name are joined
            ' without ".mdb". It logs its own errors and returns Nothing, which counts as not
            ' found here.
            pFClass = OpenGDBFClass(strPath & "\" & strGDBName, strFClassName)
            If pFClass Is Nothing Then
                VerifyGDBFeatureClass = False
                GoTo ExitFunction
            End If
            pFClass = Nothing


            Exit Function
ExitFunction:
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGDB.VerifyGDBFeatureClass"
            m_CLogMessage.LogMessageNew("Error: " & Exc.Message)
        End Try
    End Function
End Class
