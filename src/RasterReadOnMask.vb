''' <summary>
''' Walks a mask raster cell by cell through a RasterReader and classifies each cell as valid data,
''' no-data, or end of input. A cell counts as no-data only when its value equals the reader's
''' NoDataValue exactly. Both ReadMaskNextValue overloads advance the same reader, so mixing them
''' still visits each cell once, in the reader's block order. Dispose releases the reader and,
''' through it, the raster's COM objects.
''' </summary>
Public Class RasterReadOnMask
    Implements IDisposable

    ''' <summary>
    ''' Created in the constructor and owned by this object. The block size given there decides the
    ''' order in which cells are visited.
    ''' </summary>
    Private mMaskReader As RasterReader
    Private disposedValue As Boolean

    Public Sub New(ByVal vMaskFullpath As String, _
                   ByVal vBandNumber As Integer, _
                   ByVal vPixelBlockSizeX As Integer, _
                   ByVal vPixelBlockSizeY As Integer)

        mMaskReader = New RasterReader(vMaskFullpath, vBandNumber, vPixelBlockSizeX, vPixelBlockSizeY)

    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes a second Dispose call do nothing. The reader is disposed only when
        ' disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                If mMaskReader IsNot Nothing Then
                    mMaskReader.Dispose()
                    mMaskReader = Nothing
                End If
                If mMaskReader IsNot Nothing Then
                    mMaskReader = Nothing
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

    Public Enum ReadNextValueMaskResult
        IsValidData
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
    Public Function ReadMaskNextValue(ByRef vX As Integer, _
                                  ByRef vY As Integer, _
                                  ByRef vNextValue As List(Of Double)) As ReadNextValueMaskResult
        Try
            ' A new list is assigned on every call, so any list the caller passed in is replaced
            ' rather than filled.
            vNextValue = New List(Of Double)
            Dim lMaskValue As Double
            ' On IsValidData, vNextValue holds one element, the mask value; on IsNodata and EndOfFile it
            ' comes back empty.
            Dim lHasValue As Boolean = mMaskReader.ReadNextValue(vX, vY, lMaskValue)
            If Not lHasValue Then
                Return ReadNextValueMaskResult.EndOfFile
            Else
                ' This is an exact floating-point comparison. If the reader could not obtain a
                ' no-data value, it reports 0.0, and mask cells holding 0 are then classed as
                ' no-data.
                If lMaskValue = mMaskReader.NoDataValue Then
                    Return ReadNextValueMaskResult.IsNodata
                Else
                    vNextValue.Add(lMaskValue)
                    Return ReadNextValueMaskResult.IsValidData
                End If
            End If
        Catch ex As Exception

            Throw ex
        End Try

    End Function

    Public Function ReadMaskNextValue() As ReadNextValueMaskResult
        Try

            Dim lMaskValue As Double
            ' This overload skips computing cell coordinates and returns no values. Otherwise the
            ' classification matches the overload above.
            Dim lHasValue As Boolean = mMaskReader.ReadNextValue(lMaskValue)
            If Not lHasValue Then
                Return ReadNextValueMaskResult.EndOfFile
            Else
                If lMaskValue = mMaskReader.NoDataValue Then
                    Return ReadNextValueMaskResult.IsNodata
                Else
                    Return ReadNextValueMaskResult.IsValidData
                End If
            End If
        Catch ex As Exception

            Throw ex
        End Try

    End Function

    Private Sub GetNextValueRaster(ByVal vRasterReader As RasterReader, _
                                   ByRef vNextValue As List(Of Double))

        Dim lX As Integer
        Dim lY As Integer
        Dim lValue As Double
        vRasterReader.ReadNextValue(lX, lY, lValue)
        vNextValue.Add(lValue)

    End Sub


End Class
