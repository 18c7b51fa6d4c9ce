' Stand-in for the ArcMap host. "ArcMap.exe FILE..." makes the application, its document and
' focus map, adds each FILE to the map and opens the Random Landscape tool on it:
' - NAME.asc, an ESRI ASCII grid, as a raster layer NAME; its VAT takes extra fields from
'   NAME.vat.csv (a Value column, then one column a field) and its spatial reference is the text
'   of NAME.prj, each where that file exists;
' - NAME.csv as a standalone table NAME, each field typed from its values.
' When the tool's window closes, it prints the map's layers as the table of contents shows them.
Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Module ArcMap

    Private Class ArcMapApplication
        Implements IApplication

        Public Property Document As IMxDocument Implements IApplication.Document
    End Class

    <STAThread>
    Public Sub Main(ByVal Files() As String)
        Dim App As IApplication = Load(Files)
        System.Windows.Forms.Application.Run(New GarriTro.frmRandomLandscape(App))
        Dim M As IMap = App.Document.FocusMap
        For i As Integer = 0 To M.LayerCount - 1
            Console.WriteLine(M.Layer(i).Name & vbTab & If(M.Layer(i).Visible, "visible", "hidden"))
        Next
    End Sub

    Public Function Load(ByVal Files() As String) As IApplication
        Dim M As New Map
        For Each F As String In Files
            Dim Name As String = Path.GetFileNameWithoutExtension(F)
            If Path.GetExtension(F).ToLower = ".asc" Then
                Dim RL As New RasterLayer With {.Name = Name, .Visible = True}
                RL.CreateFromRaster(ReadGrid(Path.ChangeExtension(F, Nothing)))
                M.AddLayer(RL)
            Else
                M.AddStandaloneTable(New StandaloneTable With {.Name = Name, .Table = ReadTable(F)})
            End If
        Next
        Return New ArcMapApplication With {.Document = New MxDocument With {.FocusMap = M}}
    End Function

    Private Function ReadGrid(ByVal Base As String) As Raster
        Dim Words() As String = File.ReadAllText(Base & ".asc").Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim Header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Dim i As Integer = 0
        While Char.IsLetter(Words(i)(0))
            Header(Words(i)) = Double.Parse(Words(i + 1), CultureInfo.InvariantCulture)
            i += 2
        End While
        Dim Values() As String = Words.Skip(i).ToArray
        Dim SR As SpatialReference = If(File.Exists(Base & ".prj"), New SpatialReference(File.ReadAllText(Base & ".prj")), Nothing)
        Dim R As New Raster(Header("nrows"), Header("ncols"), Header("xllcorner"), Header("yllcorner"), Header("cellsize"), _
                            Values.All(Function(V) Integer.TryParse(V, 0)), SR)
        For i = 0 To R.Cells.Length - 1
            R.Cells(i) = Double.Parse(Values(i), CultureInfo.InvariantCulture)
            If Header.ContainsKey("NODATA_value") AndAlso R.Cells(i) = Header("NODATA_value") Then R.Cells(i) = Double.NaN
        Next
        If File.Exists(Base & ".vat.csv") Then
            ' Each VAT row takes the fields of the .vat.csv row with its Value.
            Dim Extra As ITable = ReadTable(Base & ".vat.csv")
            Dim ByValue As New Dictionary(Of Double, IRow)
            Dim C As ICursor = Extra.Search(Nothing, False)
            Dim Row As IRow = C.NextRow
            While Row IsNot Nothing
                ByValue(Row.Value(0)) = Row
                Row = C.NextRow
            End While
            Dim VAT As ITable = R.AttributeTable
            Dim First As Integer = VAT.Fields.FieldCount
            For i = 1 To Extra.Fields.FieldCount - 1
                VAT.AddField(Extra.Fields.Field(i))
            Next
            C = VAT.Search(Nothing, False)
            Row = C.NextRow
            While Row IsNot Nothing
                If ByValue.ContainsKey(Row.Value(1)) Then
                    For i = 1 To Extra.Fields.FieldCount - 1
                        Row.Value(First + i - 1) = ByValue(Row.Value(1)).Value(i)
                    Next
                End If
                Row = C.NextRow
            End While
        End If
        Return R
    End Function

    ' Each field is typed from its values: all whole numbers Integer, all numbers Double, else String.
    Private Function ReadTable(ByVal F As String) As ITable
        Dim Lines As New List(Of String())
        Using P As New FileIO.TextFieldParser(F) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
            While Not P.EndOfData
                Lines.Add(P.ReadFields)
            End While
        End Using
        Dim Fields As New Fields
        For c As Integer = 0 To Lines(0).Length - 1
            Dim Col As Integer = c
            Dim Values = From L In Lines.Skip(1) Where L(Col) <> "" Select L(Col)
            Dim T As esriFieldType = esriFieldType.esriFieldTypeString
            If Values.All(Function(V) Integer.TryParse(V, 0)) Then
                T = esriFieldType.esriFieldTypeInteger
            ElseIf Values.All(Function(V) Double.TryParse(V, NumberStyles.Float, CultureInfo.InvariantCulture, 0)) Then
                T = esriFieldType.esriFieldTypeDouble
            End If
            Fields.AddField(New Field With {.Name = Lines(0)(c), .Type = T, .Length = 255})
        Next
        Dim Table As New Table(Fields)
        For Each L As String() In Lines.Skip(1)
            Dim Row As IRow = Table.CreateRow
            For c As Integer = 0 To L.Length - 1
                If L(c) <> "" Then Row.Value(c) = L(c)
            Next
        Next
        Return Table
    End Function

End Module
