''' <summary>
''' The settings that LoadData reads from MapsPath.txt and every update step reads.
''' </summary>
Public Class CInputParams
    ''' <summary>
    ''' Every String property here starts as Nothing until it is assigned; the class sets no
    ''' defaults of its own.
    ''' </summary>
    Public Property MajorBasinId As String
    Public Property OutputFolderPath As String
    ''' <summary>
    ''' Each layer has its folder and its file name in separate properties, so a path is built by
    ''' joining the pair.
    ''' </summary>
    Public Property ProjectionFolderPath As String
    Public Property ProjectionFileName As String
    Public Property LandUseFolderPath As String
    Public Property LandUseShapefileName As String
    Public Property SoilsFolderPath As String
    Public Property SoilsShapefileName As String
    Public Property TcFolderPath As String
    Public Property TcShapefileName As String
    Public Property SubBasinsFolderPath As String
    Public Property SubBasinsShapefileName As String
    Public Property RainFolderPath As String
    Public Property RainShapefileName As String
    Public Property LandUseField As String
    Public Property SoilsField As String
    Public Property TcField As String
    Public Property SubBasinsField As String
    Public Property RainField As String
    ''' <summary>
    ''' The five Boolean flags start as False and stay False until they are set.
    ''' </summary>
    Public Property UpdateLandUse As Boolean
    Public Property UpdateSoils As Boolean
    Public Property UpdateTc As Boolean
    Public Property UpdateSubBasins As Boolean
    Public Property UpdateRain As Boolean
    ''' <summary>
    ''' Both Integer properties start at 0 when they are not assigned.
    ''' </summary>
    Public Property DialogLeftX As Integer
    Public Property DialogTopY As Integer
End Class
