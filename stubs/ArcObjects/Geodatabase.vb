' Stand-in for part of ESRI ArcObjects (see README.md): shapefiles and tables.
' Declares only what the project's code calls, written from its callers. Shapefiles and standalone
' .dbf tables are read and written through NetTopologySuite.IO.Esri.Shapefile (whole files, or one
' .dbf record); geometry goes through GeometryBridge, spatial references through SpatialReferenceBridge.

Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports NetTopologySuite.IO.Esri
Imports ShpType = NetTopologySuite.IO.Esri.ShapeType
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports Nts = NetTopologySuite.Geometries
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace Geodatabase

    Public Interface IRowBuffer
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        Sub Store()
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    Public Interface IFeature
        Inherits IRow
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
        Function InsertRow(ByVal Buffer As IRowBuffer) As Object
        Sub UpdateRow(ByVal Row As IRow)
        Sub DeleteRow()
        Sub Flush()
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Function InsertFeature(ByVal Buffer As IFeatureBuffer) As Object
        Sub UpdateFeature(ByVal Feature As IFeature)
        Sub DeleteFeature()
        Sub Flush()
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property Editable As Boolean
        ReadOnly Property IsNullable As Boolean
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Property Name As String
        Property AliasName As String
        Property Type As esriFieldType
        Property Length As Integer
        Property Precision As Integer
        Property Scale As Integer
        Property Editable As Boolean
        Property IsNullable As Boolean
        Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Property FieldCount As Integer
        Property Field(ByVal Index As Integer) As IField
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property HasM As Boolean
        ReadOnly Property HasZ As Boolean
    End Interface

    Public Interface IGeometryDefEdit
        Property GeometryType As esriGeometryType
        Property SpatialReference As ISpatialReference
        Property HasM As Boolean
        Property HasZ As Boolean
        Property GridCount As Integer
        Property GridSize(ByVal Index As Integer) As Double
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Function CreateRowBuffer() As IRowBuffer
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property AliasName As String
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property Fields As IFields
        ReadOnly Property FeatureDataset As IFeatureDataset
        Function FindField(ByVal Name As String) As Integer
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function CreateFeature() As IFeature
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, _
            ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
        ReadOnly Property FullName As IName
        Function CanDelete() As Boolean
        Sub Delete()
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IFeatureDataset
        ReadOnly Property Name As String
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
            ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, _
            ByVal ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IDatasetName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
        ReadOnly Property SubsetNames As IEnumDatasetName
    End Interface

    Public Interface IEnumDatasetName
        Inherits IEnumItems(Of IDatasetName)
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Type As esriWorkspaceType
        ReadOnly Property DatasetNames(ByVal DatasetType As esriDatasetType) As IEnumDatasetName
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
        Function OpenTable(ByVal Name As String) As ITable
        Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset
        Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
            ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, _
            ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, _
            ByVal ConfigKeyword As String) As IFeatureClass
        Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset
    End Interface

    Public Interface IFeatureWorkspaceManage
        Sub DeleteByName(ByVal aName As IDatasetName)
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As IWorkspace
        Function Create(ByVal WorkspaceDirectory As String, ByVal Name As String, _
            ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName
    End Interface

    ''' <summary>
    ''' The stub numbers these members from 0. In ArcObjects, esriDatasetType begins at 1 with
    ''' esriDTAny, and these three come later in it, so the two enumerations agree by name only and
    ''' not by number.
    ''' </summary>
    Public Enum esriDatasetType
        esriDTFeatureDataset
        esriDTFeatureClass
        esriDTTable
    End Enum

    ' The ArcObjects order: the code compares Type < esriFieldTypeOID.
    Public Enum esriFieldType
        esriFieldTypeSmallInteger
        esriFieldTypeInteger
        esriFieldTypeSingle
        esriFieldTypeDouble
        esriFieldTypeString
        esriFieldTypeDate
        esriFieldTypeOID
        esriFieldTypeGeometry
    End Enum

    ''' <summary>
    ''' The stub gives esriFTSimple the value 0, whereas ArcObjects gives it 1. Only the name
    ''' carries over.
    ''' </summary>
    Public Enum esriFeatureType
        esriFTSimple
    End Enum

    ''' <summary>
    ''' The stub numbers these 0, 1 and 2. In ArcObjects, esriSpatialRelUndefined is 0 and
    ''' esriSpatialRelIntersects is 1, with Within and Contains further on, so a numeric value cast
    ''' to or from this enumeration means something different here.
    ''' </summary>
    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects
        esriSpatialRelWithin
        esriSpatialRelContains
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace
        esriLocalDatabaseWorkspace
    End Enum

    ''' <summary>
    ''' The stub numbers Hybrid 0 and has no IDSet or Snapshot members. ArcObjects defines all three
    ''' selection types, numbered from 1 with Hybrid last.
    ''' </summary>
    Public Enum esriSelectionType
        esriSelectionTypeHybrid
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal
    End Enum

    '================================================================ fields

    Friend Module ListSize
        ''' <summary>Pads the list with empty items, or cuts it, to n items (FieldCount, GridCount).</summary>
        Public Sub SetCount(Of T)(ByVal list As List(Of T), ByVal n As Integer)
            While list.Count < n
                list.Add(Nothing)
            End While
            While list.Count > n
                list.RemoveAt(list.Count - 1)
            End While
        End Sub
    End Module

    Public Class Field
        Implements IField, IFieldEdit

        Private m_name As String = ""
        Private m_alias As String = ""
        Public Property Name As String Implements IField.Name, IFieldEdit.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
        Public Property AliasName As String Implements IField.AliasName, IFieldEdit.AliasName
            Get
                If m_alias = "" Then Return m_name
                Return m_alias
            End Get
            Set(ByVal value As String)
                m_alias = value
            End Set
        End Property
        Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString Implements IField.Type, IFieldEdit.Type
        Public Property Length As Integer Implements IField.Length, IFieldEdit.Length
        Public Property Precision As Integer Implements IField.Precision, IFieldEdit.Precision
        Public Property Scale As Integer Implements IField.Scale, IFieldEdit.Scale
        Public Property Editable As Boolean = True Implements IField.Editable, IFieldEdit.Editable
        Public Property IsNullable As Boolean = True Implements IField.IsNullable, IFieldEdit.IsNullable
        Public Property GeometryDef As IGeometryDef Implements IField.GeometryDef, IFieldEdit.GeometryDef

        Friend Function Copy() As Field
            Dim f As Field = DirectCast(MemberwiseClone(), Field)
            Dim gd As GeometryDef = TryCast(GeometryDef, GeometryDef)
            If gd IsNot Nothing Then f.GeometryDef = gd.Copy()
            Return f
        End Function
    End Class

    Public Class FieldClass
        Inherits Field
    End Class

    Public Class Fields
        Implements IFields, IFieldsEdit, IClone

        ''' <summary>A copy holding copies of the fields.</summary>
        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New Fields
            For Each f In m_list
                Dim fc As Field = TryCast(f, Field)
                c.m_list.Add(If(fc Is Nothing, f, fc.Copy()))
            Next
            Return c
        End Function

        Private ReadOnly m_list As New List(Of IField)

        Public Property FieldCount As Integer Implements IFields.FieldCount, IFieldsEdit.FieldCount
            Get
                Return m_list.Count
            End Get
            Set(ByVal value As Integer)
                SetCount(m_list, value)
            End Set
        End Property

        Public Property Field(ByVal Index As Integer) As IField Implements IFields.Field, IFieldsEdit.Field
            Get
                Return m_list(Index)
            End Get
            Set(ByVal value As IField)
                m_list(Index) = value
            End Set
        End Property

        Public Sub AddField(ByVal pField As IField) Implements IFieldsEdit.AddField
            m_list.Add(pField)
        End Sub

        Public Sub DeleteField(ByVal pField As IField) Implements IFieldsEdit.DeleteField
            m_list.Remove(pField)
        End Sub

        ''' <summary>Index of the field of that name, ignoring case; -1 when there is none.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            For i As Integer = 0 To m_list.Count - 1
                If m_list(i) IsNot Nothing AndAlso String.Equals(m_list(i).Name, Name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
    End Class

    Public Class FieldsClass
        Inherits Fields
    End Class

    Public Class GeometryDef
        Implements IGeometryDef, IGeometryDefEdit

        Private ReadOnly m_grid As New List(Of Double)
        Public Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType, IGeometryDefEdit.GeometryType
        Public Overridable Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference, IGeometryDefEdit.SpatialReference
        Public Property HasM As Boolean Implements IGeometryDef.HasM, IGeometryDefEdit.HasM
        Public Property HasZ As Boolean Implements IGeometryDef.HasZ, IGeometryDefEdit.HasZ
        Public Property GridCount As Integer Implements IGeometryDefEdit.GridCount
            Get
                Return m_grid.Count
            End Get
            Set(ByVal value As Integer)
                SetCount(m_grid, value)
            End Set
        End Property
        Public Property GridSize(ByVal Index As Integer) As Double Implements IGeometryDefEdit.GridSize
            Get
                Return m_grid(Index)
            End Get
            Set(ByVal value As Double)
                m_grid(Index) = value
            End Set
        End Property

        Friend Function Copy() As GeometryDef
            Dim gd As New GeometryDef With {.GeometryType = GeometryType, .SpatialReference = SpatialReference, .HasM = HasM, .HasZ = HasZ}
            gd.m_grid.AddRange(m_grid)
            Return gd
        End Function
    End Class

    Public Class GeometryDefClass
        Inherits GeometryDef
    End Class

    '================================================================ filters

    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Class SpatialFilter
        Implements ISpatialFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField As String = "" Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
    End Class

    Public Class SpatialFilterClass
        Inherits SpatialFilter
    End Class

    ''' <summary>
    ''' A query or spatial filter turned into a row test. Where clauses: Field = 'text' (quotes
    ''' doubled inside), Field = number, Field IN(n, ...), joined by AND; field names ignore case.
    ''' Any other form throws.
    ''' </summary>
    Friend NotInheritable Class RowFilter
        Private ReadOnly m_terms As New List(Of KeyValuePair(Of Integer, List(Of Object)))
        Private ReadOnly m_shape As NetTopologySuite.Geometries.Prepared.IPreparedGeometry
        Private ReadOnly m_rel As esriSpatialRelEnum
        Private ReadOnly m_oidIndex As Integer = -1

        Public Sub New(ByVal pFilter As IQueryFilter, ByVal pFields As IFields)
            For i As Integer = 0 To pFields.FieldCount - 1
                If pFields.Field(i).Type = esriFieldType.esriFieldTypeOID Then m_oidIndex = i
            Next
            If pFilter Is Nothing Then Exit Sub
            Dim strWhere As String = pFilter.WhereClause
            If strWhere IsNot Nothing AndAlso strWhere.Trim() <> "" Then Parse(strWhere, pFields)
            Dim pSpatial As ISpatialFilter = TryCast(pFilter, ISpatialFilter)
            If pSpatial IsNot Nothing AndAlso pSpatial.Geometry IsNot Nothing Then
                m_shape = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(GeometryBridge.ToNts(pSpatial.Geometry))
                m_rel = pSpatial.SpatialRel
            End If
        End Sub

        ''' <summary>
        ''' ArcObjects passes a where clause to the data source's SQL, so OR, NOT, LIKE, comparisons
        ''' such as &lt; or &lt;&gt; and parentheses all work there. In this stub each of those
        ''' throws a COMException, because only Field = literal, Field IN (...) and AND are
        ''' accepted.
        ''' </summary>
        Private Sub Parse(ByVal s As String, ByVal pFields As IFields)
            Dim pos As Integer = 0
            Do
                SkipBlanks(s, pos)
                Dim start As Integer = pos
                While pos < s.Length AndAlso (Char.IsLetterOrDigit(s(pos)) OrElse s(pos) = "_"c)
                    pos += 1
                End While
                If pos = start Then Throw New COMException("Cannot parse the where clause: " & s)
                Dim strField As String = s.Substring(start, pos - start)
                Dim intIndex As Integer = pFields.FindField(strField)
                If intIndex < 0 Then Throw New COMException("Field not found in the where clause: " & strField)
                SkipBlanks(s, pos)
                Dim values As New List(Of Object)
                If pos < s.Length AndAlso s(pos) = "="c Then
                    pos += 1
                    values.Add(ReadLiteral(s, pos))
                ElseIf pos + 1 < s.Length AndAlso String.Compare(s.Substring(pos, 2), "IN", True) = 0 Then
                    pos += 2
                    SkipBlanks(s, pos)
                    If pos >= s.Length OrElse s(pos) <> "("c Then Throw New COMException("Cannot parse the where clause: " & s)
                    pos += 1
                    Do
                        values.Add(ReadLiteral(s, pos))
                        SkipBlanks(s, pos)
                        If pos < s.Length AndAlso s(pos) = ","c Then
                            pos += 1
                        ElseIf pos < s.Length AndAlso s(pos) = ")"c Then
                            pos += 1
                            Exit Do
                        Else
                            Throw New COMException("Cannot parse the where clause: " & s)
                        End If
                    Loop
                Else
                    Throw New COMException("Cannot parse the where clause: " & s)
                End If
                m_terms.Add(New KeyValuePair(Of Integer, List(Of Object))(intIndex, values))
                SkipBlanks(s, pos)
                If pos >= s.Length Then Exit Do
                If pos + 3 <= s.Length AndAlso String.Compare(s.Substring(pos, 3), "AND", True) = 0 _
                        AndAlso (pos + 3 = s.Length OrElse Char.IsWhiteSpace(s(pos + 3))) Then
                    pos += 3
                Else
                    Throw New COMException("Cannot parse the where clause: " & s)
                End If
            Loop
        End Sub

        Private Shared Sub SkipBlanks(ByVal s As String, ByRef pos As Integer)
            While pos < s.Length AndAlso Char.IsWhiteSpace(s(pos))
                pos += 1
            End While
        End Sub

        Private Shared Function ReadLiteral(ByVal s As String, ByRef pos As Integer) As Object
            SkipBlanks(s, pos)
            If pos < s.Length AndAlso s(pos) = "'"c Then
                Dim sb As New System.Text.StringBuilder
                pos += 1
                Do
                    If pos >= s.Length Then Throw New COMException("Unclosed text in the where clause: " & s)
                    If s(pos) = "'"c Then
                        If pos + 1 < s.Length AndAlso s(pos + 1) = "'"c Then
                            sb.Append("'"c)
                            pos += 2
                        Else
                            pos += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(s(pos))
                        pos += 1
                    End If
                Loop
                Return sb.ToString()
            End If
            Dim start As Integer = pos
            While pos < s.Length AndAlso (Char.IsDigit(s(pos)) OrElse "+-.eE".IndexOf(s(pos)) >= 0)
                pos += 1
            End While
            Dim d As Double
            If pos = start OrElse Not Double.TryParse(s.Substring(start, pos - start), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                Throw New COMException("Cannot parse the where clause: " & s)
            End If
            Return d
        End Function

        Public Function Matches(ByVal data As RowData) As Boolean
            For Each term In m_terms
                Dim v As Object = If(term.Key = m_oidIndex, CObj(data.Oid), data.Values(term.Key))
                Dim blnHit As Boolean = False
                For Each lit In term.Value
                    If SameValue(v, lit) Then
                        blnHit = True
                        Exit For
                    End If
                Next
                If Not blnHit Then Return False
            Next
            If m_shape IsNot Nothing Then
                Dim g As Nts.Geometry = data.Geometry
                If g Is Nothing OrElse g.IsEmpty Then Return False
                Select Case m_rel
                    Case esriSpatialRelEnum.esriSpatialRelIntersects
                        Return m_shape.Intersects(g)
                    Case esriSpatialRelEnum.esriSpatialRelWithin
                        Return m_shape.Within(g)
                    Case esriSpatialRelEnum.esriSpatialRelContains
                        Return m_shape.Contains(g)
                End Select
            End If
            Return True
        End Function

        Private Shared Function SameValue(ByVal v As Object, ByVal lit As Object) As Boolean
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
            If TypeOf lit Is String Then
                If TypeOf v Is String Then Return CStr(v) = CStr(lit)
                Dim d As Double
                If Double.TryParse(CStr(lit), NumberStyles.Float, CultureInfo.InvariantCulture, d) AndAlso IsNumber(v) Then Return Convert.ToDouble(v) = d
                Return False
            End If
            If IsNumber(v) Then Return Convert.ToDouble(v) = CDbl(lit)
            Dim dv As Double
            If TypeOf v Is String AndAlso Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, dv) Then Return dv = CDbl(lit)
            Return False
        End Function

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Return TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse _
                TypeOf v Is Single OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal
        End Function
    End Class

    '================================================================ rows and cursors

    ''' <summary>One stored row: its values by field index (the shape slot unused) and its shape.</summary>
    Public NotInheritable Class RowData
        Public Values As Object()
        Public Geometry As Nts.Geometry
        ''' <summary>The object id (FID): the row's 0-based number when read, the next free one when inserted.</summary>
        Public Oid As Integer
        ''' <summary>The record's place in the .dbf file, deleted records counted.</summary>
        Friend RecordNo As Integer = -1
        ''' <summary>The row list of the table that holds this row; Nothing once deleted.</summary>
        Friend Owner As List(Of RowData)

        ''' <summary>A copy of the values sharing the shape, which is never changed in place.</summary>
        Friend Function Copy() As RowData
            Dim r As New RowData
            r.Values = DirectCast(Values.Clone(), Object())
            r.Geometry = Geometry
            r.Oid = Oid
            Return r
        End Function
    End Class

    ''' <summary>A row, feature or buffer of a ShapefileTable: a copy of the stored values.</summary>
    Public Class Row
        Implements IRow, IFeature, IFeatureBuffer

        Private ReadOnly m_table As ShapefileTable
        Friend ReadOnly Source As RowData
        Friend ReadOnly Data As RowData
        Private m_shape As IGeometry
        Private m_shapeRead As Boolean

        Friend Sub New(ByVal pTable As ShapefileTable, ByVal pSource As RowData)
            m_table = pTable
            Source = pSource
            If pSource Is Nothing Then
                Data = pTable.NewRowData()
            Else
                Data = pSource.Copy()
            End If
        End Sub

        Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
            Get
                If Index = m_table.ShapeIndex Then Return Shape
                If Index = m_table.OidIndex Then Return Data.Oid
                Return Data.Values(Index)
            End Get
            Set(ByVal value As Object)
                If Index = m_table.ShapeIndex Then
                    Shape = DirectCast(value, IGeometry)
                ElseIf Index = m_table.OidIndex Then
                    ' the object id is kept by the table
                Else
                    Data.Values(Index) = m_table.Coerce(Index, value)
                End If
            End Set
        End Property

        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return m_table.Fields
            End Get
        End Property

        Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                If Not m_shapeRead Then
                    m_shapeRead = True
                    If Data.Geometry IsNot Nothing Then m_shape = GeometryBridge.FromNts(Data.Geometry.Copy(), m_table.SpatialReferenceOrNothing)
                End If
                Return m_shape
            End Get
            Set(ByVal value As IGeometry)
                m_shapeRead = True
                m_shape = value
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Dim g As Nts.Geometry = CurrentGeometry()
                If g Is Nothing Then Return Nothing
                Return GeometryBridge.FromNts(g.Copy(), m_table.SpatialReferenceOrNothing)
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Dim g As Nts.Geometry = CurrentGeometry()
                Return ShapefileTable.EnvelopeOf(If(g Is Nothing, Nothing, g.EnvelopeInternal), m_table.SpatialReferenceOrNothing)
            End Get
        End Property

        ''' <summary>True once the shape was read or set through Shape (and so may have changed).</summary>
        Friend ReadOnly Property ShapeTouched As Boolean
            Get
                Return m_shapeRead
            End Get
        End Property

        ''' <summary>The shape as NTS: the one set through Shape, else the stored one.</summary>
        Friend Function CurrentGeometry() As Nts.Geometry
            If m_shapeRead Then
                If m_shape Is Nothing Then Return Nothing
                Return GeometryBridge.ToNts(m_shape)
            End If
            Return Data.Geometry
        End Function

        ''' <summary>Writes this row's values back over its stored row and saves the file.</summary>
        Public Sub Store() Implements IRow.Store
            m_table.StoreRow(Me)
        End Sub
    End Class

    ''' <summary>Search, update and insert cursor over a ShapefileTable.</summary>
    Public Class Cursor
        Implements ICursor, IFeatureCursor

        Private ReadOnly m_table As ShapefileTable
        Private ReadOnly m_rows As List(Of RowData)
        Private ReadOnly m_update As Boolean
        Private ReadOnly m_buffered As Boolean
        Private m_pos As Integer = -1
        Private m_current As RowData

        Friend Sub New(ByVal pTable As ShapefileTable, ByVal rows As List(Of RowData), ByVal blnUpdate As Boolean, ByVal blnBuffered As Boolean)
            m_table = pTable
            m_rows = rows
            m_update = blnUpdate
            m_buffered = blnBuffered
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            If m_rows Is Nothing Then Throw New COMException("This is an insert cursor.")
            Do
                m_pos += 1
                If m_pos >= m_rows.Count Then
                    m_current = Nothing
                    Return Nothing
                End If
                ' rows deleted through another cursor since the search are skipped
            Loop Until m_table.Holds(m_rows(m_pos))
            m_current = m_rows(m_pos)
            Return New Row(m_table, m_current)
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return DirectCast(NextRow(), IFeature)
        End Function

        Public Function InsertRow(ByVal Buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Return m_table.InsertData(DirectCast(Buffer, Row), m_buffered)
        End Function

        Public Function InsertFeature(ByVal Buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Return InsertRow(Buffer)
        End Function

        Public Sub UpdateRow(ByVal pRow As IRow) Implements ICursor.UpdateRow
            If Not m_update Then Throw New COMException("This is not an update cursor.")
            m_table.StoreRow(DirectCast(pRow, Row))
        End Sub

        Public Sub UpdateFeature(ByVal Feature As IFeature) Implements IFeatureCursor.UpdateFeature
            UpdateRow(Feature)
        End Sub

        Public Sub DeleteRow() Implements ICursor.DeleteRow
            If Not m_update OrElse m_current Is Nothing Then Throw New COMException("No current row to delete.")
            m_table.DeleteData(m_current)
            m_current = Nothing
        End Sub

        Public Sub DeleteFeature() Implements IFeatureCursor.DeleteFeature
            DeleteRow()
        End Sub

        Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
            m_table.FlushPending()
        End Sub
    End Class

    ''' <summary>The selected object ids of a table or feature class.</summary>
    Public Class SelectionSet
        Implements ISelectionSet

        Private ReadOnly m_table As ShapefileTable
        Private ReadOnly m_ids As New List(Of Integer)
        Private ReadOnly m_set As New HashSet(Of Integer)

        Public Sub New(ByVal pTable As Object)
            m_table = DirectCast(pTable, ShapefileTable)
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return m_ids.Count
            End Get
        End Property

        ''' <summary>The selected object ids in the order they were added (a copy).</summary>
        Public ReadOnly Property IDs As List(Of Integer)
            Get
                Return New List(Of Integer)(m_ids)
            End Get
        End Property

        Public Sub Add(ByVal OID As Integer)
            If m_set.Add(OID) Then m_ids.Add(OID)
        End Sub

        ''' <summary>A cursor (row and feature) over the selected rows that pass the filter.</summary>
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef pCursor As ICursor) Implements ISelectionSet.Search
            ' As with ITable.Search, Recycling is ignored here, and each row the cursor returns is
            ' a fresh copy rather than one reused object.
            pCursor = m_table.OpenCursor(QueryFilter, False, m_set)
        End Sub
    End Class

    '================================================================ tables and feature classes

    ''' <summary>
    ''' A standalone dBASE table (Fields: OID, then the .dbf columns), read whole when the file
    ''' changed and written on each change: whole, or only the changed record when values alone
    ''' changed. ShapefileFeatureClass extends it to a shapefile.
    ''' </summary>
    Public Class ShapefileTable
        Implements ITable, IDataset

        Protected m_path As String
        Protected m_fields As Fields
        Protected m_rows As List(Of RowData)
        Private m_stamp As String = ""
        Protected m_encoding As System.Text.Encoding
        Private ReadOnly m_pending As New List(Of RowData)
        Friend ShapeIndex As Integer = -1
        Friend OidIndex As Integer = 0
        Private m_workspace As WorkspaceBase

        ''' <summary>Writes an empty .dbf with these fields (object id and shape fields left out).</summary>
        Public Shared Function Create(ByVal strDbfPath As String, ByVal pFields As IFields) As ShapefileTable
            strDbfPath = ShapefileWorkspace.LocalPath(strDbfPath)
            Using writer As New DbfWriter(strDbfPath, DbfFieldsFor(pFields), Nothing)
            End Using
            Return New ShapefileTable(strDbfPath)
        End Function

        ''' <summary>Opens the .dbf file at that path (which may use "\").</summary>
        Public Sub New(ByVal strPath As String)
            m_path = ShapefileWorkspace.LocalPath(strPath)
        End Sub

        ''' <summary>The workspace that IDataset.Workspace gives; by default the file's folder.</summary>
        Friend Property OwnerWorkspace As WorkspaceBase
            Get
                If m_workspace Is Nothing Then m_workspace = New ShapefileWorkspace(Path.GetDirectoryName(m_path))
                Return m_workspace
            End Get
            Set(ByVal value As WorkspaceBase)
                m_workspace = value
            End Set
        End Property

        Friend Overridable ReadOnly Property SpatialReferenceOrNothing As ISpatialReference
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable Function NewGeometryDef() As GeometryDef
            Return New GeometryDef
        End Function

        '---------------------------------------------------------- file access

        Protected Function Stamp() As String
            Dim s As String = ""
            For Each strFile In StampFiles()
                Dim fi As New FileInfo(strFile)
                If fi.Exists Then s &= fi.LastWriteTimeUtc.Ticks & ":" & fi.Length & ";" Else s &= "-;"
            Next
            Return s
        End Function

        Protected Overridable Function StampFiles() As String()
            Return New String() {m_path}
        End Function

        ''' <summary>Reads the file again when it changed on disk since it was last read or written.</summary>
        Protected Sub Load()
            Dim s As String = Stamp()
            If m_rows IsNot Nothing AndAlso s = m_stamp Then Exit Sub
            If Not File.Exists(m_path) Then Throw New COMException("The file cannot be found: " & m_path)
            m_rows = New List(Of RowData)
            ReadFile()
            m_stamp = Stamp()
        End Sub

        Protected Overridable Sub ReadFile()
            Using reader As New DbfReader(m_path, Nothing)
                m_encoding = reader.Encoding
                SetFields(reader.Fields, False, esriGeometryType.esriGeometryAny)
                Dim deleted As Boolean
                Dim intRecord As Integer = -1
                While reader.Read(deleted)
                    intRecord += 1
                    If Not deleted Then AddRow(reader.Fields, Nothing, intRecord)
                End While
            End Using
        End Sub

        Protected Sub Save()
            WriteFile()
            For i As Integer = 0 To m_rows.Count - 1
                m_rows(i).RecordNo = i
            Next
            m_stamp = Stamp()
        End Sub

        Protected Overridable ReadOnly Property DbfPath As String
            Get
                Return m_path
            End Get
        End Property

        ''' <summary>
        ''' Writes one row's record over its place in the .dbf (or marks it deleted), the record
        ''' formatted by the dBASE writer. False, with nothing written, when the file's columns are
        ''' not the ones these fields give.
        ''' </summary>
        Private Function PatchRecord(ByVal r As RowData, ByVal blnDelete As Boolean) As Boolean
            If r.RecordNo < 0 Then Return False
            Dim record As Byte()
            Using ms As New MemoryStream()
                Using writer As New DbfWriter(ms, DbfFieldsFor(m_fields), m_encoding)
                    SetDbfValues(writer.Fields, r)
                    writer.Write()
                End Using
                record = ms.ToArray()
            End Using
            Dim intHeader As Integer = record(8) + 256 * record(9)
            Dim intSize As Integer = record(10) + 256 * record(11)
            Using fs As New FileStream(DbfPath, FileMode.Open, FileAccess.ReadWrite)
                Dim head(intHeader - 1) As Byte
                If fs.Read(head, 0, intHeader) <> intHeader Then Return False
                If head(8) + 256 * head(9) <> intHeader OrElse head(10) + 256 * head(11) <> intSize Then Return False
                If BitConverter.ToInt32(head, 4) <= r.RecordNo Then Return False
                ' each column: name (11 bytes), type, then length and decimals at 16 and 17
                For i As Integer = 32 To intHeader - 33 Step 32
                    For j As Integer = 0 To 17
                        If (j < 12 OrElse j >= 16) AndAlso head(i + j) <> record(i + j) Then Return False
                    Next
                Next
                If blnDelete Then record(intHeader) = &H2A
                fs.Seek(intHeader + CLng(r.RecordNo) * intSize, SeekOrigin.Begin)
                fs.Write(record, intHeader, intSize)
            End Using
            m_stamp = Stamp()
            Return True
        End Function

        Protected Overridable Sub WriteFile()
            Using writer As New DbfWriter(m_path, DbfFieldsFor(m_fields), m_encoding)
                For Each r In m_rows
                    SetDbfValues(writer.Fields, r)
                    writer.Write()
                Next
            End Using
        End Sub

        ''' <summary>Builds Fields from the .dbf columns: OID first, then Shape for a shapefile.</summary>
        Protected Sub SetFields(ByVal dbfFields As DbfFieldCollection, ByVal blnShape As Boolean, _
                ByVal geomType As esriGeometryType)
            m_fields = New Fields
            Dim f As New Field With {.Name = If(blnShape, "FID", "OID"), .Type = esriFieldType.esriFieldTypeOID, .Length = 4, .Editable = False, .IsNullable = False}
            m_fields.AddField(f)
            OidIndex = 0
            ShapeIndex = -1
            If blnShape Then
                Dim gd As GeometryDef = NewGeometryDef()
                gd.GeometryType = geomType
                m_fields.AddField(New Field With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = gd, .IsNullable = True})
                ShapeIndex = 1
            End If
            For i As Integer = 0 To dbfFields.Count - 1
                m_fields.AddField(FieldFromDbf(dbfFields(i)))
            Next
        End Sub

        Private Shared Function FieldFromDbf(ByVal df As DbfField) As Field
            Dim f As New Field With {.Name = df.Name, .Length = df.Length}
            Select Case df.FieldType
                Case DbfType.Character, DbfType.Logical
                    f.Type = esriFieldType.esriFieldTypeString
                Case DbfType.Date
                    f.Type = esriFieldType.esriFieldTypeDate
                Case Else
                    f.Precision = df.Length
                    f.Scale = df.NumericScale
                    If df.NumericScale > 0 OrElse df.Length > 10 Then
                        f.Type = esriFieldType.esriFieldTypeDouble
                    ElseIf df.Length <= 4 Then
                        f.Type = esriFieldType.esriFieldTypeSmallInteger
                    Else
                        f.Type = esriFieldType.esriFieldTypeInteger
                    End If
            End Select
            Return f
        End Function

        ''' <summary>The .dbf columns for the fields other than the object id and shape.</summary>
        Friend Shared Function DbfFieldsFor(ByVal pFields As IFields) As DbfField()
            Dim list As New List(Of DbfField)
            For i As Integer = 0 To pFields.FieldCount - 1
                Dim f As IField = pFields.Field(i)
                If f Is Nothing Then Continue For
                Dim strName As String = f.Name
                If strName.Length > 10 Then strName = strName.Substring(0, 10)
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeGeometry
                        Continue For
                    Case esriFieldType.esriFieldTypeString
                        Dim intLen As Integer = f.Length
                        If intLen <= 0 Then intLen = 50
                        If intLen > 254 Then intLen = 254
                        list.Add(New DbfCharacterField(strName, intLen))
                    Case esriFieldType.esriFieldTypeSmallInteger
                        list.Add(New DbfNumericInt32Field(strName, If(f.Precision > 0 AndAlso f.Precision <= 4, f.Precision, 4)))
                    Case esriFieldType.esriFieldTypeInteger
                        list.Add(New DbfNumericInt32Field(strName, If(f.Precision > 4 AndAlso f.Precision <= 10, f.Precision, 9)))
                    Case esriFieldType.esriFieldTypeDate
                        list.Add(New DbfDateField(strName, 8))
                    Case Else
                        ' Double and Single: the precision and scale when given, else N(19,11).
                        If f.Precision > 10 OrElse (f.Precision > 0 AndAlso f.Scale > 0) Then
                            list.Add(New DbfNumericDoubleField(strName, f.Precision, Math.Min(f.Scale, f.Precision - 2)))
                        Else
                            list.Add(New DbfNumericDoubleField(strName, 19, 11))
                        End If
                End Select
            Next
            Return list.ToArray()
        End Function

        Friend Function NewRowData() As RowData
            Dim r As New RowData
            r.Values = New Object(m_fields.FieldCount - 1) {}
            For i As Integer = 0 To m_fields.FieldCount - 1
                If i <> OidIndex AndAlso i <> ShapeIndex Then r.Values(i) = Coerce(i, Nothing)
            Next
            r.Oid = -1
            Return r
        End Function

        ''' <summary>Adds the record just read (values, shape and its place in the file) to the rows.</summary>
        Protected Sub AddRow(ByVal dbfFields As DbfFieldCollection, ByVal g As Nts.Geometry, ByVal intRecord As Integer)
            Dim r As RowData = NewRowData()
            Dim intFirst As Integer = If(ShapeIndex >= 0, 2, 1)
            For i As Integer = 0 To dbfFields.Count - 1
                Dim v As Object = dbfFields(i).Value
                If TypeOf v Is String Then v = CStr(v).TrimEnd()
                r.Values(intFirst + i) = Coerce(intFirst + i, v)
            Next
            r.Geometry = g
            r.Oid = m_rows.Count
            r.Owner = m_rows
            r.RecordNo = intRecord
            m_rows.Add(r)
        End Sub

        Protected Sub SetDbfValues(ByVal dbfFields As DbfFieldCollection, ByVal r As RowData)
            Dim intFirst As Integer = If(ShapeIndex >= 0, 2, 1)
            For i As Integer = 0 To dbfFields.Count - 1
                Dim v As Object = r.Values(intFirst + i)
                Dim df As DbfField = dbfFields(i)
                If v Is Nothing OrElse TypeOf v Is DBNull Then
                    df.Value = Nothing
                ElseIf TypeOf df Is DbfCharacterField Then
                    Dim s As String = CStr(v)
                    If s.Length > df.Length Then s = s.Substring(0, df.Length)
                    df.Value = s
                ElseIf TypeOf df Is DbfNumericInt32Field Then
                    df.Value = CInt(v)
                ElseIf TypeOf df Is DbfNumericInt64Field Then
                    df.Value = CLng(v)
                ElseIf TypeOf df Is DbfDateField Then
                    df.Value = CDate(v)
                ElseIf TypeOf df Is DbfNumericDecimalField Then
                    df.Value = CDec(v)
                ElseIf TypeOf df Is DbfLogicalField Then
                    df.Value = CBool(v)
                Else
                    df.Value = CDbl(v)
                End If
            Next
        End Sub

        ''' <summary>A value as the field's type holds it: "" for blank text, 0 for blank numbers.</summary>
        Friend Function Coerce(ByVal intIndex As Integer, ByVal v As Object) As Object
            Dim f As IField = m_fields.Field(intIndex)
            Dim blnBlank As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case f.Type
                Case esriFieldType.esriFieldTypeString
                    If blnBlank Then Return ""
                    If TypeOf v Is Boolean Then Return If(CBool(v), "T", "F")
                    Return CStr(v)
                Case esriFieldType.esriFieldTypeSmallInteger
                    Return If(blnBlank, CShort(0), CShort(v))
                Case esriFieldType.esriFieldTypeInteger
                    Return If(blnBlank, 0, CInt(v))
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                    Return If(blnBlank, 0.0, CDbl(v))
                Case esriFieldType.esriFieldTypeDate
                    If blnBlank Then Return DBNull.Value
                    Return CDate(v)
            End Select
            Return v
        End Function

        '---------------------------------------------------------- rows

        Friend Function Holds(ByVal r As RowData) As Boolean
            Return r IsNot Nothing AndAlso r.Owner IsNot Nothing AndAlso r.Owner Is m_rows
        End Function

        ''' <summary>The stored rows that pass the filter (and are among ids when given).</summary>
        Friend Function MatchingRows(ByVal pFilter As IQueryFilter, ByVal ids As ICollection(Of Integer)) As List(Of RowData)
            FlushPending()
            Load()
            Dim filter As New RowFilter(pFilter, m_fields)
            Dim rows As New List(Of RowData)
            For Each r In m_rows
                If (ids Is Nothing OrElse ids.Contains(r.Oid)) AndAlso filter.Matches(r) Then rows.Add(r)
            Next
            Return rows
        End Function

        Friend Function OpenCursor(ByVal pFilter As IQueryFilter, ByVal blnUpdate As Boolean, ByVal ids As ICollection(Of Integer)) As Cursor
            Return New Cursor(Me, MatchingRows(pFilter, ids), blnUpdate, False)
        End Function

        Friend Function InsertData(ByVal pBuffer As Row, ByVal blnBuffered As Boolean) As Object
            Load()
            Dim r As RowData = pBuffer.Data.Copy()
            r.Geometry = pBuffer.CurrentGeometry()
            If r.Geometry IsNot Nothing Then r.Geometry = r.Geometry.Copy()
            r.Oid = NextOid()
            m_pending.Add(r)
            ' With buffering, the row waits in m_pending until Flush or until the table's next
            ' search, count or select; nothing writes it when the cursor is dropped. An ArcObjects
            ' insert cursor, by contrast, also flushes its buffer when it is released.
            If Not blnBuffered Then FlushPending()
            Return r.Oid
        End Function

        Private Function NextOid() As Integer
            Dim n As Integer = 0
            For Each r In m_rows
                n = Math.Max(n, r.Oid + 1)
            Next
            For Each r In m_pending
                n = Math.Max(n, r.Oid + 1)
            Next
            Return n
        End Function

        Friend Sub FlushPending()
            If m_pending.Count = 0 Then Exit Sub
            Load()
            For Each r In m_pending
                r.Owner = m_rows
            Next
            m_rows.AddRange(m_pending)
            m_pending.Clear()
            Save()
        End Sub

        Friend Sub StoreRow(ByVal pRow As Row)
            Load()
            Dim target As RowData = pRow.Source
            If Not Holds(target) Then Throw New COMException("The row is not stored in this table.")
            target.Values = DirectCast(pRow.Data.Values.Clone(), Object())
            ' Values alone go into their .dbf record; a shape that may have changed rewrites all.
            If Not pRow.ShapeTouched AndAlso PatchRecord(target, False) Then Exit Sub
            Dim g As Nts.Geometry = pRow.CurrentGeometry()
            target.Geometry = If(g Is Nothing, Nothing, g.Copy())
            Save()
        End Sub

        Friend Sub DeleteData(ByVal r As RowData)
            Load()
            If Not Holds(r) Then Throw New COMException("The row is not stored in this table.")
            m_rows.Remove(r)
            r.Owner = Nothing
            ' A standalone table marks the record deleted; a shapefile, whose records pair with
            ' its shapes, is written again.
            If ShapeIndex < 0 AndAlso PatchRecord(r, True) Then Exit Sub
            Save()
        End Sub

        '---------------------------------------------------------- ITable

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Load()
                Return m_fields
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements ITable.FindField
            Return Fields.FindField(Name)
        End Function

        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Load()
            Return New Row(Me, Nothing)
        End Function

        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Load()
            Return New Cursor(Me, Nothing, False, useBuffering)
        End Function

        ''' <summary>
        ''' Recycling is ignored, so each NextRow returns a new Row that holds its own copy of the
        ''' values. An ArcObjects recycling cursor hands back the same row object on every call,
        ''' refilled with the next row's values.
        ''' </summary>
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return OpenCursor(QueryFilter, False, Nothing)
        End Function

        Public Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            Return OpenCursor(QueryFilter, True, Nothing)
        End Function

        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return MatchingRows(QueryFilter, Nothing).Count
        End Function

        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, _
                ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
            ' The stub ignores selType, selOption and selectionContainer and always keeps every
            ' matching object id. In ArcObjects, the selection type chooses how the selection is
            ' held, and esriSelectionOptionOnlyOne keeps a single row.
            Dim sel As New SelectionSet(Me)
            For Each r In MatchingRows(QueryFilter, Nothing)
                sel.Add(r.Oid)
            Next
            Return sel
        End Function

        '---------------------------------------------------------- IDataset

        ''' <summary>The file name without its extension.</summary>
        Public Overridable ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return Path.GetFileNameWithoutExtension(m_path)
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return OwnerWorkspace
            End Get
        End Property

        ''' <summary>Only a feature class has a name object here.</summary>
        Public Overridable ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                ' In ArcObjects, IDataset.FullName on a table gives a TableName, whereas this stub
                ' throws NotSupportedException for anything that is not a feature class.
                Throw New NotSupportedException("A table has no name object in this stand-in.")
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function

        ''' <summary>Deletes the file and its companion files.</summary>
        Public Overridable Sub Delete() Implements IDataset.Delete
            ShapefileWorkspace.DeleteFiles(m_path)
            m_rows = Nothing
        End Sub

        ''' <summary>An envelope in the reference; empty for a missing or empty extent.</summary>
        Friend Shared Function EnvelopeOf(ByVal env As Nts.Envelope, ByVal pSR As ISpatialReference) As IEnvelope
            Dim pEnv As IEnvelope = New EnvelopeClass
            If env IsNot Nothing AndAlso Not env.IsNull Then pEnv.PutCoords(env.MinX, env.MinY, env.MaxX, env.MaxY)
            pEnv.SpatialReference = pSR
            Return pEnv
        End Function
    End Class

    ''' <summary>
    ''' A shapefile (Fields: FID, Shape, then the .dbf columns); its spatial reference comes from the
    ''' .prj beside it.
    ''' </summary>
    Public Class ShapefileFeatureClass
        Inherits ShapefileTable
        Implements IFeatureClass, IGeoDataset

        Private m_shapeType As esriGeometryType
        Private m_sr As ISpatialReference
        Private m_featureDataset As IFeatureDataset

        ''' <summary>Opens the shapefile at that .shp path (which may use "\").</summary>
        Public Sub New(ByVal strShpPath As String)
            MyBase.New(strShpPath)
        End Sub

        ''' <summary>Read from the .prj on first use.</summary>
        Friend Overrides ReadOnly Property SpatialReferenceOrNothing As ISpatialReference
            Get
                If m_sr Is Nothing Then m_sr = SpatialReferenceBridge.FromPrjFile(Path.ChangeExtension(m_path, ".prj"))
                Return m_sr
            End Get
        End Property

        Protected Overrides Function NewGeometryDef() As GeometryDef
            Return New PrjGeometryDef(Me)
        End Function

        ''' <summary>The Shape field's definition, whose reference comes from the .prj when asked for.</summary>
        Private Class PrjGeometryDef
            Inherits GeometryDef
            Private ReadOnly m_owner As ShapefileFeatureClass
            Public Sub New(ByVal pOwner As ShapefileFeatureClass)
                m_owner = pOwner
            End Sub
            ''' <summary>
            ''' Setting the reference does nothing here, and the getter always reads the owner's
            ''' .prj file. An ArcObjects IGeometryDefEdit keeps whatever spatial reference is
            ''' assigned to it.
            ''' </summary>
            Public Overrides Property SpatialReference As ISpatialReference
                Get
                    Return m_owner.SpatialReferenceOrNothing
                End Get
                Set(ByVal value As ISpatialReference)
                End Set
            End Property
        End Class

        Protected Overrides ReadOnly Property DbfPath As String
            Get
                Return Path.ChangeExtension(m_path, ".dbf")
            End Get
        End Property

        Protected Overrides Function StampFiles() As String()
            Return New String() {m_path, Path.ChangeExtension(m_path, ".dbf")}
        End Function

        Protected Overrides Sub ReadFile()
            ' Each stored shape is read as it is, rings and vertices kept; cleaning is left to Simplify.
            Dim options As New Shapefiles.Readers.ShapefileReaderOptions With {.GeometryBuilderMode = Shapefiles.Readers.GeometryBuilderMode.IgnoreInvalidShapes}
            Using reader = Shapefile.OpenRead(m_path, options)
                m_encoding = reader.Encoding
                m_shapeType = EsriType(reader.ShapeType)
                SetFields(reader.Fields, True, m_shapeType)
                Dim deleted As Boolean
                Dim intRecord As Integer = -1
                While reader.Read(deleted)
                    intRecord += 1
                    If deleted Then Continue While
                    Dim g As Nts.Geometry = reader.Geometry
                    If g IsNot Nothing AndAlso g.IsEmpty Then g = Nothing
                    AddRow(reader.Fields, g, intRecord)
                End While
            End Using
        End Sub

        Protected Overrides Sub WriteFile()
            Dim options As New Shapefiles.Writers.ShapefileWriterOptions(NtsType(m_shapeType), DbfFieldsFor(m_fields))
            If m_encoding IsNot Nothing Then options.Encoding = m_encoding
            Using writer = Shapefile.OpenWrite(m_path, options)
                For Each r In m_rows
                    SetDbfValues(writer.Fields, r)
                    writer.Geometry = If(r.Geometry, EmptyOf(m_shapeType))
                    writer.Write()
                Next
            End Using
        End Sub

        Friend Shared Function EsriType(ByVal t As ShpType) As esriGeometryType
            Select Case t
                Case ShpType.Point, ShpType.PointM, ShpType.PointZM
                    Return esriGeometryType.esriGeometryPoint
                Case ShpType.MultiPoint, ShpType.MultiPointM, ShpType.MultiPointZM
                    Return esriGeometryType.esriGeometryMultipoint
                Case ShpType.PolyLine, ShpType.PolyLineM, ShpType.PolyLineZM
                    Return esriGeometryType.esriGeometryPolyline
                Case ShpType.Polygon, ShpType.PolygonM, ShpType.PolygonZM
                    Return esriGeometryType.esriGeometryPolygon
            End Select
            Return esriGeometryType.esriGeometryAny
        End Function

        Friend Shared Function NtsType(ByVal t As esriGeometryType) As ShpType
            Select Case t
                Case esriGeometryType.esriGeometryPoint
                    Return ShpType.Point
                Case esriGeometryType.esriGeometryMultipoint
                    Return ShpType.MultiPoint
                Case esriGeometryType.esriGeometryPolyline
                    Return ShpType.PolyLine
                Case esriGeometryType.esriGeometryPolygon
                    Return ShpType.Polygon
            End Select
            Throw New COMException("A shapefile cannot hold this geometry type: " & t.ToString())
        End Function

        Private Shared Function EmptyOf(ByVal t As esriGeometryType) As Nts.Geometry
            Dim gf As Nts.GeometryFactory = Nts.GeometryFactory.Default
            Select Case t
                Case esriGeometryType.esriGeometryPoint
                    Return gf.CreatePoint()
                Case esriGeometryType.esriGeometryMultipoint
                    Return gf.CreateMultiPoint()
                Case esriGeometryType.esriGeometryPolyline
                    Return gf.CreateMultiLineString()
            End Select
            Return gf.CreateMultiPolygon()
        End Function

        '---------------------------------------------------------- IFeatureClass

        Public ReadOnly Property AliasName As String Implements IFeatureClass.AliasName
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Load()
                Return m_shapeType
            End Get
        End Property

        Private ReadOnly Property IFeatureClass_Fields As IFields Implements IFeatureClass.Fields
            Get
                Return Fields
            End Get
        End Property

        ''' <summary>Nothing for a shapefile; a geodatabase stand-in may set it.</summary>
        Public Property FeatureDataset As IFeatureDataset Implements IFeatureClass.FeatureDataset
            Get
                Return m_featureDataset
            End Get
            Set(ByVal value As IFeatureDataset)
                m_featureDataset = value
            End Set
        End Property

        Private Function IFeatureClass_FindField(ByVal Name As String) As Integer Implements IFeatureClass.FindField
            Return FindField(Name)
        End Function

        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return RowCount(QueryFilter)
        End Function

        Private Function IFeatureClass_Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return OpenCursor(QueryFilter, False, Nothing)
        End Function

        Private Function IFeatureClass_Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return OpenCursor(QueryFilter, True, Nothing)
        End Function

        Private Function IFeatureClass_Insert(ByVal useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return DirectCast(Insert(useBuffering), IFeatureCursor)
        End Function

        ''' <summary>Adds an empty feature to the file; Store writes its values and shape.</summary>
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim pBuffer As Row = DirectCast(CreateRowBuffer(), Row)
            InsertData(pBuffer, False)
            Return New Row(Me, m_rows(m_rows.Count - 1))
        End Function

        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return DirectCast(CreateRowBuffer(), IFeatureBuffer)
        End Function

        Private Function IFeatureClass_Select(ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, _
                ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return [Select](QueryFilter, selType, selOption, selectionContainer)
        End Function

        '---------------------------------------------------------- IGeoDataset

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialReferenceOrNothing
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Load()
                Dim env As New Nts.Envelope()
                For Each r In m_rows
                    If r.Geometry IsNot Nothing Then env.ExpandToInclude(r.Geometry.EnvelopeInternal)
                Next
                Return EnvelopeOf(env, SpatialReferenceOrNothing)
            End Get
        End Property

        ''' <summary>A FeatureClassName in its workspace (and feature dataset, when in one).</summary>
        Public Overrides ReadOnly Property FullName As IName
            Get
                Dim pName As New FeatureClassName With {.ShapeType = ShapeType}
                If FeatureDataset IsNot Nothing Then pName.FeatureDatasetName = CType(CType(FeatureDataset, IDataset).FullName, IDatasetName)
                Return OwnerWorkspace.NameFor(pName, Name)
            End Get
        End Property

        ''' <summary>Writes an empty shapefile with these fields (the Shape field's GeometryDef gives
        ''' the type and the .prj).</summary>
        Public Shared Shadows Function Create(ByVal strShpPath As String, ByVal pFields As IFields) As ShapefileFeatureClass
            strShpPath = ShapefileWorkspace.LocalPath(strShpPath)
            Dim pDef As IGeometryDef = Nothing
            For i As Integer = 0 To pFields.FieldCount - 1
                If pFields.Field(i) IsNot Nothing AndAlso pFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then pDef = pFields.Field(i).GeometryDef
            Next
            If pDef Is Nothing Then Throw New COMException("The fields hold no geometry field.")
            Dim options As New Shapefiles.Writers.ShapefileWriterOptions(NtsType(pDef.GeometryType), DbfFieldsFor(pFields))
            Using writer = Shapefile.OpenWrite(strShpPath, options)
            End Using
            Dim strPrj As String = Path.ChangeExtension(strShpPath, ".prj")
            Dim strWkt As String = ""
            If pDef.SpatialReference IsNot Nothing Then strWkt = SpatialReferenceBridge.ToWkt(pDef.SpatialReference)
            If strWkt <> "" Then File.WriteAllText(strPrj, strWkt) Else If File.Exists(strPrj) Then File.Delete(strPrj)
            Return New ShapefileFeatureClass(strShpPath)
        End Function
    End Class

    '================================================================ workspace and names

    ''' <summary>A list taken of the names given, handed out by the shared enumerator.</summary>
    Public Class EnumDatasetName
        Inherits EnumItems(Of IDatasetName)
        Implements IEnumDatasetName

        Public Sub New(ByVal names As IEnumerable(Of IDatasetName))
            MyBase.New(names.ToList())
        End Sub
    End Class

    ''' <summary>
    ''' What the workspaces here share: a path, a kind, a workspace name that opens them again
    ''' through their factory's ProgID, and names of their datasets.
    ''' </summary>
    Public MustInherit Class WorkspaceBase
        Implements IWorkspace

        Private ReadOnly m_path As String
        Private ReadOnly m_type As esriWorkspaceType
        Private ReadOnly m_progID As String

        Protected Sub New(ByVal strPath As String, ByVal wsType As esriWorkspaceType, ByVal strProgID As String)
            m_path = strPath
            m_type = wsType
            m_progID = strProgID
        End Sub

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_path
            End Get
        End Property

        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return m_type
            End Get
        End Property

        Public MustOverride ReadOnly Property DatasetNames(ByVal DatasetType As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames

        Friend Function MakeWorkspaceName() As IWorkspaceName
            Return New WorkspaceName With {.PathName = m_path, .WorkspaceFactoryProgID = m_progID}
        End Function

        ''' <summary>The name object given, named strName in this workspace.</summary>
        Friend Function NameFor(ByVal pName As DatasetNameBase, ByVal strName As String) As DatasetNameBase
            pName.Name = strName
            pName.WorkspaceName = MakeWorkspaceName()
            Return pName
        End Function

        ''' <summary>The names of the classes in a feature dataset, as a list taken now.</summary>
        Friend Overridable Function ClassNamesIn(ByVal strDataset As String) As IEnumDatasetName
            Throw New COMException("This workspace holds no feature datasets: " & strDataset)
        End Function
    End Class

    ''' <summary>A folder of shapefiles and standalone .dbf tables.</summary>
    Public Class ShapefileWorkspace
        Inherits WorkspaceBase
        Implements IFeatureWorkspace, IFeatureWorkspaceManage

        ''' <summary>Opens the folder (which may be written with "\").</summary>
        Public Sub New(ByVal strFolder As String)
            MyBase.New(FolderPath(strFolder), esriWorkspaceType.esriFileSystemWorkspace, DataSourcesFile.ShapefileWorkspaceFactory.ProgID)
        End Sub

        Private Shared Function FolderPath(ByVal strFolder As String) As String
            strFolder = LocalPath(strFolder)
            If strFolder.Length > 1 Then strFolder = strFolder.TrimEnd(Path.DirectorySeparatorChar)
            Return strFolder
        End Function

        ''' <summary>A path with "\" turned into this system's separator.</summary>
        Public Shared Function LocalPath(ByVal strPath As String) As String
            If strPath Is Nothing Then Return ""
            If Path.DirectorySeparatorChar <> "\"c Then strPath = strPath.Replace("\"c, Path.DirectorySeparatorChar)
            Return strPath
        End Function

        ''' <summary>The file in the folder with that name and extension, matched ignoring case, or "".</summary>
        Public Function FindFile(ByVal strName As String, ByVal strExt As String) As String
            If Not Directory.Exists(PathName) Then Return ""
            For Each f In Directory.GetFiles(PathName)
                If String.Equals(Path.GetFileName(f), strName & strExt, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return ""
        End Function

        Private Shared Function StripExt(ByVal strName As String, ByVal strExt As String) As String
            If strName.EndsWith(strExt, StringComparison.OrdinalIgnoreCase) Then Return strName.Substring(0, strName.Length - strExt.Length)
            Return strName
        End Function

        ''' <summary>Deletes a .dbf table, or a .shp shapefile with all its companion files.</summary>
        Friend Shared Sub DeleteFiles(ByVal strPath As String)
            Dim strFolder As String = Path.GetDirectoryName(strPath)
            Dim strBase As String = Path.GetFileNameWithoutExtension(strPath)
            Dim exts As String() = If(String.Equals(Path.GetExtension(strPath), ".shp", StringComparison.OrdinalIgnoreCase), _
                New String() {".shp", ".shx", ".dbf", ".prj", ".cpg", ".sbn", ".sbx", ".shp.xml"}, _
                New String() {".dbf", ".cpg", ".dbf.xml"})
            For Each f In Directory.GetFiles(strFolder)
                For Each e In exts
                    If String.Equals(Path.GetFileName(f), strBase & e, StringComparison.OrdinalIgnoreCase) Then File.Delete(f)
                Next
            Next
        End Sub

        ''' <summary>Shapefiles (esriDTFeatureClass) or .dbf files that are no shapefile's own
        ''' (esriDTTable), by name without extension; no feature datasets.</summary>
        Public Overrides ReadOnly Property DatasetNames(ByVal DatasetType As esriDatasetType) As IEnumDatasetName
            Get
                Dim names As New List(Of IDatasetName)
                If Directory.Exists(PathName) Then
                    Dim files As String() = Directory.GetFiles(PathName)
                    Array.Sort(files, StringComparer.OrdinalIgnoreCase)
                    Dim shps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each f In files
                        If Path.GetExtension(f).ToLowerInvariant() = ".shp" Then shps.Add(Path.GetFileNameWithoutExtension(f))
                    Next
                    For Each f In files
                        Dim strExt As String = Path.GetExtension(f).ToLowerInvariant()
                        Dim strName As String = Path.GetFileNameWithoutExtension(f)
                        If DatasetType = esriDatasetType.esriDTFeatureClass AndAlso strExt = ".shp" Then
                            names.Add(NameFor(New FeatureClassName, strName))
                        ElseIf DatasetType = esriDatasetType.esriDTTable AndAlso strExt = ".dbf" AndAlso Not shps.Contains(strName) Then
                            names.Add(NameFor(New TableName, strName))
                        End If
                    Next
                End If
                Return New EnumDatasetName(names)
            End Get
        End Property

        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim f As String = FindFile(StripExt(Name, ".shp"), ".shp")
            If f = "" Then Throw New COMException("The shapefile cannot be found: " & Name)
            Return New ShapefileFeatureClass(f)
        End Function

        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim f As String = FindFile(StripExt(Name, ".dbf"), ".dbf")
            If f = "" Then Throw New COMException("The table cannot be found: " & Name)
            Return New ShapefileTable(f)
        End Function

        Public Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Throw New COMException("A shapefile folder holds no feature datasets: " & Name)
        End Function

        ''' <summary>Writes an empty .dbf with the given fields (object id and shape fields left out).</summary>
        Public Function CreateTable(ByVal Name As String, ByVal pFields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Return ShapefileTable.Create(Path.Combine(PathName, StripExt(Name, ".dbf") & ".dbf"), pFields)
        End Function

        Public Function CreateFeatureClass(ByVal Name As String, ByVal pFields As IFields, ByVal CLSID As UID, _
                ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, _
                ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Return ShapefileFeatureClass.Create(Path.Combine(PathName, StripExt(Name, ".shp") & ".shp"), pFields)
        End Function

        Public Function CreateFeatureDataset(ByVal Name As String, ByVal pSR As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            Throw New COMException("A shapefile folder cannot hold feature datasets: " & Name)
        End Function

        ''' <summary>Deletes the named table (a TableName), or else the shapefile of that name when
        ''' there is one, else the table.</summary>
        Public Sub DeleteByName(ByVal aName As IDatasetName) Implements IFeatureWorkspaceManage.DeleteByName
            Dim blnShape As Boolean = Not TypeOf aName Is TableName AndAlso FindFile(aName.Name, ".shp") <> ""
            Dim f As String = FindFile(aName.Name, If(blnShape, ".shp", ".dbf"))
            If f = "" Then Throw New COMException("The dataset cannot be found: " & aName.Name)
            DeleteFiles(f)
        End Sub
    End Class

End Namespace

Namespace DataSourcesFile

    Public Class ShapefileWorkspaceFactory
        Implements Geodatabase.IWorkspaceFactory

        Public Const ProgID As String = "esriDataSourcesFile.ShapefileWorkspaceFactory"

        ''' <summary>The folder as a ShapefileWorkspace; an error when the folder is missing.</summary>
        Public Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As Geodatabase.IWorkspace Implements Geodatabase.IWorkspaceFactory.OpenFromFile
            Dim ws As New Geodatabase.ShapefileWorkspace(FileName)
            If Not System.IO.Directory.Exists(ws.PathName) Then Throw New COMException("The folder cannot be found: " & FileName)
            Return ws
        End Function

        ''' <summary>Makes the folder Name in WorkspaceDirectory and names it as a workspace.</summary>
        Public Function Create(ByVal WorkspaceDirectory As String, ByVal Name As String, _
                ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As Geodatabase.IWorkspaceName Implements Geodatabase.IWorkspaceFactory.Create
            Dim strFolder As String = System.IO.Path.Combine(Geodatabase.ShapefileWorkspace.LocalPath(WorkspaceDirectory), Name)
            System.IO.Directory.CreateDirectory(strFolder)
            Return New Geodatabase.ShapefileWorkspace(strFolder).MakeWorkspaceName()
        End Function
    End Class

    Public Class ShapefileWorkspaceFactoryClass
        Inherits ShapefileWorkspaceFactory
    End Class

End Namespace
