' Stand-in for ArcGIS's ArcObjects (ESRI.ArcGIS.ADF), which can't be had here: only the member that
' the project's files call.
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.ADF

    Public Class ComReleaser

        ''' <summary>
        ''' Releases a real COM object; anything else, Nothing included, is left alone.
        ''' </summary>
        Public Shared Sub ReleaseCOMObject(ByVal vObject As Object)
            If vObject IsNot Nothing AndAlso Marshal.IsComObject(vObject) Then Marshal.ReleaseComObject(vObject)
        End Sub

    End Class

End Namespace
