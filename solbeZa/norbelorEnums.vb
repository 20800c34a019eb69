''' <summary>
''' The log file a CLogMessage writes to (one file per category).
''' </summary>
Public Enum norbelorLogCategory
    norbelorCOGO
    norbelorContour
    norbelorHydraulics
    norbelorHydrology
    norbelorSewerSystems
    norbelorSitePlanning
    norbelorStreetDesign
    norbelorUtilities
    norbelorUpdateHydroLog
End Enum

''' <summary>
''' The folder a CLogMessage writes its log file into.
''' </summary>
Public Enum norbelorLogPath
    norbelorBinPath
    norbelorDataPath
    norbelorLogPath
    norbelorTempPath
End Enum
