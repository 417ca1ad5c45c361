' Stand-in for the data classes of the Google.Apis.Calendar.v3 package (not served here): only the members
' that GoogleAuthandSync uses, with the JSON names of the public Calendar v3 REST API.
Imports Google.Apis.Util
Imports Newtonsoft.Json

Namespace Google.Apis.Calendar.v3.Data

    Public Class CalendarList
        <JsonProperty("items")>
        Public Property Items As IList(Of CalendarListEntry)
    End Class

    Public Class CalendarListEntry
        <JsonProperty("id")>
        Public Property Id As String
        <JsonProperty("summary")>
        Public Property Summary As String
        <JsonProperty("accessRole")>
        Public Property AccessRole As String
    End Class

    Public Class Events
        <JsonProperty("items")>
        Public Property Items As IList(Of [Event])
        ' Token used to access the next page of this result; none when it is the last page
        <JsonProperty("nextPageToken")>
        Public Property NextPageToken As String
    End Class

    Public Class [Event]
        <JsonProperty("id")>
        Public Property Id As String
        <JsonProperty("summary")>
        Public Property Summary As String
        <JsonProperty("description")>
        Public Property Description As String
        <JsonProperty("location")>
        Public Property Location As String
        <JsonProperty("visibility")>
        Public Property Visibility As String
        <JsonProperty("start")>
        Public Property Start As EventDateTime
        <JsonProperty("end")>
        Public Property [End] As EventDateTime
        <JsonProperty("extendedProperties")>
        Public Property ExtendedProperties As ExtendedPropertiesData
        <JsonProperty("reminders")>
        Public Property Reminders As RemindersData

        Public Class ExtendedPropertiesData
            <JsonProperty("shared")>
            Public Property [Shared] As IDictionary(Of String, String)
        End Class

        Public Class RemindersData
            <JsonProperty("useDefault")>
            Public Property UseDefault As Boolean?
            <JsonProperty("overrides")>
            Public Property [Overrides] As IList(Of EventReminder)
        End Class
    End Class

    Public Class EventDateTime
        ' The date, in the format "yyyy-mm-dd", if this is an all-day event
        <JsonProperty("date")>
        Public Property [Date] As String
        ' The time, as a combined date-time value formatted according to RFC3339
        <JsonProperty("dateTime")>
        Public Property DateTimeRaw As String

        <JsonIgnore>
        Public Property DateTimeDateTimeOffset As DateTimeOffset?
            Get
                Return Utilities.GetDateTimeOffsetFromString(DateTimeRaw)
            End Get
            Set(value As DateTimeOffset?)
                DateTimeRaw = Utilities.GetStringFromDateTimeOffset(value)
            End Set
        End Property
    End Class

    Public Class EventReminder
        <JsonProperty("method")>
        Public Property Method As String
        <JsonProperty("minutes")>
        Public Property Minutes As Integer?
    End Class

End Namespace
