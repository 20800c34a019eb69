Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Partial Public Class CGeometry

    '******************************************************************************************************
    '******************************************************************************************************
    Public Sub AlterPrecision(ByRef strOperationType As String, _
                              ByRef pInputGeometry1 As ESRI.ArcGIS.Geometry.IGeometry, _
                              ByRef pInputGeometry2 As ESRI.ArcGIS.Geometry.IGeometry, _
                              ByRef pOutputGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                              ByRef dblBuffer As Double, _
                              ByRef ResultDimension As ESRI.ArcGIS.Geometry.esriGeometryDimension, _
                              ByRef pLeftGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                              ByRef pRightGeometry As ESRI.ArcGIS.Geometry.IGeometry)

        ' The twin of AlterPrecisionRel for the topological operations: BUFFER, CONVEXHULL, CUT,
        ' DIFFERENCE, INTERSECTION, SIMPLIFY, SYMMETRICDIFF or UNION (any letter case), with
        ' pInputGeometry1 as the operator. Only the XY units of a cloned spatial reference on
        ' pInputGeometry1 change, with the same schedule as AlterPrecisionRel, until the operation
        ' stops raising. The result goes to pOutputGeometry (pLeftGeometry and pRightGeometry for
        ' CUT; SIMPLIFY simplifies pInputGeometry1 itself) and carries the input's own spatial
        ' reference. On giving up, strOperationType is set to "failed" and the outputs are left as
        ' they came in. The search turns downward once only, so units that start above the upper
        ' bound still end.
        On Error GoTo ERROR_HANDLER

        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
        m_CLogMessage.LogMessageNew("Entering")

        Dim pSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

        Dim dblFactor, dblPrecision, dblFactorInv, x0, y0, dblFactorSaved, dblNewPrecision As Double
        Dim i As Integer = 1
        dblFactorSaved = 11 / 10
        dblFactorInv = 10 / 11
        dblFactor = dblFactorSaved

        If pInputGeometry1 Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
            m_CLogMessage.LogMessageNew("pInputGeometry1 Is Nothing, CANNOT to continue!!!")
            Exit Sub
        End If

        Dim pOutputSpatialRef As ISpatialReference
        Dim pInputSpatialRef As ISpatialReference = pInputGeometry1.SpatialReference

        If pInputSpatialRef Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
            m_CLogMessage.LogMessageNew("pInputSpatialRef of pInputGeometry1 Is Nothing, CANNOT to continue!!!")
            Exit Sub
        End If

        If Not pInputSpatialRef.HasXYPrecision Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, CANNOT to continue!!!")
            Exit Sub
        End If

        pOutputSpatialRef = pSpatialRef.CloneSpatialRef(pInputSpatialRef)
        pInputGeometry1.SpatialReference = pOutputSpatialRef
        pOutputSpatialRef.GetFalseOriginAndUnits(x0, y0, dblPrecision)

        dblNewPrecision = dblPrecision

        If dblNewPrecision = 0 Then
            pInputGeometry1.SpatialReference = pInputSpatialRef
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
            m_CLogMessage.LogMessageNew("Error: dblNewPrecision = 0 SO EXITING ALTERPRECISION***")
            Exit Sub
        End If

nextIter:

        dblNewPrecision = dblNewPrecision * dblFactor

        If dblNewPrecision >= 100000000000.0# And dblFactor = dblFactorSaved Then
            dblFactor = dblFactorInv
            dblNewPrecision = dblPrecision * dblFactor
        ElseIf dblNewPrecision <= (dblPrecision / 10000) Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
            strOperationType = "failed"
            pInputGeometry1.SpatialReference = pInputSpatialRef
            m_CLogMessage.LogMessageNew("Exiting AlterPrecision w/o fixing the problem!!! after " & i - 1 & " tries")
            Exit Sub
        End If

        pOutputSpatialRef.SetFalseOriginAndUnits(x0, y0, dblNewPrecision)

        Dim pTopoOperator As ITopologicalOperator
        Dim pTopoOperator2 As ITopologicalOperator2
        Dim pResult As IGeometry = Nothing
        Dim pLeft As IGeometry = Nothing
        Dim pRight As IGeometry = Nothing

        ' Names outside these eight run nothing and leave the outputs as they came in.
        Select Case UCase(strOperationType)

            Case "BUFFER"

                pTopoOperator = pInputGeometry1
                pResult = pTopoOperator.Buffer(dblBuffer)

            Case "CONVEXHULL"

                pTopoOperator = pInputGeometry1
                pResult = pTopoOperator.ConvexHull

            Case "CUT"

                pTopoOperator = pInputGeometry1
                pTopoOperator.Cut(pInputGeometry2, pLeft, pRight)
                pLeft.SpatialReference = pInputSpatialRef
                pRight.SpatialReference = pInputSpatialRef
                pLeftGeometry = pLeft
                pRightGeometry = pRight

            Case "DIFFERENCE"

                pTopoOperator = pInputGeometry1
                pResult = pTopoOperator.Difference(pInputGeometry2)

            Case "INTERSECTION"

                pTopoOperator = pInputGeometry1
                pResult = pTopoOperator.Intersect(pInputGeometry2, ResultDimension)

            Case "SIMPLIFY"

                pTopoOperator2 = pInputGeometry1
                pTopoOperator2.IsKnownSimple = False
                pTopoOperator2.Simplify()

            Case "SYMMETRICDIFF"

                pTopoOperator = pInputGeometry1
                pResult = pTopoOperator.SymmetricDifference(pInputGeometry2)

            Case "UNION"

                pTopoOperator = pInputGeometry1
                pResult = pTopoOperator.Union(pInputGeometry2)

        End Select

        If Not pResult Is Nothing Then
            pResult.SpatialReference = pInputSpatialRef
            pOutputGeometry = pResult
        End If

        pInputGeometry1.SpatialReference = pInputSpatialRef
        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
        m_CLogMessage.LogMessageNew("FIXED it after " & i & " tries")
        m_CLogMessage.LogMessageNew("Leaving")

        Exit Sub


ERROR_HANDLER:

        ' As in AlterPrecisionRel, missing precision ends the search and any other error counts
        ' as one failed try.
        If Err.Description = "There is no precision information for this spatial reference system." Then

            pInputGeometry1.SpatialReference = pInputSpatialRef
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
            m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Exit Sub

        End If

        i = i + 1

        Resume nextIter

    End Sub

End Class
