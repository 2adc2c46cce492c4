' Holds one activity record as public settable properties, with no behaviour or validation of its
' own.
Imports Newtonsoft.Json

Public Class Activity

    Public Property name As String
    Public Property distance As Single
    Public Property sport_type As String
    Public Property id As Int64
    ''' <summary>
    ''' Both start dates stay as raw strings; nothing here parses them into dates.
    ''' </summary>
    Public Property start_date As String
    Public Property start_date_local As String
    Public Property manual As Boolean

End Class
