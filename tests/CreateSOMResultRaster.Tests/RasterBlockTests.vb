Imports Xunit

''' <summary>
''' Block walks of the reader and the writer over ProgramRun's 4 x 3 mask, with blocks that don't
''' divide the raster, so that the edge blocks are smaller.
''' </summary>
Public Class RasterBlockTests

    <Fact>
    Public Sub ReaderGivesEachCellItsColumnAndRow()
        Using lRun As New ProgramRun, lReader As New RasterReader(lRun.PathOf("mask"), 0, 3, 2)
            Dim lPositions As New List(Of String)
            Dim lX, lY As Integer
            Dim lValue As Double
            While lReader.ReadNextValue(lX, lY, lValue)
                lPositions.Add(lX & "," & lY)
            End While
            Assert.Equal({"0,0", "1,0", "2,0", "0,1", "1,1", "2,1", "3,0", "3,1", "0,2", "1,2", "2,2", "3,2"}, lPositions)
        End Using
    End Sub

    <Fact>
    Public Sub WriterWithDefaultBlocksFillsARasterSmallerThanOneBlock()
        Using lRun As New ProgramRun
            Raster.CreateRasterFromBaseRaster(lRun.PathOf("mask"), lRun.Folder, "out", "grid")
            Using lWriter As New RasterWriter(lRun.PathOf("out"), 1, RasterReader.BlockSizeType.Default)
                For lValue As Integer = 1 To 12
                    lWriter.WriteNextValue(lValue)
                Next
            End Using
            Assert.Equal({"1 2 3 4", "5 6 7 8", "9 10 11 12"}, lRun.ReadGrid("out"))
        End Using
    End Sub

End Class
