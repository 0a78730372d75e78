' Writes float values cell by cell into one band of an existing raster, passing them through a
' raster cursor one pixel block at a time. The constructors open the raster and choose a block
' size, then MyNew reads the band's NoData value, creates the cursor and loads the first block.
' Each WriteNextValue call fills the next cell of the current block in row order. When the block's
' last cell is set, SavePixelBlock writes the block back and OpenNextPixelBlock moves the cursor
' on. Dispose releases the COM objects held between calls.
Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports CreateSOMResultRaster.RasterReader

Public Class RasterWriter
    Implements IDisposable

#Region "member"
    Private mRaster As IRaster
    Private mRaster2 As IRaster2 = Nothing
    ''' <summary>
    ''' One-based band number; every lookup into a band array subtracts 1.
    ''' </summary>
    Private mBandNumber As Integer
    ''' <summary>
    ''' Written in place of Nothing values; stays 0 when the raster gives no usable NoData value.
    ''' </summary>
    Private mNoDataValue As Single
    Private mOutputRasterCursor As IRasterCursor
    Private mOutputRasterEdit As IRasterEdit = Nothing
    Private mOutputPixelBlock3 As IPixelBlock3 = Nothing
    Private mOutputPixelData As System.Array = Nothing
    ''' <summary>
    ''' Requested block size, used only to size the cursor.
    ''' </summary>
    Private mPixelBlockSizeX As Integer
    Private mPixelBlockSizeY As Integer
    ''' <summary>
    ''' Column and row of the next cell to write inside the current block.
    ''' </summary>
    Private mCurrentX As Integer
    Private mCurrentY As Integer

#End Region

#Region "Constructor"
    ''' <summary>
    ''' BlockSizeType.Default asks for 1024 by 1024 blocks. OneRowAllPixels asks for blocks one row
    ''' high and as wide as the raster, so a 500-column raster gets 500 by 1 blocks, each a full
    ''' row. Any other value leaves both sizes at 0.
    ''' </summary>
    Public Sub New(vRasterFullFilepath As String, vBandNumber As Integer, vBlockSizeType As BlockSizeType)
        mRaster = Raster.OpenRaster(vRasterFullFilepath)
        Dim tmpBlockSizeX As Integer
        Dim tmpBlockSizeY As Integer
        Select Case vBlockSizeType
            Case BlockSizeType.Default
                tmpBlockSizeX = 1024
                tmpBlockSizeY = 1024
            Case BlockSizeType.OneRowAllPixels 'SOM work this way!
                Dim tmpHeight As Integer
                GetWidthHeight(mRaster, tmpBlockSizeX, tmpHeight)
                tmpBlockSizeY = 1
            Case Else
        End Select
        MyNew(vBandNumber, tmpBlockSizeX, tmpBlockSizeY)
    End Sub

    ''' <summary>
    ''' Takes the block size directly instead of deriving it from a BlockSizeType.
    ''' </summary>
    Public Sub New(vRasterFullpath As String, vBandNumber As Integer, vPixelBlockSizeX As Integer, vPixelBlockSizeY As Integer)
        mRaster = Raster.OpenRaster(vRasterFullpath)
        MyNew(vBandNumber, vPixelBlockSizeX, vPixelBlockSizeY)
    End Sub

    Private Sub MyNew(vBandNumber As Integer, vPixelBlockSizeX As Integer, vPixelBlockSizeY As Integer)

        mBandNumber = vBandNumber
        ' The band number is one-based but the NoData array is indexed from zero, so band 1 reads
        ' element 0.
        Dim tmpNoDataValue = GetNoDataValue(mRaster, vBandNumber - 1)
        ' A failed conversion is swallowed and the NoData value keeps its default of 0; a Nothing
        ' result also converts to 0.
        Try
            mNoDataValue = CSng(tmpNoDataValue)
        Catch ex As Exception

        End Try


        mPixelBlockSizeX = vPixelBlockSizeX
        mPixelBlockSizeY = vPixelBlockSizeY

        mCurrentX = 0
        mCurrentY = 0

        ' The cursor takes its block size as a point, with X as columns and Y as rows.
        Dim newPnt As IPnt = New ESRI.ArcGIS.Geodatabase.Pnt
        newPnt.X = mPixelBlockSizeX
        newPnt.Y = mPixelBlockSizeY


        ' Output

        mRaster2 = CType(mRaster, IRaster2)
        mOutputRasterCursor = mRaster2.CreateCursorEx(newPnt)
        ' The editor is the same raster object the cursor reads from, so writes go back to that
        ' raster.
        mOutputRasterEdit = CType(mRaster2, ESRI.ArcGIS.DataSourcesRaster.IRasterEdit)


        ' Loads the first block now so that WriteNextValue can write from its first call.
        OpenNextPixelBlock()

    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So para detectar llamadas redundantes

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag is set even when disposing is False, so a second Dispose call releases nothing
        ' again.
        If Not Me.disposedValue Then
            If disposing Then
                ' Released from the pixel data up to the raster, then each field is cleared so
                ' that later calls meet Nothing instead of a released object.
                ComReleaser.ReleaseCOMObject(mOutputPixelData)
                ComReleaser.ReleaseCOMObject(mOutputPixelBlock3)
                ComReleaser.ReleaseCOMObject(mOutputRasterEdit)
                ComReleaser.ReleaseCOMObject(mOutputRasterCursor)
                ComReleaser.ReleaseCOMObject(mNoDataValue)
                ComReleaser.ReleaseCOMObject(mBandNumber)
                ComReleaser.ReleaseCOMObject(mRaster2)
                ComReleaser.ReleaseCOMObject(mRaster)


                mOutputPixelData = Nothing
                mOutputPixelBlock3 = Nothing
                mOutputRasterEdit = Nothing
                mOutputRasterCursor = Nothing
                mNoDataValue = 0
                mBandNumber = 0
                mRaster2 = Nothing
                mRaster = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic agrega este código para implementar correctamente el patrón descartable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambie este código. Coloque el código de limpieza en Dispose (bDisposing As Boolean) arriba.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Nothing is written as the band's NoData value. Only the block held in memory changes here. A
    ''' block reaches the raster once its last cell is set, so a partly filled final block needs an
    ''' explicit SavePixelBlock call.
    ''' </summary>
    Public Sub WriteNextValue(vNextValue As Single?)
        Try
            Dim tmpValue As Single
            If vNextValue Is Nothing Then
                tmpValue = mNoDataValue
            Else
                tmpValue = vNextValue.Value
            End If
            ' The pixel array is indexed column first, then row.
            mOutputPixelData.SetValue(tmpValue, mCurrentX, mCurrentY)


            ' With a 3 x 2 block, writes go to (0,0), (1,0), (2,0), then (0,1) to (2,1). The sixth
            ' write saves the block and opens the next one. Edge blocks may be smaller than the
            ' requested size, so the walk uses the block's own Width and Height.
            If mCurrentX < mOutputPixelBlock3.Width - 1 Then
                mCurrentX += 1
            Else
                mCurrentX = 0
                If mCurrentY < mOutputPixelBlock3.Height - 1 Then
                    mCurrentY += 1
                Else
                    'save pixelBlock
                    SavePixelBlock()

                    OpenNextPixelBlock()

                    ' mCurrentX was already reset to 0, so both indexes now point at the new
                    ' block's first cell.
                    mCurrentY = 0
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The first call, made while no block is loaded, reads the cursor's current block without
    ''' advancing. Later calls move the cursor with Next first. The previous block and its array are
    ''' released before the new ones replace them.
    ''' </summary>
    Public Sub OpenNextPixelBlock()

        If mOutputPixelBlock3 IsNot Nothing Then
            mOutputRasterCursor.Next()
        End If


        ComReleaser.ReleaseCOMObject(mOutputPixelBlock3)
        ComReleaser.ReleaseCOMObject(mOutputPixelData)


        mOutputPixelBlock3 = CType(mOutputRasterCursor.PixelBlock, IPixelBlock3)
        mOutputPixelData = CType(mOutputPixelBlock3.PixelData((mBandNumber - 1)), System.Array)


    End Sub

    ''' <summary>
    ''' Puts the edited array back into the block's band and writes the block at the cursor's
    ''' top-left corner, which is where the block was read from.
    ''' </summary>
    Public Sub SavePixelBlock()
        mOutputPixelBlock3.PixelData((mBandNumber - 1)) = mOutputPixelData
        Dim newPixelBlock As IPixelBlock = CType(mOutputPixelBlock3, IPixelBlock)
        mOutputRasterEdit.Write(mOutputRasterCursor.TopLeft, newPixelBlock)

        ' Delete all lock
        mOutputRasterEdit.Refresh()
    End Sub

    ''' <summary>
    ''' Leaves the ByRef values untouched when vRaster is Nothing and sets both to 0 when the raster
    ''' does not expose raster properties.
    ''' </summary>
    Public Sub GetWidthHeight(vRaster As IRaster, ByRef vWidth As Integer, ByRef vHeight As Integer)
        If vRaster IsNot Nothing Then
            Dim tmpRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = Nothing
            Try

                If TypeOf vRaster Is IRasterProps Then
                    tmpRasterProps = CType(vRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)


                    vWidth = tmpRasterProps.Width
                    vHeight = tmpRasterProps.Height
                Else
                    vWidth = 0
                    vHeight = 0
                End If

            Catch ex As Exception
                Throw ex
            Finally
                tmpRasterProps = Nothing
            End Try

        End If
    End Sub


#Region "sharedjunk"


    ''' <summary>
    ''' Returns the NoData entry for a zero-based band index, so index 0 gives the first band. The
    ''' result is Nothing when the raster is Nothing, lacks raster properties, or reports NoData as
    ''' something other than an array. An index outside the array throws, and the error is rethrown.
    ''' </summary>
    Public Shared Function GetNoDataValue(vRaster As IRaster, vRasterBand As Integer) As Object
        If vRaster IsNot Nothing Then

            Try

                If TypeOf vRaster Is IRasterProps Then
                    Dim tmpNoDataValue = CType(vRaster, IRasterProps).NoDataValue

                    If TypeOf tmpNoDataValue Is Array Then
                        Return CType(tmpNoDataValue, Array).GetValue(vRasterBand)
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


#End Region

End Class
