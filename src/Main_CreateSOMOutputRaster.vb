Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.Connection.Local
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices



''' <summary>
''' Entry module. It first writes grids over the mask raster (cluster, q_error, one grid per MID),
''' then grids for the map itself (U-matrix, cluster, one grid per MID), and prints the exit code at
''' the end.
''' </summary>
Module Main_CreateSOMOutputRaster


    ' Pfade zu den unterschiedlichen Workspaces für ESRI Format
    Public mWorkspacePath As String   ' Ablageort der Ergebnisdateien
    Public mWorkspacePathGeo As String  ' Verzeichnis des Geospace 
    Public mWorkspacePathSOM As String  ' Verzeichnis des SOMSpaces

    ' Dateinamen für die Output Files (RasterFormat)



    'Übergabeparameter der Eingabedateien Input GeoSOM
    Private mMaskRasterFullFileName As String
    Private mGeoSpaceTxtFullFileName As String
    Private mGeoClusterFullFileName As String
    Private mSOMSpaceTxtFullFileName As String 'GIP: OutputTable SOM_Space
    Private mSOMClusterFullFileName As String
    Private mSOMDim_X As String
    Private mSOMDim_Y As String

    ''' <summary>
    ''' This is the number of MID columns. It is converted to Integer when passed on and is used as
    ''' N for the header offsets.
    ''' </summary>
    Private mNumberMID As String


    ''' <summary>
    ''' These names are used both to create the grids and to open them for writing, so the two uses
    ''' must stay in step.
    ''' </summary>
    Private aFileNameRasterGeoSpaceCluster As String = "Geo_Cluster" ' Feldtypraster der WEKA Ergebnisdateien
    Private aFileNameRasterSOMSpaceCluster As String = "SOM_Cluster" ' Feldtypraster der WEKA Ergebnisdateien
    Private aFileNameRasterSOMSpaceUMatrix As String = "UMatrix" ' Feldtypraster der WEKA Ergebnisdateien
    Private aFileNameRasterQError As String = "Quant_Error"


    ' Tabellenstrukturnamen
    Private Spalte_som_x As String = "som_x"
    Private Spalte_som_y As String = "som_y"
    Private Spalte_q_error As String = "q_error" 'Qunatisierungsfehler Fehler sollte eigentlich q_error heissen (vs0.99)
    Private Spalte_cluster As String = "cluster"

    Private Spalte_UMatrix As String = "umatrix"

    Private m_AOLicenseInitializer As New LicenseInitializer

    Sub Main(ByVal args() As String)

        'Returnvalues: 0: Alles OK, 1: Argumente FEHLEN, 2 Workspace existiert nicht, 3 Dateien fehlen, 4 Error


        CheckOutArcGISLicense()
        Try

            ' Exactly 11 arguments are required; fewer or more give exit code 1 without any
            ' processing.
            If args.Length = 11 Then
                mWorkspacePath = args(0)
                mWorkspacePathGeo = args(1)
                mWorkspacePathSOM = args(2)

                mMaskRasterFullFileName = args(3)
                mGeoSpaceTxtFullFileName = args(4)
                mGeoClusterFullFileName = args(5)
                mSOMSpaceTxtFullFileName = args(6)
                mSOMClusterFullFileName = args(7)
                mSOMDim_X = args(8)
                mSOMDim_Y = args(9)
                mNumberMID = args(10)

            Else
                System.Environment.ExitCode = 1
                Exit Sub
            End If


            Console.WriteLine("Raster Output Argumente:")
            ' Pfadinformationen anzeigen
            For i As Integer = 0 To args.Count - 1
                Console.WriteLine(i & ":" & args(i))
            Next

            ' A missing results folder gives exit code 2 (set by FilesExists), a missing mask grid or
            ' geospace file exit code 3 with the missing paths in SOM.log; no step runs then.
            Dim lMissingData As List(Of String) = Nothing
            If Not FilesExists(mWorkspacePath, mMaskRasterFullFileName, mGeoSpaceTxtFullFileName, lMissingData) Then
                If System.Environment.ExitCode <> 2 Then
                    System.Environment.ExitCode = 3
                    PrintToLogfile(mWorkspacePath, "Some raster files or folders are missing.", lMissingData)
                End If
                Exit Sub
            End If

            Try

                ' The three steps run in this order, and any exception stops the rest. The catch
                ' below sets exit code 4 and leaves the inner Try without rethrowing.
                WriteOutputRasterGeoSpace(mGeoSpaceTxtFullFileName, mMaskRasterFullFileName, mGeoClusterFullFileName, mWorkspacePathGeo)
                Environment.ExitCode = 0
                ' Construct the output rasters for the best matching units
                ' From the file with the geospace results we construct for each MID a raster and 
                ' we write the results into the som_x|som_y and MID columns
                WriteOutputRasterGeoSpace_MID(mGeoSpaceTxtFullFileName, mMaskRasterFullFileName, mWorkspacePathGeo, mNumberMID)

                Environment.ExitCode = 0

                ' Both path arguments get the SOM workspace, so UMatrix, SOM_Cluster and the MID
                ' grids share one folder, and a MID with either fixed name would collide. The
                ' dimension strings convert implicitly to Integer here; a non-numeric value throws
                ' and ends as exit code 4.
                WriteOutputRasterSOMSpace(mSOMSpaceTxtFullFileName, mWorkspacePathSOM, mWorkspacePathSOM, mSOMDim_X, mSOMDim_Y, mNumberMID)
                Environment.ExitCode = 0


            Catch ex As Exception
                '-------------------------------------------------------------------------------------

                Environment.ExitCode = 4
                Exit Try

            End Try


        Catch ex As Exception
            '-------------------------------------------------------------------------------------
            Environment.ExitCode = 4
            ' Only failures outside the inner Try reach here, such as while printing the
            ' arguments. Finally still prints the code-4 message before the exception leaves Main.
            Throw ex

        Finally
            '#########################################################################################################################
            If System.Environment.ExitCode = 0 Then
                Console.WriteLine("ExitCode = " & System.Environment.ExitCode.ToString & ": Building of result rasters was successfull.")
            ElseIf System.Environment.ExitCode = 1 Then
                Console.WriteLine("ExitCode = " & System.Environment.ExitCode.ToString & ": Function arguments are missing.")
            ElseIf System.Environment.ExitCode = 2 Then
                Console.WriteLine("ExitCode = " & System.Environment.ExitCode.ToString & ": Workspace doesn't exist. (" & mWorkspacePath & ")")
            ElseIf System.Environment.ExitCode = 3 Then
                Console.WriteLine("ExitCode = " & System.Environment.ExitCode.ToString & ": Some raster files or folders are missing.")
            ElseIf System.Environment.ExitCode = 4 Then
                Console.WriteLine("ExitCode = " & System.Environment.ExitCode.ToString & ": Error while calculating result rasters.")
            End If
        End Try
        '#########################################################################################################################
    End Sub

#Region "TESTING"
    Private Sub SetTestdata(ByRef args() As String)
        '---------------------------------------------------------------------------------------------------------------------------
        'TESTING
        '---------------------------------------------------------------------------------------------------------------------------
        Try
            Dim lFullFileNameMaskRaster As String

            Dim lWorkspace As String = "d:\3_Austausch\SeltaNor\SOM\Test1"
            Dim lWorkspacePathGeoSpace As String = Path.Combine(lWorkspace, "GeoSpace")
            Dim lWorkspaceSOMSpace As String = Path.Combine(lWorkspace, "SOMSpace")

            Dim lFullFileNameGeoSpaceTxt As String = "d:\3_Austausch\SeltaNor\SOM\Test1\geospace.txt"
            Dim lFullFileNameGeoClusterMap As String
            Dim lFullFileNameSOMSpaceTxt As String = "d:\3_Austausch\SeltaNor\SOM\Test1\somspace.txt"
            lFullFileNameMaskRaster = "d:\3_Austausch\SeltaNor\SOM\Test1\Temp\mask"
            Dim lFullFileNameSOMClusterMap As String = Path.Combine(lWorkspacePathGeoSpace, "som_cluster")
            lFullFileNameGeoClusterMap = Path.Combine(lWorkspacePathGeoSpace, "geo_cluster")
            ReDim args(10)
            args(0) = lWorkspace
            args(1) = lWorkspacePathGeoSpace
            args(2) = lWorkspaceSOMSpace

            args(3) = lFullFileNameMaskRaster
            args(4) = lFullFileNameGeoSpaceTxt
            args(5) = lFullFileNameGeoClusterMap

            args(6) = lFullFileNameSOMSpaceTxt
            args(7) = lFullFileNameSOMClusterMap

            args(8) = 15 'mSOMDim_X
            args(9) = 15 'mSOMDim_Y

            args(10) = 2 'mNumberMID

            Try

                Directory.CreateDirectory(lWorkspacePathGeoSpace)
                Directory.CreateDirectory(lWorkspaceSOMSpace)


            Catch ex As Exception
                '-------------------------------------------------------------------------------------
                Throw ex

            End Try

        Catch ex As Exception
            '-------------------------------------------------------------------------------------
            Throw ex

        End Try
    End Sub

#End Region


#Region "Output Raster SOM Space"

    ''' <summary>
    ''' Writes the U-matrix, cluster and one grid per MID for the map, each X by Y cells, from the
    ''' SOM space file.
    ''' </summary>
    Private Sub WriteOutputRasterSOMSpace(ByVal vSOMSpaceFileFullFileName As String, ByVal vResultsFullFilePath As String,
                                          ByVal vWorkspace As String,
                                          ByVal vXDimensionofGenerateSOM As Integer, ByVal vYDimensionofGenerateSOM As Integer, ByVal vNumberMID As Integer)
        '.........................................................................................
        '+            vSOMSpaceFileFullFileName: Result File (GIP: out_som_space)
        Dim lSOMResultFileReader As SOMResultFileReader = Nothing

        ' Rasterwriter for the MIDs
        Dim lRasterWriterMIDs As List(Of RasterWriter) = Nothing

        ' Rasterwriter for the feature vector (MID) values
        Dim lRasterWriterUMatrix As RasterWriter = Nothing
        Dim lRasterWriterCluster As RasterWriter = Nothing



        Try

            ' Open the som_x|som_y result file (GIP: out_som_space)
            lSOMResultFileReader = New SOMResultFileReader(vSOMSpaceFileFullFileName, FileMode.Open)
            ' Start with the header
            ' Read header
            ' som_x|som_y|MID_1|MID_2|...|MID_N|umatrix|cluster
            Dim lHeader() As String = WriteOutputRasterSOMSpace_ReadHeader(lSOMResultFileReader)
            lSOMResultFileReader.Dispose()

            'nur die MIDs Listen
            Dim lListMIDs As New List(Of String)
            ' After the first header field is dropped the layout is
            ' som_x|som_y|MID_1..MID_N|umatrix|cluster, so positions 2 to Count-3 are the MIDs.
            ' For example, 7 fields give positions 2 to 4, three MIDs; 4 fields give none.
            For i As Integer = 2 To lHeader.Count - 3 'Keine Nummer als columnName
                'ListMIDS
                Dim lMID As String = lHeader(i).Remove(0, 2)
                lListMIDs.Add(lMID)
            Next i


            ' nur die Mids in Form von Rasterdateien
            ' Construct the output rasters for the model feature vector (MIDs)
            WriteOutputRasterSOMSpace_CreateOutputRaster(vWorkspace, lListMIDs, vXDimensionofGenerateSOM, vYDimensionofGenerateSOM)

            lRasterWriterMIDs = New List(Of RasterWriter)
            For i As Integer = 0 To lListMIDs.Count - 1
                ' Each writer opens the grid the list overload has just created at the same path,
                ' so creation must come first.
                lRasterWriterMIDs.Add(New RasterWriter(Path.Combine(vWorkspace, lListMIDs(i)), 1, RasterReader.BlockSizeType.OneRowAllPixels))
            Next i

            ' Construct the output rasters for the som_space info (SOM center)
            WriteOutputRasterSOMSpace_CreateOutputRaster(vResultsFullFilePath, aFileNameRasterSOMSpaceUMatrix, vXDimensionofGenerateSOM, vYDimensionofGenerateSOM)
            WriteOutputRasterSOMSpace_CreateOutputRaster(vResultsFullFilePath, aFileNameRasterSOMSpaceCluster, vXDimensionofGenerateSOM, vYDimensionofGenerateSOM)

            ' Create the Rasterwriter for the som_space info value
            Dim lOutputFullFileName As String = Path.Combine(vResultsFullFilePath, aFileNameRasterSOMSpaceUMatrix)
            ' The UMatrix grid was created just above under the same name; the writer expects it
            ' to exist.
            lRasterWriterUMatrix = New RasterWriter(lOutputFullFileName, 1, RasterReader.BlockSizeType.OneRowAllPixels)

            'som_x|som_y|MID_1|MID_2|...|MID_N|umatrix|cluster
            'Create the Rasterwriter for the SOM Space Cluster
            lOutputFullFileName = Path.Combine(vResultsFullFilePath, aFileNameRasterSOMSpaceCluster)

            lRasterWriterCluster = New RasterWriter(lOutputFullFileName, 1, RasterReader.BlockSizeType.OneRowAllPixels)


            'Für MID er DAtatableZelle schreiben
            Dim dtSomSpaceResult As DataTable = WriteSomspaceDatatable(vSOMSpaceFileFullFileName, lListMIDs)


            ' Each table row writes one value to every writer in sequence, so the row count should
            ' equal X times Y. A 15 x 15 map needs 225 rows.
            For i As Integer = 0 To dtSomSpaceResult.Rows.Count - 1

                'SOM Werte
                Dim lUMatrixValues As Single = dtSomSpaceResult.Rows(i).Item(Spalte_UMatrix)
                lRasterWriterUMatrix.WriteNextValue(lUMatrixValues)

                Dim lClusterValues As Integer = CInt(dtSomSpaceResult.Rows(i).Item(Spalte_cluster))
                lRasterWriterCluster.WriteNextValue(lClusterValues)

                For j As Integer = 0 To lListMIDs.Count - 1
                    Dim lFeatureVectorValue As Single = dtSomSpaceResult.Rows(i).Item(lListMIDs(j))
                    lRasterWriterMIDs(j).WriteNextValue(lFeatureVectorValue)
                Next


            Next i


            'Ende Funktion
        Catch ex As Exception
            '---------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterSOMSpace()", ex)
            Throw ex

        Finally
            ' Close the result files

            lSOMResultFileReader?.Dispose()
            If lRasterWriterMIDs IsNot Nothing Then
                For i As Integer = 0 To lRasterWriterMIDs.Count - 1
                    lRasterWriterMIDs(i).Dispose()
                Next
            End If
            lRasterWriterUMatrix?.Dispose()
            lRasterWriterCluster?.Dispose()

        End Try
    End Sub
    'Funktion vs0.99 analog Funktion: LastFile_ClusterForCsv bei SOM Programm
    Private Function WriteOutputRasterSOMSpace_ReadHeader(ByVal vSOMResultFileReader As SOMResultFileReader) As String()
        Dim lResult() As String
        Try

            ' Read in the header
            ' att_0 |som_y|som_i_y|som_j_y
            Dim lHeader() As String = vSOMResultFileReader.ReadNextValue
            ' ReDim takes the upper bound, so the result holds Count-1 entries: the header without
            ' its first field. A 5-field header yields 4 names.
            ReDim lResult(lHeader.Count - 2)
            Array.Copy(lHeader, 1, lResult, 0, lHeader.Count - 1)


            ' Check array values for containment of double "\" which must be reduced to single "\"
            'Problem: Result files are often OUT_GEOSPACE ="No Variante Without Columnname
            For i As Integer = 0 To lResult.Count - 1
                ' "\\" is two literal characters in VB, so each doubled backslash becomes a single
                ' one.
                If lResult(i).Contains("\\") Then lResult(i) = lResult(i).Replace("\\", "\")
            Next i
        Catch ex As Exception
            '---------------------------------------------------------------
            vSOMResultFileReader.Dispose()
            Throw ex
        End Try
        Return lResult
    End Function

    Private Function WriteOutputRasterSOMSpace_ReadHeader(ByVal vSOMResultFileReader As SOMResultFileReader, ByVal vNumberMID As Integer) As Dictionary(Of String, Integer)
        Dim lResult As Dictionary(Of String, Integer)
        Try

            ' Read in the header
            ' att_0 |som_y|som_i_y|som_j_y
            Dim lHeader() As String = vSOMResultFileReader.ReadNextValue
            Dim lColumnNames(lHeader.Count - 2) As String
            Array.Copy(lHeader, 1, lColumnNames, 0, lHeader.Count - 1)

            Dim lDictColumnNames As New Dictionary(Of String, Integer)

            For i As Integer = 2 To 2 + vNumberMID + 1
                Console.WriteLine("Spalte: " & i & lColumnNames(i))
                lDictColumnNames.Add(lColumnNames(i), i)
            Next i

            lResult = lDictColumnNames
        Catch ex As Exception
            '---------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterSOMSpace_ReadHeader()", ex)
            Throw ex

        Finally
            vSOMResultFileReader.Dispose()
        End Try
        Return lResult
    End Function
    'In der Methode Net als Data Table als Objectliste
    Private Function WriteSomspaceDatatable(ByVal vSOMSpaceFullFileName As String,
                                             ByVal vMIDFileNames As List(Of String)) As DataTable

        Try
            ' Create the dataset for holding the results of the SOM itself
            Dim lDatatable As New DataTable

            ' Column order matters: FillSomspaceDatatable writes som_x and som_y by positions 0
            ' and 1 and the MIDs by positions 2 to N+1. MID names must be distinct and must differ
            ' from som_x, som_y, umatrix and cluster, because Columns.Add throws on a duplicate
            ' name.
            lDatatable.Columns.Add(Spalte_som_x, GetType(Integer))
            lDatatable.Columns.Add(Spalte_som_y, GetType(Integer))

            For i As Integer = 0 To vMIDFileNames.Count - 1
                Dim lFileName As String = vMIDFileNames(i)
                lDatatable.Columns.Add(lFileName, GetType(Single))
            Next


            ' Add the values for the u-matrix and the cluster column
            lDatatable.Columns.Add(Spalte_UMatrix, GetType(Single))
            lDatatable.Columns.Add(Spalte_cluster, GetType(Integer))

            'Datensätze eintragen

            FillSomspaceDatatable(vSOMSpaceFullFileName, lDatatable, vMIDFileNames.Count)

            Return lDatatable
        Catch ex As Exception
            '---------------------------------------------------------------------------------------------------------
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Fills the table from the SOM space file, one row per line after the header, then sorts it
    ''' into raster order.
    ''' </summary>
    Private Sub FillSomspaceDatatable(ByVal vSOMSpaceFullFileName As String, ByRef vDatatable As DataTable, ByVal vNumberMID As Integer)
        Dim lSOMResultFileReader As SOMResultFileReader = Nothing
        Try
            ' This counts every line including the header, so the loop reads Count-1 data lines. A
            ' header plus 225 lines gives 225 rows. A blank line in the file counts too.
            Dim lNumberOfRows As Long = System.IO.File.ReadAllLines(vSOMSpaceFullFileName).Length
            Dim l As Integer = 1

            lSOMResultFileReader = New SOMResultFileReader(vSOMSpaceFullFileName, System.IO.FileMode.Open)
            ' Start with the header
            ' Read header
            ' som_x|som_y|MID_1|MID_2|...|MID_N|umatrix|cluster
            lSOMResultFileReader.ReadNextValue()

            'Beginn Datenschleife
            While l <= lNumberOfRows - 1

                ' Data fields 0 and 1 are read as som_x and som_y, though in the header they
                ' follow the dropped first field. This is the same one-field shift between header
                ' and data as in the geospace file.
                Dim lSOM() As String = lSOMResultFileReader.ReadNextValue
                ' Das Anlegen einer neuen Datenzeile liefert die Struktur des Datatable zurück
                Dim lRow As DataRow = vDatatable.NewRow

                'vs1.11 Inhaltliche und fachliche Anpassung , Cast Insert instead of Input and more unique exceptions

                'ROW Values aufteilen
                ' Part 1 (0 - 1): Insert som_x and som_y data into the output dataRow as integers
                For i As Integer = 0 To 1
                    ' Export the som_x, som_y values
                    lRow(i) = CInt(lSOM(i))
                Next i

                ' Insert MIDs
                For i As Integer = 2 To vNumberMID + 1
                    'export the MIDs 
                    lRow(i) = CSng(lSOM(i))
                Next i

                ' Add the umatrix and the cluster values
                lRow(Spalte_UMatrix) = CSng(lSOM(lSOM.Length - 2))
                ' umatrix and cluster are always the last two fields, whatever N is. The MIDs come
                ' from fields 2 to N+1, so a line needs at least N+4 fields to keep the two ranges
                ' apart. CInt and CSng parse with the current culture, so the file's decimal
                ' separator must match it.
                lRow(Spalte_cluster) = CInt(lSOM(lSOM.Length - 1))

                ' Now we add the datarow to the som_space datatable
                vDatatable.Rows.Add(lRow)

                l += 1
            End While

            ' Sort the datatable
            vDatatable.DefaultView.Sort = "som_y DESC, som_x ASC"
            ' The table is passed ByRef, so assigning the sorted copy here replaces the caller's
            ' table; with ByVal the caller would keep the unsorted rows. The order som_y
            ' descending, then som_x ascending, matches writers that fill one raster row at a time
            ' from the top. For a 2 x 2 map the rows come out as (0,1), (1,1), (0,0), (1,0).
            vDatatable = vDatatable.DefaultView.ToTable
        Catch ex As Exception
            '-----------------------------------------------------------------------------------
            Throw ex
        Finally
            lSOMResultFileReader.Dispose()

        End Try
    End Sub

    'Vs0.99 Funktion für QError hinzugefügt
    Private Sub WriteOutputRasterSOMSpace_CreateOutputRaster(ByVal vResultFullPath As String,
                                                                vFileNames As List(Of String),
                                                                vSOMSpace_X As Integer, vSOMSpace_y As Integer)
        Try
            If Directory.Exists(vResultFullPath) = False Then
                Directory.CreateDirectory(vResultFullPath)
            End If
            'Für die einzelnen XRaster gekapselt 
            For i As Integer = 0 To vFileNames.Count - 1
                ' The SOM grids are X cells wide and Y cells high, independent of the mask raster.
                Raster.CreateRaster(vResultFullPath, vFileNames(i), "grid",
                                            vSOMSpace_X, vSOMSpace_y, 1, 1, Nothing)
            Next i
        Catch ex As Exception
            '---------------------------------------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterSOMSpace_CreateOutputRaster() while creating empty rasters", ex)
            Throw ex
        End Try

    End Sub
    Private Sub WriteOutputRasterSOMSpace_CreateOutputRaster(ByVal vResultFullPath As String,
                                                                ByVal vFileName As String,
                                                                ByVal vSOMSpace_X As Integer, ByVal vSOMSpace_y As Integer)


        Try
            If Directory.Exists(vResultFullPath) = False Then
                Directory.CreateDirectory(vResultFullPath)
            End If
            'Für die einzelnen Raster
            ' Now try to create the raster.
            Raster.CreateRaster(vResultFullPath, vFileName, "grid",
                                        vSOMSpace_X, vSOMSpace_y, 1, 1, Nothing)
        Catch ex As Exception
            '---------------------------------------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterSOMSpace_CreateOutputRaster() while creating empty rasters", ex)
            Throw ex
        End Try

    End Sub

    Private Function WriteOutputRasterSOMSpace_ReadSOMFileRow(ByVal vSOMResultFileReader As SOMResultFileReader) As String()
        Return vSOMResultFileReader.ReadNextValue
    End Function

    Private Sub WriteOutputRasterSOMSpace_WriteMID(ByVal vRasterWriterMID As RasterWriter,
                                                   ByVal vValues As Single?)
        vRasterWriterMID.WriteNextValue(vValues)
    End Sub

    Private Sub WriteOutputRasterSOMSpace_WriteUMatrix(ByVal vRasterWriterUMatrix As RasterWriter,
                                                       ByVal vUMatrixValue As Single?)
        vRasterWriterUMatrix.WriteNextValue(vUMatrixValue)
    End Sub

    Private Sub WriteOutputRasterSOMSpace_WriteCluster(ByVal vRasterWriterCluster As RasterWriter,
                                                       ByVal vClusterValue As Single?)
        vRasterWriterCluster.WriteNextValue(vClusterValue)
    End Sub

    Private Sub CreateOutputRaster(ByVal vWorkspace As String, ByVal vFilename As String,
                                   ByVal vXDimension As Integer, ByVal vYDimension As Integer,
                                   ByVal vFormat As String)
        Dim lSpatialReference As ISpatialReference = Nothing
        Dim lPoint As IPoint = Nothing
        Dim lRasterWorkspace2 As IRasterWorkspace2 = Nothing
        Dim lRasterDataset As IRasterDataset = Nothing

        Try

            ' make the point for locating the raster layer's corner
            lPoint = New ESRI.ArcGIS.Geometry.Point
            lPoint.X = 0
            lPoint.Y = 0

            ' make sure the number of bands is set to 1, 2 for multiband image
            Dim lNumberOfBands As Integer = 1

            ' make sure the number of pyramid level is 0, with 0 we will be in control of build pyramids,with any other value 
            ' arcgis will build pyramid automatically, for integer we will use nearest neighbor although you add any 
            ' resampling method value
            Dim lNumberOfPyramidLevels As Integer = 1

            ' make sure the cell size should be 1 to write pixel by pixel
            Dim lResolution As Integer = 1

            ' open the output worksapce
            lRasterWorkspace2 = Workspace.OpenRasterWorkspace2(vWorkspace)

            lRasterDataset = lRasterWorkspace2.CreateRasterDataset(vFilename, vFormat, lPoint, vXDimension, vYDimension,
                                                                    lResolution, lResolution,
                                                                    lNumberOfBands, ESRI.ArcGIS.Geodatabase.rstPixelType.PT_FLOAT,
                                                                    lSpatialReference, True)


        Catch ex As Exception
            '----------------------------------------------------------------------------------------------------------------------------
            Logfile.toFile("Error in CreateModelRaster()", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(lRasterWorkspace2)
            ComReleaser.ReleaseCOMObject(lRasterDataset)
            ComReleaser.ReleaseCOMObject(lRasterWorkspace2)
        End Try
    End Sub

#End Region


#Region "Output Raster Geo Space"


    'Alle Werte in der Geo.Space werden eingefügt
    ' Read the GEO_i_j.txt|clusters.txt File and store som_x, som_y, cluster data in a rasterfile


    Private Sub WriteOutputRasterGeoSpace(ByVal vGeoSpaceFullFileName As String, ByVal vMaskRasterFullFileName As String,
                                          ByVal vGeoClusterRasterFullFileName As String, ByVal vWorkspacePath As String)

        ' Temp-Raster für Demensionsabfrage
        Dim lRaster As IRaster = Nothing

        'Reader und Writer zum Lesen und Schreiben der Ergebnisdateien.
        Dim lMaskRasterFileReader As RasterReadOnMask = Nothing

        Dim lGeoResultFileReader As SOMResultFileReader = Nothing
        Dim lGeoResultFileReader2 As SOMResultFileReader = Nothing 'Zweiter Reader wird nur für die ZeilenAnzahl zur Ermittlung zur Raster Dimension gebraucht

        Dim lRasterWriterGeoCluster As RasterWriter = Nothing
        Dim lRasterWriterGeoClusterQError As RasterWriter = Nothing

        Try
            'Öffnen der Prozessdateien
            ' FileMode ist eigentlich immer Open
            Dim lFileMode = IO.FileMode.Open
            ' WriteOutputRasterGeoSpace_ReadHeader disposes this reader in its Finally, so after
            ' the header only lGeoResultFileReader2 is read. The Finally below disposes it again.
            lGeoResultFileReader = New SOMResultFileReader(vGeoSpaceFullFileName, lFileMode)

            ' Get from the header the column numbers of the rasterName, som_x, som_y and cluster column

            ' Start with the header
            Dim lHeaderDictionary As Dictionary(Of String, Integer) = WriteOutputRasterGeoSpace_ReadHeader(lGeoResultFileReader)

            ' As a first step we need the dimensions of the raster to be created.
            ' We use one of the model rasters to get this information
            ' Use one of the MID raster (NDVI_02_l.img) in the GeoSpace folder for this purpose
            ' Open the maskRaster

            lRaster = Raster.OpenRaster(vMaskRasterFullFileName)
            Dim lWidth As Integer = 0
            Dim lHeight As Integer = 0
            Raster.GetWidthHeight(lRaster, lWidth, lHeight)

            ' Die ansonsten in der GeoSpace Datei enthaltenen Zeilennummern nicht lesen
            Dim lMaskBandNumber As Integer = 0
            Dim lPixelBlockSizeY As Integer = 1


            ' Now we can create the output raster for the geo cluster information
            ' das Blocking wäre somit vorgegeben.
            WriteOutputRasterGeoSpace_CreateOutputRaster(vMaskRasterFullFileName, vWorkspacePath)

            ' The writer opens the path given as argument 5, while the empty grid was created as
            ' Geo_Cluster in vWorkspacePath. The argument must name that same grid.
            lRasterWriterGeoCluster = New RasterWriter(vGeoClusterRasterFullFileName, 1, RasterReader.BlockSizeType.OneRowAllPixels)
            ' This path is built from the same name used when the grid was created just before, so
            ' the writer opens that grid.
            Dim lResultQErrorFullFile As String = Path.Combine(vWorkspacePath, aFileNameRasterQError)

            lRasterWriterGeoClusterQError = New RasterWriter(lResultQErrorFullFile, 1, RasterReader.BlockSizeType.OneRowAllPixels)


            ' Prepare the reading of the GEO_i_j.txt|clusters.txt file
            ' We need two readers because we need to look ahead

            ' Create the two readers
            lGeoResultFileReader2 = New SOMResultFileReader(vGeoSpaceFullFileName, lFileMode)


            ' Skip the header so we are ready to read line by line
            WriteOutputRasterGeoSpace_ReadSOMFileRow(lGeoResultFileReader2)

            ' Now move row by row through the mask raster and process row by row of the result_geo_i_j file

            ' open a raster reader on the mask raster file to check if a cell value is nodata
            lMaskRasterFileReader = New RasterReadOnMask(vMaskRasterFullFileName, lMaskBandNumber, lWidth, lPixelBlockSizeY)

            ' Process the result row by row and column by column (only column 0 (holding the som place) is needed from this file
            ' read value from source raster file
            Dim lMaskRasterValue As RasterReadOnMask.ReadNextValueMaskResult

            lMaskRasterValue = lMaskRasterFileReader.ReadMaskNextValue       ' read the next pixel value from the mask raster file

            While lMaskRasterValue <> RasterReadOnMask.ReadNextValueMaskResult.EndOfFile

                ' Exactly one data line of the geospace file is consumed for each valid mask cell,
                ' in the mask's row-by-row order; nodata cells consume none. The file must
                ' therefore hold as many data lines as the mask has valid cells.
                If lMaskRasterValue = RasterReadOnMask.ReadNextValueMaskResult.IsValidData Then

                    ' We have to read at least one line from the GeoSpace-result file

                    Dim lGeoSpaceResultFileLine() As String = WriteOutputRasterGeoSpace_ReadSOMFileRow(lGeoResultFileReader2)
                    ' The dictionary index counts header fields after the first one was dropped,
                    ' but it is applied to the data line as it is. So data field i must line up
                    ' with header field i+1. If header and data had the same columns, every lookup
                    ' would read the column left of the named one.
                    Dim lGeoClusterValue As Single = lGeoSpaceResultFileLine(lHeaderDictionary(Spalte_cluster)) 'Name von Spaltenname D.h. cluster
                    WriteOutputRasterGeoSpace_WriteValue(lRasterWriterGeoCluster, lGeoClusterValue)

                    Dim lGeoQErrorValue As Single = lGeoSpaceResultFileLine(lHeaderDictionary(Spalte_q_error))
                    WriteOutputRasterGeoSpace_WriteValue(lRasterWriterGeoClusterQError, lGeoQErrorValue)

                ElseIf lMaskRasterValue = RasterReadOnMask.ReadNextValueMaskResult.IsNodata Then
                    ' Nothing reaches the writer as an empty Single?, and no file line is consumed
                    ' for a masked cell.
                    WriteOutputRasterGeoSpace_WriteValue(lRasterWriterGeoCluster, Nothing)
                    WriteOutputRasterGeoSpace_WriteValue(lRasterWriterGeoClusterQError, Nothing)
                End If
                lMaskRasterValue = lMaskRasterFileReader.ReadMaskNextValue

            End While

        Catch ex As Exception
            '----------------------------------------------------------------------------------------------------------------------
            Logfile.toFile("WriteOutputRasterGeoSpace", ex)
            Throw ex
        Finally
            ' Close all raster and files
            ComReleaser.ReleaseCOMObject(lRaster)
            'schließt
            lGeoResultFileReader?.Dispose()
            lMaskRasterFileReader?.Dispose()
            lGeoResultFileReader2?.Dispose()
            lRasterWriterGeoClusterQError?.Dispose()
            lRasterWriterGeoCluster?.Dispose()

            lRaster = Nothing
        End Try

    End Sub

#Region "GeoSpaceMID"
    ''' <summary>
    ''' Writes one grid per MID over the mask raster, taking values from the header columns found by
    ''' WriteOutputRasterGeoSpace_ReadHeaderBMU.
    ''' </summary>
    Private Sub WriteOutputRasterGeoSpace_MID(ByVal vGeoSpaceFullFileName As String, ByVal vMaskRasterFullFileName As String, ByVal vWorkspacePath As String, ByVal vNumberMID As Integer)

        ' Temp-Raster für Demensionsabfrage
        Dim lRaster As IRaster = Nothing
        'Reader und Writer zum Lesen und Schreiben der Ergebnisdateien.
        Dim lMaskRasterFileReader As RasterReadOnMask = Nothing

        Dim lGeoResultFileReader As SOMResultFileReader = Nothing
        Dim lGeoResultFileReader2 As SOMResultFileReader = Nothing

        Dim lListRasterWriterGeoMid As List(Of RasterWriter) = Nothing
        Try
            'Öffnen der Prozessdateien Outputoption
            ' FileMode ist eigentlich immer Open
            Dim lFileMode = IO.FileMode.Open
            lGeoResultFileReader = New SOMResultFileReader(vGeoSpaceFullFileName, lFileMode)
            ' Get from the header the column numbers of the rasterName, som_x, som_y and cluster column
            ' Start with the header
            Dim lHeaderDictionaryMIDs As Dictionary(Of String, Integer) = WriteOutputRasterGeoSpace_ReadHeaderBMU(lGeoResultFileReader, vNumberMID)
            lGeoResultFileReader.Dispose()

            ' As a first step we need the dimensions of the raster to be created.
            ' We use one of the model rasters to get this information
            ' Use one of the MID raster (NDVI_02_l.img) in the GeoSpace folder for this purpose
            ' Open the maskRaster

            lRaster = Raster.OpenRaster(vMaskRasterFullFileName)
            Dim lWidth As Integer = 0
            Dim lHeight As Integer = 0
            Raster.GetWidthHeight(lRaster, lWidth, lHeight)


            ' Now we can create the output raster for the geo cluster information
            ' das Blocking wäre somit vorgegeben.

            Dim lMaskBandNumber As Integer = 0
            Dim lPixelBlockSizeY As Integer = 1

            lMaskRasterFileReader = New RasterReadOnMask(vMaskRasterFullFileName, lMaskBandNumber, lWidth, lPixelBlockSizeY)

            ' Die Rasters für die 1 Geo-MIDs  "b_" & "MID"  
            ' = je eine Raster-Datei
            Dim lListMIDs As New List(Of String)
            ' Now we can create the output rasters for the som_geo geo_mid information
            For Each kvp As KeyValuePair(Of String, Integer) In lHeaderDictionaryMIDs
                ' Each key must start with a two-character prefix, which is cut off here. The
                ' value lookup rebuilds the key as "b_" plus the rest, so any other prefix fails
                ' there with a missing key. Names shorter than two characters throw.
                Dim lMid As String = kvp.Key.Remove(0, 2)
                lListMIDs.Add(lMid)  'KeyName "b_" als Liste hinzufügen
                ' In VB "\\" is two backslash characters, not an escape. A name like a\\b is split
                ' on the single backslash into a, an empty part and b. The folder a is created
                ' under the workspace if needed, and the grid is named b.
                If lMid.Contains("\\") Then
                    Dim lMidSplitt() As String = lMid.Split("\")
                    'Path.combine anwenden:
                    'vWorkspacePath mit Ergänzung des ersten Splittteils eines Unterverzeichnisses -> Create Path 
                    If Directory.Exists(Path.Combine(vWorkspacePath, lMidSplitt(0))) = False Then
                        Directory.CreateDirectory(Path.Combine(vWorkspacePath, lMidSplitt(0)))
                    End If
                    Raster.CreateRasterFromBaseRaster(vMaskRasterFullFileName, Path.Combine(vWorkspacePath, lMidSplitt(0)), lMidSplitt(lMidSplitt.Count - 1), "grid")
                Else
                    Raster.CreateRasterFromBaseRaster(vMaskRasterFullFileName, vWorkspacePath, lMid, "grid")
                End If
            Next
            lListRasterWriterGeoMid = New List(Of RasterWriter)

            For i As Integer = 0 To lListMIDs.Count - 1
                lListRasterWriterGeoMid.Add(New RasterWriter(Path.Combine(vWorkspacePath, lListMIDs(i)), 1, RasterReader.BlockSizeType.OneRowAllPixels))
            Next i

            ' Prepare the reading of the GEO_i_j.txt|clusters.txt file
            ' We need two readers because we need to look ahead


            ' Create the two readers
            lGeoResultFileReader2 = New SOMResultFileReader(vGeoSpaceFullFileName, lFileMode)
            ' Skip the header so we are ready to read line by line
            WriteOutputRasterGeoSpace_ReadSOMFileRow(lGeoResultFileReader2)

            ' Now move row by row through the mask raster and process row by row of the result_geo_i_j file

            ' Process the result row by row and column by column (only column 0 (holding the som place) is needed from this file
            ' read value from source raster file
            Dim lMaskRasterValue As RasterReadOnMask.ReadNextValueMaskResult
            lMaskRasterValue = lMaskRasterFileReader.ReadMaskNextValue       ' read the next pixel value from the mask raster file
            Dim lGeoResultFileLine() As String = Nothing 'Datensatz Modelrastertreiber pro Element schreiben.
            While lMaskRasterValue <> RasterReadOnMask.ReadNextValueMaskResult.EndOfFile

                ' The mask result stays the same for all MIDs of one cell, so every MID grid gets
                ' a value or a nodata for each cell and all grids stay aligned.
                For i = 0 To lListMIDs.Count - 1


                    If lMaskRasterValue = RasterReadOnMask.ReadNextValueMaskResult.IsValidData Then

                        ' The line is read only once per valid mask cell and shared by all MID
                        ' rasters of that cell.
                        If lGeoResultFileLine Is Nothing Then
                            lGeoResultFileLine = WriteOutputRasterGeoSpace_ReadSOMFileRow(lGeoResultFileReader2)
                        End If

                        Dim lGeoMIDValue As Single = lGeoResultFileLine(lHeaderDictionaryMIDs("b_" & lListMIDs(i)))
                        WriteOutputRasterGeoSpace_WriteValue(lListRasterWriterGeoMid(i), lGeoMIDValue)

                    ElseIf lMaskRasterValue = RasterReadOnMask.ReadNextValueMaskResult.IsNodata Then

                        WriteOutputRasterGeoSpace_WriteValue(lListRasterWriterGeoMid(i), Nothing)
                    End If
                Next

                lMaskRasterValue = lMaskRasterFileReader.ReadMaskNextValue
                ' Clearing the line makes the next valid cell read the next file line. Without it
                ' every cell would reuse the first line.
                lGeoResultFileLine = Nothing

            End While

        Catch ex As Exception
            '----------------------------------------------------------------------------------------------------------------------
            Logfile.toFile("WriteOutputRasterGeoSpaceBMU_MID", ex)
            Throw ex
        Finally
            ' Close all raster and files
            ComReleaser.ReleaseCOMObject(lRaster)
            ComReleaser.ReleaseCOMObject(lMaskRasterFileReader)
            lGeoResultFileReader?.Dispose()
            lMaskRasterFileReader?.Dispose()
            lGeoResultFileReader2?.Dispose()
            If lListRasterWriterGeoMid IsNot Nothing Then
                For i As Integer = 0 To lListRasterWriterGeoMid.Count - 1
                    lListRasterWriterGeoMid(i).Dispose()
                Next
            End If
        End Try


    End Sub
    ''' <summary>
    ''' Maps every header column name, first field excluded, to its position.
    ''' </summary>
    Private Function WriteOutputRasterGeoSpace_ReadHeader(ByVal vGeoResultFileReader As SOMResultFileReader) As Dictionary(Of String, Integer)
        Dim lResult As Dictionary(Of String, Integer)
        Try

            ' Read in the header
            ' att_0 |som_y|som_i_y|som_j_y
            Dim lHeader() As String = vGeoResultFileReader.ReadNextValue
            Dim lColumnNames(lHeader.Count - 2) As String
            Array.Copy(lHeader, 1, lColumnNames, 0, lHeader.Count - 1)

            Dim lDictColumnNames As New Dictionary(Of String, Integer)

            For i As Integer = 0 To lColumnNames.Count - 1
                ' Dictionary.Add throws on a repeated column name; the catch logs the header as
                ' incompatible and rethrows.
                lDictColumnNames.Add(lColumnNames(i), i)

            Next

            'Kommen die Spalten cluster und q_error vor?
            If Not lDictColumnNames.ContainsKey(Spalte_cluster) Or Not lDictColumnNames.ContainsKey(Spalte_q_error) Then

                ' A missing cluster or q_error column is only logged here; the later value lookup
                ' then throws KeyNotFoundException.
                PrintToLogfile(mWorkspacePath, String.Format("Formatting of the header file in {0} is incompatible.", mGeoSpaceTxtFullFileName), Nothing)

            End If

            lResult = lDictColumnNames
        Catch ex As Exception
            PrintToLogfile(mWorkspacePath, String.Format("Formatting of the header file in {0} is incompatible.", mGeoSpaceTxtFullFileName), Nothing)
            Throw ex
        Finally

            ' This disposes the caller's reader whether or not reading succeeded.
            vGeoResultFileReader.Dispose()
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Maps the N MID column names to their header positions, first field excluded.
    ''' </summary>
    Private Function WriteOutputRasterGeoSpace_ReadHeaderBMU(ByVal vGeoResultFileReader As SOMResultFileReader, ByVal vNumberMID As Integer) As Dictionary(Of String, Integer)
        Dim lResult As Dictionary(Of String, Integer)
        Try
            ' 6 Spalten vorher
            ' Lese die Kopfzeile
            ' Spalten: Index | som_x|som_y | GANZE Kopfzeile


            Dim lHeader() As String = vGeoResultFileReader.ReadNextValue
            Dim lColumnNames(lHeader.Count - 2) As String
            Array.Copy(lHeader, 1, lColumnNames, 0, lHeader.Count - 1)

            Dim lDictColumnNames As New Dictionary(Of String, Integer)

            ' The MID columns are taken at the fixed positions 6 to 6+N-1 of the header after its
            ' first field is dropped, which are zero-based raw fields 7 to N+6. For N = 2 that is
            ' positions 6 and 7. A shorter header throws IndexOutOfRangeException. N = 0 gives an
            ' empty dictionary and no MID rasters.
            For i As Integer = 6 To 6 + (vNumberMID - 1)
                lDictColumnNames.Add(lColumnNames(i), i)
            Next i

            lResult = lDictColumnNames
        Catch ex As Exception
            '---------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterGeoSpace_ReadHeader", ex)
            Throw ex

        Finally
            vGeoResultFileReader.Dispose()
        End Try
        Return lResult

    End Function
    Private Sub WriteOutputRasterGeoSpace_CreateOutputRaster(ByVal vMaskRasterFullFileName As String,
                                                                ByVal vWorkspacePath As String,
                                                                vFileNames As List(Of String))
        Try
            If Directory.Exists(vWorkspacePath) = False Then
                Directory.CreateDirectory(vWorkspacePath)
            End If
            'Für die einzelnen XRaster
            For i As Integer = 0 To vFileNames.Count - 1
                Raster.CreateRasterFromBaseRaster(vMaskRasterFullFileName, vWorkspacePath, vFileNames(i), "grid")
            Next i

        Catch ex As Exception
            '---------------------------------------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterGeoSpace_CreateOutputRaster() while creating empty rasters for the best matchung unit of the model input data.", ex)
            Throw ex
        End Try

    End Sub

#Region "Geo cluster and q_error rasters"
    Private Sub WriteOutputRasterGeoSpace_CreateOutputRaster(ByVal vMaskRasterFullFileName As String, ByVal vWorkspacePath As String)

        ' Create the raster.
        Try
            ' Both grids are created with the mask raster as base, so the writers fill them in the
            ' same cell order the mask is read.
            Raster.CreateRasterFromBaseRaster(vMaskRasterFullFileName, vWorkspacePath, aFileNameRasterGeoSpaceCluster, "grid")
            ' Create the raster.
            Raster.CreateRasterFromBaseRaster(vMaskRasterFullFileName, vWorkspacePath, aFileNameRasterQError, "grid")

        Catch ex As Exception
            '---------------------------------------------------------------------------------------------------------
            Logfile.toFile("Error in WriteOutputRasterGeoSpace_CreateOutputRaster()", ex)
            Throw ex
        End Try


    End Sub
#End Region


    Private Function WriteOutputRasterGeoSpace_ReadSOMFileRow(ByVal vGeoResultFileReader As SOMResultFileReader) As String()
        Try
            Return vGeoResultFileReader.ReadNextValue
        Catch ex As Exception
            '---------------------------------------------------------------------------------------------------------
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Writes a cluster, q_error or MID value; it takes a Single? so that Nothing can mark a
    ''' nodata cell.
    ''' </summary>
    Private Sub WriteOutputRasterGeoSpace_WriteValue(ByVal vRasterWriter As RasterWriter,
                                                      ByVal vValue As Single?)


        vRasterWriter.WriteNextValue(vValue)
    End Sub


#End Region

#End Region


#Region "File To Log"

    Private Function FilesExists(ByVal vWorkspacePath As String, ByVal vMaskRasterFullFileName As String,
                                 ByVal vGeoSpaceTxtFullFileName As String,
                                 ByRef vMissingData As List(Of String)) As Boolean

        Try
            vMissingData = New List(Of String)

            If Directory.Exists(vWorkspacePath) = False Then
                System.Environment.ExitCode = 2
                Return False
            End If


            ' Check if maskRaster exists
            If Directory.Exists(vMaskRasterFullFileName) = False Then
                vMissingData.Add(vMaskRasterFullFileName)
            End If

            If System.IO.File.Exists(vGeoSpaceTxtFullFileName) = False Then
                vMissingData.Add(vGeoSpaceTxtFullFileName)
            End If


            If vMissingData.Count = 0 Then
                'alles da
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            '---------------------------------------------------------------------------------------------
            Throw New Exception("Fehler in FileExists(): " & ex.Message)
        End Try
    End Function
#End Region

    Private Sub PrintToLogfile(ByVal vLogFilePath As String, ByVal vErrorText As String, ByVal vValuesText As List(Of String))
        Try

            Dim lLogFileName As String
            Dim lLogFile As String

            ' Delete logfile if it is one day old
            lLogFileName = "SOM.log"
            lLogFile = Path.Combine(vLogFilePath, lLogFileName)

            ' Logfile wird geöscht, wenn es vor Mitternacht erstellt wurde.
            If System.IO.File.GetLastWriteTime(lLogFile) < Today Then
                File.Delete(lLogFile)
            End If

            ' Write all failure related information to the logfile
            Dim lStreamWriter As New StreamWriter(lLogFile, True)
            lStreamWriter.WriteLine(vErrorText)

            If Not vValuesText Is Nothing Then
                For i As Integer = 0 To vValuesText.Count - 1
                    lStreamWriter.WriteLine(vValuesText(i))
                Next i
            End If

            ' Flush and close the files
            lStreamWriter.Close()

        Catch ex As Exception
            '-------------------------------------------------------------------------------------------------------------------------------
            Throw ex
        End Try

    End Sub
#Region "ESRI License"

    ' Check out ArcGIS license
    Private Function CheckOutArcGISLicense() As Boolean

        Try

            'Is this ArcView, ArcEditor, or ArcGISPro?
            Dim lArcMapLicense As esriLicenseProductCode
            ' Any other SOFTWARE_CLASS value, or none at all, leaves lArcMapLicense at its default
            ' value.
            Select Case ReadInitializedArcMapLicense()
                Case "Viewer" : lArcMapLicense = esriLicenseProductCode.esriLicenseProductCodeBasic
                Case "Editor" : lArcMapLicense = esriLicenseProductCode.esriLicenseProductCodeStandard
                Case "Professional" : lArcMapLicense = esriLicenseProductCode.esriLicenseProductCodeAdvanced
            End Select

            'Is the spatial analyst extension installed?
            Dim lArcMapExtension As esriLicenseExtensionCode = esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst

            'Are licenses available?
            Return m_AOLicenseInitializer.InitializeApplication(New esriLicenseProductCode() {lArcMapLicense},
            New esriLicenseExtensionCode() {lArcMapExtension})

        Catch ex As Exception
            '------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Throw ex
        End Try
    End Function
    'grundsätzlich überarbeitet vs.1.5 VB.NEt lösung vorabfrage x64x32 Version gelöst
    Private Function ReadInitializedArcMapLicense() As String
        ' In this code we work under the assumption the copiled code is a 32 bit version capable to run under a 32 bit and 64 bit OS.
        'Is this running on a 64-bit operating system or 32-bit?
        Dim lSofwareClass As String = Nothing

        Dim lRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' The WOW6432Node key is tried first; the plain key is used only if opening this one
            ' throws.
            lRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\ESRI\License10.6")
        Catch ex As Exception
            '--------------------------------

            Try
                lRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\License10.6")

            Catch ex2 As Exception
                'beides geht nicht (versuche doch das x64 Registry auf einem 32 bit rechner aufzurufen)
                lRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\License10.6")
            End Try

        End Try

        If lRegistryKey IsNot Nothing Then

            Dim lKeyNames As Array
            lKeyNames = lRegistryKey.GetValueNames
            For Each key As String In lKeyNames
                If key = "SOFTWARE_CLASS" Then
                    lSofwareClass = CStr(lRegistryKey.GetValue(key))
                    Exit For
                End If
            Next key
            lRegistryKey.Close()
        End If

        ' This returns Nothing when the key or the SOFTWARE_CLASS value is absent, which matches
        ' no case in CheckOutArcGISLicense.
        Return lSofwareClass
    End Function

#End Region


End Module
