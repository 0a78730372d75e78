' Static helpers that open and create ArcObjects rasters on disk. Full-path overloads split the
' path into a directory and a file name and pass them to the (path, name) overloads, so every open
' goes through OpenRasterDataset(path, name), which opens a raster workspace on the directory and
' the named dataset inside it. OpenRaster and OpenRaster2 turn that dataset into its default
' raster and then release the dataset. The two creation methods write a new single-band 32-bit
' float dataset through Workspace.OpenRasterWorkspace2. Each method releases the COM objects it
' obtained in a Finally block, except the one it returns, which the caller then owns.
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
''' Holds only Shared members and keeps no state between calls.
''' </summary>
Public Class Raster

    ''' <summary>
    ''' Creates a Raster Dataset with Spatial Reference.
    ''' </summary>
    ''' <param name="vFilename">
    ''' Filename
    ''' </param>
    ''' <param name="vFormat">
    ''' Format
    ''' </param>
    Public Shared Sub CreateRaster(ByVal vWorkspace As String, _
                                   ByVal vFilename As String, _
                                   ByVal vFormat As String, _
                                   ByVal vColumnCount As Integer, _
                                   ByVal vRowCount As Integer, _
                                   ByVal vCellSizeX As Double, _
                                   ByVal vCellSizeY As Double, _
                                   ByVal aSpatialReference As ISpatialReference)

        Dim lEnvelope As IEnvelope = Nothing
        Dim lPoint As IPoint = Nothing
        Dim lRasterWorkspace2 As IRasterWorkspace2 = Nothing
        Dim lRasterDataset As IRasterDataset = Nothing
        ' The dataset always gets exactly one band of PT_FLOAT cells; callers cannot ask for more
        ' bands or another pixel type.
        Dim lNumBands As Integer = 1
        Try
            ' CreateRasterDataset treats the origin as the lower-left corner, fixed here at (0, 0)
            ' in the units of aSpatialReference. The extent therefore runs to (vColumnCount *
            ' vCellSizeX, vRowCount * vCellSizeY); for example, 100 columns of 30-unit cells give
            ' an X range of 0 to 3000.
            lPoint = New ESRI.ArcGIS.Geometry.Point
            lPoint.X = 0
            lPoint.Y = 0
            lRasterWorkspace2 = Workspace.OpenRasterWorkspace2(vWorkspace)
            ' The final True makes the dataset permanent. The dataset object is not handed back,
            ' so callers reopen the file by its path, for example with OpenRaster.
            lRasterDataset = lRasterWorkspace2.CreateRasterDataset(vFilename, vFormat, _
                                                                lPoint, vColumnCount, vRowCount, _
                                                                vCellSizeX, vCellSizeY, lNumBands, rstPixelType.PT_FLOAT, aSpatialReference, True)
        Catch ex As Exception
            ' Errors reach the caller without being logged, unlike in the other methods here.
            Throw ex
        Finally
            ' The workspace and dataset references are dropped here whether or not creation
            ' succeeded.
            ComReleaser.ReleaseCOMObject(lRasterWorkspace2)
            ComReleaser.ReleaseCOMObject(lRasterDataset)
            ComReleaser.ReleaseCOMObject(lEnvelope)
            ComReleaser.ReleaseCOMObject(lPoint)
            lRasterDataset = Nothing
            lRasterWorkspace2 = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Creates a Raster Dataset on Base by Raster
    ''' </summary>
    ''' <param name="vFilename">
    ''' File Name
    ''' </param>
    ''' <param name="vFormat">
    ''' Format
    ''' </param>
    Public Shared Sub CreateRasterFromBaseRaster(ByVal vBaseRasterFullFilePath As String, _
                                          ByVal vWorkspace As String, _
                                          ByVal vFilename As String, _
                                          ByVal vFormat As String)

        Dim lBaseRaster As IRaster = Nothing
        Dim lBaseRasterProps As IRasterProps = Nothing
        Dim lSpatialReference As ISpatialReference = Nothing
        Dim lEnvelope As IEnvelope = Nothing
        Dim lPoint As IPoint = Nothing
        Dim lCellSize As IPnt = Nothing
        Dim lRasterWorkspace2 As IRasterWorkspace2 = Nothing
        Dim lRasterDataset As IRasterDataset = Nothing
        Try
            ' The base raster supplies the grid. The lower-left corner of its extent becomes the
            ' origin, its Width and Height become the column and row counts, and its mean cell
            ' size and spatial reference are reused. A base of 200 x 150 cells of 25 units
            ' starting at (5000, 8000) yields a new 200 x 150 grid at the same place.
            lBaseRaster = OpenRaster(vBaseRasterFullFilePath)
            ' IRasterProps is reached on the same raster object through interface assignment.
            lBaseRasterProps = lBaseRaster
            lEnvelope = lBaseRasterProps.Extent
            lPoint = New ESRI.ArcGIS.Geometry.Point
            lPoint.X = lEnvelope.XMin
            lPoint.Y = lEnvelope.YMin
            lCellSize = lBaseRasterProps.MeanCellSize
            lSpatialReference = lBaseRasterProps.SpatialReference
            ' The band count and pixel type are not taken from the base. The new dataset is always
            ' one PT_FLOAT band, even when the base has several bands or integer cells.
            Dim lNumBands As Integer = 1
            lRasterWorkspace2 = Workspace.OpenRasterWorkspace2(vWorkspace)
            lRasterDataset = lRasterWorkspace2.CreateRasterDataset(vFilename, vFormat, _
                                                                lPoint, lBaseRasterProps.Width, lBaseRasterProps.Height, _
                                                                lCellSize.X, lCellSize.Y, lNumBands, _
                                                                rstPixelType.PT_FLOAT, lSpatialReference, True)
        Catch ex As Exception
            ' Failures are logged and then replaced by a plain Exception whose message is prefixed
            ' with the method name; the original exception is not attached as InnerException.
            Logfile.toFile("Error in CreateRasterFromBaseRaster()", ex)
            Throw New Exception("Error in CreateRasterFromBaseRaster(): " & ex.Message)
        Finally
            ' Every COM reference gathered above, including the extent, cell size and spatial
            ' reference read from the base, is released here whether creation succeeded or not.
            ComReleaser.ReleaseCOMObject(lBaseRaster)
            ComReleaser.ReleaseCOMObject(lBaseRasterProps)
            ComReleaser.ReleaseCOMObject(lRasterWorkspace2)
            ComReleaser.ReleaseCOMObject(lRasterDataset)
            ComReleaser.ReleaseCOMObject(lEnvelope)
            ComReleaser.ReleaseCOMObject(lPoint)
            ComReleaser.ReleaseCOMObject(lCellSize)
            ComReleaser.ReleaseCOMObject(lSpatialReference)
            lBaseRaster = Nothing
            lBaseRasterProps = Nothing
            lRasterWorkspace2 = Nothing
            lRasterDataset = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Opens a Raster Dataset by Path and Name
    ''' </summary>
    ''' <param name="path">
    ''' Full Path
    ''' </param>
    ''' <param name="name">
    ''' File Name
    ''' </param>
    ''' <returns>
    ''' Raster Dataset
    ''' </returns>
    Public Shared Function OpenRasterDataset(ByVal path As String, ByVal name As String) As IRasterDataset

        Dim lRasterDataset As IRasterDataset
        Dim lFactory As IWorkspaceFactory = Nothing
        Dim lWorkspace As IWorkspace = Nothing
        Dim lRasterWorkspace As IRasterWorkspace = Nothing
        Try
            ' A raster workspace is a directory. path must name the folder and name the file
            ' inside it, for example path C:\data and name dem.tif.
            lFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            ' The second argument of OpenFromFile is a parent window handle; 0 means no window for
            ' any prompts.
            lWorkspace = lFactory.OpenFromFile(path, 0)
            lRasterWorkspace = lWorkspace
            lRasterDataset = lRasterWorkspace.OpenRasterDataset(name)
        Catch ex As Exception
            Logfile.toFile("Error in OpenRasterDataset: " & System.IO.Path.Combine(path, name), ex)
            ' The rethrown exception keeps the original as InnerException and adds the combined
            ' path to its message, so callers can see which file failed.
            Throw New Exception(ex.Message & ": " & System.IO.Path.Combine(path, name), ex)
        Finally
            ' Only the factory and the workspace are released. The dataset is returned unreleased,
            ' so the caller owns it.
            ComReleaser.ReleaseCOMObject(lRasterWorkspace)
            ComReleaser.ReleaseCOMObject(lWorkspace)
            ComReleaser.ReleaseCOMObject(lFactory)
            lRasterWorkspace = Nothing
            lWorkspace = Nothing
            lFactory = Nothing
        End Try
        Return lRasterDataset
    End Function

    ''' <summary>
    ''' Opens a Raster Dataset by Full Path
    ''' </summary>
    ''' <param name="vFullpath">
    ''' Full Path (Directory with Filename and Extension)
    ''' </param>
    ''' <returns>
    ''' Raster Dataset
    ''' </returns>
    Public Shared Function OpenRasterDataset(ByVal vFullpath As String) As IRasterDataset

        Dim lRasterDataset As IRasterDataset
        Dim lPath As String
        Dim lName As String

        Try
            ' Splits a full path such as C:\data\dem.tif into C:\data and dem.tif for the (path,
            ' name) overload.
            lPath = System.IO.Path.GetDirectoryName(vFullpath)
            lName = System.IO.Path.GetFileName(vFullpath)
            lRasterDataset = OpenRasterDataset(lPath, lName)
        Catch ex As Exception
            Logfile.toFile("Error in OpenRasterDataset", ex)
            ' The inner overload has already logged the failure, so an error on this path is
            ' written to the log twice.
            Throw ex
        End Try
        Return lRasterDataset
    End Function

    ''' <summary>
    ''' Opens a Raster by path and Name
    ''' </summary>
    ''' <param name="path">
    ''' Full Path
    ''' </param>
    ''' <param name="name">
    ''' File Name
    ''' </param>
    ''' <returns>
    ''' Raster
    ''' </returns>
    Public Shared Function OpenRaster(ByVal path As String, ByVal name As String) As IRaster

        Dim lRaster As IRaster
        Dim lRasterDataset As IRasterDataset = Nothing
        Try
            ' CreateDefaultRaster supplies the raster that is returned. Once that raster exists,
            ' the dataset reference is no longer kept and is released in Finally.
            lRasterDataset = OpenRasterDataset(path, name)
            lRaster = lRasterDataset.CreateDefaultRaster
        Catch ex As Exception
            Logfile.toFile("Error in OpenRaster (Path: " & path & ", Raster: " & name & ")", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(lRasterDataset)
            lRasterDataset = Nothing
        End Try
        Return lRaster
    End Function

    ''' <summary>
    ''' Opens a Raster by path and Name
    ''' </summary>
    ''' <param name="path">
    ''' Full Path
    ''' </param>
    ''' <param name="name">
    ''' File Name
    ''' </param>
    ''' <returns>
    ''' Raster
    ''' </returns>
    Public Shared Function OpenRaster2(ByVal path As String, ByVal name As String) As IRaster2

        Dim lRaster As IRaster2
        Dim lRasterDataset As IRasterDataset = Nothing

        Try
            lRasterDataset = OpenRasterDataset(path, name)
            ' CreateDefaultRaster returns IRaster. Assigning it to an IRaster2 variable queries
            ' for that interface at run time, so an object without it raises InvalidCastException,
            ' which is logged and rethrown.
            lRaster = lRasterDataset.CreateDefaultRaster
        Catch ex As Exception
            Logfile.toFile("Error in OpenRaster2", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(lRasterDataset)
            lRasterDataset = Nothing
        End Try
        Return lRaster
    End Function

    ''' <summary>
    ''' Opens a Raster by Full Path
    ''' </summary>
    ''' <param name="vFullFileNamepath">
    ''' Full Raster Path (Directory with Filename and Extension)
    ''' </param>
    ''' <returns>
    ''' Raster
    ''' </returns>
    Public Shared Function OpenRaster2(ByVal vFullFileNamepath As String) As IRaster2

        Dim lRaster As IRaster2
        Dim lRasterDataset As IRasterDataset = Nothing

        Try
            ' Goes through the full-path OpenRasterDataset overload, which splits the path;
            ' otherwise this matches the (path, name) version.
            lRasterDataset = OpenRasterDataset(vFullFileNamepath)
            lRaster = lRasterDataset.CreateDefaultRaster
        Catch ex As Exception
            Logfile.toFile("Error in OpenRaster2", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(lRasterDataset)
            lRasterDataset = Nothing
        End Try
        Return lRaster
    End Function

    ''' <summary>
    ''' Opens a Raster by Full Path
    ''' </summary>
    ''' <param name="vFullpath">
    ''' Full Path (Directory with Filename and Extension)
    ''' </param>
    ''' <returns>
    ''' Raster
    ''' </returns>
    Public Shared Function OpenRaster(ByVal vFullpath As String) As IRaster

        Dim lRaster As IRaster
        Dim lPath As String
        Dim lName As String

        Try
            lPath = System.IO.Path.GetDirectoryName(vFullpath)
            lName = System.IO.Path.GetFileName(vFullpath)
            ' The path is split as in OpenRasterDataset(vFullpath). A failure is logged here,
            ' again in OpenRaster(path, name) and again in OpenRasterDataset.
            lRaster = OpenRaster(lPath, lName)
        Catch ex As Exception
            Logfile.toFile("Error in OpenRaster", ex)
            Throw ex
        End Try
        Return lRaster
    End Function

    ''' <summary>
    ''' Gets Width and Height of Raster
    ''' </summary>
    ''' <param name="vRaster">
    ''' Raster
    ''' </param>
    ''' <param name="vWidth">
    ''' Width
    ''' </param>
    ''' <param name="vHeight">
    ''' Height
    ''' </param>
    Public Shared Sub GetWidthHeight(ByVal vRaster As IRaster, _
                                     ByRef vWidth As Integer, _
                                     ByRef vHeight As Integer)

        ' When vRaster is Nothing, the ByRef outputs keep whatever values the caller passed in. A
        ' raster without IRasterProps yields 0 and 0.
        If vRaster IsNot Nothing Then
            Dim lRasterProps As IRasterProps = Nothing
            Try
                If TypeOf vRaster Is IRasterProps Then
                    lRasterProps = vRaster
                    ' Width is the column count and Height the row count, both in cells rather
                    ' than map units.
                    vWidth = lRasterProps.Width
                    vHeight = lRasterProps.Height
                Else
                    vWidth = 0
                    vHeight = 0
                End If
            Catch ex As Exception
                Logfile.toFile("Error in GetEnvelope", ex)
                Throw ex
            Finally
                lRasterProps = Nothing
            End Try
        End If
    End Sub

End Class
