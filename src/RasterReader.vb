' Streams the cell values of one raster band, one value per call, by pulling pixel blocks through
' an ArcObjects raster cursor. The constructors open the raster and fix the block size, and MyNew
' reads the band's no-data value. ReadNextValue fetches a block lazily when none is held, hands
' out its cells row by row, and drops the block after its last cell so the next call advances the
' cursor; it reports False once the cursor is exhausted. The cursor, the current block and the
' position inside it are shared state, so reads must happen in sequence from one caller, and
' Dispose releases the cursor and the raster.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcScanUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Catalog.DatasetFilters
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.esriSystem.spconversion
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Framework


''' <summary>
''' Values come out in block order, not raster row order, unless each block is one full row. With
''' 1024 x 1024 blocks, the first 1024 values are row 0 of columns 0 to 1023, followed by row 1 of
''' the same columns, before any cell of column 1024 onward.
''' </summary>
Public Class RasterReader
    Implements IDisposable

    ''' <summary>
    ''' Default selects 1024 x 1024 blocks. OneRowAllPixels selects blocks one row tall and as wide
    ''' as the raster, which makes the value order plain row-major order.
    ''' </summary>
    Public Enum BlockSizeType
        [Default]
        OneRowAllPixels
    End Enum

    Public Sub New(ByVal vRasterFullpath As String, _
                   ByVal vBandNumber As Integer, _
                   ByVal vBlockSizeType As BlockSizeType)

        ' The raster is opened before the block size is chosen because OneRowAllPixels needs the
        ' raster's width.
        mRaster = Raster.OpenRaster(vRasterFullpath)
        Dim lWidth As Integer
        Dim lHeight As Integer
        Dim lRasterWidth As Integer
        Dim lRasterHeight As Integer
        Select Case vBlockSizeType
            Case BlockSizeType.Default
                lWidth = 1024
                lHeight = 1024
            Case BlockSizeType.OneRowAllPixels
                ' For a raster of 3000 columns by 2000 rows this gives 3000 x 1 blocks, so the
                ' cursor yields 2000 blocks in total.
                GetWidthHeight(mRaster, lRasterWidth, lRasterHeight)
                lWidth = lRasterWidth
                lHeight = 1
        End Select
        MyNew(vBandNumber, lWidth, lHeight)
    End Sub

    Public Sub New(ByVal vRasterFullpath As String, _
                   ByVal vBandNumber As Integer, _
                   ByVal vPixelBlockSizeX As Integer, _
                   ByVal vPixelBlockSizeY As Integer)

        mRaster = Raster.OpenRaster(vRasterFullpath)
        MyNew(vBandNumber, vPixelBlockSizeX, vPixelBlockSizeY)

    End Sub

    ''' <summary>
    ''' Shared tail of both constructors; mRaster must already be set when it runs. The cursor is
    ''' not created here but on the first read.
    ''' </summary>
    Private Sub MyNew(ByVal vBandNumber As Integer, _
                      ByVal vPixelBlockSizeX As Integer, _
                      ByVal vPixelBlockSizeY As Integer)

        mBandNumber = vBandNumber
        ' GetNoDataValue returns Nothing when the raster reports no per-band array, and converting
        ' Nothing to Double gives 0.0. A value that cannot be converted raises an exception that
        ' is caught here, which also leaves mNoDataValue at 0.0.
        Dim lNoDataValue As Object = GetNoDataValue(mRaster, vBandNumber)
        Try
            mNoDataValue = CType(lNoDataValue, Double)
        Catch ex As Exception

        End Try
        mPixelBlockSizeX = vPixelBlockSizeX
        mPixelBlockSizeY = vPixelBlockSizeY

    End Sub


    Public ReadOnly Property NoDataValue() As Double

        Get
            Return mNoDataValue
        End Get
    End Property


    Public ReadOnly Property PixelBlockSizeX() As Integer

        Get
            Return mPixelBlockSizeX
        End Get
    End Property


    Public ReadOnly Property PixelBlockSizeY() As Integer

        Get
            Return mPixelBlockSizeY
        End Get

    End Property

    ''' <summary>
    ''' Returns True with the value and its raster column and row in vX and vY. Returns False when
    ''' no block is left or the cell value is not numeric. All three outputs are zeroed first, so a
    ''' False return leaves 0 in each.
    ''' </summary>
    Public Function ReadNextValue(ByRef vX As Integer, _
                              ByRef vY As Integer, _
                              ByRef vNextValue As Double) As Boolean

        '*** returns false if EOF
        Try
            vX = 0
            vY = 0
            vNextValue = 0.0

            '*** get actual PixelBlockArray
            If mCurrentPixelBlockArray Is Nothing Then
                ' Passing the member fields ByRef lets ReadNextPixelBlockArray set the block, its
                ' width and its height in one step. The positions are already 0 here, either from
                ' construction or from the reset after the previous block.
                If Not ReadNextPixelBlockArray(mCurrentPixelBlockArray, mCurrentPixelBlockArrayWidth, mCurrentPixelBlockArrayHeight) Then
                    Return False
                End If
            End If

            '*** read next value
            ' The band array is indexed (column, row). A 4 x 2 block is read as (0,0), (1,0),
            ' (2,0), (3,0), (0,1), and so on.
            Dim lValue As Object = mCurrentPixelBlockArray.GetValue(mCurrentPixelBlockArrayPositionX, mCurrentPixelBlockArrayPositionY)
            ' IsNumeric screens out cells that come back as Nothing or as a non-numeric object.
            ' Such a cell makes the call return False without advancing the position, so the next
            ' call returns the same cell again.
            If IsNumeric(lValue) Then
                vNextValue = lValue
            Else
                Return False
            End If
            ' Coordinates are computed before the position advances, while the cursor still points
            ' at the block the value came from; the next block is fetched only on the following
            ' call.
            GetCurrentXY(mRasterCursor, mCurrentPixelBlockArrayPositionX, mCurrentPixelBlockArrayPositionY, vX, vY)

            '*** modify position pointer
            If mCurrentPixelBlockArrayPositionX < mCurrentPixelBlockArrayWidth - 1 Then
                mCurrentPixelBlockArrayPositionX += 1
            ElseIf mCurrentPixelBlockArrayPositionY < mCurrentPixelBlockArrayHeight - 1 Then
                mCurrentPixelBlockArrayPositionX = 0
                mCurrentPixelBlockArrayPositionY += 1
            Else
                ' After the block's last cell the array is dropped, which makes the next call move
                ' the cursor on.
                mCurrentPixelBlockArray = Nothing
                mCurrentPixelBlockArrayPositionX = 0
                mCurrentPixelBlockArrayPositionY = 0
            End If

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same traversal as the overload above but without coordinates, which saves a TopLeft query
    ''' per cell. Both overloads share the position state, so they can be mixed.
    ''' </summary>
    Public Function ReadNextValue(ByRef vNextValue As Double) As Boolean
        '*** returns false if EOF
        Try
            vNextValue = 0.0

            '*** get actual PixelBlockArray
            If mCurrentPixelBlockArray Is Nothing Then
                If Not ReadNextPixelBlockArray(mCurrentPixelBlockArray, mCurrentPixelBlockArrayWidth, mCurrentPixelBlockArrayHeight) Then
                    Return False
                End If
            End If


            '*** read next value
            Dim lValue As Object = mCurrentPixelBlockArray.GetValue(mCurrentPixelBlockArrayPositionX, mCurrentPixelBlockArrayPositionY)
            If IsNumeric(lValue) Then
                vNextValue = lValue
            Else
                Return False
            End If

            '*** modify position pointer
            If mCurrentPixelBlockArrayPositionX < mCurrentPixelBlockArrayWidth - 1 Then
                mCurrentPixelBlockArrayPositionX += 1
            ElseIf mCurrentPixelBlockArrayPositionY < mCurrentPixelBlockArrayHeight - 1 Then
                mCurrentPixelBlockArrayPositionX = 0
                mCurrentPixelBlockArrayPositionY += 1
            Else
                mCurrentPixelBlockArray = Nothing
                mCurrentPixelBlockArrayPositionX = 0
                mCurrentPixelBlockArrayPositionY = 0
            End If

            Return True
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' CreateCursorEx takes the block size as an IPnt of columns (X) and rows (Y). The cursor it
    ''' returns already points at the first block, so that block is read without calling Next.
    ''' </summary>
    Private Function CreateRasterCursor(ByVal vRaster As IRaster, _
                                        ByVal vPixelBlockSizeX As Integer, _
                                        ByVal vPixelBlockSizeY As Integer) As IRasterCursor

        Dim lPnt As IPnt = Nothing
        Try
            Dim lRaster2 As IRaster2 = vRaster
            lPnt = New ESRI.ArcGIS.Geodatabase.Pnt
            lPnt.X = vPixelBlockSizeX
            lPnt.Y = vPixelBlockSizeY
            Return lRaster2.CreateCursorEx(lPnt)
        Catch ex As Exception
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(lPnt)
            lPnt = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The first call creates the cursor and uses its first block. Later calls move to the next
    ''' block with Next and return False when there is none.
    ''' </summary>
    Private Function ReadNextPixelBlockArray(ByRef vCurrentPixelBlockArray As Array, _
                                             ByRef vCurrentPixelBlockArrayWidth As Integer, _
                                             ByRef vCurrentPixelBlockArrayHeight As Integer) As Boolean

        Dim lPixelBlock As IPixelBlock3 = Nothing
        Try
            If mRasterCursor Is Nothing Then
                mRasterCursor = CreateRasterCursor(mRaster, mPixelBlockSizeX, mPixelBlockSizeY)
            Else
                If Not mRasterCursor.Next Then
                    Return False
                End If
            End If
            lPixelBlock = mRasterCursor.PixelBlock
            vCurrentPixelBlockArrayWidth = lPixelBlock.Width
            vCurrentPixelBlockArrayHeight = lPixelBlock.Height
            ' The band's pixel array is taken before the block is released in Finally. mBandNumber
            ' is a zero-based band index.
            vCurrentPixelBlockArray = lPixelBlock(mBandNumber)
            Return True
        Catch ex As Exception
            Throw
        Finally
            ComReleaser.ReleaseCOMObject(lPixelBlock)
            lPixelBlock = Nothing
        End Try

    End Function

    ''' <summary>
    ''' TopLeft gives the block's upper-left cell as a raster column and row, so adding the offset
    ''' inside the block gives the cell's position. A block whose TopLeft is (1024, 0), read at
    ''' offset (5, 2), yields column 1029, row 2.
    ''' </summary>
    Private Sub GetCurrentXY(ByVal vRasterCursor As IRasterCursor, _
                             ByVal vCurrentPixelBlockArrayPositionX As Integer, _
                             ByVal vCurrentPixelBlockArrayPositionY As Integer, _
                             ByRef vX As Integer, _
                             ByRef vY As Integer)

        Dim lPoint As IPnt = Nothing
        Try
            ' TopLeft.X and TopLeft.Y returns always fractions of integer values
            ' therefore round before conversion
            lPoint = vRasterCursor.TopLeft
            Dim lTopLeftX As Integer = CType(Math.Round(lPoint.X), Integer)
            Dim lTopLeftY As Integer = CType(Math.Round(lPoint.Y), Integer)
            vX = lTopLeftX + vCurrentPixelBlockArrayPositionX
            vY = lTopLeftY + vCurrentPixelBlockArrayPositionY
        Catch ex As Exception
            Throw
        Finally
            ComReleaser.ReleaseCOMObject(lPoint)
            lPoint = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Works like Raster.GetWidthHeight but without logging. Nothing leaves the outputs unchanged,
    ''' and a raster without IRasterProps gives 0 and 0.
    ''' </summary>
    Public Sub GetWidthHeight(ByVal vRaster As IRaster, _
                              ByRef vWidth As Integer, _
                              ByRef vHeight As Integer)

        If vRaster IsNot Nothing Then
            Dim lRasterProps As IRasterProps = Nothing
            Try
                If TypeOf vRaster Is IRasterProps Then
                    lRasterProps = vRaster
                    vWidth = lRasterProps.Width
                    vHeight = lRasterProps.Height
                Else
                    vWidth = 0
                    vHeight = 0
                End If
            Catch ex As Exception
                Throw ex
            Finally
                lRasterProps = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing raster, for a raster without IRasterProps, or when NoDataValue
    ''' is not an array. Otherwise it returns the array element at vRasterBand, so the band index is
    ''' zero-based and must lie within the array.
    ''' </summary>
    Public Shared Function GetNoDataValue(ByVal vRaster As IRaster, _
                                     ByVal vRasterBand As Integer) As Object

        If vRaster IsNot Nothing Then
            Try
                If TypeOf vRaster Is IRasterProps Then
                    ' read the value of the no data property
                    Dim lNoDataValues As Object = CType(vRaster, IRasterProps).NoDataValue
                    ' if the returned object is a System.Array, then we are certain there
                    ' is an entry for each band/channel that was requested
                    If TypeOf lNoDataValues Is Array Then
                        Return CType(lNoDataValues, Array).GetValue(vRasterBand)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw ex
            Finally
            End Try
        End If
        Return Nothing
    End Function

#Region "IDisposable Support"
    Private mRaster As ESRI.ArcGIS.Geodatabase.IRaster
    Private mBandNumber As Integer
    Private mNoDataValue As Double
    Private mPixelBlockSizeX As Integer
    Private mPixelBlockSizeY As Integer
    ''' <summary>
    ''' Nothing until the first read creates it; after that it points at the current block.
    ''' </summary>
    Private mRasterCursor As IRasterCursor
    Private mCurrentPixelBlockArrayWidth As Integer
    Private mCurrentPixelBlockArrayHeight As Integer
    ''' <summary>
    ''' Nothing means the next read must fetch a block. It is set back to Nothing after the last
    ''' cell of each block.
    ''' </summary>
    Private mCurrentPixelBlockArray As Array
    ''' <summary>
    ''' Column offset of the next cell inside the current block; mCurrentPixelBlockArrayPositionY is
    ''' the matching row offset.
    ''' </summary>
    Private mCurrentPixelBlockArrayPositionX As Integer
    Private mCurrentPixelBlockArrayPositionY As Integer
    Private mTopLeftX As Double
    Private mTopLeftY As Double
    Public mCellSizeX As Double
    Public mCellSizeY As Double
    Private mRow As Integer

    ' Dient zur Erkennung überflüssiger Aufrufe.
    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the cursor and the raster are released as COM objects; the block array is left to
        ' the garbage collector.
        If Not Me.disposedValue Then
            If disposing Then
                ComReleaser.ReleaseCOMObject(mRasterCursor)
                ComReleaser.ReleaseCOMObject(mRaster)
                mRasterCursor = Nothing
                mRaster = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Diesen Code hinzufügen, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
