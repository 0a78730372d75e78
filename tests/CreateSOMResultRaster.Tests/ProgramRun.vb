Imports System.Diagnostics
Imports System.IO

''' <summary>
''' A temporary folder with a 4 x 3 mask grid, a geospace file for its 9 valid cells and a somspace
''' file for a 2 x 2 map with N = 2, and a run of the built program on them under mono, as the start
''' command runs it.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "CreateSOMResultRaster_" & Guid.NewGuid().ToString("N"))
    Public ExitCode As Integer
    Public Output As String

    Public Sub New()
        Directory.CreateDirectory(PathOf("geo"))
        WriteGrid("mask", "NODATA_value -9999", "1 1 -9999 1", "-9999 1 1 1", "1 1 1 -9999")
        ' Data field i lines up with header field i+1: cluster k, q_error k/4, NDVI k+0.5, DEM 100+k.
        Dim lGeoSpace As New List(Of String) From {"id x y som_x som_y cluster q_error b_NDVI b_DEM"}
        For k As Integer = 1 To 9
            lGeoSpace.Add(String.Format("0 0 0 0 {0} {1} {0}.5 {2}", k, k * 25 / 100, 100 + k))
        Next
        File.WriteAllLines(PathOf("geospace.txt"), lGeoSpace)
        File.WriteAllLines(PathOf("somspace.txt"), {"ID som_x som_y b_NDVI b_DEM umatrix cluster",
                                                    "0 0 0.5 10 0.01 1", "1 1 0.8 40 0.04 4", "0 1 0.7 30 0.03 3", "1 0 0.6 20 0.02 2"})
    End Sub

    Public Function PathOf(ByVal vName As String) As String
        Return Path.Combine(Folder, vName)
    End Function

    ''' <summary>
    ''' The 11 arguments for the files in Folder.
    ''' </summary>
    Public Function Arguments() As String()
        Return {Folder, PathOf("geo"), PathOf("som"), PathOf("mask"), PathOf("geospace.txt"), PathOf("geo/Geo_Cluster"),
                PathOf("somspace.txt"), PathOf("som/SOM_Cluster"), "2", "2", "2"}
    End Function

    ''' <summary>
    ''' Writes a grid whose rows are given, top row first, with the NODATA_value line given or none.
    ''' </summary>
    Public Sub WriteGrid(ByVal vName As String, ByVal vNoDataLine As String, ByVal ParamArray vRows() As String)
        Directory.CreateDirectory(PathOf(vName))
        Dim lLines As New List(Of String) From {"ncols " & vRows(0).Split(" "c).Length, "nrows " & vRows.Length, "xllcorner 100", "yllcorner 200", "cellsize 10"}
        If vNoDataLine IsNot Nothing Then lLines.Add(vNoDataLine)
        lLines.AddRange(vRows)
        File.WriteAllLines(Path.Combine(PathOf(vName), "grid.asc"), lLines)
    End Sub

    ''' <summary>
    ''' The rows of a grid that the program created, top row first.
    ''' </summary>
    Public Function ReadGrid(ByVal vName As String) As String()
        Return File.ReadAllLines(Path.Combine(PathOf(vName), "grid.asc")).Skip(6).ToArray()
    End Function

    Public Function Run(ByVal vArguments() As String) As ProgramRun
        Dim lExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CreateSOMResultRaster.exe")
        Dim lStart As New ProcessStartInfo("mono", """" & lExe & """ " & String.Join(" ", vArguments.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Folder}
        Using lProcess As Process = Process.Start(lStart)
            Output = lProcess.StandardOutput.ReadToEnd()
            lProcess.WaitForExit()
            ExitCode = lProcess.ExitCode
        End Using
        Return Me
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
