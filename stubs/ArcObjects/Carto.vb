' Stand-in for ArcObjects (ESRI.ArcGIS.Carto, Framework, ArcMapUI): the application, its document,
' the focus map with its layers and standalone tables, and raster layers.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ''' <summary>
        ''' Typed as IMxDocument in this stub, whereas ArcObjects' IApplication.Document is an
        ''' IDocument that callers cast to IMxDocument.
        ''' </summary>
        ReadOnly Property Document As IMxDocument
    End Interface

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        ReadOnly Property FocusMap As Carto.IMap
    End Interface

    Public Class MxDocument
        Implements IMxDocument

        Public Property FocusMap As Carto.IMap Implements IMxDocument.FocusMap
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property Raster As IRaster
        Sub CreateFromRaster(ByVal Raster As IRaster)
    End Interface

    Public Class RasterLayer
        Implements IRasterLayer, IGeoDataset

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean Implements ILayer.Visible
        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster

        Public Sub CreateFromRaster(ByVal Raster As IRaster) Implements IRasterLayer.CreateFromRaster
            _Raster = Raster
        End Sub

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(_Raster, IGeoDataset).SpatialReference
            End Get
        End Property
    End Class

    Public Interface IMap
        Sub AddLayer(ByVal Layer As ILayer)
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
    End Interface

    Public Interface IStandaloneTable
        ReadOnly Property Name As String
        ReadOnly Property Table As ITable
    End Interface

    Public Class StandaloneTable
        Implements IStandaloneTable

        Public Property Name As String Implements IStandaloneTable.Name
        Public Property Table As ITable Implements IStandaloneTable.Table
    End Class

    Public Interface IStandaloneTableCollection
        Sub AddStandaloneTable(ByVal Table As IStandaloneTable)
        ReadOnly Property StandaloneTableCount As Integer
        ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable
    End Interface

    Public Class Map
        Implements IMap, IStandaloneTableCollection

        Private ReadOnly _Layers As New List(Of ILayer)
        Private ReadOnly _Tables As New List(Of IStandaloneTable)

        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            _Layers.Add(Layer)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return _Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return _Layers(Index)
            End Get
        End Property

        Public Sub AddStandaloneTable(ByVal Table As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
            _Tables.Add(Table)
        End Sub

        Public ReadOnly Property StandaloneTableCount As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return _Tables.Count
            End Get
        End Property

        Public ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return _Tables(Index)
            End Get
        End Property
    End Class

End Namespace
