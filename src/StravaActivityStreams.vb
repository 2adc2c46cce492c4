''' <summary>
''' The streams of one activity with key_by_type=true; property names match the JSON keys,
''' renaming them breaks Newtonsoft deserialization.
''' </summary>
Public Class StravaActivityStreams

    Public Property time As StravaStream
    Public Property distance As StravaStream
    Public Property latlng As StravaLatLngStream
    Public Property velocity_smooth As StravaStream
    Public Property altitude As StravaStream
    Public Property watts As StravaStream
    Public Property heartrate As StravaStream
    Public Property cadence As StravaStream
    Public Property temp As StravaStream

End Class

Public Class StravaStream

    Public Property data As List(Of Double)

End Class

''' <summary>
''' Each sample is a [latitude, longitude] pair.
''' </summary>
Public Class StravaLatLngStream

    Public Property data As List(Of Double())

End Class
