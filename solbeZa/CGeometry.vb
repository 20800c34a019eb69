' Wraps ArcObjects geometry operations (buffer, union, intersect, difference, cut, convex hull,
' crosses, simplify) with input checks, shared logging and error recovery, plus helpers that build
' shapes and place points on lines. Each wrapper names its operation in strProblemCallingFunctions
' just before the call. Its handler matches that name and Err.Description, passes the operands to
' AlterPrecision or AlterPrecisionRel, and resumes at the next line, where "failed" brings one
' more attempt on simplified inputs. SimplifyNorbelor simplifies a clone and swaps it into the
' caller's ByRef variable only when the clone is non-empty, so callers' variables often end up
' holding new objects.
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<Guid("d9fd7ed8-8a22-45f4-bdb9-86279bd4c450")> _
Partial Public Class CGeometry

    ''' <summary>
    ''' One logger per instance, shared by every method. Each log call is preceded by setting
    ''' CallingFunction because nested calls, such as SimplifyNorbelor inside most methods,
    ''' overwrite it.
    ''' </summary>
    Dim m_CLogMessage As solbeZa.CLogMessage
    ''' <summary>
    ''' Flag value for UnionNorbelor. The handler compares it upper-cased with "UNION", so only its
    ''' letter case may change.
    ''' </summary>
    Private Const m_strUnion As String = "Union"

    ''' <summary>
    ''' Creates the one logger that every method of this instance writes through. Its
    ''' CallingFunction, LogCategory and LogPath are read later to construct each CSpatialRef
    ''' helper, so those helpers log under the same category and path as the method that made them.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As solbeZa.norbelorLogCategory, ByVal logPath As solbeZa.norbelorLogPath)

        m_CLogMessage = New solbeZa.CLogMessage(strCallingFunction, logCategory, logPath)

    End Sub

    'This here for lack of a better place 
    '******************************************************************************************************
    '******************************************************************************************************
    Public Sub AlterPrecisionRel(ByRef strOperationType As String, _
                                 ByRef pInputGeometry1 As ESRI.ArcGIS.Geometry.IGeometry, _
                                 ByRef pInputGeometry2 As ESRI.ArcGIS.Geometry.IGeometry, _
                                 ByRef blnResult As Boolean)

        ' Runs one relational test of geometry 1 against geometry 2 and retries under changed XY
        ' units whenever the test raises an error. strOperationType picks the test; it is matched
        ' without regard to case among Contains, Crosses, Disjoint, Equals, Overlaps, Touches and
        ' Within. It is overwritten with "failed" when the units search is exhausted, and
        ' blnResult receives the answer. Each error jumps to the handler, which counts the try and
        ' resumes at nextIter with the next units value, so the test repeats until one run
        ' completes or a bound is reached.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
        m_CLogMessage.LogMessageNew("Entering")

        ' Used only to clone the input reference. The returned reference, not pInputSpatialRef, is
        ' the object given new units on every try.
        Dim pSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

        Dim dblFactor, dblPrecision, dblFactorInv, x0, y0, dblFactorSaved, dblNewPrecision As Double
        Dim i As Integer = 1
        ' Units grow by 11/10 per try and, after the one reversal, shrink by 10/11. Example with
        ' starting units 1000: tries use 1100, 1210, 1331 and so on, about 190 steps up to 1e11.
        ' The next value is then 1000 × 10/11 ≈ 909.09, then 826.45, and so on down to the floor
        ' of 1000 / 10000 = 0.1, reached after about 97 more steps.
        dblFactorSaved = 11 / 10
        dblFactorInv = 10 / 11
        dblFactor = dblFactorSaved

        'Save the current spatial reference (to set back at the end)
        Dim pClone As IClone
        pClone = pInputGeometry1
        Dim pTemp As IGeometry
        pTemp = pClone.Clone

        Dim pOutputSpatialRef As ISpatialReference
        ' Saved before geometry 1 is switched to the clone, so the success and give-up paths can
        ' hand geometry 1 its own reference back.
        Dim pInputSpatialRef As ISpatialReference = pInputGeometry1.SpatialReference

        ' These two exits come before anything is changed. blnResult and strOperationType stay as
        ' the caller passed them, and only the log tells which check stopped the method.
        If pInputSpatialRef Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("pInputSpatialRef of pInputGeometry1 Is Nothing, CANNOT to continue!!!")
            Exit Sub
        End If

        If Not pInputSpatialRef.HasXYPrecision Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, CANNOT to continue!!!")
            Exit Sub
        End If

        'Clone the input spatial reference 
        pOutputSpatialRef = pSpatialRef.CloneSpatialRef(pInputSpatialRef)

        'Get the values for the "tolerance function" 
        pInputGeometry1.SpatialReference = pOutputSpatialRef
        ' x0 and y0 are read once and passed back unchanged with every new units value, so the
        ' false origin stays fixed and only the units move.
        pOutputSpatialRef.GetFalseOriginAndUnits(x0, y0, dblPrecision)

        dblNewPrecision = dblPrecision

        ' With 0 units every scaled value would stay 0, so the search is not started.
        If dblNewPrecision = 0 Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("Error: dblNewPrecision = 0 SO EXITING ALTERPRECISION***")
            Exit Sub
        End If

' Each try re-enters here. The first pass arrives by falling through; later ones arrive by Resume
' from the handler after a failed test, so the units change before every retest.
nextIter:

        dblNewPrecision = dblNewPrecision * dblFactor

        ' Upper bound reached while scaling up. The direction reverses, once, and restarts from
        ' just below the starting units, not from the large value.
        If dblNewPrecision >= 100000000000.0# And dblFactor = dblFactorSaved Then
            dblFactor = dblFactorInv
            dblNewPrecision = dblPrecision * dblFactor
        ElseIf dblNewPrecision <= (dblPrecision / 10000) Then
            blnResult = False
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            strOperationType = "failed"
            pInputGeometry1.SpatialReference = pInputSpatialRef
            m_CLogMessage.LogMessageNew("Exiting AlterPrecision w/o fixing the problem!!! after " & i - 1 & " tries")
            Exit Sub
        End If

        ' Applied to pOutputSpatialRef, the reference assigned to geometry 1 above, immediately
        ' before the test, so the test runs with the new units.
        pOutputSpatialRef.SetFalseOriginAndUnits(x0, y0, dblNewPrecision)

        Dim pRelationalOperator As IRelationalOperator

        ' Names are compared upper-cased. A name outside the seven cases runs no test and goes
        ' straight to the success path, leaving blnResult as it was.
        Select Case UCase(strOperationType)

            Case "CONTAINS"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Contains(pInputGeometry2)

            Case "CROSSES"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Crosses(pInputGeometry2)

            Case "DISJOINT"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Disjoint(pInputGeometry2)

            Case "EQUALS"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Equals(pInputGeometry2)

            Case "OVERLAPS"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Overlaps(pInputGeometry2)

            Case "TOUCHES"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Touches(pInputGeometry2)

            Case "WITHIN"

                pRelationalOperator = pInputGeometry1
                blnResult = pRelationalOperator.Within(pInputGeometry2)

        End Select

        ' Reached only when the test finished without raising. Geometry 1 gets pInputSpatialRef
        ' back, and i, the number of tries including this one, goes to the log.
        pInputGeometry1.SpatialReference = pInputSpatialRef
        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
        m_CLogMessage.LogMessageNew("FIXED it after " & i & " tries")
        m_CLogMessage.LogMessageNew("Leaving")

        Exit Sub


' Every error raised after On Error lands here, whether it comes from the relational call or from
' the spatial reference calls before it.
ERROR_HANDLER:


        ' The missing-precision message is matched by its full text. No units value can help in
        ' that case, so the method stops at once and leaves blnResult untouched.
        If Err.Description = "There is no precision information for this spatial reference system." Then

            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Exit Sub

        End If

        ' Any other error counts as one more try. Resume nextIter clears the error and scales the
        ' units again.
        i = i + 1

        Resume nextIter

    End Sub

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function BufferNorbelor(ByRef pInputGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                            ByRef dblBuffer As Double, _
                            Optional ByRef blnVerify As Boolean = False, _
                            Optional ByRef blnBufferVerified As Boolean = False _
                            ) As ESRI.ArcGIS.Geometry.IGeometry
        ' Buffers pInputGeometry by dblBuffer. When blnVerify is True it checks the result against
        ' the input, and grows the distance by 0.5% for another try when a positive buffer fails
        ' to contain it. dblBuffer is ByRef, so the caller's variable ends up holding the last
        ' distance tried. Nothing, empty or reference-less input returns Nothing. A buffer that
        ' stays Nothing after five increases returns an unbuffered clone of the input.
        On Error GoTo ERROR_HANDLER

        ' Step marker written into the handler's log lines, so a logged error shows which call
        ' raised it.
        Dim intErrTracker As Integer = 1

        'check for invalid geometries
        If pInputGeometry Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Return Nothing
        End If

        intErrTracker = 2
        If pInputGeometry.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early")
            Return Nothing
        End If

        intErrTracker = 3
        If pInputGeometry.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry has no spatial reference, leaving early")
            Return Nothing
        End If

        intErrTracker = 4
        ' Missing precision is only logged; the buffer is still attempted.
        If Not pInputGeometry.SpatialReference.HasXYPrecision Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, will try to continue")
        End If

        ' i counts distance increases. The Nothing-result branch and the containment branch share
        ' it, so together they allow at most five: a start of 10 grows to at most 10 × 1.005^5 ≈
        ' 10.25.
        Dim i As Integer = 0
        Dim pGeometryOUT As ESRI.ArcGIS.Geometry.IGeometry = Nothing
        Dim pTopoOperator As ITopologicalOperator
        Dim strProblemCallingFunctions As String
        Dim pGeometryCLONE As ESRI.ArcGIS.Geometry.IGeometry
        Dim pRelationalOperator As IRelationalOperator

        Do
            intErrTracker = 5
            pTopoOperator = pInputGeometry
            ' Marks Buffer as the operation in progress so the handler applies its Buffer-specific
            ' recovery. The marker is cleared after the call, so later errors are handled as
            ' general ones.
            strProblemCallingFunctions = "Buffer"

            intErrTracker = 6
            pGeometryOUT = pTopoOperator.Buffer(dblBuffer)

            intErrTracker = 7
            ' Resume Next from the handler lands here. "failed", set by the automation-error case,
            ' leads to one more Buffer on a simplified clone, which leaves pInputGeometry as the
            ' caller gave it.
            If strProblemCallingFunctions = "failed" Then

                intErrTracker = 8
                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                m_CLogMessage.LogMessageNew("Alter precision was unsuccessful OR Buffer failed w/ an automation error.")
                m_CLogMessage.LogMessageNew("Attempt simplifying input geometry (if).")
                pGeometryCLONE = CloneGeometry(pInputGeometry)
                SimplifyNorbelor(pGeometryCLONE)
                pTopoOperator = pGeometryCLONE
                strProblemCallingFunctions = "Buffer"
                intErrTracker = 9
                pGeometryOUT = pTopoOperator.Buffer(dblBuffer)
                intErrTracker = 10

            End If

            intErrTracker = 11
            strProblemCallingFunctions = ""

            ' A Nothing result, whether from Buffer or left by the handler, grows the distance
            ' while fewer than five increases have been made, and Continue Do buffers again. After
            ' five, the input's clone is returned with blnBufferVerified False.
            If pGeometryOUT Is Nothing Then
                intErrTracker = 12
                If i < 5 Then
                    m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                    m_CLogMessage.LogMessageNew("Result is nothing, increasing the buffer.  Old buffer = " & FormatNumber(dblBuffer, 2))
                    dblBuffer = dblBuffer * 1.005
                    m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                    m_CLogMessage.LogMessageNew("New buffer = " & FormatNumber(dblBuffer, 2))
                    i = i + 1
                    Continue Do
                Else
                    intErrTracker = 13
                    pGeometryOUT = CloneGeometry(pInputGeometry)
                    blnBufferVerified = False
                    Return pGeometryOUT
                End If
            End If

            intErrTracker = 14
            ' The result is simplified before any containment test. SimplifyNorbelor swaps
            ' pGeometryOUT for its simplified copy when that copy is non-empty.
            SimplifyNorbelor(pGeometryOUT)

            ' With blnVerify False, the first non-Nothing result is returned and blnBufferVerified
            ' keeps whatever value the caller passed in.
            If blnVerify Then
                ' A positive buffer must contain the input. On failure the distance grows and the
                ' loop repeats while increases remain; after the fifth, the last result is
                ' returned with blnBufferVerified False.
                If dblBuffer > 0 Then
                    intErrTracker = 15
                    pRelationalOperator = pGeometryOUT
                    If pRelationalOperator.Contains(pInputGeometry) Then
                        blnBufferVerified = True
                        Exit Do
                    Else
                        intErrTracker = 16
                        blnBufferVerified = False
                        m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                        m_CLogMessage.LogMessageNew("Error: Positive buffer created a polygon that does not contain the original!")

                        If i < 5 Then
                            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                            m_CLogMessage.LogMessageNew("Result doesn't contain, increasing the buffer.  Old buffer = " & FormatNumber(dblBuffer, 2))
                            dblBuffer = dblBuffer * 1.005
                            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                            m_CLogMessage.LogMessageNew("New buffer = " & FormatNumber(dblBuffer, 2))
                            i = i + 1
                        Else
                            Exit Do
                        End If

                    End If
                ElseIf dblBuffer < 0 Then ' Check only for negative buffers
                    ' A negative buffer shrinks the shape, so the input must contain the result.
                    ' The outcome is only recorded in blnBufferVerified; no second distance is
                    ' tried.
                    intErrTracker = 17
                    pRelationalOperator = pInputGeometry
                    If pRelationalOperator.Contains(pGeometryOUT) Then
                        blnBufferVerified = True
                    Else
                        intErrTracker = 18
                        blnBufferVerified = False
                        m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                        m_CLogMessage.LogMessageNew("Error: Negative buffer created a polygon that is not contained in the original!")

                    End If
                    Exit Do
                Else
                    ' A zero distance is not verified, and blnBufferVerified keeps the caller's
                    ' value.
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        Return pGeometryOUT

' Errors are routed by the operation marker at the moment of failure. Once the marker has been
' cleared after a Buffer call, later errors, such as one from the containment test, go to Case
' Else. They are logged with the step marker and end the method with pGeometryOUT as it stands.
ERROR_HANDLER:

        Select Case UCase(strProblemCallingFunctions)

            Case "BUFFER"

                Select Case Err.Description
                    ' Out of memory gives up at once and returns pGeometryOUT as it stands, which
                    ' may be Nothing or a result from an earlier loop pass.
                    Case "There is not enough memory."
                        m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
                        Return pGeometryOUT
                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred."

                        ' For geometry-system errors, AlterPrecision receives a clone of the
                        ' input, the current distance and pGeometryOUT. Resume Next then continues
                        ' at the line after the failed Buffer call, so the "failed" check and the
                        ' Nothing check judge whatever the handler left.
                        pGeometryCLONE = CloneGeometry(pInputGeometry)
                        AlterPrecision(strProblemCallingFunctions, pGeometryCLONE, Nothing, pGeometryOUT, dblBuffer, esriGeometryDimension.esriGeometryNoDimension, Nothing, Nothing)
                        Resume Next

                    ' An automation error marks the call "failed", so the simplified-clone retry
                    ' runs next. If that retry raises the same error, the marker is set again, but
                    ' the next statement clears it and the Nothing check takes over.
                    Case "Automation error"
                        m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                        m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrTracker = " & intErrTracker)

                        strProblemCallingFunctions = "failed"
                        Resume Next

                End Select

                ' Any other Buffer error is logged and ends the method, returning pGeometryOUT as
                ' it stands.
                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrTracker = " & intErrTracker)

            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrTracker = " & intErrTracker)
        End Select

        Return pGeometryOUT

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function CircleNorbelor(ByRef pCenter As IPoint, _
                           ByRef dblRadius As Double, _
                           ByRef intNumberofVertices As Integer) _
                           As IPolygon
        ' Builds a regular polygon of intNumberofVertices points at dblRadius around pCenter, in
        ' pCenter's spatial reference. The points start at angle 0, east of the center, and are
        ' added counterclockwise; the simplified copy is returned. Fewer than 3 vertices returns
        ' Nothing.
        On Error GoTo ERROR_HANDLER

        Dim pPolygon As IPolygon = Nothing

        If intNumberofVertices < 3 Then
            m_CLogMessage.CallingFunction = "solbeZa.CircleNorbelor"
            m_CLogMessage.LogMessageNew("Can not create a polygon with less than 3 points")
            Return pPolygon
        End If

        ' Angle step in degrees. i is also a Double, so vertex counts that do not divide 360 are
        ' still spaced evenly: 7 vertices step by about 51.43 degrees.
        Dim dblConstAngle As Double = 360 / intNumberofVertices
        Dim i As Double
        Dim dblNorthing, dblEasting, dblPi, dblAngleInRadians As Double
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        dblPi = 4 * Math.Atan(1)

        Dim pPtCol As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.Polygon
        Dim pNewPoint As IPoint
        pGeometry = pPtCol
        ' The spatial reference is set before any point is added; without one, SimplifyNorbelor
        ' below would log and leave the polygon unsimplified.
        pGeometry.SpatialReference = pCenter.SpatialReference
        dblEasting = pCenter.X
        dblNorthing = pCenter.Y

        'generating new points
        For i = 0 To 360 - dblConstAngle / 2 Step dblConstAngle
            ' Points lie every 360 / n degrees: with 8 vertices at 0, 45, up to 315 degrees. The end
            ' value, half a step short of 360, stops before 360 would repeat the start.
            dblAngleInRadians = (i * dblPi) / 180
            ' Cosine gives the east offset and sine the north offset. Example: center (100, 200),
            ' radius 10 and angle 90 degrees give (100, 210), up to the rounding of cos 90°.
            dblEasting = Math.Cos(dblAngleInRadians) * dblRadius + pCenter.X
            dblNorthing = Math.Sin(dblAngleInRadians) * dblRadius + pCenter.Y
            'create point
            pNewPoint = New ESRI.ArcGIS.Geometry.Point
            pNewPoint.SpatialReference = pCenter.SpatialReference
            'assign the coordinates
            pNewPoint.X = dblEasting
            pNewPoint.Y = dblNorthing

            'add to the pCurve =poly
            pPtCol.AddPoint(pNewPoint)
        Next

        ' SimplifyNorbelor swaps pGeometry for its simplified copy unless that copy is empty; in
        ' that case the unsimplified polygon is returned.
        SimplifyNorbelor(pGeometry)

        Return pGeometry

' The function value is never assigned on this path, so the caller receives Nothing; a Nothing
' pCenter also ends here.
ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.CircleNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function CleanPolygonIslands(ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon) As ESRI.ArcGIS.Geometry.IPolygon

        ' Returns a copy of pPolygon without its interior rings. It removes them, simplifies and
        ' rescans until a pass finds none left. A Nothing input returns Nothing, an empty one
        ' returns pPolygon itself, and a one-ring polygon returns its clone without any ring
        ' check.
        On Error GoTo ERROR_HANDLER

        Dim pOUT As ESRI.ArcGIS.Geometry.IPolygon = Nothing

        If pPolygon Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.CleanPolygonIslands"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Return pOUT
        End If

        If pPolygon.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.CleanPolygonIslands"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early")
            Return pPolygon
        End If

        Dim i As Integer
        Dim blnDeleted As Boolean
        Dim blnFoundInteriors As Boolean
        Dim pRing As IRing
        Dim pClone As IClone
        Dim pPolygonWorking As IPolygon

        pClone = pPolygon
        ' All removals happen on this clone, so the caller's polygon keeps its rings.
        pPolygonWorking = pClone.Clone

        Dim pGeometryCollection As IGeometryCollection
        pGeometryCollection = pPolygonWorking

        If pGeometryCollection.GeometryCount = 1 Then
            Return pPolygonWorking
        End If

        blnDeleted = False
        SimplifyNorbelor(pPolygonWorking)

        ' SimplifyNorbelor replaced pPolygonWorking with a new object, so the collection view must
        ' be taken again from it.
        pGeometryCollection = pPolygonWorking

        Do
            i = 0
            ' Removing a ring shifts the later ones down by one, so i steps back before the
            ' increment and the same index is checked again. Example: rings [exterior, hole A,
            ' hole B]; removing index 1 moves B to index 1, which is then tested once more.
            Do While i < pGeometryCollection.GeometryCount

                pRing = pGeometryCollection.Geometry(i)

                If Not pRing.IsExterior Then
                    pGeometryCollection.RemoveGeometries(i, 1)
                    i = i - 1
                    blnDeleted = True
                End If

                i = i + 1

            Loop

            ' Simplify may rebuild or reorient rings, so the result is scanned again. The outer
            ' loop repeats only when something was removed and an interior ring is still present
            ' afterwards.
            If blnDeleted Then
                SimplifyNorbelor(pPolygonWorking)
                pGeometryCollection = pPolygonWorking
                blnFoundInteriors = False
                i = 0
                Do While i < pGeometryCollection.GeometryCount
                    pRing = pGeometryCollection.Geometry(i)
                    If Not pRing.IsExterior Then
                        blnFoundInteriors = True
                    End If
                    i = i + 1
                Loop
            End If

        Loop While blnDeleted And blnFoundInteriors

        Return pPolygonWorking

' The function value is never assigned on this path, so an error returns Nothing.
ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.CleanPolygonIslands"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function


    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function CloneGeometry(ByRef pInputGeometry As ESRI.ArcGIS.Geometry.IGeometry) _
                                             As ESRI.ArcGIS.Geometry.IGeometry

        ' Returns Nothing for a Nothing input, otherwise the object IClone.Clone produces. Other
        ' methods then change this clone instead of the caller's geometry. There is no error
        ' handler, so a cast failure raises into the caller's own handler.
        Dim pOutputGeometry As ESRI.ArcGIS.Geometry.IGeometry = Nothing

        If pInputGeometry Is Nothing Then Exit Function
        Dim pClone As IClone
        pClone = pInputGeometry
        pOutputGeometry = pClone.Clone

        Return pOutputGeometry

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function ConstructUnionNorbelor(ByRef pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor, _
                                     Optional ByRef pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As IGeometry
        ' Unions every non-empty shape from pFeatureCursor in a single ConstructUnion call. Each
        ' shape copy is simplified and added to a GeometryBag, and a new empty geometry of
        ' matching dimension receives the union and is snapped to its spatial reference. The
        ' cursor is read to its end. An empty cursor returns Nothing; a cursor of only empty
        ' shapes returns that new geometry still empty.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
        m_CLogMessage.LogMessageNew("Entering")

        Dim blnHasAtLeastOneGoodGeometry As Boolean
        Dim pFeature As IFeature

        Dim pOUT As IGeometry = Nothing

        ' The first feature is read before the loop, so an empty cursor exits early and the first
        ' shape can supply a default spatial reference.
        pFeature = pFeatureCursor.NextFeature
        If pFeature Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
            m_CLogMessage.LogMessageNew("Featurecursor is empty, leaving early")
            Return pOUT
        End If

        ' pSpatialRef is ByRef: a caller that passes its own Nothing variable gets the first
        ' feature's reference back in it.
        If pSpatialRef Is Nothing Then
            pSpatialRef = pFeature.ShapeCopy.SpatialReference
        End If

        Dim pGeometryIN As IGeometry
        ' The bag gets the spatial reference through pGeometryIN before that variable is reused
        ' for each shape copy.
        Dim pGeometryCollection As IGeometryCollection = New GeometryBag
        pGeometryIN = pGeometryCollection
        pGeometryIN.SpatialReference = pSpatialRef

        blnHasAtLeastOneGoodGeometry = False

        Do While Not pFeature Is Nothing

            pGeometryIN = pFeature.ShapeCopy

            If pGeometryIN.IsEmpty Then
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
                m_CLogMessage.LogMessageNew("Input geometry is empty.")
            Else

                ' SimplifyNorbelor may swap pGeometryIN for its simplified copy, and the bag
                ' receives whichever object the variable then holds.
                SimplifyNorbelor(pGeometryIN)
                pGeometryCollection.AddGeometry(pGeometryIN)
                blnHasAtLeastOneGoodGeometry = True

            End If

            pFeature = pFeatureCursor.NextFeature

        Loop

        ' pGeometryIN still holds the last shape read, empty or not, so the last feature's
        ' dimension decides the output type.
        Select Case pGeometryIN.Dimension
            Case esriGeometryDimension.esriGeometry0Dimension
                pOUT = New ESRI.ArcGIS.Geometry.Multipoint
            Case esriGeometryDimension.esriGeometry1Dimension
                pOUT = New ESRI.ArcGIS.Geometry.Polyline
            Case esriGeometryDimension.esriGeometry2Dimension
                pOUT = New ESRI.ArcGIS.Geometry.Polygon
        End Select

        If blnHasAtLeastOneGoodGeometry = False Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
            m_CLogMessage.LogMessageNew("Output geometry is empty, leaving early")
            Return pOUT
        End If

        pOUT.SpatialReference = pSpatialRef

        Dim pTopoOperator As ITopologicalOperator
        pTopoOperator = pOUT
        ' ConstructUnion fills pOUT from the whole bag in one call rather than pair by pair.
        pTopoOperator.ConstructUnion(pGeometryCollection)

        pOUT.SnapToSpatialReference()

        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
        m_CLogMessage.LogMessageNew("Leaving")

        Return pOUT

' Any error is logged and pOUT is returned as it stands: Nothing before the output type is chosen,
' the new geometry after that.
ERROR_HANDLER:


        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pOUT

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function ConstructUnionNorbelor2(ByRef pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor, _
                                        Optional ByRef blnUseStatusForm As Boolean = False, _
                                       Optional ByRef strMessage As String = "", _
                                       Optional ByRef intCount As Integer = 0, _
                                       Optional ByRef dblProgressStart As Double = 0, _
                                       Optional ByRef dblProgressEnd As Double = 0) As IGeometry

        ' Unions every shape from pFeatureCursor by folding pairs with UnionNorbelor in tiers.
        ' Features are folded into groups of 100, which are stored in pMainColl. Up to 10 groups
        ' are then folded straight into the total; more than 10 are first folded into groups of 10
        ' that are appended to the same collection. Returns Nothing for an empty cursor, and on an
        ' error returns the total reached so far.
        On Error GoTo ERROR_HANDLER

        Dim pGeomResultTotal As IGeometry = Nothing
        Dim pFeature As IFeature
        Dim pTopoOperator As ITopologicalOperator
        Dim dblProgressIncrement As Double

        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew("Entering")

        If blnUseStatusForm And intCount <> 0 Then
            ' Progress step per feature, computed only when requested and a count is given: start
            ' 0, end 100 and 400 features give 0.25.
            dblProgressIncrement = (dblProgressEnd - dblProgressStart) / intCount
        End If

        pFeature = pFeatureCursor.NextFeature
        If pFeature Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Featurecursor is empty, leaving early")
            Return pGeomResultTotal
        End If

        Dim dblTotalProgress = dblProgressStart
        Dim i As Integer = 0

        ' A Microsoft.VisualBasic Collection, indexed from 1; the group results are read back by
        ' index below.
        Dim pMainColl As Collection = New Collection
        Dim pGeomResultPartial, pGeomNew As IGeometry

        pGeomResultPartial = Nothing

        Do While Not pFeature Is Nothing

            i = i + 1

            pGeomNew = pFeature.ShapeCopy

            ' UnionNorbelor given Nothing returns a clone of the other geometry, so the first
            ' feature of each run starts that run's result.
            pGeomResultPartial = Me.UnionNorbelor(pGeomResultPartial, pGeomNew)

            If blnUseStatusForm Then
                dblTotalProgress = dblTotalProgress + dblProgressIncrement
            End If

            ' Every 100th feature closes a group. At i = 200, 200/100 = 2 = Int(2), so the partial
            ' result is stored and reset to Nothing, and the next feature starts a new group.
            If i / 100 = Int(i / 100) Then
                pMainColl.Add(pGeomResultPartial)
                pGeomResultPartial = Nothing
            End If

            pFeature = pFeatureCursor.NextFeature

        Loop

        ' A leftover group is stored only when the count is not a multiple of 100: 250 features
        ' give groups of 100, 100 and 50, while 200 give exactly two.
        If i / 100 <> Int(i / 100) Then
            pMainColl.Add(pGeomResultPartial)
            pGeomResultPartial = Nothing
        End If

        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew(i & " of " & i & " added to collection")

        Dim j As Integer
        Dim k As Integer = pMainColl.Count

        Select Case k

            Case 0
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew("Error: No geometry added to collection")
                GoTo ENDIT

            Case 1
                ' A single group is already the whole union and is returned as it is.
                pGeomResultTotal = pMainColl(1)
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew("Group 1 of 1 is DONE")

            ' Two to 10 groups are folded straight into the total. With pGeomResultTotal still
            ' Nothing, UnionNorbelor returns a clone of the first group, which starts the fold.
            Case Is <= 10
                For j = 1 To k
                    pGeomResultPartial = pMainColl(j)
                    pGeomResultTotal = Me.UnionNorbelor(pGeomResultTotal, pGeomResultPartial)
                    m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                    m_CLogMessage.LogMessageNew("Group " & j & " of " & pMainColl.Count & " is DONE")
                Next

            ' With more than 10 groups, the first loop runs j up to k, the count taken before
            ' appending, and adds each folded ten-group after position k. Example with 25 groups:
            ' entries 26, 27 and 28 hold groups of 10, 10 and 5, and only those three are folded
            ' into the total by the last loop.
            Case Is > 10
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew("Further grouping needed for optimization")
                For j = 1 To k
                    pGeomNew = pMainColl(j)
                    pGeomResultPartial = Me.UnionNorbelor(pGeomResultPartial, pGeomNew)
                    If j / 10 = Int(j / 10) Then
                        pMainColl.Add(pGeomResultPartial)
                        pGeomResultPartial = Nothing
                    End If
                Next
                ' Groups left after the last full ten are appended the same way; 20 groups leave
                ' none.
                If k / 10 <> Int(k / 10) Then
                    pMainColl.Add(pGeomResultPartial)
                    pGeomResultPartial = Nothing
                End If
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew(k & " of " & k & " added to collection")

                For j = k + 1 To pMainColl.Count
                    pGeomResultPartial = pMainColl(j)
                    pGeomResultTotal = Me.UnionNorbelor(pGeomResultTotal, pGeomResultPartial)
                    m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                    m_CLogMessage.LogMessageNew("Group " & Str(j - k) & " of " & Str(pMainColl.Count - k) & " is DONE")
                Next

        End Select

        ' A Nothing or empty result after the fold is logged, and the value is still returned as
        ' it is.
        If pGeomResultTotal Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Error: Result is Nothing")
            GoTo ENDIT
        ElseIf pGeomResultTotal.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Error: Result is Empty")
            GoTo ENDIT
        End If

        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew("Successful! Leaving")

        GoTo ENDIT

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)

' The normal path and the handler both end here. Only local references are dropped;
' pGeomResultTotal keeps whatever the fold had reached when an error occurred.
ENDIT:

        pGeomNew = Nothing
        pFeature = Nothing
        pTopoOperator = Nothing
        pGeomResultPartial = Nothing
        pMainColl = New Collection

        ' Processes pending Windows Forms messages before returning.
        System.Windows.Forms.Application.DoEvents()

        Return pGeomResultTotal

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function ConvexHullNorbelor(ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geometry.IGeometry
        ' Returns the convex hull of a clone of pGeometry. A polyline is weeded and simplified
        ' first. If its hull comes back empty, as for a straight line, the line is buffered by a
        ' thousandth of its length and the buffer is generalized by a ten-thousandth. Nothing,
        ' empty or reference-less input returns Nothing.
        On Error GoTo ERROR_HANDLER

        Dim pOUT As ESRI.ArcGIS.Geometry.IGeometry = Nothing

        If pGeometry Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Return pOUT
        End If

        If pGeometry.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early")
            Return pOUT
        End If

        If pGeometry.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry has no spatial reference, leaving early")
            Return pOUT
        End If

        ' Missing precision is only logged; the method goes on to take the hull.
        If Not pGeometry.SpatialReference.HasXYPrecision Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, leaving early")
        End If

        'this is done since convex hull of a straight line will return an empty polygon
        Dim pTempGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline

        ' The hull and polyline steps work on this clone, so the caller's geometry is not weeded
        ' or simplified.
        pTempGeometry = CloneGeometry(pGeometry)

        ' Weed with factor 1 thins the polyline's vertices using a small tolerance based on the
        ' spatial reference resolution, before the hull is taken.
        If pTempGeometry.GeometryType = esriGeometryType.esriGeometryPolyline Then
            pPolyline = pTempGeometry
            pPolyline.Weed(1)
            SimplifyNorbelor(pTempGeometry)
        End If

        Dim pTopoOperator As ITopologicalOperator
        pTopoOperator = pTempGeometry

        Dim strProblemCallingFunctions As String = "ConvexHull"

        pOUT = pTopoOperator.ConvexHull

        ' Resume Next from the handler returns here; a "failed" marker leads to one retry on a
        ' freshly simplified clone.
        If strProblemCallingFunctions = "failed" Then

            SimplifyNorbelor(pTempGeometry)
            pTopoOperator = pTempGeometry

            strProblemCallingFunctions = "ConvexHull"

            pOUT = pTopoOperator.ConvexHull

        End If

        strProblemCallingFunctions = ""

        ' A straight polyline's hull is empty, so the hull is replaced by a thin buffer. Example:
        ' a 2000-unit line is buffered by 2, and the buffer is generalized with tolerance 0.2.
        If pTempGeometry.GeometryType = esriGeometryType.esriGeometryPolyline And pOUT.IsEmpty Then
            pPolyline = pTempGeometry
            ' The distance is passed as an expression, so BufferNorbelor's growth of it does not
            ' reach any variable here.
            pOUT = BufferNorbelor(pPolyline, pPolyline.Length / 1000)
            If pOUT Is Nothing Then
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Straight line case and it can't be buffered!A")
                Return pOUT
            ElseIf Not pOUT.GeometryType = esriGeometryType.esriGeometryPolygon Or pOUT.IsEmpty Then
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Straight line case and it can't be buffered!B")
                Return pOUT
            Else
                pPolygon = pOUT
                pPolygon.Generalize(pPolyline.Length / 10000)
                SimplifyNorbelor(pOUT)
            End If
        End If

        Return pOUT

ERROR_HANDLER:

        ' Geometry-system errors from ConvexHull pass the caller's pGeometry, not the clone, to
        ' AlterPrecision, then resume after the failing call. Any other error, or one raised after
        ' the marker is cleared, returns Nothing.
        Select Case UCase(strProblemCallingFunctions)

            Case "CONVEXHULL"

                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred."
                        AlterPrecision(strProblemCallingFunctions, pGeometry, Nothing, pOUT, 0, esriGeometryDimension.esriGeometryNoDimension, Nothing, Nothing)
                        Resume Next
                End Select
                pOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Case Else
                pOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        End Select

        Return pOUT

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function CrossesNorbelor(ByRef pGeometry1 As IGeometry, ByRef pGeometry2 As IGeometry) As Boolean

        ' Returns whether pGeometry1 crosses pGeometry2. Nothing, empty or reference-less inputs
        ' give False. An error whose message starts with "Automation error" is handed to
        ' AlterPrecisionRel, which retests under scaled units and writes its answer into blnOUT.
        ' When AlterPrecisionRel gives up, it rewrites the marker to "failed"; both inputs are
        ' then simplified in the caller's variables before one more Crosses call.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
        m_CLogMessage.LogMessageNew("Entering")

        Dim blnOUT As Boolean = False
        Dim pRelationalOperator As IRelationalOperator
        Dim strProblemCallingFunctions As String

        If Not pGeometry1 Is Nothing And Not pGeometry2 Is Nothing Then

            If Not pGeometry1.IsEmpty And Not pGeometry2.IsEmpty Then

                If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Return blnOUT
                End If

                ' Missing precision is only logged; the test still runs.
                If Not pGeometry1.SpatialReference.HasXYPrecision Or Not pGeometry2.SpatialReference.HasXYPrecision Then
                    m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If

                strProblemCallingFunctions = "Crosses"

                pRelationalOperator = pGeometry1

                blnOUT = pRelationalOperator.Crosses(pGeometry2)

                If strProblemCallingFunctions = "failed" Then
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    pRelationalOperator = pGeometry1
                    strProblemCallingFunctions = "Crosses"
                    blnOUT = pRelationalOperator.Crosses(pGeometry2)
                End If

                strProblemCallingFunctions = ""

            End If

        End If

        m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
        m_CLogMessage.LogMessageNew("Leaving")

        Return blnOUT

ERROR_HANDLER:

        Select Case UCase(strProblemCallingFunctions)

            Case "CROSSES"

                ' Only the first 16 characters are compared, the length of "Automation error", so
                ' longer messages that begin with it also match.
                Select Case Left(Err.Description, 16)
                    Case "Automation error"
                        ' The marker is passed ByRef. "Crosses" survives a successful retest,
                        ' while "failed" after a give-up sends Resume Next into the simplified
                        ' retry.
                        AlterPrecisionRel(strProblemCallingFunctions, pGeometry1, pGeometry2, blnOUT)
                        Resume Next
                End Select
                blnOUT = False
                m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

            Case Else
                blnOUT = False
                m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

        End Select

        Return blnOUT

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Sub CutNorbelor(ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                      ByRef pCutterPolyline As ESRI.ArcGIS.Geometry.IPolyline, _
                      ByRef pLeftGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                      ByRef pRightGeometry As ESRI.ArcGIS.Geometry.IGeometry)

        ' pLeftGeometry and pRightGeometry receive the two sides of the cut. Nothing or empty
        ' inputs skip the cut, but both outputs still pass through SimplifyNorbelor at the end. An
        ' unrecovered Cut error sets both outputs to Nothing.
        On Error GoTo ERROR_HANDLER

        Dim strProblemCallingFunctions As String

        If Not pGeometry Is Nothing And Not pCutterPolyline Is Nothing Then

            If Not pGeometry.IsEmpty And Not pCutterPolyline.IsEmpty Then

                If pGeometry.SpatialReference Is Nothing Or pCutterPolyline.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Exit Sub
                End If

                If Not pGeometry.SpatialReference.HasXYPrecision Or Not pCutterPolyline.SpatialReference.HasXYPrecision Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If

                ' Marks Cut as the operation so the handler can recover. Any error after the
                ' marker is cleared is logged and ends the Sub without the final simplify of the
                ' outputs.
                strProblemCallingFunctions = "Cut"

                Dim pTopoOperator As ITopologicalOperator
                pTopoOperator = pGeometry

                ' Cut writes the two sides straight into the caller's output variables.
                pTopoOperator.Cut(pCutterPolyline, pLeftGeometry, pRightGeometry)

                ' Reached through Resume Next from the handler; a "failed" marker leads to one Cut
                ' on simplified inputs.
                If strProblemCallingFunctions = "failed" Then

                    ' pGeometry and pCutterPolyline are ByRef, so the caller's variables are
                    ' replaced by their simplified copies.
                    SimplifyNorbelor(pGeometry)
                    SimplifyNorbelor(pCutterPolyline)
                    pTopoOperator = pGeometry

                    strProblemCallingFunctions = "Cut"

                    pTopoOperator.Cut(pCutterPolyline, pLeftGeometry, pRightGeometry)

                End If

                strProblemCallingFunctions = ""

                ' The simple flags are read only to log the state of the inputs and outputs.
                Dim pTopoOperatorA, pTopoOperatorB As ITopologicalOperator

                pTopoOperatorA = pGeometry
                pTopoOperatorB = pCutterPolyline
                If Not pTopoOperatorA.IsKnownSimple Or Not pTopoOperatorB.IsKnownSimple Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the INPUTS is flagged NON-SIMPLE")
                End If

                Dim pTopoOperatorC, pTopoOperatorD As ITopologicalOperator

                pTopoOperatorC = pLeftGeometry
                pTopoOperatorD = pRightGeometry
                ' ITopologicalOperator2 views on the outputs allow their IsKnownSimple flags to be
                ' written.
                Dim pTopoOperator2A, pTopoOperator2B As ITopologicalOperator2
                pTopoOperator2A = pLeftGeometry
                pTopoOperator2B = pRightGeometry
                If Not pTopoOperatorC.IsKnownSimple Or Not pTopoOperatorD.IsKnownSimple Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the results is flagged NON-SIMPLE")
                Else
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("Both results are flagged SIMPLE")
                End If

                ' SimplifyNorbelor below clears this flag on its own copy. The flag therefore
                ' stays True only on an output that SimplifyNorbelor leaves unchanged: an empty
                ' one, one without a spatial reference, or one whose simplify failed.
                If Not pTopoOperatorC.IsKnownSimple Then
                    pTopoOperator2A.IsKnownSimple = True
                End If

                If Not pTopoOperatorD.IsKnownSimple Then
                    pTopoOperator2B.IsKnownSimple = True
                End If

            End If

        End If

        ' Both outputs pass through SimplifyNorbelor, which swaps each for a simplified copy; a
        ' Nothing output only adds a log line.
        SimplifyNorbelor(pLeftGeometry)
        SimplifyNorbelor(pRightGeometry)

        Exit Sub

ERROR_HANDLER:

        ' Geometry-system errors from Cut pass both inputs and both output variables to
        ' AlterPrecision, then resume after the failing Cut. Other Cut errors set both outputs to
        ' Nothing.
        Select Case UCase(strProblemCallingFunctions)

            Case "CUT"

                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred."
                        AlterPrecision(strProblemCallingFunctions, pGeometry, CType(pCutterPolyline, ESRI.ArcGIS.Geometry.IGeometry), Nothing, 0, esriGeometryDimension.esriGeometryNoDimension, pLeftGeometry, pRightGeometry)
                        Resume Next
                End Select

                pLeftGeometry = Nothing
                pRightGeometry = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

            Case Else

                m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

        End Select

    End Sub

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function DifferenceNorbelor(ByRef pGeometry1 As ESRI.ArcGIS.Geometry.IGeometry, ByRef pGeometry2 As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geometry.IGeometry

        ' Returns pGeometry1 minus pGeometry2, simplified. Either side being Nothing or empty
        ' returns Nothing, so an empty pGeometry2 does not give back pGeometry1. Reference-less
        ' inputs also return Nothing, while missing precision is only logged. An unrecovered error
        ' returns Nothing.
        On Error GoTo ERROR_HANDLER

        Dim pGeometryOUT As ESRI.ArcGIS.Geometry.IGeometry = Nothing
        Dim strProblemCallingFunctions As String

        If Not pGeometry1 Is Nothing And Not pGeometry2 Is Nothing Then

            If Not pGeometry1.IsEmpty And Not pGeometry2.IsEmpty Then

                If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Return pGeometryOUT
                End If

                If Not pGeometry1.SpatialReference.HasXYPrecision Or Not pGeometry2.SpatialReference.HasXYPrecision Then
                    m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If

                strProblemCallingFunctions = "Difference"

                Dim pTopoOperator As ITopologicalOperator
                pTopoOperator = pGeometry1

                pGeometryOUT = pTopoOperator.Difference(pGeometry2)

                ' Resume Next from the handler lands here. With a "failed" marker, both caller
                ' variables are swapped for simplified copies through ByRef, and the difference is
                ' taken once more.
                If strProblemCallingFunctions = "failed" Then
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    pTopoOperator = pGeometry1
                    strProblemCallingFunctions = "Difference"
                    pGeometryOUT = pTopoOperator.Difference(pGeometry2)

                End If
                strProblemCallingFunctions = ""

            End If

        End If

        ' This line is reached with Nothing when either input was Nothing or empty;
        ' SimplifyNorbelor then only logs.
        SimplifyNorbelor(pGeometryOUT)

        Return pGeometryOUT

ERROR_HANDLER:


        ' This handler has no automation-error case, so only geometry-system messages reach
        ' AlterPrecision; every other error returns Nothing.
        Select Case UCase(strProblemCallingFunctions)

            Case "DIFFERENCE"

                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred."
                        AlterPrecision(strProblemCallingFunctions, pGeometry1, pGeometry2, pGeometryOUT, 0, esriGeometryDimension.esriGeometryNoDimension, Nothing, Nothing)
                        Resume Next
                End Select
                pGeometryOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

            Case Else

                pGeometryOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

        End Select

        Return pGeometryOUT

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function DistBtwn2Shapes(ByRef pGeometry1 As IGeometry, _
                                    ByRef pGeometry2 As IGeometry, _
                                    Optional ByRef pMasterSpatialRef As ISpatialReference = Nothing) As Double

        ' Shortest distance between the shapes, from IProximityOperator.ReturnDistance on geometry
        ' 1. There is no handler, so a Nothing or unsupported geometry 1 raises to the caller.
        Dim pProximityOperator As IProximityOperator
        pProximityOperator = pGeometry1
        Return pProximityOperator.ReturnDistance(pGeometry2)

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function DistBtwnPointAndLine(ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef pPolyline As ESRI.ArcGIS.Geometry.IPolyline) As Double

        ' Offset from pPoint to the nearest spot on pPolyline, in map units, since asRatio is
        ' False and no segment extension is used. A logged error returns 0, the default Double,
        ' because the function value is never set on that path.
        On Error GoTo ERROR_HANDLER

        Dim pPointOut As ESRI.ArcGIS.Geometry.IPoint
        Dim Dist As Double
        Dim IsRight As Boolean

        pPointOut = New ESRI.ArcGIS.Geometry.Point
        pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointOut, 0, Dist, IsRight)
        DistBtwnPointAndLine = Dist

        Exit Function

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.DistBtwnPointAndLine"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function


    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function EnvelopeToPolygon(ByRef pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope) _
                                                           As ESRI.ArcGIS.Geometry.IPolygon
        ' Builds a polygon from pEnvelope's four corners in its spatial reference, closes it and
        ' flags it simple without running Simplify. The corner order upper-left, upper-right,
        ' lower-right, lower-left runs clockwise, the orientation ArcObjects uses for an exterior
        ' ring. Example: X 0 to 10 and Y 0 to 5 give (0,5), (10,5), (10,0), (0,0).
        On Error GoTo ERROR_HANDLER

        Dim pOUT As ESRI.ArcGIS.Geometry.IPolygon = Nothing

        ' A zero width or height would give a zero-area polygon, so Nothing is returned. A Nothing
        ' envelope raises here, and the handler returns Nothing.
        If pEnvelope.XMax = pEnvelope.XMin Or pEnvelope.YMax = pEnvelope.YMin Then
            m_CLogMessage.CallingFunction = "solbeZa.EnvelopeToPolygon"
            m_CLogMessage.LogMessageNew("Can not convert the envelope of points, vertical or horizontal lines as the resulting polygon will have ZERO area")
            Return pOUT
        End If

        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pOutCol As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.Polygon

        pGeometry = pOutCol
        pGeometry.SpatialReference = pEnvelope.SpatialReference

        Dim pTopoOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator2

        With pOutCol
            .AddPoint(pEnvelope.UpperLeft)
            .AddPoint(pEnvelope.UpperRight)
            .AddPoint(pEnvelope.LowerRight)
            .AddPoint(pEnvelope.LowerLeft)
        End With


        pOUT = pOutCol
        pOUT.Close()

        pTopoOperator = pOUT
        ' The flag marks the polygon as already simple. SimplifyNorbelor clears it on its copy
        ' before simplifying, so a later simplify still does real work.
        pTopoOperator.IsKnownSimple = True

        Return pOUT

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.EnvelopeToPolygon"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pOUT

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function ExtendedPolyline(ByRef pInPolyline As ESRI.ArcGIS.Geometry.IPolyline) As ESRI.ArcGIS.Geometry.IPolyline
        ' Returns pInPolyline lengthened by a tenth of its length at each end, along the end
        ' tangents. The point at ratio -0.1 goes before the original vertices and the point at
        ' ratio 1.1 after them, and the result is then simplified. Example: (0,0) to (100,0) gives
        ' the points (-10,0), (0,0), (100,0), (110,0) before the simplify.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.ExtendedPolyline"
        m_CLogMessage.LogMessageNew("Entering")

        Dim pOut As ESRI.ArcGIS.Geometry.IPolyline
        Dim pPointOut As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point

        ' esriExtendTangents lets ratios outside 0 to 1 reach beyond the line along its first and
        ' last segments.
        pInPolyline.QueryPoint(esriSegmentExtension.esriExtendTangents, -0.1, True, pPointOut)

        'Add the first node and the verteces
        Dim pPointColl As IPointCollection
        pPointColl = New Polyline
        Dim pToPolyline As IPolyline = pPointColl
        pToPolyline.SpatialReference = pInPolyline.SpatialReference
        Dim pPointCollIn As IPointCollection
        pPointColl.AddPoint(pPointOut)

        pPointCollIn = pInPolyline

        pPointColl.AddPointCollection(pPointCollIn)

        'Add last node
        pInPolyline.QueryPoint(esriSegmentExtension.esriExtendTangents, 1.1, True, pPointOut)
        pPointColl.AddPoint(pPointOut)

        ' SimplifyNorbelor swaps pToPolyline for its simplified copy unless that copy is empty.
        SimplifyNorbelor(pToPolyline)

        pOut = pToPolyline

        m_CLogMessage.CallingFunction = "solbeZa.ExtendedPolyline"
        m_CLogMessage.LogMessageNew("Leaving")

        Return pOut

' pOut is only set after the polyline is built, so an error returns Nothing.
ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.ExtendedPolyline"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pOut

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Sub ForceSimplifyNorbelor(ByRef pGeometry As ESRI.ArcGIS.Geometry.IGeometry)

        ' Same as SimplifyNorbelor with blnForceSimplify True, including the replacement of the
        ' caller's variable.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.ForceSimplifyNorbelor"
        m_CLogMessage.LogMessageNew("Prefer to use SimplifyNorbelor")
        ' blnSucceeded and blnCreatedEmpty are not passed, so callers of this Sub cannot learn
        ' whether the simplify took effect.
        SimplifyNorbelor(pGeometry, True)

        Exit Sub

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.ForceSimplifyNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)

    End Sub

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function IntersectNorbelor(ByRef pGeometry1 As ESRI.ArcGIS.Geometry.IGeometry, _
                          ByRef pGeometry2 As ESRI.ArcGIS.Geometry.IGeometry, _
                         ByRef ResultDimension As ESRI.ArcGIS.Geometry.esriGeometryDimension, _
                         Optional ByRef blnSucceeded As Boolean = False _
                         ) As ESRI.ArcGIS.Geometry.IGeometry

        ' Intersects two geometries at ResultDimension, calling Intersect on the geometry with the
        ' larger XY units. The inputs are not cloned: after an automation error, the caller's own
        ' variables are swapped for simplified copies before the retry. blnSucceeded is set False
        ' first and True only at the normal end, so early exits and unrecovered errors leave it
        ' False and return Nothing.
        On Error GoTo ERROR_HANDLER

        Dim intErrorTracker As Integer = 1
        Dim pGeometryOUT As ESRI.ArcGIS.Geometry.IGeometry = Nothing

        ' Stays True only when both references have XY precision; otherwise the units are never
        ' read and both stay 0.
        Dim blnAreBothMasterSpatialRef As Boolean = True

        blnSucceeded = False

        If pGeometry1 Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #1 is nothing. No intersection.")
            Return pGeometryOUT
        End If

        If pGeometry2 Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #2 is nothing. No intersection.")
            Return pGeometryOUT
        End If

        intErrorTracker = 2
        If pGeometry1.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #1 is empty. No intersection.")
            Return pGeometryOUT
        End If

        If pGeometry2.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #2 is empty. No intersection.")
            Return pGeometryOUT
        End If


        intErrorTracker = 3
        If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
            Return pGeometryOUT
        End If

        intErrorTracker = 4
        If Not pGeometry1.SpatialReference.HasXYPrecision Or Not pGeometry2.SpatialReference.HasXYPrecision Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("At least one of the input spatial references has no precision, will try to continue")
            blnAreBothMasterSpatialRef = False
        End If

        intErrorTracker = 5
        Dim dblMinXOUT, dblMinYOUT, dblPrecisionA, dblPrecisionB As Double

        ' Both calls write the same origin variables; only the units are kept. Example: units 1000
        ' on geometry 1 and 10000 on geometry 2 make geometry 2 the operator and geometry 1 the
        ' argument.
        If blnAreBothMasterSpatialRef Then
            pGeometry1.SpatialReference.GetFalseOriginAndUnits(dblMinXOUT, dblMinYOUT, dblPrecisionA)
            pGeometry2.SpatialReference.GetFalseOriginAndUnits(dblMinXOUT, dblMinYOUT, dblPrecisionB)
        End If

        intErrorTracker = 6

        Dim pTopoOperator As ITopologicalOperator
        Dim strProblemCallingFunctions As String
        strProblemCallingFunctions = "Intersection"

        ' The operator is chosen as in UnionNorbelor, by the larger XY units. With no precision on
        ' either input, both values stay 0 and geometry 1 is used.
        If dblPrecisionA >= dblPrecisionB Then

            pTopoOperator = pGeometry1
            intErrorTracker = 7
            pGeometryOUT = pTopoOperator.Intersect(pGeometry2, ResultDimension)
            intErrorTracker = 8

            ' Resume Next from the handler lands here; a "failed" marker from the automation-error
            ' case leads to one retry on simplified inputs.
            If strProblemCallingFunctions = "failed" Then

                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("Alter precision was unsuccessful OR Intersect failed w/ an automation error.")
                m_CLogMessage.LogMessageNew("Attempt simplifying input geometries (if).")

                SimplifyNorbelor(pGeometry1)
                SimplifyNorbelor(pGeometry2)
                pTopoOperator = pGeometry1

                strProblemCallingFunctions = "Intersection"
                pGeometryOUT = pTopoOperator.Intersect(pGeometry2, ResultDimension)

            End If

        Else

            pTopoOperator = pGeometry2
            intErrorTracker = 9
            pGeometryOUT = pTopoOperator.Intersect(pGeometry1, ResultDimension)
            intErrorTracker = 10

            If strProblemCallingFunctions = "failed" Then

                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("Alter precision was unsuccessful OR Intersect failed w/ an automation error.")
                m_CLogMessage.LogMessageNew("Attempt simplifying input geometries (else).")

                SimplifyNorbelor(pGeometry1)
                SimplifyNorbelor(pGeometry2)
                pTopoOperator = pGeometry2

                strProblemCallingFunctions = "Intersection"
                pGeometryOUT = pTopoOperator.Intersect(pGeometry1, ResultDimension)

            End If

        End If

        intErrorTracker = 11
        strProblemCallingFunctions = ""

        ' Point results (dimension 0) are returned unsimplified; VertexIntersectNorbelor reads
        ' such a result as a point collection.
        If ResultDimension > esriGeometryDimension.esriGeometry0Dimension Then
            SimplifyNorbelor(pGeometryOUT)
        End If

        blnSucceeded = True

        Return pGeometryOUT


ERROR_HANDLER:


        ' Geometry-system errors go to AlterPrecision, the only handler call in this class that
        ' passes ResultDimension instead of no dimension. Automation errors mark "failed" for the
        ' simplified retry. Other errors return Nothing, with blnSucceeded still False.
        Select Case UCase(strProblemCallingFunctions)

            Case "INTERSECTION"

                Select Case Err.Description

                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred."

                        AlterPrecision(strProblemCallingFunctions, pGeometry1, pGeometry2, pGeometryOUT, 0, ResultDimension, Nothing, Nothing)
                        Resume Next

                    Case "Automation error"

                        strProblemCallingFunctions = "failed"
                        Resume Next

                End Select

                pGeometryOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrorTracker = " & intErrorTracker)

            Case Else

                pGeometryOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrorTracker = " & intErrorTracker)

        End Select

        Return pGeometryOUT

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************

    Public Function PathToPolygon(ByRef pPath As ESRI.ArcGIS.Geometry.IPath) As ESRI.ArcGIS.Geometry.IPolygon

        ' Turns a closed path into a simplified polygon in the path's spatial reference, by
        ' copying its vertices into a new polygon and closing it. A Nothing or open path returns
        ' Nothing.
        On Error GoTo ERROR_HANDLER

        Dim pPolygonOut As ESRI.ArcGIS.Geometry.IPolygon = Nothing

        If pPath Is Nothing Then Return pPolygonOut
        If Not pPath.IsClosed Then Return pPolygonOut

        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPointCollection As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.Polygon

        pGeometry = pPointCollection
        ' The reference is set before the vertices are added, so SimplifyNorbelor below does not
        ' stop for lack of one.
        pGeometry.SpatialReference = pPath.SpatialReference

        pPointCollection.AddPointCollection(CType(pPath, ESRI.ArcGIS.Geometry.IPointCollection))
        pPolygonOut = pPointCollection
        pPolygonOut.Close()

        SimplifyNorbelor(pPolygonOut)

        Return pPolygonOut

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.PathToPolygon"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pPolygonOut

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function PathToPolyline(ByRef pPath As ESRI.ArcGIS.Geometry.IPath) As ESRI.ArcGIS.Geometry.IPolyline

        ' Makes pPath the single part of a new polyline in its spatial reference and simplifies
        ' it. A Nothing path raises at the reference read, and the handler returns Nothing because
        ' pPolylineOUT is not yet set.
        On Error GoTo ERROR_HANDLER

        Dim pPolylineOUT As ESRI.ArcGIS.Geometry.IPolyline
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pGeometryCollectionOut As ESRI.ArcGIS.Geometry.IGeometryCollection = New ESRI.ArcGIS.Geometry.Polyline
        pGeometry = pGeometryCollectionOut
        pGeometry.SpatialReference = pPath.SpatialReference
        pGeometryCollectionOut.AddGeometry(pPath)
        pPolylineOUT = pGeometryCollectionOut

        SimplifyNorbelor(pPolylineOUT)

        Return pPolylineOUT

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.PathToPolyline"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pPolylineOUT

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function PointPosition(ByRef pPolyline As ESRI.ArcGIS.Geometry.IPolyline, ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint) As Double
        ' Gives pPoint's position along pPolyline as a fraction of its length, measured to the
        ' vertex nearest the point after a split. Example: line (0,0)-(10,0)-(20,0) and point
        ' (5,0). The split adds vertex (5,0), segment 0 ends there at distance 0, and the result
        ' is 5 / 20 = 0.25.
        On Error GoTo ERROR_HANDLER

        Dim SplitHappened As Boolean 'not used
        Dim IntNewPartIndex As Integer 'not used
        Dim pPolylineSplitted As ESRI.ArcGIS.Geometry.IPolyline
        Dim pSegmentColl As ESRI.ArcGIS.Geometry.ISegmentCollection
        Dim pSegment As ESRI.ArcGIS.Geometry.ISegment
        Dim DistTemp As Double
        Dim Dist As Double
        Dim RetVal As Double
        Dim i As Integer
        Dim IntIndexClosePoint As Integer

        'Create a copy of the polyline
        Dim pClone As IClone
        pClone = pPolyline
        ' Splitting a clone keeps the new vertex off the caller's polyline. SplitAtPoint projects
        ' the point onto the line and, with createPart False, at most inserts a vertex there.
        pPolylineSplitted = pClone.Clone
        'Split the polyline in the pick point
        pPolylineSplitted.SplitAtPoint(pPoint, True, False, SplitHappened, IntNewPartIndex, IntIndexClosePoint)
        pSegmentColl = pPolylineSplitted
        'Set the distance (Dist) to use it as comparison
        pSegment = pSegmentColl.Segment(0)
        'Distance between Center and reference point on polyline
        Dist = Math.Sqrt((pPoint.X - pSegment.FromPoint.X) ^ 2 + (pPoint.Y - pSegment.FromPoint.Y) ^ 2)
        ' Reset so that -1 means no segment end was closer than the first vertex; in that case the
        ' position is 0.
        IntIndexClosePoint = -1

        ' Each segment's end vertex is compared with the best so far, starting from the distance
        ' to the first vertex; on ties the earlier vertex is kept.
        For i = 0 To pSegmentColl.SegmentCount - 1
            'Loops through all the segments
            pSegment = pSegmentColl.Segment(i)
            DistTemp = Math.Sqrt((pPoint.X - pSegment.ToPoint.X) ^ 2 + (pPoint.Y - pSegment.ToPoint.Y) ^ 2)
            If DistTemp < Dist Then
                Dist = DistTemp
                IntIndexClosePoint = i
            End If
        Next i
        RetVal = 0
        If Not IntIndexClosePoint = -1 Then
            'Calculate the retVal if a new closest point was found
            'summarize the length of all segments until the closest point (at IntIndexClosePoint index)
            For i = 0 To IntIndexClosePoint
                RetVal = RetVal + pSegmentColl.Segment(i).Length
            Next i
        End If
        ' Dividing by the clone's length turns the summed distance into a 0 to 1 fraction. An
        ' error instead returns 0, the default Double.
        Return RetVal / pPolylineSplitted.Length

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.PointPosition"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function


    End Function

    ' '******************************************************************************************************

    '******************************************************************************************************
    Public Function PointPositionQPD(ByRef pPolyline As ESRI.ArcGIS.Geometry.IPolyline, ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint) As Double

        On Error GoTo ERROR_HANDLER

        Dim dblDistFromLine As Double
        Dim dblAlong As Double
        Dim pPointHere As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim blnIsRightSide As Boolean

        ' With asRatio True, the fifth argument receives the distance along the curve as a
        ' fraction of its length, and the sixth receives the offset from the curve, so the
        ' value returned is a 0 to 1 position.
        pPolyline.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                                 pPoint, _
                                                 True, _
                                                 pPointHere, _
                                                 dblAlong, _
                                                 dblDistFromLine, _
                                                 blnIsRightSide)

        PointPositionQPD = dblAlong

        Exit Function

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.PointPositionQPD"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        ' dblAlong is written only by the query, so an error before it returns 0.
        Return dblAlong


    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Function RemoveBayAreas(ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon) As ESRI.ArcGIS.Geometry.IPolygon

        ' Rebuilds pPolygon ring by ring. Each ring becomes its own polygon, and its boundary is
        ' taken. When simplifying that boundary changes its path count, each closed path is made
        ' into a polygon and unioned into the ring's polygon until one path is left; the union's
        ' vertices then form the new ring. Rings whose boundary count is unchanged are copied as
        ' they are. The final polygon keeps the input's spatial reference and is simplified.
        ' Nothing or empty input returns Nothing.
        Dim pPolygonOut As IPolygon = Nothing
        Dim pGeometryCollectionIn As IGeometryCollection
        Dim pGeometryCollectionOut As IGeometryCollection
        Dim pGeometry As IGeometry
        Dim pPolyline As IPolyline
        Dim jj As Integer
        Dim j, intNumPath2 As Integer
        Dim pClone As IClone
        Dim pPolygonIn As IPolygon
        Dim pPath As IPath
        Dim pPolygonHere As IPolygon
        Dim pOutSpatialRef As ISpatialReference
        Dim pOutCol As IPointCollection
        Dim pUnionFeature As IPolygon = Nothing
        Dim pTopoOp As ITopologicalOperator

        On Error GoTo ErrorRemoveBayAreas

        If pPolygon Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.RemoveBayAreas"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Return pPolygonOut
        End If

        If pPolygon.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.RemoveBayAreas"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early.")
            Return pPolygonOut
        End If


        'clone and get the spatial ref
        pClone = pPolygon
        ' Working on a clone keeps the caller's polygon unchanged.
        pPolygonIn = pClone.Clone
        pOutSpatialRef = pPolygonIn.SpatialReference

        pGeometryCollectionIn = pPolygonIn


        pGeometryCollectionOut = New Polygon

        pGeometry = pGeometryCollectionOut
        pGeometry.SpatialReference = pOutSpatialRef


        Dim lg As Integer

        For lg = 0 To pGeometryCollectionIn.GeometryCount - 1

            pOutCol = New Polygon
            pGeometry = pOutCol
            pGeometry.SpatialReference = pOutSpatialRef
            ' Each part becomes a one-ring polygon so its boundary can be examined on its own.
            pOutCol.AddPointCollection(pGeometryCollectionIn.Geometry(lg))

            SimplifyNorbelor(pOutCol)

            pTopoOp = pOutCol

            'convert to linear feature
            pPolyline = pTopoOp.Boundary
            ' jj is the boundary's path count before simplifying; a different count afterwards
            ' shows that the simplify split the boundary.
            jj = CType(pPolyline, IGeometryCollection).GeometryCount

            SimplifyNorbelor(pPolyline)

            pPolyline = CType(CloneGeometry(pPolyline), IPolyline)

            intNumPath2 = CType(pPolyline, IGeometryCollection).GeometryCount

            If jj <> intNumPath2 Then
                Dim pGeometryCollectionT As IGeometryCollection = pPolyline
                Dim pPolygonT As IPolygon = CType(CloneGeometry(CType(pOutCol, ESRI.ArcGIS.Geometry.IGeometry)), IPolygon)
                pUnionFeature = pPolygonT

                j = 0
                ' After each closed path is merged, the scan restarts at index 0, since j is set
                ' to -1 before the increment; removing a path and simplifying can reorder the
                ' rest.
                Do While pGeometryCollectionT.GeometryCount > 1
                    pPath = pGeometryCollectionT.Geometry(j)
                    If pPath.IsClosed Then
                        pPolygonHere = PathToPolygon(pPath)
                        pGeometryCollectionT.RemoveGeometries(j, 1)
                        ' UnionNorbelor works on clones, so neither operand changes. pPolygonT is
                        ' then replaced by a clone of the union, which carries the merge forward.
                        pUnionFeature = UnionNorbelor(pPolygonT, pPolygonHere)
                        j = j - 1
                        pPolygonT = CloneGeometry(pUnionFeature)
                        SimplifyNorbelor(pGeometryCollectionT)
                        j = -1

                    End If
                    j = j + 1
                Loop

                Dim pOutColT As IPointCollection
                pOutColT = New Ring
                pGeometry = pOutColT
                pGeometry.SpatialReference = pOutSpatialRef
                ' pUnionFeature starts as a clone of the ring's polygon. This ring therefore holds
                ' either the merged result or, if no closed path was merged, the ring's own
                ' vertices.
                pOutColT.AddPointCollection(pUnionFeature)

                pGeometryCollectionOut.AddGeometry(pOutColT)

            Else
                Dim pOutColT As IPointCollection
                pOutColT = New Ring
                pGeometry = pOutColT
                pGeometry.SpatialReference = pOutSpatialRef
                pOutColT.AddPointCollection(pOutCol)

                pGeometryCollectionOut.AddGeometry(pOutColT)

            End If

        Next lg


        ' The output collection becomes the returned polygon. pPolygonIn was a clone, so reusing
        ' the variable does not touch the caller's polygon.
        pPolygonIn = pGeometryCollectionOut
        SimplifyNorbelor(pPolygonIn)

        Return pPolygonIn

ErrorRemoveBayAreas:

        ' Any error returns Nothing, dropping the rings already rebuilt.
        m_CLogMessage.CallingFunction = "solbeZa.RemoveBayAreas"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pPolygonOut

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Function RemoveDangles(ByRef pInputPolyline As ESRI.ArcGIS.Geometry.IPolyline) As ESRI.ArcGIS.Geometry.IPolyline

        ' Edits pInputPolyline through its ByRef variable. First, every path whose start and end
        ' points are identical is removed. Then, after each simplify, the first pair of paths
        ' sharing a start point loses one path and the scan starts over, until no two paths share
        ' a start point. Returns the final polyline, which the caller's variable also holds. One
        ' path or fewer skips the work, and an error returns Nothing.
        On Error GoTo ErrorRemovedangles
        m_CLogMessage.CallingFunction = "solbeZa.RemoveDangles"
        m_CLogMessage.LogMessageNew("Entering")

        Dim pGeometryCollectionIn As IGeometryCollection
        Dim i, j As Integer
        Dim pPath1, pPath2 As IPath
        Dim pPoint1, pPoint2 As IPoint
        Dim blnRepeat As Boolean

        pGeometryCollectionIn = pInputPolyline

        'First remove coincident endpoints
        If pGeometryCollectionIn.GeometryCount <= 1 Then
            GoTo FINISH
        End If

        ' The same index is checked again after a removal, because the later paths shift down by
        ' one.
        i = 0
        Do While i < pGeometryCollectionIn.GeometryCount
            pPath1 = pGeometryCollectionIn.Geometry(i)
            pPoint1 = pPath1.FromPoint
            pPoint2 = pPath1.ToPoint
            ' Coordinates are compared exactly, with no tolerance.
            If pPoint1.X = pPoint2.X And pPoint1.Y = pPoint2.Y Then
                pGeometryCollectionIn.RemoveGeometries(i, 1)
                i = i - 1
            End If
            i = i + 1
        Loop

' SimplifyNorbelor may swap pInputPolyline for a new object, so the collection view is taken again
' after it.
CHECKCOIN:
        blnRepeat = False

        SimplifyNorbelor(pInputPolyline)
        pGeometryCollectionIn = pInputPolyline

        i = 0
        If pGeometryCollectionIn.GeometryCount <= 1 Then
            GoTo FINISH
        End If

        ' Only start points are compared; paths that meet only at their end points are all kept.
        Do While i < pGeometryCollectionIn.GeometryCount
            pPath1 = pGeometryCollectionIn.Geometry(i)
            pPoint1 = pPath1.FromPoint
            j = i + 1
            Do While j < pGeometryCollectionIn.GeometryCount
                pPath2 = pGeometryCollectionIn.Geometry(j)
                pPoint2 = pPath2.FromPoint
                If pPoint1.X = pPoint2.X And pPoint1.Y = pPoint2.Y Then
                    Debug.WriteLine("found one")
                    ' The shorter path is removed, or path j when the lengths are equal. Example:
                    ' paths of length 5 and 12 sharing a start point leave only the 12-unit path.
                    If pPath1.Length < pPath2.Length Then
                        Debug.WriteLine("remove 1")
                        pGeometryCollectionIn.RemoveGeometries(i, 1)
                        blnRepeat = True
                        Exit Do
                    Else
                        Debug.WriteLine("remove 2")
                        pGeometryCollectionIn.RemoveGeometries(j, 1)
                        blnRepeat = True
                        Exit Do
                    End If
                End If
                j = j + 1
            Loop
            If blnRepeat Then
                Exit Do
            End If
            i = i + 1
        Loop

        ' After one removal, the whole check starts again with a fresh simplify.
        If blnRepeat Then
            GoTo CHECKCOIN
        End If

FINISH:

        RemoveDangles = pInputPolyline

        m_CLogMessage.CallingFunction = "solbeZa.RemoveDangles"
        m_CLogMessage.LogMessageNew("Leaving")

        Exit Function

ErrorRemovedangles:
        m_CLogMessage.CallingFunction = "solbeZa.RemoveDangles"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function RightSideTest(ByRef pQueryPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef pPolyline As ESRI.ArcGIS.Geometry.IPolyline) As Boolean
        ' Returns whether pQueryPoint is on the right of pPolyline, read from IHitTest's
        ' right-side output for the boundary hit. An error leaves the result False.
        On Error GoTo ERROR_HANDLER

        Dim pPointOut As ESRI.ArcGIS.Geometry.IPoint
        Dim Dist As Double
        Dim IntHitPartIndex As Integer
        Dim IntHitSegmentIndex As Integer
        Dim RightSide As Boolean

        pPointOut = New ESRI.ArcGIS.Geometry.Point

        Dim pHitTest As ESRI.ArcGIS.Geometry.IHitTest
        pHitTest = pPolyline
        pHitTest.HitTest(pQueryPoint, -1, esriGeometryHitPartType.esriGeometryPartBoundary, pPointOut, Dist, IntHitPartIndex, IntHitSegmentIndex, RightSide)

        Return RightSide

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.RightSideTest"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function RingToPolygon(ByRef pRing As ESRI.ArcGIS.Geometry.IRing) As ESRI.ArcGIS.Geometry.IPolygon

        ' Makes pRing the single ring of a new polygon in the ring's spatial reference and
        ' simplifies it. There is no handler, so a Nothing ring raises to the caller.
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pGeometryCollection As ESRI.ArcGIS.Geometry.IGeometryCollection = New ESRI.ArcGIS.Geometry.Polygon
        pGeometry = pGeometryCollection
        pGeometry.SpatialReference = pRing.SpatialReference
        pGeometryCollection.AddGeometry(pRing)
        SimplifyNorbelor(pGeometry)
        Return pGeometry

    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    Public Sub SimplifyNorbelor(ByRef pInputGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                            Optional ByRef blnForceSimplify As Boolean = False, _
                            Optional ByRef blnSucceeded As Boolean = False, _
                            Optional ByRef blnCreatedEmpty As Boolean = False)

        'This function simplifies the input geometry) by checking for errors, if there is an error
        'it fixes the problem by re-setting the precision

        On Error GoTo ERROR_HANDLER

        ' Both out flags are reset first, so every early exit reports no success. blnSucceeded
        ' turns True only when a non-empty simplified copy replaces the caller's variable.
        ' blnCreatedEmpty turns True only when simplifying produced an empty result; in that case
        ' the caller keeps its own geometry.
        blnSucceeded = False
        blnCreatedEmpty = False

        If pInputGeometry Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Exit Sub
        End If

        ' Only multipoints, polylines and polygons are simplified. A point returns without a log
        ' line; any other type is logged and left as it is.
        Select Case pInputGeometry.GeometryType
            Case esriGeometryType.esriGeometryMultipoint, esriGeometryType.esriGeometryPolyline, _
                 esriGeometryType.esriGeometryPolygon
            Case esriGeometryType.esriGeometryPoint
                'a single point has nothing to simplify
                Exit Sub
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: Called w/ GeometryType: " & pInputGeometry.GeometryType & " can not perform Topological Operations")
                Exit Sub
        End Select


        If pInputGeometry.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early.")
            Exit Sub
        End If

        'check for invalid geometries
        If pInputGeometry.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry has no spatial reference, leaving early")
            Exit Sub
        End If

        If Not pInputGeometry.SpatialReference.HasXYPrecision Then
        End If


        'copy the input geometry
        Dim pGeometryCopy As ESRI.ArcGIS.Geometry.IGeometry = CloneGeometry(pInputGeometry)
        ' All the work is done on a clone, so a failed or empty simplify leaves the caller's
        ' geometry untouched. Snapping first moves the clone's coordinates onto the reference's
        ' grid.
        pGeometryCopy.SnapToSpatialReference()

        Dim pTopoOperator As ITopologicalOperator2
        Dim strReason As String
        Dim strProblemCallingFunctions As String
        strProblemCallingFunctions = "Simplify"

        pTopoOperator = pGeometryCopy

        ' Simplify does nothing to a geometry flagged known-simple, so the flag is cleared first;
        ' EnvelopeToPolygon and CutNorbelor set it on their results.
        pTopoOperator.IsKnownSimple = False
        strProblemCallingFunctions = "Simplify"

        If blnForceSimplify Then
            pTopoOperator.Simplify()
        Else
            pTopoOperator.Simplify()
        End If

        strProblemCallingFunctions = ""

        ' Resume Next from the handler also arrives here, so this check covers the copy that was
        ' handed to AlterPrecision.
        If pGeometryCopy.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            strReason = "Either simplify made the geometry empty OR alterprecision returned an empty geometry. Returning original geometry w/o simplifying."
            m_CLogMessage.LogMessageNew("Error: " & strReason)
            blnCreatedEmpty = True
        Else
            ' The caller's ByRef variable now points at the new object, rather than the caller's
            ' geometry being changed in place.
            pInputGeometry = pGeometryCopy
            blnSucceeded = True
        End If

        Exit Sub

ERROR_HANDLER:

        Select Case UCase(strProblemCallingFunctions)

            Case "SIMPLIFY"

                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred."

                        ' The copy is rebuilt from the caller's input and snapped before
                        ' AlterPrecision, so the copy from the failed Simplify is not reused.
                        ' Resume Next continues with the statement after the failed Simplify,
                        ' which clears the marker.
                        pGeometryCopy = CloneGeometry(pInputGeometry)
                        pGeometryCopy.SnapToSpatialReference()
                        AlterPrecision(strProblemCallingFunctions, pGeometryCopy, Nothing, Nothing, 0, esriGeometryDimension.esriGeometryNoDimension, Nothing, Nothing)

                        Resume Next
                End Select

                ' Other Simplify errors are only logged. The Sub ends with the caller's geometry
                ' unchanged and both flags False.
                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                m_CLogMessage.LogMessageNew("Case 'SIMPLIFY' Error: " & Err.Description)

            Case Else

                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                m_CLogMessage.LogMessageNew("Case 'Else' Error: " & Err.Description)

        End Select

    End Sub

    '******************************************************************************************************
    '******************************************************************************************************
    Public Function SnapPointToPolyline(ByRef pPolyline As ESRI.ArcGIS.Geometry.IPolyline, _
                           ByRef pInPoint As ESRI.ArcGIS.Geometry.IPoint, _
                           Optional ByRef dblDistance As Double = -9999, _
                           Optional ByRef dblAlong As Double = -9999) _
                           As ESRI.ArcGIS.Geometry.IPoint
        ' Finds the point on pPolyline nearest pInPoint and, on request, its offset and its 0 to 1
        ' position along the line. The polyline is cloned, snapped and simplified, and the point
        ' is cloned and snapped, so the caller's objects are unchanged. The candidates are every
        ' vertex plus each segment's perpendicular foot that falls within that segment, and the
        ' nearest candidate wins. dblDistance and dblAlong are filled only when the caller passes
        ' a value other than -9999.
        On Error GoTo ERROR_HANDLER

        Dim pClone As IClone
        Dim blnPointOnLine As Boolean
        pClone = pPolyline
        Dim pPolylineIn As IPolyline
        'simplify the polyline (make a copy first, to avoid already-simplified polyline causing trouble)
        pPolylineIn = pClone.Clone
        pPolylineIn.SnapToSpatialReference()
        SimplifyNorbelor(pPolylineIn)
        pClone = pInPoint
        Dim pPointIn As IPoint = pClone.Clone

        pPointIn.SnapToSpatialReference()

        Dim x0, y0, x1, y1, x2, y2, dtX, dblDistanceSnap, dtXt, dtYt, dtXY, R, dblDistance2Min As Double
        Dim J As Integer
        Dim oDistances, oPoints As Collection

        'Variables used to handle the GeometryCollection
        Dim pSegmentCol As ISegmentCollection
        Dim pSegmentColTmp As ISegmentCollection
        Dim pSegment As ISegment
        Dim pPointCollectionA As IPointCollection
        Dim pNearestPoint, pPoint As IPoint
        Dim pGeometry As IGeometry
        Dim i As Integer
        Dim lngSegments As Integer

        x0 = pPointIn.X
        y0 = pPointIn.Y
        blnPointOnLine = False
        Dim pRelOp As IRelationalOperator = pPolylineIn
        ' A point already touching the line is its own nearest point. blnPointOnLine is set True on
        ' this branch, and that later makes dblDistance 0.
        If Not pRelOp.Disjoint(pPointIn) Then
            pNearestPoint = New Point
            With pNearestPoint
                .SpatialReference = pPolylineIn.SpatialReference
                .X = pPointIn.X
                .Y = pPointIn.Y
            End With
            blnPointOnLine = True
        Else
            pPointCollectionA = pPolylineIn
            R = 0
            ' oDistances holds candidate distances and oPoints the matching points, at the same 1-based
            ' index. Every add to one is paired with an add to the other, which the minimum search
            ' below relies on.
            oDistances = New Collection
            oPoints = New Collection

            ' A two-vertex line is solved directly: R is the scalar projection onto the segment,
            ' and the foot lies R / length along it. Example: segment (0,0)-(10,0) and point (4,3)
            ' give length 10, dtXY 40, R 4, and foot (4,0).
            If pPointCollectionA.PointCount = 2 Then
                'GET COORDINATES OF FIRST VERTEX AND THE NEXT VERTEX
                x1 = pPointCollectionA.Point(0).X
                y1 = pPointCollectionA.Point(0).Y
                x2 = pPointCollectionA.Point(1).X
                y2 = pPointCollectionA.Point(1).Y

                dblDistance2Min = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                dtXY = (x2 - x1) * (x0 - x1) + (y2 - y1) * (y0 - y1)
                R = dtXY / dblDistance2Min
                'GET THE COORDINATES OF THIS NEW VERTEX.
                dtXt = x1 + (x2 - x1) * (R / dblDistance2Min)
                dtYt = y1 + (y2 - y1) * (R / dblDistance2Min)
                pNearestPoint = New Point

                With pNearestPoint
                    .SpatialReference = pPolylineIn.SpatialReference
                    .X = dtXt
                    .Y = dtYt
                    .SnapToSpatialReference()
                End With

                ' A foot that touches the line is the answer at once. A foot beyond an end is
                ' dropped, and the vertices below decide.
                If Not pRelOp.Disjoint(pNearestPoint) Then
                    GoTo FINISH
                End If

            Else
                ' Index of the last segment: five vertices give segments 0 to 3.
                lngSegments = pPointCollectionA.PointCount - 2
                'BEGIN LOOP
                For J = 0 To lngSegments
                    'GET THE COORDINATES OF EACH VERTEX.
                    x1 = pPointCollectionA.Point(J).X
                    y1 = pPointCollectionA.Point(J).Y
                    x2 = pPointCollectionA.Point(J + 1).X
                    y2 = pPointCollectionA.Point(J + 1).Y

                    ' dtXY and dtX are dot products measured from each end; a negative one means
                    ' the foot lies beyond that end. Example: segment (0,0)-(10,0) and point
                    ' (12,1) give dtX = -10 × 2 = -20, so the segment is skipped and vertex (10,0)
                    ' competes instead.
                    dtXY = (x2 - x1) * (x0 - x1) + (y2 - y1) * (y0 - y1)
                    dtX = (x1 - x2) * (x0 - x2) + (y1 - y2) * (y0 - y2)
                    dblDistance2Min = (x2 - x1) ^ 2 + (y2 - y1) ^ 2
                    If dtXY < 0 Or dtX < 0 Then
                        GoTo NEXT_SEGMENT
                    Else
                        ' A zero-length segment is skipped because its squared length is the
                        ' divisor below. With (4,3) on (0,0)-(10,0), dtXY / length² = 40 / 100
                        ' puts the foot at (4,0), at distance 3.
                        If dblDistance2Min = 0 Then GoTo NEXT_SEGMENT

                        'GET THE COORDINATES OF THIS NEW VERTEX.
                        dtXt = x1 + (x2 - x1) * dtXY / dblDistance2Min
                        dtYt = y1 + (y2 - y1) * dtXY / dblDistance2Min

                        'GET THE DISTANCE BETWEEN THAT POINT AND THIS VERTEX.
                        dblDistanceSnap = Math.Sqrt((x0 - dtXt) ^ 2 + (y0 - dtYt) ^ 2)

                        'AUGMENT COLLECTIONS.
                        oDistances.Add(dblDistanceSnap)

                        pNearestPoint = New Point

                        With pNearestPoint
                            .SpatialReference = pPolylineIn.SpatialReference
                            .X = dtXt
                            .Y = dtYt
                            .SnapToSpatialReference()
                        End With

                        oPoints.Add(pNearestPoint)
                    End If
NEXT_SEGMENT:
                Next J
            End If

            'BEGIN LOOP
            For J = 0 To pPointCollectionA.PointCount - 1
                ' Every vertex is a candidate, in both the two-vertex case and the longer case.
                pNearestPoint = New Point
                pNearestPoint = pPointCollectionA.Point(J)
                pNearestPoint.SnapToSpatialReference()
                oPoints.Add(pNearestPoint)
                'DEFINE PSEUDONYMS FOR EACH COORDINATE POINT.
                x1 = pNearestPoint.X
                y1 = pNearestPoint.Y
                'GET THE DISTANCE BETWEEN THE THIS POINT AND EACH VERTEX.
                dblDistanceSnap = Math.Sqrt((x0 - x1) ^ 2 + (y0 - y1) ^ 2)
                'AUGMENT THE COLLECTIONS.
                oDistances.Add(dblDistanceSnap)
            Next J
            'END LOOP

            lngSegments = oPoints.Count
            ' The first candidate starts the minimum, and the strict less-than keeps the earlier
            ' candidate on ties. In the longer case, a foot therefore beats a vertex at the same
            ' distance.
            dblDistanceSnap = oDistances(1)
            pNearestPoint = oPoints(1)

            If lngSegments > 1 Then
                For J = 2 To lngSegments
                    R = oDistances(J)
                    If R < dblDistanceSnap Then
                        dblDistanceSnap = R
                        pNearestPoint = oPoints(J)
                    End If
                Next J
            End If
        End If

' All three paths meet here. The result is a new point in the simplified polyline's reference,
' with pNearestPoint's coordinates, snapped again.
FINISH:
        pPoint = New Point
        With pPoint
            .SpatialReference = pPolylineIn.SpatialReference
            .X = pNearestPoint.X
            .Y = pNearestPoint.Y
            .SnapToSpatialReference()
        End With


        'if the point is on the polyline then the dblDistance is 0
        If Not dblDistance = -9999 Then
            ' blnPointOnLine is True when the point touched the line, so the offset is 0.
            If blnPointOnLine Then
                dblDistance = 0
            Else
                ' Measured from the snapped input coordinates x0 and y0 to the snapped result.
                dblDistance = Math.Sqrt((x0 - pPoint.X) ^ 2 + (y0 - pPoint.Y) ^ 2)
            End If
        End If


        'distance along the polyline
        If Not dblAlong = -9999 Then
            ' Segments are walked in order, adding whole lengths until the first segment that
            ' touches the result; then the distance from that segment's start to the result is
            ' added. The sum is divided by the total length. Example: segments of 10 and 20, with
            ' the result 5 into the second, give (10 + 5) / 30 = 0.5.
            dblAlong = 0

            'clone
            pClone = pPolyline
            pPolylineIn = pClone.Clone
            'simplify the polyline
            pPolylineIn.SnapToSpatialReference()
            SimplifyNorbelor(pPolylineIn)

            pSegmentCol = pPolylineIn

            For i = 0 To pSegmentCol.SegmentCount - 1
                pSegmentColTmp = New Polyline
                pGeometry = pSegmentColTmp
                pGeometry.SpatialReference = pPolylineIn.SpatialReference
                pSegment = pSegmentCol.Segment(i)

                pSegmentColTmp.AddSegment(pSegment)

                'test to see if the segment is disjoint from the point

                pRelOp = pSegmentColTmp

                If pRelOp.Disjoint(pPoint) Then
                    dblAlong = dblAlong + pSegment.Length
                Else
                    dblAlong = dblAlong + Math.Sqrt((pSegment.FromPoint.X - pPoint.X) ^ 2 + (pSegment.FromPoint.Y - pPoint.Y) ^ 2)
                    Exit For
                End If

            Next i
            dblAlong = dblAlong / pPolylineIn.Length
        End If

        'clean up
        pClone = Nothing
        pPolylineIn = Nothing
        pPointIn = Nothing
        oDistances = Nothing
        oPoints = Nothing
        pPointCollectionA = Nothing
        pNearestPoint = Nothing
        pSegmentCol = Nothing
        pSegmentColTmp = Nothing
        pSegment = Nothing
        pGeometry = Nothing

        Return pPoint

' pPoint is only set at FINISH, so an error before that returns Nothing.
ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.SnapPointToPolyline"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pPoint

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function SymmetricDiffNorbelor(ByRef pGeometry1 As ESRI.ArcGIS.Geometry.IGeometry, _
                                     ByRef pGeometry2 As ESRI.ArcGIS.Geometry.IGeometry) _
                                    As ESRI.ArcGIS.Geometry.IGeometry

        ' Same rules as DifferenceNorbelor: Nothing or empty on either side returns Nothing, and a
        ' retry replaces the caller's variables with simplified copies.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
        m_CLogMessage.LogMessageNew("Entering")

        Dim pTopoOperator As ITopologicalOperator
        Dim strProblemCallingFunctions As String
        Dim pGeometryOUT As ESRI.ArcGIS.Geometry.IGeometry = Nothing

        If Not pGeometry1 Is Nothing And Not pGeometry2 Is Nothing Then

            If Not pGeometry1.IsEmpty And Not pGeometry2.IsEmpty Then

                If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Return pGeometryOUT
                End If

                If Not pGeometry1.SpatialReference.HasXYPrecision Or Not pGeometry2.SpatialReference.HasXYPrecision Then
                    m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If

                strProblemCallingFunctions = "SymmetricDiff"

                pTopoOperator = pGeometry1

                pGeometryOUT = pTopoOperator.SymmetricDifference(pGeometry2)

                If strProblemCallingFunctions = "failed" Then
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    pTopoOperator = pGeometry1
                    strProblemCallingFunctions = "SymmetricDiff"
                    pGeometryOUT = pTopoOperator.SymmetricDifference(pGeometry2)
                End If
                strProblemCallingFunctions = ""

            End If

        End If

        ' A Nothing result, from skipped or failed inputs, only adds a log line in
        ' SimplifyNorbelor.
        SimplifyNorbelor(pGeometryOUT)

        m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
        m_CLogMessage.LogMessageNew("Leaving")

        Return pGeometryOUT

ERROR_HANDLER:

        ' Geometry-system errors from SymmetricDifference go to AlterPrecision and resume at the
        ' "failed" check; other errors return Nothing. There is no automation-error case here.
        Select Case UCase(strProblemCallingFunctions)

            Case "SYMMETRICDIFF"

                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                      "The operation cannot be performed on a non-simple geometry.", _
                      "An internal error has occurred in the geometry system.", _
                      "An internal error in Simplify occurred."
                        AlterPrecision(strProblemCallingFunctions, pGeometry1, pGeometry2, pGeometryOUT, 0, esriGeometryDimension.esriGeometryNoDimension, Nothing, Nothing)
                        Resume Next
                End Select
                pGeometryOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

            Case Else
                pGeometryOUT = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

        End Select

        Return pGeometryOUT

    End Function

    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function UnionNorbelor(ByRef pInputGeometry1 As ESRI.ArcGIS.Geometry.IGeometry, _
                            ByRef pInputGeometry2 As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geometry.IGeometry


        'Alters precision IF union fail and returns a Union IGeometry.

        On Error GoTo ERROR_HANDLER

        ' Works on clones of both inputs, so the caller's variables and objects stay as given.
        ' Nothing on one side returns a clone of the other, and both Nothing returns Nothing. Up
        ' to three Union calls run: first with the geometry that has the larger XY units as
        ' operator, then with both clones simplified, then with the operands swapped. Each later
        ' call runs only if the marker reads "failed" after the handler. The handler sends
        ' geometry-system and automation errors to AlterPrecision and resumes at the next line.
        Dim pSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

        Dim pGeometryOUT As ESRI.ArcGIS.Geometry.IGeometry = Nothing
        Dim intErrorTracker As Integer = 1
        Dim pGeometry1 As ESRI.ArcGIS.Geometry.IGeometry
        Dim pGeometry2 As ESRI.ArcGIS.Geometry.IGeometry
        Dim pTopoOperator As ITopologicalOperator
        Dim strProblemCallingFunctions As String
        strProblemCallingFunctions = ""
        Dim blnAreBothMasterSpatialRef As Boolean = True

        intErrorTracker = 2
        If pInputGeometry1 Is Nothing Then
            If pInputGeometry2 Is Nothing Then
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Both input geometries are nothing")
                pGeometryOUT = Nothing
                Return pGeometryOUT
            Else
                pGeometryOUT = CloneGeometry(pInputGeometry2)
                Return pGeometryOUT
            End If
        ElseIf pInputGeometry2 Is Nothing Then
            pGeometryOUT = CloneGeometry(pInputGeometry1)
            Return pGeometryOUT
        End If

        intErrorTracker = 3
        ' Only points, multipoints, polylines and polygons are accepted, and both inputs must be
        ' of the same type.
        Select Case pInputGeometry1.GeometryType
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint, _
                 esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: Called w/ GeometryType: " & pInputGeometry1.GeometryType & " can not perform Topological Operations")
                Return pGeometryOUT
        End Select

        intErrorTracker = 4
        Select Case pInputGeometry2.GeometryType
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint, _
                 esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: Called w/ GeometryType: " & pInputGeometry2.GeometryType & " can not perform Topological Operations")
                Return pGeometryOUT
        End Select


        intErrorTracker = 5
        'Union can only occur with same geometry
        If Not pInputGeometry1.GeometryType = pInputGeometry2.GeometryType Then
            m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
            m_CLogMessage.LogMessageNew("ERROR: Can not Union GeometryType: " & pInputGeometry1.GeometryType & " with GeometryType: " & pInputGeometry2.GeometryType)
            Return pGeometryOUT
        End If

        intErrorTracker = 6
        pGeometry1 = CloneGeometry(pInputGeometry1)
        pGeometry2 = CloneGeometry(pInputGeometry2)

        intErrorTracker = 7
        'check for invalid geometries
        If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
            m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
            Return pGeometryOUT
        End If

        If Not pGeometry1.SpatialReference.HasXYPrecision Or Not pGeometry2.SpatialReference.HasXYPrecision Then
            m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
            m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
            blnAreBothMasterSpatialRef = False
        End If

        intErrorTracker = 8

        ' Emptiness is checked on the inputs, only after the reference checks. Two empty inputs
        ' give a clone of geometry 1 carrying the reference returned by CloneSpatialRef; one empty
        ' input gives a clone of the other.
        If pInputGeometry1.IsEmpty Then
            If pInputGeometry2.IsEmpty Then
                pGeometryOUT = CloneGeometry(pInputGeometry1)
                Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
                pGeometry = pGeometryOUT
                pGeometry.SpatialReference = pSpatialRef.CloneSpatialRef(pInputGeometry1.SpatialReference)
                Return pGeometryOUT
            Else
                pGeometryOUT = CloneGeometry(pInputGeometry2)
                Return pGeometryOUT
            End If
        ElseIf pInputGeometry2.IsEmpty Then
            pGeometryOUT = CloneGeometry(pInputGeometry1)
            Return pGeometryOUT
        End If

        intErrorTracker = 9
        Dim dblMinXOUT, dblMinYOUT, dblPrecisionA, dblPrecisionB As Double

        ' Units are read only when both references have precision; otherwise both stay 0 and
        ' geometry 1 is the operator. Example: units 1000 and 10000 make geometry 2 the operator
        ' and geometry 1 the argument.
        If blnAreBothMasterSpatialRef Then
            pGeometry1.SpatialReference.GetFalseOriginAndUnits(dblMinXOUT, dblMinYOUT, dblPrecisionA)
            pGeometry2.SpatialReference.GetFalseOriginAndUnits(dblMinXOUT, dblMinYOUT, dblPrecisionB)

        End If

        intErrorTracker = 10
        strProblemCallingFunctions = m_strUnion

        If dblPrecisionA >= dblPrecisionB Then

            intErrorTracker = 11
            pTopoOperator = pGeometry1
            pGeometryOUT = pTopoOperator.Union(pGeometry2)

            If strProblemCallingFunctions = "failed" Then

                intErrorTracker = 12

                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Attempt 2, 1")

                SimplifyNorbelor(pGeometry1)
                SimplifyNorbelor(pGeometry2)
                strProblemCallingFunctions = m_strUnion
                pTopoOperator = pGeometry1
                pGeometryOUT = pTopoOperator.Union(pGeometry2)

            End If

            ' The third call swaps operator and argument, still using the simplified clones.
            If strProblemCallingFunctions = "failed" Then

                intErrorTracker = 13

                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Attempt 3, 1")

                strProblemCallingFunctions = m_strUnion
                pTopoOperator = pGeometry2

                pGeometryOUT = pTopoOperator.Union(pGeometry1)

            End If

        Else

            intErrorTracker = 14
            pTopoOperator = pGeometry2
            pGeometryOUT = pTopoOperator.Union(pGeometry1)

            If strProblemCallingFunctions = "failed" Then

                intErrorTracker = 15

                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Attempt 2, 2")


                SimplifyNorbelor(pGeometry1)
                SimplifyNorbelor(pGeometry2)

                strProblemCallingFunctions = m_strUnion
                pTopoOperator = pGeometry2

                pGeometryOUT = pTopoOperator.Union(pGeometry1)

            End If

            If strProblemCallingFunctions = "failed" Then

                intErrorTracker = 16

                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Attempt 3, 2")

                strProblemCallingFunctions = m_strUnion
                pTopoOperator = pGeometry1
                pGeometryOUT = pTopoOperator.Union(pGeometry2)

            End If

        End If

        intErrorTracker = 17

        ' If every attempt left "failed", the last pGeometryOUT is returned unsimplified and the
        ' failure is only logged; otherwise the result is simplified.
        If strProblemCallingFunctions = "failed" Then
            strProblemCallingFunctions = ""

            m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
            m_CLogMessage.LogMessageNew("ERROR: Was NOT able to create the union")

        Else

            strProblemCallingFunctions = ""
            SimplifyNorbelor(pGeometryOUT)

        End If

        Return pGeometryOUT

ERROR_HANDLER:

        ' Unlike the other handlers, this one also sends automation errors to AlterPrecision.
        ' Errors raised while the marker is cleared, outside the Union calls, are logged and
        ' return pGeometryOUT as it stands.
        Select Case UCase(strProblemCallingFunctions)

            Case "UNION"

                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                     "The operation cannot be performed on a non-simple geometry.", _
                     "An internal error has occurred in the geometry system.", _
                     "An internal error in Simplify occurred.", "Automation error"

                        AlterPrecision(strProblemCallingFunctions, pGeometry1, pGeometry2, pGeometryOUT, 0, esriGeometryDimension.esriGeometryNoDimension, Nothing, Nothing)
                        Resume Next
                End Select
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Case 'UNION' ERROR: " & Err.Description & ": intErrorTracker = " & intErrorTracker)

            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Case 'Else' ERROR: " & Err.Description & ": intErrorTracker = " & intErrorTracker)

        End Select


        Return pGeometryOUT
    End Function


    ' '******************************************************************************************************
    '******************************************************************************************************
    Public Function VertexIntersectNorbelor(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                            ByRef pPolyline1 As ESRI.ArcGIS.Geometry.IPolyline, _
                            ByRef pPolyLine2 As ESRI.ArcGIS.Geometry.IPolyline, _
                            ByRef pMasterSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geometry.IPoint

        On Error GoTo ERROR_HANDLER

        Dim pSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

        Dim pPolyline1a As ESRI.ArcGIS.Geometry.IPolyline
        Dim pPolyline2a As ESRI.ArcGIS.Geometry.IPolyline

        Dim pOutSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = pSpatialRef.CloneSpatialRef(pMasterSpatialRef)

        pPolyline1a = CloneGeometry(pPolyline1)
        pSpatialRef.ProjectVector(pPolyline1a, pOutSpatialRef)

        pPolyline2a = CloneGeometry(pPolyLine2)
        pSpatialRef.ProjectVector(pPolyline2a, pOutSpatialRef)

        'snap tolerance can be 5 pixels in size
        Dim dblSnapTolerance, dblPrecision, x0, y0 As Double
        pOutSpatialRef.GetFalseOriginAndUnits(x0, y0, dblPrecision)
        ' The tolerance is 10 divided by the XY units: units of 1000 give 0.01.
        dblSnapTolerance = (2 / dblPrecision) * 5

        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim i As Integer
        Dim pPointCollection As ESRI.ArcGIS.Geometry.IPointCollection

        Dim pRelationalOperator As ESRI.ArcGIS.Geometry.IRelationalOperator

        'first check the vertecies of 1 along 2
        pPointCollection = CType(pPolyline1a, ESRI.ArcGIS.Geometry.IPointCollection)
        pRelationalOperator = pPolyline2a

        For i = 0 To pPointCollection.PointCount - 1
            pPoint = pPointCollection.Point(i)
            If Not pRelationalOperator.Disjoint(pPoint) Then
                Return pPoint
            ElseIf DistBtwnPointAndLine(pPoint, pPolyline2a) < dblSnapTolerance Then
                Return pPoint
            End If
        Next

        'then check the vertecies of 2 along 1
        pPointCollection = CType(pPolyline2a, ESRI.ArcGIS.Geometry.IPointCollection)
        pRelationalOperator = pPolyline1a

        For i = 0 To pPointCollection.PointCount - 1
            pPoint = pPointCollection.Point(i)
            If Not pRelationalOperator.Disjoint(pPoint) Then
                Return pPoint
            ElseIf DistBtwnPointAndLine(pPoint, pPolyline1a) < dblSnapTolerance Then
                Return pPoint
            End If
        Next

        'Now see if the do geometrically intersect
        pPointCollection = IntersectNorbelor(pPolyline2a, pPolyline1a, esriGeometryDimension.esriGeometry0Dimension, False)
        ' When IntersectNorbelor returns Nothing, reading Point(0) raises and the handler returns
        ' Nothing.
        pPoint = pPointCollection.Point(0)

        Return pPoint

ERROR_HANDLER:

        m_CLogMessage.CallingFunction = "solbeZa.VertexIntersectNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)

    End Function

End Class
