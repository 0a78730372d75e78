' Reads a mask raster together with any number of data rasters, cell by cell and in lockstep. The
' constructor sets up the mask reader and fixes its block size. Each SetRaster call adds a data
' reader with that same block size, so all readers walk the same blocks in the same order.
' ReadNextValue advances the mask and every data reader once per call and hands back the data
' values only where the mask cell holds data.
Imports ESRI.ArcGIS.Geodatabase


Public Class RasterReaderMultipleWithMask
    Implements IDisposable

    Private mMaskReader As RasterReader
    ''' <summary>
    ''' Data readers in the order SetRaster added them; the values in ReadNextValue's list follow
    ''' this order.
    ''' </summary>
    Private mRasterReader As List(Of RasterReader)
    Private disposedValue As Boolean

    Public Sub New(ByVal vMaskFullpath As String, _
                   ByVal vBandNumber As Integer, _
                   ByVal vBlockSizeType As RasterReader.BlockSizeType)
        mMaskReader = New RasterReader(vMaskFullpath, vBandNumber, vBlockSizeType)
        mRasterReader = New List(Of RasterReader)
    End Sub

    Public Sub New(ByVal vMaskFullpath As String, _
                   ByVal vBandNumber As Integer, _
                   ByVal vPixelBlockSizeX As Integer, _
                   ByVal vPixelBlockSizeY As Integer)
        mMaskReader = New RasterReader(vMaskFullpath, vBandNumber, vPixelBlockSizeX, vPixelBlockSizeY)
        mRasterReader = New List(Of RasterReader)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mMaskReader IsNot Nothing Then
                    mMaskReader.Dispose()
                    mMaskReader = Nothing
                End If
                ' Each data reader is disposed along with the mask reader, so the rasters opened
                ' by SetRaster are released too.
                If mRasterReader IsNot Nothing Then
                    For i = 0 To mRasterReader.Count - 1
                        mRasterReader(i).Dispose()
                        mRasterReader(i) = Nothing
                    Next
                    mRasterReader = Nothing
                End If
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

    ''' <summary>
    ''' Call this before reading starts. A reader added after reads have begun starts at its own
    ''' first cell while the mask has already moved on.
    ''' </summary>
    Public Sub SetRaster(ByVal vRasterFullpath As String, _
                         ByVal vBandNumber As Integer)
        mRasterReader.Add(New RasterReader(vRasterFullpath, vBandNumber, mMaskReader.PixelBlockSizeX, mMaskReader.PixelBlockSizeY))
    End Sub

    Public Enum ReadNextValueResult
        OK
        IsNodata
        EndOfFile
    End Enum

    ''' <summary>
    ''' Reads the Next Value
    ''' </summary>
    ''' <param name="vX">
    ''' X Position
    ''' </param>
    ''' <param name="vY">
    ''' Y Position
    ''' </param>
    ''' <param name="vNextValue">
    ''' List of Next Value
    ''' </param>
    Public Function ReadNextValue(ByRef vX As Integer, _
                                  ByRef vY As Integer, _
                                  ByRef vNextValue As List(Of Double)) As ReadNextValueResult

        vNextValue = New List(Of Double)
        Dim lMaskValue As Double
        ' The data readers are advanced before the mask result is checked, even for no-data cells,
        ' so every reader stays on the same cell as the mask. Their own return values are not
        ' examined.
        Dim lHasValue As Boolean = mMaskReader.ReadNextValue(vX, vY, lMaskValue)
        Dim lValueList As New List(Of Double)
        For i = 0 To mRasterReader.Count - 1
            GetNextValueRaster(mRasterReader(i), lValueList)
        Next
        ' On EndOfFile and IsNodata, vNextValue stays the empty list created above. On OK it holds
        ' one value per data raster, so two rasters give a two-element list.
        If Not lHasValue Then
            Return ReadNextValueResult.EndOfFile
        Else
            If lMaskValue = mMaskReader.NoDataValue Then
                Return ReadNextValueResult.IsNodata
            Else
                vNextValue = lValueList
                Return ReadNextValueResult.OK
            End If
        End If


    End Function

    ''' <summary>
    ''' Reads one cell from a data reader and appends its value. The coordinates are discarded
    ''' because the mask reader's vX and vY already give the position.
    ''' </summary>
    Private Sub GetNextValueRaster(ByVal vRasterReader As RasterReader, _
                                   ByRef vNextValue As List(Of Double))

        Dim lX As Integer
        Dim lY As Integer
        Dim lValue As Double
        vRasterReader.ReadNextValue(lX, lY, lValue)
        vNextValue.Add(lValue)

    End Sub

End Class
