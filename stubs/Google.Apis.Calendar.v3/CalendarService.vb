' Stand-in for the Google.Apis.Calendar.v3 package, which no registry serves here: the Calendar service, its
' resources and requests that GoogleAuthandSync calls, built on the real Google.Apis client library, so that
' they go out as Calendar v3 REST calls (and in batches) with the user's credential.
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Discovery
Imports Google.Apis.Requests
Imports Google.Apis.Services
Imports Google.Apis.Util

Namespace Google.Apis.Calendar.v3

    Public Class CalendarService
        Inherits BaseClientService

        Public Class Scope
            ' See, edit, share, and permanently delete all the calendars you can access using Google Calendar
            Public Const Calendar As String = "https://www.googleapis.com/auth/calendar"
        End Class

        ''' <summary>
        ''' Only the CalendarList and Events resources are created here, whereas the public
        ''' CalendarService also offers Acl, Calendars, Channels, Colors, Freebusy and Settings.
        ''' </summary>
        Public Sub New(initializer As Initializer)
            MyBase.New(initializer)
            CalendarList = New CalendarListResource(Me)
            Events = New EventsResource(Me)
        End Sub

        Public ReadOnly Property CalendarList As CalendarListResource
        Public ReadOnly Property Events As EventsResource

        Public Overrides ReadOnly Property Name As String
            Get
                Return "calendar"
            End Get
        End Property

        Public Overrides ReadOnly Property BaseUri As String
            Get
                Return "https://www.googleapis.com/calendar/v3/"
            End Get
        End Property

        Public Overrides ReadOnly Property BasePath As String
            Get
                Return "calendar/v3/"
            End Get
        End Property

        Public Overrides ReadOnly Property BatchUri As String
            Get
                Return "https://www.googleapis.com/batch/calendar/v3"
            End Get
        End Property

        Public Overrides ReadOnly Property Features As IList(Of String)
            Get
                Return New String() {}
            End Get
        End Property
    End Class

    ' A Calendar v3 request: its method, HTTP method and path under the service's base address
    Public MustInherit Class CalendarBaseRequest(Of TResponse)
        Inherits ClientServiceRequest(Of TResponse)

        Private ReadOnly m_strMethodName As String
        Private ReadOnly m_strHttpMethod As String
        Private ReadOnly m_strRestPath As String

        Protected Sub New(service As IClientService, strMethodName As String, strHttpMethod As String, strRestPath As String)
            MyBase.New(service)
            m_strMethodName = strMethodName
            m_strHttpMethod = strHttpMethod
            m_strRestPath = strRestPath
            ' No standard query parameters are registered here, whereas the public Calendar
            ' requests also declare alt, fields, key, oauth_token, prettyPrint, quotaUser and
            ' userIp.
            InitParameters()
        End Sub

        Public Overrides ReadOnly Property MethodName As String
            Get
                Return m_strMethodName
            End Get
        End Property

        Public Overrides ReadOnly Property HttpMethod As String
            Get
                Return m_strHttpMethod
            End Get
        End Property

        Public Overrides ReadOnly Property RestPath As String
            Get
                Return m_strRestPath
            End Get
        End Property

        Protected Sub AddParameter(strName As String, strType As String)
            RequestParameters.Add(strName, New Parameter With {.Name = strName, .IsRequired = (strType = "path"), .ParameterType = strType})
        End Sub
    End Class

    ' A request on one calendar: the calendar ID is the first part of its path
    Public MustInherit Class CalendarRequest(Of TResponse)
        Inherits CalendarBaseRequest(Of TResponse)

        Protected Sub New(service As IClientService, strMethodName As String, strHttpMethod As String, strRestPath As String, strCalendarId As String)
            MyBase.New(service, strMethodName, strHttpMethod, "calendars/{calendarId}/" & strRestPath)
            CalendarId = strCalendarId
        End Sub

        <RequestParameter("calendarId", RequestParameterType.Path)>
        Public ReadOnly Property CalendarId As String

        Protected Overrides Sub InitParameters()
            MyBase.InitParameters()
            AddParameter("calendarId", "path")
        End Sub
    End Class

    Public Class CalendarListResource
        Private ReadOnly m_Service As IClientService

        Public Sub New(service As IClientService)
            m_Service = service
        End Sub

        ' Returns the calendars on the user's calendar list
        Public Function List() As ListRequest
            Return New ListRequest(m_Service)
        End Function

        Public Class ListRequest
            Inherits CalendarBaseRequest(Of CalendarList)

            ''' <summary>
            ''' This request takes no query parameters here, whereas the public one also has
            ''' maxResults, minAccessRole, pageToken, showDeleted, showHidden and syncToken.
            ''' </summary>
            Public Sub New(service As IClientService)
                MyBase.New(service, "list", "GET", "users/me/calendarList")
            End Sub
        End Class
    End Class

    Public Class EventsResource
        Private ReadOnly m_Service As IClientService

        Public Sub New(service As IClientService)
            m_Service = service
        End Sub

        ' Creates an event
        Public Function Insert(body As [Event], calendarId As String) As InsertRequest
            Return New InsertRequest(m_Service, body, calendarId)
        End Function

        ' Deletes an event
        Public Function Delete(calendarId As String, eventId As String) As DeleteRequest
            Return New DeleteRequest(m_Service, calendarId, eventId)
        End Function

        Public Class InsertRequest
            Inherits CalendarRequest(Of [Event])

            Private ReadOnly m_Body As [Event]

            Public Sub New(service As IClientService, body As [Event], calendarId As String)
                ' Insert takes no query parameters here, whereas the public request has
                ' sendUpdates, conferenceDataVersion, maxAttendees and others.
                MyBase.New(service, "insert", "POST", "events", calendarId)
                m_Body = body
            End Sub

            Protected Overrides Function GetBody() As Object
                Return m_Body
            End Function
        End Class

        Public Class DeleteRequest
            Inherits CalendarRequest(Of String)

            Public Sub New(service As IClientService, calendarId As String, eventId As String)
                MyBase.New(service, "delete", "DELETE", "events/{eventId}", calendarId)
                Me.EventId = eventId
            End Sub

            <RequestParameter("eventId", RequestParameterType.Path)>
            Public ReadOnly Property EventId As String

            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                AddParameter("eventId", "path")
            End Sub
        End Class

        ' Returns the events on the specified calendar
        Public Class ListRequest
            Inherits CalendarRequest(Of Events)

            ''' <summary>
            ''' This EventsResource has no List method, unlike the public one, so this constructor
            ''' is called directly; of the public request's query parameters only six exist here,
            ''' without maxResults, q, showDeleted or updatedMin.
            ''' </summary>
            Public Sub New(service As IClientService, calendarId As String)
                MyBase.New(service, "list", "GET", "events", calendarId)
            End Sub

            Public Enum OrderByEnum
                <StringValue("startTime")>
                StartTime
                <StringValue("updated")>
                Updated
            End Enum

            ' Upper bound (exclusive) for an event's start time, as an RFC3339 time stamp
            <RequestParameter("timeMax", RequestParameterType.Query)>
            Public Property TimeMaxRaw As String

            ' Lower bound (exclusive) for an event's end time, as an RFC3339 time stamp
            <RequestParameter("timeMin", RequestParameterType.Query)>
            Public Property TimeMinRaw As String

            <RequestParameter("singleEvents", RequestParameterType.Query)>
            Public Property SingleEvents As Boolean?

            <RequestParameter("orderBy", RequestParameterType.Query)>
            Public Property OrderBy As OrderByEnum?

            ' Shared extended property constraints, as propertyName=value; only events that match all of them are returned
            <RequestParameter("sharedExtendedProperty", RequestParameterType.Query)>
            Public Property SharedExtendedProperty As Repeatable(Of String)

            ' Token specifying which result page to return
            <RequestParameter("pageToken", RequestParameterType.Query)>
            Public Property PageToken As String

            Public Property TimeMaxDateTimeOffset As DateTimeOffset?
                Get
                    Return Utilities.GetDateTimeOffsetFromString(TimeMaxRaw)
                End Get
                Set(value As DateTimeOffset?)
                    TimeMaxRaw = Utilities.GetStringFromDateTimeOffset(value)
                End Set
            End Property

            Public Property TimeMinDateTimeOffset As DateTimeOffset?
                Get
                    Return Utilities.GetDateTimeOffsetFromString(TimeMinRaw)
                End Get
                Set(value As DateTimeOffset?)
                    TimeMinRaw = Utilities.GetStringFromDateTimeOffset(value)
                End Set
            End Property

            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                AddParameter("timeMax", "query")
                AddParameter("timeMin", "query")
                AddParameter("singleEvents", "query")
                AddParameter("orderBy", "query")
                AddParameter("sharedExtendedProperty", "query")
                AddParameter("pageToken", "query")
            End Sub
        End Class
    End Class

End Namespace
