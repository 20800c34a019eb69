' Provides spatial reference helpers for ArcGIS: it builds coordinate systems from factory codes,
' picks a UTM zone from a dataset's extent, and reports units, precision and arc-second lengths.
' It also projects geometries, whole feature classes and rasters into a target reference. Some
' methods obtain a reference with stored precision by writing a one-polygon temporary shapefile,
' reading its spatial reference back and deleting the file. All methods share one logger. Its
' CallingFunction is overwritten before each log entry and is handed to the CGDB, CGeometry,
' CRaster and CLayer helpers built inside methods. Errors are logged, not rethrown, so functions
' return Nothing, zero or False on failure and callers must test the result.
Option Strict Off
Option Explicit On 
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The class holds no state besides its logger, so one instance can serve any sequence of calls.
''' Each public member catches COM and system exceptions itself, and a function that fails returns
''' its default or an explicit Nothing.
''' </summary>
<Guid("49ca86c8-af6d-4a60-bbba-6a566e214c68")> _
Public Class CSpatialRef
    ''' <summary>
    ''' Shared logger for every method. Each catch block sets CallingFunction to the failing
    ''' method's name before logging. Helpers built later are constructed with whatever name it
    ''' holds at that moment, so the name they log under depends on which method last set it.
    ''' </summary>
    Dim m_CLogMessage As CLogMessage

    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, ByVal logPath As norbelorLogPath)
        ' Category and path go into the logger and are read back from it when helper classes are
        ' built, so those helpers log with the same settings as this instance.
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

    ''' <summary>
    ''' Precision of spatial reference object.
    ''' </summary>
    Public Function ReturnPrecision(ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry) As Double
        ' Only the XY units value from GetFalseOriginAndUnits is returned; the false origin X and
        ' Y are read and discarded. If the geometry has no spatial reference, the call on Nothing
        ' throws and is logged, and the function returns 0 because it was never assigned.
        Try
            Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim dblFalseX As Double
            Dim dblFalseY As Double
            Dim dblXYUnits As Double

            pSpatRef = pGeometry.SpatialReference
            ' The three Double variables are ByRef outputs filled by the call; they have no
            ' meaning before it.
            pSpatRef.GetFalseOriginAndUnits(dblFalseX, dblFalseY, dblXYUnits)
            ReturnPrecision = dblXYUnits

        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ReturnPrecision"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ReturnPrecision"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try

    End Function

    ''' <summary>
    ''' Takes the bounds xMin, xMax, yMin and yMax and returns an unknown CRS spatial reference
    ''' whose domain is those bounds padded on every side.
    ''' </summary>
    ''' <param name="MinMaxValues">Collection of bounds geometry coordinates xMin, xMax, yMin,
    ''' and yMax derived from geometry.GetBounds.</param>
    ''' <returns>Unknown CRS spatial reference object</returns>
    Public Function CreateUnknownSpatialRef(ByRef MinMaxValues As Collection _
    ) As ESRI.ArcGIS.Geometry.ISpatialReference
        ' Builds a fresh unknown coordinate system for each call and sets only its domain, widened
        ' from the supplied bounds. On any error it logs and returns Nothing.
        Try
            'Init
            m_CLogMessage.CallingFunction = "solbeZa.CreateUnknownSpatialRef"
            m_CLogMessage.LogMessageNew("Entering")

            'Get vars
            Dim xMin As Double = MinMaxValues.Item(1)
            ' Values are read by one-based position from the VB Collection, so the caller must add
            ' them in the order xMin, xMax, yMin, yMax. A collection with fewer than four items
            ' throws here and the method returns Nothing.
            Dim xMax As Double = MinMaxValues.Item(2)
            Dim yMin As Double = MinMaxValues.Item(3)
            Dim yMax As Double = MinMaxValues.Item(4)

            'Set domain
            Dim xPad As Double = xMax - xMin
            ' The pad on each side equals the full width or height. The domain is therefore three
            ' times the extent and centered on it: xMin 100 and xMax 200 give a pad of 100 and an
            ' X domain from 0 to 300. A zero width gives a zero pad, so the domain equals the
            ' bounds on that axis.
            Dim yPad As Double = yMax - yMin
            Dim xDomainMin As Double = xMin - xPad
            Dim xDomainMax As Double = xMax + xPad
            Dim yDomainMin As Double = yMin - yPad
            Dim yDomainMax As Double = yMax + yPad

            'Create & return spatial reference
            Dim pUnknownSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
            pUnknownSpatRef = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass
            ' An unknown coordinate system has no units of its own, so the domain set here is its
            ' only configured property when returned.
            pUnknownSpatRef.SetDomain(xDomainMin, xDomainMax, yDomainMin, yDomainMax)
            CreateUnknownSpatialRef = pUnknownSpatRef
            m_CLogMessage.CallingFunction = "solbeZa.CreateUnknownSpatialRef"
            m_CLogMessage.LogMessageNew("Leaving")
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.CreateUnknownSpatialRef"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            CreateUnknownSpatialRef = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.CreateUnknownSpatialRef"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            CreateUnknownSpatialRef = Nothing
        End Try
    End Function
    Public Function CloneSpatialRef(ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geometry.ISpatialReference
        ' The reference is rebuilt rather than copied. The false origin, XY units and factory code
        ' are read from the input, a new object is made from the factory or as an unknown system,
        ' and those values are set on it. The result is a separate object from pSpatialRef. Any
        ' failure is logged and Nothing is returned.
        Try
            Dim intFactoryCode As Integer
            Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim pGeoCoordSys As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
            Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
            Dim pSpatRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
            Dim dblFalseX As Double
            Dim dblFalseY As Double
            Dim dblXYUnits As Double

            pSpatRefFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
            ' The values are read before the type test because all three branches reapply the same
            ' origin and units to the new object.
            pSpatialRef.GetFalseOriginAndUnits(dblFalseX, dblFalseY, dblXYUnits)
            intFactoryCode = pSpatialRef.FactoryCode
            ' The geographic test runs first. Any reference that is neither geographic nor
            ' projected falls to the last branch and becomes a new unknown coordinate system that
            ' keeps only the origin and units.
            If TypeOf (pSpatialRef) Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then
                ' Recreating from the factory code needs a code the factory recognizes. If it does
                ' not recognize the code, it raises a COM error, which is logged, and Nothing is
                ' returned.
                pGeoCoordSys = pSpatRefFact.CreateGeographicCoordinateSystem(intFactoryCode)
                pSpatRef = pGeoCoordSys
                pSpatRef.SetFalseOriginAndUnits(dblFalseX, dblFalseY, dblXYUnits)
            ElseIf TypeOf (pSpatialRef) Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                pProjCoordSys = pSpatRefFact.CreateProjectedCoordinateSystem(intFactoryCode)
                pSpatRef = pProjCoordSys
                pSpatRef.SetFalseOriginAndUnits(dblFalseX, dblFalseY, dblXYUnits)
            Else
                pSpatRef = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass
                pSpatRef.SetFalseOriginAndUnits(dblFalseX, dblFalseY, dblXYUnits)
            End If

            CloneSpatialRef = pSpatRef
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.CloneSpatialRef"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            CloneSpatialRef = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.CloneSpatialRef"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            CloneSpatialRef = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a new projected coordinate system built from one fixed factory code through a fresh
    ''' SpatialReferenceEnvironment on every call. It takes no inputs; a factory error is logged and
    ''' yields Nothing.
    ''' </summary>
    Public Function AlbersProjection() As ESRI.ArcGIS.Geometry.ISpatialReference
        'this is the Albers Conical Equal Area projection
        Dim pProjSpatRef As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
        Dim intFactoryCode As Integer

        Try
            pSpatRefFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
            intFactoryCode = 102003
            pProjSpatRef = pSpatRefFact.CreateProjectedCoordinateSystem(intFactoryCode)
            pSpatRef = pProjSpatRef
            AlbersProjection = pSpatRef
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.AlbersProjection"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            AlbersProjection = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.AlbersProjection"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            AlbersProjection = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result is the length of one arc-second of longitude along the parallel at the dataset's
    ''' central latitude, on a sphere whose radius is the datum's semi-major axis. If an exception
    ''' occurs, it is logged and the function returns 0.
    ''' </summary>
    Public Function ArcSecInMeters(ByRef pGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset) As Double
        'this function returns the distance in meters of an arc second given the location of the dataset pGeodataset
        'this function assumes that the spatial reference of the input dataset is a geographic or projected coordinate system
        Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pGeoCoordSys As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim dblLat As Double
        Dim dblAxis As Double
        Dim dblPi As Double
        Dim dblRad As Double
        Dim dblArcSecInMeters As Double
        Dim pDatum As ESRI.ArcGIS.Geometry.IDatum

        Try
            pEnvelope = pGeodataset.Extent
            pSpatRef = pGeodataset.SpatialReference
            If TypeOf (pSpatRef) Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then
                pGeoCoordSys = pSpatRef
                ' In the geographic branch the extent's Y values are taken directly as latitude
                ' degrees, and the midpoint is used. For example, YMin 40 and YMax 42 give a
                ' latitude of 41.
                dblLat = (pEnvelope.YMax + pEnvelope.YMin) / 2
            ElseIf TypeOf (pSpatRef) Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                pProjCoordSys = pSpatRef
                pGeoCoordSys = pProjCoordSys.GeographicCoordinateSystem
                ' In the projected branch the extent is viewed as an area. Its centroid is
                ' projected into the system returned by GeographicProjection, so the point's Y
                ' becomes a latitude in degrees.
                pArea = pEnvelope
                pPoint = pArea.Centroid
                pPoint.Project(GeographicProjection)
                dblLat = pPoint.Y
            End If
            ' The datum comes from the dataset's own geographic system (for a projected dataset,
            ' its underlying one), not from the system used to project the centroid.
            pDatum = pGeoCoordSys.Datum
            dblAxis = pDatum.Spheroid.SemiMajorAxis
            ' 4·atan(1) is π, so dblRad converts latitude from degrees to radians.
            dblPi = 4 * Math.Atan(1)
            dblRad = dblLat * dblPi / 180
            ' The formula is a·cos(lat)·(π/648000), the radian size of one arc-second. With a =
            ' 6378137 at latitude 0 this gives about 30.92 m; at latitude 60 the cosine of 0.5
            ' halves it to about 15.46 m.
            dblArcSecInMeters = dblAxis * Math.Cos(dblRad) * ((1 / 3600) * (dblPi / 180))
            ArcSecInMeters = dblArcSecInMeters
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ArcSecInMeters"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ArcSecInMeters"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the spatial reference object held by the focus map of the application's document. An
    ''' error is logged and returns Nothing.
    ''' </summary>
    Public Function GetFocusMapProjection(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Try
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            GetFocusMapProjection = pMap.SpatialReference
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetFocusMapProjection"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            GetFocusMapProjection = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetFocusMapProjection"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            GetFocusMapProjection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every layer of the focus map and takes the first valid feature layer. It asks
    ''' UTMProjection for a zone system fitted to that layer's feature class extent and assigns the
    ''' result as the map's spatial reference.
    ''' </summary>
    Public Sub SetFocusMapProjection(ByRef pApp As ESRI.ArcGIS.Framework.IApplication)
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pEnumLayer As ESRI.ArcGIS.Carto.IEnumLayer

        Try
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            ' A Nothing UID asks for layers of every type, and True makes the enumeration recurse
            ' into group layers, so nested feature layers are also found.
            pEnumLayer = pMap.Layers(Nothing, True)
            pLayer = pEnumLayer.Next
            Do While Not pLayer Is Nothing
                ' Layers reporting Valid = False are skipped by jumping to the label that fetches
                ' the next layer.
                If pLayer.Valid = False Then
                    GoTo GetNextLayer
                ElseIf TypeOf (pLayer) Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                    pFeatureLayer = pLayer
                    pFeatureClass = pFeatureLayer.FeatureClass
                    ' The GoTo leaves the loop at the first match, so layers after it never
                    ' influence the projection.
                    GoTo AssignProjection
                End If
GetNextLayer:
                pLayer = pEnumLayer.Next
            Loop
AssignProjection:
            ' This point is reached both when the enumeration runs out and when the matching layer
            ' has no feature class. Either way the user gets a message and the map is left
            ' unchanged.
            If pFeatureClass Is Nothing Then
                MsgBox("No feature classes in the map!", MsgBoxStyle.Exclamation, "Focus Map Projection")
                Exit Sub
            End If
            pGeoDataset = pFeatureClass
            ' Whatever UTMProjection returns is assigned, including Nothing when the computed zone
            ' falls outside 1 to 60.
            pMap.SpatialReference = UTMProjection(pGeoDataset)
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.SetFocusMapProjection"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.SetFocusMapProjection"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns its results through the ByRef column count, row count and output extent. Counts are
    ''' whole cells, and the extent keeps the input's lower-left corner while shrinking so its width
    ''' and height are exact multiples of the cell size. Callers must pass a positive cell size.
    ''' After an exception the outputs keep whatever values they held.
    ''' </summary>
    Private Sub GetRowColGivenCell(ByRef dblOutputCellSize As Double, ByRef pCurrentExtent As ESRI.ArcGIS.Geometry.IEnvelope, ByRef intOutputColumns As Integer, ByRef intOutputRows As Integer, ByRef pOutputExtent As ESRI.ArcGIS.Geometry.IEnvelope)
        Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pLLpoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pURpoint As ESRI.ArcGIS.Geometry.IPoint

        Try
            With pCurrentExtent
                ' Int drops the partial cell. A width of 1005 with cell size 10 gives 100.5,
                ' stored as 100 columns; rows are derived the same way from the height.
                intOutputColumns = Int(((.XMax - .XMin) / dblOutputCellSize))
                intOutputRows = Int(((.YMax - .YMin) / dblOutputCellSize))
            End With
            pURpoint = New ESRI.ArcGIS.Geometry.PointClass
            pEnvelope = New ESRI.ArcGIS.Geometry.EnvelopeClass
            pLLpoint = pCurrentExtent.LowerLeft
            ' The upper-right corner is rebuilt from the counts. In the example above it becomes
            ' XMin + 1000, so the 5-unit remainder is trimmed from the right and top edges instead
            ' of being stretched over the cells.
            pURpoint.X = pLLpoint.X + intOutputColumns * dblOutputCellSize
            pURpoint.Y = pLLpoint.Y + intOutputRows * dblOutputCellSize
            pEnvelope.LowerLeft = pLLpoint
            pEnvelope.UpperRight = pURpoint
            pOutputExtent = pEnvelope
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetRowColGivenCell"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetRowColGivenCell"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A new geographic coordinate system object is created on each call, so callers such as
    ''' UTMProjection that call it repeatedly get distinct objects and compare them by Name rather
    ''' than by identity.
    ''' </summary>
    Public Function GeographicProjection() As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
        Dim pGeoCoordSys As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
        Dim intFactoryCode As Integer

        Try
            pSpatRefFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
            intFactoryCode = 4269 'NAD83 Geographic
            pGeoCoordSys = pSpatRefFact.CreateGeographicCoordinateSystem(intFactoryCode)
            pSpatRef = pGeoCoordSys
            GeographicProjection = pSpatRef
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GeographicProjection"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            GeographicProjection = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GeographicProjection"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            GeographicProjection = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Geographic systems report their angular unit name, and projected systems their linear unit
    ''' name. For any other reference the function is never assigned and returns Nothing, the same
    ''' value it returns after a logged error.
    ''' </summary>
    Public Function GetHorizontalUnits(ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference) As String
        Dim pGeoCoordSys As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pLinearUnit As ESRI.ArcGIS.Geometry.ILinearUnit
        Dim pAngularUnit As ESRI.ArcGIS.Geometry.IAngularUnit
        Try
            If TypeOf (pSpatialRef) Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then
                pGeoCoordSys = pSpatialRef
                pAngularUnit = pGeoCoordSys.CoordinateUnit
                GetHorizontalUnits = pAngularUnit.Name
            ElseIf TypeOf (pSpatialRef) Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                pProjCoordSys = pSpatialRef
                pLinearUnit = pProjCoordSys.CoordinateUnit
                GetHorizontalUnits = pLinearUnit.Name
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetHorizontalUnits"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            GetHorizontalUnits = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetHorizontalUnits"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            GetHorizontalUnits = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the raster named strDEMName under strDEMPath through CRaster and returns its projected
    ''' linear unit's conversion factor. A raster whose reference is not projected fails the cast to
    ''' IProjectedCoordinateSystem; that is logged and the function returns 0.
    ''' </summary>
    Public Function MetersPerUnit(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strDEMPath As String, ByRef strDEMName As String) As Double
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pLinearUnit As ESRI.ArcGIS.Geometry.ILinearUnit
        Dim dblMetersPerUnit As Double
        Dim clsRaster As CRaster

        Try
            clsRaster = New CRaster(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pRasterDataset = clsRaster.OpenRasterDataset(strDEMPath, strDEMName)
            pGeoDataset = pRasterDataset
            pSpatRef = pGeoDataset.SpatialReference
            pProjCoordSys = pSpatRef
            pLinearUnit = pProjCoordSys.CoordinateUnit
            dblMetersPerUnit = pLinearUnit.ConversionFactor
            MetersPerUnit = dblMetersPerUnit
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.MetersPerUnit"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.MetersPerUnit"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Function
    ''' <summary>
    ''' Finds the layer by name through CLayer, treats it as a geodataset and returns feet per
    ''' coordinate unit from its projected system's linear unit. A missing layer, or a reference
    ''' that is not projected, throws; the error is logged and the function returns 0.
    ''' </summary>
    Public Function FeetPerUnit(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef strLayerName As String, ByRef strRegionPath As String) As Double
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pLinearUnit As ESRI.ArcGIS.Geometry.ILinearUnit
        Dim dblMetersPerUnit As Double
        Dim dblFeetPerUnit As Double
        Dim clsLayer As CLayer

        Try
            clsLayer = New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pLayer = clsLayer.FindLayerByName(pApp, strLayerName)
            pGeoDataset = pLayer
            pSpatRef = pGeoDataset.SpatialReference
            pProjCoordSys = pSpatRef
            pLinearUnit = pProjCoordSys.CoordinateUnit
            dblMetersPerUnit = pLinearUnit.MetersPerUnit
            ' 3.28 is the approximate number of feet in a meter. A meter-based system returns
            ' 3.28, and a unit of 0.3048 meters returns about 0.9997.
            dblFeetPerUnit = dblMetersPerUnit * 3.28
            FeetPerUnit = dblFeetPerUnit
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.FeetPerUnit"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.FeetPerUnit"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Function


    ''' <summary>
    ''' Zones 1 through 60 map to factory code 32600 plus the zone, so zone 18 gives 32618. Any
    ''' other value, including 0 and 61, gets the sentinel -9999.
    ''' </summary>
    Public Function UTMProjectionByZoneNorth(ByVal intUTMZone As Integer) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim intFactoryCode As Integer

        Try
            Select Case intUTMZone
                Case 1 : intFactoryCode = 32601
                Case 2 : intFactoryCode = 32602
                Case 3 : intFactoryCode = 32603
                Case 4 : intFactoryCode = 32604
                Case 5 : intFactoryCode = 32605
                Case 6 : intFactoryCode = 32606
                Case 7 : intFactoryCode = 32607
                Case 8 : intFactoryCode = 32608
                Case 9 : intFactoryCode = 32609
                Case 10 : intFactoryCode = 32610
                Case 11 : intFactoryCode = 32611
                Case 12 : intFactoryCode = 32612
                Case 13 : intFactoryCode = 32613
                Case 14 : intFactoryCode = 32614
                Case 15 : intFactoryCode = 32615
                Case 16 : intFactoryCode = 32616
                Case 17 : intFactoryCode = 32617
                Case 18 : intFactoryCode = 32618
                Case 19 : intFactoryCode = 32619
                Case 20 : intFactoryCode = 32620
                Case 21 : intFactoryCode = 32621
                Case 22 : intFactoryCode = 32622
                Case 23 : intFactoryCode = 32623
                Case 24 : intFactoryCode = 32624
                Case 25 : intFactoryCode = 32625
                Case 26 : intFactoryCode = 32626
                Case 27 : intFactoryCode = 32627
                Case 28 : intFactoryCode = 32628
                Case 29 : intFactoryCode = 32629
                Case 30 : intFactoryCode = 32630
                Case 31 : intFactoryCode = 32631
                Case 32 : intFactoryCode = 32632
                Case 33 : intFactoryCode = 32633
                Case 34 : intFactoryCode = 32634
                Case 35 : intFactoryCode = 32635
                Case 36 : intFactoryCode = 32636
                Case 37 : intFactoryCode = 32637
                Case 38 : intFactoryCode = 32638
                Case 39 : intFactoryCode = 32639
                Case 40 : intFactoryCode = 32640
                Case 41 : intFactoryCode = 32641
                Case 42 : intFactoryCode = 32642
                Case 43 : intFactoryCode = 32643
                Case 44 : intFactoryCode = 32644
                Case 45 : intFactoryCode = 32645
                Case 46 : intFactoryCode = 32646
                Case 47 : intFactoryCode = 32647
                Case 48 : intFactoryCode = 32648
                Case 49 : intFactoryCode = 32649
                Case 50 : intFactoryCode = 32650
                Case 51 : intFactoryCode = 32651
                Case 52 : intFactoryCode = 32652
                Case 53 : intFactoryCode = 32653
                Case 54 : intFactoryCode = 32654
                Case 55 : intFactoryCode = 32655
                Case 56 : intFactoryCode = 32656
                Case 57 : intFactoryCode = 32657
                Case 58 : intFactoryCode = 32658
                Case 59 : intFactoryCode = 32659
                Case 60 : intFactoryCode = 32660
                Case Else : intFactoryCode = -9999
            End Select

            ' The sentinel skips the factory entirely, so an out-of-range zone returns Nothing
            ' without raising or logging.
            If intFactoryCode <> -9999 Then
                pSpatRefFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
                pProjCoordSys = pSpatRefFact.CreateProjectedCoordinateSystem(intFactoryCode)
                pSpatRef = pProjCoordSys
                UTMProjectionByZoneNorth = pSpatRef
            Else
                UTMProjectionByZoneNorth = Nothing
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjectionByZoneNorth"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            UTMProjectionByZoneNorth = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjectionByZoneNorth"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            UTMProjectionByZoneNorth = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same zone range and -9999 sentinel as UTMProjectionByZoneNorth, but maps zone n to
    ''' factory code 32700 plus n, so zone 18 gives 32718.
    ''' </summary>
    Public Function UTMProjectionByZoneSouth(ByVal intUTMZone As Integer) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim intFactoryCode As Integer

        Try
            Select Case intUTMZone
                Case 1 : intFactoryCode = 32701
                Case 2 : intFactoryCode = 32702
                Case 3 : intFactoryCode = 32703
                Case 4 : intFactoryCode = 32704
                Case 5 : intFactoryCode = 32705
                Case 6 : intFactoryCode = 32706
                Case 7 : intFactoryCode = 32707
                Case 8 : intFactoryCode = 32708
                Case 9 : intFactoryCode = 32709
                Case 10 : intFactoryCode = 32710
                Case 11 : intFactoryCode = 32711
                Case 12 : intFactoryCode = 32712
                Case 13 : intFactoryCode = 32713
                Case 14 : intFactoryCode = 32714
                Case 15 : intFactoryCode = 32715
                Case 16 : intFactoryCode = 32716
                Case 17 : intFactoryCode = 32717
                Case 18 : intFactoryCode = 32718
                Case 19 : intFactoryCode = 32719
                Case 20 : intFactoryCode = 32720
                Case 21 : intFactoryCode = 32721
                Case 22 : intFactoryCode = 32722
                Case 23 : intFactoryCode = 32723
                Case 24 : intFactoryCode = 32724
                Case 25 : intFactoryCode = 32725
                Case 26 : intFactoryCode = 32726
                Case 27 : intFactoryCode = 32727
                Case 28 : intFactoryCode = 32728
                Case 29 : intFactoryCode = 32729
                Case 30 : intFactoryCode = 32730
                Case 31 : intFactoryCode = 32731
                Case 32 : intFactoryCode = 32732
                Case 33 : intFactoryCode = 32733
                Case 34 : intFactoryCode = 32734
                Case 35 : intFactoryCode = 32735
                Case 36 : intFactoryCode = 32736
                Case 37 : intFactoryCode = 32737
                Case 38 : intFactoryCode = 32738
                Case 39 : intFactoryCode = 32739
                Case 40 : intFactoryCode = 32740
                Case 41 : intFactoryCode = 32741
                Case 42 : intFactoryCode = 32742
                Case 43 : intFactoryCode = 32743
                Case 44 : intFactoryCode = 32744
                Case 45 : intFactoryCode = 32745
                Case 46 : intFactoryCode = 32746
                Case 47 : intFactoryCode = 32747
                Case 48 : intFactoryCode = 32748
                Case 49 : intFactoryCode = 32749
                Case 50 : intFactoryCode = 32750
                Case 51 : intFactoryCode = 32751
                Case 52 : intFactoryCode = 32752
                Case 53 : intFactoryCode = 32753
                Case 54 : intFactoryCode = 32754
                Case 55 : intFactoryCode = 32755
                Case 56 : intFactoryCode = 32756
                Case 57 : intFactoryCode = 32757
                Case 58 : intFactoryCode = 32758
                Case 59 : intFactoryCode = 32759
                Case 60 : intFactoryCode = 32760
                Case Else : intFactoryCode = -9999
            End Select

            If intFactoryCode <> -9999 Then
                pSpatRefFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
                pProjCoordSys = pSpatRefFact.CreateProjectedCoordinateSystem(intFactoryCode)
                pSpatRef = pProjCoordSys
                UTMProjectionByZoneSouth = pSpatRef
            Else
                UTMProjectionByZoneSouth = Nothing
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjectionByZoneSouth"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            UTMProjectionByZoneSouth = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjectionByZoneSouth"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            UTMProjectionByZoneSouth = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the midpoint of the dataset extent in geographic degrees and derives a six-degree zone
    ''' from its longitude. It returns the north or south zone system depending on the sign of its
    ''' latitude, and Nothing when the zone is out of range or an error occurs.
    ''' </summary>
    Public Function UTMProjection(ByRef pGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pLLpoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pURpoint As ESRI.ArcGIS.Geometry.IPoint
        Dim intZone As Integer
        Dim dblLat As Double
        Dim dblLon As Double

        Try
            pEnvelope = pGeodataset.Extent
            pLLpoint = pEnvelope.LowerLeft
            pURpoint = pEnvelope.UpperRight
            ' Corners whose reference name differs from GeographicProjection's are projected into
            ' it, including those in other geographic systems. Corners already in that system are
            ' used as they are.
            If pLLpoint.SpatialReference.Name <> GeographicProjection.Name Then
                pLLpoint.Project(GeographicProjection)
                pURpoint.Project(GeographicProjection)
            End If
            dblLon = (pLLpoint.X + pURpoint.X) / 2
            ' Zones are six degrees wide starting at -180. Longitude -75 gives 105/6 = 17.5,
            ' truncated to 17, plus 1, which is zone 18. Longitude -180 gives zone 1, 179.9 gives
            ' 60, and exactly 180 gives 61, which the zone methods reject with Nothing.
            intZone = CInt(Int((dblLon + 180) / 6) + 1)
            dblLat = (pLLpoint.Y + pURpoint.Y) / 2
            ' Only a strictly positive midpoint latitude selects the northern zone; a latitude of
            ' exactly 0 goes to the southern one.
            If dblLat > 0 Then
                UTMProjection = UTMProjectionByZoneNorth(intZone)
            Else
                UTMProjection = UTMProjectionByZoneSouth(intZone)
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjection"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            UTMProjection = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjection"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            UTMProjection = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The order of steps matters. The UTM system is chosen first, the extent polygon is projected
    ''' into it and written to the temporary shapefile, the local reference is dropped, the
    ''' shapefile's spatial reference is read back, and only then is the shapefile deleted.
    ''' </summary>
    Public Function UTMProjectionWithPrecision(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef strTempShpPath As String, ByRef strTempShpName As String) As ESRI.ArcGIS.Geometry.ISpatialReference
        'this function takes the bounding rectangle of the input dataset (already in the base WGS 1984 world geodetic and geographic coordinate system
        'but not in the correct projection), projects the rectangle into the appropriate UTM projection based on the lower left and upper right of the
        'rectangle, creates a shapefile that is a single rectangle, and extracts the spatial reference (with precision) of that shapefile

        Dim pProjSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pTempGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
        Dim pGeometryTools As CGeometry
        Dim clsGDB As CGDB

        Try
            clsGDB = New CGDB(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pGeometryTools = New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pProjSpatRef = UTMProjection(pGeodataset) 'pGeodataset already guaranteed to be in the WGS 1984 world geodetic system (unprojected)
            pEnvelope = pGeodataset.Extent
            pPolygon = pGeometryTools.EnvelopeToPolygon(pEnvelope)
            ' Only the polygon is projected; pGeodataset is not touched. The polygon then carries
            ' pProjSpatRef into GeometryToFClassSPREF, which without a geodatabase or dataset name
            ' builds a shapefile in the geometry's own reference.
            pPolygon.Project(pProjSpatRef)
            pGeometry = pPolygon
            pTempGeoDataset = GeometryToFClassSPREF(pApp, pGeometry, strTempShpPath, strTempShpName)
            ' The returned feature class is not used further, so its reference is cleared before
            ' the shapefile is reopened and later deleted.
            pTempGeoDataset = Nothing
            ' The reference read back from the shapefile carries whatever precision the shapefile
            ' was created with, which the bare pProjSpatRef from UTMProjection does not.
            UTMProjectionWithPrecision = GetSPRefofShapefile(strTempShpPath, strTempShpName)
            ' Deletion happens after the read; the returned spatial reference is an in-memory
            ' object.
            clsGDB.DeleteShapefile(pApp, strTempShpPath, strTempShpName)
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjectionWithPrecision"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            UTMProjectionWithPrecision = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.UTMProjectionWithPrecision"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            UTMProjectionWithPrecision = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Accepts the same -9999 sentinel as the UTM zone methods and returns Nothing for it without
    ''' calling the factory. Any other code goes to the factory, and a code it rejects is logged and
    ''' also yields Nothing.
    ''' </summary>
    Public Function ProjectionByCode(ByVal intProjectionCode As Integer) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSpatRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
        Dim pProjCoordSys As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Try

            If intProjectionCode <> -9999 Then
                pSpatRefFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
                pProjCoordSys = pSpatRefFact.CreateProjectedCoordinateSystem(intProjectionCode)
                pSpatRef = pProjCoordSys
                ProjectionByCode = pSpatRef
            Else
                ProjectionByCode = Nothing
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectionByCode"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            ProjectionByCode = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectionByCode"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            ProjectionByCode = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a new raster object around the input's bands, assigns the target reference, and sets
    ''' extent, rows and columns so each cell has the size dblCellSize. The result is returned as an
    ''' in-memory raster. Because dblCellSize is ByRef, the caller's variable is overwritten with
    ''' the derived size when blnSpecifyCellsize is False.
    ''' </summary>
    Public Function ProjectRaster(ByRef pInRaster As ESRI.ArcGIS.Geodatabase.IRaster, ByRef pTargetSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference, ByRef intResamplingType As Integer, ByRef blnSpecifyCellsize As Boolean, ByRef dblCellSize As Double) As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pInGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pInPCS As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pInGCS As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
        Dim pLinUnit As ESRI.ArcGIS.Geometry.ILinearUnit
        Dim dblLinUnits As Double
        Dim pAngUnit As ESRI.ArcGIS.Geometry.IAngularUnit
        Dim pInSR As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pRasterBandCol As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim dblInRasterRes As Double 'cell size in linear units
        Dim pOutRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim dblOutputCellSize As Double
        Dim dblOutputCellSizeInMeters As Double
        Dim intOutputColumns As Integer
        Dim intOutputRows As Integer
        Dim pCurrentExtent As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pOutputExtent As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pOutRasterProp As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pInRasterProp As ESRI.ArcGIS.DataSourcesRaster.IRasterProps

        Try
            'Get cell size and output SR
            If blnSpecifyCellsize = True Then
                ' A caller-specified size must be positive; otherwise the user is told and Nothing
                ' is returned before any raster is built.
                If dblCellSize <= 0 Then
                    MsgBox("Cellsize must be greater than zero")
                    Return Nothing
                End If
            Else
                'get the cell size of the input raster
                pInRasterProp = pInRaster
                dblInRasterRes = pInRasterProp.MeanCellSize.Y  ' mean cell width in linear units of the coordinate system
                pInGeoDS = pInRaster
                pInSR = pInGeoDS.SpatialReference
                If TypeOf (pInSR) Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then
                    'input raster has a geographic coordinate system, so convert angular units to meters
                    pInGCS = pInSR
                    pAngUnit = pInGCS.CoordinateUnit
                    ' A geographic cell size in degrees times 3600 gives arc-seconds, and
                    ' ArcSecInMeters turns those into meters at the dataset's latitude. A
                    ' 0.000277778-degree cell (one arc-second) at the equator becomes about 30.9
                    ' m.
                    dblOutputCellSizeInMeters = dblInRasterRes * 3600 * ArcSecInMeters(pInGeoDS)
                ElseIf TypeOf (pInSR) Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                    'input raster already has a projected coordinate system
                    pInPCS = pInSR
                    pLinUnit = pInPCS.CoordinateUnit
                    dblLinUnits = pLinUnit.MetersPerUnit
                    ' A projected cell size is scaled by meters per unit. A 10-foot cell with
                    ' 0.3048 meters per unit becomes 3.048 m.
                    dblOutputCellSizeInMeters = dblInRasterRes * dblLinUnits
                Else
                    MsgBox("Can not determine coordinate system of input raster", MsgBoxStyle.Exclamation, "ProjectRaster")
                    Return Nothing
                End If
                ' The derived meter value replaces the caller's dblCellSize and is used below as
                ' the cell size in the units of the target reference's extent.
                dblCellSize = dblOutputCellSizeInMeters
            End If

            'Project
            pRasterBandCol = New ESRI.ArcGIS.DataSourcesRaster.RasterClass
            ' The input bands are appended to a new RasterClass, so the properties set below
            ' change the new raster object and not the input.
            pRasterBandCol.AppendBands(pInRaster)
            pOutRaster = pRasterBandCol
            ' The integer is passed straight through as the resample method, relying on the
            ' implicit conversion allowed by Option Strict Off, so it must be a valid resampling
            ' value.
            pOutRaster.ResampleMethod = intResamplingType
            pOutRasterProp = pRasterBandCol
            ' The spatial reference is set before the extent is read, so pCurrentExtent is
            ' expressed in the target system and GetRowColGivenCell divides target-unit distances
            ' by the cell size.
            pOutRasterProp.SpatialReference = pTargetSpatialRef
            pCurrentExtent = pOutRasterProp.Extent
            GetRowColGivenCell(dblCellSize, pCurrentExtent, intOutputColumns, intOutputRows, pOutputExtent)
            With pOutRasterProp
                ' Extent, height and width are set together from GetRowColGivenCell's outputs, so
                ' extent width divided by column count equals the requested cell size exactly.
                .Extent = pOutputExtent
                .Height = intOutputRows
                .Width = intOutputColumns
            End With
            ProjectRaster = pOutRaster
            'Get cell size
            pOutRasterProp = pOutRaster
            dblOutputCellSize = pOutRasterProp.MeanCellSize.Y 'cell width in linear units of the coordinate system
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectRaster"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            Return Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectRaster"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Projects the caller's geometry in place and then simplifies it through CGeometry. A Nothing
    ''' geometry is silently ignored, and errors are logged without being rethrown.
    ''' </summary>
    Public Sub ProjectVector(ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference)
        Dim blnSimplified As Boolean
        Dim pGeometryTools As CGeometry

        Try
            pGeometryTools = New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            If Not pGeometry Is Nothing Then
                pGeometry.Project(pSpatialRef)
                pGeometryTools.SimplifyNorbelor(pGeometry, False, blnSimplified, False)
                ' Snapping to the spatial reference grid runs only when SimplifyNorbelor reports,
                ' through blnSimplified, that it did not simplify.
                If Not blnSimplified Then
                    pGeometry.SnapToSpatialReference()
                End If
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectVector"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectVector"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Sub

    Public Sub ProjectFClass(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pOutSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal scInputs As System.Collections.Specialized.StringCollection, ByVal blnInputIsGDB As Boolean, ByVal blnOutputIsGDB As Boolean)
        'this projects all features from the input feature class (which can be geodatabase feature class or shapefile)
        'to the file location and feature class name defined by scInputs.  The spatial reference of the output
        'feature class is given by pOutSpatialRef.  The output fclass is of the same type as the input (GDB or shapefile) which is
        'implied by the Feature Dataset (GDB: Y, Shapefile: N) 
        Dim pInFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pOutFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pInFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pInFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pOutFeature As ESRI.ArcGIS.Geodatabase.IFeatureBuffer
        Dim pOutFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pInFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pOutFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit
        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        Dim pOutField As ESRI.ArcGIS.Geodatabase.IField
        Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
        Dim pOutClassGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pGeoDef As ESRI.ArcGIS.Geodatabase.IGeometryDef
        Dim pGeoDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit
        Dim clsGDBApp As CGDB
        Dim strInPath As String
        Dim strInFClass As String
        Dim strInFClassPath As String
        Dim strOutPath As String
        Dim strOutFClass As String
        Dim strOutFClassPath As String
        Dim strInGDB As String
        Dim strOutGDB As String
        Dim strOutDS As String
        Dim strFieldName As String
        Dim intOutFieldIndex As Integer
        Dim ValueFound As Object
        Dim intErrTracker As Integer

        Try
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectFClass"
            m_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1
            ' scInputs must hold seven strings in this order: input folder, input geodatabase,
            ' input class, output folder, output geodatabase, output dataset and output class. A
            ' shorter collection throws while intErrTracker is 1. The geodatabase entries are read
            ' even for shapefiles.
            With scInputs
                strInPath = .Item(0)
                strInGDB = .Item(1)
                strInFClass = .Item(2)
                strOutPath = .Item(3)
                strOutGDB = .Item(4)
                strOutDS = .Item(5)
                strOutFClass = .Item(6)
            End With
            intErrTracker = 2


            ' The folder and geodatabase names are joined with a backslash to form the full paths
            ' used for the same-class check and for opening the input geodatabase class.
            strInFClassPath = strInPath & "\" & strInGDB
            strOutFClassPath = strOutPath & "\" & strOutGDB
            ' When both sides are geodatabases and the path and class name match, the GoTo jumps
            ' to the label at the end of the Try block and nothing is copied. Finally still runs,
            ' but both cursors are Nothing at that point.
            If blnInputIsGDB And blnOutputIsGDB Then
                ' Class names are compared ignoring case, as CreateGDBFClass does when it removes
                ' a same-named class.
                If strInFClassPath = strOutFClassPath And UCase(strInFClass) = UCase(strOutFClass) Then GoTo EndProjectFClass
            End If
            intErrTracker = 3
            clsGDBApp = New CGDB(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' For geodatabase output the caller's pOutSpatialRef is replaced, through ByRef, by
            ' the output feature dataset's reference, so the new class matches its dataset. For
            ' shapefile output the passed reference is used unchanged.
            If blnOutputIsGDB Then
                pGeoDS = clsGDBApp.OpenFeatureDataset(strOutPath, strOutGDB, strOutDS)
                pOutSpatialRef = pGeoDS.SpatialReference
            End If
            intErrTracker = 4
            If blnInputIsGDB Then
                pInFeatureClass = clsGDBApp.OpenGDBFClass(strInFClassPath, strInFClass)
            Else
                pInFeatureClass = clsGDBApp.OpenFClassFromShapefile(strInPath, strInFClass)
            End If
            intErrTracker = 5
            'Setup output fields
            pInFields = pInFeatureClass.Fields
            pFields = New ESRI.ArcGIS.Geodatabase.Fields
            pOutFields = pFields
            'copy fields from input - remove the shape field
            pOutFields.FieldCount = pInFields.FieldCount - 1
            intErrTracker = 6
            'create geodef
            pGeoDef = New ESRI.ArcGIS.Geodatabase.GeometryDef
            pGeoDefEdit = pGeoDef
            With pGeoDefEdit
                ' The geometry type is copied from the input, but M and Z are switched off, so
                ' every output geometry is two-dimensional.
                .GeometryType = pInFeatureClass.ShapeType
                .HasM = False
                .HasZ = False
                .SpatialReference = pOutSpatialRef
            End With

            pOutField = New ESRI.ArcGIS.Geodatabase.Field
            pFieldEdit = pOutField
            With pFieldEdit
                ' The output geometry field is always named "Shape", whatever the input's shape
                ' field is called.
                .Name = "Shape"
                .AliasName = "Geometry"
                .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
                .GeometryDef = pGeoDef
            End With
            'add the geometry field
            pOutFields.Field(0) = pOutField
            intErrTracker = 7
            ' Attribute slots start at 1 because slot 0 already holds the Shape field.
            intOutFieldIndex = 1
            For lngIndex As Integer = 0 To pInFields.FieldCount - 1
                intErrTracker = 8
                pField = pInFields.Field(lngIndex)
                ' OID fields are left out because the output class is created by CGDB from this
                ' field list without one, and geometry is left out because Shape was already
                ' added.
                If pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry And
                    pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then
                    intErrTracker = 9
                    pOutField = New ESRI.ArcGIS.Geodatabase.Field
                    pFieldEdit = pOutField
                    With pFieldEdit
                        intErrTracker = 10
                        ' Editable is copied along with the other properties, so non-editable
                        ' input fields still get output columns, though their values are never
                        ' copied in the loop below.
                        .Editable = pField.Editable
                        .Length = pField.Length
                        .Name = pField.Name
                        .Precision = pField.Precision
                        .Scale = pField.Scale
                        .Type = pField.Type
                        .IsNullable = pField.IsNullable
                    End With
                    intErrTracker = 11
                    pOutFields.Field(intOutFieldIndex) = pOutField
                    intOutFieldIndex = intOutFieldIndex + 1
                End If
            Next
            intErrTracker = 12
            'create the output feature class
            If blnOutputIsGDB Then
                pOutFeatureClass = clsGDBApp.CreateGDBFClass(pApp, strOutPath, strOutGDB, strOutDS, strOutFClass, pFields)
            Else
                pOutFeatureClass = clsGDBApp.CreateShapefile(pApp, strOutPath, strOutFClass, pFields)
            End If
            intErrTracker = 13
            'create a cursor to insert new features
            pOutFeatureCursor = pOutFeatureClass.Insert(True)
            'create a feature buffer to store geometry and attributes
            pOutFeature = pOutFeatureClass.CreateFeatureBuffer

            'create a cursor to store geometry and attributes from input fclass
            intErrTracker = 14
            ' A Nothing filter returns every feature. True makes the cursor recycling, so each
            ' NextFeature may reuse the same feature object, and nothing from it is kept between
            ' iterations.
            pInFeatureCursor = pInFeatureClass.Search(Nothing, True)
            pInFeature = pInFeatureCursor.NextFeature
            Do While Not pInFeature Is Nothing
                'copy the geometry from the input fclass and process it - should work for poly, points, lines
                intErrTracker = 15

                ' ShapeCopy gives an independent geometry, so the in-place projection in
                ' ProjectVector does not alter the input feature.
                pOutClassGeometry = pInFeature.ShapeCopy

                'project the geometry from the input fclass to the output fclass
                ProjectVector(pOutClassGeometry, pOutSpatialRef)


                ' If ProjectVector logged an error instead of projecting, the geometry is stored
                ' here unprojected.
                pOutFeature.Shape = pOutClassGeometry 'store the projected geometry in the output fclass
                'copy the attributes
                intErrTracker = 16
                For lngIndex As Integer = 0 To pInFields.FieldCount - 1
                    intErrTracker = 17
                    ' Only editable, non-geometry, non-OID fields are copied. Values of
                    ' non-editable fields stay at the buffer's initial value.
                    If pInFields.Field(lngIndex).Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry And
                        pInFields.Field(lngIndex).Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID And
                        pInFields.Field(lngIndex).Editable Then
                        intErrTracker = 18
                        ValueFound = pInFeature.Value(lngIndex)
                        strFieldName = pInFields.Field(lngIndex).Name
                        intErrTracker = 19
                        ' The output position is looked up by name because positions differ
                        ' between the two classes: Shape moves to slot 0 and the input OID is
                        ' dropped.
                        intOutFieldIndex = pOutFeature.Fields.FindField(strFieldName)
                        pOutFeature.Value(intOutFieldIndex) = ValueFound
                    End If
                Next
                intErrTracker = 20
                ' InsertFeature takes the buffer's current contents, so the buffer can be
                ' overwritten for the next feature.
                pOutFeatureCursor.InsertFeature(pOutFeature)
                pInFeature = pInFeatureCursor.NextFeature
            Loop
            intErrTracker = 21
            ' Flush writes any features still held by the buffered cursor after the last insert.
            ' It runs on success, when intErrTracker ends at 22, so the Flush in Finally does not
            ' repeat it.
            pOutFeatureCursor.Flush()
            intErrTracker = 22
' The label sits at the end of the Try block, so the same-class skip leaves without running any
' copy step.
EndProjectFClass:
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectFClass"
            ' intErrTracker records the last step reached: 1 to 2 while reading inputs, 12 during
            ' class creation, and 15 to 20 inside the copy loop.
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message & ": intErrTracker = " & intErrTracker)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectFClass"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message & ": intErrTracker = " & intErrTracker)
        Finally
            ' After an error in the copy loop the insert cursor still holds the features copied so
            ' far, and they are written. Both cursors are then released on every path, so neither
            ' class stays locked.
            If intErrTracker >= 15 And intErrTracker <= 20 Then pOutFeatureCursor.Flush()
            If pInFeatureCursor IsNot Nothing AndAlso Marshal.IsComObject(pInFeatureCursor) Then Marshal.ReleaseComObject(pInFeatureCursor)
            If pOutFeatureCursor IsNot Nothing AndAlso Marshal.IsComObject(pOutFeatureCursor) Then Marshal.ReleaseComObject(pOutFeatureCursor)
        End Try

    End Sub
    ''' <summary>
    ''' Follows the same temporary shapefile round trip as UTMProjectionWithPrecision, but the
    ''' extent polygon is not projected. The shapefile, and so the returned reference, takes
    ''' whatever reference the polygon from EnvelopeToPolygon carries. It therefore works for any
    ''' IGeoDataset, raster or vector.
    ''' </summary>
    Public Function GetRasterProjectionWithPrecision(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef strTempShpPath As String, ByRef strTempShpName As String) As ESRI.ArcGIS.Geometry.ISpatialReference
        'this function takes an IGeoDataset object that may be either a raster DEM or a vector feature class.  The bounding
        'rectangle (ENVELOPE) of the input dataset is converted to a POLYGON geometry object, a shapefile with that
        'bounding rectangle is created, and the projection and precision stored in the shapefile are then extracted
        'and returned as an object variable to a call process.

        Dim pTempGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
        Dim pProjSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pGeometryTools As CGeometry
        Dim clsGDB As CGDB

        Try
            clsGDB = New CGDB(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pGeometryTools = New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pProjSpatRef = pGeodataset.SpatialReference
            pEnvelope = pGeodataset.Extent
            pPolygon = pGeometryTools.EnvelopeToPolygon(pEnvelope)
            pGeometry = pPolygon
            ' No geodatabase or dataset name is passed, so GeometryToFClassSPREF writes a
            ' shapefile in the polygon's own reference.
            pTempGeoDataset = GeometryToFClassSPREF(pApp, pGeometry, strTempShpPath, strTempShpName)
            pTempGeoDataset = Nothing
            GetRasterProjectionWithPrecision = GetSPRefofShapefile(strTempShpPath, strTempShpName)
            ' The shapefile is deleted only after its reference has been read, and the returned
            ' object stays usable afterward.
            clsGDB.DeleteShapefile(pApp, strTempShpPath, strTempShpName)
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetRasterProjectionWithPrecision"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            GetRasterProjectionWithPrecision = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetRasterProjectionWithPrecision"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            GetRasterProjectionWithPrecision = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one geometry as the only feature of a newly created shapefile or geodatabase class
    ''' and returns that class. The output format is chosen by whether strGDBName is empty, and the
    ''' spatial reference by whether strDatasetName is empty.
    ''' </summary>
    Public Function GeometryToFClassSPREF(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByRef strPath As String, ByRef strFClassName As String, Optional ByRef strGDBName As String = "", Optional ByRef strDatasetName As String = "", Optional ByRef blnHasM As Boolean = False, Optional ByRef blnHasZ As Boolean = False) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        'this function works if the spatial reference of pGeometry already is the same as the output feature class
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pClone As ESRI.ArcGIS.esriSystem.IClone
        Dim pNewGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pGeoDB As CGDB
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

        Try
            pGeoDB = New CGDB(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' With no dataset name the class takes the geometry's own reference, and the geometry
            ' is not projected.
            If strDatasetName = "" Then
                pSpatialRef = pGeometry.SpatialReference 'this is to create a shapefile
            ElseIf strGDBName <> "" Then 'get spatial reference from feature dataset in case class is stand alone or in a feature dataset
                pFeatDataset = pGeoDB.OpenFeatureDataset(strPath, strGDBName, strDatasetName)
                pGeoDataset = pFeatDataset
                pSpatialRef = pGeoDataset.SpatialReference
                pGeometry.Project(pSpatialRef)
            End If
            ' The field list is built by CGDB from the chosen reference, the geometry type
            ' converted to an integer, and the M and Z flags.
            pFields = pGeoDB.SetupFieldsNoAttributes(pApp, pSpatialRef, CInt(pGeometry.GeometryType), blnHasM, blnHasZ)
            ' An empty geodatabase name creates a shapefile named strFClassName in strPath;
            ' otherwise a class is created in the named geodatabase and dataset.
            If strGDBName = "" Then
                pFeatureClass = pGeoDB.CreateShapefile(pApp, strPath, strFClassName, pFields)
            Else
                pFeatureClass = pGeoDB.CreateGDBFClass(pApp, strPath, strGDBName, strDatasetName, strFClassName, pFields)
            End If
            pClone = pGeometry
            ' The feature is given a clone, so it does not hold the caller's geometry instance.
            pNewGeometry = pClone.Clone
            'create the geometry
            pFeature = pFeatureClass.CreateFeature
            pFeature.Shape = pNewGeometry
            ' Store writes the single feature before the class is returned; on any error Nothing
            ' is returned instead.
            pFeature.Store()
            GeometryToFClassSPREF = pFeatureClass
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GeometryToFClassSPREF"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            GeometryToFClassSPREF = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GeometryToFClassSPREF"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            GeometryToFClassSPREF = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens the shapefile's feature class through CGDB and returns only its spatial reference
    ''' object. Any failure, including a missing file, is logged and returns Nothing.
    ''' </summary>
    Public Function GetSPRefofShapefile(ByRef strPath As String, ByRef strShpName As String) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pShpGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pShpSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim clsGDBApp As CGDB
        Try
            clsGDBApp = New CGDB(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            pShpGeoDS = clsGDBApp.OpenFClassFromShapefile(strPath, strShpName)
            pShpSpatRef = pShpGeoDS.SpatialReference
            pShpGeoDS = Nothing
            GetSPRefofShapefile = pShpSpatRef
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetSPRefofShapefile"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
            GetSPRefofShapefile = Nothing
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.GetSPRefofShapefile"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
            GetSPRefofShapefile = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Two geographic systems match when their names are equal and their XY precision is equal. Two
    ''' projected systems match when IsEqualNoNames holds and their XY precision is equal. Any other
    ''' pairing, such as mixed or unknown systems, returns False.
    ''' </summary>
    Public Function AreSPRefsTheSame(ByRef pSpatialRef1 As ESRI.ArcGIS.Geometry.ISpatialReference2, ByRef pSpatialRef2 As ESRI.ArcGIS.Geometry.ISpatialReference2) As Boolean
        Dim pPrj1 As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem2
        Dim pPrj2 As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem2

        Try
            ' The result is set to False first, so an exception caught below leaves the function
            ' returning False.
            AreSPRefsTheSame = False

            If TypeOf (pSpatialRef1) Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem And _
            TypeOf (pSpatialRef2) Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then 'these are not the same objects, but are pointers to the projection WKS file
                ' Geographic systems are compared by name only, so two systems with the same name
                ' but different parameters still pass this step.
                If pSpatialRef1.Name = pSpatialRef2.Name Then
                    AreSPRefsTheSame = pSpatialRef1.IsXYPrecisionEqual(pSpatialRef2)
                Else
                    AreSPRefsTheSame = False
                End If
            ElseIf TypeOf (pSpatialRef1) Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem And _
            TypeOf (pSpatialRef2) Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                pPrj1 = pSpatialRef1
                pPrj2 = pSpatialRef2
                ' IsEqualNoNames compares the projection definitions while ignoring their names,
                ' so renamed copies of the same projection can still match.
                If pPrj1.IsEqualNoNames(pPrj2) Then
                    ' Even equal projections return False if their XY precision differs, so a
                    ' reference rebuilt without the stored precision will not match one read from
                    ' a shapefile.
                    AreSPRefsTheSame = pSpatialRef1.IsXYPrecisionEqual(pSpatialRef2)
                Else
                    AreSPRefsTheSame = False
                End If
            Else
                AreSPRefsTheSame = False
            End If
        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.AreSPRefsTheSame"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString & ", " & err.Message)
        Catch err As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.AreSPRefsTheSame"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try
    End Function

End Class
