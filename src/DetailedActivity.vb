''' <summary>
''' Property names match the JSON keys of one activity; renaming them breaks Newtonsoft deserialization.
''' </summary>
Public Class DetailedActivity

    Public Property name As String
    Public Property sport_type As String
    Public Property start_date As Date

End Class
