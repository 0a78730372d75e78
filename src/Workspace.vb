' Provides shared helpers for ArcGIS raster workspaces kept in file-system folders: opening one,
' looking up a raster dataset by name, and checking a proposed workspace name against naming
' rules. Each opening helper first checks that the folder exists and returns Nothing or False if
' it does not. It then creates a RasterWorkspaceFactory and releases it in Finally. Errors are
' written with Logfile.toFile and rethrown, so callers still see the exception.
Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF

Public Class Workspace

    ''' <summary>
    ''' Only Raster leads OpenWorkspace to open anything; Kein and Shape make it return Nothing.
    ''' </summary>
    Public Enum WorkspaceType
        Kein = 0
        Raster = 1
        Shape = 2
    End Enum
    ''' <summary>
    ''' Results of CheckWorkspaceName; OK is 0, so it is also the value of an unset variable.
    ''' </summary>
    Public Enum CheckWorkspaceNameResult
        OK
        ContainsSpaces
        ContainsSpecialCharacters
        StartsWithNumber
        ContainsSpacesAndSpecialCharacters
        EmptyString
    End Enum

    ''' <summary>
    ''' Returns Nothing for a missing folder or for any type other than Raster, because no factory
    ''' is created for those. Clearing the local in Finally does not affect the returned reference,
    ''' which the caller then owns.
    ''' </summary>
    Public Shared Function OpenWorkspace(vWorkspaceFullPath As String, vWorkspaceType As WorkspaceType) As IWorkspace
        Dim workspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = Nothing
        Dim openedWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Try
            If Not System.IO.Directory.Exists(vWorkspaceFullPath) Then
                Return Nothing
            End If
            Select Case vWorkspaceType
                Case WorkspaceType.Raster
                    workspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
                Case WorkspaceType.Shape

            End Select
            If workspaceFactory IsNot Nothing Then openedWorkspace = workspaceFactory.OpenFromFile(vWorkspaceFullPath, 0)
            Return openedWorkspace
        Catch ex As Exception
            Logfile.toFile("Error in OpenWorkspace: vWorkspaceFullPath: " & vWorkspaceFullPath & " ErrorMessage: ", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(workspaceFactory)
            workspaceFactory = Nothing
            openedWorkspace = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the folder as a raster workspace and returns it through the IRasterWorkspace2
    ''' interface; a missing folder gives Nothing.
    ''' </summary>
    Public Shared Function OpenRasterWorkspace2(vWorkspaceFullPath As String) As IRasterWorkspace2
        Dim workspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = Nothing
        Dim openedWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Try
            If Not System.IO.Directory.Exists(vWorkspaceFullPath) Then
                Return Nothing
            End If

            workspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            If workspaceFactory IsNot Nothing Then openedWorkspace = workspaceFactory.OpenFromFile(vWorkspaceFullPath, 0)

            Return (CType(openedWorkspace, IRasterWorkspace2))
        Catch ex As Exception
            Logfile.toFile("Error in OpenRasterWorkspace2: vWorkspaceFullPath: " & vWorkspaceFullPath & " ErrorMessage", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(workspaceFactory)
            workspaceFactory = Nothing
            openedWorkspace = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns True when the folder holds a raster dataset whose name matches vRasterName ignoring
    ''' case, so "DEM" matches "dem"; a missing folder gives False.
    ''' </summary>
    Public Shared Function RasterExists(vWorkspaceFullPath As String, vRasterName As String) As Boolean
        Dim workspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = Nothing
        Dim openedWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim enumDatasetName As ESRI.ArcGIS.Geodatabase.IEnumDatasetName = Nothing
        Dim datasetName As ESRI.ArcGIS.Geodatabase.IDatasetName = Nothing

        Dim datasetType As ESRI.ArcGIS.Geodatabase.esriDatasetType = Nothing
        Try
            If Not System.IO.Directory.Exists(vWorkspaceFullPath) Then
                Return False
            End If

            workspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            openedWorkspace = workspaceFactory.OpenFromFile(vWorkspaceFullPath, 0)
            ' The factory and the workspace are each released as soon as the next object is
            ' obtained, leaving only the enumeration alive while names are read.
            ComReleaser.ReleaseCOMObject(workspaceFactory)

            enumDatasetName = openedWorkspace.DatasetNames(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset)
            ComReleaser.ReleaseCOMObject(openedWorkspace)

            datasetName = enumDatasetName.Next()
            Do Until datasetName Is Nothing
                datasetType = datasetName.Type
                If datasetType = ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset Then
                    If datasetName.Name.ToLower = vRasterName.ToLower Then
                        Return True
                    End If
                End If
                ' Each name is released before the next is fetched; on a match, the Finally block
                ' releases the current one.
                ComReleaser.ReleaseCOMObject(datasetType)
                ComReleaser.ReleaseCOMObject(datasetName)
                datasetName = enumDatasetName.Next()
            Loop
            Return False

        Catch ex As Exception
            Logfile.toFile("Error in RasterExists: WorkspaceName: " & vWorkspaceFullPath & " RasterName: " & vRasterName & " ErrorMessage", ex)
            Throw ex
        Finally
            ComReleaser.ReleaseCOMObject(datasetType)
            ComReleaser.ReleaseCOMObject(datasetName)
            ComReleaser.ReleaseCOMObject(enumDatasetName)
            ComReleaser.ReleaseCOMObject(openedWorkspace)
            ComReleaser.ReleaseCOMObject(workspaceFactory)
            datasetType = Nothing
            datasetName = Nothing
            enumDatasetName = Nothing
            openedWorkspace = Nothing
            workspaceFactory = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Checks run in a fixed order: an empty name returns EmptyString, and a leading digit returns
    ''' StartsWithNumber before spaces are looked at. A space only sets a flag. The first character
    ''' outside digits, the 26 ASCII letters, underscore and space ends the scan. For example, "my
    ''' map-1" gives ContainsSpacesAndSpecialCharacters, "my map" gives ContainsSpaces and "1map"
    ''' gives StartsWithNumber.
    ''' </summary>
    Public Shared Function CheckWorkspaceName(vWorkspaceName As String) As CheckWorkspaceNameResult

        Dim tmpCheckResult As CheckWorkspaceNameResult
        Try
            ' A Nothing name throws here, and the exception is rethrown.
            If vWorkspaceName.Length = 0 Then
                Return CheckWorkspaceNameResult.EmptyString
            End If
            If Char.IsNumber(CType(vWorkspaceName.Substring(0, 1), Char)) Then
                Return CheckWorkspaceNameResult.StartsWithNumber
            End If

            If vWorkspaceName.Contains(" ") Then
                tmpCheckResult = CheckWorkspaceNameResult.ContainsSpaces
            End If

            Dim ValidChars = New List(Of Char)
            ValidChars.Add("q"c)
            ValidChars.Add("w"c)
            ValidChars.Add("e"c)
            ValidChars.Add("r"c)
            ValidChars.Add("t"c)
            ValidChars.Add("z"c)
            ValidChars.Add("u"c)
            ValidChars.Add("i"c)
            ValidChars.Add("o"c)
            ValidChars.Add("p"c)
            ValidChars.Add("a"c)
            ValidChars.Add("s"c)
            ValidChars.Add("d"c)
            ValidChars.Add("f"c)
            ValidChars.Add("g"c)
            ValidChars.Add("h"c)
            ValidChars.Add("j"c)
            ValidChars.Add("k"c)
            ValidChars.Add("l"c)
            ValidChars.Add("y"c)
            ValidChars.Add("x"c)
            ValidChars.Add("c"c)
            ValidChars.Add("v"c)
            ValidChars.Add("b"c)
            ValidChars.Add("n"c)
            ValidChars.Add("m"c)
            ValidChars.Add("_"c)
            ' Lowercasing first lets one list of lowercase letters accept both cases. Letters not
            ' in the list, such as accented ones, count as special characters.
            Dim tmpLowerCaseStr = vWorkspaceName.ToLower


            For Each tmpChar As Char In tmpLowerCaseStr
                ' Char.IsNumber also accepts Unicode digits and numerals outside 0 to 9.
                If Not (Char.IsNumber(tmpChar) Or ValidChars.Contains(tmpChar) Or tmpChar = " "c) Then
                    If tmpCheckResult = CheckWorkspaceNameResult.ContainsSpaces Then
                        Return CheckWorkspaceNameResult.ContainsSpacesAndSpecialCharacters
                    Else
                        Return CheckWorkspaceNameResult.ContainsSpecialCharacters
                    End If

                End If
            Next

            If tmpCheckResult = CheckWorkspaceNameResult.ContainsSpaces Then Return tmpCheckResult
            Return CheckWorkspaceNameResult.OK

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
