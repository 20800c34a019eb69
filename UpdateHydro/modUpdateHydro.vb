' Drives a hydrology update from a settings file. LoadData fills a CInputParams from MapsPath.txt,
' and ValidateSpRefs checks that the shapefiles chosen for update share spatial reference names.
' Land use, soils and rainfall are each overlaid on sub basin polygons: one row per intersecting
' pair goes into a temporary DBF table in the output folder, and SumRemoveDuplicates then merges
' rows that repeat a code within a sub basin. Tc lines and sub basin polygons are instead edited
' in place, filling in lengths, basin ids and areas. Each Update routine calls its own Validate
' function first, and that function also sets the module's numeric-code flags, which the field
' builders, overlay loops and merge step later read.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports solbeZa.CErrMessage
Imports solbeZa.CStr
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem.esriUnitType
Imports System.Windows.Forms
Imports System.Collections.Specialized

''' <summary>
''' Every routine here handles errors the same way. It sets intErrTracker to a step number as work
''' proceeds and catches any COM or other exception locally. It logs the exception with that step
''' number and sets g_blnNoErrors to False. Nothing is rethrown, so a caller learns of failure only
''' through that flag or through a False return from a Validate function.
''' </summary>
Module modUpdateHydro
    '---------------------------------------------------------------------
    '  Module-level Variables to be used by all functions in this module
    '---------------------------------------------------------------------
    Friend g_CLogMessage As solbeZa.CLogMessage
    ''' <summary>
    ''' This module only ever sets this flag to False: in every catch block and whenever a validator
    ''' fails inside an Update routine. It never sets it back to True, so it reports whether any
    ''' step since the caller last set it has failed.
    ''' </summary>
    Friend g_blnNoErrors As Boolean
    ''' <summary>
    ''' Read here only by UpdateSoils and UpdateSubBasins, once after each sub basin feature;
    ''' nothing in this module sets it.
    ''' </summary>
    Friend g_blnCancelled As Boolean

    '-----------------------------------------------------------------------
    'Declare any needed values that should not be passed to each function
    Private m_blnLandUseFieldIsNumeric As Boolean
    ''' <summary>
    ''' This flag and the land use flag above record whether the chosen code field is Double or
    ''' Single (True) or String (False). ValidateLandUse and ValidateSoils set them; the field
    ''' builders, the overlay loops and SumRemoveDuplicates read them. Each flag therefore holds
    ''' whatever the latest validation of its layer found.
    ''' </summary>
    Private m_blnSoilsFieldIsNumeric As Boolean
    ''' <summary>
    ''' Set by ValidateRainfall in the same way. Read by SetupRainfallFields, UpdateRainfall, and
    ''' SumRemoveDuplicates when DupType is Rainfall.
    ''' </summary>
    Private m_blnRainfallFieldIsNumeric As Boolean

    ''' <summary>
    ''' Settings file that LoadData opens from the application's own folder.
    ''' </summary>
    Private Const m_strMapsPath As String = "MapsPath.txt"
    ''' <summary>
    ''' These names serve as field names in the shapefiles and in the temporary tables. Several
    ''' where clauses below spell BasinId and SubBasinId out literally, so those strings must change
    ''' together with these constants.
    ''' </summary>
    Private Const m_strBasinId As String = "BasinId"
    Private Const m_strSubBasinId As String = "SubBasinId"
    Private Const m_strLuCode As String = "LuCode"
    Private Const m_strAreaSF As String = "AreaSF"
    Private Const m_strSoilCode As String = "SoilCode"
    Private Const m_strLength As String = "Length"
    ''' <summary>
    ''' Optional field: when a land use or rainfall shapefile has a field of this name, its value is
    ''' copied into each output row under the same name.
    ''' </summary>
    Private Const m_strSupplement As String = "Supplement"
    Private Const m_strRainCode As String = "RainCode"

    ''' <summary>
    ''' Names of the temporary DBF tables that the land use, soils and rainfall routines create in
    ''' InputParams.OutputFolderPath.
    ''' </summary>
    Private Const m_strTempLuData As String = "TempLuData"     '.dbf
    Private Const m_strTempSoilData As String = "TempSoilData" '.dbf
    Private Const m_strTempRainData As String = "TempRainData" '.dbf

    ''' <summary>
    ''' Tells SumRemoveDuplicates which module flag decides whether a duplicated code is compared as
    ''' an unquoted number or as a quoted string.
    ''' </summary>
    Friend Enum DuplicateType
        LandUse = 1
        Soils = 2
        Rainfall = 3
    End Enum


    '========================================================
    '=== Begin Loading data values
    '========================================================
    Friend Sub LoadData(ByRef InputParams As CInputParams)
        ' Reads MapsPath.txt value by value into InputParams and logs each one. The twenty reads
        ' must keep the file's order, because each Input or LineInput call simply takes the next
        ' value. If a read fails, the properties not yet reached keep whatever InputParams already
        ' held.
        Dim intErrTracker As Integer
        Dim intFile As Integer
        Try
            '------------------------------------------------------------------------------
            'This sub reads the MapsPath.txt table and sets the input value parameters
            '  from this file.  It is expected that the first line is not blank and
            '  that the order of the fields in the MapsPath.txt table is according to
            '  the way these fields were written out by the project setup dialog.
            '------------------------------------------------------------------------------
            Dim strFilePath As String
            Dim strTemp As String
            Dim strFolderPath As String
            Dim strName As String
            Dim intLen As Integer

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            strTemp = ""
            strFolderPath = ""
            strName = ""

            ' This CSystem helper provides the StripTab, StripSlash and ParseFullName calls
            ' applied to each value below. It is built from the logger's current settings.
            Dim pUtilities As New solbeZa.CSystem(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            intErrTracker = 2
            ' FreeFile returns a file number not in use. The Finally block closes it again on both
            ' the normal and the failing path.
            intFile = FreeFile()
            strFilePath = My.Application.Info.DirectoryPath

            ' The settings file must sit beside the application. If it is missing, FileOpen
            ' throws, the general catch logs step 2, and InputParams is left untouched.
            FileOpen(intFile, strFilePath & "\" & m_strMapsPath, OpenMode.Input)

            'Major Basin ID
            intErrTracker = 3
            ' Input reads one field, ending at a comma or at the line end and dropping surrounding
            ' double quotes. A value that itself contains a comma must therefore be quoted in the
            ' file.
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            ' MajorBasinId later selects which sub basins the land use and soils updates visit.
            InputParams.MajorBasinId = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Major Basin ID: " & strTemp)

            intErrTracker = 4
            'Output folder path (points to project folder)
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            pUtilities.StripSlash(strTemp)
            ' OutputFolderPath is where UpdateLandUse, UpdateSoils and UpdateRainfall create their
            ' temporary DBF tables.
            InputParams.OutputFolderPath = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Output folder path: " & strTemp)

            intErrTracker = 5
            'Projection path and filename (set by system)
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            ' ParseFullName returns the folder and file parts through strFolderPath and strName.
            ' The projection file name keeps its extension, whereas the four shapefile names below
            ' have theirs trimmed.
            pUtilities.ParseFullName(strTemp, strFolderPath, strName)
            pUtilities.StripSlash(strFolderPath)
            InputParams.ProjectionFolderPath = strFolderPath

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Projection folder path: " & strFolderPath)

            intErrTracker = 6
            InputParams.ProjectionFileName = strName

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Projection file name: " & strName)

            'Landuse path and filename
            intErrTracker = 7
            ' LineInput takes the whole next line, commas included, so the land use path must
            ' stand alone on its own line. The soils, Tc and sub basins paths that follow go
            ' through Input instead.
            strTemp = LineInput(intFile)
            pUtilities.StripTab(strTemp)
            pUtilities.ParseFullName(strTemp, strFolderPath, strName)
            pUtilities.StripSlash(strFolderPath)
            InputParams.LandUseFolderPath = strFolderPath

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Land use folder path: " & strFolderPath)

            intErrTracker = 8
            intLen = Len(strName)
            ' Drops the last four characters, taken to be the .shp extension: "landuse.shp" (11
            ' characters) becomes "landuse". A name shorter than four characters makes Left throw
            ' on the negative length, which ends the load through the catch.
            strName = Left(strName, intLen - 4)
            InputParams.LandUseShapefileName = strName

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Land use shapefile name: " & strName)

            'Soils path and filename
            intErrTracker = 9
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            pUtilities.ParseFullName(strTemp, strFolderPath, strName)
            pUtilities.StripSlash(strFolderPath)
            InputParams.SoilsFolderPath = strFolderPath

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Soils folder path: " & strFolderPath)

            intErrTracker = 10
            ' Same four-character trim as for land use. The trimmed name is what
            ' OpenFClassFromShapefile later receives together with the folder.
            intLen = Len(strName)
            strName = Left(strName, intLen - 4)
            InputParams.SoilsShapefileName = strName

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Soils shapefile name: " & strName)

            'Tc path and filename
            intErrTracker = 11
            ' Read with Input, so this path runs only up to the next comma or line end unless it
            ' is quoted in the file.
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            pUtilities.ParseFullName(strTemp, strFolderPath, strName)
            pUtilities.StripSlash(strFolderPath)
            InputParams.TcFolderPath = strFolderPath

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Tc folder path: " & strFolderPath)

            intErrTracker = 12
            intLen = Len(strName)
            strName = Left(strName, intLen - 4)
            InputParams.TcShapefileName = strName

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Tc shapefile name: " & strName)

            'Sub basins path and filename
            intErrTracker = 13
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            pUtilities.ParseFullName(strTemp, strFolderPath, strName)
            pUtilities.StripSlash(strFolderPath)
            InputParams.SubBasinsFolderPath = strFolderPath

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Sub basins folder path: " & strFolderPath)

            intErrTracker = 14
            intLen = Len(strName)
            strName = Left(strName, intLen - 4)
            InputParams.SubBasinsShapefileName = strName

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Sub basins shapefile name: " & strName)

            'Daymet rainfall path and filename
            intErrTracker = 7
            ' Read with LineInput like the land use path, so this path too must fill a line of its
            ' own.
            strTemp = LineInput(intFile)
            pUtilities.StripTab(strTemp)
            pUtilities.ParseFullName(strTemp, strFolderPath, strName)
            pUtilities.StripSlash(strFolderPath)
            InputParams.RainFolderPath = strFolderPath

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Rainfall folder path: " & strFolderPath)

            intErrTracker = 8
            intLen = Len(strName)
            strName = Left(strName, intLen - 4)
            InputParams.RainShapefileName = strName

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Rainfall shapefile name: " & strName)

            '-----------------------
            'Landuse code field name
            intErrTracker = 15
            ' The five code and id field names follow in the order land use, soils, Tc, sub
            ' basins, rainfall. The validators pass them to FindField as given, so they must name
            ' fields that exist in the matching shapefiles.
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.LandUseField = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Land use code field name: " & strTemp)

            'Soil code field name
            intErrTracker = 16
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.SoilsField = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Soil code field name: " & strTemp)

            'Tc ID field name
            intErrTracker = 17
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.TcField = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Tc ID field name: " & strTemp)

            'Sub basin ID field name
            intErrTracker = 18
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.SubBasinsField = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Sub basin ID field name: " & strTemp)

            ' Rainfall code field name
            intErrTracker = 15
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.RainField = strTemp

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Rainfall code field name: " & strTemp)

            'Update land use flag (Yes - true; No - false)
            intErrTracker = 19
            ' The five update flags follow in the order land use, soils, Tc, sub basins, rainfall.
            ' ValidateSpRefs derives from them which shapefiles to open and compare.
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            ' CBool accepts True or False in any letter case, or numeric text in which zero is
            ' False and anything else True. Words such as Yes throw InvalidCastException and end
            ' the load at this step.
            InputParams.UpdateLandUse = CBool(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Update land use = " & CBool(strTemp))

            'Update soils flag (Yes - true; No - false)
            intErrTracker = 20
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.UpdateSoils = CBool(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Update soils = " & CBool(strTemp))

            'Update Tc flag (Yes - true; No - false)
            intErrTracker = 21
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.UpdateTc = CBool(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Update Tc = " & CBool(strTemp))

            'Update sub basins flag (Yes - true; No - false)
            intErrTracker = 22
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.UpdateSubBasins = CBool(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Update sub basins = " & CBool(strTemp))

            'Update rainfall flag (Yes - true; No - false)
            intErrTracker = 23
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.UpdateRain = CBool(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Update rainfall = " & CBool(strTemp))

            'Dialog left X coordinate (screen)
            intErrTracker = 24
            ' The last two values are the dialog's screen position, left X and then top Y.
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            ' CInt parses the text and rounds to the nearest whole number, with halves going to
            ' the even value, so 120.5 gives 120 and 121.5 gives 122. Non-numeric text throws.
            InputParams.DialogLeftX = CInt(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Dialog left X = " & strTemp)

            'Dialog top Y coordinate (screen)
            intErrTracker = 24
            Input(intFile, strTemp)
            pUtilities.StripTab(strTemp)
            InputParams.DialogTopY = CInt(strTemp)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Dialog left Y = " & strTemp)

            intErrTracker = 26
            ' Closes the file on success; the Finally block below issues the same close for every
            ' path out of the Try.
            FileClose(intFile)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            ' Only the flag records the failure; no message box is shown from this routine.
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Finally
            FileClose(intFile)
        End Try
    End Sub

    '========================================================
    '=== Begin Validating selected spatial references
    '========================================================
    Friend Function ValidateSpRefs(ByRef InputParams As CInputParams) As Boolean
        ' Opens each shapefile the selected updates need and reads its spatial reference name.
        ' Returns True only when fewer than two shapefiles were counted or every compared pair of
        ' names matches. A missing shapefile or a mismatch shows a message box and returns False.
        ' An exception leaves the result at the Boolean default of False and clears g_blnNoErrors.
        Dim intErrTracker As Integer
        Try
            '--------------------------------------------------------------------------
            'This function determines how many files are to be used and if they are 
            '  not, are consistent, or whether the number of input shapefiles is
            '  less than two.  In the latter case, the user has requested to cancel 
            '  operations.
            '--------------------------------------------------------------------------
            Dim blnUpdateLandUse As Boolean
            Dim blnUpdateSoils As Boolean
            Dim blnUpdateSubBasins As Boolean
            Dim blnUpdateTc As Boolean
            Dim blnUpdateRain As Boolean

            Dim blnError As Boolean         'False if no errors or cancelled
            Dim strLandUseSpRef As String
            Dim strSoilsSpRef As String
            Dim strSubBasinsSpRef As String
            Dim strTcSpRef As String
            Dim strRainSpRef As String

            Dim pLandUseFClass As IFeatureClass
            Dim pSoilsFClass As IFeatureClass
            Dim pSubBasinsFClass As IFeatureClass
            Dim pTcFClass As IFeatureClass
            Dim pRainfallFClass As IFeatureClass

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            ' This CGDB helper provides OpenFClassFromShapefile; every block below treats a
            ' Nothing result as a shapefile that cannot be found.
            Dim pUtilities As New solbeZa.CGDB(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            '----------------------------
            'Determine number of shapfiles.
            blnUpdateLandUse = False
            blnUpdateSoils = False
            blnUpdateSubBasins = False
            blnUpdateTc = False
            blnUpdateRain = False

            blnError = False        '-----If set to True by end of this function,
            '                              user cancelled or error encountered

            strLandUseSpRef = ""
            strSoilsSpRef = ""
            strSubBasinsSpRef = ""
            strTcSpRef = ""
            strRainSpRef = ""

            Dim intTotalShapefiles As Integer

            ' Counts each shapefile opened. The rules in the blocks below decide when sub basins
            ' are added to the count, and this count alone decides whether any comparison is made.
            intTotalShapefiles = 0

            intErrTracker = 2
            ' Land use, soils and rainfall each also switch on the sub basins shapefile, because
            ' their updates overlay those layers on sub basin polygons. The Tc and sub basins
            ' options switch on only themselves.
            If InputParams.UpdateLandUse = True Then
                blnUpdateLandUse = True
                blnUpdateSubBasins = True
            End If

            If InputParams.UpdateSoils = True Then
                blnUpdateSoils = True
                blnUpdateSubBasins = True
            End If

            If InputParams.UpdateSubBasins = True Then
                blnUpdateSubBasins = True
            End If

            If InputParams.UpdateTc = True Then
                blnUpdateTc = True
            End If

            If InputParams.UpdateRain = True Then
                blnUpdateRain = True
                blnUpdateSubBasins = True
            End If

            intErrTracker = 3
            ' The land use block opens land use and then sub basins, counting both. Later blocks
            ' test strSubBasinsSpRef for an empty string to tell whether sub basins were already
            ' read.
            If blnUpdateLandUse = True Then
                pLandUseFClass = pUtilities.OpenFClassFromShapefile( _
                    InputParams.LandUseFolderPath, InputParams.LandUseShapefileName)
                If (pLandUseFClass Is Nothing) Then
                    MsgBox("The input land use shapefile '" & InputParams.LandUseShapefileName & _
                        "'" & vbCrLf & "cannot be found at path " & _
                        InputParams.LandUseFolderPath & vbCrLf & _
                        "Please remedy this error and begin again.", _
                        MsgBoxStyle.Exclamation, "Input Land Use Shapefile")
                    ValidateSpRefs = False
                    Exit Function
                End If

                Dim pGeoDatasetTemp As IGeoDataset
                pGeoDatasetTemp = DirectCast(pLandUseFClass, IGeoDataset)

                ' Spatial references are compared only by this Name text, so two layers match
                ' exactly when their names are identical strings.
                strLandUseSpRef = pGeoDatasetTemp.SpatialReference.Name
                intTotalShapefiles = intTotalShapefiles + 1
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                g_CLogMessage.LogMessageNew("Land use spatial reference: " & strLandUseSpRef)

                intErrTracker = 4
                ' Sub basins are opened right after land use. The soils block and the generic sub
                ' basins block therefore find a non-empty name and do not reopen it.
                pSubBasinsFClass = pUtilities.OpenFClassFromShapefile( _
                    InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)
                If (pSubBasinsFClass Is Nothing) Then
                    MsgBox("The input sub basins shapefile '" & InputParams.SubBasinsShapefileName & _
                        "'" & vbCrLf & "cannot be found at path " & _
                        InputParams.SubBasinsFolderPath & vbCrLf & _
                        "Please remedy this error and begin again.", _
                        MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
                    ValidateSpRefs = False
                    Exit Function
                End If

                pGeoDatasetTemp = DirectCast(pSubBasinsFClass, IGeoDataset)
                strSubBasinsSpRef = pGeoDatasetTemp.SpatialReference.Name
                intTotalShapefiles = intTotalShapefiles + 1
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & strSubBasinsSpRef)
            End If

            intErrTracker = 5
            ' Soils is opened and counted whenever the soils option is on.
            If blnUpdateSoils = True Then
                pSoilsFClass = pUtilities.OpenFClassFromShapefile( _
                    InputParams.SoilsFolderPath, InputParams.SoilsShapefileName)
                If (pSoilsFClass Is Nothing) Then
                    MsgBox("The input soils shapefile '" & InputParams.SoilsShapefileName & _
                        "'" & vbCrLf & "cannot be found at path " & _
                        InputParams.SoilsFolderPath & vbCrLf & _
                        "Please remedy this error and begin again.", _
                        MsgBoxStyle.Exclamation, "Input Soils Shapefile")
                    ValidateSpRefs = False
                    Exit Function
                End If

                intErrTracker = 6
                Dim pGeoDatasetTemp As IGeoDataset
                pGeoDatasetTemp = DirectCast(pSoilsFClass, IGeoDataset)
                strSoilsSpRef = pGeoDatasetTemp.SpatialReference.Name
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                g_CLogMessage.LogMessageNew("Soils spatial reference: " & strSoilsSpRef)
                intTotalShapefiles = intTotalShapefiles + 1

                intErrTracker = 7
                ' An empty name means the land use block did not run, so sub basins are opened and
                ' counted here instead; otherwise the name already read is reused.
                If strSubBasinsSpRef = "" Then
                    pSubBasinsFClass = pUtilities.OpenFClassFromShapefile( _
                        InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)
                    If (pSubBasinsFClass Is Nothing) Then
                        MsgBox("The input sub basins shapefile '" & InputParams.SubBasinsShapefileName & _
                            "'" & vbCrLf & "cannot be found at path " & _
                            InputParams.SubBasinsFolderPath & vbCrLf & _
                            "Please remedy this error and begin again.", _
                            MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
                        ValidateSpRefs = False
                        Exit Function
                    End If

                    pGeoDatasetTemp = DirectCast(pSubBasinsFClass, IGeoDataset)
                    strSubBasinsSpRef = pGeoDatasetTemp.SpatialReference.Name
                    intTotalShapefiles = intTotalShapefiles + 1
                    g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                    g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & strSubBasinsSpRef)
                End If

            End If

            intErrTracker = 8
            ' Reached with an empty name only when sub basins were switched on by the sub basins
            ' or rainfall option alone. In the rainfall case the file is opened here and then
            ' again in the rainfall block.
            If blnUpdateSubBasins = True Then
                If strSubBasinsSpRef = "" Then
                    pSubBasinsFClass = pUtilities.OpenFClassFromShapefile( _
                        InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)
                    If (pSubBasinsFClass Is Nothing) Then
                        MsgBox("The input sub basins shapefile '" & InputParams.SubBasinsShapefileName & _
                            "'" & vbCrLf & "cannot be found at path " & _
                            InputParams.SubBasinsFolderPath & vbCrLf & _
                            "Please remedy this error and begin again.", _
                            MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
                        ValidateSpRefs = False
                        Exit Function
                    End If

                    intErrTracker = 9
                    Dim pGeoDatasetTemp As IGeoDataset
                    pGeoDatasetTemp = DirectCast(pSubBasinsFClass, IGeoDataset)
                    strSubBasinsSpRef = pGeoDatasetTemp.SpatialReference.Name
                    intTotalShapefiles = intTotalShapefiles + 1
                    g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                    g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & strSubBasinsSpRef)
                End If
            End If

            intErrTracker = 10
            If blnUpdateTc = True Then
                ' Tc is opened on its own and does not switch on sub basins here.
                pTcFClass = pUtilities.OpenFClassFromShapefile( _
                    InputParams.TcFolderPath, InputParams.TcShapefileName)
                If (pTcFClass Is Nothing) Then
                    MsgBox("The input Tc shapefile '" & InputParams.TcShapefileName & _
                        "'" & vbCrLf & "cannot be found at path " & _
                        InputParams.TcFolderPath & vbCrLf & _
                        "Please remedy this error and begin again.", _
                        MsgBoxStyle.Exclamation, "Input Tc Shapefile")
                    ValidateSpRefs = False
                    Exit Function
                End If

                intErrTracker = 11
                Dim pGeoDatasetTemp As IGeoDataset
                pGeoDatasetTemp = DirectCast(pTcFClass, IGeoDataset)
                strTcSpRef = pGeoDatasetTemp.SpatialReference.Name
                intTotalShapefiles = intTotalShapefiles + 1
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                g_CLogMessage.LogMessageNew("Tc spatial reference: " & strTcSpRef)
            End If

            intErrTracker = 12
            ' The rainfall block reopens sub basins every time it runs and overwrites
            ' strSubBasinsSpRef with the name read from the same file.
            If blnUpdateRain = True Then
                pRainfallFClass = pUtilities.OpenFClassFromShapefile( _
                    InputParams.RainFolderPath, InputParams.RainShapefileName)
                If (pRainfallFClass Is Nothing) Then
                    MsgBox("The input rainfall shapefile '" & InputParams.RainShapefileName & _
                        "'" & vbCrLf & "cannot be found at path " & _
                        InputParams.RainFolderPath & vbCrLf & _
                        "Please remedy this error and begin again.", _
                        MsgBoxStyle.Exclamation, "Input Rainfall Shapefile")
                    ValidateSpRefs = False
                    Exit Function
                End If

                Dim pGeoDatasetTemp As IGeoDataset
                pGeoDatasetTemp = DirectCast(pRainfallFClass, IGeoDataset)
                strRainSpRef = pGeoDatasetTemp.SpatialReference.Name
                intTotalShapefiles = intTotalShapefiles + 1
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                g_CLogMessage.LogMessageNew("Rainfall spatial reference: " & strRainSpRef)

                intErrTracker = 13
                pSubBasinsFClass = pUtilities.OpenFClassFromShapefile( _
                    InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)
                If (pSubBasinsFClass Is Nothing) Then
                    MsgBox("The input sub basins shapefile '" & InputParams.SubBasinsShapefileName & _
                        "'" & vbCrLf & "cannot be found at path " & _
                        InputParams.SubBasinsFolderPath & vbCrLf & _
                        "Please remedy this error and begin again.", _
                        MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
                    ValidateSpRefs = False
                    Exit Function
                End If

                pGeoDatasetTemp = DirectCast(pSubBasinsFClass, IGeoDataset)
                strSubBasinsSpRef = pGeoDatasetTemp.SpatialReference.Name

                ' Sub basins are added to the count here only when land use is off. Example: with
                ' land use and rainfall chosen, the count is land use 1, sub basins 1 and rainfall
                ' 1, a total of 3.
                If blnUpdateLandUse = False Then
                    intTotalShapefiles = intTotalShapefiles + 1
                End If
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
                g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & strSubBasinsSpRef)
            End If

            intErrTracker = 14
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
            g_CLogMessage.LogMessageNew("Number of input shapefiles to be used: " & _
                intTotalShapefiles)

            ' Example: choosing only Tc counts 1, as does choosing only sub basins, so no
            ' comparison is made and True is returned. Land use alone counts 2 (land use plus sub
            ' basins) and goes on to the comparisons.
            If intTotalShapefiles < 2 Then
                'No need to notify user as CInputParams form does this
                ValidateSpRefs = True
                Exit Function
            End If

            '----------------------------------------------------------
            'Compare spatial reference of each shapefile to the others
            '----------------------------------------------------------
            'Compare spatial references of other shapefiles to land use
            '----------------------------------------------------------
            intErrTracker = 15
            ' blnError only ever moves from False to True, so one mismatching pair among several
            ' is enough to fail. Each check involves only layers that were opened, because a layer
            ' not opened still holds an empty name.
            If blnUpdateLandUse = True Then
                If strLandUseSpRef <> strSubBasinsSpRef Then
                    blnError = True
                End If
                ' Soils is compared with land use only when both options are on.
                If blnUpdateSoils = True Then
                    If strLandUseSpRef <> strSoilsSpRef Then
                        blnError = True
                    End If
                End If
                If blnUpdateTc = True Then
                    If strLandUseSpRef <> strTcSpRef Then
                        blnError = True
                    End If
                End If
            End If

            '----------------------------------------------------------
            'Compare spatial reference of other shapefiles to soils
            '----------------------------------------------------------
            intErrTracker = 16
            ' Soils is compared with sub basins always, and with Tc when that option is also on.
            If blnUpdateSoils = True Then
                If strSoilsSpRef <> strSubBasinsSpRef Then
                    blnError = True
                End If
                If blnUpdateTc = True Then
                    If strSoilsSpRef <> strTcSpRef Then
                        blnError = True
                    End If
                End If
            End If

            '----------------------------------------------------------
            'Compare spatial reference of other shapefiles to sub basin
            '----------------------------------------------------------
            intErrTracker = 17
            ' Sub basins and Tc are compared when both are in use.
            If blnUpdateSubBasins = True Then
                If blnUpdateTc = True Then
                    If strSubBasinsSpRef <> strTcSpRef Then
                        blnError = True
                    End If
                End If
            End If

            '----------------------------------------------------------
            'Compare spatial reference of rainfall to others
            '----------------------------------------------------------
            intErrTracker = 18
            ' Rainfall is compared with sub basins always, and with soils and Tc when those
            ' options are on.
            If blnUpdateRain = True Then
                If strRainSpRef <> strSubBasinsSpRef Then
                    blnError = True
                End If
                If blnUpdateSoils = True Then
                    If strRainSpRef <> strSoilsSpRef Then
                        blnError = True
                    End If
                End If
                If blnUpdateTc = True Then
                    If strRainSpRef <> strTcSpRef Then
                        blnError = True
                    End If
                End If
            End If

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
            g_CLogMessage.LogMessageNew("Leaving")

            intErrTracker = 19
            ' A single message covers every mismatch found and does not say which layers differ.
            If blnError = True Then
                MsgBox("The input shapefiles to be applied have inconsistent spatial" & vbCrLf & _
                    "references.  Please remedy this error and begin again.", _
                    MsgBoxStyle.Exclamation, "Input Spatial References")
                ValidateSpRefs = False
                Exit Function
            End If

            ValidateSpRefs = True
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            ' The function result is never assigned on this path, so the function returns False.
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Function

    '========================================================
    '=== Begin Updating Land Use
    '========================================================
    Friend Sub UpdateLandUse(ByVal InputParams As CInputParams, _
            ByRef pBar As ProgressBar)
        ' Builds TempLuData in the output folder. For each sub basin of the major basin, it finds
        ' the land use polygons that intersect it and writes one row per pair. Each row holds
        ' basin id, sub basin id, land use code, intersection area and any Supplement value. Rows
        ' that repeat a code within a sub basin are then merged.
        Dim intErrTracker As Integer
        Try
            '-------------------------------------------------------------
            'This function creates a table of attribute data for the land
            'use shapefile
            '-------------------------------------------------------------
            Dim blnSupplement As Boolean
            Dim strBasinId As String        'Major basin id (from file main table)
            Dim strSubBasinId As String     'Sub basin id from sub basin shapefile
            Dim intLuFieldIndex As Integer
            Dim intSuppFieldIndex As Integer
            Dim intSubBasinFieldIndex As Integer
            Dim intBasinIdIndex As Integer
            Dim intSubBasinIdIndex As Integer
            Dim intLuCodeIndex As Integer
            Dim intAreaSFIndex As Integer
            Dim intSupplementIndex As Integer
            Dim dblLuCode As Double
            Dim intIntersectArea As Integer
            Dim blnContinue As Boolean

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            Dim pUtilities As New solbeZa.CGDB(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pGeometry As New solbeZa.CGeometry(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pLandUseFClass As IFeatureClass
            Dim pSubBasinFClass As IFeatureClass

            ' Both shapefiles are opened from the folder and trimmed name read by LoadData. If
            ' either comes back as Nothing, ValidateLandUse fails at its first step.
            pLandUseFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.LandUseFolderPath, InputParams.LandUseShapefileName)
            pSubBasinFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)

            'Validate the sub basin area shapefile plus the land use fclass
            If ValidateLandUse(InputParams, pLandUseFClass, pSubBasinFClass) _
                    = False Then
                ' The validator has already shown its message. It has also set
                ' m_blnLandUseFieldIsNumeric, which SetupLandUseFields, the loop below and
                ' SumRemoveDuplicates all rely on.
                g_blnNoErrors = False
                Exit Sub
            End If

            Dim scSubBasinIds As New StringCollection
            Dim strCurrentLuCode As String
            strCurrentLuCode = ""

            intErrTracker = 2
            pBar.Minimum = 0
            ' The maximum counts every feature in the sub basins shapefile, not only those of the
            ' major basin. An empty shapefile gives a maximum of 0; setting Value to 1 then
            ' throws, and the catch logs it at step 2.
            pBar.Maximum = pSubBasinFClass.FeatureCount(Nothing)
            pBar.Value = 1
            pBar.Step = 1

            Dim pSpFilter As ISpatialFilter
            ' One filter is reused for every sub basin, with only its Geometry replaced. The
            ' Intersects relation returns each land use polygon that shares any part of the sub
            ' basin, boundary included.
            pSpFilter = New SpatialFilter
            With pSpFilter
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            intErrTracker = 3
            'Get the add field indexes of the various land use fields
            intLuFieldIndex = pLandUseFClass.FindField(InputParams.LandUseField)
            ' FindField returns -1 when there is no Supplement field. In that case the output
            ' table gets four fields instead of five, and no supplement values are copied.
            intSuppFieldIndex = pLandUseFClass.FindField(m_strSupplement)
            Dim pField As IField
            If intSuppFieldIndex = -1 Then
                blnSupplement = False
                pField = Nothing
            Else
                blnSupplement = True
                pField = pLandUseFClass.Fields.Field(intSuppFieldIndex)
            End If
            ' The sub basin id field named in the settings supplies the id stored in each row and
            ' collected for the merge step.
            intSubBasinFieldIndex = pSubBasinFClass.FindField(InputParams.SubBasinsField)

            intErrTracker = 4
            Dim pFields As IFields
            ' Must follow ValidateLandUse, because the LuCode field type is chosen from
            ' m_blnLandUseFieldIsNumeric. pField carries the source Supplement field, or Nothing
            ' when there is none.
            pFields = SetupLandUseFields(blnSupplement, pField)

            'Create table to save the land use data
            Dim pLuDataTable As ITable
            pLuDataTable = pUtilities.CreateDBFTable _
                (Nothing, InputParams.OutputFolderPath, m_strTempLuData, pFields)

            Dim pLuDataCursor As ICursor
            ' Insert(True) gives a buffered insert cursor, so rows may sit in memory until the
            ' Flush after the loop.
            pLuDataCursor = pLuDataTable.Insert(True)
            Dim pRowBuffer As IRowBuffer
            ' One row buffer serves every insert; each InsertRow copies the buffer's current
            ' values into a new table row.
            pRowBuffer = pLuDataTable.CreateRowBuffer

            intErrTracker = 5
            With pLuDataTable
                ' Indexes are looked up by name in the new table, so they follow whatever order
                ' SetupLandUseFields gave the fields.
                intBasinIdIndex = .FindField(m_strBasinId)
                intSubBasinIdIndex = .FindField(m_strSubBasinId)
                intLuCodeIndex = .FindField(m_strLuCode)
                intAreaSFIndex = .FindField(m_strAreaSF)
                intSupplementIndex = .FindField(m_strSupplement)
            End With

            intErrTracker = 6
            'Select the sub basins of the major basin
            Dim pQueryFilter As IQueryFilter
            Dim pLuFeatCursor As IFeatureCursor
            Dim pLuFeature As IFeature
            Dim pSubBasinFeatCursor As IFeatureCursor
            Dim pSubBasinFeature As IFeature

            strBasinId = InputParams.MajorBasinId
            pQueryFilter = New QueryFilter
            ' Single quotes in the basin id are doubled to form the SQL literal: an id of A'1
            ' becomes BasinId = 'A''1'. The literal BasinId in this clause must match
            ' m_strBasinId.
            pQueryFilter.WhereClause = "BasinId" & " = '" & Replace(strBasinId, "'", "''") & "'"
            ' Passing False gives a non-recycling cursor, so each feature fetched is its own
            ' object.
            pSubBasinFeatCursor = pSubBasinFClass.Search(pQueryFilter, False)
            intErrTracker = 7
            pSubBasinFeature = pSubBasinFeatCursor.NextFeature

            Dim geometryCopy As IGeometry
            Dim geometry As IGeometry
            ' blnContinue drives the every-second-sub-basin progress step at the bottom of the
            ' loop.
            blnContinue = True
            Do Until pSubBasinFeature Is Nothing
                intErrTracker = 8
                ' One entry is added per sub basin feature visited. SumRemoveDuplicates later
                ' walks this list in the same order, so an id shared by two features appears, and
                ' is processed, twice.
                strSubBasinId = CStr(pSubBasinFeature.Value(intSubBasinFieldIndex))
                scSubBasinIds.Add(strSubBasinId)

                ' ShapeCopy supplies a copy of the geometry, so SimplifyNorbelor works on the copy
                ' and the stored sub basin shape is left alone.
                geometryCopy = pSubBasinFeature.ShapeCopy
                pGeometry.SimplifyNorbelor(geometryCopy)
                intErrTracker = 9
                pSpFilter.Geometry = geometryCopy

                ' A fresh cursor over the land use layer is opened for each sub basin, filtered by
                ' that sub basin's simplified copy.
                pLuFeatCursor = pLandUseFClass.Search(pSpFilter, False)
                pLuFeature = pLuFeatCursor.NextFeature
                Do Until pLuFeature Is Nothing
                    intErrTracker = 10
                    ' Only one of dblLuCode or strCurrentLuCode is refreshed for each feature,
                    ' chosen by the flag set in ValidateLandUse. The row buffer below reads the
                    ' same one.
                    If m_blnLandUseFieldIsNumeric = True Then
                        dblLuCode = CDbl(pLuFeature.Value(intLuFieldIndex))
                    Else
                        strCurrentLuCode = CStr(pLuFeature.Value(intLuFieldIndex))
                    End If
                    intErrTracker = 11
                    ' The land use geometry is copied and simplified in the same way as the sub
                    ' basin before the two are intersected.
                    geometry = pLuFeature.ShapeCopy
                    pGeometry.SimplifyNorbelor(geometry)

                    intErrTracker = 110
                    Dim igeo As IGeometry
                    ' The intersection of the two copies is requested as a two-dimensional result,
                    ' and its area is then read through IArea.
                    igeo = pGeometry.IntersectNorbelor(geometryCopy, _
                        geometry, esriGeometryDimension.esriGeometry2Dimension)
                    '-------------------
                    'Compute intersect area, round to nearest foot
                    Dim pArea As IArea
                    intErrTracker = 112
                    pArea = CType(igeo, IArea)
                    intErrTracker = 113
                    ' CInt rounds to the nearest whole number, with halves going to the even
                    ' value: an area of 1234.5 is stored as 1234 and one of 1235.5 as 1236. Areas
                    ' above 2,147,483,647 overflow and end the update through the catch.
                    intIntersectArea = CInt(pArea.Area)

                    intErrTracker = 12
                    With pRowBuffer
                        ' Every row carries the major basin id from LoadData, because only that
                        ' basin's sub basins are visited.
                        .Value(intBasinIdIndex) = strBasinId
                        .Value(intSubBasinIdIndex) = strSubBasinId
                        If m_blnLandUseFieldIsNumeric = True Then
                            .Value(intLuCodeIndex) = dblLuCode
                        Else
                            .Value(intLuCodeIndex) = strCurrentLuCode
                        End If
                        .Value(intAreaSFIndex) = intIntersectArea

                        ' The Supplement value is converted to match the field type taken from the
                        ' land use shapefile; the types handled are Double, Single, Integer and
                        ' SmallInteger.
                        If blnSupplement = True Then
                            intErrTracker = 13
                            If pField.Type = esriFieldType.esriFieldTypeDouble Then
                                .Value(intSupplementIndex) = CDbl(pLuFeature.Value(intSuppFieldIndex))
                            ElseIf pField.Type = esriFieldType.esriFieldTypeSingle Then
                                .Value(intSupplementIndex) = CSng(pLuFeature.Value(intSuppFieldIndex))
                            ElseIf pField.Type = esriFieldType.esriFieldTypeInteger Then
                                .Value(intSupplementIndex) = CInt(pLuFeature.Value(intSuppFieldIndex))
                            ElseIf pField.Type = esriFieldType.esriFieldTypeSmallInteger Then
                                .Value(intSupplementIndex) = CShort(pLuFeature.Value(intSuppFieldIndex))
                            End If
                        End If
                    End With

                    intErrTracker = 14
                    ' Each intersecting pair gets its own row here; rows with the same code in the
                    ' same sub basin are combined later, not here.
                    pLuDataCursor.InsertRow(pRowBuffer)
                    pLuFeature = pLuFeatCursor.NextFeature
                Loop

                intErrTracker = 15
                pSubBasinFeature = pSubBasinFeatCursor.NextFeature
                ' The toggle advances the bar only on every second sub basin. Example: with 5 sub
                ' basins it steps after the 2nd and 4th. SumRemoveDuplicates then steps the same
                ' bar the same way over the same 5 ids, 2 more times.
                blnContinue = Not blnContinue
                If blnContinue = True Then
                    pBar.PerformStep()
                    Application.DoEvents()
                End If
            Loop

            intErrTracker = 16
            ' Flush writes out the buffered inserts, so SumRemoveDuplicates finds every row when
            ' it searches the table.
            pLuDataCursor.Flush()

            intErrTracker = 17
            ' No basin id list is passed, so merging groups rows by sub basin id alone. That is
            ' enough here because every row carries the one major basin id.
            SumRemoveDuplicates(pLuDataTable, scSubBasinIds, m_strLuCode, pBar, _
                DuplicateType.LandUse)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Sub
    '========================================================
    '=== Begin Validating selected landuse and sub basin shapefiles
    '========================================================
    Friend Function ValidateLandUse(ByRef InputParams As CInputParams, _
            ByRef pLandUseFClass As IFeatureClass, _
            ByRef pSubBasinsFClass As IFeatureClass) As Boolean
        ' Checks, in a fixed order, that land use is a polygon layer with a Double, Single or
        ' String code field. Then checks that sub basins is a polygon layer with String BasinId
        ' and sub basin id fields. The first failure shows a message naming the file, path and
        ' field, then returns False; passing every check returns True.
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function checks to be sure the land use shapefile 
            'is polygon and that the needed attributes exist with the
            'proper attribute types.  This function also checks the
            'sub basins shapefile to see if it is a polygon and if
            'the required attributes exist with the correct types.
            '-----------------------------------------------------
            Dim pDataset As IDataset
            Dim pField As IField
            Dim intFieldIndex As Integer

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
            g_CLogMessage.LogMessageNew("Entering")
            ' The result starts as False, so an exception caught below also yields False.
            ValidateLandUse = False

            intErrTracker = 1
            ' If the shapefile was not found the class is Nothing; the ShapeType read then throws
            ' and the catch logs step 1.
            pDataset = DirectCast(pLandUseFClass, IDataset)
            '---------------------------------------------------------
            'Validate that the land use shapefile is a polygon geometry type
            '---------------------------------------------------------
            If pLandUseFClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the land use shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pLandUseFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Land Use Shapefile")
                ValidateLandUse = False
                Exit Function
            End If

            intErrTracker = 2
            '---------------------------------------------------------
            'Validate that the land use shapefile has the land use field
            '---------------------------------------------------------
            intFieldIndex = pLandUseFClass.FindField(InputParams.LandUseField)
            If intFieldIndex = -1 Then
                MsgBox("The land use shapefile is missing the '" & _
                    InputParams.LandUseField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pLandUseFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.LandUseField, _
                    MsgBoxStyle.Exclamation, "Land Use Field")
                ValidateLandUse = False
                Exit Function
            End If

            '---------------------------------------------------------------
            'Validate that the land use shapefile land use field is char or numeric
            '---------------------------------------------------------------
            intErrTracker = 3
            pField = pLandUseFClass.Fields.Field(intFieldIndex)
            ' Besides validating, this sets m_blnLandUseFieldIsNumeric as a side effect, before
            ' the sub basin checks run. Integer and SmallInteger code fields fall into Case Else
            ' and are rejected with every other type.
            Select Case pField.Type
                Case esriFieldType.esriFieldTypeDouble
                    m_blnLandUseFieldIsNumeric = True
                Case esriFieldType.esriFieldTypeSingle
                    m_blnLandUseFieldIsNumeric = True
                Case esriFieldType.esriFieldTypeString
                    m_blnLandUseFieldIsNumeric = False
                Case Else
                    MsgBox("The type of the '" & InputParams.LandUseField & _
                        "' field in the land use shapefile" & vbCrLf & _
                        "should be character or decimal.  Please remedy this error " & _
                        "and begin again." & vbCrLf & vbCrLf & _
                        "Filename: " & pLandUseFClass.AliasName & vbCrLf & _
                        "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                        "Field name: " & InputParams.LandUseField, _
                        MsgBoxStyle.Exclamation, "Land Use Field")
                    ValidateLandUse = False
                    Exit Function
            End Select

            '---------------------------------------------------------
            'Validate that the sub basins shapefile is a polygon geometry type
            '---------------------------------------------------------
            intErrTracker = 4
            pDataset = DirectCast(pSubBasinsFClass, IDataset)
            If pSubBasinsFClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
                ValidateLandUse = False
                Exit Function
            End If

            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the basin ID field
            '---------------------------------------------------------
            intErrTracker = 5
            ' BasinId is required as text because UpdateLandUse selects sub basins with a quoted
            ' literal on this field.
            intFieldIndex = pSubBasinsFClass.FindField(m_strBasinId)
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateLandUse = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile basin id field is character
            '-------------------------------------------------
            intErrTracker = 6
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateLandUse = False
                Exit Function
            End If

            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the sub basin ID field
            '---------------------------------------------------------
            intErrTracker = 7
            ' The sub basin id field named in MapsPath.txt must be text. Its values are stored in
            ' the string SubBasinId field of the output table and are compared as quoted literals
            ' in SumRemoveDuplicates.
            intFieldIndex = pSubBasinsFClass.FindField(InputParams.SubBasinsField)
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the '" & _
                    InputParams.SubBasinsField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SubBasinsField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateLandUse = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile sub basin id field is character
            '-------------------------------------------------
            intErrTracker = 8
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the '" & InputParams.SubBasinsField & _
                    "' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SubBasinsField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateLandUse = False
                Exit Function
            End If

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
            g_CLogMessage.LogMessageNew("Leaving")
            ValidateLandUse = True
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Function

    '========================================================
    '=== Begin Updating Rainfall
    '========================================================
    Friend Sub UpdateRainfall(ByVal InputParams As CInputParams, _
            ByRef pBar As ProgressBar)
        ' Builds TempRainData the same way UpdateLandUse builds its table, but with a different
        ' scope. Every sub basin feature is visited, not only those of the major basin, and each
        ' row takes its basin id from the sub basin feature. The basin ids collected alongside the
        ' sub basin ids let SumRemoveDuplicates keep rows from different basins apart.
        Dim intErrTracker As Integer
        Try
            '-------------------------------------------------------------
            'This function creates a table of attribute data for the
            'rainfall shapefile
            '-------------------------------------------------------------
            Dim blnSupplement As Boolean
            Dim strBasinId As String        'Basin id from sub basin shapefile
            Dim strSubBasinId As String     'Sub basin id from sub basin shapefile
            Dim intBasinFieldIndex As Integer
            Dim intSubBasinFieldIndex As Integer
            Dim intRainFieldIndex As Integer
            Dim intSuppFieldIndex As Integer
            Dim intBasinIdIndex As Integer
            Dim intSubBasinIdIndex As Integer
            Dim intRainCodeIndex As Integer
            Dim intAreaSFIndex As Integer
            Dim intSupplementIndex As Integer
            Dim dblRainCode As Double
            Dim intIntersectArea As Integer
            Dim blnContinue As Boolean

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            Dim pUtilities As New solbeZa.CGDB(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pGeometry As New solbeZa.CGeometry(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pRainfallFClass As IFeatureClass
            Dim pSubBasinFClass As IFeatureClass

            ' Opened from the folder and trimmed names read by LoadData; a Nothing result fails
            ' inside ValidateRainfall at its first step.
            pRainfallFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.RainFolderPath, InputParams.RainShapefileName)
            pSubBasinFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)

            'Validate the Rainfall area shapefile plus the sub basins fclass
            If ValidateRainfall(InputParams, pRainfallFClass, pSubBasinFClass) _
                    = False Then
                ' ValidateRainfall sets m_blnRainfallFieldIsNumeric, which SetupRainfallFields,
                ' the loop below and the merge step all depend on, so it must run before them.
                g_blnNoErrors = False
                Exit Sub
            End If
            Dim scSubBasinIds As New StringCollection
            Dim scBasinIds As New StringCollection
            Dim strCurrentRainCode As String
            strCurrentRainCode = ""

            intErrTracker = 2
            pBar.Minimum = 0
            ' Here the maximum equals the number of sub basins actually visited, since no basin
            ' filter is applied. An empty shapefile still makes the Value assignment below throw.
            pBar.Maximum = pSubBasinFClass.FeatureCount(Nothing)
            pBar.Value = 1
            pBar.Step = 1


            Dim pSpFilter As ISpatialFilter
            pSpFilter = New SpatialFilter
            With pSpFilter
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            intErrTracker = 3
            'Get the add field indexes of the various Rainfall fields
            intRainFieldIndex = pRainfallFClass.FindField(InputParams.RainField)
            ' As with land use, an absent Supplement field gives -1 and a four-field table with no
            ' supplement values.
            intSuppFieldIndex = pRainfallFClass.FindField(m_strSupplement)
            Dim pField As IField
            If intSuppFieldIndex = -1 Then
                blnSupplement = False
                pField = Nothing
            Else
                blnSupplement = True
                pField = pRainfallFClass.Fields.Field(intSuppFieldIndex)
            End If
            ' BasinId is read from the sub basins shapefile itself, because rows are not limited
            ' to one major basin.
            intBasinFieldIndex = pSubBasinFClass.FindField(m_strBasinId)
            intSubBasinFieldIndex = pSubBasinFClass.FindField(InputParams.SubBasinsField)

            intErrTracker = 4
            Dim pFields As IFields
            ' Must follow ValidateRainfall, because the RainCode field type comes from
            ' m_blnRainfallFieldIsNumeric.
            pFields = SetupRainfallFields(blnSupplement, pField)

            'Create table to save the Rainfall data
            Dim pRainDataTable As ITable
            pRainDataTable = pUtilities.CreateDBFTable _
                (Nothing, InputParams.OutputFolderPath, m_strTempRainData, pFields)

            Dim pRainDataCursor As ICursor
            ' A buffered insert cursor; its rows are written out by the Flush after the loop.
            pRainDataCursor = pRainDataTable.Insert(True)
            Dim pRowBuffer As IRowBuffer
            pRowBuffer = pRainDataTable.CreateRowBuffer

            intErrTracker = 5
            With pRainDataTable
                intBasinIdIndex = .FindField(m_strBasinId)
                intSubBasinIdIndex = .FindField(m_strSubBasinId)
                intRainCodeIndex = .FindField(m_strRainCode)
                intAreaSFIndex = .FindField(m_strAreaSF)
                intSupplementIndex = .FindField(m_strSupplement)
            End With

            intErrTracker = 6
            Dim pRainFeatCursor As IFeatureCursor
            Dim pRainFeature As IFeature
            Dim pSubBasinFeatCursor As IFeatureCursor
            Dim pSubBasinFeature As IFeature

            'Loop through all sub basins and do intersects
            pSubBasinFeatCursor = pSubBasinFClass.Search(Nothing, False)
            intErrTracker = 7
            pSubBasinFeature = pSubBasinFeatCursor.NextFeature

            Dim geometryCopy As IGeometry
            Dim geometry As IGeometry
            blnContinue = True
            Do Until pSubBasinFeature Is Nothing
                intErrTracker = 8
                strBasinId = CStr(pSubBasinFeature.Value(intBasinFieldIndex))
                strSubBasinId = CStr(pSubBasinFeature.Value(intSubBasinFieldIndex))
                ' The two collections grow together, so index i in each refers to the same sub
                ' basin feature; SumRemoveDuplicates relies on that pairing.
                scSubBasinIds.Add(strSubBasinId)
                scBasinIds.Add(strBasinId)

                geometryCopy = pSubBasinFeature.ShapeCopy
                pGeometry.SimplifyNorbelor(geometryCopy)
                intErrTracker = 9
                pSpFilter.Geometry = geometryCopy

                ' The shared Intersects filter returns every rainfall polygon that shares any part
                ' of the simplified sub basin.
                pRainFeatCursor = pRainfallFClass.Search(pSpFilter, False)
                pRainFeature = pRainFeatCursor.NextFeature
                Do Until pRainFeature Is Nothing
                    intErrTracker = 10
                    If m_blnRainfallFieldIsNumeric = True Then
                        dblRainCode = CDbl(pRainFeature.Value(intRainFieldIndex))
                    Else
                        strCurrentRainCode = CStr(pRainFeature.Value(intRainFieldIndex))
                    End If
                    intErrTracker = 11
                    geometry = pRainFeature.ShapeCopy
                    pGeometry.SimplifyNorbelor(geometry)

                    intErrTracker = 110
                    Dim igeo As IGeometry
                    igeo = pGeometry.IntersectNorbelor(geometryCopy, _
                        geometry, esriGeometryDimension.esriGeometry2Dimension)
                    '-------------------
                    'Compute intersect area, round to nearest foot
                    Dim pArea As IArea
                    intErrTracker = 112
                    pArea = CType(igeo, IArea)
                    intErrTracker = 113
                    ' Same rounding and overflow rules as in UpdateLandUse: halves go to the even
                    ' whole number, and values above 2,147,483,647 throw.
                    intIntersectArea = CInt(pArea.Area)

                    intErrTracker = 12
                    With pRowBuffer
                        .Value(intBasinIdIndex) = strBasinId

                        ' The extra tracker values 210 to 510 record in the log which field
                        ' assignment was under way.
                        intErrTracker = 210
                        .Value(intSubBasinIdIndex) = strSubBasinId

                        If m_blnRainfallFieldIsNumeric = True Then
                            intErrTracker = 310
                            .Value(intRainCodeIndex) = dblRainCode
                        Else
                            intErrTracker = 410
                            .Value(intRainCodeIndex) = strCurrentRainCode
                        End If

                        intErrTracker = 510
                        .Value(intAreaSFIndex) = intIntersectArea

                        If blnSupplement = True Then
                            intErrTracker = 13
                            If pField.Type = esriFieldType.esriFieldTypeDouble Then
                                .Value(intSupplementIndex) = CDbl(pRainFeature.Value(intSuppFieldIndex))
                            ElseIf pField.Type = esriFieldType.esriFieldTypeSingle Then
                                .Value(intSupplementIndex) = CSng(pRainFeature.Value(intSuppFieldIndex))
                            ElseIf pField.Type = esriFieldType.esriFieldTypeInteger Then
                                .Value(intSupplementIndex) = CInt(pRainFeature.Value(intSuppFieldIndex))
                            ElseIf pField.Type = esriFieldType.esriFieldTypeSmallInteger Then
                                .Value(intSupplementIndex) = CShort(pRainFeature.Value(intSuppFieldIndex))
                            End If
                        End If
                    End With

                    intErrTracker = 14
                    pRainDataCursor.InsertRow(pRowBuffer)
                    pRainFeature = pRainFeatCursor.NextFeature
                Loop

                intErrTracker = 15
                pSubBasinFeature = pSubBasinFeatCursor.NextFeature
                blnContinue = Not blnContinue
                If blnContinue = True Then
                    pBar.PerformStep()
                    Application.DoEvents()
                End If
            Loop

            intErrTracker = 16
            ' Writes out the buffered rows so that the merge step can search them.
            pRainDataCursor.Flush()

            intErrTracker = 17
            ' Passing scBasinIds adds a BasinId condition to every merge query, so equal sub basin
            ' ids in different basins are merged separately.
            SumRemoveDuplicates(pRainDataTable, scSubBasinIds, m_strRainCode, pBar, _
                DuplicateType.Rainfall, scBasinIds)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks the rainfall and sub basins shapefiles in the same order and by the same rules that
    ''' ValidateLandUse applies to land use. Sets m_blnRainfallFieldIsNumeric from the type of the
    ''' rainfall code field. Unlike the other validators, it also writes each failure to the log
    ''' alongside the message box.
    ''' </summary>
    Friend Function ValidateRainfall(ByRef InputParams As CInputParams, _
                ByRef pRainfallFClass As IFeatureClass, _
                ByRef pSubBasinsFClass As IFeatureClass) As Boolean
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function checks to be sure the Rainfall shapefile 
            'is polygon and that the needed attributes exist with the
            'proper attribute types.  This function also checks the
            'sub basins shapefile to see if it is a polygon and if
            'the required attributes exist with the correct types.
            '-----------------------------------------------------
            Dim pDataset As IDataset
            Dim pField As IField
            Dim intFieldIndex As Integer
            Dim strRainName As String           'Name of the Rainfall shapefile
            Dim RainGeometry As esriGeometryType
            Dim SubBasinGeometry As esriGeometryType
            Dim strRainField As String
            Dim strSubBasinName As String
            Dim strSubBasinField As String

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1
            ValidateRainfall = False
            ' Names, shape types and field names are read up front, so a class that is Nothing
            ' fails here at step 1, before any message box is shown.
            strRainName = pRainfallFClass.AliasName
            RainGeometry = pRainfallFClass.ShapeType
            SubBasinGeometry = pSubBasinsFClass.ShapeType
            strRainField = InputParams.RainField
            strSubBasinName = pSubBasinsFClass.AliasName
            strSubBasinField = InputParams.SubBasinsField

            intErrTracker = 2
            pDataset = DirectCast(pRainfallFClass, IDataset)
            '---------------------------------------------------------
            'Validate that the rainfall shapefile is a polygon geometry type
            '---------------------------------------------------------
            If RainGeometry <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the rainfall shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & strRainName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Rainfall Shapefile")
                ' The geometry type is logged as its enumeration number.
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strRainName & " of type " & _
                    CStr(RainGeometry))
                ValidateRainfall = False
                Exit Function
            End If

            intErrTracker = 3
            '---------------------------------------------------------
            'Validate that the rainfall shapefile has the rainfall field
            '---------------------------------------------------------
            intFieldIndex = pRainfallFClass.FindField(strRainField)
            If intFieldIndex = -1 Then
                MsgBox("The rainfall shapefile is missing the '" & _
                    strRainField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pRainfallFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & strRainField, _
                    MsgBoxStyle.Exclamation, "Rainfall Field")
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strRainName & _
                    " has no field named " & strRainField)
                ValidateRainfall = False
                Exit Function
            End If

            '---------------------------------------------------------------
            'Validate that the rainfall shapefile rainfall field is char or numeric
            '---------------------------------------------------------------
            intErrTracker = 4
            pField = pRainfallFClass.Fields.Field(intFieldIndex)
            ' Double and Single make the rainfall code numeric and String makes it text; any other
            ' type, integer types included, fails the check.
            Select Case pField.Type
                Case esriFieldType.esriFieldTypeDouble
                    m_blnRainfallFieldIsNumeric = True
                Case esriFieldType.esriFieldTypeSingle
                    m_blnRainfallFieldIsNumeric = True
                Case esriFieldType.esriFieldTypeString
                    m_blnRainfallFieldIsNumeric = False
                Case Else
                    MsgBox("The type of the '" & strRainField & _
                        "' field in the rainfall shapefile" & vbCrLf & _
                        "should be character or decimal.  Please remedy this error " & _
                        "and begin again." & vbCrLf & vbCrLf & _
                        "Filename: " & pRainfallFClass.AliasName & vbCrLf & _
                        "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                        "Field name: " & strRainField, _
                        MsgBoxStyle.Exclamation, "Rainfall Field")
                    g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                    g_CLogMessage.LogMessageNew("Error: " & strRainName & _
                        " field type is " & CStr(pField.Type))
                    ValidateRainfall = False
                    Exit Function
            End Select

            '---------------------------------------------------------
            'Validate that the sub basins shapefile is a polygon geometry type
            '---------------------------------------------------------
            intErrTracker = 5
            pDataset = DirectCast(pSubBasinsFClass, IDataset)
            If SubBasinGeometry <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & strSubBasinName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strSubBasinName & " of type " & _
                    CStr(SubBasinGeometry))
                ValidateRainfall = False
                Exit Function
            End If

            intErrTracker = 6
            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the basin ID field
            '---------------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(m_strBasinId)
            ' BasinId must exist and be text, because UpdateRainfall copies it into each row and
            ' the merge step compares it as a quoted literal.
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & strSubBasinName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strSubBasinName & " has no field named BasinId")
                ValidateRainfall = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile basin id field is character
            '-------------------------------------------------
            intErrTracker = 7
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & strSubBasinName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strSubBasinName & " field type is " & _
                    CStr(pField.Type))
                ValidateRainfall = False
                Exit Function
            End If

            intErrTracker = 8
            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the sub basin ID field
            '---------------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(strSubBasinField)
            ' The sub basin id field named in the settings is checked for existence and then for a
            ' String type.
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the '" & _
                    strSubBasinField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & strSubBasinName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & strSubBasinField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strSubBasinName & _
                    " has no field named " & strSubBasinField)
                ValidateRainfall = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile sub basin id field is character
            '-------------------------------------------------
            intErrTracker = 9
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the '" & strSubBasinField & _
                    "' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & strSubBasinName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & strSubBasinField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
                g_CLogMessage.LogMessageNew("Error: " & strSubBasinName & _
                    " field type is " & CStr(pField.Type))
                ValidateRainfall = False
                Exit Function
            End If

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
            g_CLogMessage.LogMessageNew("Leaving")
            ValidateRainfall = True
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Function

    '========================================================
    '=== Begin Updating Soils
    '========================================================
    Friend Sub UpdateSoils(ByVal InputParams As CInputParams, _
            ByRef pBar As ProgressBar)
        ' Builds TempSoilData like the land use table, but with four fixed fields and no
        ' Supplement. For each sub basin of the major basin, each intersecting soils polygon gives
        ' one row with the basin id, sub basin id, soil code and rounded intersection area.
        ' Repeated codes are merged at the end. This is one of the two routines here that stop
        ' when g_blnCancelled is set.
        Dim intErrTracker As Integer
        Try
            '-------------------------------------------------------------
            'This function creates a table of attribute data for the soil
            'shapefile
            '-------------------------------------------------------------
            Dim strBasinId As String        'Major basin id (from file main table)
            Dim strSubBasinId As String     'Sub basin id from sub basin shapefile
            Dim intSoilFieldIndex As Integer
            Dim intSubBasinFieldIndex As Integer
            Dim intBasinIdIndex As Integer
            Dim intSubBasinIdIndex As Integer
            Dim intSoilCodeIndex As Integer
            Dim intAreaSFIndex As Integer
            Dim dblSoilCode As Double
            Dim intIntersectArea As Integer
            Dim blnContinue As Boolean
            Dim strCurrentSoilCode As String

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
            g_CLogMessage.LogMessageNew("Entering")

            intErrTracker = 1

            Dim pUtilities As New solbeZa.CGDB(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pGeometry As New solbeZa.CGeometry(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pSoilsFClass As IFeatureClass
            Dim pSubBasinFClass As IFeatureClass

            pSoilsFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.SoilsFolderPath, InputParams.SoilsShapefileName)
            pSubBasinFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)

            'Validate the soil area shapefile plus the sub basins fclass
            If ValidateSoils(InputParams, pSoilsFClass, pSubBasinFClass) _
                = False Then
                ' ValidateSoils sets m_blnSoilsFieldIsNumeric, which decides the SoilCode field
                ' type in SetupSoilFields and which code variable the loop fills.
                g_blnNoErrors = False
                Exit Sub
            End If

            Dim scSubBasinIds As New StringCollection
            strCurrentSoilCode = ""

            intErrTracker = 2
            pBar.Minimum = 0
            pBar.Maximum = pSubBasinFClass.FeatureCount(Nothing)
            pBar.Value = 1
            pBar.Step = 1

            Dim pSpFilter As ISpatialFilter
            pSpFilter = New SpatialFilter
            With pSpFilter
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            intErrTracker = 3
            'Get the add field indexes of the various soil fields
            intSoilFieldIndex = pSoilsFClass.FindField(InputParams.SoilsField)
            ' The sub basin id field named in the settings supplies the id for each row and for
            ' the merge list.
            intSubBasinFieldIndex = pSubBasinFClass.FindField(InputParams.SubBasinsField)

            intErrTracker = 4
            Dim pFields As IFields
            ' SetupSoilFields takes no arguments; the SoilCode type comes from the module flag, so
            ' this call must come after validation.
            pFields = SetupSoilFields()

            'Create table to save the soil data
            Dim pSoilDataTable As ITable
            pSoilDataTable = pUtilities.CreateDBFTable _
                (Nothing, InputParams.OutputFolderPath, m_strTempSoilData, pFields)

            Dim pSoilDataCursor As ICursor
            ' A buffered insert cursor, flushed after the loop.
            pSoilDataCursor = pSoilDataTable.Insert(True)
            Dim pRowBuffer As IRowBuffer
            pRowBuffer = pSoilDataTable.CreateRowBuffer

            intErrTracker = 5
            With pSoilDataTable
                intBasinIdIndex = .FindField(m_strBasinId)
                intSubBasinIdIndex = .FindField(m_strSubBasinId)
                intSoilCodeIndex = .FindField(m_strSoilCode)
                intAreaSFIndex = .FindField(m_strAreaSF)
            End With

            intErrTracker = 6
            'Select the sub basins of the major basin
            Dim geometryCopy As IGeometry
            Dim geometry As IGeometry
            Dim pQueryFilter As IQueryFilter
            Dim pSoilFeatCursor As IFeatureCursor
            Dim pSoilFeature As IFeature
            Dim pSubBasinFeatCursor As IFeatureCursor
            Dim pSubBasinFeature As IFeature

            strBasinId = InputParams.MajorBasinId
            pQueryFilter = New QueryFilter
            ' Quotes in the basin id are doubled as in UpdateLandUse, and only sub basins whose
            ' BasinId equals the major basin id are visited.
            pQueryFilter.WhereClause = "BasinId" & " = '" & Replace(strBasinId, "'", "''") & "'"
            pSubBasinFeatCursor = pSubBasinFClass.Search(pQueryFilter, False)
            intErrTracker = 7
            blnContinue = True
            pSubBasinFeature = pSubBasinFeatCursor.NextFeature
            Do Until pSubBasinFeature Is Nothing
                intErrTracker = 8
                strSubBasinId = CStr(pSubBasinFeature.Value(intSubBasinFieldIndex))
                ' Each visited sub basin id is queued for the merge step, in visiting order.
                scSubBasinIds.Add(strSubBasinId)

                geometryCopy = pSubBasinFeature.ShapeCopy
                pGeometry.SimplifyNorbelor(geometryCopy)
                intErrTracker = 9
                pSpFilter.Geometry = geometryCopy

                ' A new cursor is opened per sub basin, filtered by the simplified copy of its
                ' shape.
                pSoilFeatCursor = pSoilsFClass.Search(pSpFilter, False)
                pSoilFeature = pSoilFeatCursor.NextFeature
                Do Until pSoilFeature Is Nothing
                    intErrTracker = 10
                    ' The numeric flag picks which of dblSoilCode and strCurrentSoilCode is
                    ' refreshed, and the row buffer below writes the same one.
                    If m_blnSoilsFieldIsNumeric = True Then
                        dblSoilCode = CDbl(pSoilFeature.Value(intSoilFieldIndex))
                    Else
                        strCurrentSoilCode = CStr(pSoilFeature.Value(intSoilFieldIndex))
                    End If
                    geometry = pSoilFeature.ShapeCopy
                    pGeometry.SimplifyNorbelor(geometry)

                    intErrTracker = 11
                    Dim igeo As IGeometry
                    igeo = pGeometry.IntersectNorbelor(geometryCopy, _
                        geometry, esriGeometryDimension.esriGeometry2Dimension)
                    Dim pArea As IArea
                    pArea = CType(igeo, IArea)
                    ' CInt rounding and overflow behave as in UpdateLandUse.
                    intIntersectArea = CInt(pArea.Area)

                    intErrTracker = 12
                    With pRowBuffer
                        .Value(intBasinIdIndex) = strBasinId
                        .Value(intSubBasinIdIndex) = strSubBasinId
                        If m_blnSoilsFieldIsNumeric = True Then
                            .Value(intSoilCodeIndex) = dblSoilCode
                        Else
                            .Value(intSoilCodeIndex) = strCurrentSoilCode
                        End If
                        .Value(intAreaSFIndex) = intIntersectArea
                    End With

                    intErrTracker = 13
                    pSoilDataCursor.InsertRow(pRowBuffer)
                    pSoilFeature = pSoilFeatCursor.NextFeature
                Loop

                intErrTracker = 14
                pSubBasinFeature = pSubBasinFeatCursor.NextFeature
                ' Steps the bar on every second sub basin, as in the other overlay loops.
                blnContinue = Not blnContinue
                If blnContinue = True Then
                    pBar.PerformStep()
                    Application.DoEvents()
                End If
                intErrTracker = 15
                ' Cancellation is checked once per sub basin, after the bar update. Leaving here
                ' skips the Flush and SumRemoveDuplicates below, so the table is left unmerged,
                ' and this routine does not flush its buffered rows.
                If g_blnCancelled = True Then
                    g_blnNoErrors = False
                    Exit Sub
                End If
            Loop

            intErrTracker = 16
            ' Flush makes every inserted row visible to the searches in SumRemoveDuplicates.
            pSoilDataCursor.Flush()

            intErrTracker = 17
            ' Merging groups by sub basin id alone, because every row shares the major basin id.
            SumRemoveDuplicates(pSoilDataTable, scSubBasinIds, m_strSoilCode, pBar, _
                DuplicateType.Soils)

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks that soils is a polygon layer with a Double, Single or String code field, setting
    ''' m_blnSoilsFieldIsNumeric along the way. Then checks that sub basins is a polygon layer with
    ''' text BasinId and sub basin id fields. The first failing check shows a message and returns
    ''' False.
    ''' </summary>
    Friend Function ValidateSoils(ByRef InputParams As CInputParams, _
            ByRef pSoilFClass As IFeatureClass, _
            ByRef pSubBasinsFClass As IFeatureClass) As Boolean
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function checks to be sure the soil shapefile 
            'is polygon and that the needed attributes exist with the
            'proper attribute types.  This function also checks the
            'sub basins shapefile to see if it is a polygon and if
            'the required attributes exist with the correct types.
            '-----------------------------------------------------
            Dim pDataset As IDataset
            Dim pField As IField
            Dim intFieldIndex As Integer

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
            g_CLogMessage.LogMessageNew("Entering")
            ValidateSoils = False

            intErrTracker = 1
            pDataset = DirectCast(pSoilFClass, IDataset)
            '---------------------------------------------------------
            'Validate that the soils shapefile is a polygon geometry type
            '---------------------------------------------------------
            If pSoilFClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the soils shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSoilFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Soils Shapefile")
                ValidateSoils = False
                Exit Function
            End If

            intErrTracker = 2
            '---------------------------------------------------------
            'Validate that the soils shapefile has the soil field
            '---------------------------------------------------------
            intFieldIndex = pSoilFClass.FindField(InputParams.SoilsField)
            If intFieldIndex = -1 Then
                MsgBox("The soils shapefile is missing the '" & _
                    InputParams.SoilsField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSoilFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SoilsField, _
                    MsgBoxStyle.Exclamation, "Soils Field")
                ValidateSoils = False
                Exit Function
            End If

            '---------------------------------------------------------------
            'Validate that the soils shapefile soils field is char or numeric
            '---------------------------------------------------------------
            intErrTracker = 3
            pField = pSoilFClass.Fields.Field(intFieldIndex)
            ' Only Double, Single and String pass; integer code fields reach Case Else and are
            ' rejected.
            Select Case pField.Type
                Case esriFieldType.esriFieldTypeDouble
                    m_blnSoilsFieldIsNumeric = True
                Case esriFieldType.esriFieldTypeSingle
                    m_blnSoilsFieldIsNumeric = True
                Case esriFieldType.esriFieldTypeString
                    m_blnSoilsFieldIsNumeric = False
                Case Else
                    MsgBox("The type of the '" & InputParams.SoilsField & "' field in the soil shapefile" & vbCrLf & _
                        "should be character or decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                        "Filename: " & pSoilFClass.AliasName & vbCrLf & _
                        "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                        "Field name: " & InputParams.SoilsField, _
                        MsgBoxStyle.Exclamation, "Soils Field")
                    ValidateSoils = False
                    Exit Function
            End Select

            '---------------------------------------------------------
            'Validate that the sub basins shapefile is a polygon geometry type
            '---------------------------------------------------------
            intErrTracker = 4
            pDataset = DirectCast(pSubBasinsFClass, IDataset)
            If pSubBasinsFClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
                ValidateSoils = False
                Exit Function
            End If

            intErrTracker = 5
            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the basin ID field
            '---------------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(m_strBasinId)
            ' BasinId must exist and be text, because UpdateSoils selects sub basins with a quoted
            ' literal on it.
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateSoils = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile basin id field is character
            '-------------------------------------------------
            intErrTracker = 6
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateSoils = False
                Exit Function
            End If

            intErrTracker = 7
            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the sub basin ID field
            '---------------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(InputParams.SubBasinsField)
            ' The sub basin id field named in the settings must exist and, below, be text.
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the '" & _
                    InputParams.SubBasinsField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SubBasinsField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateSoils = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile sub basin id field is character
            '-------------------------------------------------
            intErrTracker = 8
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the '" & InputParams.SubBasinsField & _
                    "' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SubBasinsField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateSoils = False
                Exit Function
            End If

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
            g_CLogMessage.LogMessageNew("Leaving")
            ValidateSoils = True
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Function

    '========================================================
    '=== Begin Updating Tc
    '========================================================
    Friend Sub UpdateTc(ByVal InputParams As CInputParams, _
            ByRef pBar As ProgressBar)
        ' Edits the Tc shapefile in place rather than building a table. Each line gets its length
        ' written to the Length field. When some sub basin polygon contains the whole line, that
        ' sub basin's BasinId and id are copied into the line's BasinId and Tc id fields.
        Dim intErrTracker As Integer
        Try
            '-------------------------------------------------------------
            'This function creates a table of attribute data for the Tc
            'shapefile.  Ultimately, we want to come up with just one
            'line to represent the entire Tc
            '-------------------------------------------------------------

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            Dim pUtilities As New solbeZa.CGDB(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)
            Dim pTcFClass As IFeatureClass
            Dim pSubBasinFClass As IFeatureClass

            pTcFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.TcFolderPath, InputParams.TcShapefileName)
            pSubBasinFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)

            'Validate the Tc shapefile plus the sub basins fclass
            If ValidateTc(InputParams, pTcFClass, pSubBasinFClass) _
                    = False Then
                ' ValidateTc has already shown the reason, and nothing in the Tc shapefile has
                ' been changed at this point.
                g_blnNoErrors = False
                Exit Sub
            End If

            intErrTracker = 2
            pBar.Minimum = 0
            ' The bar steps once per Tc feature, so its maximum is the Tc feature count.
            pBar.Maximum = pTcFClass.FeatureCount(Nothing)
            pBar.Value = 1
            pBar.Step = 1

            Dim pSpFilter As ISpatialFilter
            pSpFilter = New SpatialFilter
            With pSpFilter
                .GeometryField = "SHAPE"
                ' Within matches sub basins that the whole query line lies inside; a line that
                ' crosses a sub basin boundary matches none.
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            End With

            Dim intBasinIdIndex As Integer
            Dim intSubBasinIdIndex As Integer
            With pSubBasinFClass
                ' These two indexes point into the sub basins shapefile; the three below point
                ' into the Tc shapefile, where the Tc id field receives the sub basin id.
                intBasinIdIndex = .FindField(m_strBasinId)
                intSubBasinIdIndex = .FindField(InputParams.SubBasinsField)
            End With

            '-----------
            'Update Tc
            '------------
            intErrTracker = 3
            Dim intLengthIndex As Integer
            Dim intTcBasinIndex As Integer
            Dim intTcSubIndex As Integer

            With pTcFClass
                ' ValidateTc has confirmed that Length, BasinId and the Tc id field all exist, so
                ' none of these lookups returns -1.
                intLengthIndex = .FindField(m_strLength)
                intTcBasinIndex = .FindField(m_strBasinId)
                intTcSubIndex = .FindField(InputParams.TcField)
            End With

            intErrTracker = 4
            Dim pTcFeatureCursor As IFeatureCursor
            Dim pTcFeature As IFeature
            Dim pSubBasinFeatureCursor As IFeatureCursor
            Dim pSubBasinFeature As IFeature
            Dim geometry As IGeometry
            Dim pPolyline As IPolyline
            Dim dblTcLength As Double
            Dim strBasinId As String
            Dim strSubBasinId As String

            ' An update cursor over every Tc feature, since the filter is Nothing; changes are
            ' written back through UpdateFeature.
            pTcFeatureCursor = pTcFClass.Update(Nothing, False)
            pTcFeature = pTcFeatureCursor.NextFeature
            Do Until pTcFeature Is Nothing
                intErrTracker = 5
                geometry = pTcFeature.ShapeCopy
                ' ValidateTc has confirmed the layer is polyline, so the cast holds; the length is
                ' in the units of the layer's spatial reference.
                pPolyline = DirectCast(geometry, IPolyline)
                intErrTracker = 6
                dblTcLength = pPolyline.Length
                ' The length is set on every feature, whether or not a containing sub basin is
                ' found below.
                pTcFeature.Value(intLengthIndex) = dblTcLength
                '------------------------------------------------
                'See which sub-basin this line lies within
                '-------------------------------------------------
                intErrTracker = 7
                ' The line itself is the query geometry, so the search asks for sub basins that
                ' contain it.
                pSpFilter.Geometry = pPolyline
                pSubBasinFeatureCursor = pSubBasinFClass.Search(pSpFilter, False)
                ' If several sub basins contain the line, only the first one returned is used.
                pSubBasinFeature = pSubBasinFeatureCursor.NextFeature
                ' With no containing sub basin, the line's existing BasinId and Tc id values are
                ' left as they were.
                If pSubBasinFeature Is Nothing Then
                Else
                    intErrTracker = 8
                    strBasinId = CStr(pSubBasinFeature.Value(intBasinIdIndex))
                    strSubBasinId = CStr(pSubBasinFeature.Value(intSubBasinIdIndex))
                    pTcFeature.Value(intTcBasinIndex) = strBasinId
                    pTcFeature.Value(intTcSubIndex) = strSubBasinId
                End If

                intErrTracker = 9
                ' Writes the changed feature back through the cursor before moving on to the next
                ' one.
                pTcFeatureCursor.UpdateFeature(pTcFeature)
                intErrTracker = 10
                pTcFeature = pTcFeatureCursor.NextFeature
                ' Stepped on every feature, unlike the every-second step of the overlay loops.
                pBar.PerformStep()
                Application.DoEvents()
            Loop

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks that Tc is a polyline layer with a text Tc id field, a text BasinId field and a
    ''' Double or Single Length field. Then checks that sub basins is a polygon layer with text
    ''' BasinId and sub basin id fields. The first failure shows a message and returns False. Unlike
    ''' the land use, soils and rainfall validators, it sets no module flag.
    ''' </summary>
    Friend Function ValidateTc(ByRef InputParams As CInputParams, _
            ByRef pTcFClass As IFeatureClass, _
            ByRef pSubBasinsFClass As IFeatureClass) As Boolean
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function checks to be sure the Tc shapefile 
            'is polyline and that the needed attributes exist with the
            'proper attribute types.  This function also checks the
            'sub basins shapefile to see if it is a polygon and if
            'the required attributes exist with the correct types.
            '-----------------------------------------------------
            Dim pDataset As IDataset
            Dim pField As IField
            Dim intFieldIndex As Integer

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
            g_CLogMessage.LogMessageNew("Entering")
            ValidateTc = False

            intErrTracker = 1
            pDataset = DirectCast(pTcFClass, IDataset)
            '---------------------------------------------------------
            'Validate that the Tc shapefile is a polyline geometry type
            '---------------------------------------------------------
            If pTcFClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                MsgBox("The geometry type of the Tc shapefile is not polyline." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pTcFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Tc Shapefile")
                ValidateTc = False
                Exit Function
            End If

            intErrTracker = 2
            '---------------------------------------------------------
            'Validate that the Tc shapefile has the Tc field
            '---------------------------------------------------------
            intFieldIndex = pTcFClass.FindField(InputParams.TcField)
            ' The Tc id field named in the settings receives sub basin ids in UpdateTc, so it must
            ' exist and be text.
            If intFieldIndex = -1 Then
                MsgBox("The Tc shapefile is missing the '" & _
                    InputParams.TcField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pTcFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.TcField, _
                    MsgBoxStyle.Exclamation, "Tc Field")
                ValidateTc = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the Tc shapefile Tc id field is character
            '-------------------------------------------------
            intErrTracker = 3
            pField = pTcFClass.Fields.Field(intFieldIndex)
            ' Sub basin ids are text, so the Tc field that stores them must be String as well.
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the '" & InputParams.TcField & _
                    "' field in the Tc shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pTcFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.TcField, _
                    MsgBoxStyle.Exclamation, "Tc Field")
                ValidateTc = False
                Exit Function
            End If

            intErrTracker = 5
            '---------------------------------------------------------
            'Validate that the Tc shapefile has the BasinId field
            '---------------------------------------------------------
            intFieldIndex = pTcFClass.FindField(m_strBasinId)
            ' BasinId receives the containing sub basin's basin id in UpdateTc.
            If intFieldIndex = -1 Then
                MsgBox("The Tc shapefile is missing the 'BasinId' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pTcFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Tc Field")
                ValidateTc = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the Tc shapefile basin id field is character
            '-------------------------------------------------
            intErrTracker = 6
            pField = pTcFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the '" & m_strBasinId & _
                    "' field in the Tc shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pTcFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Tc Field")
                ValidateTc = False
                Exit Function
            End If

            intErrTracker = 7
            '---------------------------------------------------------
            'Validate that the Tc shapefile has the length field
            '---------------------------------------------------------
            intFieldIndex = pTcFClass.FindField(m_strLength)
            ' Length receives the polyline length in UpdateTc.
            If intFieldIndex = -1 Then
                MsgBox("The Tc shapefile is missing the 'Length' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pTcFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: Length", _
                    MsgBoxStyle.Exclamation, "Tc Field")
                ValidateTc = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the Tc shapefile length field is numeric
            '-------------------------------------------------
            intErrTracker = 8
            pField = pTcFClass.Fields.Field(intFieldIndex)
            ' The empty Double and Single cases accept those types; any other type reaches Case
            ' Else and fails.
            Select Case pField.Type
                Case esriFieldType.esriFieldTypeDouble
                Case esriFieldType.esriFieldTypeSingle
                Case Else
                    MsgBox("The type of the '" & m_strLength & _
                        "' field in the Tc shapefile" & vbCrLf & _
                        "should be decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                        "Filename: " & pTcFClass.AliasName & vbCrLf & _
                        "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                        "Field name: Length", _
                        MsgBoxStyle.Exclamation, "Tc Field")
                    ValidateTc = False
                    Exit Function
            End Select

            '---------------------------------------------------------
            'Validate that the sub basins shapefile is a polygon geometry type
            '---------------------------------------------------------
            intErrTracker = 9
            pDataset = DirectCast(pSubBasinsFClass, IDataset)
            ' The sub basins checks match those in the other validators, since UpdateTc reads
            ' BasinId and the sub basin id field from that layer.
            If pSubBasinsFClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
                ValidateTc = False
                Exit Function
            End If

            intErrTracker = 10
            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the basin ID field
            '---------------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(m_strBasinId)
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateTc = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile basin id field is character
            '-------------------------------------------------
            intErrTracker = 11
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: BasinId", _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateTc = False
                Exit Function
            End If

            intErrTracker = 12
            '---------------------------------------------------------
            'Validate that the sub basins shapefile has the sub basin ID field
            '---------------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(InputParams.SubBasinsField)
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the '" & _
                    InputParams.SubBasinsField & "' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SubBasinsField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateTc = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile sub basin id field is character
            '-------------------------------------------------
            intErrTracker = 13
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            If pField.Type <> esriFieldType.esriFieldTypeString Then
                MsgBox("The type of the '" & InputParams.SubBasinsField & _
                    "' field in the sub basins shapefile" & vbCrLf & _
                    "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: " & InputParams.SubBasinsField, _
                    MsgBoxStyle.Exclamation, "Sub Basins Field")
                ValidateTc = False
                Exit Function
            End If

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
            g_CLogMessage.LogMessageNew("Leaving")
            ValidateTc = True
            Exit Function
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Function

    '========================================================
    '=== Begin Updating Sub Basins
    '========================================================
    Friend Sub UpdateSubBasins(ByVal InputParams As CInputParams, _
            ByRef pBar As ProgressBar)
        ' Recomputes AreaSF in place for every feature of the sub basins shapefile. The value is
        ' the polygon's area in the square units of its spatial reference, and no basin filter is
        ' applied.
        Dim intErrTracker As Integer
        Try
            '-------------------------------------------------------------
            'This function recomputes the area in square feet for each
            'sub basin.
            '-------------------------------------------------------------

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            Dim pUtilities As New solbeZa.CGDB(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)
            Dim pSubBasinFClass As IFeatureClass

            pSubBasinFClass = pUtilities.OpenFClassFromShapefile( _
                InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)

            'Validate the sub basins shapefile
            If ValidateSubBasins(InputParams, pSubBasinFClass) _
                    = False Then
                g_blnNoErrors = False
                Exit Sub
            End If

            intErrTracker = 2
            pBar.Minimum = 0
            ' The bar steps once per feature, up to the feature count.
            pBar.Maximum = pSubBasinFClass.FeatureCount(Nothing)
            pBar.Value = 1
            pBar.Step = 1

            Dim intAreaSFIndex As Integer

            intErrTracker = 3
            ' ValidateSubBasins has already confirmed that this field exists and is Double or
            ' Single.
            intAreaSFIndex = pSubBasinFClass.FindField(m_strAreaSF)

            Dim pSubBasinFeatureCursor As IFeatureCursor
            Dim pSubBasinFeature As IFeature
            Dim geometry As IGeometry
            Dim pArea As IArea
            Dim dblSubBasinArea As Double

            ' The update cursor covers all features because the filter is Nothing; each feature is
            ' written back through UpdateFeature.
            pSubBasinFeatureCursor = pSubBasinFClass.Update(Nothing, False)
            intErrTracker = 4
            pSubBasinFeature = pSubBasinFeatureCursor.NextFeature
            Do Until pSubBasinFeature Is Nothing
                intErrTracker = 5
                geometry = pSubBasinFeature.ShapeCopy
                ' The polygon check in ValidateSubBasins ensures the copied shape can be read
                ' through IArea.
                pArea = DirectCast(geometry, IArea)
                intErrTracker = 6
                dblSubBasinArea = pArea.Area
                ' The area is stored unrounded, unlike the CInt-rounded areas in the temporary
                ' tables.
                pSubBasinFeature.Value(intAreaSFIndex) = dblSubBasinArea
                pSubBasinFeatureCursor.UpdateFeature(pSubBasinFeature)
                intErrTracker = 7
                pSubBasinFeature = pSubBasinFeatureCursor.NextFeature
                pBar.PerformStep()
                Application.DoEvents()
                intErrTracker = 8
                ' Cancelling leaves the features already processed with their new areas and the
                ' rest with their old values.
                If g_blnCancelled = True Then
                    g_blnNoErrors = False
                    Exit Sub
                End If
            Loop

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Sub

    '========================================================
    '=== Begin Sum and Remove Duplicates Table Values
    '========================================================
    Friend Sub SumRemoveDuplicates(ByRef pTable As ITable, _
            ByVal scSubBasinIds As StringCollection, _
            ByVal strTargetField As String, _
            ByRef pBar As ProgressBar, _
            ByVal DupType As DuplicateType, _
            Optional ByVal scBasinIds As StringCollection = Nothing)
        ' For each sub basin id (with its basin id, where scBasinIds holds one for each), finds code
        ' values that occur on more than one row and collapses those rows into one row holding the
        ' summed area.
        Dim intErrTracker As Integer
        ' Called after an overlay loop has flushed its insert cursor. The table must hold
        ' SubBasinId and AreaSF fields and the strTargetField code field, plus a BasinId field
        ' when scBasinIds is passed.
        Try
            '-----------------------------------------------------------
            'This function is based on the sp_sumarea and sp_remove
            '  duplicates stored procedures of the spatial database.  These
            '  terminologies do not apply to this table.
            '-----------------------------------------------------------
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
            g_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1

            ' This CSystem helper provides RemoveStringDuplicates, used once per sub basin below.
            Dim pUtilities As New solbeZa.CSystem(g_CLogMessage.CallingFunction, _
                g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

            Dim pQueryFilter As IQueryFilter
            Dim pCursor As ICursor
            Dim pRow As IRow
            Dim strSubBasinId As String
            Dim strValue As String
            Dim intIndex As Integer
            Dim intDupIndex As Integer
            Dim intIndexTargetField As Integer
            Dim intIndexAreaSF As Integer


            pQueryFilter = New QueryFilter()
            ' Field indexes are looked up once, by name, and used for every row below.
            intIndexTargetField = pTable.FindField(strTargetField)
            intIndexAreaSF = pTable.FindField(m_strAreaSF)

            intErrTracker = 2
            Dim colSelectedValues As Collection
            Dim colUniqueValues As Collection
            Dim colDuplicates As Collection
            Dim blnRemoveFlag As Boolean
            Dim booContinueCounting As Boolean
            Dim strWhereClause1 As String
            Dim strWhereClause2 As String
            Dim strBasinClause As String = ""
            Dim dblSumArea As Double
            Dim dblCurrentArea As Double
            Dim intRowCount As Integer
            Dim intCount As Integer

            ' Starts True so that the first toggle turns it False. The bar therefore steps after
            ' every second sub basin id, matching the overlay loops that share this bar.
            booContinueCounting = True
            ' Grouping is by SubBasinId, and by BasinId too where scBasinIds is given, so rows from
            ' different basins that share a sub basin id stay apart. An id collected twice is
            ' visited twice; on the second visit its rows have already been merged.
            For intIndex = 0 To scSubBasinIds.Count - 1
                intErrTracker = 3
                strSubBasinId = scSubBasinIds(intIndex)
                ' Example: sub basin S1 in basin B'2 gives the filter SubBasinId = 'S1' AND
                ' BasinId = 'B''2'. Without scBasinIds the basin clause stays empty, and the
                ' filter tests the sub basin id alone.
                If Not scBasinIds Is Nothing Then strBasinClause = " AND BasinId = '" & Replace(scBasinIds(intIndex), "'", "''") & "'"
                pQueryFilter.WhereClause = "SubBasinId" & " = '" & Replace(strSubBasinId, "'", "''") & "'" & strBasinClause

                '----------------------------------------------
                'Load a collection with the strTargetField values in the table
                '----------------------------------------------
                intErrTracker = 4
                ' Every code in this sub basin is read as a string, so a numeric code such as 21
                ' is collected as its text form.
                pCursor = pTable.Search(pQueryFilter, False)
                pRow = pCursor.NextRow
                colSelectedValues = New Collection
                Do Until pRow Is Nothing
                    intErrTracker = 5
                    strValue = CStr(pRow.Value(intIndexTargetField))
                    colSelectedValues.Add(strValue)
                    pRow = pCursor.NextRow
                Loop

                '----------------------------------------------
                'Get the unique values of the strTargetField values in the collection
                '----------------------------------------------
                intErrTracker = 6
                colDuplicates = New Collection
                ' colDuplicates receives the codes that occur on more than one row; a code seen
                ' only once needs no change.
                colUniqueValues = pUtilities.RemoveStringDuplicates(colSelectedValues, _
                 blnRemoveFlag, colDuplicates)

                '-------------------------------------------------
                'For each duplicate, sum up the area and delete the duplicate rows
                '-------------------------------------------------
                intErrTracker = 7
                ' With no duplicates, this sub basin costs only the one search above.
                If colDuplicates.Count > 0 Then
                    For intDupIndex = 1 To colDuplicates.Count
                        intErrTracker = 8
                        strValue = CStr(colDuplicates.Item(intDupIndex))
                        strWhereClause1 = "SubBasinId" & " = '" & _
                            Replace(strSubBasinId, "'", "''") & "'" & strBasinClause
                        intErrTracker = 9
                        strWhereClause2 = ""
                        ' A numeric code field takes the value unquoted, and a text field takes a
                        ' quoted literal with doubled quotes. Example: LuCode = 21 for a numeric
                        ' land use code, or SoilCode = 'B''C' for the text soil code B'C.
                        Select Case DupType
                            Case DuplicateType.LandUse
                                If m_blnLandUseFieldIsNumeric = True Then
                                    strWhereClause2 = strTargetField & " = " & strValue
                                Else
                                    strWhereClause2 = strTargetField & " = '" & Replace(strValue, "'", "''") & "'"
                                End If
                            Case DuplicateType.Soils
                                If m_blnSoilsFieldIsNumeric = True Then
                                    strWhereClause2 = strTargetField & " = " & strValue
                                Else
                                    strWhereClause2 = strTargetField & " = '" & Replace(strValue, "'", "''") & "'"
                                End If
                            Case DuplicateType.Rainfall
                                If m_blnRainfallFieldIsNumeric = True Then
                                    strWhereClause2 = strTargetField & " = " & strValue
                                Else
                                    strWhereClause2 = strTargetField & " = '" & Replace(strValue, "'", "''") & "'"
                                End If

                        End Select
                        ' The combined filter selects every row of this sub basin that carries the
                        ' duplicated code; the same filter drives both passes below.
                        pQueryFilter.WhereClause = strWhereClause1 & " AND " & strWhereClause2
                        intRowCount = pTable.RowCount(pQueryFilter)
                        '
                        'Sum up the areas associated with the duplicate values and save
                        '   the sum in the first row
                        'Delete all but the first row
                        '-----------------------------
                        intErrTracker = 10
                        ' The first pass only reads, summing AreaSF over all matching rows.
                        ' Example: three rows with areas 100, 250 and 50 give 400.
                        pCursor = pTable.Search(pQueryFilter, False)
                        pRow = pCursor.NextRow
                        dblSumArea = 0
                        Do Until pRow Is Nothing
                            intErrTracker = 11
                            ' AreaSF is read as Double, so the sum keeps any fractional part,
                            ' although the overlay routines store whole numbers.
                            dblCurrentArea = CDbl(pRow.Value(intIndexAreaSF))
                            dblSumArea = dblSumArea + dblCurrentArea
                            pRow = pCursor.NextRow
                        Loop

                        intErrTracker = 12
                        intCount = 1
                        ' The second pass uses an update cursor with the same filter. The first
                        ' row it returns gets the sum and every later row is deleted, so the
                        ' example leaves a single row holding 400. The sum must be complete before
                        ' this pass starts, because the first row is written before the others are
                        ' seen.
                        pCursor = pTable.Update(pQueryFilter, False)
                        pRow = pCursor.NextRow
                        intErrTracker = 13
                        Do Until pRow Is Nothing
                            If intCount = 1 Then
                                intErrTracker = 14
                                pRow.Value(intIndexAreaSF) = dblSumArea
                                pCursor.UpdateRow(pRow)
                            Else
                                intErrTracker = 15
                                ' DeleteRow removes the row the cursor is on; intCount keeps
                                ' rising, so only the first row is ever updated.
                                pCursor.DeleteRow()
                            End If
                            intErrTracker = 16
                            pRow = pCursor.NextRow
                            intCount = intCount + 1
                        Loop
                        intErrTracker = 17
                    Next intDupIndex
                End If
                intErrTracker = 18
                booContinueCounting = Not booContinueCounting
                If booContinueCounting = True Then
                    pBar.PerformStep()
                    Application.DoEvents()
                End If
            Next intIndex
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
            g_CLogMessage.LogMessageNew("Leaving")
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks only what UpdateSubBasins needs: a polygon layer with an AreaSF field of type Double
    ''' or Single. The first failure shows a message and returns False; an exception also returns
    ''' False and clears g_blnNoErrors.
    ''' </summary>
    Friend Function ValidateSubBasins(ByRef InputParams As CInputParams, _
            ByRef pSubBasinsFClass As IFeatureClass) As Boolean
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function checks to be sure the sub basin shapefile 
            'is polygon and that the needed attributes exist with the
            'proper attribute types.
            '-----------------------------------------------------
            Dim pDataset As IDataset
            Dim pField As IField
            Dim intFieldIndex As Integer

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
            g_CLogMessage.LogMessageNew("Entering")
            ValidateSubBasins = False

            intErrTracker = 1
            ' If the shapefile was not found the class is Nothing, and the ShapeType read below
            ' throws into the catch at step 1.
            pDataset = DirectCast(pSubBasinsFClass, IDataset)
            '---------------------------------------------------------
            'Validate that the sub basins shapefile is a polygon geometry type
            '---------------------------------------------------------
            If pSubBasinsFClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName, _
                    MsgBoxStyle.Exclamation, "Sub basins Shapefile")
                ValidateSubBasins = False
                Exit Function
            End If

            intErrTracker = 2
            '-------------------------------------------------
            'Validate that the sub basins shapefile has the area square feet field
            '-------------------------------------------------
            intFieldIndex = pSubBasinsFClass.FindField(m_strAreaSF)
            ' AreaSF is the field UpdateSubBasins overwrites, so it must already exist in the
            ' shapefile.
            If intFieldIndex = -1 Then
                MsgBox("The sub basins shapefile is missing the 'AreaSF' field." & vbCrLf & _
                    "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                    "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                    "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                    "Field name: AreaSF", _
                    MsgBoxStyle.Exclamation, "Sub basins Field")
                ValidateSubBasins = False
                Exit Function
            End If

            '-------------------------------------------------
            'Validate that the sub basins shapefile area square feet field is numeric
            '-------------------------------------------------
            intErrTracker = 3
            pField = pSubBasinsFClass.Fields.Field(intFieldIndex)
            ' The empty Double and Single cases accept those types; anything else fails.
            Select Case pField.Type
                Case esriFieldType.esriFieldTypeDouble
                Case esriFieldType.esriFieldTypeSingle
                Case Else
                    MsgBox("The type of the 'AreaSF' field in the sub basins shapefile" & vbCrLf & _
                        "should be decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                        "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                        "Path: " & pDataset.Workspace.PathName & vbCrLf & _
                        "Field name: AreaSF", _
                        MsgBoxStyle.Exclamation, "Sub basins Field")
                    ValidateSubBasins = False
                    Exit Function
            End Select

            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
            g_CLogMessage.LogMessageNew("Leaving")
            ValidateSubBasins = True
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
            g_CLogMessage.LogMessageNew("System exception: " & eSysExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
        End Try
    End Function

    '========================================================
    '=== Begin Creating Table Fields
    '========================================================
    Private Function SetupLandUseFields(ByVal blnSupplement As Boolean, _
            ByRef pSuppField As IField) As IFields
        ' Builds the field list for TempLuData: BasinId and SubBasinId as strings, LuCode as
        ' Double or String according to m_blnLandUseFieldIsNumeric, AreaSF as Double, and
        ' Supplement copied from the source field when present. Returns Nothing on an exception.
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function sets the fields for the land use data
            'table
            '-----------------------------------------------------
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupLandUseFields"
            g_CLogMessage.LogMessageNew("Entering")

            intErrTracker = 1
            Dim pFields As IFields
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit
            Dim pFieldsEdit As IFieldsEdit
            pFields = New Fields
            pFieldsEdit = DirectCast(pFields, IFieldsEdit)
            If blnSupplement = True Then
                ' FieldCount is fixed before any field is placed, so the positions filled below
                ' must be 0 to 3, or 0 to 4 when Supplement is present.
                pFieldsEdit.FieldCount = 5
            Else
                pFieldsEdit.FieldCount = 4
            End If

            intErrTracker = 2
            'Add BasinId
            'Do not set precision or scale for double fields (geodatabase problems)
            'Set precision to nothing (as in default) for integers (geodatabase problems)
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strBasinId
                ' BasinId is declared two characters wide and SubBasinId ten.
                .Length = 2
                .Type = esriFieldType.esriFieldTypeString
            End With
            pFieldsEdit.Field(0) = pField

            'Add SubBasinId
            intErrTracker = 3
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strSubBasinId
                .Length = 10
                .Type = esriFieldType.esriFieldTypeString
            End With
            pFieldsEdit.Field(1) = pField

            'Add LuCode
            intErrTracker = 4
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strLuCode
                .Length = 10
                ' LuCode follows the type the validator found, so numeric codes stay numeric and
                ' SumRemoveDuplicates compares them unquoted.
                If m_blnLandUseFieldIsNumeric = True Then
                    .Type = esriFieldType.esriFieldTypeDouble
                Else
                    .Type = esriFieldType.esriFieldTypeString
                End If
            End With
            pFieldsEdit.Field(2) = pField

            'Add AreaSF
            intErrTracker = 5
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strAreaSF
                .Length = 12
                ' AreaSF is a Double, twelve wide with no decimals, which holds the whole-number
                ' areas produced by CInt.
                .Scale = 0
                .Type = esriFieldType.esriFieldTypeDouble
            End With
            pFieldsEdit.Field(3) = pField

            'Add Supplement if there is one
            '------------------------------------
            intErrTracker = 6
            If blnSupplement = True Then
                intErrTracker = 601
                pField = New Field
                pFieldEdit = DirectCast(pField, IFieldEdit)
                With pFieldEdit
                    .Name = m_strSupplement
                    ' Supplement copies the source field's length and type, matching the
                    ' conversions UpdateLandUse applies before writing each value.
                    .Length = pSuppField.Length
                    .Scale = 0
                    .Type = pSuppField.Type
                End With
                pFieldsEdit.Field(4) = pField
            End If

            intErrTracker = 7
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupLandUseFields"
            g_CLogMessage.LogMessageNew("Leaving")
            SetupLandUseFields = pFields
            Exit Function
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupLandUseFields"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
            SetupLandUseFields = Nothing
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupLandUseFields"
            g_CLogMessage.LogMessageNew("System exception: " & _
                eSysExcept.Message & ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
            SetupLandUseFields = Nothing
        End Try
    End Function

    '========================================================
    '=== Begin Creating Table Fields
    '========================================================
    Private Function SetupSoilFields() As IFields
        ' Builds the four-field list for TempSoilData: BasinId, SubBasinId, SoilCode typed from
        ' m_blnSoilsFieldIsNumeric, and AreaSF. There is no Supplement field. Returns Nothing on
        ' an exception.
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function sets the fields for the soils data table
            '-----------------------------------------------------
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupSoilFields"
            g_CLogMessage.LogMessageNew("Entering")

            Dim pFields As IFields
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit
            Dim pFieldsEdit As IFieldsEdit
            pFields = New Fields
            pFieldsEdit = DirectCast(pFields, IFieldsEdit)
            ' Always four fields, placed at positions 0 to 3.
            pFieldsEdit.FieldCount = 4

            'Add BasinId
            'Do not set precision or scale for double fields (geodatabase problems)
            'Set precision to nothing (as in default) for integers (geodatabase problems)
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strBasinId
                .Length = 2
                .Type = esriFieldType.esriFieldTypeString
            End With
            pFieldsEdit.Field(0) = pField

            'Add SubBasinId
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strSubBasinId
                .Length = 10
                .Type = esriFieldType.esriFieldTypeString
            End With
            pFieldsEdit.Field(1) = pField

            'Add SoilCode
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strSoilCode
                .Length = 10
                ' SoilCode is Double for numeric soil codes and String otherwise, so the merge
                ' queries compare it unquoted or quoted to match.
                If m_blnSoilsFieldIsNumeric = True Then
                    .Type = esriFieldType.esriFieldTypeDouble
                Else
                    .Type = esriFieldType.esriFieldTypeString
                End If
            End With
            pFieldsEdit.Field(2) = pField

            'Add AreaSF
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strAreaSF
                .Length = 12
                .Scale = 0
                .Type = esriFieldType.esriFieldTypeDouble
            End With
            pFieldsEdit.Field(3) = pField

            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupSoilFields"
            g_CLogMessage.LogMessageNew("Leaving")
            SetupSoilFields = pFields
            Exit Function
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupSoilFields"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
            SetupSoilFields = Nothing
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupSoilFields"
            g_CLogMessage.LogMessageNew("System exception: " & _
                eSysExcept.Message & ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
            SetupSoilFields = Nothing
        End Try
    End Function

    '========================================================
    '=== Begin Creating Table Fields
    '========================================================
    Private Function SetupRainfallFields(ByVal blnSupplement As Boolean, _
            ByRef pSuppField As IField) As IFields
        ' Builds the field list for TempRainData with the same layout as the land use list, except
        ' that RainCode takes the place of LuCode and its type follows
        ' m_blnRainfallFieldIsNumeric. Returns Nothing on an exception.
        Dim intErrTracker As Integer
        Try
            '-----------------------------------------------------
            'This function sets the fields for the rainfall data table
            '-----------------------------------------------------
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupRainfallFields"
            g_CLogMessage.LogMessageNew("Entering")

            intErrTracker = 1
            Dim pFields As IFields
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit
            Dim pFieldsEdit As IFieldsEdit
            pFields = New Fields
            pFieldsEdit = DirectCast(pFields, IFieldsEdit)
            ' Five fields when the rainfall shapefile has a Supplement field, otherwise four; the
            ' count is fixed before any field is placed.
            If blnSupplement = True Then
                pFieldsEdit.FieldCount = 5
            Else
                pFieldsEdit.FieldCount = 4
            End If

            intErrTracker = 2
            'Add BasinId
            'Do not set precision or scale for double fields 
            '(geodatabase bug with table in mdb)
            'Set precision to nothing (as in default) for integers 
            '(geodatabase bug with table in mdb)
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strBasinId
                .Length = 2
                .Type = esriFieldType.esriFieldTypeString
            End With
            pFieldsEdit.Field(0) = pField

            'Add SubBasinId
            intErrTracker = 3
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strSubBasinId
                .Length = 10
                .Type = esriFieldType.esriFieldTypeString
            End With
            pFieldsEdit.Field(1) = pField

            'Add RainCode
            intErrTracker = 4
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strRainCode
                .Length = 10
                ' RainCode is Double for numeric rainfall codes and String otherwise, matching how
                ' UpdateRainfall fills it and how SumRemoveDuplicates quotes it.
                If m_blnRainfallFieldIsNumeric = True Then
                    .Type = esriFieldType.esriFieldTypeDouble
                Else
                    .Type = esriFieldType.esriFieldTypeString
                End If
            End With
            pFieldsEdit.Field(2) = pField

            'Add AreaSF
            intErrTracker = 5
            pField = New Field
            pFieldEdit = DirectCast(pField, IFieldEdit)
            With pFieldEdit
                .Name = m_strAreaSF
                .Length = 12
                .Scale = 0
                .Type = esriFieldType.esriFieldTypeDouble
            End With
            pFieldsEdit.Field(3) = pField

            'Add Supplement if there is one
            '------------------------------------
            intErrTracker = 6
            If blnSupplement = True Then
                intErrTracker = 601
                pField = New Field
                pFieldEdit = DirectCast(pField, IFieldEdit)
                With pFieldEdit
                    .Name = m_strSupplement
                    ' Supplement takes the length and type of the rainfall shapefile's own
                    ' Supplement field, and is placed at position 4.
                    .Length = pSuppField.Length
                    .Scale = 0
                    .Type = pSuppField.Type
                End With
                pFieldsEdit.Field(4) = pField
            End If
            intErrTracker = 7
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupRainfallFields"
            g_CLogMessage.LogMessageNew("Leaving")
            SetupRainfallFields = pFields
            Exit Function
        Catch eComExcept As COMException
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupRainfallFields"
            g_CLogMessage.LogMessageNew("COM exception: " & _
                eComExcept.ErrorCode.ToString & ", " & eComExcept.Message & _
                ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
            SetupRainfallFields = Nothing
        Catch eSysExcept As Exception
            g_CLogMessage.CallingFunction = _
                "UpdateHydro.modUpdateHydro.SetupRainfallFields"
            g_CLogMessage.LogMessageNew("System exception: " & _
                eSysExcept.Message & ": intErrTracker = " & CStr(intErrTracker))
            g_blnNoErrors = False
            SetupRainfallFields = Nothing
        End Try
    End Function
End Module
