''' <summary>
''' Wraps ArcGIS raster operations on grids held in folder workspaces: opening a dataset by folder
''' and name, reading cell size and extent, reading a cell value under a point, deleting a grid with
''' its side files, and saving a raster as a permanent grid. Most of these go through
''' SetRasterWorkspace and OpenRasterDataset, which return Nothing instead of raising, and
''' MakePermanent calls DeleteGrid first so the target name is free before SaveAs. Each instance
''' owns one CLogMessage built in the constructor; most failures are caught, logged there under a
''' label set just before, and returned as a default value or a flag rather than thrown.
''' </summary>
<System.Runtime.InteropServices.Guid("62c171ae-d40e-4893-9462-0688d33845ab")> Public Class CRaster

    ''' <summary>
    ''' Shared by every method for logging; its label is overwritten before each message, and its
    ''' category and path are handed on to the CLayer and CSystem objects the methods create.
    ''' </summary>
    Private m_CLogMessage As CLogMessage

    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)
        ' The logger's category and path become the settings passed to every helper object created
        ' later.
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

    ''' <summary>
    ''' Removes the grid's layer from the map, releases the catalog lock, deletes the dataset,
    ''' then removes side files left on disk. This order frees what holds the grid before the
    ''' delete. blnCanDelete reports the outcome. If an exception occurs before CanDelete is read,
    ''' blnCanDelete keeps the value the caller passed in.
    ''' </summary>
    Public Sub DeleteGrid( _
        ByRef strPath As String, _
        ByRef strGridName As String, _
        Optional ByRef blnCanDelete As Boolean = False, _
        Optional ByRef pApp As ESRI.ArcGIS.Framework.IApplication = Nothing _
        )
        'Deletes the raster from disk
        'Assumes no lock is present to open an ArcMap session

        Dim intErrTracker As Integer, Layer As CLayer
        Dim pSystem As CSystem
        Dim pRasterDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Try

            ' intErrTracker records the last step reached, so a logged exception shows how far the
            ' delete got.
            intErrTracker = 1

            Layer = New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, _
                               m_CLogMessage.LogPath)
            pSystem = New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, _
                               m_CLogMessage.LogPath)

            intErrTracker = 2

            ' Without a caller application, an AppRef is created to reach the running application
            ' for the layer removal and released right after.
            If Not pApp Is Nothing Then
                intErrTracker = 3
                Layer.DeleteLayer(pApp, "", strPath & "\" & strGridName)
            Else
                intErrTracker = 4
                pApp = New ESRI.ArcGIS.Framework.AppRef
                Layer.DeleteLayer(pApp, "", strPath & "\" & strGridName)
                pApp = Nothing
            End If

            intErrTracker = 5

            pSystem.ReleaseCatalogLock()

            intErrTracker = 6

            ' OpenRasterDataset gives Nothing instead of raising when the folder or grid can't be
            ' opened.
            pRasterDataset = OpenRasterDataset(strPath, strGridName)

            If Not pRasterDataset Is Nothing Then
                intErrTracker = 7
                blnCanDelete = pRasterDataset.CanDelete
                pRasterDataset.Delete()
                pRasterDataset = Nothing
            Else
                ' A grid that can't be opened is treated as deletable, so leftover side files and
                ' any folder or file with the grid's name are still cleared.
                intErrTracker = 8
                blnCanDelete = True
            End If
            intErrTracker = 9
            ' The .aux, .rrd and .grid.rrd files and any folder or file named after the grid are
            ' removed one at a time; Directory.Delete without the recursive flag raises if that
            ' folder still has content, which lands in the System.Exception handler.
            If blnCanDelete Then
                If System.IO.File.Exists(strPath & "\" & strGridName & ".aux") Then
                    System.IO.File.Delete(strPath & "\" & strGridName & ".aux")
                End If
                If System.IO.File.Exists(strPath & "\" & strGridName & ".rrd") Then
                    System.IO.File.Delete(strPath & "\" & strGridName & ".rrd")
                End If
                If System.IO.File.Exists(strPath & "\" & strGridName & ".grid.rrd") Then
                    System.IO.File.Delete(strPath & "\" & strGridName & ".grid.rrd")
                End If
                If System.IO.Directory.Exists(strPath & "\" & strGridName) Then
                    System.IO.Directory.Delete(strPath & "\" & strGridName)
                End If
                If System.IO.File.Exists(strPath & "\" & strGridName) Then
                    System.IO.File.Delete(strPath & "\" & strGridName)
                End If
            Else
                m_CLogMessage.CallingFunction = "solbeZa.DeleteGrid"
                m_CLogMessage.LogMessageNew("Can't delete grid: " & strGridName & _
                                            ", at path: " & strPath)
            End If

            intErrTracker = 10

        Catch COMExc As System.Runtime.InteropServices.COMException
            ' COM failures are caught first so their error code is logged; neither handler
            ' rethrows or resets blnCanDelete.
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.DeleteGrid"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                                        ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.DeleteGrid"
            m_CLogMessage.LogMessageNew("System exception: " & SysExc.Message & _
                                        ": intErrTracker = " & intErrTracker)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a default raster from the dataset and returns the X part of its mean cell size; on
    ''' any failure, including a Nothing dataset, the error is logged and 0, the Double default, is
    ''' returned.
    ''' </summary>
    Public Function GetCellSizeFromRasterDataset( _
        ByRef pRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset _
        ) As Double

        Dim pPoint As ESRI.ArcGIS.Geodatabase.IPnt
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster

        Try

            pRaster = pRasterDataset.CreateDefaultRaster
            ' Assigning to an IRasterProps variable queries that interface on the same raster
            ' object; if it is not supported, the cast raises and the handler runs.
            pRasterProps = pRaster
            pPoint = pRasterProps.MeanCellSize
            ' Only X is read, so a grid with non-square cells reports its horizontal cell size.
            GetCellSizeFromRasterDataset = pPoint.X

        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.GetCellSize"
            m_CLogMessage.LogMessageNew("Error: " & SysExc.Message)
        End Try


    End Function

    ''' <summary>
    ''' OpenRasterDataset returns Nothing without raising when the grid can't be opened, and the
    ''' inner call then logs the failure and returns 0.
    ''' </summary>
    Public Function GetCellSizeFromDisk( _
        ByRef strPath As String, _
        ByRef strFile As String _
        ) As Double
        Dim pRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Try
            pRasterDataset = OpenRasterDataset(strPath, strFile)
            GetCellSizeFromDisk = GetCellSizeFromRasterDataset(pRasterDataset)
            pRasterDataset = Nothing
        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.GetCellSizeFromDisk"
            m_CLogMessage.LogMessageNew("Error: " & SysExc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetCellSizeFromRasterDataset but for a raster already in hand, so no default raster
    ''' is built; failure logs and returns 0.
    ''' </summary>
    Public Function GetCellSizeFromRaster( _
        ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster _
        ) As Double

        Dim pPoint As ESRI.ArcGIS.Geodatabase.IPnt
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps

        Try

            pRasterProps = pRaster
            pPoint = pRasterProps.MeanCellSize
            GetCellSizeFromRaster = pPoint.X

        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.GetCellSizeFromRaster"
            m_CLogMessage.LogMessageNew("Error: " & SysExc.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the extent of a default raster built from the dataset, or Nothing when any step
    ''' fails, because pEnvelope starts as Nothing and is returned after the Try.
    ''' </summary>
    Public Function GetGridExtent( _
        ByRef pRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset _
        ) As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = Nothing
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster

        Try

            pRaster = pRasterDataset.CreateDefaultRaster
            pRasterProps = pRaster
            pEnvelope = pRasterProps.Extent

        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.GetGridExtent"
            m_CLogMessage.LogMessageNew("Error: " & SysExc.Message)
        End Try

        GetGridExtent = pEnvelope

    End Function


    ''' <summary>
    ''' Splits the raster layer's file path into folder and name, writes the folder back to the
    ''' caller through ByRef strFolderPath, and opens the dataset; a layer that is not a raster
    ''' layer fails the cast and Nothing is returned.
    ''' </summary>
    Public Function GetRasterDataset( _
                               ByRef pLayer As ESRI.ArcGIS.Carto.ILayer, _
                               ByRef strFolderPath As String _
                               ) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pSystem As CSystem
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim intSlashPos As Integer, strRasterName As String, strFilePath As String
        Dim pRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset = Nothing

        Try

            pSystem = New CSystem(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            pRasterLayer = pLayer
            strFilePath = pRasterLayer.FilePath
            intSlashPos = pSystem.SplitFilePath(strFilePath)
            ' For "C:\a\grid", intSlashPos 5 gives the folder "C:\a" and, from 9 - 4 - 1 = 4
            ' characters, the name "grid".
            strFolderPath = Left(strFilePath, intSlashPos - 1)
            strRasterName = Right(strFilePath, Len(strFilePath) - Len(strFolderPath) - 1)
            pRasterDataset = OpenRasterDataset(strFolderPath, strRasterName)

        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.GetRasterDataset"
            m_CLogMessage.LogMessageNew("Error: " & SysExc.Message)
        End Try

        GetRasterDataset = pRasterDataset

    End Function

    ''' <summary>
    ''' Saves pGeodataset as a GRID named strGridName in strPath, replacing any grid of that name;
    ''' blnMadePermanent is set True early and switched to False on each failure path, so its final
    ''' value is the outcome.
    ''' </summary>
    Public Sub MakePermanent( _
        ByRef pGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
        ByRef strPath As String, _
        ByRef strGridName As String, _
        ByRef blnMadePermanent As Boolean, _
        Optional ByRef pApp As ESRI.ArcGIS.Framework.IApplication = Nothing _
        )

        Dim blnDeleteGridResult As Boolean, intErrTracker As Integer

        Dim pRasterWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pRasterBndCol As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
        Dim strFunction As String = ""
        Try

            intErrTracker = 1

            m_CLogMessage.CallingFunction = "solbeZa.MakePermanent"
            m_CLogMessage.LogMessageNew("Entering for grid: " & strGridName)
            m_CLogMessage.LogMessageNew("Path: " & strPath)

            intErrTracker = 2
            blnMadePermanent = True

            ' A missing folder or Nothing input exits after logging, before any existing grid is
            ' touched.
            If System.IO.Directory.Exists(strPath) = False Then
                m_CLogMessage.CallingFunction = "solbeZa.MakePermanent"
                m_CLogMessage.LogMessageNew("Error: Folder named " & strPath & " does not exist")
                blnMadePermanent = False
                Exit Sub
            End If

            If pGeodataset Is Nothing Then
                m_CLogMessage.CallingFunction = "solbeZa.MakePermanent"
                m_CLogMessage.LogMessageNew("Input raster is nothing")
                blnMadePermanent = False
                Exit Sub
            End If


            intErrTracker = 3
            ' blnDeleteGridResult starts False, so both a grid that reports it can't be deleted
            ' and an exception swallowed inside DeleteGrid before CanDelete is read throw here,
            ' and the handler logs the short DeleteGrid message.
            DeleteGrid(strPath, strGridName, blnDeleteGridResult, pApp)
            If blnDeleteGridResult = False Then
                strFunction = "DeleteGrid"
                Throw New System.Exception
            End If

            intErrTracker = 4
            pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            ' The second argument is the parent window handle, 0 here.
            pRasterWorkspace = pWorkspaceFactory.OpenFromFile(strPath, 0)

            intErrTracker = 5
            ' The geodataset must also implement IRasterBandCollection; otherwise this cast raises
            ' and blnMadePermanent ends False.
            pRasterBndCol = pGeodataset

            intErrTracker = 6
            ' The "GRID" format name makes SaveAs write the raster as a grid named strGridName in
            ' the opened folder workspace.
            pRasterBndCol.SaveAs(strGridName, pRasterWorkspace, "GRID")

            intErrTracker = 7

            m_CLogMessage.CallingFunction = "solbeZa.CRaster.MakePermanent"
            m_CLogMessage.LogMessageNew("Leaving")

        Catch SysExc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.MakePermanent"
            m_CLogMessage.LogMessageNew("Failed to write '" & strGridName & _
                "' at '" & strPath & "'")
            If strFunction = "DeleteGrid" Then
                m_CLogMessage.LogMessageNew(" Error in DeleteGrid, exiting.")
            Else
                m_CLogMessage.LogMessageNew("Source: " & Err.Source & " Error: " & _
                                            Err.Number & " -- " & SysExc.Message & _
                                    ": intErrTracker = " & intErrTracker)
            End If
            blnMadePermanent = False
        End Try

    End Sub

    ''' <summary>
    ''' Any failure, including SetRasterWorkspace returning Nothing for a bad folder, yields Nothing
    ''' without logging, so callers must test the result.
    ''' </summary>
    Public Function OpenRasterDataset( _
        ByRef strPath As String, _
        ByRef strFile As String _
        ) As ESRI.ArcGIS.Geodatabase.IRasterDataset

        Try
            Dim pRasterWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace = _
                SetRasterWorkspace(strPath)

            OpenRasterDataset = pRasterWorkspace.OpenRasterDataset(strFile)

        Catch ex As Exception
            OpenRasterDataset = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Identifies the raster under pPoint, parses the first result's Name as the cell value and
    ''' returns (value + dblElevConst) * dblElevFactor; for example a cell of 100 with constant 2
    ''' and factor 0.5 gives 102 * 0.5 = 51.
    ''' </summary>
    Public Function RasterElev( _
        ByRef pIdentify As ESRI.ArcGIS.Carto.IIdentify, _
        ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint, _
        ByVal dblElevConst As Double, _
        ByVal dblElevFactor As Double _
        ) As Double

        Dim pRasterIdentifyObj As ESRI.ArcGIS.Carto.IRasterIdentifyObj, intErrTracker As Integer
        Dim pArray As ESRI.ArcGIS.esriSystem.IArray
        Dim dblElev As Double

        Try

            intErrTracker = 1
            pArray = pIdentify.Identify(pPoint)

            intErrTracker = 2
            ' No hit, like a NoData cell, counts as 0 before the shift and scale, so the result is
            ' dblElevConst * dblElevFactor rather than 0.
            If pArray Is Nothing Then
                intErrTracker = 3
                dblElev = 0
            Else
                intErrTracker = 4
                ' Only the first identify result is read.
                pRasterIdentifyObj = pArray.Element(0)
                intErrTracker = 5
                If Not pRasterIdentifyObj.Name = "NoData" Then
                    ' CDbl parses the Name text; text that is not numeric raises, is logged below,
                    ' and leaves the return value at 0.
                    dblElev = CDbl(pRasterIdentifyObj.Name)
                Else
                    dblElev = 0
                End If
            End If

            intErrTracker = 6
            dblElev = (dblElev + dblElevConst) * dblElevFactor

            intErrTracker = 7
            RasterElev = dblElev

        Catch COMExc As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.RasterElev"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                                        ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch SysExc As System.Exception 'ignore all errors
            m_CLogMessage.CallingFunction = "solbeZa.CRaster.SurfacePointElev"
            m_CLogMessage.LogMessageNew("System exception: " & SysExc.Message & _
                                        ": intErrTracker = " & intErrTracker)
        End Try

    End Function


    ''' <summary>
    ''' Opens strName as a folder raster workspace through a new RasterWorkspaceFactory; any failure
    ''' returns Nothing without logging, which OpenRasterDataset then turns into Nothing as well.
    ''' </summary>
    Public Function SetRasterWorkspace( _
        ByRef strName As String _
        ) As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        'Sets a raster workspace

        Dim pRasterWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory

        Try
            pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory 'ArcGIS 9.2
            pRasterWorkspace = pWorkspaceFactory.OpenFromFile(strName, 0)
            SetRasterWorkspace = pRasterWorkspace
        Catch SysExc As System.Exception
            SetRasterWorkspace = Nothing
        End Try

    End Function

End Class
