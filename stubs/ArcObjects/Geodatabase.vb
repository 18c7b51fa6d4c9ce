' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase, esriSystem, Geometry): tables backed by
' System.Data.DataTable, and a file geodatabase that is a folder of NAME.csv tables and of
' rasters written as NAME.asc, NAME.vat.csv and NAME.prj.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.esriSystem

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Class UID
        Public Property Value As Object
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Public Interface ISpatialReference
    End Interface

    ' A spatial reference is the text of a .prj file.
    Public Class SpatialReference
        Implements ISpatialReference

        Public ReadOnly Text As String

        Public Sub New(ByVal Text As String)
            Me.Text = Text
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger
        esriFieldTypeInteger
        esriFieldTypeSingle
        esriFieldTypeDouble
        esriFieldTypeString
        esriFieldTypeOID
    End Enum

    Public Interface IField
        Property Name As String
        Property Type As esriFieldType
        Property Length As Integer
    End Interface

    Public Interface IFieldEdit
        Inherits IField
    End Interface

    Public Class Field
        Implements IFieldEdit

        Public Property Name As String Implements IField.Name
        Public Property Type As esriFieldType Implements IField.Type
        Public Property Length As Integer Implements IField.Length
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Sub AddField(ByVal Field As IField)
    End Interface

    Public Class Fields
        Implements IFieldsEdit

        Private ReadOnly _List As New List(Of IField)

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return _List.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return _List(Index)
            End Get
        End Property

        ' Names match whatever their case; a missing name gives -1.
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            Return _List.FindIndex(Function(F) String.Equals(F.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(ByVal Field As IField) Implements IFieldsEdit.AddField
            _List.Add(Field)
        End Sub
    End Class

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Class QueryFilter
        Implements IQueryFilter

        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Interface IRow
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property OID As Integer
        Sub Store()
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function CreateRow() As IRow
        Sub AddField(ByVal Field As IField)
    End Interface

    Public Class Table
        Implements ITable

        Private ReadOnly _Fields As New Fields
        Private ReadOnly _Data As New DataTable With {.Locale = CultureInfo.InvariantCulture}
        Private ReadOnly _Path As String
        Private _LastOID As Integer = 0
        Friend OIDIndex As Integer = -1

        ' Path is the .csv file that the table is written to each time a row is stored, or Nothing.
        Public Sub New(ByVal Fields As IFields, Optional ByVal Path As String = Nothing)
            For i As Integer = 0 To Fields.FieldCount - 1
                AddField(Fields.Field(i))
            Next
            _Path = Path
        End Sub

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return _Fields
            End Get
        End Property

        Public Sub AddField(ByVal Field As IField) Implements ITable.AddField
            Dim T As Type = GetType(Integer)
            Select Case Field.Type
                Case esriFieldType.esriFieldTypeString
                    T = GetType(String)
                Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle
                    T = GetType(Double)
                Case esriFieldType.esriFieldTypeSmallInteger
                    T = GetType(Short)
                Case esriFieldType.esriFieldTypeOID
                    OIDIndex = _Data.Columns.Count
            End Select
            _Data.Columns.Add(Field.Name, T)
            _Fields.AddField(Field)
        End Sub

        ' The rows in the table's order. A file geodatabase takes "Field" as well as [Field];
        ' DataTable.Select takes only the latter, so double-quoted names outside '...' literals
        ' are bracketed first.
        Private Function Rows(ByVal QueryFilter As IQueryFilter) As DataRow()
            If QueryFilter Is Nothing Then Return _Data.Select()
            ' The clause is evaluated with DataTable.Select's expression syntax rather than the
            ' geodatabase's SQL. Functions a file geodatabase accepts but DataTable does not know,
            ' such as UPPER, throw here.
            Return _Data.Rows.Cast(Of DataRow).Intersect(_Data.Select(Regex.Replace(QueryFilter.WhereClause, "'[^']*'|""([^""]*)""", _
                Function(M) If(M.Groups(1).Success, "[" & M.Groups(1).Value & "]", M.Value)))).ToArray
        End Function

        ''' <summary>
        ''' Recycling is ignored, and every row is read when Search is called. Each NextRow gives
        ''' its own row object, whereas an ArcObjects recycling cursor reuses one row object, so a
        ''' row kept from it changes on the next call.
        ''' </summary>
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return New Cursor(From R In Rows(QueryFilter) Select New Row(Me, R))
        End Function

        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Rows(QueryFilter).Length
        End Function

        ' The row is in the table at once, numbered from 1 in the OID field.
        Public Function CreateRow() As IRow Implements ITable.CreateRow
            ' ArcObjects' CreateRow gives a row that reaches the table only when Store is called.
            ' Here the row is already counted by RowCount and returned by Search before Store, and
            ' Store only rewrites the CSV.
            Dim R As DataRow = _Data.NewRow
            _LastOID += 1
            If OIDIndex >= 0 Then R(OIDIndex) = _LastOID
            _Data.Rows.Add(R)
            Return New Row(Me, R)
        End Function

        Friend Sub Store()
            If _Path IsNot Nothing Then WriteCsv(_Path)
        End Sub

        Friend Sub WriteCsv(ByVal Path As String)
            Dim Lines As New List(Of String) From {String.Join(",", From C As DataColumn In _Data.Columns Select C.ColumnName)}
            For Each R As DataRow In _Data.Rows
                Lines.Add(String.Join(",", From V In R.ItemArray _
                    Select If(TypeOf V Is String, """" & CStr(V).Replace("""", """""") & """", Convert.ToString(V, CultureInfo.InvariantCulture))))
            Next
            File.WriteAllLines(Path, Lines)
        End Sub
    End Class

    Friend Class Row
        Implements IRow

        Private ReadOnly _Table As Table
        Friend ReadOnly Data As DataRow

        Friend Sub New(ByVal Table As Table, ByVal Data As DataRow)
            _Table = Table
            Me.Data = Data
        End Sub

        ' Values come back as Integer, Short, Double, String or DBNull.
        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
            Get
                Return Data(Index)
            End Get
            Set(ByVal V As Object)
                Data(Index) = If(V, DBNull.Value)
            End Set
        End Property

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return Data(_Table.OIDIndex)
            End Get
        End Property

        Public Sub Store() Implements IRow.Store
            _Table.Store()
        End Sub
    End Class

    Friend Class Cursor
        Implements ICursor

        Private ReadOnly _Rows As IEnumerator(Of Row)

        Friend Sub New(ByVal Rows As IEnumerable(Of Row))
            _Rows = Rows.ToList.GetEnumerator
        End Sub

        ' Nothing at the end.
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return If(_Rows.MoveNext, _Rows.Current, Nothing)
        End Function
    End Class

    Public Interface IDataStatistics
        Property Field As String
        Property Cursor As ICursor
        ReadOnly Property UniqueValues As IEnumerator
    End Interface

    Public Class DataStatistics
        Implements IDataStatistics

        Public Property Field As String Implements IDataStatistics.Field
        Public Property Cursor As ICursor Implements IDataStatistics.Cursor

        ' The distinct values of the field over the cursor, sorted, nulls left out.
        Public ReadOnly Property UniqueValues As IEnumerator Implements IDataStatistics.UniqueValues
            Get
                Dim Values As New List(Of Object)
                Dim R As Row = Cursor.NextRow
                While R IsNot Nothing
                    Dim V As Object = R.Data(Field)
                    If Not IsDBNull(V) AndAlso Not Values.Contains(V) Then Values.Add(V)
                    R = Cursor.NextRow
                End While
                Values.Sort()
                ' Current is Nothing once MoveNext has passed the last value.
                Values.Add(Nothing)
                Return Values.GetEnumerator
            End Get
        End Property
    End Class

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Interface IWorkspaceName
    End Interface

    Public Interface IFeatureWorkspace
        Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable
    End Interface

    Public Interface IWorkspaceFactory
        Function Create(ByVal ParentDirectory As String, ByVal Name As String, ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName
    End Interface

    ' A file geodatabase folder; it is also its own name, which opens to itself.
    Public Class Workspace
        Implements IWorkspace, IWorkspaceName, IName, IFeatureWorkspace

        Public ReadOnly PathName As String

        Public Sub New(ByVal PathName As String)
            Me.PathName = PathName
        End Sub

        Public Function Open() As Object Implements IName.Open
            Return Me
        End Function

        ''' <summary>
        ''' CLSID, EXTCLSID and ConfigKeyword are ignored. An existing NAME.csv is overwritten with
        ''' an empty table, whereas ArcObjects fails on a table name already in the workspace.
        ''' </summary>
        Public Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Dim T As New Table(Fields, Path.Combine(PathName, Name & ".csv"))
            T.Store()
            Return T
        End Function
    End Class

    <ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")>
    Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory

        ' Makes the folder ParentDirectory/Name.
        Public Function Create(ByVal ParentDirectory As String, ByVal Name As String, ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            ' ConnectionProperties and hWnd are ignored, and Directory.CreateDirectory reuses an
            ' existing folder without error, whereas ArcObjects' Create fails on an existing
            ' geodatabase. The folder holds CSV and ASCII grid files rather than a file
            ' geodatabase.
            Return New Workspace(Directory.CreateDirectory(Path.Combine(ParentDirectory, Name)).FullName)
        End Function
    End Class

End Namespace
