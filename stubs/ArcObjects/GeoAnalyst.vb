' Stand-in for ArcObjects (ESRI.ArcGIS.GeoAnalyst): the analysis environment, random rasters,
' lookup by a VAT field, and map algebra computed cell by cell.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Enum esriRasterEnvSettingEnum
        esriRasterEnvValue
    End Enum

    Public Interface IRasterAnalysisEnvironment
        Sub SetExtent(ByVal EnvType As esriRasterEnvSettingEnum, Optional ByVal Extent As Object = Nothing)
        Sub SetCellSize(ByVal EnvType As esriRasterEnvSettingEnum, Optional ByVal CellSize As Object = Nothing)
        Property OutSpatialReference As ISpatialReference
        Property Mask As IRaster
    End Interface

    ' The output grid: the extent of one raster, the cell size of another, NoData outside the mask.
    Public MustInherit Class RasterAnalysis
        Implements IRasterAnalysisEnvironment

        Private _Extent, _CellSize As Raster

        ''' <summary>
        ''' EnvType is ignored, both here and in SetCellSize, and the object must be a stub Raster
        ''' or the assignment fails. ArcObjects also takes an envelope for the extent and a number
        ''' for the cell size, and it offers max-of and min-of settings besides a plain value.
        ''' </summary>
        Public Sub SetExtent(ByVal EnvType As esriRasterEnvSettingEnum, Optional ByVal Extent As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            _Extent = Extent
        End Sub

        Public Sub SetCellSize(ByVal EnvType As esriRasterEnvSettingEnum, Optional ByVal CellSize As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            _CellSize = CellSize
        End Sub

        ''' <summary>
        ''' This stub only stamps the reference on the output raster, so inputs in another spatial
        ''' reference are not projected, unlike ArcObjects analysis.
        ''' </summary>
        Public Property OutSpatialReference As ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference
        Public Property Mask As IRaster Implements IRasterAnalysisEnvironment.Mask

        ' Each cell takes Value at its center point.
        Protected Function MakeRaster(ByVal IsInteger As Boolean, ByVal Value As Func(Of Double, Double, Double)) As Raster
            Dim Size As Double = _CellSize.CellSize
            Dim R As New Raster(CInt(_Extent.Rows * _Extent.CellSize / Size), CInt(_Extent.Cols * _Extent.CellSize / Size), _
                                _Extent.X0, _Extent.Y0, Size, IsInteger, OutSpatialReference)
            For i As Integer = 0 To R.Cells.Length - 1
                Dim X As Double = R.X0 + (i Mod R.Cols + 0.5) * Size
                Dim Y As Double = R.Y0 + (R.Rows - i \ R.Cols - 0.5) * Size
                If Mask IsNot Nothing AndAlso Double.IsNaN(CType(Mask, Raster).ValueAt(X, Y)) Then
                    R.Cells(i) = Double.NaN
                Else
                    R.Cells(i) = Value(X, Y)
                End If
            Next
            Return R
        End Function
    End Class

    Public Interface IRasterMakerOp
        Function MakeRandom() As IRaster
    End Interface

    Public Class RasterMakerOp
        Inherits RasterAnalysis
        Implements IRasterMakerOp

        Private Shared ReadOnly _Random As New Random

        ' Uniform values in [0, 1), new on each call.
        Public Function MakeRandom() As IRaster Implements IRasterMakerOp.MakeRandom
            Return MakeRaster(False, Function(X, Y) _Random.NextDouble)
        End Function
    End Class

    Public Interface IReclassOp
        Function Lookup(ByVal Raster As IRaster, ByVal Field As String) As IRaster
    End Interface

    Public Class RasterReclassOp
        Implements IReclassOp

        ' Each cell takes the named VAT field's value for its own value; where the field holds
        ' strings, each distinct string is coded 1, 2, ... in sorted order. The output's VAT keeps
        ' the field, so that its values can be matched to the codes.
        Public Function Lookup(ByVal InRaster As IRaster, ByVal Field As String) As IRaster Implements IReclassOp.Lookup
            Dim R As Raster = InRaster
            Dim VAT As ITable = R.AttributeTable
            Dim FI As Integer = VAT.Fields.FindField(Field)
            Dim VI As Integer = VAT.Fields.FindField("Value")
            Dim ByValue As New Dictionary(Of Double, Object)
            Dim C As ICursor = VAT.Search(Nothing, False)
            Dim Row As IRow = C.NextRow
            While Row IsNot Nothing
                ByValue(Row.Value(VI)) = Row.Value(FI)
                Row = C.NextRow
            End While
            Dim Names As List(Of Object) = ByValue.Values.Where(Function(V) TypeOf V Is String).Distinct.OrderBy(Function(V) V).ToList

            ' This stub always makes the output whole-numbered, with a VAT, even when the
            ' looked-up field holds Double values. Spatial Analyst's Lookup gives a floating-point
            ' raster for a floating-point field.
            Dim Out As New Raster(R.Rows, R.Cols, R.X0, R.Y0, R.CellSize, True, R.SpatialReference)
            Dim ByCode As New Dictionary(Of Double, Object)
            For i As Integer = 0 To R.Cells.Length - 1
                Dim V As Object = If(Double.IsNaN(R.Cells(i)), DBNull.Value, ByValue(R.Cells(i)))
                If IsDBNull(V) Then
                    Out.Cells(i) = Double.NaN
                Else
                    Out.Cells(i) = If(TypeOf V Is String, Names.IndexOf(V) + 1, CDbl(V))
                    ByCode(Out.Cells(i)) = V
                End If
            Next

            Dim OutVAT As ITable = Out.AttributeTable
            If OutVAT.Fields.FindField(Field) = -1 Then
                OutVAT.AddField(VAT.Fields.Field(FI))
                C = OutVAT.Search(Nothing, False)
                Row = C.NextRow
                While Row IsNot Nothing
                    Row.Value(OutVAT.Fields.FindField(Field)) = ByCode(Row.Value(1))
                    Row = C.NextRow
                End While
            End If
            Return Out
        End Function
    End Class

    Public Interface IRasterModel
        Sub BindRaster(ByVal Raster As IRaster, ByVal Name As String)
        Property Script As String
        Sub Execute()
        Function BoundRaster(ByVal Name As String) As IRaster
    End Interface

    ' Map algebra. Execute reads "[Out] = expression" and binds the result, computed cell by cell
    ' on the analysis grid, as Out. NoData (NaN) in an operand gives NoData, but for IsNull.
    Public Class RasterModel
        Inherits RasterAnalysis
        Implements IRasterModel

        ' An expression: its value at a point, and whether it is whole-numbered.
        Private Class Term
            Public ReadOnly F As Func(Of Double, Double, Double)
            Public ReadOnly IsInteger As Boolean

            Public Sub New(ByVal F As Func(Of Double, Double, Double), ByVal IsInteger As Boolean)
                Me.F = F
                Me.IsInteger = IsInteger
            End Sub
        End Class

        ' Binary operators by level, loosest first.
        Private Shared ReadOnly Levels()() As String = {New String() {"AND"}, New String() {"==", "<", "<=", ">", ">="}, New String() {"*"}}
        Private Shared ReadOnly Tests As New Dictionary(Of String, Func(Of Double, Double, Boolean)) From {
            {"AND", Function(A, B) A <> 0 AndAlso B <> 0}, {"==", Function(A, B) A = B}, {"<", Function(A, B) A < B},
            {"<=", Function(A, B) A <= B}, {">", Function(A, B) A > B}, {">=", Function(A, B) A >= B}}

        Private ReadOnly _Bound As New Dictionary(Of String, Raster)(StringComparer.OrdinalIgnoreCase)
        Private _Tokens As List(Of String)
        Private _Pos As Integer

        Public Property Script As String Implements IRasterModel.Script

        Public Sub BindRaster(ByVal Raster As IRaster, ByVal Name As String) Implements IRasterModel.BindRaster
            _Bound(Name) = Raster
        End Sub

        Public Function BoundRaster(ByVal Name As String) As IRaster Implements IRasterModel.BoundRaster
            Return _Bound(Name)
        End Function

        ''' <summary>
        ''' This stub parses only a small part of the map algebra language: AND, the five
        ''' comparisons, *, unary minus, NOT, parentheses, IsNull, Int, Con, bound [names] and
        ''' numbers. Anything else, such as + or /, throws ArgumentException, while ArcObjects
        ''' accepts them.
        ''' </summary>
        Public Sub Execute() Implements IRasterModel.Execute
            ' Without multiline mode, "." stops at a line break, so a script here is a single
            ' statement and a second line makes the match fail. ArcObjects' RasterModel runs a
            ' script of several statements.
            Dim M As Match = Regex.Match(Script, "^\s*\[(\w+)\]\s*=(?!=)(.*)$")
            If Not M.Success Then Throw New ArgumentException("Map algebra: no ""[Out] = expression"" in " & Script)
            _Tokens = (From T As Match In Regex.Matches(M.Groups(2).Value, _
                "\[[^\]]*\]|(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?|[<>=]=|[A-Za-z]\w*|\S") Select T.Value).ToList
            _Pos = 0
            Dim E As Term = ParseLevel(0)
            If _Pos < _Tokens.Count Then Throw New ArgumentException("Map algebra: unexpected " & _Tokens(_Pos) & " in " & Script)
            _Bound(M.Groups(1).Value) = MakeRaster(E.IsInteger, E.F)
        End Sub

        Private Function Peek() As String
            Return If(_Pos < _Tokens.Count, _Tokens(_Pos).ToUpperInvariant, "")
        End Function

        Private Function Take(Optional ByVal Expected As String = Nothing) As String
            If _Pos >= _Tokens.Count OrElse (Expected IsNot Nothing AndAlso Peek() <> Expected) Then
                Throw New ArgumentException("Map algebra: expected " & If(Expected, "a term") & " at " & If(Peek() = "", "the end", Peek()) & " in " & Script)
            End If
            _Pos += 1
            Return _Tokens(_Pos - 1)
        End Function

        Private Function ParseLevel(ByVal Level As Integer) As Term
            If Level = Levels.Length Then Return ParseUnary()
            Dim A As Term = ParseLevel(Level + 1)
            While Levels(Level).Contains(Peek())
                A = Binary(A, Take().ToUpperInvariant, ParseLevel(Level + 1))
            End While
            Return A
        End Function

        Private Function ParseUnary() As Term
            Dim T As String = Take()
            Dim A, B, C As Term
            Select Case T.ToUpperInvariant
                Case "-"
                    A = ParseUnary()
                    Return Unary(A, Function(V) -V, A.IsInteger)
                Case "NOT"
                    Return Unary(ParseUnary(), Function(V) If(V = 0, 1, 0), True)
                Case "("
                    A = ParseLevel(0)
                    Take(")")
                    Return A
                Case "ISNULL", "INT"
                    Take("(")
                    A = ParseLevel(0)
                    Take(")")
                    If T.ToUpperInvariant = "INT" Then Return Unary(A, AddressOf Math.Truncate, True)
                    Return New Term(Function(X, Y) If(Double.IsNaN(A.F(X, Y)), 1, 0), True)
                Case "CON"
                    Take("(")
                    A = ParseLevel(0)
                    Take(",")
                    B = ParseLevel(0)
                    C = Nothing
                    If Peek() = "," Then
                        Take()
                        C = ParseLevel(0)
                    End If
                    Take(")")
                    Return Con(A, B, C)
            End Select
            Dim N As Double
            If T.StartsWith("[") Then
                Dim R As Raster = _Bound(T.Substring(1, T.Length - 2))
                Return New Term(AddressOf R.ValueAt, R.IsInteger)
            ElseIf Double.TryParse(T, NumberStyles.Float, CultureInfo.InvariantCulture, N) Then
                Return New Term(Function(X, Y) N, Not T.Contains(".") AndAlso Not T.ToUpperInvariant.Contains("E"))
            End If
            Throw New ArgumentException("Map algebra: unexpected " & T & " in " & Script)
        End Function

        Private Shared Function Unary(ByVal A As Term, ByVal Op As Func(Of Double, Double), ByVal IsInteger As Boolean) As Term
            Return New Term(Function(X, Y)
                                Dim V As Double = A.F(X, Y)
                                Return If(Double.IsNaN(V), V, Op(V))
                            End Function, IsInteger)
        End Function

        Private Shared Function Binary(ByVal A As Term, ByVal Op As String, ByVal B As Term) As Term
            If Op = "*" Then Return New Term(Function(X, Y) A.F(X, Y) * B.F(X, Y), A.IsInteger And B.IsInteger)
            Dim Test As Func(Of Double, Double, Boolean) = Tests(Op)
            Return New Term(Function(X, Y)
                                Dim P As Double = A.F(X, Y), Q As Double = B.F(X, Y)
                                If Double.IsNaN(P) Or Double.IsNaN(Q) Then Return Double.NaN
                                Return If(Test(P, Q), 1, 0)
                            End Function, True)
        End Function

        ' Where the condition is NoData, so is the result; where it is false and there is no else,
        ' the result is NoData.
        Private Shared Function Con(ByVal Condition As Term, ByVal ThenTerm As Term, ByVal ElseTerm As Term) As Term
            Return New Term(Function(X, Y)
                                Dim V As Double = Condition.F(X, Y)
                                If Double.IsNaN(V) Then Return V
                                If V <> 0 Then Return ThenTerm.F(X, Y)
                                Return If(ElseTerm Is Nothing, Double.NaN, ElseTerm.F(X, Y))
                            End Function, ThenTerm.IsInteger AndAlso (ElseTerm Is Nothing OrElse ElseTerm.IsInteger))
        End Function
    End Class

End Namespace
