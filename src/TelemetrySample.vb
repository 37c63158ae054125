''' <summary>
''' Esri has the value 0, so an unset MapProvider defaults to it.
''' </summary>
Public Enum MapProvider
    Esri
    Google
End Enum

''' <summary>
''' One telemetry sample extracted from an XRK/XRZ session.
''' </summary>
Public Structure TelemetrySample
    ''' <summary>Timestamp in seconds from session start.</summary>
    Public Time As Double

    ''' <summary>Vehicle speed.</summary>
    Public Speed As Double

    ''' <summary>Engine revolutions per minute.</summary>
    Public RPM As Integer

    ''' <summary>Lateral acceleration in g.</summary>
    Public LatG As Double

    ''' <summary>Longitudinal acceleration in g.</summary>
    Public LonGacc As Double

    ''' <summary>Throttle position.</summary>
    Public Throttle As Double

    ''' <summary>Brake pressure.</summary>
    Public Brake As Double

    ''' <summary>Steering angle.</summary>
    Public Steering As Double

    ''' <summary>Current gear.</summary>
    Public Gear As Integer

    ''' <summary>Geographic latitude in decimal degrees.</summary>
    Public Lat As Double

    ''' <summary>Geographic longitude in decimal degrees.</summary>
    Public Lon As Double
End Structure
