Imports System.IO
Imports Xunit

''' <summary>
''' One run of the program on the inputs of ProgramRun, shared by the tests of jobs 1 to 3.
''' </summary>
Public Class CompleteRun
    Inherits ProgramRun

    ''' <summary>
    ''' The program runs once, while xUnit builds the fixture. Each test of CompleteRunTests then
    ''' only reads that run's output and grids. xUnit disposes the fixture after the class's last
    ''' test, which deletes the folder.
    ''' </summary>
    Public Sub New()
        Run(Arguments())
    End Sub

End Class

Public Class CompleteRunTests
    Implements IClassFixture(Of CompleteRun)

    Private ReadOnly mRun As CompleteRun

    Public Sub New(ByVal vRun As CompleteRun)
        mRun = vRun
    End Sub

    <Fact>
    Public Sub GeoClusterAndQuantErrorFollowTheMaskRowOrder()
        Assert.Equal(0, mRun.ExitCode)
        Assert.Contains("ExitCode = 0: Building of result rasters was successfull.", mRun.Output)
        ' The mask's nine valid cells are read top row first and left to right, and the k-th valid
        ' cell takes geospace line k. The second row starts with a masked cell, so it begins -9999
        ' 4.
        Assert.Equal({"1 2 -9999 3", "-9999 4 5 6", "7 8 9 -9999"}, mRun.ReadGrid("geo/Geo_Cluster"))
        ' Quant_Error is k/4 for line k, from 0.25 at the first valid cell to 2.25 at the ninth.
        Assert.Equal({"0.25 0.5 -9999 0.75", "-9999 1 1.25 1.5", "1.75 2 2.25 -9999"}, mRun.ReadGrid("geo/Quant_Error"))
    End Sub

    <Fact>
    Public Sub GeoMidGridsHoldTheirColumns()
        ' Each band column lands the same way: NDVI is k + 0.5 and DEM is 100 + k at the k-th
        ' valid cell.
        Assert.Equal({"1.5 2.5 -9999 3.5", "-9999 4.5 5.5 6.5", "7.5 8.5 9.5 -9999"}, mRun.ReadGrid("geo/NDVI"))
        Assert.Equal({"101 102 -9999 103", "-9999 104 105 106", "107 108 109 -9999"}, mRun.ReadGrid("geo/DEM"))
    End Sub

    <Fact>
    Public Sub SomGridsPutTheHighestSomYOnTop()
        ' The top row is som_y 1, where the lines for (0,1) and (1,1) give 0.03 and 0.04. The
        ' lines for (0,0) and (1,0) fill the bottom row with 0.01 and 0.02, in whatever order the
        ' file lists them.
        Assert.Equal({"0.03 0.04", "0.01 0.02"}, mRun.ReadGrid("som/UMatrix"))
        Assert.Equal({"3 4", "1 2"}, mRun.ReadGrid("som/SOM_Cluster"))
        Assert.Equal({"0.7 0.8", "0.5 0.6"}, mRun.ReadGrid("som/NDVI"))
        Assert.Equal({"30 40", "10 20"}, mRun.ReadGrid("som/DEM"))
    End Sub

End Class

Public Class MainTests

    <Fact>
    Public Sub MaskWithoutNoDataValueSkipsCellsEqualToZero()
        Using lRun As New ProgramRun
            lRun.WriteGrid("mask", Nothing, "0 5", "5 0")
            lRun.Run(lRun.Arguments())
            Assert.Equal(0, lRun.ExitCode)
            Assert.Equal({"-9999 1", "2 -9999"}, lRun.ReadGrid("geo/Geo_Cluster"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongNumberOfArgumentsEndsWithOneAndWritesNothing()
        Using lRun As New ProgramRun
            Dim lFiles As Integer = Directory.GetFileSystemEntries(lRun.Folder, "*", SearchOption.AllDirectories).Length
            ' Only ten of the eleven arguments are passed. The same entry count before and after
            ' shows that nothing was created.
            lRun.Run(lRun.Arguments().Take(10).ToArray())
            Assert.Equal(1, lRun.ExitCode)
            Assert.Contains("ExitCode = 1: Function arguments are missing.", lRun.Output)
            Assert.Equal(lFiles, Directory.GetFileSystemEntries(lRun.Folder, "*", SearchOption.AllDirectories).Length)
        End Using
    End Sub

    <Fact>
    Public Sub MissingResultsFolderEndsWithTwo()
        Using lRun As New ProgramRun
            Dim lArguments() As String = lRun.Arguments()
            lArguments(0) = lRun.PathOf("missing")
            lRun.Run(lArguments)
            Assert.Equal(2, lRun.ExitCode)
            Assert.Contains("ExitCode = 2: Workspace doesn't exist. (" & lArguments(0) & ")", lRun.Output)
        End Using
    End Sub

    <Fact>
    Public Sub MissingMaskGridEndsWithThreeAndIsLogged()
        Using lRun As New ProgramRun
            Dim lArguments() As String = lRun.Arguments()
            ' The geo folder, which ProgramRun creates, stays empty and som is never made. So the
            ' mask is checked before any result raster is written.
            lArguments(3) = lRun.PathOf("nomask")
            lRun.Run(lArguments)
            Assert.Equal(3, lRun.ExitCode)
            Assert.Contains("ExitCode = 3: Some raster files or folders are missing.", lRun.Output)
            Assert.Contains(lArguments(3), File.ReadAllText(lRun.PathOf("SOM.log")))
            Assert.Empty(Directory.GetFileSystemEntries(lRun.PathOf("geo")))
            Assert.False(Directory.Exists(lRun.PathOf("som")))
        End Using
    End Sub

    <Fact>
    Public Sub GeoSpaceHeaderWithoutQErrorEndsWithFourAndIsLogged()
        Using lRun As New ProgramRun
            Dim lLines() As String = File.ReadAllLines(lRun.PathOf("geospace.txt"))
            ' Only the q_error column loses its name. The run ends with 4 rather than 3, so the
            ' inputs were found before the header was rejected.
            lLines(0) = lLines(0).Replace("q_error", "error")
            File.WriteAllLines(lRun.PathOf("geospace.txt"), lLines)
            lRun.Run(lRun.Arguments())
            Assert.Equal(4, lRun.ExitCode)
            Assert.Contains("ExitCode = 4: Error while calculating result rasters.", lRun.Output)
            Dim lLog As String = File.ReadAllText(lRun.PathOf("SOM.log"))
            Assert.Contains("Formatting of the header file in " & lRun.PathOf("geospace.txt") & " is incompatible.", lLog)
            Assert.Contains("WriteOutputRasterGeoSpace: ", lLog)
        End Using
    End Sub

End Class
