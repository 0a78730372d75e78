Imports System.IO

''' <summary>
''' Writes what went wrong to SOM.log in the results folder, the log that PrintToLogfile writes too.
''' </summary>
Public Class Logfile

    Public Shared Sub toFile(ByVal vText As String, ByVal vException As Exception)
        File.AppendAllText(Path.Combine(mWorkspacePath, "SOM.log"),
                           vText & ": " & vException.Message & Environment.NewLine & vException.StackTrace & Environment.NewLine)
    End Sub

End Class
