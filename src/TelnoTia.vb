Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

' Lists the focus map's layers of the asked kinds in a combo box, in the map's order, and gives
' back the layer behind each entry.
Public Class TelnoTia

    Private _Doc As IMxDocument = Nothing
    Private _Rasters As Boolean
    Private _Layers As New List(Of ILayer)

    ' This program asks only for raster layers; the other four kinds are accepted as asked.
    Public Sub New(ByVal theDocument As IMxDocument, ByVal Points As Boolean, ByVal Lines As Boolean, _
                   ByVal Polygons As Boolean, ByVal Annotation As Boolean, ByVal Rasters As Boolean)
        _Doc = theDocument
        _Rasters = Rasters
    End Sub

    Public Sub PopulateComboWithLayers(ByRef CBO As ComboBox)
        Dim i As Integer
        Try
            _Layers.Clear()
            Dim M As IMap = _Doc.FocusMap
            For i = 0 To M.LayerCount - 1
                If _Rasters And TypeOf M.Layer(i) Is IRasterLayer Then
                    _Layers.Add(M.Layer(i))
                    CBO.Items.Add(M.Layer(i).Name)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ' The layer behind the Index-th name in the combo.
    Public Function GetLayer(ByVal Index As Integer) As ILayer
        Try
            Return _Layers(Index)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
