' Stand-in for part of ESRI ArcObjects (see README.md): spatial references.
' Declares only what the project's code calls, written from its callers. Coordinate systems are
' ProjNET objects built from WKT (the factory holds the WKT of the codes it knows: 4269, 4326,
' 32601-32660, 32701-32760, 26901-26923 and 102003). The XY precision of a reference is a false
' origin and XY units (1 / resolution); the domain runs from the false origin over 2^53 - 2 steps.
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace Geometry

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
        Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double)
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
        Sub SetDomain(ByVal xMin As Double, ByVal xMax As Double, ByVal yMin As Double, ByVal yMax As Double)
        Function HasXYPrecision() As Boolean
    End Interface

    Public Interface ISpatialReference2
        Inherits ISpatialReference
        Function IsXYPrecisionEqual(ByVal otherSR As ISpatialReference) As Boolean
    End Interface

    Public Interface ISpheroid
        ReadOnly Property SemiMajorAxis As Double
    End Interface

    Public Interface IDatum
        ReadOnly Property Spheroid As ISpheroid
    End Interface

    Public Interface IAngularUnit
        ReadOnly Property Name As String
    End Interface

    Public Interface ILinearUnit
        ReadOnly Property Name As String
        ReadOnly Property ConversionFactor As Double
        ReadOnly Property MetersPerUnit As Double
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As IAngularUnit
        ReadOnly Property Datum As IDatum
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As ILinearUnit
        ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem2
        Inherits IProjectedCoordinateSystem
        Function IsEqualNoNames(ByVal otherPCS As IProjectedCoordinateSystem) As Boolean
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
        Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem
    End Interface

    ''' <summary>
    ''' What every reference shares: name, code, WKT, the ProjNET system (Nothing for an unknown
    ''' one) and the XY precision (false origin and units, kept in step with SetDomain).
    ''' </summary>
    Public MustInherit Class SpatialReferenceBase
        Implements ISpatialReference2

        ' 2^53 - 2: the integer steps the domain holds.
        Friend Const DomainSteps As Double = 9007199254740990.0

        Friend m_strName As String
        Friend m_intCode As Integer
        Friend m_strWkt As String
        Friend m_pCS As CoordinateSystem
        Friend m_dblFalseX As Double
        Friend m_dblFalseY As Double
        Friend m_dblUnits As Double

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return m_intCode
            End Get
        End Property

        Public Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double) _
            Implements ISpatialReference.GetFalseOriginAndUnits
            falseX = m_dblFalseX
            falseY = m_dblFalseY
            xyUnits = m_dblUnits
        End Sub

        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) _
            Implements ISpatialReference.SetFalseOriginAndUnits
            If Not xyUnits > 0 OrElse Double.IsInfinity(xyUnits) Then
                Throw New ArgumentException("XY units must be greater than zero")
            End If
            m_dblFalseX = falseX
            m_dblFalseY = falseY
            m_dblUnits = xyUnits
        End Sub

        ''' <summary>The false origin becomes the lower left; the units make the longer side fit.</summary>
        Public Sub SetDomain(ByVal xMin As Double, ByVal xMax As Double, ByVal yMin As Double, ByVal yMax As Double) _
            Implements ISpatialReference.SetDomain
            Dim dblSpan As Double = Math.Max(xMax - xMin, yMax - yMin)
            If Not dblSpan > 0 Then Throw New ArgumentException("The domain is empty")
            SetFalseOriginAndUnits(xMin, yMin, DomainSteps / dblSpan)
        End Sub

        Public Function HasXYPrecision() As Boolean Implements ISpatialReference.HasXYPrecision
            Return m_dblUnits > 0
        End Function

        Public Function IsXYPrecisionEqual(ByVal otherSR As ISpatialReference) As Boolean _
            Implements ISpatialReference2.IsXYPrecisionEqual
            Dim x, y, u As Double
            otherSR.GetFalseOriginAndUnits(x, y, u)
            Return Near(x, m_dblFalseX) AndAlso Near(y, m_dblFalseY) AndAlso Near(u, m_dblUnits)
        End Function

        Private Shared Function Near(ByVal a As Double, ByVal b As Double) As Boolean
            Return Math.Abs(a - b) <= 0.000000000001 * Math.Max(1.0, Math.Max(Math.Abs(a), Math.Abs(b)))
        End Function
    End Class

    Public Class UnknownCoordinateSystemClass
        Inherits SpatialReferenceBase

        Public Sub New()
            m_strName = "Unknown"
            m_strWkt = ""
            SpatialReferenceBridge.SetDefaultPrecision(Me)
        End Sub
    End Class

    ''' <summary>
    ''' This class is Friend in this stub, unlike the public ArcObjects class, so outside code
    ''' cannot create one with New. A geographic reference comes only from the factory or from WKT
    ''' through SpatialReferenceBridge.
    ''' </summary>
    Friend Class GeographicCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IGeographicCoordinateSystem

        Public ReadOnly Property CoordinateUnit As IAngularUnit Implements IGeographicCoordinateSystem.CoordinateUnit
            Get
                Return New UnitStandIn(DirectCast(m_pCS, GeographicCoordinateSystem).AngularUnit.Name, _
                                       DirectCast(m_pCS, GeographicCoordinateSystem).AngularUnit.RadiansPerUnit)
            End Get
        End Property

        Public ReadOnly Property Datum As IDatum Implements IGeographicCoordinateSystem.Datum
            Get
                Return New DatumStandIn(DirectCast(m_pCS, GeographicCoordinateSystem).HorizontalDatum.Ellipsoid)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This class is also Friend, unlike the public ArcObjects class, so a projected reference can
    ''' only be built from a known code or from WKT.
    ''' </summary>
    Friend Class ProjectedCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IProjectedCoordinateSystem2

        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                Dim pUnit As LinearUnit = DirectCast(m_pCS, ProjectedCoordinateSystem).LinearUnit
                Return New UnitStandIn(pUnit.Name, pUnit.MetersPerUnit)
            End Get
        End Property

        ''' <summary>The geographic system the projection rests on, with its own default precision.</summary>
        Public ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem _
            Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
            Get
                Dim pGcs As GeographicCoordinateSystem = DirectCast(m_pCS, ProjectedCoordinateSystem).GeographicCoordinateSystem
                Return SpatialReferenceBridge.FromWkt(pGcs.WKT)
            End Get
        End Property

        Public Function IsEqualNoNames(ByVal otherPCS As IProjectedCoordinateSystem) As Boolean _
            Implements IProjectedCoordinateSystem2.IsEqualNoNames
            Dim pOther As SpatialReferenceBase = TryCast(otherPCS, SpatialReferenceBase)
            If pOther Is Nothing OrElse pOther.m_pCS Is Nothing Then Return False
            Return m_pCS.EqualParams(pOther.m_pCS)
        End Function
    End Class

    ''' <summary>A linear unit (ConversionFactor = meters per unit) or an angular one (radians per unit).</summary>
    Friend Class UnitStandIn
        Implements ILinearUnit, IAngularUnit

        Private ReadOnly m_strName As String
        Private ReadOnly m_dblFactor As Double

        Public Sub New(ByVal strName As String, ByVal dblFactor As Double)
            m_strName = strName
            m_dblFactor = dblFactor
        End Sub

        Public ReadOnly Property Name As String Implements ILinearUnit.Name, IAngularUnit.Name
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property ConversionFactor As Double Implements ILinearUnit.ConversionFactor
            Get
                Return m_dblFactor
            End Get
        End Property

        Public ReadOnly Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit
            Get
                Return m_dblFactor
            End Get
        End Property
    End Class

    Friend Class DatumStandIn
        Implements IDatum, ISpheroid

        Private ReadOnly m_pEllipsoid As Ellipsoid

        Public Sub New(ByVal pEllipsoid As Ellipsoid)
            m_pEllipsoid = pEllipsoid
        End Sub

        Public ReadOnly Property Spheroid As ISpheroid Implements IDatum.Spheroid
            Get
                Return Me
            End Get
        End Property

        ''' <summary>In meters, whatever unit the WKT gives the axis in.</summary>
        Public ReadOnly Property SemiMajorAxis As Double Implements ISpheroid.SemiMajorAxis
            Get
                Return m_pEllipsoid.SemiMajorAxis * m_pEllipsoid.AxisUnit.MetersPerUnit
            End Get
        End Property
    End Class

    ''' <summary>Builds references from the codes whose WKT the bridge holds; other codes raise.</summary>
    Public Class SpatialReferenceEnvironmentClass
        Implements ISpatialReferenceFactory

        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem _
            Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Return Create(Of IGeographicCoordinateSystem)(gcsType, "geographic")
        End Function

        Public Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem _
            Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            Return Create(Of IProjectedCoordinateSystem)(pcsType, "projected")
        End Function

        ''' <summary>
        ''' Only the codes WktOfCode lists are known here, so any other code raises
        ''' ArgumentException, even one the ArcObjects factory accepts, such as a State Plane system
        ''' or a UTM zone on another datum. A code of the wrong kind also fails, for example a
        ''' projected code passed to CreateGeographicCoordinateSystem, because the TryCast gives
        ''' Nothing.
        ''' </summary>
        Private Shared Function Create(Of T As Class)(ByVal intCode As Integer, ByVal strKind As String) As T
            Dim pSR As T = TryCast(SpatialReferenceBridge.FromCode(intCode), T)
            If pSR Is Nothing Then Throw New ArgumentException("No " & strKind & " coordinate system has the code " & intCode)
            Return pSR
        End Function
    End Class

End Namespace

Namespace esriSystem

    Public Enum esriUnitType
        None
    End Enum

End Namespace
Namespace Geometry

    ''' <summary>
    ''' Reads and writes spatial references as .prj WKT for the shapefile, geodatabase and raster
    ''' stand-ins, and moves coordinates between references through ProjNET.
    ''' </summary>
    Public Module SpatialReferenceBridge

        Private Const GcsNad83 As String = "GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983""," & _
            "SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
        Private Const GcsWgs84 As String = "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984""," & _
            "SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

        Private ReadOnly m_pParsed As New Dictionary(Of String, CoordinateSystem)
        Private ReadOnly m_pTransforms As New Dictionary(Of String, MathTransform)
        Private ReadOnly m_pLock As New Object

        ''' <summary>The WKT the factory holds for a code, or "" for a code it does not know.</summary>
        Private Function WktOfCode(ByVal intCode As Integer) As String
            Select Case intCode
                Case 4269 : Return GcsNad83
                Case 4326 : Return GcsWgs84
                Case 32601 To 32660 : Return UtmWkt("WGS_1984", GcsWgs84, intCode - 32600, True)
                Case 32701 To 32760 : Return UtmWkt("WGS_1984", GcsWgs84, intCode - 32700, False)
                Case 26901 To 26923 : Return UtmWkt("NAD_1983", GcsNad83, intCode - 26900, True)
                Case 102003
                    Return "PROJCS[""USA_Contiguous_Albers_Equal_Area_Conic""," & GcsNad83 & _
                        ",PROJECTION[""Albers""],PARAMETER[""False_Easting"",0.0],PARAMETER[""False_Northing"",0.0]," & _
                        "PARAMETER[""Central_Meridian"",-96.0],PARAMETER[""Standard_Parallel_1"",29.5]," & _
                        "PARAMETER[""Standard_Parallel_2"",45.5],PARAMETER[""Latitude_Of_Origin"",37.5],UNIT[""Meter"",1.0]]"
            End Select
            Return ""
        End Function

        Private Function UtmWkt(ByVal strDatum As String, ByVal strGcs As String, ByVal intZone As Integer, ByVal blnNorth As Boolean) As String
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Return "PROJCS[""" & strDatum & "_UTM_Zone_" & intZone & If(blnNorth, "N", "S") & """," & strGcs & _
                ",PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0]," & _
                "PARAMETER[""False_Northing""," & If(blnNorth, "0.0", "10000000.0") & "]," & _
                "PARAMETER[""Central_Meridian""," & (intZone * 6 - 183).ToString("0.0", ci) & "]," & _
                "PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
        End Function

        ''' <summary>The code of a system known by its name (an ESRI .prj carries no authority code).</summary>
        Private Function CodeOfName(ByVal strName As String) As Integer
            Dim m As Text.RegularExpressions.Match
            Dim s As String = strName.Replace(" ", "_").ToUpperInvariant()
            If s = "GCS_NORTH_AMERICAN_1983" OrElse s = "NAD83" Then Return 4269
            If s = "GCS_WGS_1984" OrElse s = "WGS_84" OrElse s = "WGS84" Then Return 4326
            If s = "USA_CONTIGUOUS_ALBERS_EQUAL_AREA_CONIC" Then Return 102003
            m = Text.RegularExpressions.Regex.Match(s, "^(WGS_(?:19)?84|NAD_(?:19)?83)_(?:/_)?UTM_ZONE_(\d+)([NS])$")
            If m.Success Then
                Dim intZone As Integer = CInt(m.Groups(2).Value)
                If m.Groups(1).Value.StartsWith("WGS") AndAlso intZone >= 1 AndAlso intZone <= 60 Then
                    Return If(m.Groups(3).Value = "N", 32600, 32700) + intZone
                ElseIf m.Groups(3).Value = "N" AndAlso intZone >= 1 AndAlso intZone <= 23 Then
                    Return 26900 + intZone
                End If
            End If
            Return 0
        End Function

        ''' <summary>A new reference for a known code, or Nothing.</summary>
        Friend Function FromCode(ByVal intCode As Integer) As ISpatialReference
            Dim strWkt As String = WktOfCode(intCode)
            If strWkt = "" Then Return Nothing
            Return FromWkt(strWkt)
        End Function

        ''' <summary>A new reference for WKT; an unknown reference where it does not parse.</summary>
        Friend Function FromWkt(ByVal strWkt As String) As ISpatialReference
            Dim pCS As CoordinateSystem = Nothing
            If strWkt IsNot Nothing AndAlso strWkt.Trim() <> "" Then
                SyncLock m_pLock
                    If Not m_pParsed.TryGetValue(strWkt, pCS) Then
                        Try
                            pCS = New CoordinateSystemFactory().CreateFromWkt(strWkt)
                        Catch ex As Exception
                            pCS = Nothing
                        End Try
                        m_pParsed(strWkt) = pCS
                    End If
                End SyncLock
            End If
            Dim pSR As SpatialReferenceBase
            If TypeOf pCS Is GeographicCoordinateSystem Then
                pSR = New GeographicCoordinateSystemClass()
            ElseIf TypeOf pCS Is ProjectedCoordinateSystem Then
                pSR = New ProjectedCoordinateSystemClass()
            Else
                Return New UnknownCoordinateSystemClass()
            End If
            pSR.m_pCS = pCS
            pSR.m_strWkt = strWkt.Trim()
            pSR.m_strName = pCS.Name
            If pCS.AuthorityCode > 0 AndAlso pCS.AuthorityCode <= Integer.MaxValue Then
                pSR.m_intCode = CInt(pCS.AuthorityCode)
            Else
                pSR.m_intCode = CodeOfName(pCS.Name)
            End If
            SetDefaultPrecision(pSR)
            Return pSR
        End Function

        ''' <summary>
        ''' The default XY precision: geographic 1E-9 degree from (-400, -400), otherwise 1E-4 unit
        ''' from (-20000000, -20000000). Shapefiles and the factory both give it.
        ''' </summary>
        Friend Sub SetDefaultPrecision(ByVal pSR As SpatialReferenceBase)
            If TypeOf pSR Is GeographicCoordinateSystemClass Then
                pSR.SetFalseOriginAndUnits(-400, -400, 1000000000.0)
            Else
                pSR.SetFalseOriginAndUnits(-20000000, -20000000, 10000)
            End If
        End Sub

        ''' <summary>The reference in a .prj file; one with a name even where the file is missing.</summary>
        Public Function FromPrjFile(ByVal strPrjPath As String) As ISpatialReference
            Dim strPath As String = strPrjPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(strPath) Then Return New UnknownCoordinateSystemClass()
            Return FromWkt(IO.File.ReadAllText(strPath))
        End Function

        ''' <summary>The WKT to write into a .prj file, or "" for an unknown reference.</summary>
        Public Function ToWkt(ByVal pSpatialReference As ISpatialReference) As String
            Dim pSR As SpatialReferenceBase = TryCast(pSpatialReference, SpatialReferenceBase)
            If pSR Is Nothing OrElse pSR.m_pCS Is Nothing Then Return ""
            Return pSR.m_strWkt
        End Function

        ''' <summary>The ProjNET system behind a reference, or Nothing for an unknown one.</summary>
        Private Function ToProjNet(ByVal pSpatialReference As ISpatialReference) As CoordinateSystem
            Dim pSR As SpatialReferenceBase = TryCast(pSpatialReference, SpatialReferenceBase)
            If pSR Is Nothing Then Return Nothing
            Return pSR.m_pCS
        End Function

        ''' <summary>
        ''' The transform between two references, or Nothing where there is nothing to do: either
        ''' is missing or unknown, or both are the same system.
        ''' </summary>
        Public Function TransformBetween(ByVal pFrom As ISpatialReference, ByVal pTo As ISpatialReference) As MathTransform
            Dim pFromCS As CoordinateSystem = ToProjNet(pFrom)
            Dim pToCS As CoordinateSystem = ToProjNet(pTo)
            If pFromCS Is Nothing OrElse pToCS Is Nothing Then Return Nothing
            If pFromCS Is pToCS OrElse pFromCS.EqualParams(pToCS) Then Return Nothing
            Dim strKey As String = ToWkt(pFrom) & "|" & ToWkt(pTo)
            Dim pTransform As MathTransform = Nothing
            SyncLock m_pLock
                If Not m_pTransforms.TryGetValue(strKey, pTransform) Then
                    pTransform = New CoordinateTransformationFactory().CreateFromCoordinateSystems(pFromCS, pToCS).MathTransform
                    m_pTransforms(strKey) = pTransform
                End If
            End SyncLock
            Return pTransform
        End Function

        ''' <summary>Moves NTS coordinates in place from one reference into another (ProjNET).</summary>
        Public Sub TransformCoordinates(ByVal pFrom As ISpatialReference, ByVal pTo As ISpatialReference, _
                                        ByVal coords As IEnumerable(Of NetTopologySuite.Geometries.Coordinate))
            Dim pTransform As MathTransform = TransformBetween(pFrom, pTo)
            If pTransform Is Nothing Then Exit Sub
            For Each c As NetTopologySuite.Geometries.Coordinate In coords
                Dim xy As Double() = pTransform.Transform(New Double() {c.X, c.Y})
                c.X = xy(0)
                c.Y = xy(1)
            Next
        End Sub

        ''' <summary>The XY tolerance of a reference: ten steps of its XY grid (0 without precision).</summary>
        Public Function XYTolerance(ByVal pSpatialReference As ISpatialReference) As Double
            If pSpatialReference Is Nothing OrElse Not pSpatialReference.HasXYPrecision() Then Return 0
            Dim x0, y0, dblUnits As Double
            pSpatialReference.GetFalseOriginAndUnits(x0, y0, dblUnits)
            Return 10 / dblUnits
        End Function
    End Module

End Namespace
