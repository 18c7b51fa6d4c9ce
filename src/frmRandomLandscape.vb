' Builds random landscape rasters inside a mask raster from the map, assigning classes from a
' standalone table, optionally per zone and weighted. The UI handlers fill the combo boxes, and
' IsOK enables OK once a raster, table, class field and existing folder are chosen. Run makes a
' numbered folder, a log file and a geodatabase, can turn the mask into a zone raster, and fills a
' Reclass table of ranges between -1 and 0 per zone and class. Each iteration maps a negated
' random raster onto Reclass IDs with chained map algebra. GetRasterVAT, GetSAT and
' SATRequiresBrackets must run before CalcReclassTable.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports System.IO
Imports System.Runtime.InteropServices

Public Class frmRandomLandscape

    ''' <summary>
    ''' Host application handed to the constructor; its document and focus map are read once there.
    ''' </summary>
    Private _App As IApplication = Nothing
    Private _Doc As IMxDocument = Nothing
    Private _Map As IMap = Nothing
    ''' <summary>
    ''' Built on the document in the constructor; the form only uses it to fill cboRaster with
    ''' layers and to fetch the layer at a combo index.
    ''' </summary>
    Private _TOC As TelnoTia = Nothing
    ''' <summary>
    ''' Set from the chosen layer; when a zone field is used, Run replaces it with the lookup raster
    ''' saved as Mask_Zones, and every later model step takes its extent, cell size and mask from
    ''' it.
    ''' </summary>
    Private _ZoneR As IRaster = Nothing 'mask/zone raster
    ''' <summary>
    ''' Rebuilt by CreateRandomRaster on every iteration and read by ReclassifyRandomRaster as the
    ''' first input of its chain of expressions.
    ''' </summary>
    Private _RndR As IRaster = Nothing 'random raster
    ''' <summary>
    ''' Both this environment view and _RM are replaced by ResetMAO before each script runs, so
    ''' raster bindings and masks never carry over from one script to the next.
    ''' </summary>
    Private _RM_RAE As IRasterAnalysisEnvironment = Nothing
    Private _RM As IRasterModel = New RasterModel
    Private _MessageStream As FileStream = Nothing
    Private _MessageStreamWriter As StreamWriter = Nothing
    ''' <summary>
    ''' Set when Run starts so that IsOK, which fires when Run rewrites tbxDir, leaves the OK button
    ''' disabled.
    ''' </summary>
    Private _Running As Boolean
    ''' <summary>
    ''' File geodatabase created once per run; the Reclass table and every saved raster are written
    ''' here.
    ''' </summary>
    Private _WS As IWorkspace
    ''' <summary>
    ''' Standalone table selected in cboTable, refreshed by GetSAT.
    ''' </summary>
    Private _SAT As ITable
    ''' <summary>
    ''' Spatial reference of the selected layer, applied to every model and random raster output.
    ''' </summary>
    Private _SR As ISpatialReference
    ''' <summary>
    ''' Table of ID, zone, class and range rows, built once per run and reused by every iteration.
    ''' </summary>
    Private _ReclassT As ITable
    ''' <summary>
    ''' Attribute table of _ZoneR; stays Nothing when the raster has none.
    ''' </summary>
    Private _VAT As ITable
    ''' <summary>
    ''' True when where clauses on the table must wrap field names in square brackets instead of
    ''' double quotes; decided by SATRequiresBrackets.
    ''' </summary>
    Private _RequiresBrackets As Boolean

    ''' <summary>
    ''' Any setup exception is swallowed, leaving the fields assigned after the failing step as
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal theApplication As IApplication)
        _Running = False
        _WS = Nothing
        _SAT = Nothing
        _SR = Nothing
        _ReclassT = Nothing
        _VAT = Nothing
        _RequiresBrackets = False

        Try
            ' This call is required by the Windows Form Designer.
            Me.InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _App = theApplication

            _Doc = _App.Document
            _Map = _Doc.FocusMap

            _TOC = New TelnoTia(_Doc, False, False, False, False, True)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reloads the raster layer list without selecting an entry, so cboRaster_SelectedIndexChanged
    ''' only fires once the user picks a layer.
    ''' </summary>
    Private Sub PopRasterCombo()
        Try
            Me.cboRaster.Items.Clear()

            _TOC.PopulateComboWithLayers(Me.cboRaster)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lists the zone raster's attribute table fields usable as zones: string, long and short
    ''' integer fields, minus rowid, OBJECTID and COUNT in any letter case. A blank entry goes first
    ''' and is selected by default; that blank is how "no zone" is represented, since every later
    ''' check tests cboRasterZoneField.Text against an empty string.
    ''' </summary>
    Private Sub PopRasterFieldCombo()
        Try
            Me.cboRasterZoneField.Items.Clear()
            If _ZoneR IsNot Nothing Then
                'Add "rowid" and "count" to skip sets.
                'populate with usable field names from appropriate raster VAT
                GetRasterVAT(_ZoneR, _VAT)
                Dim skips = New String() {"rowid", "OBJECTID", "COUNT"}
                Dim FieldTypes = New esriFieldType() {esriFieldType.esriFieldTypeString, _
                                                      esriFieldType.esriFieldTypeInteger, _
                                                      esriFieldType.esriFieldTypeSmallInteger}
                ' If the raster has no attribute table, _VAT is Nothing, reading its fields throws
                ' inside PopulateComboWithTableFields, and the combo keeps only the blank entry.
                PopulateComboWithTableFields(Me.cboRasterZoneField, _VAT, FieldTypes, skips, New String() {""})

                If Me.cboRasterZoneField.Items.Count > 0 Then Me.cboRasterZoneField.SelectedIndex = 0

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive membership test used for the skip lists; an element or Name that is Nothing
    ''' makes the comparison throw, which is logged and reported as not found.
    ''' </summary>
    Private Function StringArrayContainsValue(ByVal Arr() As String, ByVal Name As String) As Boolean
        Dim S As String = Nothing
        Try
            If Arr.Length = 0 Then Return False
            For Each S In Arr
                If S.ToLower = Name.ToLower Then Return True
            Next

            Return False

        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    Private Function RightFieldType(ByVal FieldTypes() As esriFieldType, ByVal T As esriFieldType) As Boolean
        'if any of the types in the FieldTypes array matches any of the actual field types, we return true.
        Dim FType As esriFieldType = Nothing
        Try
            ' An empty type list matches nothing, so no field would be listed.
            If FieldTypes.Length = 0 Then Return False

            For Each FType In FieldTypes
                If FType = T Then Return True
            Next

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills CBO with the fixed AddValues first, then with each field of T whose type is in
    ''' FieldTypes and whose name is not in SkipFields, in table field order. Example: AddValues
    ''' {""} with fields OBJECTID, Name (string) and Area (double) and types string and integer
    ''' yields "", then Name. Any exception, such as T being Nothing, stops filling and keeps what
    ''' was already added.
    ''' </summary>
    Private Sub PopulateComboWithTableFields(ByRef CBO As ComboBox, ByVal T As ITable, ByVal FieldTypes() As esriFieldType, ByVal SkipFields() As String, Optional ByVal AddValues() As String = Nothing)
        'populate with usable field names from appropriate table
        Dim i As Integer
        Try
            CBO.Items.Clear()

            If AddValues IsNot Nothing Then
                If AddValues.Length > 0 Then
                    For i = 0 To AddValues.Length - 1
                        CBO.Items.Add(AddValues(i))
                    Next
                End If
            End If

            Dim F As IField = Nothing
            Dim FName As String
            Dim FIsOK As Boolean
            For i = 0 To T.Fields.FieldCount - 1
                F = T.Fields.Field(i)
                FName = F.Name
                FIsOK = RightFieldType(FieldTypes, F.Type)
                If FIsOK Then
                    If Not StringArrayContainsValue(SkipFields, FName) Then
                        CBO.Items.Add(FName)
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ' Determine if all data inputs are valid and set OK=True
    Private Sub IsOK()
        Try
            Dim OK As Boolean = False
            ' Requires a raster, a table, a class field and an existing output folder; the weight
            ' field is optional because its blank entry stands for unweighted.
            OK = (Me.cboRaster.SelectedIndex > -1) And _
                (Me.cboTable.SelectedIndex > -1) And _
                (Me.cboTableClassField.SelectedIndex > -1) And _
                IO.Directory.Exists(Me.tbxDir.Text)

            'if an optional zone is selected in the raster, require a zone field in the table
            If (Me.cboRasterZoneField.Text <> "") And (Me.cboTableZoneField.SelectedIndex = -1) Then OK = False

            ' While Run is active the button is left as Run set it, so control changes during a
            ' run cannot re-enable it.
            If _Running = False Then Me.btnOK.Enabled = OK

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lists the map's standalone tables by name in collection order, which GetSAT relies on to map
    ''' the combo index back to a table. Selecting index 0 raises cboTable_SelectedIndexChanged,
    ''' which fills the three table field combos; with no tables the field combos stay empty and
    ''' IsOK keeps OK disabled.
    ''' </summary>
    Private Sub PopAssignmentTable()
        Dim i As Integer
        Try
            Me.cboTable.Items.Clear()
            Me.cboTableZoneField.Items.Clear()
            Me.cboTableClassField.Items.Clear()
            Me.cboTableWeightField.Items.Clear()

            ' The focus map is used through its standalone table collection interface.
            Dim SC As IStandaloneTableCollection = _Map
            If SC.StandaloneTableCount <= 0 Then Exit Sub

            For i = 0 To SC.StandaloneTableCount - 1
                Me.cboTable.Items.Add(SC.StandaloneTable(i).Name)
            Next

            Me.cboTable.SelectedIndex = 0

        Catch ex As Exception

        End Try
    End Sub

#Region "UI Interactions"
    ''' <summary>
    ''' Only the raster and table lists are filled here; the field combos follow from their
    ''' SelectedIndexChanged handlers.
    ''' </summary>
    Private Sub frmRandomLandscape_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            PopRasterCombo()

            PopAssignmentTable()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the chosen layer's spatial reference and raster, then rebuilds the zone field list
    ''' from that raster's attribute table. The combo index is passed straight to _TOC.GetLayer.
    ''' </summary>
    Private Sub cboRaster_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboRaster.SelectedIndexChanged
        Try
            Dim RL As IRasterLayer = _TOC.GetLayer(Me.cboRaster.SelectedIndex)
            _SR = CType(RL, IGeoDataset).SpatialReference
            _ZoneR = RL.Raster
            PopRasterFieldCombo()

            IsOK()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enables the table zone field controls only when a non-blank raster zone field is chosen; the
    ''' blank entry or no selection greys them out. IsOK is rerun because the zone choice changes
    ''' which fields are required.
    ''' </summary>
    Private Sub cboRasterZoneField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboRasterZoneField.SelectedIndexChanged
        Try
            If Me.cboRasterZoneField.SelectedIndex > -1 Then
                If Me.cboRasterZoneField.Text <> "" Then
                    Me.lblTableZoneField.Enabled = True
                    Me.lblTableZoneField.ForeColor = System.Drawing.SystemColors.ControlText
                    Me.cboTableZoneField.Enabled = True
                Else
                    Me.lblTableZoneField.Enabled = False
                    Me.lblTableZoneField.ForeColor = System.Drawing.SystemColors.InactiveCaptionText
                    Me.cboTableZoneField.Enabled = False
                End If
            Else
                Me.lblTableZoneField.Enabled = False
                Me.lblTableZoneField.ForeColor = System.Drawing.SystemColors.InactiveCaptionText
                Me.cboTableZoneField.Enabled = False
            End If
            IsOK()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the standalone table at the cboTable index and caches it in _SAT; an index past the
    ''' table count, or any failure, gives Nothing. _SAT is cleared first so a previous table is not
    ''' kept when no table is found.
    ''' </summary>
    Private Function GetSAT() As ITable
        Try
            _SAT = Nothing
            Dim SAT As ITable = Nothing
            Dim SC As IStandaloneTableCollection = _Map
            ' Example: with 3 tables, index 2 passes the test (3 >= 3) and index 3 does not.
            If SC.StandaloneTableCount >= (Me.cboTable.SelectedIndex + 1) Then
                Dim ST As IStandaloneTable = SC.StandaloneTable(Me.cboTable.SelectedIndex)
                SAT = ST.Table
            End If
            _SAT = SAT
            Return SAT

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Refills the table field combos from the newly selected table. Zone and class accept string
    ''' or integer fields and start on the first field; the weight combo also accepts floating point
    ''' fields, and its blank first entry, selected by default, means unweighted.
    ''' </summary>
    Private Sub cboTable_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTable.SelectedIndexChanged
        Try
            If Me.cboTable.SelectedIndex = -1 Then
                IsOK()
                Exit Sub
            End If

            Dim SAT As ITable = GetSAT()
            Dim FieldTypes() As esriFieldType
            ' Unlike the raster list, COUNT is not skipped here, so a table field named COUNT can
            ' be chosen.
            Dim SkipFields() As String = New String() {"rowid", "OBJECTID"}
            FieldTypes = {esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger}
            'populate zone field
            PopulateComboWithTableFields(Me.cboTableZoneField, SAT, FieldTypes, SkipFields)
            If Me.cboTableZoneField.Items.Count > 0 Then Me.cboTableZoneField.SelectedIndex = 0
            'populate class field
            PopulateComboWithTableFields(Me.cboTableClassField, SAT, FieldTypes, SkipFields)
            If Me.cboTableClassField.Items.Count > 0 Then Me.cboTableClassField.SelectedIndex = 0

            'populate weight field
            FieldTypes = {esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger, _
                          esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle}
            PopulateComboWithTableFields(Me.cboTableWeightField, SAT, FieldTypes, SkipFields, New String() {""})
            If Me.cboTableWeightField.Items.Count > 0 Then Me.cboTableWeightField.SelectedIndex = 0

            IsOK()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each table field choice only rechecks whether OK can be enabled.
    ''' </summary>
    Private Sub cboTableZoneField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTableZoneField.SelectedIndexChanged
        Try
            IsOK()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cboTableClassField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTableClassField.SelectedIndexChanged
        Try
            IsOK()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cboTableWeightField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTableWeightField.SelectedIndexChanged
        Try
            IsOK()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Editing the folder path revalidates it, since IsOK tests Directory.Exists on the text.
    ''' </summary>
    Private Sub tbxDir_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxDir.TextChanged
        Try
            IsOK()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The path is cleared before the dialog opens, so cancelling leaves it empty and OK disabled.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Try
            Dim DR As DialogResult = DialogResult.Cancel
            Me.tbxDir.Text = ""
            DR = Me.FBD.ShowDialog()
            If DR = DialogResult.OK Then Me.tbxDir.Text = Me.FBD.SelectedPath
            IsOK()
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Creates the first free subfolder RandomLandscape-N under the chosen directory and returns
    ''' its path. Example: if RandomLandscape-1 and RandomLandscape-2 exist, it creates and returns
    ''' the path ending RandomLandscape-3. On failure it logs and returns an empty string, which
    ''' makes Run stop before anything else is written.
    ''' </summary>
    Private Function UniqueFolder() As String
        Dim i As Long
        Dim Prefix As String = "RandomLandscape-"
        Try
            i = 1
            While (IO.Directory.Exists(Me.tbxDir.Text & "\" & Prefix & i))
                i += 1
            End While
            IO.Directory.CreateDirectory(Me.tbxDir.Text & "\" & Prefix & i)
            Return Me.tbxDir.Text & "\" & Prefix & i
        Catch ex As Exception
            LogError(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Creates a file geodatabase named DBName.gdb inside Path through a factory made from its
    ''' ProgID, then opens it through its name object. Failures are logged and give Nothing.
    ''' </summary>
    Private Function CreateGeoDBWorkspace(ByVal Path As String, ByVal DBName As String) As IWorkspace
        Try
            Dim WSF As IWorkspaceFactory = CreateObject("esriDataSourcesGDB.FileGDBWorkspaceFactory")
            Dim WSN As IWorkspaceName = WSF.Create(Path, DBName & ".gdb", Nothing, 0)
            Dim N As IName = WSN
            Dim WS As IWorkspace = N.Open()
            Return WS
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an enumerator over the distinct values of field FN in T and adds the number of
    ''' distinct values to Count, so callers pass Count in as 0. The first enumerator is consumed
    ''' only for counting, stopping when Current becomes Nothing, so a second one is built from a
    ''' fresh cursor and returned before its first MoveNext; callers must call MoveNext before
    ''' reading Current.
    ''' </summary>
    Public Function UniqueValuesTable(ByVal T As ITable, ByVal FN As String, ByRef Count As Integer) As System.Collections.IEnumerator
        Dim CurUNIQUERow As Object
        Try
            Dim C As ICursor = T.Search(Nothing, False)

            Dim DS As IDataStatistics = New DataStatistics
            DS.Field = FN
            DS.Cursor = C

            Dim E As System.Collections.IEnumerator = DS.UniqueValues
            If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)
            E.MoveNext()
            CurUNIQUERow = E.Current

            While CurUNIQUERow IsNot Nothing
                Count = Count + 1
                E.MoveNext()
                CurUNIQUERow = E.Current
            End While

            C = T.Search(Nothing, False)
            DS = New DataStatistics
            DS.Field = FN
            DS.Cursor = C

            E = DS.UniqueValues
            If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)

            Return E
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

#Region "Raster Utilities"
    ''' <summary>
    ''' Only the first band is used; every raster here is treated as single-band.
    ''' </summary>
    Private Function GetRasterBand(ByVal R As IRaster) As IRasterBand
        Try
            Dim RBC As IRasterBandCollection = R
            Dim RB As IRasterBand = RBC.Item(0)

            Return RB
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets T to the first band's attribute table, or leaves it Nothing when the band has none or
    ''' an error occurs. Statistics and a histogram are computed first when the band lacks them.
    ''' </summary>
    Private Sub GetRasterVAT(ByVal R As IRaster, ByRef T As ITable)
        Try
            T = Nothing

            Dim RB As IRasterBand = GetRasterBand(R)
            Dim HasStats As Boolean = False
            RB.HasStatistics(HasStats)
            If Not HasStats Then RB.ComputeStatsAndHist()

            Dim HasTable As Boolean = False
            RB.HasTable(HasTable)
            If HasTable Then
                T = RB.AttributeTable
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the shared raster model with a new one whose extent and cell size match R and whose
    ''' output uses the selected layer's spatial reference. ExecuteModel calls this before every
    ''' script, so the bindings and mask of the previous script are dropped.
    ''' </summary>
    Private Sub ResetMAO(ByVal R As IRaster)
        Try
            _RM = New RasterModel
            _RM_RAE = _RM
            _RM_RAE.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, R)
            _RM_RAE.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, R)
            _RM_RAE.OutSpatialReference = _SR
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs the whole job once: log the inputs, create the geodatabase, optionally convert the mask
    ''' to a zone raster, build and fill the Reclass table, then produce NumericUpDown1 landscapes.
    ''' Any exception stops the remaining iterations, is written to the message box and log, and
    ''' closes the log file; rasters already saved stay in the geodatabase.
    ''' </summary>
    Private Sub Run()
        Dim MsgPrefix As String
        Dim Iteration As Integer
        Dim Folder As String
        Dim RDS As IRasterDataset
        Dim SA As ISaveAs
        Dim R As IRaster
        Dim RC As IReclassOp
        Dim RRR As IRaster
        Try
            R = Nothing
            SA = Nothing
            RDS = Nothing
            Iteration = 0

            TC.SelectTab(1)
            Application.DoEvents()

            Me.tbxMsg.Clear()
            Me.btnOK.Enabled = False
            ' Parameters are locked for the run; _Running keeps IsOK from re-enabling OK when
            ' tbxDir changes below.
            Me.tpParms.Enabled = False
            _Running = True
            System.Windows.Forms.Application.DoEvents()

            Folder = UniqueFolder() 'make a unique folder in the users's selected parent output directory
            If Folder = "" Then Exit Sub
            ' From here tbxDir holds the new subfolder, so the log file, the logged output
            ' directory and the final message all point inside it.
            Me.tbxDir.Text = Folder
            System.Windows.Forms.Application.DoEvents()

            ' Must follow the tbxDir change above, since the log file is created in the folder
            ' that text names.
            MakeOutputMessageFile() 'set up log.txt

            ' Append False replaces whatever the message box held from an earlier run.
            AddMsg("Started: " & Now(), False)
            AddMsg(" ")
            AddMsg("Input parameters:")
            AddMsg(vbTab & "Mask/Zone Raster Layer: ")
            AddMsg(vbTab & vbTab & "Raster Layer: " & Me.cboRaster.Text)
            If Me.cboRasterZoneField.Text <> "" Then
                AddMsg(vbTab & vbTab & "Zone Field: " & Me.cboRasterZoneField.Text)
            Else
                AddMsg(vbTab & vbTab & "Zone Field: none")
            End If
            AddMsg(vbTab & "Random Class Table: ")
            AddMsg(vbTab & vbTab & "Table: " & Me.cboTable.Text)
            If Me.cboRasterZoneField.Text <> "" Then
                AddMsg(vbTab & vbTab & "Zone Field: " & Me.cboTableZoneField.Text)
            Else
                AddMsg(vbTab & vbTab & "Zone Field: none")
            End If
            AddMsg(vbTab & vbTab & "Class Field: " & Me.cboTableClassField.Text)
            If Me.cboTableWeightField.Text <> "" Then
                AddMsg(vbTab & vbTab & "Weight Field: " & Me.cboTableWeightField.Text)
            Else
                AddMsg(vbTab & vbTab & "Weight Field: none")
            End If
            AddMsg(vbTab & "Number of random landscapes: " & Me.NumericUpDown1.Value)
            AddMsg(vbTab & "Output directory: " & Me.tbxDir.Text)
            AddMsg(" ")
            AddMsg("Creating folder: " & Folder)
            AddMsg("Creating geodatabase: " & Folder & "\RandomLandscape.gdb")
            ' Everything from here on, the Reclass table and all saved rasters, is written to this
            ' workspace.
            _WS = CreateGeoDBWorkspace(Folder, "RandomLandscape")

            MsgPrefix = ""

            ' With a zone field, the mask raster is replaced by a lookup raster whose cell values
            ' come from that field; it is saved as Mask_Zones and reopened from the geodatabase so
            ' later steps read the stored copy.
            If Me.cboRasterZoneField.Text <> "" Then
                'create zone raster
                RC = New RasterReclassOp
                AddMsg("Creating zone raster, zone field: " & Me.cboRasterZoneField.Text)
                _ZoneR = RC.Lookup(_ZoneR, Me.cboRasterZoneField.Text)
                'save zone raster
                AddMsg("Exporting zone raster: Mask_Zones")
                SA = _ZoneR
                RDS = SA.SaveAs("Mask_Zones", _WS, "GDB")
                _ZoneR = RDS.CreateDefaultRaster
            End If

            'create reclass table
            AddMsg("Creating reclass table")
            _ReclassT = CreateReclassTable()
            AddMsg("Calculating reclass table values")
            ' Order matters: _VAT must describe the current _ZoneR, _SAT must be the chosen table
            ' and _RequiresBrackets must be decided before CalcReclassTable builds its queries.
            GetRasterVAT(_ZoneR, _VAT)
            GetSAT()
            SATRequiresBrackets()
            CalcReclassTable()

            ' Each iteration draws a fresh random raster, so the landscapes differ, but all share
            ' the one Reclass table computed above.
            For Iteration = 1 To CInt(Me.NumericUpDown1.Value)
                AddMsg(" ")
                AddMsg("Iteration: " & Iteration & " of " & Me.NumericUpDown1.Value)
                'make random/zone raster
                AddMsg("Creating random raster")
                _RndR = CreateRandomRaster()
                'fill weights on random raster using master lookup table
                AddMsg("Reclassifying random raster")
                RRR = ReclassifyRandomRaster()
                ' Each result goes on the map as a hidden layer named like the dataset saved next.
                AddRasterToMap(RRR, "RandomLandscape_" & Iteration)
                'save the reclassified random raster
                SA = RRR
                RDS = SA.SaveAs("RandomLandscape_" & Iteration, _WS, "GDB")
            Next

            AddMsg("")
            AddMsg("")
            AddMsg("Finished: " & Now())
            AddMsg("")
            AddMsg("")

            AddMsg("Outputs are located at: " & vbCrLf & Me.tbxDir.Text)

            Me.PB1.Value = 0
            ' Closing the writer ends the log file; the message box keeps the full text.
            _MessageStreamWriter.Close()

            Application.DoEvents()

        Catch ex As Exception
            LogError(ex)
            If _MessageStreamWriter IsNot Nothing Then _MessageStreamWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Turns the current random raster into class IDs. Each Reclass row becomes one Con expression
    ''' whose result feeds the next, so cells inside a row's range take that row's ID and all others
    ''' pass through; IDs are row OIDs of 1 or more, outside the -1 to 0 ranges, so later rows do
    ''' not overwrite them. Cells still below 1 then become NoData, and the output's attribute table
    ''' is labelled with zone, class and symbol text.
    ''' </summary>
    Private Function ReclassifyRandomRaster() As IRaster
        Try
            Dim RC As ICursor
            Dim Count As Integer
            Dim Rs() As IRaster

            Dim R As IRow

            'Create the reclassified random raster.  The function uses these values to perform the basic
            'reclassification in a single operation.
            Dim Total As Integer = _ReclassT.RowCount(Nothing)

            ' An empty Reclass table yields no landscape raster.
            If Total = 0 Then Return Nothing

            Dim IDI As Integer = _ReclassT.Fields.FindField("ID")
            Dim ZI As Integer = _ReclassT.Fields.FindField("Zone")
            Dim CI As Integer = _ReclassT.Fields.FindField("Classification")
            Dim ToI As Integer = _ReclassT.Fields.FindField("Range_To")
            Dim FromI As Integer = _ReclassT.Fields.FindField("Range_From")

            Count = 0 'counter for progress bar
            Dim cmd As String

            Dim InRandomR As IRaster = _RndR
            RC = _ReclassT.Search(Nothing, True) 'for looping through the table
            R = RC.NextRow
            Rs = Nothing
            While R IsNot Nothing
                Count += 1
                'Get the values we need from the master lookup record
                Dim Z As String = ""
                Dim ZOV As Integer = -1
                ' Zone text is converted to the integer cell value it has in the zone raster;
                ' without zones ZOV stays -1 and the expression does not use it.
                If Me.cboRasterZoneField.Text <> "" Then
                    Z = R.Value(ZI)
                    ZOV = GetZoneIntegerVal(Z)
                End If
                Dim ID As Integer = R.Value(IDI)
                Dim FromVal As Double = R.Value(FromI)
                Dim ToVal As Double = R.Value(ToI)
                ' Count = Total marks the final row of the whole table, whose range is closed at
                ' the top.
                cmd = GetMapAlgebraReclassExpression(ZOV, ID, FromVal, ToVal, Count = Total)

                ' R1 is always the zone raster and R2 the previous result, matching the names used
                ' in the expression.
                Rs = {_ZoneR, InRandomR}
                InRandomR = ExecuteModel(cmd, Rs, "TempR")

                SetPBValue(Me.PB1, Count, Total)
                R = RC.NextRow
            End While
            If Marshal.IsComObject(RC) Then Marshal.ReleaseComObject(RC)

            'cleanup negatives and zeros
            Rs = {InRandomR}
            ' Int(Con(R1 >= 1, R1)) keeps only cells that received an ID and sets the rest,
            ' including unmatched negatives and zeros, to NoData; the integer result allows an
            ' attribute table to be built.
            InRandomR = ExecuteModel("[TempR] = Int(Con(([R1] >= 1), [R1]))", Rs, "TempR")

            Dim TableOfAttributes As ITable = Nothing
            ' The final raster's attribute table gets its text fields before each value row is
            ' labelled.
            GetRasterVAT(InRandomR, TableOfAttributes)
            AddReclassFieldsToOutput(TableOfAttributes)

            'Now, all we need to do is perform a table join on the Raster's VAT.
            Dim VALUEI As Integer = TableOfAttributes.Fields.FindField("Value")
            ' Index is -1 when no ZONE field was added, which happens exactly when SYMBOL is also
            ' absent.
            Dim ZONEI As Integer = TableOfAttributes.Fields.FindField("Zone")
            Dim CLASSI As Integer = TableOfAttributes.Fields.FindField("Classification")
            Dim SYMI As Integer = TableOfAttributes.Fields.FindField("Symbol")
            RC = TableOfAttributes.Search(Nothing, True)
            R = RC.NextRow
            Count = 0
            Total = TableOfAttributes.RowCount(Nothing)
            While R IsNot Nothing
                Count += 1
                Dim V As Integer = R.Value(VALUEI)
                Dim Z As String = ""
                Dim CLASS1 As String = ""
                Dim FromVal As Double = 0
                Dim ToVal As Double = 0
                ' Looks up the Reclass row whose ID equals the cell value; if none matches, Z and
                ' CLASS1 stay empty.
                FindReclassValue(V, Z, CLASS1, FromVal, ToVal)
                If ZONEI <> -1 Then
                    R.Value(ZONEI) = Z
                    'Populate Symbol with some cool text.
                    Dim SYMVAL As String = Z & " " & CLASS1
                    ' Text over 255 characters is cut to its first 254 to fit the SYMBOL field
                    ' length.
                    If SYMVAL.Length > 255 Then SYMVAL = SYMVAL.Substring(0, 254)
                    R.Value(SYMI) = SYMVAL
                End If
                R.Value(CLASSI) = CLASS1
                R.Store()

                SetPBValue(Me.PB1, Count, Total)
                R = RC.NextRow
            End While
            If Marshal.IsComObject(RC) Then Marshal.ReleaseComObject(RC)

            Return InRandomR
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills Zone, Classification and the two range bounds from the Reclass row with ID = Value.
    ''' When no row matches, the ByRef arguments keep the caller's values; when the table has no
    ''' Zone field, Zone becomes empty.
    ''' </summary>
    Private Sub FindReclassValue(ByVal Value As Integer, ByRef Zone As String, ByRef Classification As String, ByRef FromVal As Double, ByRef ToVal As Double)
        Try
            Dim c As ICursor
            Dim qf As IQueryFilter = New QueryFilter
            qf.WhereClause = """ID"" = " & Value
            c = _ReclassT.Search(qf, True)
            Dim r As IRow = c.NextRow

            Dim ZI As Integer = _ReclassT.Fields.FindField("Zone")
            Dim CI As Integer = _ReclassT.Fields.FindField("Classification")
            Dim ToI As Integer = _ReclassT.Fields.FindField("Range_To")
            Dim FromI As Integer = _ReclassT.Fields.FindField("Range_From")

            If r IsNot Nothing Then
                If ZI <> -1 Then
                    Zone = r.Value(ZI)
                Else
                    Zone = ""
                End If
                Classification = r.Value(CI)
                FromVal = r.Value(FromI)
                ToVal = r.Value(ToI)
            End If

            If Marshal.IsComObject(c) Then Marshal.ReleaseComObject(c)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds text fields of length 255 to an output attribute table: CLASSIFICATION always, and ZONE
    ''' and SYMBOL only when a zone field is in use, matching what ReclassifyRandomRaster fills.
    ''' </summary>
    Private Sub AddReclassFieldsToOutput(ByRef T As ITable)
        Dim F As IField
        Dim FE As IFieldEdit
        Try
            'If there is a zone name field - add a ZONENAME field
            If Me.cboRasterZoneField.Text <> "" Then
                F = New Field
                FE = F
                FE.Name = "ZONE"
                FE.Type = esriFieldType.esriFieldTypeString
                FE.Length = 255
                T.AddField(F)
            End If
            'ALWAYS populate a CLASSIFICATION field
            F = New Field
            FE = F
            FE.Name = "CLASSIFICATION"
            FE.Type = esriFieldType.esriFieldTypeString
            FE.Length = 255
            T.AddField(F)
            'If there is a zone name field - add a SYMBOL field
            If Me.cboRasterZoneField.Text <> "" Then
                F = New Field
                FE = F
                FE.Name = "SYMBOL"
                FE.Type = esriFieldType.esriFieldTypeString
                FE.Length = 255
                T.AddField(F)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one map algebra Con statement: cells of R2 in [FromVal, ToVal) become ReclassVal, and
    ''' with zones only where R1 equals Zone; all other cells keep R2. Example: zone 3, ID 5, range
    ''' -1 to -0.5 gives [TempR] = Con(([R1] == 3) AND ([R2] &gt;= -1) AND ([R2] &lt; -0.5), 5,
    ''' [R2]). Bounds are written with the invariant culture so a comma decimal separator never
    ''' reaches the script.
    ''' </summary>
    Private Function GetMapAlgebraReclassExpression(ByVal Zone As Integer, ByVal ReclassVal As Integer, _
                                                    ByVal FromVal As Double, ByVal ToVal As Double, _
                                                    ByVal IsLast As Boolean) As String
        Dim Buf As String
        Try
            Buf = ""
            If Me.cboRasterZoneField.Text <> "" Then
                Buf = "[TempR] = Con(([R1] == " & Zone & ") AND ([R2] >= " & FromVal.ToString(Globalization.CultureInfo.InvariantCulture) & ") AND ([R2] < " & ToVal.ToString(Globalization.CultureInfo.InvariantCulture) & "), " & ReclassVal & ", [R2])"
            Else
                Buf = "[TempR] = Con(([R2] >= " & FromVal.ToString(Globalization.CultureInfo.InvariantCulture) & ") AND ([R2] < " & ToVal.ToString(Globalization.CultureInfo.InvariantCulture) & "), " & ReclassVal & ", [R2])"
            End If
            ' Turning < into <= closes the top of the last range, so a value equal to its upper
            ' bound, such as 0, is still mapped; the >= part contains no < and is left unchanged.
            If IsLast Then Buf = Buf.Replace("<", "<=")

            Return Buf

        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the VALUE of the first attribute table row whose zone field equals Zone, ignoring
    ''' case, or -1 if none matches. Without a zone field it returns 1.
    ''' </summary>
    Private Function GetZoneIntegerVal(ByVal Zone As String) As Integer
        Try
            Dim Val As Integer = -1
            If Me.cboRasterZoneField.Text <> "" Then
                'Find the integer value from the specified zone, there should be only one...
                'We use the VAT.
                Dim ZNI As Integer = _VAT.Fields.FindField(Me.cboRasterZoneField.Text)
                Dim VALUEI As Integer = _VAT.Fields.FindField("VALUE")
                Dim C As ICursor = _VAT.Search(Nothing, True)
                Dim R As IRow = C.NextRow
                Dim ZS As String
                While R IsNot Nothing
                    ' The zone field is read as text, so numeric zones are compared in their
                    ' string form.
                    ZS = R.Value(ZNI)
                    If Zone.ToLower = ZS.ToLower Then
                        Val = R.Value(VALUEI)
                        Exit While
                    End If
                    R = C.NextRow
                End While
                If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)
            Else
                Val = 1
            End If

            Return Val
        Catch ex As Exception
            LogError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sets PB to Count as a percentage of Total, clamped to 0..100, then pumps UI events. Example:
    ''' Count 3 of Total 8 gives 37.5, which CInt rounds to 38. A Total of 0 sets 0 instead of
    ''' dividing.
    ''' </summary>
    Private Sub SetPBValue(ByRef PB As ProgressBar, ByVal Count As Long, ByVal Total As Long)
        Dim i As Integer
        Try
            i = 0

            If Total = 0 Then
                PB.Value = i
                Exit Sub
            End If

            i = CInt((Count / Total) * 100)
            If i > 100 Then
                PB.Value = 100
            ElseIf i < 0 Then
                PB.Value = 0
            Else
                PB.Value = i
            End If

            Application.DoEvents()

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub CalcReclassTable()
        'calculate the weights from the source assignment table and populate the reclass table that we will join to the random raster table
        Try
            Dim QF As IQueryFilter = New QueryFilter

            ' With a zone field, PopulateReclassTable runs once per distinct zone value in the
            ' attribute table so each zone gets its own set of class ranges; without zones it runs
            ' once with Nothing, covering the whole table.
            If Me.cboRasterZoneField.Text <> "" Then
                Dim CurZone As Object = Nothing
                Dim FI As Integer = _VAT.Fields.FindField(Me.cboRasterZoneField.Text)
                Dim F As IField = _VAT.Fields.Field(FI)

                Dim E As System.Collections.IEnumerator = Nothing
                Dim Count As Integer = 0 'Get the Count so we can step the PB
                If Me.cboRasterZoneField.Text <> "" Then
                    E = UniqueValuesTable(_VAT, Me.cboRasterZoneField.Text, Count)
                End If
                ' The enumerator starts before its first item, so MoveNext must come before the
                ' first Current.
                E.MoveNext()
                CurZone = E.Current
                Dim i As Integer = 0
                While CurZone IsNot Nothing
                    i += 1
                    PopulateReclassTable(CurZone)
                    E.MoveNext()
                    CurZone = E.Current
                    SetPBValue(Me.PB1, i, Count)
                    System.Windows.Forms.Application.DoEvents()
                End While
            Else
                PopulateReclassTable(Nothing)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub SATRequiresBrackets()
        'Mostly, we just check to see if the class field is a string.  If it is, then we issue the brackets.
        'If it isn't, then we do a test.
        Try
            _RequiresBrackets = False
            Dim qf As IQueryFilter = New QueryFilter
            Dim i As Integer
            Dim R As IRow
            Dim C As ICursor
            Dim ValType As Object
            ' Only the first row's class value is sampled; its runtime type decides whether the
            ' test value is quoted as text.
            C = _SAT.Search(Nothing, True)
            R = C.NextRow
            i = _SAT.Fields.FindField(Me.cboTableClassField.Text)
            ValType = Nothing
            If R IsNot Nothing Then
                ValType = R.Value(i)
            End If

            If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)

            If TypeOf ValType Is String Then
                ' Double-quoted field syntax is tried first; if the sample value is then found at
                ' least once, that syntax works and the flag stays False. Single quotes in the
                ' value are doubled.
                qf.WhereClause = """" & Me.cboTableClassField.Text & """" & " = '" & CStr(ValType).Replace("'", "''") & "'"
            Else
                qf.WhereClause = """" & Me.cboTableClassField.Text & """" & " = " & ValType
            End If
            i = 0
            Try 'this Try...Catch block added for handling ArcGIS OTFF bug 2762, Create Random Landscape
                i = _SAT.RowCount(qf)
            Catch ex As Exception
                i = 0
            End Try
            If i > 0 Then Exit Sub

            ' Otherwise bracket syntax is tried, and the flag is set only if it finds the value;
            ' if neither finds it, double quotes stay in use.
            If TypeOf ValType Is String Then
                qf.WhereClause = "[" & Me.cboTableClassField.Text & "]" & " = '" & CStr(ValType).Replace("'", "''") & "'"
            Else
                qf.WhereClause = "[" & Me.cboTableClassField.Text & "] = " & ValType
            End If
            Try 'this Try...Catch block added for handling ArcGIS OTFF bug 2762, Create Random Landscape
                i = _SAT.RowCount(qf)
            Catch ex As Exception
                i = 0
            End Try

            If i > 0 Then _RequiresBrackets = True

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a cursor on the table filtered by zone, by class, and to rows with weight above 0,
    ''' each part only when that input is in use, quoting field names per _RequiresBrackets. Example
    ''' without brackets: zone North, class Oak, zone field ZoneF, class field ClassF and weight
    ''' field W give "ZoneF" = 'North' AND "ClassF" = 'Oak' AND "W" &gt; 0. With no filters at all
    ''' the whole table is searched.
    ''' </summary>
    Private Function GetSATCursor(ByVal Zone As Object, ByVal Classification As Object) As ICursor
        'Create a query Filter
        Try
            Dim QF As IQueryFilter = New QueryFilter
            Dim IsString As Boolean = False
            Dim i As Integer 'for RowCount in the zone, classification check block below

            If Me.cboRasterZoneField.Text <> "" Then
                ' The runtime type of the passed zone value, not the field type, decides quoting;
                ' single quotes inside text are doubled.
                IsString = TypeOf Zone Is String
                If _RequiresBrackets Then
                    If IsString Then
                        QF.WhereClause = "[" & Me.cboTableZoneField.Text & "] = '" & Zone.ToString.Replace("'", "''") & "'"
                    Else
                        QF.WhereClause = "[" & Me.cboTableZoneField.Text & "] = " & Zone.ToString
                    End If
                Else
                    If IsString Then
                        QF.WhereClause = """" & Me.cboTableZoneField.Text & """" & " = '" & Zone.ToString.Replace("'", "''") & "'"
                    Else
                        QF.WhereClause = """" & Me.cboTableZoneField.Text & """" & " = " & Zone.ToString
                    End If
                End If

                'if the value is nothing, we may be populating a zone/class/weight structure,
                'and the zone may not have any value in the table.
                'we put out a warning in the cursor if this is the case, and don't do the class/weight part.
                'However, we do still return a cursor unless there are no records in the SAT for the given zone.
                If Classification Is Nothing Then
                    i = _SAT.RowCount(QF)
                    If i = 0 Then AddMsg("Warning: zone without matching records in Random Class Table: " & Zone, , True)
                End If
            End If

            'Add the Class Field to the WhereClause if it matches something (the RasterVAT VALUE in this case).
            If (QF.WhereClause <> "") And (Classification IsNot Nothing) Then
                IsString = TypeOf Classification Is String
                If _RequiresBrackets Then
                    If IsString Then
                        QF.WhereClause &= " AND [" & Me.cboTableClassField.Text & "] = '" & CStr(Classification).Replace("'", "''") & "'"
                    Else
                        QF.WhereClause &= " AND [" & Me.cboTableClassField.Text & "] = " & Classification
                    End If
                Else
                    If IsString Then
                        QF.WhereClause &= " AND """ & Me.cboTableClassField.Text & """" & " = '" & CStr(Classification).Replace("'", "''") & "'"
                    Else
                        QF.WhereClause &= " AND """ & Me.cboTableClassField.Text & """" & " = " & Classification
                    End If
                End If
            ElseIf Classification IsNot Nothing Then
                IsString = TypeOf Classification Is String
                If _RequiresBrackets Then
                    If IsString Then
                        QF.WhereClause &= "[" & Me.cboTableClassField.Text & "] = '" & CStr(Classification).Replace("'", "''") & "'"
                    Else
                        QF.WhereClause &= "[" & Me.cboTableClassField.Text & "] = " & Classification
                    End If
                Else
                    If IsString Then
                        QF.WhereClause &= """" & Me.cboTableClassField.Text & """" & " = '" & CStr(Classification).Replace("'", "''") & "'"
                    Else
                        QF.WhereClause &= """" & Me.cboTableClassField.Text & """" & " = " & Classification
                    End If
                End If
            End If

            'Add the Weighting Field filter to the WhereClause if required
            If Me.cboTableWeightField.Text <> "" Then
                If _RequiresBrackets Then
                    If QF.WhereClause = "" Then
                        QF.WhereClause = "[" & Me.cboTableWeightField.Text & "] > 0 "
                    Else
                        QF.WhereClause &= " AND [" & Me.cboTableWeightField.Text & "] > 0 "
                    End If
                Else
                    If QF.WhereClause = "" Then
                        QF.WhereClause = """" & Me.cboTableWeightField.Text & """" & " > 0 "
                    Else
                        QF.WhereClause &= " AND " & """" & Me.cboTableWeightField.Text & """" & " > 0 "
                    End If
                End If
            End If

            Dim C As ICursor = Nothing

            If QF.WhereClause = "" Then
                C = _SAT.Search(Nothing, True)
            Else
                C = _SAT.Search(QF, True)
            End If

            Return C
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Equality test used to keep class names unique; a String array is accepted here through array
    ''' covariance. An empty array counts as containing everything.
    ''' </summary>
    Private Function ArrayContains(ByVal Obj As Object, ByVal Arr() As Object) As Boolean
        Try
            Dim FoundIt As Boolean = False
            Dim i As Integer = 0
            If Arr.Length = 0 Then Return True

            For i = 0 To Arr.Length - 1
                If Arr(i) = Obj Then
                    FoundIt = True
                    Exit For
                End If
            Next

            Return FoundIt

        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    Private Sub PopulateReclassTable(ByVal Zone As Object)
        'Returns nothing but it populates the Reclass Table with a new record.  The reclass table contains only one record per 
        'class/weight column value combination.  We only calculate weights if we are using a weighting column.
        Try
            Dim CA() As String = Nothing
            Dim LTA() As Double = Nothing
            Dim FA() As Double = Nothing
            Dim WA() As Double = Nothing
            Dim WT As Double = 0
            ' First pass: the cursor covers every table row for this zone, and the distinct class
            ' values are collected in the order first met.
            Dim C As ICursor = GetSATCursor(Zone, Nothing)
            Dim RCR As IRow = C.NextRow
            Dim i As Integer = _SAT.Fields.FindField(Me.cboTableClassField.Text)
            Dim iW As Integer = _SAT.Fields.FindField(Me.cboTableWeightField.Text)
            Dim CV As String
            Dim WT_Total As Double = 0
            'get unique class names
            Dim j As Integer
            Dim IDI As Integer = _ReclassT.Fields.FindField("ID")
            Dim ZI As Integer = _ReclassT.Fields.FindField("Zone")
            Dim ClassI As Integer = _ReclassT.Fields.FindField("Classification")
            Dim ToI As Integer = _ReclassT.Fields.FindField("Range_To")
            Dim FromI As Integer = _ReclassT.Fields.FindField("Range_From")
            Dim RCRR As IRow

            j = 0
            While RCR IsNot Nothing
                ' Class values are read as strings, so numeric classes are stored as text in the
                ' Reclass table.
                CV = RCR.Value(i)

                'check to see if the class is in the array and add it if not there
                If CA Is Nothing Then
                    ReDim CA(0)
                    ReDim LTA(0)
                    ReDim FA(0)
                    ReDim WA(0)
                    CA(0) = CV
                Else
                    If Not ArrayContains(CV, CA) Then
                        ' Only CA keeps its contents; LTA, FA and WA are just resized, since they
                        ' are filled only after this loop.
                        ReDim Preserve CA(CA.Length)
                        ReDim LTA(LTA.Length)
                        ReDim FA(FA.Length)
                        ReDim WA(WA.Length)
                        CA(CA.Length - 1) = CV
                    End If
                End If

                RCR = C.NextRow
            End While

            If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)

            If Me.cboTableWeightField.Text <> "" And CA IsNot Nothing Then
                'calculate the sum of weights per class in order to process adjustments which
                'allow the full range of the random layer to be mapped to the lower threshold of the weights
                j = 0
                For j = 0 To CA.Length - 1
                    ' Second pass per class: sums and counts this class's rows for the zone, which
                    ' pass the same weight filter as the first pass, and stores their mean.
                    C = GetSATCursor(Zone, CA(j))
                    RCR = C.NextRow
                    WT = 0
                    i = 0
                    While RCR IsNot Nothing
                        i += 1
                        WT = WT + RCR.Value(iW)
                        RCR = C.NextRow
                    End While
                    If i > 0 Then
                        WA(j) = WT / i
                    End If
                    WT_Total = WT_Total + WA(j)
                    If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)
                Next
            ElseIf CA IsNot Nothing Then 're-set all weights to 1 if the source table doesn't have a weight field
                j = 0
                For j = 0 To CA.Length - 1
                    WA(j) = 1
                Next
                WT_Total = CA.Length
            End If

            ' Turns weights into consecutive ranges starting at -1: each class spans its share of
            ' the total weight and the next begins where it ended. Example: mean weights 2, 1 and
            ' 1 (total 4) give -1 to -0.5, -0.5 to -0.25 and -0.25 to 0; without weights, three
            ' classes give -1, -2/3, -1/3 and 0.
            If CA IsNot Nothing Then
                Dim WA_Start As Double
                j = 0
                WA_Start = -1
                For j = 0 To CA.Length - 1
                    Dim WA_Val As Double = WA(j)
                    If j = 0 Then
                        FA(j) = -1
                    Else
                        FA(j) = WA_Start
                    End If
                    ' The last class always ends at 0 whatever its weight, so it takes whatever
                    ' span the earlier classes leave. WA holds the mean weight per class, and
                    ' WT_Total sums those means.
                    If j = CA.Length - 1 Then
                        LTA(j) = 0
                    Else
                        ' A total of 0 leaves every range but the last at -1 to -1, so the last
                        ' class spans -1 to 0.
                        If WT_Total > 0 Then
                            LTA(j) = WA_Start + (WA_Val / WT_Total)
                        Else
                            LTA(j) = WA_Start
                        End If
                    End If
                    WA_Start = LTA(j)
                Next
            End If


            'Create the Reclass Table
            'Add the zone, class and weight values to the table
            If CA IsNot Nothing Then
                j = 0
                ' One Reclass row per class; ID copies the row's own OID, which becomes the cell
                ' value in the landscape.
                For j = 0 To CA.Length - 1
                    RCRR = _ReclassT.CreateRow
                    'Populate the required fields
                    RCRR.Value(IDI) = RCRR.OID '"ID"
                    ' Zone is stored only when the Reclass table has a Zone field, that is, when
                    ' zones are in use.
                    If ZI <> -1 Then RCRR.Value(ZI) = Zone '"Zone"
                    RCRR.Value(ClassI) = CA(j) '"Classification"
                    RCRR.Value(FromI) = FA(j) '"Range_From"
                    RCRR.Value(ToI) = LTA(j) '"Range_To"
                    RCRR.Store()
                Next
            End If

            If Marshal.IsComObject(C) Then Marshal.ReleaseComObject(C)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Function CreateReclassTable() As ITable
        'This function creates a table in the RasterDataset Geodatabase
        Try
            Dim T As ITable = Nothing

            ' Field layout: OID, ID, optional Zone, Classification, Range_From and Range_To, which
            ' ReclassifyRandomRaster, FindReclassValue and PopulateReclassTable find by these
            ' names.
            Dim Fields As IFields = New Fields
            Dim FieldsEdit As IFieldsEdit = Fields
            'Add "OID" field
            Dim F As IField = New Field
            Dim FE As IFieldEdit = F
            FE.Name = "OID"
            FE.Type = esriFieldType.esriFieldTypeOID
            FieldsEdit.AddField(F)
            Fields = FieldsEdit

            'Add "ID" Field
            F = New Field
            FE = F
            FE.Name = "ID"
            FE.Type = esriFieldType.esriFieldTypeInteger
            FieldsEdit.AddField(F)
            Fields = FieldsEdit

            'Add "Zone" Field
            If Me.cboRasterZoneField.Text <> "" Then
                F = New Field
                FE = F
                FE.Name = "Zone"
                FE.Type = esriFieldType.esriFieldTypeString
                FE.Length = 255
                FieldsEdit.AddField(F)
                Fields = FieldsEdit
            End If

            'Add the Classification Field
            F = New Field
            FE = F
            FE.Name = "Classification"
            FE.Type = esriFieldType.esriFieldTypeString
            FE.Length = 255
            FieldsEdit.AddField(F)
            Fields = FieldsEdit

            'Add "Range_From" field
            F = New Field
            FE = F
            FE.Name = "Range_From"
            FE.Type = esriFieldType.esriFieldTypeDouble
            FieldsEdit.AddField(F)
            Fields = FieldsEdit

            'Add "Range_To" field
            F = New Field
            FE = F
            FE.Name = "Range_To"
            FE.Type = esriFieldType.esriFieldTypeDouble
            FieldsEdit.AddField(F)
            Fields = FieldsEdit

            Dim UID As UID = New UID
            UID.Value = "esriGeoDatabase.Object"
            Dim FW As IFeatureWorkspace = _WS
            ' The fixed name works because each run writes into a new geodatabase.
            Dim Name As String = "Reclass"
            T = FW.CreateTable(Name, Fields, UID, Nothing, "")

            Return T

        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds R to the map as a hidden layer named N; failures are ignored without a message.
    ''' </summary>
    Private Sub AddRasterToMap(ByVal R As IRaster, ByVal N As String)
        Try
            Dim RL As IRasterLayer = New RasterLayer
            RL.Name = N
            RL.Visible = False
            RL.CreateFromRaster(R)
            _Map.AddLayer(RL)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Makes a random raster with the zone raster's extent, cell size and mask, then multiplies
    ''' values by -1 inside the mask and sets cells outside it to NoData, so values fall in the
    ''' negative span that the Reclass ranges cover.
    ''' </summary>
    Private Function CreateRandomRaster() As IRaster
        Dim RO As IRasterMakerOp
        Try
            RO = New RasterMakerOp
            Dim R As IRaster = Nothing
            Dim RAE As IRasterAnalysisEnvironment
            RAE = RO
            RAE.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, _ZoneR)
            RAE.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, _ZoneR)
            RAE.Mask = _ZoneR
            RAE.OutSpatialReference = _SR
            Dim RandomR As IRaster = Nothing
            RandomR = RO.MakeRandom
            Dim Rs() As IRaster
            Rs = {RandomR, _ZoneR}
            R = ExecuteModel("[TempR] = Con(NOT IsNull([R2]), [R1] * -1)", Rs, "TempR", Nothing) 'just trying a mask...
            Return R
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a map algebra Script on a fresh model whose extent and cell size follow _ZoneR. Rasters
    ''' in Rs are bound as R1, R2 and onward in array order, so the script must use those names, and
    ''' the result is read back by ReturnRasterName. An execution error is logged and gives Nothing
    ''' rather than raising.
    ''' </summary>
    Private Function ExecuteModel(ByVal Script As String, ByRef Rs() As IRaster, ByVal ReturnRasterName As String, _
                                  Optional ByVal Mask As IRaster = Nothing) As IRaster
        Dim i As Integer
        'Initialize the model to be executed
        Try
            Dim RObj As IRaster = Nothing

            'Set up required Environment settings for models...
            ResetMAO(_ZoneR)

            'Setting the output
            If Mask IsNot Nothing Then _RM_RAE.Mask = Mask

            'Add the bound rasters...
            i = 0
            For i = 0 To Rs.Length - 1
                _RM.BindRaster(Rs(i), "R" & i + 1)
            Next

            'Add the script to the model...              
            _RM.Script = Script

            'Execute the script
            Try
                _RM.Execute()
                RObj = _RM.BoundRaster(ReturnRasterName)
            Catch ex As Exception
                LogError(ex)
            End Try

            Return RObj

        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Any error escaping Run is reported in the message box.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Run()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#Region "File Message Utilities"

    ''' <summary>
    ''' Writes and flushes one line so the log holds everything up to the moment a run stops; does
    ''' nothing before the log file exists.
    ''' </summary>
    Private Sub WriteMessage(ByVal str As String)
        Try
            If Not _MessageStreamWriter Is Nothing Then
                _MessageStreamWriter.WriteLine(str)
                _MessageStreamWriter.Flush()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows Str in the message box, appended on a new line or replacing the text when Append is
    ''' False, scrolls to the end, and optionally logs it. DoEvents keeps the form responsive during
    ''' the long run.
    ''' </summary>
    Private Sub AddMsg(ByVal Str As String, Optional ByVal Append As Boolean = True, _
                       Optional ByVal WriteToFile As Boolean = True)
        Try
            If Append Then
                Me.tbxMsg.Text &= vbCrLf & Str
            Else
                Me.tbxMsg.Text = Str
            End If
            Me.tbxMsg.SelectionStart = Me.tbxMsg.Text.Length
            Me.tbxMsg.ScrollToCaret()
            Me.tbxMsg.Refresh()

            If WriteToFile Then WriteMessage(Str)
            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates log.txt in the folder named by tbxDir; CreateNew throws if the file already exists,
    ''' which the fresh run folder avoids.
    ''' </summary>
    Private Sub MakeOutputMessageFile()
        Try
            _MessageStream = New FileStream(Me.tbxDir.Text & "\log.txt", FileMode.CreateNew, FileAccess.Write)
            _MessageStreamWriter = New StreamWriter(_MessageStream)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports an exception in the message box and log with its message and the method name from
    ''' the last stack frame, which is the method whose handler caught it.
    ''' </summary>
    Private Sub LogError(ByVal E As System.Exception)
        Try
            Dim ST As New System.Diagnostics.StackTrace(E)
            Dim SF As System.Diagnostics.StackFrame = ST.GetFrame(ST.FrameCount - 1)
            Dim MethodName As String = SF.GetMethod.Name
            Dim ErrStr As String = vbCrLf & "ERROR" & vbCrLf & _
                                    "Method:  " & MethodName & vbCrLf & _
                                    "Message:  " & E.Message & vbCrLf

            AddMsg(ErrStr)

        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
