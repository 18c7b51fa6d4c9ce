Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Each test opens the tool on a map loaded as ArcMap.exe loads it, from small data of its own,
' sets the controls as a user does and reads back what the tool shows and writes.
Public Class RandomLandscapeTests
    Implements IDisposable

    ''' <summary>
    ''' A new empty folder under the temp path, made when the test class is built and removed with
    ''' all its contents in Dispose; the map's data, the tool's output folder and each run's
    ''' RandomLandscape-N folder all live here.
    ''' </summary>
    Private ReadOnly _Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _App As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Not ReadOnly because SecondRunMakesTheNextFolder replaces it with a second form on the same
    ''' application.
    ''' </summary>
    Private _Form As GarriTro.frmRandomLandscape

    ' A 4 x 3 mask with one NoData cell and zones 1 North, 2 South and 3 East, which has no rows
    ' in the table; Forest has a row in North and in South; Sand has weight 0.
    Public Sub New()
        ' Cells are written top row first, so in reading order the grid is NoData, 1, 1, 2 / 1, 1,
        ' 2, 2 / 3, 3, 2, 2; Grid later returns them in that same order.
        File.WriteAllText(Path.Combine(_Dir, "zones.asc"), "ncols 4" & vbLf & "nrows 3" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                          "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "-9999 1 1 2" & vbLf & "1 1 2 2" & vbLf & "3 3 2 2" & vbLf)
        File.WriteAllText(Path.Combine(_Dir, "zones.vat.csv"), "Value,NAME" & vbLf & "1,North" & vbLf & "2,South" & vbLf & "3,East" & vbLf)
        File.WriteAllText(Path.Combine(_Dir, "zones.prj"), "PROJCS[""Test""]")
        ' Worked weights: without zones Forest takes the mean (1 + 3) / 2 = 2, so the total is 2 +
        ' 3 + 2 + 0 = 7; with zones North totals 1 + 3 = 4 and South 2 + 0 + 3 = 5.
        File.WriteAllText(Path.Combine(_Dir, "classes.csv"), "Zone,Class,Code,Weight" & vbLf & "North,Forest,1,1.0" & vbLf &
                          "North,Water,2,3.0" & vbLf & "South,Grass,3,2.0" & vbLf & "South,Sand,4,0" & vbLf & "South,Forest,5,3.0" & vbLf)
        _App = ArcMap.Load({Path.Combine(_Dir, "zones.asc"), Path.Combine(_Dir, "classes.csv")})
        OpenTool()
    End Sub

    Private Sub OpenTool()
        ' Built on the same _App each time, so a reopened tool sees the layers that earlier runs
        ' added to the map.
        _Form = New GarriTro.frmRandomLandscape(_App)
        _Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Form.Dispose()
        Directory.Delete(_Dir, True)
    End Sub

    Private Function Find(ByVal Name As String) As Object
        ' Searches nested containers and takes the first match; an unknown name throws. Returning
        ' Object lets callers set SelectedItem, Value or Text through late binding.
        Return _Form.Controls.Find(Name, True)(0)
    End Function

    Private Function Items(ByVal Name As String) As String
        ' A blank entry shows as an empty piece, so ",Code,Weight" means a blank first item and
        ' then two fields.
        Return String.Join(",", CType(Find(Name), ComboBox).Items.Cast(Of String))
    End Function

    ' Sets the inputs, clicks OK and gives back the RandomLandscape-N folder that the run made.
    Private Function RunTool(ByVal ZoneField As String, ByVal WeightField As String, Optional ByVal TableZoneField As String = "Zone",
                             Optional ByVal Iterations As Integer = 1) As String
        ' Folders from earlier runs are noted first, so the run's folder is the only new one;
        ' Single throws if a run makes none or more than one.
        Dim Existing As String() = Directory.GetDirectories(_Dir)
        Find("cboRaster").SelectedItem = "zones"
        Find("cboRasterZoneField").SelectedItem = ZoneField
        Find("cboTableZoneField").SelectedItem = TableZoneField
        Find("cboTableClassField").SelectedItem = "Class"
        Find("cboTableWeightField").SelectedItem = WeightField
        Find("NumericUpDown1").Value = Iterations
        Find("tbxDir").Text = _Dir
        Find("btnOK").PerformClick()
        Return Directory.GetDirectories(_Dir).Except(Existing).Single
    End Function

    Private Function Log() As String
        Return Find("tbxMsg").Text
    End Function

    Private Shared Function Grid(ByVal F As String) As String()
        ' The first 12 tokens are the six header lines of an ASCII grid, each a key and a value;
        ' what is left are the cell values in row order.
        Return File.ReadAllText(F).Split({" "c, vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Skip(12).ToArray
    End Function

    ' A table's rows by its first column (OID or OBJECTID), each row by field name.
    Private Shared Function Csv(ByVal F As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim Lines As String()() = File.ReadAllLines(F).Select(Function(L) L.Replace("""", "").Split(","c)).ToArray
        ' Zip pairs each header name with the value in the same column, so row "1,North,Forest"
        ' under "OID,Zone,Classification" becomes OID=1, Zone=North, Classification=Forest; a
        ' repeated first-column value makes ToDictionary throw.
        Return Lines.Skip(1).ToDictionary(Function(L) L(0), Function(L) Lines(0).Zip(L, Function(K, V) New With {K, V}).ToDictionary(Function(P) P.K, Function(P) P.V))
    End Function

    ' Each class's range in the Reclass table, as "Zone:Class From..To".
    Private Shared Function Ranges(ByVal Folder As String) As String
        ' A Zone column exists only in a zoned run, so only then is each range prefixed with its
        ' zone; rounding to 4 places gives 2/7 as 0.2857.
        Return String.Join(" ", From R In Csv(Path.Combine(Folder, "RandomLandscape.gdb", "Reclass.csv")).Values
                                Select If(R.ContainsKey("Zone"), R("Zone") & ":", "") & R("Classification") & " " &
                                       Math.Round(CDbl(R("Range_From")), 4) & ".." & Math.Round(CDbl(R("Range_To")), 4))
    End Function

    <Fact>
    Public Sub OpeningTheToolListsRasterLayersTablesAndFieldsByType()
        Assert.Equal("zones", Items("cboRaster"))
        Assert.Equal("classes", Items("cboTable"))
        ' The only table is selected on opening, so the table field lists are already filled.
        Assert.Equal(0, Find("cboTable").SelectedIndex)
        Assert.Equal("Zone,Class,Code", Items("cboTableZoneField"))
        Assert.Equal("Zone,Class,Code", Items("cboTableClassField"))
        ' Weight, the only decimal column, is offered only as a weight field, while Code, an
        ' integer column, fits all three lists.
        Assert.Equal(",Code,Weight", Items("cboTableWeightField"))
    End Sub

    <Fact>
    Public Sub ChoosingTheRasterFillsItsZoneFieldsAndTheBlankDisablesTheTableZoneField()
        Find("cboRaster").SelectedItem = "zones"
        ' The blank first item stands for running without zones.
        Assert.Equal(",Value,NAME", Items("cboRasterZoneField"))
        Find("cboRasterZoneField").SelectedItem = "NAME"
        Assert.True(Find("cboTableZoneField").Enabled)
        Find("cboRasterZoneField").SelectedItem = ""
        Assert.False(Find("cboTableZoneField").Enabled)
    End Sub

    <Fact>
    Public Sub OkIsEnabledOnlyWithEveryInputSet()
        ' OK needs the raster and an existing output folder; a blank zone field does not block it,
        ' but once a zone field is chosen, the table zone field must be chosen as well.
        Assert.False(Find("btnOK").Enabled)
        Find("cboRaster").SelectedItem = "zones"
        Assert.False(Find("btnOK").Enabled)
        Find("tbxDir").Text = _Dir
        Assert.True(Find("btnOK").Enabled)
        Find("tbxDir").Text = Path.Combine(_Dir, "missing")
        Assert.False(Find("btnOK").Enabled)
        Find("tbxDir").Text = _Dir
        Find("cboRasterZoneField").SelectedItem = "NAME"
        Assert.True(Find("btnOK").Enabled)
        Find("cboTableZoneField").SelectedIndex = -1
        Assert.False(Find("btnOK").Enabled)
    End Sub

    <Fact>
    Public Sub RunWithoutZonesWritesWeightedLandscapesTheirTablesAndTheLog()
        ' Under a locale that writes decimals with a comma.
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' The tool runs under a culture that writes decimals with a comma. The Finally restores
        ' the old culture before any output is parsed back.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim Folder As String
        Try
            Folder = RunTool("", "Weight", Iterations:=2)
        Finally
            Globalization.CultureInfo.CurrentCulture = Culture
        End Try
        Assert.Equal("RandomLandscape-1", Path.GetFileName(Folder))
        ' Forest weighs the mean of its two rows, 2, of a total of 7.
        Assert.Equal("Forest -1..-0.7143 Water -0.7143..-0.2857 Grass -0.2857..0", Ranges(Folder))
        Dim Classes = Csv(Path.Combine(Folder, "RandomLandscape.gdb", "Reclass.csv"))
        For i As Integer = 1 To 2
            Dim Out As String = Path.Combine(Folder, "RandomLandscape.gdb", "RandomLandscape_" & i)
            Dim Cells As String() = Grid(Out & ".asc")
            ' NoData stays NoData, and every other cell holds a first-column value of the Reclass
            ' table, which is how a cell is tied to its class.
            Assert.Equal("-9999", Cells(0))
            Assert.All(Cells.Skip(1), Sub(C) Assert.Contains(C, Classes.Keys))
            For Each Row In Csv(Out & ".vat.csv").Values
                Assert.Equal(Classes(Row("Value"))("Classification"), Row("CLASSIFICATION"))
            Next
            Assert.Equal("PROJCS[""Test""]", File.ReadAllText(Out & ".prj"))
            ' Output i is expected at layer index i, after the layer already at index 0, and is
            ' added hidden.
            Assert.Equal("RandomLandscape_" & i, _App.Document.FocusMap.Layer(i).Name)
            Assert.False(_App.Document.FocusMap.Layer(i).Visible)
        Next
        Dim Text As String = File.ReadAllText(Path.Combine(Folder, "log.txt"))
        Assert.Contains("Weight Field: Weight", Text)
        Assert.Contains("Iteration: 2 of 2", Text)
        Assert.Contains("Finished", Text)
        Assert.DoesNotContain("ERROR", Text)
        ' The text box and log.txt hold the same text once carriage returns and outer whitespace
        ' are dropped.
        Assert.Equal(Text.Replace(vbCr, "").Trim, Log().Replace(vbCr, "").Trim)
    End Sub

    <Fact>
    Public Sub RunWithZonesDrawsEachCellFromItsOwnZonesClasses()
        Dim Folder As String = RunTool("NAME", "Weight")
        Dim GDB As String = Path.Combine(Folder, "RandomLandscape.gdb")
        ' North: Forest 1/4 gives -1..-0.75 and Water 3/4 the rest. South: Grass 2/5 gives
        ' -1..-0.6, Forest 3/5 the rest, and Sand at weight 0 gets no range.
        Assert.Equal("North:Forest -1..-0.75 North:Water -0.75..0 South:Grass -1..-0.6 South:Forest -0.6..0", Ranges(Folder))
        Assert.True(File.Exists(Path.Combine(GDB, "Mask_Zones.asc")))
        Assert.Contains("Warning: zone without matching records in Random Class Table: East", Log())
        Dim Classes = Csv(Path.Combine(GDB, "Reclass.csv"))
        ' The NoData cell and both East cells expect an empty zone, meaning NoData, since East has
        ' no classes to draw from.
        Dim Zones As String() = {"", "North", "North", "South", "North", "North", "South", "South", "", "", "South", "South"}
        Dim Cells As String() = Grid(Path.Combine(GDB, "RandomLandscape_1.asc"))
        For i As Integer = 0 To Cells.Length - 1
            Assert.Equal(Zones(i), If(Cells(i) = "-9999", "", Classes(Cells(i))("Zone")))
        Next
        For Each Row In Csv(Path.Combine(GDB, "RandomLandscape_1.vat.csv")).Values
            Assert.Equal(Classes(Row("Value"))("Zone"), Row("ZONE"))
            ' The symbol joins zone and class with a space, e.g. "South Grass".
            Assert.Equal(Row("ZONE") & " " & Row("CLASSIFICATION"), Row("SYMBOL"))
        Next
        Assert.DoesNotContain("ERROR", Log())
    End Sub

    <Fact>
    Public Sub FailingStepLogsErrorWithItsMethod()
        ' NAME zones are matched against the numeric Code column with no weight field. The run
        ' still makes its folder, and the error names the failing method in both the text box and
        ' log.txt.
        Dim Folder As String = RunTool("NAME", "", "Code")
        Assert.Contains("ERROR" & vbCrLf & "Method:  GetSATCursor", Log())
        Assert.Contains("Method:  GetSATCursor", File.ReadAllText(Path.Combine(Folder, "log.txt")))
    End Sub

    <Fact>
    Public Sub UnweightedClassesShareTheRangeEquallyWeightZeroIncluded()
        ' Without weights each of the four distinct classes gets 1/4 of -1..0, Sand included and
        ' Forest only once, in order of first appearance.
        Assert.Equal("Forest -1..-0.75 Water -0.75..-0.5 Grass -0.5..-0.25 Sand -0.25..0", Ranges(RunTool("", "")))
    End Sub

    <Fact>
    Public Sub SecondRunMakesTheNextFolder()
        RunTool("", "")
        _Form.Dispose()
        OpenTool()
        ' RandomLandscape-1 is already in the folder, so the reopened tool numbers its run 2.
        Assert.Equal("RandomLandscape-2", Path.GetFileName(RunTool("", "")))
    End Sub

End Class
