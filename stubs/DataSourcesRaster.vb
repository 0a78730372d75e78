' Stand-in for ArcGIS's ArcObjects (ESRI.ArcGIS.DataSourcesRaster), which can't be had here. A raster
' workspace is a folder; a grid is a folder in it that holds one file, grid.asc, in the ESRI ASCII grid
' layout (ncols, nrows, xllcorner, yllcorner, cellsize, optional NODATA_value, then the rows, top row
' first). Only the members that the project's files call.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IRasterProps
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property MeanCellSize As IPnt
        ReadOnly Property SpatialReference As ISpatialReference
        ''' <summary>
        ''' An array with the band's NoData value, or Nothing where the grid has none.
        ''' </summary>
        ReadOnly Property NoDataValue As Object
    End Interface

    Public Interface IRasterEdit
        Sub Write(ByVal vTopLeft As IPnt, ByVal vPixelBlock As IPixelBlock)
        Sub Refresh()
    End Interface

    Public Class RasterWorkspaceFactory
        Implements IWorkspaceFactory

        Public Function OpenFromFile(ByVal vFileName As String, ByVal vHWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not Directory.Exists(vFileName) Then Throw New DirectoryNotFoundException("Raster workspace not found: " & vFileName)
            Return New RasterWorkspace(vFileName)
        End Function

    End Class

    Friend Class RasterWorkspace
        Implements IWorkspace, IRasterWorkspace, IRasterWorkspace2

        Private Const GridFileName As String = "grid.asc"
        Private ReadOnly mFolder As String

        Public Sub New(ByVal vFolder As String)
            mFolder = vFolder
        End Sub

        Private Function GridFolders() As IEnumerable(Of String)
            Return Directory.GetDirectories(mFolder).Where(Function(vFolder) File.Exists(Path.Combine(vFolder, GridFileName)))
        End Function

        ''' <summary>
        ''' The folder of the grid with that name, compared without regard to case; Nothing where there is none.
        ''' </summary>
        Private Function FindGrid(ByVal vName As String) As String
            Dim lExact As String = Path.Combine(mFolder, vName)
            If File.Exists(Path.Combine(lExact, GridFileName)) Then Return lExact
            Return GridFolders().FirstOrDefault(Function(vFolder) String.Equals(Path.GetFileName(vFolder), vName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' vType is ignored here, so every folder that holds grid.asc is listed; ArcObjects lists
        ''' only the datasets of the type asked for.
        ''' </summary>
        Public Function DatasetNames(ByVal vType As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames
            Return New EnumDatasetName(GridFolders().Select(Function(vFolder) Path.GetFileName(vFolder)).ToList())
        End Function

        Public Function OpenRasterDataset(ByVal vName As String) As IRasterDataset Implements IRasterWorkspace.OpenRasterDataset
            Dim lGrid As String = FindGrid(vName)
            If lGrid Is Nothing Then Throw New FileNotFoundException("Raster dataset not found: " & Path.Combine(mFolder, vName))
            Return New RasterDataset(Path.Combine(lGrid, GridFileName))
        End Function

        ''' <summary>
        ''' vFormat, vCellSizeY, vNumBands, vPixelType, vSpatialReference and vPermanent are ignored
        ''' in this stub, so every grid is one float band with square cells of vCellSizeX;
        ''' ArcObjects honours the format, the band count, the pixel type and both cell sizes.
        ''' </summary>
        Public Function CreateRasterDataset(ByVal vName As String, ByVal vFormat As String, ByVal vOrigin As IPoint,
                                            ByVal vColumnCount As Integer, ByVal vRowCount As Integer,
                                            ByVal vCellSizeX As Double, ByVal vCellSizeY As Double,
                                            ByVal vNumBands As Integer, ByVal vPixelType As rstPixelType,
                                            ByVal vSpatialReference As ISpatialReference, ByVal vPermanent As Boolean) As IRasterDataset Implements IRasterWorkspace2.CreateRasterDataset
            Dim lGrid As String = If(FindGrid(vName), Path.Combine(mFolder, vName))
            Directory.CreateDirectory(lGrid)
            Dim lFileName As String = Path.Combine(lGrid, GridFileName)
            Dim lRaster As New GridRaster(lFileName, vColumnCount, vRowCount, vOrigin.X, vOrigin.Y, vCellSizeX)
            lRaster.Refresh()
            Return New RasterDataset(lFileName)
        End Function

    End Class

    Friend Class EnumDatasetName
        Implements IEnumDatasetName

        Private ReadOnly mNames As IEnumerator(Of String)

        Public Sub New(ByVal vNames As List(Of String))
            mNames = vNames.GetEnumerator()
        End Sub

        Public Function [Next]() As IDatasetName Implements IEnumDatasetName.Next
            If Not mNames.MoveNext() Then Return Nothing
            Return New DatasetName(mNames.Current)
        End Function

    End Class

    Friend Class DatasetName
        Implements IDatasetName

        Public Sub New(ByVal vName As String)
            Name = vName
        End Sub

        Public ReadOnly Property Name As String Implements IDatasetName.Name

        Public ReadOnly Property Type As esriDatasetType Implements IDatasetName.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property

    End Class

    Friend Class RasterDataset
        Implements IRasterDataset

        Private ReadOnly mFileName As String

        Public Sub New(ByVal vFileName As String)
            mFileName = vFileName
        End Sub

        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return New GridRaster(mFileName)
        End Function

    End Class

    ''' <summary>
    ''' One float band held in memory as Single(column, row) and written back to its file.
    ''' </summary>
    Friend Class GridRaster
        Implements IRaster, IRaster2, IRasterProps, IRasterEdit, IEnvelope

        Private ReadOnly mFileName As String
        Private ReadOnly mCells As Single(,)
        Private ReadOnly mXMin As Double
        Private ReadOnly mYMin As Double
        Private ReadOnly mCellSize As Double
        Private ReadOnly mNoData As Single?

        ''' <summary>
        ''' A new grid with every cell NoData.
        ''' </summary>
        Public Sub New(ByVal vFileName As String, ByVal vColumnCount As Integer, ByVal vRowCount As Integer,
                       ByVal vXMin As Double, ByVal vYMin As Double, ByVal vCellSize As Double)
            mFileName = vFileName
            mXMin = vXMin
            mYMin = vYMin
            mCellSize = vCellSize
            mNoData = -9999
            ReDim mCells(vColumnCount - 1, vRowCount - 1)
            For lRow As Integer = 0 To vRowCount - 1
                For lColumn As Integer = 0 To vColumnCount - 1
                    mCells(lColumn, lRow) = mNoData.Value
                Next
            Next
        End Sub

        ''' <summary>
        ''' Reads the grid file.
        ''' </summary>
        Public Sub New(ByVal vFileName As String)
            mFileName = vFileName
            Dim lTokens As New Queue(Of String)(File.ReadAllText(vFileName).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
            Dim lHeader As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            While lTokens.Count > 0 AndAlso Char.IsLetter(lTokens.Peek()(0))
                Dim lKey As String = lTokens.Dequeue()
                lHeader(lKey) = Double.Parse(lTokens.Dequeue(), CultureInfo.InvariantCulture)
            End While
            mXMin = lHeader("xllcorner")
            mYMin = lHeader("yllcorner")
            mCellSize = lHeader("cellsize")
            If lHeader.ContainsKey("NODATA_value") Then mNoData = CSng(lHeader("NODATA_value"))
            ReDim mCells(CInt(lHeader("ncols")) - 1, CInt(lHeader("nrows")) - 1)
            For lRow As Integer = 0 To Height - 1
                For lColumn As Integer = 0 To Width - 1
                    mCells(lColumn, lRow) = Single.Parse(lTokens.Dequeue(), CultureInfo.InvariantCulture)
                Next
            Next
        End Sub

        Public ReadOnly Property Width As Integer Implements IRasterProps.Width
            Get
                Return mCells.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property Height As Integer Implements IRasterProps.Height
            Get
                Return mCells.GetLength(1)
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IRasterProps.Extent
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property XMin As Double Implements IEnvelope.XMin
            Get
                Return mXMin
            End Get
        End Property

        Public ReadOnly Property YMin As Double Implements IEnvelope.YMin
            Get
                Return mYMin
            End Get
        End Property

        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                Return New Pnt With {.X = mCellSize, .Y = mCellSize}
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IRasterProps.SpatialReference
            Get
                ' This stub always gives Nothing, while an ArcObjects raster gives a spatial
                ' reference object, an unknown coordinate system where none is set.
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property NoDataValue As Object Implements IRasterProps.NoDataValue
            Get
                If mNoData.HasValue Then Return New Single() {mNoData.Value}
                Return Nothing
            End Get
        End Property

        Public Function CreateCursorEx(ByVal vPixelBlockSize As IPnt) As IRasterCursor Implements IRaster2.CreateCursorEx
            Return New RasterCursor(Me, CInt(vPixelBlockSize.X), CInt(vPixelBlockSize.Y))
        End Function

        ''' <summary>
        ''' A copy of the cells of the block whose top-left cell is at that column and row.
        ''' </summary>
        Friend Function ReadBlock(ByVal vLeft As Integer, ByVal vTop As Integer, ByVal vWidth As Integer, ByVal vHeight As Integer) As Single(,)
            Dim lBlock(vWidth - 1, vHeight - 1) As Single
            For lRow As Integer = 0 To vHeight - 1
                For lColumn As Integer = 0 To vWidth - 1
                    lBlock(lColumn, lRow) = mCells(vLeft + lColumn, vTop + lRow)
                Next
            Next
            Return lBlock
        End Function

        Public Sub Write(ByVal vTopLeft As IPnt, ByVal vPixelBlock As IPixelBlock) Implements IRasterEdit.Write
            Dim lData As Array = CType(CType(vPixelBlock, IPixelBlock3)(0), Array)
            For lRow As Integer = 0 To vPixelBlock.Height - 1
                For lColumn As Integer = 0 To vPixelBlock.Width - 1
                    mCells(CInt(vTopLeft.X) + lColumn, CInt(vTopLeft.Y) + lRow) = Convert.ToSingle(lData.GetValue(lColumn, lRow))
                Next
            Next
            Refresh()
        End Sub

        ''' <summary>
        ''' Writes the cells to the grid file.
        ''' </summary>
        Public Sub Refresh() Implements IRasterEdit.Refresh
            Dim lText As New StringBuilder
            lText.AppendLine("ncols " & Width)
            lText.AppendLine("nrows " & Height)
            lText.AppendLine("xllcorner " & mXMin.ToString("R", CultureInfo.InvariantCulture))
            lText.AppendLine("yllcorner " & mYMin.ToString("R", CultureInfo.InvariantCulture))
            lText.AppendLine("cellsize " & mCellSize.ToString("R", CultureInfo.InvariantCulture))
            If mNoData.HasValue Then lText.AppendLine("NODATA_value " & mNoData.Value.ToString("R", CultureInfo.InvariantCulture))
            For lRow As Integer = 0 To Height - 1
                Dim lValues(Width - 1) As String
                For lColumn As Integer = 0 To Width - 1
                    lValues(lColumn) = mCells(lColumn, lRow).ToString("R", CultureInfo.InvariantCulture)
                Next
                lText.AppendLine(String.Join(" ", lValues))
            Next
            File.WriteAllText(mFileName, lText.ToString())
        End Sub

    End Class

    ''' <summary>
    ''' Walks a raster in blocks from the top-left, left to right, then down; edge blocks are smaller.
    ''' </summary>
    Friend Class RasterCursor
        Implements IRasterCursor

        Private ReadOnly mRaster As GridRaster
        Private ReadOnly mBlockWidth As Integer
        Private ReadOnly mBlockHeight As Integer
        Private mLeft As Integer
        Private mTop As Integer

        Public Sub New(ByVal vRaster As GridRaster, ByVal vBlockWidth As Integer, ByVal vBlockHeight As Integer)
            mRaster = vRaster
            mBlockWidth = vBlockWidth
            mBlockHeight = vBlockHeight
        End Sub

        Public Function [Next]() As Boolean Implements IRasterCursor.Next
            Dim lLeft As Integer = mLeft + mBlockWidth
            Dim lTop As Integer = mTop
            If lLeft >= mRaster.Width Then
                lLeft = 0
                lTop += mBlockHeight
            End If
            If lTop >= mRaster.Height Then Return False
            mLeft = lLeft
            mTop = lTop
            Return True
        End Function

        Public ReadOnly Property PixelBlock As IPixelBlock Implements IRasterCursor.PixelBlock
            Get
                Return New PixelBlock(mRaster.ReadBlock(mLeft, mTop, Math.Min(mBlockWidth, mRaster.Width - mLeft), Math.Min(mBlockHeight, mRaster.Height - mTop)))
            End Get
        End Property

        Public ReadOnly Property TopLeft As IPnt Implements IRasterCursor.TopLeft
            Get
                Return New Pnt With {.X = mLeft, .Y = mTop}
            End Get
        End Property

    End Class

    Friend Class PixelBlock
        Implements IPixelBlock3

        Private mData As Array

        Public Sub New(ByVal vData As Single(,))
            mData = vData
        End Sub

        Public ReadOnly Property Width As Integer Implements IPixelBlock.Width
            Get
                Return mData.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property Height As Integer Implements IPixelBlock.Height
            Get
                Return mData.GetLength(1)
            End Get
        End Property

        ''' <summary>
        ''' vPlane is ignored, so every plane gives the one band's cells; ArcObjects gives the cells
        ''' of the band asked for.
        ''' </summary>
        Default Public Property PixelData(ByVal vPlane As Integer) As Object Implements IPixelBlock3.PixelData
            Get
                Return mData
            End Get
            Set(ByVal vValue As Object)
                mData = CType(vValue, Array)
            End Set
        End Property

    End Class

End Namespace
