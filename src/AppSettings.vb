Imports System.Text.Json.Serialization

Public Class SavedRectangle
    Public Property X As Integer
    Public Property Y As Integer
    Public Property Width As Integer
    Public Property Height As Integer
End Class

Public Class WindowSettings
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property ClientWidth As Integer
    Public Property ClientHeight As Integer
    Public Property TopMost As Boolean
    Public Property ControlsVisible As Boolean
    Public Property Volume As Integer = 100

    ''' <summary>The telemetry window's last bottom right, as fractions of the
    ''' screen working area, so the layout re-opens where the user left it.
    ''' Null until first resized.</summary>
    Public Property TelemetryFracX As Double? = Nothing
    Public Property TelemetryFracY As Double? = Nothing
End Class

''' <summary>Which telemetry source paints into each overlay data column, as the
''' displayed CSV header name. <see cref="None"/>, empty, or a name no longer in
''' the loaded CSV are all treated as unmapped and that column is never drawn.</summary>
Public Class ChannelMapping
    Public Const None As String = "-"

    Public Property Throttle As String = ""
    Public Property Brake As String = ""
    Public Property Steering As String = ""
    Public Property Gear As String = ""
    ''' <summary>Telemetry-channel names shown as the additional strip chart(s).</summary>
    Public Property Extras As New List(Of String)

    ''' <summary>
    ''' Extras is copied into a new list, so editing the clone's extras leaves this mapping
    ''' untouched, and Nothing becomes an empty list.
    ''' </summary>
    Public Function Clone() As ChannelMapping
        Return New ChannelMapping With {
            .Throttle = Throttle,
            .Brake = Brake,
            .Steering = Steering,
            .Gear = Gear,
            .Extras = New List(Of String)(If(Extras, New List(Of String)()))}
    End Function

    ''' <summary>Value comparison for change detection.</summary>
    Public Function SameAs(other As ChannelMapping) As Boolean
        If other Is Nothing Then Return False
        ' Extras must match in order, and Nothing and an empty list compare equal.
        Return Throttle = other.Throttle AndAlso Brake = other.Brake AndAlso
               Steering = other.Steering AndAlso Gear = other.Gear AndAlso
               String.Join("|", If(Extras, New List(Of String)())) =
               String.Join("|", If(other.Extras, New List(Of String)()))
    End Function
End Class

Public Class OverlaySettings
    ''' <summary>
    ''' Clean falls to Case Else in the size methods, so it is sized by SizePercent within 15 to 50.
    ''' </summary>
    Public Property Layout As OverlayLayout = OverlayLayout.Clean
    Public Property ShowDelta As Boolean = True
    Public Property Anchor As OverlayAnchor = OverlayAnchor.BottomRight
    Public Property Opacity As Double = 0.6
    ' Size is one user-facing scale, stored per layout family. Raw SizePercent is
    ' the Classic-ring family and stays the property other features read/write
    ' directly. The bar layouts (Strip, Column) keep their own sizes.
    Public Property SizePercent As Double = 28.0
    Public Property StripSizePercent As Double = 90.0
    Public Property ColumnSizePercent As Double = 85.0
    Public Property ShowGCircle As Boolean = True
    Public Property ShowMap As Boolean = True
    Public Property ShowLaps As Boolean = True
    Public Property ShowPedals As Boolean = True
    Public Property FeltForce As Boolean = False
    Public Property ShowOnOpen As Boolean = False
    Public Property UseMph As Boolean = False
    Public Property ShowMinMax As Boolean = True
    Public Property ShowSteering As Boolean = True
    Public Property ShowGear As Boolean = True
    Public Property ShowExtras As Boolean = True
    Public Property Channels As New ChannelMapping

    Public Const MinSizePercent As Integer = 15
    Public Const MaxSizePercent As Integer = 50
    Public Const MinBarSizePercent As Integer = 40
    Public Const MaxBarSizePercent As Integer = 100

    Public Shared Function SizedByHeight(layout As OverlayLayout) As Boolean
        Return layout = OverlayLayout.Column
    End Function

    Public Shared Sub SizeLimits(layout As OverlayLayout, ByRef min As Integer, ByRef max As Integer)
        ' Strip and Column share the 40 to 100 range, and every other layout uses 15 to 50.
        If layout = OverlayLayout.Strip OrElse layout = OverlayLayout.Column Then
            min = MinBarSizePercent
            max = MaxBarSizePercent
        Else
            min = MinSizePercent
            max = MaxSizePercent
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored value unclamped. Only SetLayoutSize enforces SizeLimits, so a value read
    ''' from saved settings may fall outside them.
    ''' </summary>
    Public Function GetLayoutSize(layout As OverlayLayout) As Double
        Select Case layout
            Case OverlayLayout.Strip : Return StripSizePercent
            Case OverlayLayout.Column : Return ColumnSizePercent
            ' Any layout not listed, including Clean, reads and writes SizePercent.
            Case Else : Return SizePercent
        End Select
    End Function

    Public Sub SetLayoutSize(layout As OverlayLayout, value As Double)
        Dim min As Integer, max As Integer
        SizeLimits(layout, min, max)
        ' For example, Strip at 120 is stored as 100, and Clean at 10 is stored as 15.
        value = Math.Max(CDbl(min), Math.Min(CDbl(max), value))
        Select Case layout
            Case OverlayLayout.Strip : StripSizePercent = value
            Case OverlayLayout.Column : ColumnSizePercent = value
            Case Else : SizePercent = value
        End Select
    End Sub

    Public Function Clone() As OverlaySettings
        ' MemberwiseClone copies every other property as a value or an immutable string. Only
        ' Channels is a shared reference, so it is cloned, and Nothing becomes a default mapping.
        Dim copy = DirectCast(MemberwiseClone(), OverlaySettings)
        copy.Channels = If(Channels, New ChannelMapping).Clone()
        Return copy
    End Function
End Class

Public Class UpdateSettings
    ''' <summary>Check for updates automatically</summary>
    Public Property AutoCheck As Boolean = True
    ''' <summary>UTC time of the last successful update check</summary>
    Public Property LastCheckUtc As DateTime?
    ''' <summary>version dismissed via "Skip This Version" - no longer prompted for</summary>
    Public Property SkippedVersion As String = ""
End Class

Public Class AppSettings
    ''' <summary>last capture rectangle in absolute screen coords </summary>
    Public Property CaptureRegion As SavedRectangle
    ''' <summary>fractions of the screen working area,  restores to the same relative position </summary>
    Public Property CaptureRegionRelative As SavedRectangle
    ''' <summary>
    ''' Window, CaptureRegion and CaptureRegionRelative have no initializer and stay Nothing until
    ''' assigned, unlike Overlay and Updates.
    ''' </summary>
    Public Property Window As WindowSettings
    Public Property Overlay As New OverlaySettings
    Public Property Updates As New UpdateSettings
    Public Property MapProvider As String = ""

    ' Unrecognized JSON keys preserved verbatim so older
    ' app versions retain newer settings stored by newer app versions
    <JsonExtensionData>
    Public Property Unknown As Dictionary(Of String, Text.Json.JsonElement)
End Class
