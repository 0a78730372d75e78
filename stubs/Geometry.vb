' Stand-in for ArcGIS's ArcObjects (ESRI.ArcGIS.Geometry), which can't be had here: only the members
' that the project's files call.

Namespace ESRI.ArcGIS.Geometry

    Public Interface IPoint
        Property X As Double
        Property Y As Double
    End Interface

    Public Class Point
        Implements IPoint

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y
    End Class

    Public Interface IEnvelope
        ReadOnly Property XMin As Double
        ReadOnly Property YMin As Double
    End Interface

    ''' <summary>
    ''' A grid file holds no spatial reference, so nothing implements this.
    ''' </summary>
    Public Interface ISpatialReference
    End Interface

End Namespace
