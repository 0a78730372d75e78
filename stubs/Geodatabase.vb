' Stand-in for ArcGIS's ArcObjects (ESRI.ArcGIS.Geodatabase), which can't be had here: only the
' members that the project's files call. DataSourcesRaster.vb holds the grids behind them.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum rstPixelType
        PT_FLOAT
    End Enum

    Public Enum esriDatasetType
        esriDTRasterDataset
    End Enum

    Public Interface IPnt
        Property X As Double
        Property Y As Double
    End Interface

    Public Class Pnt
        Implements IPnt

        Public Property X As Double Implements IPnt.X
        Public Property Y As Double Implements IPnt.Y
    End Class

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal vFileName As String, ByVal vHWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspace
        Function DatasetNames(ByVal vType As esriDatasetType) As IEnumDatasetName
    End Interface

    Public Interface IEnumDatasetName
        ''' <summary>
        ''' The next name, or Nothing after the last one.
        ''' </summary>
        Function [Next]() As IDatasetName
    End Interface

    Public Interface IDatasetName
        ReadOnly Property Name As String
        ReadOnly Property Type As esriDatasetType
    End Interface

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal vName As String) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspace2
        Function CreateRasterDataset(ByVal vName As String, ByVal vFormat As String, ByVal vOrigin As IPoint,
                                     ByVal vColumnCount As Integer, ByVal vRowCount As Integer,
                                     ByVal vCellSizeX As Double, ByVal vCellSizeY As Double,
                                     ByVal vNumBands As Integer, ByVal vPixelType As rstPixelType,
                                     ByVal vSpatialReference As ISpatialReference, ByVal vPermanent As Boolean) As IRasterDataset
    End Interface

    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

    Public Interface IRaster
    End Interface

    Public Interface IRaster2
        Function CreateCursorEx(ByVal vPixelBlockSize As IPnt) As IRasterCursor
    End Interface

    Public Interface IRasterCursor
        ''' <summary>
        ''' Moves to the next block; False after the last one, where the cursor stays.
        ''' </summary>
        Function [Next]() As Boolean
        ReadOnly Property PixelBlock As IPixelBlock
        ''' <summary>
        ''' Column and row of the block's top-left cell.
        ''' </summary>
        ReadOnly Property TopLeft As IPnt
    End Interface

    Public Interface IPixelBlock
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
    End Interface

    Public Interface IPixelBlock3
        Inherits IPixelBlock
        ''' <summary>
        ''' The cells of the block as a Single(,) indexed (column, row).
        ''' </summary>
        Default Property PixelData(ByVal vPlane As Integer) As Object
    End Interface

End Namespace
