' Manages layers in the ArcMap document reached through an IApplication or IMxDocument: it adds
' feature and raster layers with fixed renderers, finds layers by name or data path, deletes them,
' lists layer names filtered by type and geometry, and switches whether feature layers are
' selectable. DisplayBasins, DisplayFloodplain and DisplayShorelines call DeleteLayer before
' adding, so a repeat call replaces a same-named layer, and AddFeatureLayer does the same through
' FindLayerByName. Group layers are searched by FindLayerInGroup and GroupLayerNames, which
' recurse through new CLayer instances built from the shared logger's settings. Every method but
' the constructor catches its own exceptions, logs them through m_CLogMessage, and returns Nothing
' or 0, or simply ends, instead of rethrowing.
Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' The Guid attribute fixes the class's COM identifier instead of leaving it to be generated, so
''' changing it changes the identity COM clients see.
''' </summary>
<Guid("063dcab8-c31c-4e4b-a3fe-d74e574ba9c4")> _
Public Class CLayer
    ''' <summary>
    ''' Single logger shared by every method. Each catch block overwrites CallingFunction before
    ''' logging, so the value left behind names the last method that logged. Helper objects
    ''' (CRaster, CGraphics, CGDB and nested CLayer instances) are constructed from its current
    ''' CallingFunction, LogCategory and LogPath.
    ''' </summary>
    Private m_CLogMessage As CLogMessage
    ''' <summary>
    ''' LayerNames and GroupLayerNames match on these values.
    ''' </summary>
    Public Enum LayerType
        All = 0          'Brings back All Layers
        FeatureLayer = 1 'Brings back only feature layers
        RasterLayer = 2  'Brings back only raster layers
        CADLayer = 3     'Brings back only CAD Layers
        CADFeatureLayer = 4 'Brings back CAD feature layers
        TINLayer = 5      'Brings back TIN layers
    End Enum
    ''' <summary>
    ''' Only Point, Polyline and Polygon change what LayerNames filters on; All, None and any other
    ''' value fall into its Case Else and become esriGeometryAny, which applies no geometry filter.
    ''' </summary>
    Public Enum FeatureGeometry
        All = 0     'Brings back all feature data layer geometries
        Point = 1   'Brings back only point data feature data layer geometries
        Polyline = 2 'Brings back only polyline data feature data layer geometries
        Polygon = 3 'Brings back only polygon data feature data layer geometries
        None = 5    'Brings back only feature data layers with NO geometry
    End Enum

    ''' <summary>
    ''' DisplaySelectedFLayer compares its strFeatureClass argument with these three names to pick a
    ''' colour and, for m_strSelRivFITName, a hatched fill instead of a plain line.
    ''' </summary>
    Private Const m_strSelReachesName As String = "ChosenReaches"
    Private Const m_strSelShoreName As String = "ChosenShorelines"
    Private Const m_strSelRivFITName As String = "FITRiv"

    ''' <summary>
    ''' Fixed layer name that DisplayFloodplain deletes and then reuses, whatever feature class it
    ''' displays.
    ''' </summary>
    Private Const m_strBoundaryPolygon As String = "BoundaryPolygon"
    ''' <summary>
    ''' Fixed layer name DisplayDEM gives its raster layer; strGridName only selects which dataset
    ''' is opened.
    ''' </summary>
    Private Const m_strRegionDEM As String = "RegionDEM"
    ''' <summary>
    ''' Attribute field whose values become the unique-value keys in DisplayBasins; on a class
    ''' without it, FindField returns -1 and the first Value read fails.
    ''' </summary>
    Private Const m_strGridCode As String = "GRIDCODE"
    ''' <summary>
    ''' Used twice in DisplayBasins: as the renderer's ColorScheme and as the style gallery item
    ''' name searched for the random colour ramp.
    ''' </summary>
    Private Const m_strMutedPastels As String = "Muted Pastels"

    ''' <summary>
    ''' All three arguments go straight to the logger; no map or application is stored, so each
    ''' method takes its own pApp or pMxDoc.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, _
                  ByVal logCategory As norbelorLogCategory, _
                  ByVal logPath As norbelorLogPath)
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

    ''' <summary>
    ''' Returns a new layer for pFeatureClass, named after its AliasName and added to the focus map
    ''' once every layer FindLayerByName matches under that name has been deleted. Returns Nothing
    ''' when an exception is caught and logged.
    ''' </summary>
    Public Function AddFeatureLayer(ByRef pApp As IApplication, ByRef pFeatureClass As IFeatureClass) As IFeatureLayer
        Dim pCurrLayer As ILayer
        Try
            Dim pMxDoc As IMxDocument
            Dim pFLayer As IFeatureLayer, pMap As IMap
            Dim blnNoExist As Boolean

            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap

            blnNoExist = False
            ' FindLayerByName returns only the first match, so the loop deletes and searches again
            ' until no layer with the alias is left; for example, two such layers take two
            ' deletions and a third search that returns Nothing.
            Do While (blnNoExist = False)
                pCurrLayer = FindLayerByName(pApp, pFeatureClass.AliasName)
                If pCurrLayer Is Nothing Then
                    blnNoExist = True
                Else
                    pMap.DeleteLayer(pCurrLayer)
                End If
            Loop

            pFLayer = New FeatureLayer

            pFLayer.FeatureClass = pFeatureClass
            pFLayer.Name = pFeatureClass.AliasName

            pMap.AddLayer(pFLayer)
            pMxDoc.UpdateContents()
            ' Redraws only the new layer in the geography phase rather than the whole view;
            ' UpdateContents above refreshes the table of contents.
            pMxDoc.ActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeography, pFLayer, Nothing)
            Application.DoEvents()
            Return pFLayer
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.AddFeatureLayer"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)
            Return Nothing
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.AddFeatureLayer"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps pAddRaster in a new raster layer named strRasterLayerName and adds it to the focus
    ''' map. No existing layer is removed first, so repeated calls add further layers with the same
    ''' name. Failures are only logged, and the caller gets no result.
    ''' </summary>
    Public Sub AddRasterLayer(ByRef pApp As IApplication, ByRef pAddRaster As IRaster, ByRef strRasterLayerName As String)
        Try
            Dim pRLayer As IRasterLayer
            pRLayer = New RasterLayer
            pRLayer.CreateFromRaster(pAddRaster)
            pRLayer.Name = strRasterLayerName

            'Add the GRID to the map 
            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pRLayer)

            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pRLayer, Nothing)
            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.AddRasterLayer"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.AddRasterLayer"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes matching layers from all maps in the document, not only the focus map. Feature
    ''' layers match when Name equals strLayerName, and raster layers when FilePath equals
    ''' strRasterPath, both compared after UCase. DeleteLayerByPath and the Display methods pass ""
    ''' for the criterion they do not use. Each matched layer is hidden, refreshed, disconnected
    ''' from its data and deleted. intErrTracker records the last step reached and is written to the
    ''' log if an exception is caught.
    ''' </summary>
    Public Sub DeleteLayer(ByRef pApp As IApplication, ByRef strLayerName As String, ByRef strRasterPath As String)
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1
            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pCurrLayer As ILayer, pMap As IMap, pEnumLayer As IEnumLayer, pRasterLayer As IRasterLayer
            Dim pGroupLayer As ICompositeLayer, pLayer As ILayer, pDataLayer As IDataLayer2
            Dim pFeatureLayer As IFeatureLayer, pMaps As IMaps, pFClass As IFeatureClass
            Dim intIndex1 As Integer, intIndex3 As Integer

            'Go through each of the maps in ArcMap
            pMaps = pMxDoc.Maps
            intErrTracker = 2
            ' Maps with no layers are skipped before an enumerator is requested.
            For intIndex1 = 0 To pMaps.Count - 1

                'Get each map
                intErrTracker = 3
                pMap = pMaps.Item(intIndex1)
                If pMap.LayerCount = 0 Then Continue For

                'Get enumerated list of layers and go through the list
                intErrTracker = 4
                ' Passing True makes the enumerator recursive, so layers inside group layers are
                ' returned as well as the groups themselves; a group's members can therefore be
                ' examined both by the composite branch below and on their own.
                pEnumLayer = pMap.Layers(Nothing, True)
                pCurrLayer = pEnumLayer.Next
                Do Until pCurrLayer Is Nothing
                    If (pCurrLayer.Valid = False) Then
                        'This is a work around to avoid a problem with
                        'invalid layers. Do not know of a better way
                        intErrTracker = 5
                    ElseIf TypeOf pCurrLayer Is ICompositeLayer Then

                        'If type of layer is composite layer
                        intErrTracker = 6
                        pGroupLayer = CType(pCurrLayer, ICompositeLayer)

                        'Go through each of the layers in the composite layer
                        For intIndex3 = pGroupLayer.Count - 1 To 0 Step -1
                            intErrTracker = 7
                            pLayer = pGroupLayer.Layer(intIndex3)
                            If TypeOf pLayer Is IRasterLayer Then
                                intErrTracker = 8
                                pRasterLayer = CType(pLayer, IRasterLayer)

                                'If names match up then delete
                                If UCase(pRasterLayer.FilePath) = UCase(strRasterPath) Then
                                    intErrTracker = 9
                                    ' The layer is hidden first and the group's area refreshed, so
                                    ' the display is redrawn without it before its data connection
                                    ' is dropped.
                                    pLayer.Visible = False
                                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pCurrLayer, Nothing)
                                    intErrTracker = 10
                                    pDataLayer = CType(pLayer, IDataLayer2)
                                    ' Disconnect releases the layer's link to its data source
                                    ' before the layer is taken out of the map.
                                    pDataLayer.Disconnect()
                                    pMap.DeleteLayer(pLayer)
                                End If
                            ElseIf TypeOf pLayer Is IFeatureLayer Then
                                intErrTracker = 11
                                pFeatureLayer = CType(pLayer, IFeatureLayer)
                                intErrTracker = 1000

                                pFClass = pFeatureLayer.FeatureClass
                                'If names match up then delete
                                If UCase(pFeatureLayer.Name) = UCase(strLayerName) Then
                                    intErrTracker = 12
                                    pLayer.Visible = False
                                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pCurrLayer, Nothing)
                                    intErrTracker = 13
                                    pDataLayer = CType(pLayer, IDataLayer2)
                                    pDataLayer.Disconnect()
                                    pMap.DeleteLayer(pLayer)
                                End If
                            End If

                        Next intIndex3

                        'If layer is simple, not composite
                    ElseIf TypeOf pCurrLayer Is IRasterLayer Then
                        ' Raster layers are compared on FilePath after UCase; for example,
                        ' "C:\Data\dem" matches a layer whose FilePath is "c:\data\DEM".
                        intErrTracker = 14
                        pRasterLayer = CType(pCurrLayer, IRasterLayer)
                        If UCase(pRasterLayer.FilePath) = UCase(strRasterPath) Then
                            intErrTracker = 15
                            pCurrLayer.Visible = False
                            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pCurrLayer, Nothing)
                            intErrTracker = 16
                            pDataLayer = CType(pCurrLayer, IDataLayer2)
                            pDataLayer.Disconnect()
                            pMap.DeleteLayer(pCurrLayer)
                        End If
                    ElseIf TypeOf pCurrLayer Is IFeatureLayer Then
                        intErrTracker = 17
                        pFeatureLayer = CType(pCurrLayer, IFeatureLayer)
                        pFClass = pFeatureLayer.FeatureClass
                        ' Names are compared after UCase, so "Streams" matches a layer named
                        ' "STREAMS". All matching layers the enumerator reaches are removed, not
                        ' only the first.
                        If UCase(pFeatureLayer.Name) = UCase(strLayerName) Then
                            intErrTracker = 18
                            pCurrLayer.Visible = False
                            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pCurrLayer, Nothing)
                            intErrTracker = 19
                            pDataLayer = CType(pCurrLayer, IDataLayer2)
                            pDataLayer.Disconnect()
                            pMap.DeleteLayer(pCurrLayer)
                        End If
                    End If
                    intErrTracker = 20
                    pCurrLayer = pEnumLayer.Next
                Loop
            Next intIndex1
            intErrTracker = 21

            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DeleteLayer"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message _
              & ": intErrTracker = " & CStr(intErrTracker))
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DeleteLayer"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
             & ": intErrTracker = " & CStr(intErrTracker))
            ' Only the general-exception path also logs the name that was being searched for.
            m_CLogMessage.LogMessageNew("Layer name: " & strLayerName)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes, one at a time, each layer that FindLayerByPath links to strLayerPath, stopping when
    ''' FindLayerByPath returns Nothing. Deletion is delegated to DeleteLayer, which also removes
    ''' other layers in any map that share the found layer's name or raster path.
    ''' </summary>
    Public Sub DeleteLayerByPath(ByRef pApp As IApplication, ByRef strLayerPath As String)
        Try

            Dim blnFinished As Boolean

            blnFinished = False
            ' Each pass searches again from the start, because removing the found layer changes
            ' the layer list.
            Do While (blnFinished = False)
                'Searches through the layers in ArcMap and finds the first layer
                'with the path passed into the function.
                Dim pCurrentLayer As ILayer = FindLayerByPath(pApp, strLayerPath)
                If pCurrentLayer Is Nothing Then
                    blnFinished = True
                Else
                    If TypeOf pCurrentLayer Is IFeatureLayer Then
                        Dim pFeatureLyr As IFeatureLayer = CType(pCurrentLayer, IFeatureLayer)
                        Dim pFClass As IFeatureClass = pFeatureLyr.FeatureClass
                        Dim pFClassDS As IDataset = CType(pFClass, IDataset)
                        ' Feature layers are removed by layer name, which DeleteLayer compares.
                        ' Raster layers are removed by file path.
                        DeleteLayer(pApp, pCurrentLayer.Name, "")
                    ElseIf TypeOf pCurrentLayer Is IRasterLayer Then
                        ' Raster layers are removed by their FilePath, so layers in other maps
                        ' pointing at the same file are removed too.
                        Dim pRasterLayer As IRasterLayer = CType(pCurrentLayer, IRasterLayer)
                        DeleteLayer(pApp, "", pRasterLayer.FilePath)
                    End If
                End If
            Loop
            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DeleteLayerByPath"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
                  & ", " & COMExc.Message)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DeleteLayerByPath"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes valid layers whose names begin with strWildCard, in all maps, groups and their
    ''' members included; intIndex must equal the length of strWildCard for the prefix test to work.
    ''' For example, strWildCard "DEP" with intIndex 3 removes "DepthGrid1" and "dep2", since Left
    ''' gives "DEP". With intIndex 5, Left("DEPTHGRID1", 5) is "DEPTH", so no name longer than three
    ''' characters matches.
    ''' </summary>
    Public Sub DeleteLayerByWildCard(ByRef pApp As IApplication, ByRef strWildCard As String, ByRef intIndex As Integer)
        Try

            Dim pCurrLayer As ILayer, pMap As IMap, pEnumLayer As IEnumLayer
            Dim pMaps As IMaps
            Dim intIndex1 As Integer


            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            pMaps = pMxDoc.Maps
            For intIndex1 = 0 To pMaps.Count - 1

                pMap = pMaps.Item(intIndex1)
                If pMap.LayerCount = 0 Then Continue For

                pEnumLayer = pMap.Layers(Nothing, True)
                pCurrLayer = pEnumLayer.Next
                Do Until pCurrLayer Is Nothing
                    If (pCurrLayer.Valid = True) Then
                        ' A negative intIndex makes Left throw an ArgumentException, which is
                        ' caught and logged, ending the whole sweep.
                        If Left(UCase(pCurrLayer.Name), intIndex) = UCase(strWildCard) Then
                            pMap.DeleteLayer(pCurrLayer)
                        End If
                    End If
                    pCurrLayer = pEnumLayer.Next
                Loop
            Next intIndex1

            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DeleteLayerByWildCard"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
             & ", " & COMExc.Message)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DeleteLayerByWildCard"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Draws pFeatureClass as a layer named strLayerName with a unique-value renderer keyed on
    ''' GRIDCODE. Colours are taken in turn from a Muted Pastels random ramp sized to the feature
    ''' count, and any same-named layer is deleted before the new one is added. The class is read in
    ''' full by a cursor that the Finally block releases, and intErrTracker marks the step reached
    ''' for the log.
    ''' </summary>
    Public Sub DisplayBasins(ByRef pApp As IApplication, ByRef pFeatureClass As IFeatureClass, ByVal strLayerName As String)

        Dim intErrTracker As Integer
        Dim pFCursor As IFeatureCursor = Nothing
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayBasins"
            m_CLogMessage.LogMessageNew("Entering")

            intErrTracker = 1
            Dim pUniqueValueRenderer As IUniqueValueRenderer
            pUniqueValueRenderer = New UniqueValueRenderer
            With pUniqueValueRenderer
                .ColorScheme = m_strMutedPastels
                .FieldCount = 1
                .Field(0) = m_strGridCode
                ' False marks field 0 as not being a string field.
                .FieldType(0) = False
            End With

            intErrTracker = 2

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pStyleGallery As IStyleGallery
            pStyleGallery = pMxDoc.StyleGallery

            Dim pEnumStyleGalleryItem As IEnumStyleGalleryItem
            ' The arguments are the style class, the style set and the category, so only items in
            ' the Default Schemes category of ESRI.Style are enumerated.
            pEnumStyleGalleryItem = pStyleGallery.Items("Color Ramps", "ESRI.Style", "Default Schemes")
            pEnumStyleGalleryItem.Reset()

            Dim pStyleGalleryItem As IStyleGalleryItem
            pStyleGalleryItem = pEnumStyleGalleryItem.Next

            intErrTracker = 3

            ' Linear search by name. If no item is called Muted Pastels, the loop ends with
            ' Nothing and the cast below throws, which is logged with intErrTracker 4.
            Do Until pStyleGalleryItem Is Nothing
                If pStyleGalleryItem.Name = m_strMutedPastels Then Exit Do
                pStyleGalleryItem = pEnumStyleGalleryItem.Next
            Loop
            intErrTracker = 4

            Dim strUniqueName As String
            Dim pRandomColorRamp As IRandomColorRamp
            Dim blnRampOk As Boolean
            pRandomColorRamp = CType(pStyleGalleryItem.Item, IRandomColorRamp)
            ' One colour per feature, counted over all rows (Nothing means no filter); for
            ' example, 12 basins give a 12-colour ramp, so each AddValue gets its own entry from
            ' the ramp.
            pRandomColorRamp.Size = pFeatureClass.FeatureCount(Nothing)
            pRandomColorRamp.CreateRamp(blnRampOk)

            Dim pEnumRGB As IEnumColors
            pEnumRGB = pRandomColorRamp.Colors

            intErrTracker = 5

            Dim pColor As IColor, intBasinLabelPos As Integer
            ' Looked up once outside the loop; a missing field gives -1, and the first Value read
            ' then fails at intErrTracker 7.
            intBasinLabelPos = pFeatureClass.FindField(m_strGridCode)
            Dim pFeature As IFeature
            ' False asks for a non-recycling cursor, so each IFeature returned is a separate
            ' object.
            pFCursor = pFeatureClass.Search(Nothing, False)
            pFeature = pFCursor.NextFeature()
            intErrTracker = 6

            Do While (pFeature IsNot Nothing)
                intErrTracker = 7
                strUniqueName = CStr(pFeature.Value(intBasinLabelPos))
                intErrTracker = 8
                ' When the ramp's colours run out, Next returns Nothing and Reset rewinds the
                ' enumerator, so later features reuse colours from the start of the ramp.
                pColor = pEnumRGB.Next
                If (pColor Is Nothing) Then pEnumRGB.Reset()

                intErrTracker = 9
                Dim pSimpleFillSymbol As ISimpleFillSymbol
                pSimpleFillSymbol = New SimpleFillSymbol
                pSimpleFillSymbol.Color = pColor

                Dim pSymbol As ISymbol
                pSymbol = CType(pSimpleFillSymbol, ISymbol)

                intErrTracker = 10
                ' The GRIDCODE value, converted with CStr, is the key the renderer matches
                ' features on.
                pUniqueValueRenderer.AddValue(strUniqueName, "", pSymbol)
                pFeature = pFCursor.NextFeature()
            Loop
            intErrTracker = 11
            ' Deletion comes only after the renderer is built, so a failure above leaves any
            ' existing layer in place; the deletion covers all maps.
            DeleteLayer(pApp, strLayerName, "")

            Dim pFeatLayer As IFeatureLayer
            pFeatLayer = New FeatureLayer

            With pFeatLayer
                .FeatureClass = pFeatureClass
                .Name = strLayerName
                .Visible = True
            End With

            intErrTracker = 12

            Dim pGeoFeatureLayer As IGeoFeatureLayer
            pGeoFeatureLayer = CType(pFeatLayer, IGeoFeatureLayer)
            pGeoFeatureLayer.Renderer = CType(pUniqueValueRenderer, IFeatureRenderer)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pFeatLayer)

            intErrTracker = 13

            ' Passing Nothing refreshes the geography phase of the whole view, covering both the
            ' removed layer and the added one.
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayBasins"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message _
            & ": intErrTracker = " & CStr(intErrTracker))
        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayBasins"
            m_CLogMessage.LogMessageNew("System exception: " & Exc.Message _
            & ": intErrTracker = " & CStr(intErrTracker))

        Finally
            ' The search cursor holds the data source until released, after a failure too.
            If pFCursor IsNot Nothing AndAlso Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
        End Try


    End Sub

    ''' <summary>
    ''' Opens strGridName under strGridPath through CRaster, renders band 0 with a stretched
    ''' Elevation #1 colour ramp, and adds it to the focus map as RegionDEM at 50% transparency. No
    ''' existing RegionDEM layer is removed first. Entry and exit are logged, and a general
    ''' exception also logs the grid name and path.
    ''' </summary>
    Public Sub DisplayDEM(ByRef pMxDoc As IMxDocument, ByRef strGridPath As String, ByRef strGridName As String)
        Try
            Dim pCGrid As CRaster
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayDEM"
            m_CLogMessage.LogMessageNew("Entering")

            pCGrid = New CRaster(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pRasterDataset As IRasterDataset
            pRasterDataset = pCGrid.OpenRasterDataset(strGridPath, strGridName)

            'workaround: open existing dataset
            Dim pRaster As IRaster
            pRaster = pRasterDataset.CreateDefaultRaster

            Dim pStyleGallery As IStyleGallery
            pStyleGallery = pMxDoc.StyleGallery

            Dim pEnumStyleGalleryItem As IEnumStyleGalleryItem
            pEnumStyleGalleryItem = pStyleGallery.Items("Color Ramps", "ESRI.Style", "Default Ramps ")
            pEnumStyleGalleryItem.Reset()
            Dim pStyleGalleryItem As IStyleGalleryItem
            pStyleGalleryItem = pEnumStyleGalleryItem.Next

            ' If no item is named Elevation #1, pStyleGalleryItem ends as Nothing and the ramp
            ' assignment throws, so the method logs and adds nothing.
            Do Until pStyleGalleryItem Is Nothing
                If pStyleGalleryItem.Name = "Elevation #1" Then Exit Do
                pStyleGalleryItem = pEnumStyleGalleryItem.Next
            Loop

            Dim pColorRampSymbol As IColorRampSymbol
            pColorRampSymbol = New ColorRampSymbol
            pColorRampSymbol.ColorRamp = CType(pStyleGalleryItem.Item, IColorRamp)

            Dim pColorRamp As IColorRamp
            pColorRamp = pColorRampSymbol.ColorRamp

            Dim pStretchColorRampRenderer As IRasterStretchColorRampRenderer, pRasterRenderer As IRasterRenderer
            pStretchColorRampRenderer = New RasterStretchColorRampRenderer
            pRasterRenderer = CType(pStretchColorRampRenderer, IRasterRenderer)
            ' The raster is attached and Update called before the band and ramp are set; Update
            ' then runs again so the renderer picks up those settings.
            pRasterRenderer.Raster = pRaster
            pRasterRenderer.Update()

            With pStretchColorRampRenderer
                .BandIndex = 0
                .ColorRamp = pColorRamp
            End With

            pRasterRenderer.Update()

            Dim pRasterLayer As IRasterLayer
            pRasterLayer = New RasterLayer()
            pRasterLayer.CreateFromRaster(pRaster)

            pRasterLayer.Name = m_strRegionDEM
            pRasterLayer.Renderer = pRasterRenderer

            Dim pLayerEffect As ILayerEffects
            pLayerEffect = CType(pRasterLayer, ILayerEffects)
            ' Transparency is a percentage, so 50 lets the layers below show through at half
            ' strength.
            pLayerEffect.Transparency = 50

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pRasterLayer)
            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
            Application.DoEvents()
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayDEM"
            m_CLogMessage.LogMessageNew("Leaving")
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayDEM"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)
        Catch exc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayDEM"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
           & " DepthGRID Name : " & strGridName & ", " & "DepthGrid Path : " & strGridPath)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as DisplayDEM with the Cyan-Light to Blue-Dark ramp, but the layer takes the
    ''' grid's own name and no transparency is set. CallingFunction is not reset on entry, so the
    ''' CRaster helper is built with whatever name the logger last held.
    ''' </summary>
    Public Sub DisplayDepthGrid(ByRef pMxDoc As IMxDocument, ByRef pDepthGRIDPath As String, ByRef pDepthGRID As String)
        Try
            Dim pCGrid As New CRaster(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pRasterDataset As IRasterDataset = pCGrid.OpenRasterDataset(pDepthGRIDPath, pDepthGRID)
            'workaround: open existing dataset
            Dim pRaster As IRaster = pRasterDataset.CreateDefaultRaster

            Dim pStyleGallery As IStyleGallery = pMxDoc.StyleGallery

            Dim pEnumStyleGalleryItem As IEnumStyleGalleryItem = pStyleGallery.Items("Color Ramps", "ESRI.Style", "Default Ramps ")
            pEnumStyleGalleryItem.Reset()
            Dim pStyleGalleryItem As IStyleGalleryItem = pEnumStyleGalleryItem.Next

            ' A missing ramp leaves Nothing here and the cast below throws; the general catch then
            ' logs the grid name and path.
            Do Until pStyleGalleryItem Is Nothing
                If pStyleGalleryItem.Name = "Cyan-Light to Blue-Dark" Then Exit Do
                pStyleGalleryItem = pEnumStyleGalleryItem.Next
            Loop

            Dim pColorRampSymbol As IColorRampSymbol = New ColorRampSymbol
            pColorRampSymbol.ColorRamp = CType(pStyleGalleryItem.Item, IColorRamp)

            Dim pColorRamp As IColorRamp = pColorRampSymbol.ColorRamp


            Dim pStretchColorRampRenderer As IRasterStretchColorRampRenderer = New RasterStretchColorRampRenderer
            Dim pRasterRenderer As IRasterRenderer = CType(pStretchColorRampRenderer, IRasterRenderer)
            pRasterRenderer.Raster = pRaster
            pRasterRenderer.Update()

            With pStretchColorRampRenderer
                .BandIndex = 0
                .ColorRamp = pColorRamp
            End With

            pRasterRenderer.Update()

            Dim pRasterLayer As IRasterLayer = New RasterLayer()

            pRasterLayer.CreateFromRaster(pRaster)
            pRasterLayer.Name = pDepthGRID
            pRasterLayer.Renderer = pRasterRenderer

            Dim pMap As IMap = pMxDoc.FocusMap
            pMap.AddLayer(pRasterLayer)
            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
            Application.DoEvents()
        Catch exc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayDepthGrid"
            m_CLogMessage.LogMessageNew("COM exception: " & exc.ErrorCode.ToString _
            & ", " & exc.Message)
        Catch exc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayDepthGrid"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
           & " DepthGRID Name : " & pDepthGRID & ", " & "DepthGrid Path : " & pDepthGRIDPath)
        End Try
    End Sub

    ''' <summary>
    ''' Adds pFeatureClass to the focus map as strLayerName with one symbol for every feature: a
    ''' solid fill from BuildRGB(225, 0, 255) with a solid, width-1 outline from BuildRGB(0, 0, 0).
    ''' Nothing is deleted first, so a repeat call adds a second layer.
    ''' </summary>
    Public Sub DisplayFITLayer(ByRef pApp As IApplication, ByRef pFeatureClass As IFeatureClass, ByRef strLayerName As String)

        Try
            Dim pCGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pFeatureLayer As IFeatureLayer
            Dim pRGB As IRgbColor
            pRGB = pCGraphics.BuildRGB(0, 0, 0)

            Dim pLineColor As ISimpleLineSymbol
            pLineColor = New SimpleLineSymbol
            With pLineColor
                .Color = pRGB
                .Width = 1
                .Style = ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSSolid
            End With

            Dim pAreaColor As ISimpleFillSymbol
            pAreaColor = New SimpleFillSymbol
            pRGB = pCGraphics.BuildRGB(225, 0, 255)
            With pAreaColor
                .Color = pRGB
                .Outline = pLineColor
                .Style = ESRI.ArcGIS.Display.esriSimpleFillStyle.esriSFSSolid
            End With

            Dim pSRenderer As ISimpleRenderer
            pSRenderer = New SimpleRenderer
            pSRenderer.Symbol = CType(pAreaColor, ISymbol)


            pFeatureLayer = New FeatureLayer
            pFeatureLayer.FeatureClass = pFeatureClass
            pFeatureLayer.Name = strLayerName
            ' IFeatureLayer has no Renderer property; the cast to IGeoFeatureLayer reaches it on
            ' the same layer object.
            CType(pFeatureLayer, IGeoFeatureLayer).Renderer = CType(pSRenderer, IFeatureRenderer)

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pFeatureLayer)

            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pFeatureLayer, Nothing)

            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayFITLayer"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)

        Catch Exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayFITLayer"
            m_CLogMessage.LogMessageNew("System exception: " & Exc.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Opens pFeatureClassName from the geodatabase at pGDBPathandFile through CGDB and shows it as
    ''' BoundaryPolygon, replacing any layer of that name. The symbol is a backward-diagonal hatch
    ''' with a width-2 outline, both coloured from BuildRGB(255, 128, 0).
    ''' </summary>
    Public Sub DisplayFloodplain(ByRef pApp As IApplication, ByRef pFeatureClassName As String, ByRef pGDBPathandFile As String)

        Dim intErrTracker As Integer
        Try
            intErrTracker = 1
            Dim pGDB As CGDB
            pGDB = New CGDB(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim pCGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pFeatureClass As IFeatureClass
            ' When OpenGDBFClass returns Nothing, the method leaves at once without logging and
            ' without deleting an existing BoundaryPolygon layer.
            pFeatureClass = pGDB.OpenGDBFClass(pGDBPathandFile, pFeatureClassName)
            intErrTracker = 2

            'Does not exist
            If pFeatureClass Is Nothing Then Exit Sub
            intErrTracker = 3
            Dim pRGB As IRgbColor = pCGraphics.BuildRGB(255, 128, 0)
            intErrTracker = 4
            Dim pLineColor As ISimpleLineSymbol
            pLineColor = New SimpleLineSymbol
            With pLineColor
                .Color = pRGB
                .Width = 2
                .Style = ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSSolid
            End With

            intErrTracker = 5
            Dim pAreaColor As ISimpleFillSymbol
            pAreaColor = New SimpleFillSymbol
            pRGB = pCGraphics.BuildRGB(255, 128, 0)
            With pAreaColor
                .Color = pRGB
                .Outline = pLineColor
                .Style = ESRI.ArcGIS.Display.esriSimpleFillStyle.esriSFSBackwardDiagonal
            End With

            intErrTracker = 6
            Dim pSRenderer As ISimpleRenderer
            pSRenderer = New SimpleRenderer
            pSRenderer.Symbol = CType(pAreaColor, ISymbol)

            intErrTracker = 7
            Dim pFeatureLayer As IFeatureLayer
            ' Deletion is by name in all maps, so only the newly added boundary layer carries that
            ' name afterwards.
            DeleteLayer(pApp, m_strBoundaryPolygon, "")
            pFeatureLayer = New FeatureLayer
            With pFeatureLayer
                .FeatureClass = pFeatureClass
                .Name = m_strBoundaryPolygon
                .Visible = True
            End With
            CType(pFeatureLayer, IGeoFeatureLayer).Renderer = CType(pSRenderer, IFeatureRenderer)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pFeatureLayer)

            intErrTracker = 8
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayFloodPlain"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message & ": intErrTracker = " & CStr(intErrTracker))

        Catch exc As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayFloodPlain"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
            & ": intErrTracker = " & CStr(intErrTracker))

        End Try
    End Sub

    ''' <summary>
    ''' Adds pFeatureClass to the focus map under its AliasName, styled according to which constant
    ''' strFeatureClass equals. No layer is deleted first, and only UpdateContents is called, with
    ''' no refresh or DoEvents.
    ''' </summary>
    Public Sub DisplaySelectedFLayer(ByRef pApp As IApplication, ByRef pFeatureClass As IFeatureClass, ByRef strFeatureClass As String)

        Try
            Dim pCGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim strLayer As String
            Dim pSelRGB As IRgbColor = Nothing

            strLayer = strFeatureClass

            Dim pLayerColor As ISimpleLineSymbol

            ' Names other than the three constants leave pSelRGB as Nothing for the line symbol.
            If strLayer = m_strSelReachesName Then
                'Reach Line
                pSelRGB = pCGraphics.BuildRGB(255, 0, 0)
            ElseIf strLayer = m_strSelShoreName Then
                'Shoreline RGB
                pSelRGB = pCGraphics.BuildRGB(0, 255, 0)
            ElseIf strLayer = m_strSelRivFITName Then
                'FITRiv RGB
                pSelRGB = pCGraphics.BuildRGB(255, 255, 0)
            End If
            pLayerColor = New SimpleLineSymbol
            With pLayerColor
                .Color = pSelRGB
                .Width = 2
                .Style = ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSSolid
            End With

            Dim pSRenderer As ISimpleRenderer
            pSRenderer = New SimpleRenderer
            ' Only m_strSelRivFITName gets a polygon fill: a backward-diagonal hatch from
            ' BuildRGB(255, 255, 0), outlined by the width-2 line. The other names are drawn with
            ' the line symbol alone.
            If strFeatureClass = m_strSelRivFITName Then
                Dim pSimpleFillSymbol As ISimpleFillSymbol
                pSimpleFillSymbol = New SimpleFillSymbol
                pSelRGB = pCGraphics.BuildRGB(255, 255, 0)
                With pSimpleFillSymbol
                    .Color = pSelRGB
                    .Outline = pLayerColor
                    .Style = ESRI.ArcGIS.Display.esriSimpleFillStyle.esriSFSBackwardDiagonal
                End With
                pSRenderer.Symbol = CType(pSimpleFillSymbol, ISymbol)
            Else
                pSRenderer.Symbol = CType(pLayerColor, ISymbol)
            End If

            Dim pFeatureLayer As IFeatureLayer
            pFeatureLayer = New FeatureLayer
            pFeatureLayer.FeatureClass = pFeatureClass
            ' The layer name comes from the class's AliasName, not from strFeatureClass, which
            ' only chooses the symbol.
            pFeatureLayer.Name = pFeatureClass.AliasName
            CType(pFeatureLayer, IGeoFeatureLayer).Renderer = CType(pSRenderer, IFeatureRenderer)

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pFeatureLayer)

            pMxDoc.UpdateContents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplaySelectedFLayer"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)

        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplaySelectedFLayer"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Replaces any layer named strLayerName in all maps with pFeatureClass, drawn as a width-2
    ''' line coloured from BuildRGB(0, 0, 0). The line's style is not set, so the SimpleLineSymbol
    ''' default applies.
    ''' </summary>
    Public Sub DisplayShorelines(ByRef pApp As IApplication, ByRef pFeatureClass As IFeatureClass, ByRef strLayerName As String)
        Try
            Dim pCGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            ' Deletion runs before any symbol is built, so an exception later leaves the map with
            ' neither the old layer nor a new one.
            DeleteLayer(pApp, strLayerName, "")

            Dim pRGB As IRgbColor = pCGraphics.BuildRGB(0, 0, 0)

            Dim pLineColor As ISimpleLineSymbol
            pLineColor = New SimpleLineSymbol
            pLineColor.Width = 2
            pLineColor.Color = pRGB

            Dim pSRenderer As ISimpleRenderer
            pSRenderer = New SimpleRenderer
            pSRenderer.Symbol = CType(pLineColor, ISymbol)

            Dim pFeatureLayer As IFeatureLayer
            pFeatureLayer = New FeatureLayer
            pFeatureLayer.FeatureClass = pFeatureClass
            pFeatureLayer.Name = strLayerName
            CType(pFeatureLayer, IGeoFeatureLayer).Renderer = CType(pSRenderer, IFeatureRenderer)

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pFeatureLayer)

            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pFeatureLayer, Nothing)
            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayShorelines"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)

        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayShorelines"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Adds pFeatureClass as strLayerName with a single width-2 line symbol coloured from
    ''' BuildRGB(0, 0, 205). Unlike DisplayShorelines, it does not delete a same-named layer first,
    ''' so repeat calls add duplicates.
    ''' </summary>
    Public Sub DisplayStreamNetwork(ByRef pApp As IApplication, ByRef pFeatureClass As IFeatureClass, ByRef strLayerName As String)

        Try
            Dim pCGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            Dim pRGB As IRgbColor = pCGraphics.BuildRGB(0, 0, 205)

            Dim pLineColor As ISimpleLineSymbol
            pLineColor = New SimpleLineSymbol
            pLineColor.Width = 2
            pLineColor.Color = pRGB

            Dim pSRenderer As ISimpleRenderer
            pSRenderer = New SimpleRenderer
            pSRenderer.Symbol = CType(pLineColor, ISymbol)

            Dim pFeatureLayer As IFeatureLayer
            pFeatureLayer = New FeatureLayer
            pFeatureLayer.FeatureClass = pFeatureClass
            pFeatureLayer.Name = strLayerName
            CType(pFeatureLayer, IGeoFeatureLayer).Renderer = CType(pSRenderer, IFeatureRenderer)

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            pMap.AddLayer(pFeatureLayer)

            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pFeatureLayer, Nothing)
            Application.DoEvents()
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayStreamNetwork"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)

        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.DisplayStreamNetwork"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first valid layer in the focus map, in index order, whose name equals
    ''' strLayerName ignoring case, searching inside group layers through FindLayerInGroup. Returns
    ''' Nothing when none matches or an exception is caught. A group layer's own name never matches,
    ''' and an invalid group's members are not searched.
    ''' </summary>
    Public Function FindLayerByName(ByRef pApp As IApplication, ByRef strLayerName As String) As ILayer
        Dim intErrTracker As Integer
        Try
            Dim pCompLayer As ICompositeLayer, pCurrLayer As ILayer, pCurrLayer2 As ILayer = Nothing
            Dim pMap As IMap, intIndex As Integer, strName As String

            Dim pMxDoc As IMxDocument
            intErrTracker = 1
            pMxDoc = CType(pApp.Document, IMxDocument)

            pMap = pMxDoc.FocusMap
            intErrTracker = 2

            For intIndex = 0 To pMap.LayerCount - 1
                intErrTracker = 3
                pCurrLayer = pMap.Layer(intIndex)
                strName = pCurrLayer.Name

                'This is a work around to avoid a problem with
                'invalid files. Do not know of a better way
                If (pCurrLayer.Valid = False) Then
                ElseIf TypeOf pCurrLayer Is ICompositeLayer Then
                    intErrTracker = 5
                    pCompLayer = CType(pCurrLayer, ICompositeLayer)

                    intErrTracker = 6
                    ' pCurrLayer2 is the ByRef output. FindLayerInGroup sets it to Nothing after a
                    ' full miss, so a group without the name does not stop the scan of later
                    ' top-level layers.
                    FindLayerInGroup(pCompLayer, strLayerName, pCurrLayer2)
                    If (Not pCurrLayer2 Is Nothing) Then
                        'Found the layer in a group layer
                        'so return it
                        FindLayerByName = pCurrLayer2
                        Exit Function
                    End If
                Else
                    intErrTracker = 7
                    If UCase(pCurrLayer.Name) = UCase(strLayerName) Then
                        FindLayerByName = pCurrLayer
                        Exit Function
                    End If
                End If
            Next intIndex
            intErrTracker = 8
            FindLayerByName = Nothing
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.FindLayerByName"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)
            FindLayerByName = Nothing
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.FindLayerByName"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
             & ": intErrTracker = " & CStr(intErrTracker))
            FindLayerByName = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the first valid top-level layer, across all maps, whose data workspace has the same
    ''' PathName as the workspace opened from strLayerPath, or Nothing.
    ''' </summary>
    Public Function FindLayerByPath(ByRef pApp As IApplication, _
                                    ByRef strLayerPath As String) As ILayer
        Try
            Dim pCurrentLayer As ILayer
            Dim blnFile As Boolean = True

            Dim blnGDBFile As Boolean = True
            ' Classifies the path with Dir: an existing file ending in MDB sets blnGDBFile, and a
            ' path that is not a normal file but that Dir finds as a directory keeps blnFile. For
            ' example, "C:\gis\hydro.mdb" gives blnGDBFile True and blnFile False, while the
            ' folder "C:\gis\shapes" gives blnFile True and blnGDBFile False. "C:\gis\roads.txt"
            ' or a missing path gives both False.
            If Dir(strLayerPath, FileAttribute.Normal) = "" Then
                blnGDBFile = False
            Else
                blnFile = False
                If UCase(Microsoft.VisualBasic.Right(strLayerPath, 3)) <> "MDB" Then
                    blnGDBFile = False
                End If
            End If

            If Dir(strLayerPath, FileAttribute.Directory) = "" Then
                blnFile = False
            End If

            ' Both flags False means the path is neither an .mdb file nor a directory, so there is
            ' no workspace to compare against.
            If (blnGDBFile = False And blnFile = False) Then
                Return Nothing
            End If


            Dim pMap As IMap, intIndex1 As Integer, intIndex2 As Integer
            Dim pMaps As IMaps
            Dim pMxDoc As IMxDocument

            pMxDoc = CType(pApp.Document, IMxDocument)
            pMaps = pMxDoc.Maps

            For intIndex1 = 0 To pMaps.Count - 1

                'Get each map
                pMap = pMaps.Item(intIndex1)
                If pMap.LayerCount = 0 Then Continue For
                ' Only top-level layers are checked by index; layers inside group layers are never
                ' matched here.
                For intIndex2 = 0 To pMap.LayerCount - 1
                    pCurrentLayer = pMap.Layer(intIndex2)
                    If (pCurrentLayer.Valid = False) Then
                        'This is a work around to avoid a problem with
                        'invalid files. Do not know of a better way 
                    Else
                        Dim pDataset As IDataset = TryCast(pCurrentLayer, IDataset)
                        If TypeOf pCurrentLayer Is IFeatureLayer Then
                            Dim pWSF As IWorkspaceFactory
                            ' An .mdb path opens a personal geodatabase workspace, and a directory
                            ' opens a shapefile workspace. The workspace is reopened for each
                            ' feature layer checked.
                            If blnGDBFile = True Then
                                pWSF = New AccessWorkspaceFactory
                            Else
                                pWSF = New ShapefileWorkspaceFactory
                            End If

                            Dim pWSFP As IWorkspace = pWSF.OpenFromFile(strLayerPath, 0)
                            ' Workspace PathName strings are compared, so a layer matches when its
                            ' data lives anywhere in that workspace; for example, any shapefile in
                            ' C:\gis\shapes matches that folder.
                            If pDataset.Workspace.PathName = pWSFP.PathName Then
                                Return pCurrentLayer
                            End If
                        ElseIf TypeOf pCurrentLayer Is RasterLayer Then
                            ' Raster layers are tested against the coclass RasterLayer, and only
                            ' for directory paths, which are opened as a raster workspace; an .mdb
                            ' path never matches a raster layer here.
                            Dim pWSF As IWorkspaceFactory = New RasterWorkspaceFactory
                            If blnFile = True Then
                                Dim pWSFP As IWorkspace = pWSF.OpenFromFile(strLayerPath, 0)
                                If pDataset.Workspace.PathName = pWSFP.PathName Then
                                    Return pCurrentLayer
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            Return Nothing
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.FindLayerByPath"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
            & ", " & COMExc.Message)
            Return Nothing
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.FindLayerByPath"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search of pGroupLayer's members, in index order, for the first valid non-group
    ''' layer whose name equals strLayerName ignoring case. The result comes back through
    ''' pFoundLayer: the match, or Nothing when the loop ends without one. If an exception is
    ''' caught, pFoundLayer keeps whatever value it had.
    ''' </summary>
    Public Sub FindLayerInGroup(ByRef pGroupLayer As ICompositeLayer, ByVal strLayerName As String, ByRef pFoundLayer As ILayer)
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1
            Dim pGroupCurrLayer As ILayer, pCompLayer As ICompositeLayer
            Dim intIndex As Integer

            pGroupCurrLayer = CType(pGroupLayer, ILayer)
            intErrTracker = 2

            For intIndex = 0 To pGroupLayer.Count - 1
                intErrTracker = 3
                pGroupCurrLayer = pGroupLayer.Layer(intIndex)

                'This is a work around to avoid a problem with
                'invalid layers. Do not know of a better way
                If (pGroupCurrLayer.Valid = False) Then
                Else
                    intErrTracker = 4
                    ' Nested groups are searched before the remaining siblings, so a match deep in
                    ' an earlier group wins over a later sibling with the same name.
                    If TypeOf pGroupCurrLayer Is ICompositeLayer Then
                        intErrTracker = 5

                        pCompLayer = CType(pGroupCurrLayer, ICompositeLayer)

                        'If we get here, another group layer is encountered.
                        'A recursive call is need to search the sub layer groups
                        Dim pCLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

                        intErrTracker = 6
                        ' The nested call runs on a new CLayer carrying the same logging settings;
                        ' pFoundLayer is passed through, so the nested search writes the result
                        ' directly.
                        pCLayer.FindLayerInGroup(pCompLayer, strLayerName, pFoundLayer)
                        ' A nested miss sets pFoundLayer to Nothing, so the scan continues with
                        ' the next sibling.
                        If (Not pFoundLayer Is Nothing) Then
                            Exit Sub
                        End If
                    Else
                        intErrTracker = 7
                        If UCase(pGroupCurrLayer.Name) = UCase(strLayerName) Then
                            'If name match layer is "found" and return from function
                            pFoundLayer = pGroupCurrLayer
                            Exit Sub
                        End If
                    End If
                End If
            Next intIndex
            ' Reached only when no member matched; resetting here also clears any value the caller
            ' passed in.
            pFoundLayer = Nothing
            intErrTracker = 8

        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.FindLayerInGroup"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message _
              & ": intErrTracker = " & CStr(intErrTracker))
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.FindLayerInGroup"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
             & ": intErrTracker = " & CStr(intErrTracker))
        End Try
    End Sub

    ''' <summary>
    ''' Appends to scLayerNames the names of layers in pGroupLayer and its nested groups that match
    ''' norbelorLayerType and, for feature layers, pGeometryType. The collection is never cleared,
    ''' duplicates are kept, and group layer names themselves are never added. pGeometryType is
    ''' already an esriGeometryType, and esriGeometryAny means no filter.
    ''' </summary>
    Public Sub GroupLayerNames(ByRef scLayerNames As System.Collections.Specialized.StringCollection, _
                                ByRef pGroupLayer As ICompositeLayer, _
                                ByVal norbelorLayerType As CLayer.LayerType, _
                                ByVal pGeometryType As esriGeometryType)
        Dim intErrTracker As Integer

        Try
            intErrTracker = 1

            'Go through each of the layers in the composite layer
            Dim pGroupCurrLayer As ILayer
            Dim intIndex As Integer

            For intIndex = 0 To pGroupLayer.Count - 1
                intErrTracker = 2

                pGroupCurrLayer = pGroupLayer.Layer(intIndex)
                If (pGroupCurrLayer.Valid = False) Then
                    'This is a work around to avoid a problem with
                    'invalid files. Do not know of a better way 
                Else
                    intErrTracker = 3
                    If TypeOf pGroupCurrLayer Is ICompositeLayer Then
                        'If another group layer is encountered.
                        'A recursive call is need to search the sub layer groups
                        intErrTracker = 4
                        Dim pCompLayer As ICompositeLayer = CType(pGroupCurrLayer, ICompositeLayer)
                        Dim pCLayer As New CLayer(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
                        intErrTracker = 5
                        ' The recursion shares scLayerNames, so nested names are appended in
                        ' depth-first order among their group's siblings; for example, members A,
                        ' subgroup [B, C], D give A, B, C, D.
                        pCLayer.GroupLayerNames(scLayerNames, pCompLayer, norbelorLayerType, pGeometryType)

                    Else
                        intErrTracker = 6
                        ' A LayerType value outside the enum matches no Case, so nothing is added
                        ' for it.
                        Select Case norbelorLayerType
                            ' Every valid non-group layer is listed.
                            Case LayerType.All
                                intErrTracker = 7
                                scLayerNames.Add(pGroupCurrLayer.Name)
                            Case LayerType.CADLayer 'CADLayer
                                intErrTracker = 8
                                If (TypeOf pGroupCurrLayer Is ICadLayer) Then
                                    scLayerNames.Add(pGroupCurrLayer.Name)
                                End If
                            Case LayerType.CADFeatureLayer 'CADFeatureLayer
                                intErrTracker = 9
                                If (TypeOf pGroupCurrLayer Is IFeatureLayer) Then
                                    intErrTracker = 10
                                    Dim pFLayer As IFeatureLayer = CType(pGroupCurrLayer, IFeatureLayer)
                                    ' CAD feature layers are recognised as feature layers that
                                    ' also implement ICadDrawingLayers.
                                    If (TypeOf pFLayer Is ICadDrawingLayers) Then
                                        scLayerNames.Add(pGroupCurrLayer.Name)
                                    End If
                                End If
                            Case LayerType.FeatureLayer 'All Vector Layers
                                intErrTracker = 11
                                If (TypeOf pGroupCurrLayer Is IFeatureLayer) Then
                                    intErrTracker = 12
                                    Dim pFLayer As IFeatureLayer = CType(pGroupCurrLayer, IFeatureLayer)
                                    ' The same test excludes CAD feature layers from the
                                    ' FeatureLayer listing.
                                    If Not (TypeOf pFLayer Is ICadDrawingLayers) Then
                                        Dim pFClass As IFeatureClass = pFLayer.FeatureClass
                                        intErrTracker = 13
                                        ' With esriGeometryPolyline, a polyline layer is added and
                                        ' a polygon layer skipped; ShapeType is compared only when
                                        ' a filter is given.
                                        If (pGeometryType = esriGeometryType.esriGeometryAny) Then
                                            'If no geometry filter then add Layer feature layer name
                                            intErrTracker = 14
                                            scLayerNames.Add(pGroupCurrLayer.Name)
                                        ElseIf (pGeometryType = pFClass.ShapeType) Then
                                            'If Point, Polyline, Polygon then Add layer feature layer name
                                            intErrTracker = 15
                                            scLayerNames.Add(pGroupCurrLayer.Name)
                                        End If
                                    End If
                                End If
                            Case LayerType.RasterLayer 'Raster Layer
                                intErrTracker = 16
                                If (TypeOf pGroupCurrLayer Is IRasterLayer) Then
                                    scLayerNames.Add(pGroupCurrLayer.Name)
                                End If
                            Case LayerType.TINLayer   'Tin Layer
                                intErrTracker = 17
                                If (TypeOf pGroupCurrLayer Is ITinLayer) Then
                                    scLayerNames.Add(pGroupCurrLayer.Name)
                                End If
                        End Select
                    End If
                End If
            Next intIndex
            intErrTracker = 18
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.GroupLayerNames"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
             & ", " & COMExc.Message _
             & ": intErrTracker = " & CStr(intErrTracker))
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.GroupLayerNames"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
              & ": intErrTracker = " & CStr(intErrTracker))
        End Try

    End Sub

    ''' <summary>
    ''' Appends to scLayerNames, without clearing it, the names of valid layers in the focus map
    ''' that pass the norbelorLayerType and norbelorFeatureGeometry filters, and hands group layers
    ''' to GroupLayerNames with the same filters. The geometry filter applies only to
    ''' LayerType.FeatureLayer. For example, FeatureLayer with Polygon lists polygon feature layers
    ''' and skips CAD feature layers, rasters and line layers.
    ''' </summary>
    Public Sub LayerNames(ByRef pApp As IApplication, ByRef scLayerNames As System.Collections.Specialized.StringCollection, ByVal norbelorLayerType As CLayer.LayerType, ByVal norbelorFeatureGeometry As CLayer.FeatureGeometry)
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1
            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)
            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            Dim pCurrLayer As ILayer
            Dim intIndex As Integer
            Dim norbelorGeometry As esriGeometryType

            intErrTracker = 2
            ' Converted once here, so the same esriGeometryType reaches both this loop and
            ' GroupLayerNames.
            Select Case norbelorFeatureGeometry
                Case FeatureGeometry.Point
                    norbelorGeometry = esriGeometryType.esriGeometryPoint
                Case FeatureGeometry.Polyline
                    norbelorGeometry = esriGeometryType.esriGeometryPolyline
                Case FeatureGeometry.Polygon
                    norbelorGeometry = esriGeometryType.esriGeometryPolygon
                Case Else
                    norbelorGeometry = esriGeometryType.esriGeometryAny
            End Select

            intErrTracker = 3
            For intIndex = 0 To pMap.LayerCount - 1
                intErrTracker = 4
                pCurrLayer = pMap.Layer(intIndex)
                If (pCurrLayer.Valid = False) Then
                    'This is a work around to avoid a problem with
                    'invalid files. Do not know of a better way 
                ElseIf TypeOf pCurrLayer Is ICompositeLayer Then
                    'If a group layer is encountered its layers are
                    'searched with the same filters
                    intErrTracker = 5
                    Dim pGroupLayer As ICompositeLayer = CType(pCurrLayer, ICompositeLayer)
                    intErrTracker = 6
                    ' A group's own name is not added, even with LayerType.All; only its members
                    ' are listed.
                    GroupLayerNames(scLayerNames, pGroupLayer, norbelorLayerType, norbelorGeometry)
                Else
                    'If layer NOT in group then check layer type and if matched with that
                    'requested then add the name to collection
                    intErrTracker = 7
                    Select Case norbelorLayerType
                        Case LayerType.All
                            intErrTracker = 8
                            scLayerNames.Add(pCurrLayer.Name)
                        Case LayerType.CADLayer 'CADLayer
                            intErrTracker = 9
                            If (TypeOf pCurrLayer Is ICadLayer) Then
                                scLayerNames.Add(pCurrLayer.Name)
                            End If
                        Case LayerType.CADFeatureLayer 'CADFeatureLayer
                            intErrTracker = 10
                            If (TypeOf pCurrLayer Is IFeatureLayer) Then
                                intErrTracker = 11
                                Dim pFLayer As IFeatureLayer = CType(pCurrLayer, IFeatureLayer)
                                If (TypeOf pFLayer Is ICadDrawingLayers) Then
                                    scLayerNames.Add(pCurrLayer.Name)
                                End If
                            End If
                        Case LayerType.FeatureLayer 'Vector Layer
                            intErrTracker = 12
                            If (TypeOf pCurrLayer Is IFeatureLayer) Then
                                intErrTracker = 13
                                Dim pFLayer As IFeatureLayer = CType(pCurrLayer, IFeatureLayer)
                                If Not (TypeOf pFLayer Is ICadDrawingLayers) Then
                                    Dim pFClass As IFeatureClass = pFLayer.FeatureClass
                                    intErrTracker = 14
                                    If (norbelorGeometry = esriGeometryType.esriGeometryAny) Then
                                        'If no geometry filter then Add feature layer name
                                        intErrTracker = 15
                                        scLayerNames.Add(pCurrLayer.Name)
                                    ElseIf (norbelorGeometry = pFClass.ShapeType) Then
                                        'If Point, Polyline, Polygon then Add
                                        intErrTracker = 16
                                        scLayerNames.Add(pCurrLayer.Name)
                                    End If
                                End If
                            End If
                        Case LayerType.RasterLayer 'Raster Layer
                            intErrTracker = 17
                            If (TypeOf pCurrLayer Is IRasterLayer) Then
                                scLayerNames.Add(pCurrLayer.Name)
                            End If
                        Case LayerType.TINLayer   'Tin Layer
                            intErrTracker = 18
                            If (TypeOf pCurrLayer Is ITinLayer) Then
                                scLayerNames.Add(pCurrLayer.Name)
                            End If
                    End Select
                End If
            Next intIndex
            intErrTracker = 19
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.LayerNames"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message _
              & ": intErrTracker = " & CStr(intErrTracker))
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.LayerNames"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
             & ": intErrTracker = " & CStr(intErrTracker))
        End Try

    End Sub

    ''' <summary>
    ''' Sets Selectable to True on each valid feature layer in the focus map, including those inside
    ''' group layers, because the enumerator is recursive. Other maps are untouched.
    ''' </summary>
    Public Sub MakeAllSelectable(ByRef pApp As IApplication)

        Try
            Dim pCurrLayer As ILayer, pMap As IMap

            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)

            pMap = pMxDoc.FocusMap
            If (pMap.LayerCount = 0) Then Exit Sub
            Dim pEnumLayer As IEnumLayer
            pEnumLayer = pMap.Layers(Nothing, True)
            pCurrLayer = pEnumLayer.Next
            Do Until pCurrLayer Is Nothing
                If (pCurrLayer.Valid = True And TypeOf pCurrLayer Is IFeatureLayer) Then
                    Dim pFeatureLayer As IFeatureLayer
                    pFeatureLayer = CType(pCurrLayer, IFeatureLayer)
                    pFeatureLayer.Selectable = True
                End If
                pCurrLayer = pEnumLayer.Next
            Loop
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.MakeAllSelectable"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.MakeAllSelectable"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a cursor over the features selected in pFeatureLayer and reports their number
    ''' through intSelectionCount. Nothing is returned both when the selection is empty (count 0)
    ''' and when an exception is caught, in which case the count may not have been written. The
    ''' caller is left to release the cursor.
    ''' </summary>
    Public Function SelectedFCursor(ByRef pFeatureLayer As IFeatureLayer, ByRef intSelectionCount As Integer) As IFeatureCursor
        Try
            Dim pFeatureSelect As IFeatureSelection
            ' The layer must also implement IFeatureSelection; otherwise CType throws, the error
            ' is logged, and Nothing is returned before the count is set.
            pFeatureSelect = CType(pFeatureLayer, IFeatureSelection)
            Dim pSelectionSet As ISelectionSet
            pSelectionSet = pFeatureSelect.SelectionSet
            intSelectionCount = pSelectionSet.Count

            If intSelectionCount = 0 Then Return Nothing

            Dim pCursor As ICursor = Nothing
            ' Search fills pCursor through its ByRef argument. Nothing as the filter returns every
            ' selected row, and False asks for a non-recycling cursor.
            pSelectionSet.Search(Nothing, False, pCursor)
            Return CType(pCursor, IFeatureCursor)

        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SelectedFCursor"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message)
            Return Nothing
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SelectedFCursor"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks for a top-level layer in the focus map named strLayerName, ignoring case, and when one
    ''' is found returns pMap.SelectionCount, which counts the features selected across the whole
    ''' focus map. Returns 0 when no layer matches, the map is empty, or an exception is caught.
    ''' </summary>
    Public Function SelectedFeaturesCount(ByRef pApp As IApplication, ByRef strLayerName As String) As Double
        Try
            Dim pMap As IMap, intIndex As Integer, pFeatureLayer As IFeatureLayer
            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            For intIndex = 0 To pMap.LayerCount - 1
                If UCase(pMap.Layer(intIndex).Name) = UCase(strLayerName) Then
                    ' The cast requires a feature layer; a same-named layer of another kind
                    ' throws, and the catch leaves the result at 0.
                    pFeatureLayer = CType(pMap.Layer(intIndex), IFeatureLayer)
                    Return pMap.SelectionCount
                End If
                SelectedFeaturesCount = 0.0#
            Next intIndex
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SelectedFeaturesCount"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SelectedFeaturesCount"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first top-level layer in the focus map named strLayerName ignoring case, and
    ''' sets blnOpened to True when one is found. blnOpened is never set to False, so callers must
    ''' initialise it. Group members are not searched, and Nothing is returned on a miss or a caught
    ''' exception.
    ''' </summary>
    Public Function SelectionLayerByName(ByRef pApp As IApplication, ByRef strLayerName As String, ByRef blnOpened As Boolean) As ILayer
        Try
            SelectionLayerByName = Nothing
            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)
            Dim pMap As IMap
            pMap = pMxDoc.FocusMap
            Dim intIndex As Integer

            For intIndex = 0 To pMap.LayerCount - 1
                If UCase(pMap.Layer(intIndex).Name) = UCase(strLayerName) Then
                    SelectionLayerByName = pMap.Layer(intIndex)
                    blnOpened = True
                    Exit For
                End If
            Next intIndex
        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SelectionLayerByName"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
             & ", " & COMExc.Message)
            SelectionLayerByName = Nothing
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SelectionLayerByName"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message)
            SelectionLayerByName = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Makes each valid feature layer in the focus map selectable or not, according to
    ''' blnSelectAll. When blnSelectAll is False, the layer FindLayerByName finds for
    ''' strExemptLayerName is then made selectable again. For example, False with "Streams" leaves
    ''' the first layer named Streams selectable and the other valid feature layers not.
    ''' </summary>
    Public Sub SetSelectableFeatureLayer(ByRef pApp As IApplication, ByVal strExemptLayerName As String, ByVal blnSelectAll As Boolean)
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1
            Dim pCurrLayer As ILayer, pMap As IMap, pFeatureLayer As IFeatureLayer
            Dim pMxDoc As IMxDocument
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            If (pMap.LayerCount = 0) Then Exit Sub
            Dim pEnumLayer As IEnumLayer
            Dim pCompLayer As ICompositeLayer
            Dim intIndex As Integer
            ' The recursive enumerator already returns group members; the composite branch below
            ' also sets a group's direct feature-layer members, to the same value.
            pEnumLayer = pMap.Layers(Nothing, True)
            intErrTracker = 2
            pCurrLayer = pEnumLayer.Next
            Do Until pCurrLayer Is Nothing
                If pCurrLayer.Valid = True Then
                    If (TypeOf pCurrLayer Is ICompositeLayer) Then
                        intErrTracker = 3
                        pCompLayer = CType(pCurrLayer, ICompositeLayer)
                        For intIndex = 0 To pCompLayer.Count - 1
                            intErrTracker = 4
                            Dim pLayer As ILayer
                            pLayer = pCompLayer.Layer(intIndex)
                            If (TypeOf pLayer Is IFeatureLayer) Then
                                pFeatureLayer = CType(pLayer, IFeatureLayer)
                                intErrTracker = 5
                                If blnSelectAll = True Then
                                    pFeatureLayer.Selectable = True
                                Else
                                    pFeatureLayer.Selectable = False
                                End If
                            End If
                        Next intIndex
                    ElseIf (TypeOf pCurrLayer Is IFeatureLayer) Then
                        intErrTracker = 6
                        pFeatureLayer = CType(pCurrLayer, IFeatureLayer)
                        If blnSelectAll = True Then
                            pFeatureLayer.Selectable = True
                        Else
                            pFeatureLayer.Selectable = False
                        End If
                    End If
                End If
                pCurrLayer = pEnumLayer.Next
            Loop

            intErrTracker = 7
            ' With blnSelectAll True, the exempt name is ignored, since the layers were all just
            ' made selectable.
            If blnSelectAll = True Then
                Exit Sub
            End If

            intErrTracker = 8
            pCurrLayer = FindLayerByName(pApp, strExemptLayerName)
            If pCurrLayer IsNot Nothing Then
                intErrTracker = 9
                ' If the found layer is not a feature layer, this cast throws and the catch logs
                ' intErrTracker 9.
                pFeatureLayer = CType(pCurrLayer, IFeatureLayer)
                pFeatureLayer.Selectable = True
            End If

        Catch COMExc As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SetSelectableFeatureLayer"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString _
              & ", " & COMExc.Message _
              & ": intErrTracker = " & CStr(intErrTracker))
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CLayer.SetSelectableFeatureLayer"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message _
             & ": intErrTracker = " & CStr(intErrTracker))

        End Try
    End Sub

End Class
