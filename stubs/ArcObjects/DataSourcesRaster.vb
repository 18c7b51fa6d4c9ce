' Stand-in for ArcObjects (ESRI.ArcGIS.DataSourcesRaster): a raster is a grid of cells with its
' band, its value attribute table (VAT) and its saving into a file geodatabase folder.
Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IRaster
    End Interface

    Public Interface IRasterBandCollection
        Function Item(ByVal Index As Integer) As IRasterBand
    End Interface

    Public Interface IRasterBand
        Sub HasStatistics(ByRef HasStatistics As Boolean)
        Sub ComputeStatsAndHist()
        Sub HasTable(ByRef HasTable As Boolean)
        ReadOnly Property AttributeTable As ITable
    End Interface

    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

    Public Interface ISaveAs
        Function SaveAs(ByVal Name As String, ByVal Location As IWorkspace, ByVal Format As String) As IRasterDataset
    End Interface

    ' Rows x Cols cells of CellSize, row 0 at the top, the grid's lower-left corner at (X0, Y0);
    ' NaN is NoData. A whole-number raster is its own single band, with a VAT of OBJECTID, Value
    ' and Count for each value it holds; a floating-point raster has no VAT.
    Public Class Raster
        Implements IRaster, IRasterBandCollection, IRasterBand, IRasterDataset, ISaveAs, IGeoDataset

        Public ReadOnly Rows, Cols As Integer
        Public ReadOnly X0, Y0, CellSize As Double
        Public ReadOnly IsInteger As Boolean
        Public ReadOnly Cells() As Double
        Private _VAT As Table

        Public Sub New(ByVal Rows As Integer, ByVal Cols As Integer, ByVal X0 As Double, ByVal Y0 As Double, ByVal CellSize As Double, _
                       ByVal IsInteger As Boolean, ByVal SpatialReference As ISpatialReference)
            Me.Rows = Rows
            Me.Cols = Cols
            Me.X0 = X0
            Me.Y0 = Y0
            Me.CellSize = CellSize
            Me.IsInteger = IsInteger
            Me.SpatialReference = SpatialReference
            Cells = New Double(Rows * Cols - 1) {}
        End Sub

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference

        ' The value of the cell that holds the point, NaN outside the grid.
        Public Function ValueAt(ByVal X As Double, ByVal Y As Double) As Double
            Dim C As Integer = Math.Floor((X - X0) / CellSize)
            Dim R As Integer = Rows - 1 - Math.Floor((Y - Y0) / CellSize)
            If C < 0 Or C >= Cols Or R < 0 Or R >= Rows Then Return Double.NaN
            Return Cells(R * Cols + C)
        End Function

        Public Function Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Return Me
        End Function

        Public Sub HasStatistics(ByRef HasStatistics As Boolean) Implements IRasterBand.HasStatistics
            HasStatistics = _VAT IsNot Nothing
        End Sub

        ' The histogram of a whole-number raster is its VAT.
        Public Sub ComputeStatsAndHist() Implements IRasterBand.ComputeStatsAndHist
            If Not IsInteger Then Exit Sub
            Dim F As New Fields
            F.AddField(New Field With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID})
            F.AddField(New Field With {.Name = "Value", .Type = esriFieldType.esriFieldTypeInteger})
            F.AddField(New Field With {.Name = "Count", .Type = esriFieldType.esriFieldTypeInteger})
            _VAT = New Table(F)
            For Each G In From V In Cells Where Not Double.IsNaN(V) Group By V Into Count() Order By V
                Dim R As IRow = _VAT.CreateRow
                R.Value(1) = G.V
                R.Value(2) = G.Count
            Next
        End Sub

        Public Sub HasTable(ByRef HasTable As Boolean) Implements IRasterBand.HasTable
            HasTable = IsInteger
        End Sub

        Public ReadOnly Property AttributeTable As ITable Implements IRasterBand.AttributeTable
            Get
                If _VAT Is Nothing Then ComputeStatsAndHist()
                Return _VAT
            End Get
        End Property

        ' Writes NAME.asc (an ESRI ASCII grid), NAME.vat.csv and NAME.prj into the workspace's folder.
        Public Function SaveAs(ByVal Name As String, ByVal Location As IWorkspace, ByVal Format As String) As IRasterDataset Implements ISaveAs.SaveAs
            Dim Base As String = Path.Combine(CType(Location, Workspace).PathName, Name)
            Dim Lines As New List(Of String) From {"ncols " & Cols, "nrows " & Rows, _
                "xllcorner " & X0.ToString("R", CultureInfo.InvariantCulture), "yllcorner " & Y0.ToString("R", CultureInfo.InvariantCulture), _
                "cellsize " & CellSize.ToString("R", CultureInfo.InvariantCulture), "NODATA_value -9999"}
            For R As Integer = 0 To Rows - 1
                Lines.Add(String.Join(" ", From V In Cells.Skip(R * Cols).Take(Cols) _
                    Select If(Double.IsNaN(V), "-9999", V.ToString("R", CultureInfo.InvariantCulture))))
            Next
            File.WriteAllLines(Base & ".asc", Lines)
            If IsInteger Then CType(AttributeTable, Table).WriteCsv(Base & ".vat.csv")
            If SpatialReference IsNot Nothing Then File.WriteAllText(Base & ".prj", CType(SpatialReference, SpatialReference).Text)
            Return Me
        End Function

        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return Me
        End Function
    End Class

End Namespace
