Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Xml

Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Requests
Imports Google.Apis.Services
Imports Google.Apis.Util.Store

Imports NLog
Imports NLog.Targets
Imports NLog.Config


''' <summary>
''' Command-line bridge that writes meeting and talk schedules into a Google Calendar and removes
''' its own earlier entries there. RunAsync resolves the /log path, sets up NLog, authorizes once to
''' fill m_Service, then handles each remaining switch in command-line order, taking an INI or XML
''' file path from square brackets. Each import first queues deletes for events whose shared
''' GarriRia1/GarriRia2 properties match the type being imported, runs that batch, then builds
''' My_GoogleEvent values from the file and queues inserts in a fresh batch. m_oIni carries progress
''' percentages back into the INI during future-date deletes, and the integer RunAsync returns
''' becomes the process exit code.
''' </summary>
Module Program
    ''' <summary>
    ''' Logger for the whole module; its lines reach a file or the console only after SetupLogging
    ''' has installed the rules, and RunAsync flushes it with LogManager.Shutdown at the end of a
    ''' normal run.
    ''' </summary>
    Private m_logger As Logger = LogManager.GetCurrentClassLogger
    ''' <summary>
    ''' OAuth client identity given to GoogleWebAuthorizationBroker; DoAuthenticationAsync and
    ''' DoRevokeAsync both read this pair, so they always authorize as the same client and reach the
    ''' same stored token.
    ''' </summary>
    Private ReadOnly m_strClientID As String = "YOUR_CLIENT_ID.apps.googleusercontent.com"
    Private ReadOnly m_strClientSecret As String = "YOUR_CLIENT_SECRET"
    ''' <summary>
    ''' CalendarService.Scope.Calendar is the read-write calendar scope, which the list, delete and
    ''' insert requests made through m_Service all need.
    ''' </summary>
    Private ReadOnly m_Scopes As IList(Of String) = New List(Of String) From {CalendarService.Scope.Calendar}
    ''' <summary>
    ''' Assigned only by DoAuthenticationAsync; every list, delete and insert request and every
    ''' BatchRequest is built on it, which is why RunAsync authorizes before handling any switch.
    ''' </summary>
    Private m_Service As CalendarService
    ''' <summary>
    ''' INI file of the current /addtocalendar run. AddLabelToDict reads labels through it and the
    ''' progress code writes the Progress section into it, so it must be assigned before either
    ''' runs; it is assigned only in AddEventsToCalendar, never on the XML path.
    ''' </summary>
    Private m_oIni As Ini.IniFile
    Private m_logFile As String
    ''' <summary>
    ''' Divisor for progress percentages: each caller stores the request count of the batch it is
    ''' about to execute here, so the batch callbacks can scale each request index against that
    ''' batch's size.
    ''' </summary>
    Private m_iProgressMax As Long = 0
    ''' <summary>
    ''' Last percentage written to the INI; the callbacks compare new values against it so that
    ''' writes happen in steps of at least five points.
    ''' </summary>
    Private m_iProgressPercent As Long = 0
    ''' <summary>
    ''' Progress is written only while this is True; it is set True solely when AddEventsToCalendar
    ''' reads DeleteFutureDates as on, and cleared at the start of each INI or XML import.
    ''' </summary>
    Private m_bProgressMonitoring As Boolean = False

    ''' <summary>
    ''' Process exit codes handed back through Main. RunAsync keeps a single iReturnCode, so when
    ''' several switches fail in one run the code of the last failing one is returned.
    ''' </summary>
    Private Const RESULT_NO_ERROR As Integer = 0
    Private Const RESULT_READ_CALENDAR_ERROR As Integer = 1
    Private Const RESULT_ADD_CALENDAR_ERROR As Integer = 2
    Private Const RESULT_OAUTH_ERROR As Integer = 3
    Private Const RESULT_DELETE_HOME_TALK_ERROR As Integer = 4
    Private Const RESULT_DELETE_AWAY_TALK_ERROR As Integer = 6
    Private Const RESULT_DELETE_TOKEN_ERROR As Integer = 7
    Private Const RESULT_LOG_FILE_NOT_PROVIDED As Integer = 8

    ''' <summary>
    ''' Values stored in the GarriRia1 shared property of every created event and matched again when
    ''' deleting; the INI EventType setting and the XML CalendarEntryType are compared against the
    ''' assignment and midweek values to choose the import branch.
    ''' </summary>
    Private Const kTagAwayTalk As String = "PTS_AwayTalkEntry"
    Private Const kTagHomeTalk As String = "PTS_HomeTalkEntry"
    Private Const kTagMidweekMeetingCLM As String = "CLM_MidweekMeeting"
    Private Const kTagServiceMeeting As String = "MSA_ServiceMeeting"
    Private Const kTagAssignmentsMSA As String = "MSA_Assignments"
    Private Const kTagAssignmentsPTS As String = "PTS_Assignments"
    ''' <summary>
    ''' Pattern for ParseExact on a date joined directly to an HH:mm time, for example yyyy-MM-dd
    ''' text followed at once by 19:30; a space or a T between the two parts makes the parse fail.
    ''' </summary>
    Private Const kDateTimeFormat As String = "yyyy-MM-ddHH:mm"

    ''' <summary>
    ''' Modes for DeleteTalkEventsForDate: 0 removes both home and away talks for the date, 1 only
    ''' home talks, 2 only away talks.
    ''' </summary>
    Private Const kDeleteHomeAway As Integer = 0
    Private Const kDeleteHome As Integer = 1
    Private Const kDeleteAway As Integer = 2

    ''' <summary>
    ''' Element and attribute names of the XML schedule read by AddEventsToCalendarXML and the
    ''' CreateEventMWB family; each must match the name used in the XML input, because most reads
    ''' throw when a node is absent.
    ''' </summary>
    Private Const kWeek As String = "Week"
    Private Const kNote As String = "Note"
    Private Const kDate As String = "Date"
    Private Const kClasses As String = "Classes"
    Private Const kCount As String = "Count"
    Private Const kClassMain As String = "Main"
    Private Const kClassAux1 As String = "Aux1"
    Private Const kClassAux2 As String = "Aux2"
    Private Const kBibleReading As String = "BibleReading"
    Private Const kBibleReadingStudyPoint As String = "BibleReadingStudyPoint"
    Private Const kStudentTalk As String = "StudentTalk"
    Private Const kSetting As String = "Setting"
    Private Const kStudent As String = "Student"
    Private Const kHouseholder As String = "Householder"
    Private Const kPresentations As String = "Presentations"
    Private Const kCBS As String = "CongregationBibleStudy"
    Private Const kSpecialEvent As String = "SpecialEvent"
    Private Const kSpecialEventLocation As String = "SpecialEventLocation"
    Private Const kNoMeeting As String = "NoMeeting"
    Private Const kPrefix As String = "Prefix"
    Private Const kDescription As String = "Description"
    Private Const kEventTitle As String = "Title"
    Private Const kStartTime As String = "StartTime"
    Private Const kChairman As String = "Chairman"
    Private Const kAuxCounsellor As String = "AuxCounsellor"
    Private Const kAuxCounsellor1 As String = "AuxCounsellor1"
    Private Const kAuxCounsellor2 As String = "AuxCounsellor2"
    Private Const kVideoConferenceHost As String = "VideoConferenceHost"
    Private Const kVideoConferenceCohost As String = "VideoConferenceCohost"
    Private Const kZoomAttendant As String = "ZoomAttendant"
    Private Const kPrayerOpen As String = "PrayerOpen"
    Private Const kPrayerClose As String = "PrayerClose"
    Private Const kCBSConductor As String = "CBSConductor"
    Private Const kCBSReader As String = "CBSReader"
    Private Const kFirstWeek As String = "FirstWeekOfMonth"
    Private Const kWeeklyBibleReading As String = "WeeklyBibleReading"
    Private Const kCBSMaterial As String = "CongregationBibleStudySourceMaterial"
    Private Const kCircuitVisit As String = "CircuitVisit"
    Private Const kCircuitVisitGroup As String = "CircuitVisitGroup"
    Private Const kRegionalConventionConference As String = "RegionalConventionConference"
    Private Const kCircuitAssemblyConference As String = "CircuitAssemblyConference"
    Private Const kBethelSpeakerServiceTalk As String = "BethelSpeakerServiceTalk"
    Private Const kVideoconferenceEvent As String = "VideoconferenceEvent"

    Private Const kItem As String = "Item"
    Private Const kTheme As String = "Theme"
    Private Const kMethod As String = "Method"
    Private Const kTime As String = "Time"
    Private Const kName As String = "Name"
    Private Const kType As String = "Type"

    ''' <summary>
    ''' Further XML names; the Item children under the TreasuresFromGodsWord and LivingAsChristians
    ''' elements are numbered from 1 in document order when listed in a description.
    ''' </summary>
    Private Const kTFGW As String = "TreasuresFromGodsWord"
    Private Const kLAC As String = "LivingAsChristians"
    Private Const kDemo As String = "Demo"
    Private Const kDemoItems As String = "DemoItems"
    Private Const kParticipant As String = "Participant"
    Private Const kEventDuration As String = "EventDuration"
    Private Const kEventAllDay As String = "EventAllDay"
    Private Const kFinishTime As String = "FinishTime"
    Private Const kSetReminder As String = "SetReminder"
    Private Const kReminderMinutes As String = "ReminderMinutes"
    Private Const kTeaching As String = "Teaching"
    Private Const kTeaching2 As String = "Teaching2"
    Private Const kStudyPoint As String = "StudyPoint"
    Private Const kMemorial As String = "Memorial"
    Private Const kMidweekEvent As String = "MidweekEvent"
    Private Const kLessonReference As String = "LessonReference"

    ''' <summary>
    ''' Array sizes used by the Init methods of DemoItem and DemoInfo; kParticipantCount gives each
    ''' demo item four participant slots, indices 0 to 3.
    ''' </summary>
    Private Const kParticipantCount As Integer = 4
    Private Const kDemoItemsCount As Integer = 3

    ''' <summary>
    ''' Run-wide options gathered once per import and passed by value to the event builders and to
    ''' AddEventToCalendar. The INI path fills either the home/away group or the general group
    ''' depending on EventType, the XML path fills the general group plus dictLabels; any field a
    ''' path does not read stays at its default False or 0, so bSetPrivate is False on the INI path.
    ''' </summary>
    Private Structure GoogleEventSettings
        Public bSetPrivate As Boolean
        Public bSetReminder As Boolean
        Public bIndividualEvents As Boolean
        Public iSetReminderTime As Integer
        Public bExcludeSpecialEvents As Boolean
        Public dictLabels As Dictionary(Of String, String)
        Public bSetHomeReminder As Boolean
        Public bSetAwayReminder As Boolean
        Public iSetHomeReminderTime As Integer
        Public iSetAwayReminderTime As Integer
        Public bDeleteFutureDates As Boolean
        Public bDeleteHomeTalks As Boolean
        Public bDeleteAwayTalks As Boolean
    End Structure

    ''' <summary>
    ''' One calendar entry under construction. strTag1 and strTag2 become the GarriRia1/GarriRia2
    ''' shared properties; strDate with strTime, or with strEventStartTime and strEventFinishTime
    ''' when bCreateSpecialEvent is set, fixes the time span, and iMeetingDuration gives its length
    ''' in minutes otherwise. Being a Structure, it is copied on each ByVal pass, which is why the
    ''' description helpers take it ByRef.
    ''' </summary>
    Private Structure My_GoogleEvent
        Public strTitle As String
        Public strNote As String
        Public strLocation As String
        Public strEventDetails As String
        Public listStrEventDetails As List(Of String)
        Public strTag1 As String
        Public strTag2 As String
        Public strDate As String
        Public strTime As String
        Public iMeetingDuration As Integer
        Public bSpecialEvent As Boolean
        Public bNoMeeting As Boolean
        Public bFirstWeekOfMonth As Boolean
        Public bEventAllDay As Boolean
        Public strEventStartTime As String
        Public strEventFinishTime As String
        Public bSetReminder As Boolean
        Public iReminderMinutes As Integer
        Public bCreateSpecialEvent As Boolean
        Public bCircuitVisit As Boolean
        Public bRegionalConventionConference As Boolean
        Public bMemorial As Boolean
        Public bMidweekEvent As Boolean
        Public bVideoconferenceEvent As Boolean
    End Structure

    ''' <summary>
    ''' Turns a request index and a batch size into a whole percentage for the progress callbacks;
    ''' iSize must be non-zero, since the division is floating-point and a zero divisor yields an
    ''' infinite or NaN value that Convert.ToInt32 rejects with an OverflowException.
    ''' </summary>
    Private Function CalculatePercent(i As Long, iSize As Long) As Integer

        ' VB's / gives a Double and Convert.ToInt32 rounds to the nearest integer, ties to even:
        ' index 1 of 3 gives 33.33 and so 33, index 2 of 3 gives 66.67 and so 67, and 9 of 200
        ' gives 4.5 and so 4.
        Return Convert.ToInt32((i * 100) / iSize)

    End Function

    ''' <summary>
    ''' Starts a new progress phase when monitoring is on: zeroes the stored percentage and writes
    ''' the phase name (Insert, DeleteHome, DeleteAway or empty) and Percent=0 into the Progress
    ''' section of m_oIni. Zeroing matters because the callbacks always write while the stored value
    ''' is 0, so the first request of the new phase is reported.
    ''' </summary>
    Private Sub ResetProgressMonitoring(iProgressMax As Long, Optional strAction As String = "")

        If (m_bProgressMonitoring) Then
            m_iProgressPercent = 0
            m_oIni.IniWriteValue("Progress", "Action", strAction)
            m_oIni.IniWriteValue("Progress", "Percent", "0")
        End If

    End Sub

    ''' <summary>
    ''' Replaces NLog's whole configuration with two rules: the console receives Info through Fatal
    ''' and the file named by m_logFile receives Debug through Fatal. It must follow
    ''' UpdateErrorLogPath, since the file target takes m_logFile as it stands at this moment.
    ''' </summary>
    Private Sub SetupLogging()

        ' Step 1. Create configuration object 
        Dim config As LoggingConfiguration = New LoggingConfiguration()

        ' Step 2. Create targets and add them to the configuration 
        Dim fileTarget As FileTarget = New FileTarget("logfile") With {.FileName = m_logFile, .WriteBom = True}
        ' Each file line holds the timestamp, the upper-case level, the logger name and the
        ' message, with any exception text appended after a | separator.
        fileTarget.Layout = "${longdate}|${level:uppercase=true}|${logger}|${message:withException=true:exceptionSeparator=|}"

        Dim consoleTarget As ConsoleTarget = New ConsoleTarget("logconsole")
        config.AddRule(LogLevel.Info, LogLevel.Fatal, consoleTarget, "*")

        config.AddRule(LogLevel.Debug, LogLevel.Fatal, fileTarget, "*")

        ' Step 3. Set this configuration as the active configuration 
        LogManager.Configuration = config

    End Sub

    ''' <summary>
    ''' All of the heavy lifting is done in the async method
    ''' </summary>
    ''' <returns></returns>
    Public Function Main() As Integer

        ' Blocks the entry thread until RunAsync completes and returns its integer as the process
        ' exit code; an exception escaping RunAsync would surface here wrapped in an
        ' AggregateException.
        Return RunAsync().Result

    End Function

    ''' <summary>
    ''' Runs the whole program. The /log path is resolved first because without it nothing can be
    ''' logged and the run ends with code 8; authorization follows so m_Service exists before any
    ''' switch needs it. Switches are then handled one by one in command-line order, each reading
    ''' its own file, and unknown arguments are ignored.
    ''' </summary>
    Private Async Function RunAsync() As Task(Of Integer)

        Dim strPath As String = ""
        Dim iReturnCode As Integer = RESULT_NO_ERROR

        UpdateErrorLogPath()

        ' An absent /log argument, or one without a bracketed path, stops the run here before any
        ' authorization is attempted.
        If (m_logFile = "") Then
            Return RESULT_LOG_FILE_NOT_PROVIDED
        End If

        SetupLogging()

        ' Authorization runs before the switch loop even when /deletetoken is the only switch; the
        ' broker reuses a stored token or else opens its interactive consent flow.
        Dim bOK As Boolean = Await DoAuthenticationAsync()

        If (Not bOK) Then
            Return RESULT_OAUTH_ERROR
        End If

        Try

            ' Cycle through the command line arguments
            '  /log - defines the path for the logging to be placed. It is required
            '  /deletetoken - deletes the token file so we have to start with oAuth
            '  /calendarlist - provides the path of the INI file the names and IDs of calendars are placed
            '  /addtocalendar - provides the path for the data that needs to be added to the calendar

            For Each strParam As String In My.Application.CommandLineArgs

                ' Convert the received argument to lower case as we are case-insensitive
                strParam = strParam.ToLower()

                ' Switches are matched by prefix on the lower-cased argument, so characters after
                ' the switch name are left for ExtractArgumentData to parse; the lower-casing also
                ' applies to the bracketed path.
                If (Left(strParam, 12) = "/deletetoken") Then

                    ' Delete the token information, allowing a token to be created 
                    Dim bOK2 = Await DoRevokeAsync()
                    ' A failed revoke ends the run at once with code 7, and any later switches are
                    ' not processed.
                    If (Not bOK2) Then
                        Return RESULT_DELETE_TOKEN_ERROR
                    End If

                ElseIf (Left(strParam, 13) = "/calendarlist") Then

                    ' Want the list of calendars and IDs so get the path name from the command line arguments passed
                    strPath = ExtractArgumentData("/calendarlist", strParam)

                    ' Check that we have an argument supplied
                    If (strPath <> "") Then
                        ' Missing brackets give an empty path and the switch is skipped without a
                        ' code; a failed listing only records code 1 and the loop goes on to the
                        ' next switch.
                        If (Not ExtractCalendarInformation(strPath)) Then
                            iReturnCode = RESULT_READ_CALENDAR_ERROR
                        End If
                    End If

                ElseIf (Left(strParam, 17) = "/addtocalendarxml") Then

                    ' Want to add events to the calendar and we have the data stored in XML, so get the path name from command line arguments 
                    strPath = ExtractArgumentData("/addtocalendarxml", strParam)

                    ' Check that we have an argument supplied
                    If (strPath <> "") Then
                        ' This branch must stay ahead of the /addtocalendar one: /addtocalendarxml
                        ' also begins with /addtocalendar, so the shorter test placed first would
                        ' take XML arguments and then find "x" rather than "[" after the shorter
                        ' name, yielding an empty path.
                        If (Not AddEventsToCalendarXML(strPath)) Then
                            iReturnCode = RESULT_ADD_CALENDAR_ERROR
                        End If
                        ' The input file is deleted whenever the import returns, successful or
                        ' not, so each file is consumed by one run.
                        File.Delete(strPath)
                    End If

                ElseIf (Left(strParam, 14) = "/addtocalendar") Then

                    ' Want to add events to the calendar and we have the data stored in INI, so get the path name from command line arguments 
                    strPath = ExtractArgumentData("/addtocalendar", strParam)

                    ' Check that we have an argument supplied
                    If (strPath <> "") Then
                        ' The INI import reads and writes m_oIni on this file; deletion follows
                        ' only after the import, including its progress writes, has returned.
                        If (Not AddEventsToCalendar(strPath)) Then
                            iReturnCode = RESULT_ADD_CALENDAR_ERROR
                        End If
                        File.Delete(strPath)
                    End If

                ElseIf (Left(strParam, 19) = "/deletehomeawaytalk") Then

                    ' Want to delete home and away talks for specified date so get the path name from the command line arguments passed
                    strPath = ExtractArgumentData("/deletehomeawaytalk", strParam)

                    ' Check that we have an argument supplied
                    If (strPath <> "") Then
                        ' Both kinds of talk are removed for the date named in the file; a False
                        ' result is recorded under the home-talk code.
                        If (Not DeleteTalkEventsForDate(strPath, kDeleteHomeAway)) Then
                            iReturnCode = RESULT_DELETE_HOME_TALK_ERROR
                        End If

                        ' We have to delete the file, as otherwise these events will be added again
                        File.Delete(strPath)

                    End If

                ElseIf (Left(strParam, 15) = "/deletehometalk") Then

                    ' Want to delete home talks for specified date so get the path name from the command line arguments passed
                    strPath = ExtractArgumentData("/deletehometalk", strParam)

                    ' Check that we have an argument supplied
                    If (strPath <> "") Then
                        ' Only home talks for the date are removed; the file is deleted afterwards
                        ' like the other inputs.
                        If (Not DeleteTalkEventsForDate(strPath, kDeleteHome)) Then
                            iReturnCode = RESULT_DELETE_HOME_TALK_ERROR
                        End If

                        ' We have to delete the file, as otherwise these events will be added again
                        File.Delete(strPath)

                    End If

                ElseIf (Left(strParam, 15) = "/deleteawaytalk") Then

                    ' Want to delete away talks for specified date so get the path name from the command line arguments passed
                    strPath = ExtractArgumentData("/deleteawaytalk", strParam)

                    ' Check that we have an argument supplied
                    If (strPath <> "") Then
                        ' Away-talk deletion reports failure under its own exit code 6.
                        If (Not DeleteTalkEventsForDate(strPath, kDeleteAway)) Then
                            iReturnCode = RESULT_DELETE_AWAY_TALK_ERROR
                        End If

                        ' We have to delete the file, as otherwise these events will be added again
                        File.Delete(strPath)

                    End If

                End If

            Next

        Catch ex As Exception
            ' Any exception escaping a switch handler lands here, including request errors thrown
            ' from the batch callbacks during DeleteTalkEventsForDate, which has no handler of its
            ' own; it is logged under the RESULT_FAILED_OAUTH text, mapped to code 3, and the
            ' remaining switches are skipped.
            m_logger.Error(ex, "RESULT_FAILED_OAUTH")
            iReturnCode = RESULT_OAUTH_ERROR
        End Try

        ' Flushes and closes the NLog targets so buffered lines reach the log file before the
        ' process exits.
        NLog.LogManager.Shutdown()

        Return iReturnCode

    End Function

    ''' <summary>
    ''' Obtains a user credential for the client in m_strClientID with the calendar scope, kept
    ''' under the key "user" in a FileDataStore folder; with a stored token no prompt is shown,
    ''' otherwise the broker runs the consent flow. The credential then initializes m_Service. Any
    ''' failure is logged and reported as False, which RunAsync turns into code 3.
    ''' </summary>
    Private Async Function DoAuthenticationAsync() As Task(Of Boolean)

        Dim bResult As Boolean

        Try

            Dim secrets As New ClientSecrets() With {
                    .ClientId = m_strClientID,
                    .ClientSecret = m_strClientSecret
                }

            ' The False argument makes FileDataStore treat the folder name as relative to the
            ' user's application-data folder rather than as a full path.
            Dim credential As UserCredential = Await GoogleWebAuthorizationBroker.AuthorizeAsync(
                secrets,
                m_Scopes,
                "user",
                CancellationToken.None,
                New FileDataStore("PublicTalkSoftware.Calendar.Application", False)
            )

            ' Create the service
            Dim initializer As BaseClientService.Initializer = New BaseClientService.Initializer() With {
                    .HttpClientInitializer = credential,
                    .ApplicationName = "GoogleCalIF"
                }

            ' From here on every request made through m_Service carries this credential, which
            ' refreshes its access token as needed.
            m_Service = New CalendarService(initializer)

            bResult = True

        Catch ex As Exception
            m_logger.Error(ex, "DoAuthenticationAsync")
            bResult = False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Authorizes exactly as DoAuthenticationAsync does, with the same client, scope, key and
    ''' store, so it reaches the same stored token, and then has that token revoked; a later run
    ''' cannot use the revoked token and has to authorize afresh. Failure is logged and returned as
    ''' False.
    ''' </summary>
    Private Async Function DoRevokeAsync() As Task(Of Boolean)

        Dim bResult As Boolean

        Try

            Dim secrets As New ClientSecrets() With {
                    .ClientId = m_strClientID,
                    .ClientSecret = m_strClientSecret
                }

            Dim credential As UserCredential = Await GoogleWebAuthorizationBroker.AuthorizeAsync(
                secrets,
                m_Scopes,
                "user",
                CancellationToken.None,
                New FileDataStore("PublicTalkSoftware.Calendar.Application", False)
            )

            Await credential.RevokeTokenAsync(CancellationToken.None)

            bResult = True

        Catch ex As Exception
            m_logger.Error(ex, "DoRevokeAsync")
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Scans every argument for the first one starting with /log and takes its bracketed path. It
    ''' runs before logging exists, so a /log argument without brackets just leaves m_logFile empty
    ''' and RunAsync exits with code 8; for example "/log[x.log]" gives "x.log".
    ''' </summary>
    Private Sub UpdateErrorLogPath()
        m_logFile = ""

        For Each strParam As String In My.Application.CommandLineArgs
            strParam = strParam.ToLower()
            If (Left(strParam, 4) = "/log") Then
                ' User wants to log errors, so get that path name from the command line arguments passed
                m_logFile = ExtractArgumentData("/log", strParam)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads CalendarID, Congregation and Date from the Settings section and queues deletes for
    ''' that single day: home talks match the home tag alone, away talks the away tag plus the
    ''' congregation as GarriRia2, so only the away talk given to that congregation goes. An empty
    ''' Congregation drops the second filter and every away talk of the day is removed.
    ''' </summary>
    Private Function DeleteTalkEventsForDate(strPathINI As String, iMode As Integer) As Boolean

        Dim oIni As Ini.IniFile = New Ini.IniFile(strPathINI)
        Dim oBatchRequest As BatchRequest = New BatchRequest(m_Service)
        Dim strCalendarID As String = oIni.IniReadValue("Settings", "CalendarID", "")
        Dim strCongregation As String = oIni.IniReadValue("Settings", "Congregation", "")
        Dim strDate As String = oIni.IniReadValue("Settings", kDate, "")

        If (iMode = kDeleteHomeAway) Or (iMode = kDeleteHome) Then
            ' Passing the same date as start and end makes DeleteCalendarEvents search from
            ' 00:00:00 to 23:59:59 of that one day.
            DeleteCalendarEvents(oBatchRequest, strCalendarID, kTagHomeTalk, "", strDate, strDate, False)
        End If

        If (iMode = kDeleteHomeAway) Or (iMode = kDeleteAway) Then
            DeleteCalendarEvents(oBatchRequest, strCalendarID, kTagAwayTalk, strCongregation, strDate, strDate, False)
        End If

        If (oBatchRequest.Count > 0) Then
            ' The batch runs once here; DeleteCalendarEvents may already have sent full batches of
            ' 1000 on the way. Request errors thrown by OnEventDelete surface through Wait and
            ' reach RunAsync's catch, since the method itself reports True whenever it finishes.
            oBatchRequest.ExecuteAsync().Wait()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the text inside the square brackets that directly follow the switch name, or an
    ''' empty string when the argument lacks "[" right after the name or does not end with "]".
    ''' Example: strCommand "/log" gives iPos 5, so "/log[x.log]" yields "[x.log]" and then "x.log".
    ''' </summary>
    Private Function ExtractArgumentData(strCommand As String, strArgument As String) As String

        ' Mid is 1-based, so position Length+1 is the first character after the switch name.
        Dim iPos As Integer = strCommand.Length + 1
        Dim strResult As String = ""
        Dim chTrim As Char() = New Char(1) {"["c, "]"c}

        If ((Mid(strArgument, iPos, 1) = "[") And (Right(strArgument, 1) = "]")) Then

            strResult = Mid(strArgument, iPos)

            ' Trim off the [ ]
            strResult = strResult.Trim(chTrim)

        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Writes an INI-style list of the calendars the signed-in user owns to the given path, for
    ''' another program to choose a destination CalendarID from. Returns True once the list is fully
    ''' written and False after any failure, which RunAsync maps to code 1.
    ''' </summary>
    Private Function ExtractCalendarInformation(strPathINI As String) As Boolean

        Dim bResult As Boolean = False
        Dim iCalendar As Integer

        ' The output file is opened, and so truncated, before the listing is requested;
        ' Encoding.Unicode writes it as UTF-16 with a byte-order mark.
        Using file As StreamWriter = New StreamWriter(strPathINI, False, Encoding.Unicode)

            Try

                ' One Execute call fetches the calendar list response, and only its Items
                ' collection is walked below.
                Dim calendarList As IList(Of CalendarListEntry) = m_Service.CalendarList.List().Execute().Items

                file.WriteLine("[Calendars]")
                iCalendar = 0

                For Each calendar As CalendarListEntry In calendarList

                    ' Only calendars whose access role is owner are listed, as numbered pairs
                    ' starting at 1; for example three calendars with the middle one shared
                    ' read-only produce CalendarName1/CalendarID1 and CalendarName2/CalendarID2,
                    ' then Count=2.
                    If (calendar.AccessRole = "owner") Then
                        iCalendar += 1
                        file.WriteLine("CalendarName{0}={1}", iCalendar.ToString(), calendar.Summary)
                        file.WriteLine("CalendarID{0}={1}", iCalendar.ToString(), calendar.Id)
                    End If
                Next

                ' Count is written after the numbered entries and equals the highest index used;
                ' with no owned calendars the file holds only the section header and Count=0.
                file.WriteLine("Count={0}", iCalendar.ToString())
                file.Flush()
                bResult = True

            Catch e As Exception

                ' On failure the lines already written stay in the file, the error goes to the
                ' console and the log, and False is returned.
                Console.WriteLine("Error: {0}", e.Message)
                m_logger.Error(e, "ExtractCalendarInformation")

            End Try

        End Using

        Return bResult

    End Function

    ''' <summary>
    ''' Imports the INI schedule in two phases: deletes of existing events for the period, run as
    ''' one batch, then inserts built from Talk or Meeting sections, run as a second batch.
    ''' Public-talk runs (PTS) produce home and away talk events; assignment runs (MSA) produce
    ''' meeting events; any other EventType only gets the delete phase. Returns True only when both
    ''' phases complete without an exception.
    ''' </summary>
    Private Function AddEventsToCalendar(strPathINI As String) As Boolean

        ' m_oIni must be set before anything else here, because label reads, progress writes and
        ' the batch callbacks all go through it.
        m_oIni = New Ini.IniFile(strPathINI)
        Dim bResult As Boolean = False
        Dim strCalenderID As String = m_oIni.IniReadValue("Settings", "CalendarID", "")
        Dim strStartDate As String = m_oIni.IniReadValue("Settings", "StartDate", "")
        Dim strEndDate As String = m_oIni.IniReadValue("Settings", "EndDate", "")
        Dim strEventType As String = m_oIni.IniReadValue("Settings", "EventType", "")
        Dim strScheduleType As String = m_oIni.IniReadValue("Settings", "ScheduleType", "")
        Dim sEventSettings As GoogleEventSettings = New GoogleEventSettings

        ' PTS runs read the home/away reminder and delete flags; every other EventType reads the
        ' general reminder, special-event and individual-event flags, so each group stays at its
        ' default False or 0 in the other kind of run.
        If (strEventType = kTagAssignmentsPTS) Then
            sEventSettings.iSetHomeReminderTime = m_oIni.IniReadValueInt("Settings", "SetHomeReminderTime", 0)
            sEventSettings.bSetHomeReminder = m_oIni.IniReadValueBool("Settings", "SetHomeReminder", False)
            sEventSettings.iSetAwayReminderTime = m_oIni.IniReadValueInt("Settings", "SetAwayReminderTime", 0)
            sEventSettings.bSetAwayReminder = m_oIni.IniReadValueBool("Settings", "SetAwayReminder", False)
            sEventSettings.bDeleteFutureDates = m_oIni.IniReadValueBool("Settings", "DeleteFutureDates", False)
            sEventSettings.bDeleteHomeTalks = m_oIni.IniReadValueBool("Settings", "DeleteHomeTalks", False)
            sEventSettings.bDeleteAwayTalks = m_oIni.IniReadValueBool("Settings", "DeleteAwayTalks", False)
        Else
            sEventSettings.iSetReminderTime = m_oIni.IniReadValueInt("Settings", "SetReminderTime", 0)
            sEventSettings.bSetReminder = m_oIni.IniReadValueBool("Settings", kSetReminder, False)
            sEventSettings.bExcludeSpecialEvents = m_oIni.IniReadValueBool("Settings", "ExcludeSpecialEvents", False)
            sEventSettings.bIndividualEvents = m_oIni.IniReadValueBool("Settings", "IndividualEvents", False)
        End If

        m_bProgressMonitoring = False
        If (sEventSettings.bDeleteFutureDates) Then
            ' Only monitor when doing a delete of ALL future dates, otherwise the total number of events
            ' will not be known, and there is no quick way of determining that. We could do a read of the 
            ' Calendar for the date range being inserted, but then not all of the events being deleted
            ' may be within that range, and it would not be fair to the user to indicate that 100% of the
            ' it being removed (or added back in), when it is not. 
            m_bProgressMonitoring = True
        End If

        ' One batch collects all the deletes and is run before a fresh batch collects the inserts,
        ' so every delete has finished before the first insert is sent and new events cannot be
        ' caught by the delete query.
        Dim oBatchRequest As BatchRequest = New BatchRequest(m_Service)

        Try

            If (strEventType = kTagAssignmentsPTS) Then

                ' Delete the existing calendar entries for the specified period. The logic is different if 
                '  we have already flagged that we want to remove all future dates inclusive of Today
                If (sEventSettings.bDeleteFutureDates) Then

                    ' Set the start date to TODAY and do not set an end date. This will remove ALL events
                    ' from today and beyond. One assumes that BEFORE it is called, the user has changed the
                    ' Publisher Settings to set the copy start date to "active", so we want
                    ' to wipe out the homes and aways for all future dates.
                    strStartDate = Format(DateTime.Now, "yyyy-MM-dd")

                Else

                    ' We want to delete talks only within the start and end date range

                End If

                If (sEventSettings.bDeleteHomeTalks) Then
                    ' PTS deletes match on GarriRia1 alone, so every home (or away) talk event in
                    ' the range is removed whatever congregation its GarriRia2 names.
                    DeleteCalendarEvents(oBatchRequest, strCalenderID, kTagHomeTalk, "", strStartDate, strEndDate, sEventSettings.bDeleteFutureDates)
                End If

                If (sEventSettings.bDeleteAwayTalks) Then
                    DeleteCalendarEvents(oBatchRequest, strCalenderID, kTagAwayTalk, "", strStartDate, strEndDate, sEventSettings.bDeleteFutureDates)
                End If

            Else
                ' Other event types are deleted by EventType plus ScheduleType; an empty
                ' ScheduleType widens the match to every event with that type tag.
                ' bDeleteFutureDates is always False here because only the PTS branch above reads
                ' it.
                DeleteCalendarEvents(oBatchRequest, strCalenderID, strEventType, strScheduleType, strStartDate, strEndDate, sEventSettings.bDeleteFutureDates)
            End If

            If (oBatchRequest.Count > 0) Then
                ' Set just before the run so the delete callbacks scale their indices against this
                ' batch's size; for example 40 queued deletes make index 10 report 25 percent.
                m_iProgressMax = oBatchRequest.Count
                oBatchRequest.ExecuteAsync().Wait()
            End If

            oBatchRequest = New BatchRequest(m_Service)

            If (strEventType = kTagAssignmentsPTS) Then

                Dim dictLabels As Dictionary(Of String, String) = New Dictionary(Of String, String)
                ' Labels must be loaded before the first CreateEventPTS call, which indexes the
                ' dictionary directly and would throw on a key not added here.
                ReadLabelsFromINI(dictLabels)

                ' Create the new entries for each talk
                Dim iNumTalks As Integer = m_oIni.IniReadValueInt("Settings", "NumberTalks", 0)
                ' Switches the progress action to Insert and resets the stored percentage; the
                ' insert percentages are later scaled by the insert batch size set just before
                ' that batch runs.
                ResetProgressMonitoring(iNumTalks, "Insert")
                For iTalk As Integer = 1 To iNumTalks

                    Dim bHomeTalk As Boolean
                    ' bHomeTalk comes back by reference and decides both the tag the event is
                    ' stored under and which reminder settings AddEventToCalendar applies.
                    Dim sEvent As My_GoogleEvent = CreateEventPTS(iTalk, sEventSettings, m_oIni, dictLabels, bHomeTalk)

                    ' Home and away talks are queued under different tags, which is what lets the
                    ' PTS delete step and DeleteTalkEventsForDate find each kind separately.
                    If (bHomeTalk) Then
                        If (Not AddEventToCalendar(kTagHomeTalk, sEvent, sEventSettings, strCalenderID, oBatchRequest)) Then

                        End If
                    Else
                        AddEventToCalendar(kTagAwayTalk, sEvent, sEventSettings, strCalenderID, oBatchRequest)
                    End If

                Next

            ElseIf (strEventType = kTagAssignmentsMSA) Then

                ' Meetings are read from sections Meeting1 to MeetingN, with N taken from
                ' NumberMeetings; 0 or a missing value means nothing is inserted.
                Dim iNumMeeting As Integer = m_oIni.IniReadValueInt("Settings", "NumberMeetings", 0)
                For iMeeting As Integer = 1 To iNumMeeting

                    Dim bCreated As Boolean
                    Dim sEvent As My_GoogleEvent = CreateEventSRR(iMeeting, sEventSettings, m_oIni, bCreated)

                    If (bCreated) Then
                        ' With IndividualEvents on, a regular meeting becomes one event per
                        ' assignment line, each line serving as both title and description;
                        ' NumAssign=3 thus yields three events at the same time and duration.
                        ' Special events are never split.
                        If (sEventSettings.bIndividualEvents And Not sEvent.bSpecialEvent) Then
                            For Each strTitle As String In sEvent.listStrEventDetails
                                ' sEvent is a local Structure and AddEventToCalendar takes it by
                                ' value, so each call sends a copy carrying the title set on this
                                ' pass.
                                sEvent.strTitle = strTitle
                                sEvent.strEventDetails = strTitle
                                AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)
                            Next
                        Else
                            AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)
                        End If
                    End If

                Next

            End If

            If (oBatchRequest.Count > 0) Then
                m_iProgressMax = oBatchRequest.Count
                ' Runs the remaining inserts; any batch that reached 1000 requests inside
                ' AddEventToCalendar has already been sent.
                oBatchRequest.ExecuteAsync().Wait()
            End If

            bResult = True

        Catch e As Exception

            ' Any exception from either phase, including one thrown inside a batch callback, ends
            ' this import with False; deletes already executed stay executed.
            Console.WriteLine("Error: {0}", e.Message)
            m_logger.Error(e, "AddEventsToCalendar")

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Fills dictLabels with the 18 template keys that CreateEventPTS formats, each read from the
    ''' Labels section of m_oIni; a key absent from the INI maps to an empty template, which then
    ''' formats to an empty string rather than throwing.
    ''' </summary>
    Private Sub ReadLabelsFromINI(ByRef dictLabels As Dictionary(Of String, String))

        dictLabels.Clear()

        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_FROM_CONGREGATION")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_TALK_COORDINATOR")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_CONGREGATION_PHONE")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_MEETING_ASSIGNMENTS")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_CHAIRMAN")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_INTERPRETOR")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_HOSPITALITY")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_WATCHTOWER_CONDUCTOR")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_WATCHTOWER_READER")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_CUSTOM_ASSIGNMENT")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_CONGREGATION")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_HOME_EVENT_TITLE")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_AWAY_EVENT_TITLE")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_SPEAKER")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_TALK")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_HOST")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_COHOST")
        AddLabelToDict(dictLabels, "IDS_TPL_GOOGLE_ZOOM_ATTENDANT")

    End Sub

    ''' <summary>
    ''' Dictionary.Add accepts each key once, so this relies on the Clear in ReadLabelsFromINI
    ''' before the keys are added again.
    ''' </summary>
    Private Sub AddLabelToDict(ByRef dictLabels As Dictionary(Of String, String), strLabel As String)
        dictLabels.Add(strLabel, m_oIni.IniReadValue("Labels", strLabel, ""))
    End Sub

    ''' <summary>
    ''' Builds one talk event from the section Talk{iTalk}, for example Talk3, and reports through
    ''' bHomeTalk whether the HomeTalk flag is set. Home talks get a title from the home template
    ''' and a description listing speaker, talk, congregation contacts and the meeting roles that
    ''' have names; away talks get the away template, a shorter description and the congregation as
    ''' GarriRia2.
    ''' </summary>
    Private Function CreateEventPTS(iTalk As Integer, sEventSettings As GoogleEventSettings, oIni As Ini.IniFile,
                                    dictLabels As Dictionary(Of String, String), ByRef bHomeTalk As Boolean) As My_GoogleEvent

        Dim sEvent As My_GoogleEvent = Nothing
        Dim strTalk As String = String.Format("Talk{0}", iTalk.ToString())
        Dim strValue As String

        With sEvent

            ' DateAndTime must already hold date and time in the kDateTimeFormat shape, because
            ' strTime stays empty and AddEventToCalendar parses strDate alone; every talk lasts a
            ' fixed 30 minutes.
            .strDate = oIni.IniReadValue(strTalk, "DateAndTime", "")
            .strLocation = oIni.IniReadValue(strTalk, "Location", "")
            .strTag2 = ""
            .strTime = ""
            .iMeetingDuration = 30
            .strEventDetails = ""
            bHomeTalk = False

            If (oIni.IniReadValueBool(strTalk, "HomeTalk", False)) Then

                bHomeTalk = True
                .strTag1 = kTagHomeTalk
                ' The home-title template receives the talk number as {0}, speaker as {1}, speaker
                ' phone as {2} and congregation as {3}; the template decides which of them appear.
                .strTitle = String.Format(dictLabels("IDS_TPL_GOOGLE_HOME_EVENT_TITLE"),
                                          oIni.IniReadValue(strTalk, "TalkNumber", ""),
                                          oIni.IniReadValue(strTalk, "Speaker", ""),
                                          oIni.IniReadValue(strTalk, "SpeakerPhone", ""),
                                          oIni.IniReadValue(strTalk, "Congregation", ""))

                ' Removes parentheses left empty by a blank value: a template "{1} ({2})" with no
                ' phone gives "Name ()", which becomes "Name ". Only the exact pair "()" is
                ' removed, so "( )" would stay.
                .strTitle = .strTitle.Replace("()", "")

                ' Put the speaker name at the top of the event description
                ' in order to facilitate the "Speaker Visited" monitor function.
                .strEventDetails &=
                    String.Format("{0} ({1})", oIni.IniReadValue(strTalk, "Speaker", ""), oIni.IniReadValue(strTalk, "SpeakerPhone", "")) & vbCrLf
                ' The talk number and theme form the second line, followed by a blank line that
                ' separates the talk from the congregation contact block.
                .strEventDetails &=
                    String.Format("#{0} {1}", oIni.IniReadValue(strTalk, "TalkNumber", ""), oIni.IniReadValue(strTalk, "TalkTheme", "")) & vbCrLf & vbCrLf
                .strEventDetails &=
                    String.Format(dictLabels("IDS_TPL_GOOGLE_FROM_CONGREGATION"), oIni.IniReadValue(strTalk, "Congregation", "")) & vbCrLf
                .strEventDetails &=
                    String.Format(dictLabels("IDS_TPL_GOOGLE_TALK_COORDINATOR"), oIni.IniReadValue(strTalk, "Coordinator", ""), oIni.IniReadValue(strTalk, "CoordinatorPhone", "")) & vbCrLf
                .strEventDetails &=
                    String.Format(dictLabels("IDS_TPL_GOOGLE_CONGREGATION_PHONE"), oIni.IniReadValue(strTalk, "CongregationPhone", "")) & vbCrLf & vbCrLf
                .strEventDetails &=
                    dictLabels("IDS_TPL_GOOGLE_MEETING_ASSIGNMENTS") & vbCrLf

                ' Each meeting-role line is added only when the INI holds a name for that role, so
                ' unassigned roles leave no empty label in the description.
                strValue = oIni.IniReadValue(strTalk, "Host", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_HOST"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, "Cohost", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_COHOST"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, kChairman, "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_CHAIRMAN"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, "Interpreter", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_INTERPRETOR"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, "Hospitality", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_HOSPITALITY"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, "Conductor", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_WATCHTOWER_CONDUCTOR"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, "Reader", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_WATCHTOWER_READER"), strValue) & vbCrLf

                strValue = oIni.IniReadValue(strTalk, "Custom", "")
                If (strValue <> "") Then .strEventDetails &= String.Format(dictLabels("IDS_TPL_GOOGLE_CUSTOM_ASSIGNMENT"), strValue) & vbCrLf

                ' The same "()" clean-up over the whole description covers an empty speaker phone
                ' or coordinator phone.
                .strEventDetails = .strEventDetails.Replace("()", "")

            Else

                .strTag1 = kTagAwayTalk
                ' The away talk records the receiving congregation as GarriRia2, the value
                ' DeleteTalkEventsForDate filters on when it removes away talks for one date.
                .strTag2 = oIni.IniReadValue(strTalk, "Congregation", "")
                .strTitle = String.Format(dictLabels("IDS_TPL_GOOGLE_AWAY_EVENT_TITLE"),
                                          oIni.IniReadValue(strTalk, "TalkNumber", ""),
                                          oIni.IniReadValue(strTalk, "Speaker", ""),
                                          oIni.IniReadValue(strTalk, "SpeakerPhone", ""))

                .strTitle = .strTitle.Replace("()", "")

                .strEventDetails &=
                    String.Format("#{0} {1}", oIni.IniReadValue(strTalk, "TalkNumber", ""), oIni.IniReadValue(strTalk, "TalkTheme", "")) & vbCrLf & vbCrLf
                .strEventDetails &=
                    String.Format(dictLabels("IDS_TPL_GOOGLE_CONGREGATION"), oIni.IniReadValue(strTalk, "Congregation", "")) & vbCrLf
                .strEventDetails &=
                    String.Format(dictLabels("IDS_TPL_GOOGLE_TALK_COORDINATOR"), oIni.IniReadValue(strTalk, "Coordinator", ""), oIni.IniReadValue(strTalk, "CoordinatorPhone", "")) & vbCrLf
                .strEventDetails &=
                    String.Format(dictLabels("IDS_TPL_GOOGLE_CONGREGATION_PHONE"), oIni.IniReadValue(strTalk, "CongregationPhone", "")) & vbCrLf

                .strEventDetails = .strEventDetails.Replace("()", "")

            End If

        End With

        Return sEvent

    End Function

    ''' <summary>
    ''' Builds one meeting event from the section Meeting{iMeeting} of an assignments INI and
    ''' reports through rbCreated whether it should be added. Regular meetings collect their Assign
    ''' lines, either into one description or into listStrEventDetails for one event per line;
    ''' special events carry only title, times and their own reminder settings.
    ''' </summary>
    Private Function CreateEventSRR(iMeeting As Integer, sEventSettings As GoogleEventSettings, oIni As Ini.IniFile, ByRef rbCreated As Boolean) As My_GoogleEvent

        Dim sEvent As My_GoogleEvent = Nothing
        Dim strMeeting As String = String.Format("Meeting{0}", iMeeting.ToString())
        Dim strEventType As String = oIni.IniReadValue("Settings", "EventType", "")
        Dim strScheduleType As String = oIni.IniReadValue("Settings", "ScheduleType", "")
        Dim iNumAssign As Integer
        Dim iAssign As Integer

        With sEvent

            .strDate = oIni.IniReadValue(strMeeting, kDate, "")
            ' MeetingDuration defaults to 120 minutes; the value -1 marks an all-day event instead
            ' of a length.
            .iMeetingDuration = oIni.IniReadValueInt(strMeeting, "MeetingDuration", 120)
            .bSpecialEvent = oIni.IniReadValueBool(strMeeting, kSpecialEvent, False)
            .strTitle = oIni.IniReadValue(strMeeting, kEventTitle, "")
            .strLocation = oIni.IniReadValue(strMeeting, "Location", "")
            .strTime = oIni.IniReadValue(strMeeting, kStartTime, "")
            .strTag1 = strEventType
            .strTag2 = strScheduleType

            .strEventStartTime = oIni.IniReadValue(strMeeting, "EventStartTime", "")
            .strEventFinishTime = oIni.IniReadValue(strMeeting, "EventFinishTime", "")
            .strEventDetails = ""

            If (.iMeetingDuration = -1) Then
                .bEventAllDay = True
            Else
                .bEventAllDay = False
            End If

            rbCreated = False

            ' The event is built when it is a regular meeting, or a special event while
            ' ExcludeSpecialEvents is off; only an excluded special event leaves rbCreated False,
            ' and the caller then skips it.
            If ((.bSpecialEvent And Not sEventSettings.bExcludeSpecialEvents) Or (.bSpecialEvent = False)) Then

                rbCreated = True
                ' The list is created for every built event, so the caller's per-assignment loop
                ' can iterate it even when it stays empty.
                .listStrEventDetails = New List(Of String)

                If (.bSpecialEvent = False) Then
                    iNumAssign = oIni.IniReadValueInt(strMeeting, "NumAssign", 0)
                    ' Assignment lines Assign1 to AssignN go either into the list, one future
                    ' event each, or into a single description with a CRLF after each line.
                    For iAssign = 1 To iNumAssign

                        Dim strAssign As String = String.Format("Assign{0}", iAssign.ToString())

                        If (sEventSettings.bIndividualEvents) Then
                            .listStrEventDetails.Add(oIni.IniReadValue(strMeeting, strAssign, ""))
                        Else
                            .strEventDetails &= oIni.IniReadValue(strMeeting, strAssign, "") & vbCrLf
                        End If

                    Next
                Else
                    ' Special events carry no assignments; they take their own reminder settings,
                    ' which AddEventToCalendar prefers over the run-wide ones whenever
                    ' bSpecialEvent is set.
                    .bNoMeeting = True

                    ' For special events, we need to determine if it is a full day event, but is described as MISSING. 
                    ' In this case, Google will create it as a full day all day event, so we need to delete the EventStartTime
                    ' if it exists and then the calendar insert will not include the time. 
                    .bEventAllDay = False
                    If (.iMeetingDuration = -1) Then .bEventAllDay = True

                    .bSetReminder = oIni.IniReadValueBool(strMeeting, "SpecialEventSetReminder", False)
                    .iReminderMinutes = oIni.IniReadValueInt(strMeeting, kReminderMinutes, 0)
                End If

            End If

        End With

        Return sEvent

    End Function

    ''' <summary>
    ''' Appends the text as one line only when it is non-empty. sEvent is ByRef because
    ''' My_GoogleEvent is a Structure: passed by value, the appended text would be lost on return.
    ''' </summary>
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, strText As String)

        If (strText <> "") Then
            sEvent.strEventDetails &= strText & vbCrLf
        End If

    End Sub

    ''' <summary>
    ''' Adds a line of asterisks framed by blank lines, separating sections within one description.
    ''' </summary>
    Private Sub AddDividerToEventDetails(ByRef sEvent As My_GoogleEvent)

        sEvent.strEventDetails &= vbCrLf
        sEvent.strEventDetails &= "******************************" & vbCrLf
        sEvent.strEventDetails &= vbCrLf

    End Sub

    ''' <summary>
    ''' Finds every event in the calendar carrying the given GarriRia1 (and GarriRia2 when
    ''' non-empty) within the date window and queues a delete for each into the caller's batch. The
    ''' caller must still run the batch it gets back, since only full batches are executed here;
    ''' failures surface as exceptions, so the return value is True whenever the method finishes.
    ''' </summary>
    Private Function DeleteCalendarEvents(ByRef oBatchRequest As BatchRequest, strCalendarID As String,
                                          strTag1 As String, strTag2 As String,
                                          strStartDate As String, strEndDate As String, bDeleteFutureDates As Boolean) As Boolean

        Dim oCalendarEvents As Events
        Dim oEventRequest As EventsResource.ListRequest = New EventsResource.ListRequest(m_Service, strCalendarID)

        ' Date-times are transferred in the standard RFC3339 format, for example, "2010-06-13T14:22:13+02:00"
        oEventRequest.TimeMinDateTimeOffset = New DateTimeOffset(CDate(strStartDate & "T00:00:00Z"))
        ' Without DeleteFutureDates the window closes at 23:59:59 on the end date; with it no
        ' upper bound is set and every matching event from the start date onward is returned.
        If (Not bDeleteFutureDates) Then
            oEventRequest.TimeMaxDateTimeOffset = New DateTimeOffset(CDate(strEndDate & "T23:59:59Z"))
        End If

        ' SingleEvents expands recurring series into separate occurrences, each then deleted by
        ' its own id; the API accepts ordering by start time only together with this setting.
        oEventRequest.SingleEvents = True
        oEventRequest.OrderBy = EventsResource.ListRequest.OrderByEnum.StartTime

        ' With strTag2 set both filters are sent and only events matching all of them are
        ' returned; with an empty strTag2 events match on GarriRia1 alone, whatever their
        ' GarriRia2.
        If (strTag2 <> "") Then
            oEventRequest.SharedExtendedProperty = New String() {String.Format("GarriRia1={0}", strTag1),
                                                             String.Format("GarriRia2={0}", strTag2)}

        Else
            oEventRequest.SharedExtendedProperty = String.Format("GarriRia1={0}", strTag1)
        End If

        oCalendarEvents = oEventRequest.Execute()

        ' The events come a page at a time: gather those of every page
        While (oCalendarEvents.NextPageToken IsNot Nothing)
            ' Each pass fetches the next page and puts everything gathered so far in front of its
            ' items, so when NextPageToken is Nothing the last page object holds all items; pages
            ' of 250 and 40 events end as one list of 290.
            oEventRequest.PageToken = oCalendarEvents.NextPageToken
            Dim oNextPage As Events = oEventRequest.Execute()
            oNextPage.Items = oCalendarEvents.Items.Concat(oNextPage.Items).ToList()
            oCalendarEvents = oNextPage
        End While

        Dim strMethod As String = ""
        ' The progress action names only home and away deletes; any other tag writes an empty
        ' action.
        If (strTag1 = kTagHomeTalk) Then
            strMethod = "DeleteHome"
        ElseIf (strTag1 = kTagAwayTalk) Then
            strMethod = "DeleteAway"
        End If
        ResetProgressMonitoring(oCalendarEvents.Items.Count, strMethod)

        For Each oCalendarEvent As [Event] In oCalendarEvents.Items

            ' A batch never holds more than 1000 requests: when full it runs, is replaced, and the
            ' current delete starts the new one. Since oBatchRequest is ByRef, the caller sees the
            ' replacement; 2500 matching events run two batches of 1000 here and leave 500 queued
            ' for the caller.
            If (oBatchRequest.Count < 1000) Then

                oBatchRequest.Queue(Of [Event])(m_Service.Events.Delete(strCalendarID, oCalendarEvent.Id), AddressOf OnEventDelete)
            Else
                ' The divisor is set before the mid-loop run so progress for this full batch is
                ' scaled by its 1000 requests.
                m_iProgressMax = oBatchRequest.Count
                oBatchRequest.ExecuteAsync().Wait()
                oBatchRequest = New BatchRequest(m_Service)
                oBatchRequest.Queue(Of [Event])(m_Service.Events.Delete(strCalendarID, oCalendarEvent.Id), AddressOf OnEventDelete)
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Turns one My_GoogleEvent into a calendar Event, with GarriRia tags, all-day or timed start
    ''' and end, reminder overrides chosen by strEventType and visibility from the settings, and
    ''' queues its insert into the caller's batch. Returns False after logging when building or
    ''' queuing throws; the caller must still run the batch it gets back.
    ''' </summary>
    Private Function AddEventToCalendar(strEventType As String, sEvent As My_GoogleEvent, sEventSettings As GoogleEventSettings, strCalendarID As String,
                                        ByRef oBatchRequest As BatchRequest) As Boolean

        Dim bResult As Boolean = True

        Try

            Dim strStartDateTime As String
            Dim strEndDateTime As String
            Dim dtStartDate As Date
            Dim dtEndDate As Date

            Dim oCalendarEvent As New [Event]
            With oCalendarEvent
                .Summary = sEvent.strTitle
                .Description = sEvent.strEventDetails
                .Location = sEvent.strLocation
            End With

            ' This extended property is used to denote GarriRia entries. We can use this when it comes to
            ' deleting events too, as we can target only events added by our software
            Dim oExtendedProps As New [Event].ExtendedPropertiesData
            Dim dicProps As New Dictionary(Of String, String)
            ' An event with an empty strTag2 gets no GarriRia2, so it is found only by deletes
            ' that filter on GarriRia1 alone.
            dicProps.Add("GarriRia1", sEvent.strTag1)
            If (sEvent.strTag2 <> "") Then
                dicProps.Add("GarriRia2", sEvent.strTag2)
            End If
            oExtendedProps.Shared = dicProps
            oCalendarEvent.ExtendedProperties = oExtendedProps

            ' All-day events use date-only values, so strDate must be plain yyyy-MM-dd text in
            ' this case.
            If (sEvent.bEventAllDay) Then

                ' This will add the event on an all day basis, without specifying the specific start and end times
                Dim startDate As New EventDateTime()
                Dim endDate As New EventDateTime()

                startDate.Date = sEvent.strDate
                ' CDate reads strDate and AddDays(1) moves to the following day, which is then
                ' written back as yyyy-MM-dd for the exclusive end.
                endDate.Date = Format(CDate(sEvent.strDate).AddDays(1), "yyyy-MM-dd")    ' The end date is exclusive
                oCalendarEvent.Start = startDate
                oCalendarEvent.End = endDate

            Else

                strStartDateTime = sEvent.strDate
                strEndDateTime = sEvent.strDate

                dtStartDate = New Date
                dtEndDate = New Date

                ' Special events built from a week's Note carry explicit start and finish times,
                ' each appended to the date; times 18:00 and 21:00 give a three-hour event
                ' whatever iMeetingDuration says.
                If (sEvent.bCreateSpecialEvent) Then

                    strStartDateTime &= sEvent.strEventStartTime
                    dtStartDate = Date.ParseExact(strStartDateTime, kDateTimeFormat, Globalization.CultureInfo.InvariantCulture)
                    strEndDateTime &= sEvent.strEventFinishTime
                    dtEndDate = Date.ParseExact(strEndDateTime, kDateTimeFormat, Globalization.CultureInfo.InvariantCulture)

                Else

                    ' An empty strTime means strDate already holds the time, as for PTS talks; the
                    ' end is start plus iMeetingDuration minutes, so 19:00 plus 105 gives 20:45.
                    If (sEvent.strTime <> "") Then
                        strStartDateTime &= sEvent.strTime
                    End If

                    dtStartDate = Date.ParseExact(strStartDateTime, kDateTimeFormat, Globalization.CultureInfo.InvariantCulture)
                    dtEndDate = dtStartDate.AddMinutes(Convert.ToDouble(sEvent.iMeetingDuration))

                End If

                ' A DateTimeOffset built from a DateTime of unspecified kind takes the computer's
                ' local offset, so times in the input are treated as local time.
                Dim startDate As New EventDateTime() With {
                    .DateTimeDateTimeOffset = New DateTimeOffset(dtStartDate)
                    }

                Dim endDate As New EventDateTime() With {
                    .DateTimeDateTimeOffset = New DateTimeOffset(dtEndDate)
                    }

                oCalendarEvent.Start = startDate
                oCalendarEvent.End = endDate
            End If

            ' See if it will have a reminder
            If (strEventType = kTagAssignmentsMSA Or strEventType = kTagMidweekMeetingCLM) Then

                ' Special events follow their own reminder flag and minutes, regular meetings the
                ' run-wide SetReminder and SetReminderTime. The reminder is a single popup
                ' override with the calendar default turned off.
                If (sEvent.bSpecialEvent And sEvent.bSetReminder) Or
                    (sEvent.bSpecialEvent = False And sEventSettings.bSetReminder) Then

                    Dim remindersData As [Event].RemindersData = New [Event].RemindersData
                    Dim reminderData As EventReminder = New EventReminder()

                    Dim reminderDatas As IList(Of EventReminder) = New List(Of EventReminder)

                    If (sEvent.bSpecialEvent) Then
                        reminderData.Minutes = sEvent.iReminderMinutes
                    Else
                        reminderData.Minutes = sEventSettings.iSetReminderTime
                    End If

                    reminderData.Method = "popup"
                    reminderDatas.Add(reminderData)

                    remindersData.UseDefault = False
                    remindersData.Overrides = reminderDatas

                    oCalendarEvent.Reminders = remindersData

                End If

            ElseIf (strEventType = kTagHomeTalk) Then

                ' Home and away talks from PTS runs use their own reminder switches and minutes;
                ' event types outside these branches get no Reminders value at all.
                If (sEventSettings.bSetHomeReminder) Then
                    ' Add reminder information
                    Dim remindersData As [Event].RemindersData = New [Event].RemindersData
                    Dim reminderData As EventReminder = New EventReminder()

                    Dim reminderDatas As IList(Of EventReminder) = New List(Of EventReminder)

                    reminderData.Minutes = sEventSettings.iSetHomeReminderTime
                    reminderData.Method = "popup"
                    reminderDatas.Add(reminderData)

                    remindersData.UseDefault = False
                    remindersData.Overrides = reminderDatas

                    oCalendarEvent.Reminders = remindersData
                End If

            ElseIf (strEventType = kTagAwayTalk) Then

                If (sEventSettings.bSetAwayReminder) Then
                    ' Add reminder information
                    Dim remindersData As [Event].RemindersData = New [Event].RemindersData
                    Dim reminderData As EventReminder = New EventReminder()

                    Dim reminderDatas As IList(Of EventReminder) = New List(Of EventReminder)

                    reminderData.Minutes = sEventSettings.iSetAwayReminderTime
                    reminderData.Method = "popup"
                    reminderDatas.Add(reminderData)

                    remindersData.UseDefault = False
                    remindersData.Overrides = reminderDatas

                    oCalendarEvent.Reminders = remindersData
                End If

            End If

            ' Determine startup visibility of this event in the user's calendar 
            If (sEventSettings.bSetPrivate) Then
                ' bSetPrivate is filled only from the XML SetCalendarPrivate setting, so INI runs
                ' always create public events.
                oCalendarEvent.Visibility = "private"
            Else
                oCalendarEvent.Visibility = "public"
            End If

            ' Insert event asynchronously
            If (oBatchRequest.Count < 1000) Then
                ' Same 1000-request cap as in DeleteCalendarEvents; the ByRef batch lets the
                ' caller run the final partial batch.
                oBatchRequest.Queue(Of [Event])(m_Service.Events.Insert(oCalendarEvent, strCalendarID), AddressOf OnEventInsert)
            Else
                oBatchRequest.ExecuteAsync().Wait()
                oBatchRequest = New BatchRequest(m_Service)
                oBatchRequest.Queue(Of [Event])(m_Service.Events.Insert(oCalendarEvent, strCalendarID), AddressOf OnEventInsert)
            End If

        Catch ex As Exception

            ' The failure is logged and reported as False; requests already in the batch are left
            ' there.
            Console.WriteLine("Error: {0}", ex.Message)
            m_logger.Error(ex, "AddEventToCalendar")

            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Percent-escapes the listed characters by chained replacements in the order shown, so "a b#"
    ''' becomes "a%20b%23".
    ''' </summary>
    Private Function Encode(strText As String) As String

        Return strText.Replace(" ", "%20").Replace("'", "%27").Replace("""", "%22").Replace("#", "%23").Replace("%%", "%25").Replace("&", "%26").Replace("+", "%2B") _
            .Replace("/", "%2F").Replace(":", "%3A").Replace(";", "%3B").Replace("<", "%3C").Replace(">", "%3E").Replace("?", "%3F")

    End Function

    ' This is the callback for a batched delete operation
    Public Sub OnEventDelete(content As [Event], err As RequestError, index As Integer, message As HttpResponseMessage)

        ' Throwing from the callback makes the batch task fail, so the exception surfaces through
        ' ExecuteAsync().Wait() into the caller's handler and one failed delete fails the whole
        ' import.
        If (err IsNot Nothing) Then
            Throw New Exception(err.ToString())
        End If

        If (m_bProgressMonitoring) Then
            Dim iPercent As Integer = CalculatePercent(index, m_iProgressMax)
            ' A value is written when it has grown by at least five points, reaches 100, or
            ' nothing non-zero is stored yet; with m_iProgressMax 200, index 8 gives 4 and is
            ' written, indices 9 to 17 give 4 to 8 and are not, and index 18 gives 9 and is
            ' written.
            If (iPercent >= (m_iProgressPercent + 5) Or iPercent = 100 Or m_iProgressPercent = 0) Then
                m_iProgressPercent = iPercent
                m_oIni.IniWriteValue("Progress", "Percent", m_iProgressPercent.ToString())
            End If
        End If

    End Sub

    ' This is the callback for a batched insert operation
    Public Sub OnEventInsert(content As [Event], err As RequestError, index As Integer, message As HttpResponseMessage)

        ' An insert error is thrown the same way as a delete error, failing the caller's import.
        If (err IsNot Nothing) Then
            Throw New Exception(err.ToString())
        End If

        If (m_bProgressMonitoring) Then
            Dim iPercent As Integer = CalculatePercent(index, m_iProgressMax)
            ' Same write rule as for deletes; since monitoring is on only in INI runs with
            ' DeleteFutureDates, insert progress is written only in those runs.
            If (iPercent >= (m_iProgressPercent + 5) Or iPercent = 100 Or m_iProgressPercent = 0) Then
                m_iProgressPercent = iPercent
                m_oIni.IniWriteValue("Progress", "Percent", m_iProgressPercent.ToString())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Imports the XML schedule: settings and labels come from GoogleCalendarData/Settings, every
    ''' event tagged with CalendarEntryType in the date range is deleted, and for the midweek type
    ''' each Week element is rebuilt as calendar events. Returns True when the delete and insert
    ''' batches complete, False after an exception inside the Try.
    ''' </summary>
    Private Function AddEventsToCalendarXML(strPathXML As String) As Boolean

        Dim bResult As Boolean
        Dim sEventSettings As GoogleEventSettings = New GoogleEventSettings

        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' Loading and the settings reads sit outside the Try, so a missing file, root, node or
        ' attribute throws straight to RunAsync and its catch.
        xmlDoc.Load(strPathXML)
        Dim xmlCalData As XmlNode = xmlDoc.SelectSingleNode("/GoogleCalendarData")

        ' Get the GoogleCalendarData/Settings XmlNode, and then get all the settings under that section
        Dim xmlSettings As XmlNode = xmlCalData.SelectSingleNode("Settings")
        Dim strStartDate As String = xmlSettings.Attributes("StartDate").Value
        Dim strEndDate As String = xmlSettings.Attributes("EndDate").Value
        Dim strCalenderID As String = GetXmlNodeText(xmlSettings, "CalendarID")      ' This is the destination calender
        Dim strEventType As String = GetXmlNodeText(xmlSettings, "CalendarEntryType")   ' This is the Event Type for MAIN to insert (MSA, PTS or CLM)

        sEventSettings.dictLabels = New Dictionary(Of String, String)
        ' ReminderMinutes is an attribute of the SetReminder element, while that element's own
        ' text "1" turns reminders on.
        sEventSettings.iSetReminderTime = GetXmlNodeAttrInteger(xmlSettings, kSetReminder, kReminderMinutes)
        sEventSettings.bSetReminder = GetXmlNodeBoolean(xmlSettings, kSetReminder)
        sEventSettings.bSetPrivate = GetXmlNodeBoolean(xmlSettings, "SetCalendarPrivate")
        sEventSettings.bExcludeSpecialEvents = GetXmlNodeBoolean(xmlSettings, "ExcludeSpecialEvents")

        ' For now, we know that this is applicable only to midweek meetings, but for service meetings, we want to delete them all
        sEventSettings.bDeleteFutureDates = False

        ' The labels replace the whole dictionary; every IDS_ key used by the CreateEventMWB
        ' family must be present, since those keys are indexed directly.
        ReadLabelsFromXML(xmlSettings, sEventSettings.dictLabels)

        m_bProgressMonitoring = False

        ' Remove all entries that exist for the specified range/type for the calendar
        Dim oBatchRequest As BatchRequest = New BatchRequest(m_Service)

        Try

            ' Deletion matches GarriRia1 equal to CalendarEntryType over the Settings date range,
            ' regardless of GarriRia2, and happens for every entry type.
            DeleteCalendarEvents(oBatchRequest, strCalenderID, strEventType, "", strStartDate, strEndDate, sEventSettings.bDeleteFutureDates)
            If (oBatchRequest.Count > 0) Then
                m_iProgressMax = oBatchRequest.Count
                oBatchRequest.ExecuteAsync().Wait()
            End If

            oBatchRequest = New BatchRequest(m_Service)

            ' Events are created only for the midweek entry type; for any other type the range is
            ' left emptied.
            If (strEventType = kTagMidweekMeetingCLM) Then

                ' Process all of the weeks present
                Dim listWeek As XmlNodeList = xmlCalData.SelectNodes(kWeek)
                ' Each Week element is handled on its own and can yield a midweek or memorial
                ' event, a BSST event and a weekend event, all queued into the same batch.
                For Each xmlWeek As XmlNode In listWeek

                    ' Check for a circuit visit first
                    Dim bCircuitVisit As Boolean = GetXmlNodeBoolean(xmlWeek, kCircuitVisit)

                    ' Determine if it is a REGIONAL CONVENTION... (these are on the weekend, not throughout the week.)
                    Dim bRegionalConventionConference As Boolean = GetXmlNodeAttrBoolean(xmlWeek, kRegionalConventionConference)

                    ' Determine if it is a BETHEL SPEAKER SERVICE TALK
                    Dim bBSST As Boolean = GetXmlNodeAttrBoolean(xmlWeek, kBethelSpeakerServiceTalk)

                    ' is it a memorial 
                    Dim bMemorial As Boolean = GetXmlNodeAttrBoolean(xmlWeek, kMemorial)

                    ' Is it a midweek event
                    Dim bMidweek As Boolean = GetXmlNodeAttrBoolean(xmlWeek, kMidweekEvent)

                    ' is it all day
                    Dim bAllDay As Boolean = GetXmlNodeAttrBoolean(xmlWeek, kEventAllDay)

                    ' is it a special event
                    Dim bSpecialEvent As Boolean = GetXmlNodeBoolean(xmlWeek, kSpecialEvent)

                    ' Determine if the normal midweek meetings are included
                    Dim bIncludeWeekdayMeetings As Boolean = True

                    ' A midweek Memorial takes the place of the midweek meeting with its own
                    ' event, unless special events are excluded, in which case nothing is made for
                    ' the midweek slot.
                    If (bMemorial And bMidweek) Then
                        If (Not sEventSettings.bExcludeSpecialEvents) Then
                            ' A Memorial is on the weekend, not midweek, but we still may want to generate a calendar entry for it.
                            Dim bCreatedMI As Boolean = False
                            Dim sEvent As My_GoogleEvent = CreateEventMWB_MI(xmlWeek, sEventSettings, strEventType, bCreatedMI)
                            If (bCreatedMI) Then
                                If (Not AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)) Then

                                End If
                            End If
                        End If

                    ElseIf (IsNormalMeeting(xmlWeek) Or bBSST Or bCircuitVisit Or bRegionalConventionConference Or bAllDay Or (bMemorial And (Not bMidweek))) Then

                        ' Normal weeks and the listed special weeks get a midweek event from
                        ' CreateEventMWB, except an all-day midweek event while special events are
                        ' excluded, which also drops the weekend, and an all-day weekend event,
                        ' which is handled through the weekend meeting instead.
                        Dim bCreateMidweekEvent As Boolean = True

                        ' Special cases
                        If (bAllDay And bMidweek And sEventSettings.bExcludeSpecialEvents) Then
                            bCreateMidweekEvent = False
                            bIncludeWeekdayMeetings = False
                        ElseIf (bAllDay And (Not bMidweek)) Then
                            bCreateMidweekEvent = False
                        End If

                        If (bCreateMidweekEvent) Then
                            Dim bCreated As Boolean = False
                            Dim sEvent As My_GoogleEvent = CreateEventMWB(xmlWeek, sEventSettings, strEventType, bCreated)
                            If (bCreated) Then
                                If (Not AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)) Then

                                End If
                            End If
                        End If

                    Else
                        ' Other special weeks create no midweek event but still go on to the
                        ' weekend decision.
                        bIncludeWeekdayMeetings = True
                    End If

                    ' A Bethel speaker service talk week always adds its own event from the BSST
                    ' info, whether or not special events are excluded.
                    If (bBSST) Then
                        ' Check if we need to add a BSST event
                        Dim bCreated As Boolean = False
                        Dim sEvent As My_GoogleEvent = CreateEventMWB_BSST(xmlWeek, sEventSettings, strEventType, bCreated)
                        If (bCreated) Then
                            AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)
                        End If
                    End If

                    ' This flag is False only in the excluded all-day midweek case; otherwise it
                    ' gates the weekend decision below.
                    If (bIncludeWeekdayMeetings) Then

                        Dim bIncludeWeekendMeetings As Boolean = False

                        If (bSpecialEvent) Then

                            ' It is a special event, so only include the weekend meeting if the event is not
                            ' a memorial OR if the event is marked to exclude the seecial event
                            If ((bMemorial And (Not bMidweek)) And (Not sEventSettings.bExcludeSpecialEvents)) Then
                                ' A weekend Memorial, when special events are allowed, stands in
                                ' for the weekend meeting, which is then not added.
                                Dim bCreatedMI As Boolean = False
                                Dim sEvent As My_GoogleEvent = CreateEventMWB_MI(xmlWeek, sEventSettings, strEventType, bCreatedMI)
                                If (bCreatedMI) Then
                                    AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)
                                End If
                                bIncludeWeekendMeetings = False

                            Else

                                ' It is a loosely organized "Videoconference" event , so set a special 
                                ' flag to include just the PUBLIC TALK and SERVICE MEETING in that case ... it is
                                ' handled as a special case
                                If (GetXmlNodeAttrBoolean(xmlWeek, "WeekendMeeting", kVideoconferenceEvent)) Then
                                    ' In special weeks the weekend meeting is added for a
                                    ' videoconference, a circuit visit, a non-excluded all-day
                                    ' weekend event, or a midweek or BSST week whose
                                    ' WeekendMeeting has Included="1".
                                    bIncludeWeekendMeetings = True

                                    ' Determine if HE HAS A CIRCUIT VISIT on a weekend. In this case,
                                    ' the weekend meeting is ALWAYS to be included
                                ElseIf (bCircuitVisit) Then
                                    bIncludeWeekendMeetings = True

                                    ' Determine if none of the typical events should be created because
                                    '  it is all day event. In this case, we don't bother including
                                    '  the weekend meeting because it does not normally occur ... it is just
                                    '  an all day event that stands all alone. 
                                ElseIf (bAllDay And (Not bMidweek) And (Not sEventSettings.bExcludeSpecialEvents)) Then
                                    ' Example: SpecialEvent 1, EventAllDay 1, no MidweekEvent,
                                    ' exclusion off: no midweek event was made above, this branch
                                    ' includes the weekend, and CreateEventMWBWeekend turns it
                                    ' into the all-day event titled with the week's Note.
                                    bIncludeWeekendMeetings = True

                                ElseIf (bMidweek And GetXmlNodeAttrBoolean(xmlWeek, "WeekendMeeting", "Included")) Then
                                    bIncludeWeekendMeetings = True

                                ElseIf (bBSST And GetXmlNodeAttrBoolean(xmlWeek, "WeekendMeeting", "Included")) Then
                                    bIncludeWeekendMeetings = True

                                End If
                            End If

                        Else
                            ' A typical week, but may or may not include the public talk/service meeting due to
                            ' this week being used to record a BSST event
                            If (GetXmlNodeAttrBoolean(xmlWeek, "WeekendMeeting", "Included")) Then
                                ' In a regular week the weekend meeting appears only when its
                                ' Included attribute is "1".
                                bIncludeWeekendMeetings = True

                            End If

                        End If

                        If (bIncludeWeekendMeetings) Then

                            ' A week with no WeekendMeeting element gets no weekend event even
                            ' when the weekend is included.
                            Dim pWeekend As XmlNode = xmlWeek.SelectSingleNode("WeekendMeeting")
                            If (pWeekend IsNot Nothing) Then
                                Dim bCreated As Boolean = False
                                Dim sEvent As My_GoogleEvent = CreateEventMWBWeekend(pWeekend, sEventSettings, strEventType, bCreated)
                                If (bCreated) Then
                                    AddEventToCalendar(strEventType, sEvent, sEventSettings, strCalenderID, oBatchRequest)
                                End If
                            End If
                        End If

                    End If

                Next

            End If

            If (oBatchRequest.Count > 0) Then
                m_iProgressMax = oBatchRequest.Count
                ' Runs the last partial batch of inserts; full batches were already sent inside
                ' AddEventToCalendar.
                oBatchRequest.ExecuteAsync().Wait()
            End If

            bResult = True

        Catch e As Exception

            Console.WriteLine("Error: {0}", e.Message)
            m_logger.Error(e, "AddEventsToCalendarXML")
            bResult = False

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' True only when none of the seven special flags is set. SpecialEvent, CircuitVisit and
    ''' CircuitVisitGroup are child elements read by GetXmlNodeBoolean and must exist; the other
    ''' four are attributes and may be absent, which reads as False.
    ''' </summary>
    Private Function IsNormalMeeting(pWeek As XmlNode) As Boolean

        ' Determine if it is a CIRCUIT VISIT
        Dim bSpecialEvent As Boolean = GetXmlNodeBoolean(pWeek, kSpecialEvent)
        Dim bCircuitVisit As Boolean = GetXmlNodeBoolean(pWeek, kCircuitVisit)
        Dim bCircuitVisitGroup As Boolean = GetXmlNodeBoolean(pWeek, kCircuitVisitGroup)

        ' Determine if it is a REGIONAL CONVENTION... (these are on the weekend, not throughout the week.)
        Dim bRegionalConventionConference As Boolean = GetXmlNodeAttrBoolean(pWeek, kRegionalConventionConference)
        Dim bCircuitAssemblyConference As Boolean = GetXmlNodeAttrBoolean(pWeek, kCircuitAssemblyConference)

        'Determine if it is a BETHEL SPEAKER SERVICE TALK
        Dim bBethelSpeakerServiceTalk As Boolean = GetXmlNodeAttrBoolean(pWeek, kBethelSpeakerServiceTalk)

        Dim bMemorial As Boolean = GetXmlNodeAttrBoolean(pWeek, kMemorial)

        If (Not bSpecialEvent And Not bCircuitVisit And Not bCircuitVisitGroup And Not bRegionalConventionConference And Not bCircuitAssemblyConference And Not bBethelSpeakerServiceTalk And Not bMemorial) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The child must exist: for a missing node SelectSingleNode returns Nothing and reading
    ''' InnerText throws.
    ''' </summary>
    Private Function GetXmlNodeText(pParent As XmlNode, strXPath As String) As String
        Return pParent.SelectSingleNode(strXPath).InnerText
    End Function

    ''' <summary>
    ''' Only the exact text "1" counts as True, so "true" or an empty element read as False, and a
    ''' missing element throws as in GetXmlNodeText.
    ''' </summary>
    Private Function GetXmlNodeBoolean(pParent As XmlNode, strXPath As String) As Boolean

        If (pParent.SelectSingleNode(strXPath).InnerText = "1") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Tolerant flag read: a missing element or attribute gives False, and only the value "1" gives
    ''' True.
    ''' </summary>
    Private Function GetXmlNodeAttrBoolean(pElement As XmlNode, strAttr As String) As Boolean
        If (pElement IsNot Nothing) Then

            If (pElement.Attributes(strAttr) IsNot Nothing) Then
                If (pElement.Attributes(strAttr).Value = "1") Then
                    Return True
                End If
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Same test applied to the attribute of the first node matched by strPath under pParent, used
    ''' for flags on the WeekendMeeting child.
    ''' </summary>
    Private Function GetXmlNodeAttrBoolean(pParent As XmlNode, strPath As String, strAttr As String) As Boolean

        If (pParent IsNot Nothing) Then

            Dim xmlElement As XmlElement = CType(pParent.SelectSingleNode(strPath), XmlElement)
            If (xmlElement IsNot Nothing) Then
                If (xmlElement.Attributes(strAttr) IsNot Nothing) Then
                    If (xmlElement.Attributes(strAttr).Value = "1") Then
                        Return True
                    End If
                End If
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Converts the attribute text with Convert.ToInt32; a missing node or attribute throws, and
    ''' non-numeric text raises a FormatException.
    ''' </summary>
    Private Function GetXmlNodeAttrInteger(pParent As XmlNode, strXPath As String, strAttr As String) As Integer

        Return Convert.ToInt32(pParent.SelectSingleNode(strXPath).Attributes(strAttr).Value)

    End Function

    Private Function GetXmlNodeAttrString(pParent As XmlNode, strXPath As String, strAttr As String) As String

        ' Returns the raw attribute text; a missing node or attribute throws.
        Return pParent.SelectSingleNode(strXPath).Attributes(strAttr).Value

    End Function

    ''' <summary>
    ''' Builds the weekend event from a WeekendMeeting element and always sets rbCreated True. When
    ''' the parent week is an all-day event or a weekend Memorial the slot becomes a special event
    ''' from the week's own attributes; otherwise the description lists roles, home and away talks,
    ''' the Watchtower study, an optional service talk, the closing prayer and any videoconference
    ''' text.
    ''' </summary>
    Private Function CreateEventMWBWeekend(pWeekend As XmlNode, sEventSettings As GoogleEventSettings, strEventType As String, ByRef rbCreated As Boolean) As My_GoogleEvent
        Dim sEvent As My_GoogleEvent = Nothing

        With sEvent

            .strTitle = pWeekend.Attributes(kEventTitle).Value
            .strDate = pWeekend.Attributes(kDate).Value
            .strTime = pWeekend.Attributes(kStartTime).Value
            .strLocation = GetXmlNodeText(pWeekend, "Location")
            .bEventAllDay = False
            .bSpecialEvent = False
            .bNoMeeting = False
            ' EventDuration is assigned from attribute text by implicit conversion, so it must be
            ' a whole number of minutes.
            .iMeetingDuration = pWeekend.Attributes(kEventDuration).Value
            .strTag1 = strEventType
            .strTag2 = ""
            .strEventDetails = ""
            .bCreateSpecialEvent = False
            rbCreated = False

            'Check for parent node is a special weekend event item and if so we use the event duration
            'This may occur if schedule changes from normal meeting status to special event in the week after saving, caused by various reasons.
            'We just look for the description to be the same as with special week events
            Dim pParent As XmlNode = pWeekend.ParentNode
            ' The parent Week decides: an all-day week or a weekend Memorial turns this slot into
            ' a special event titled with the week's Note and timed by the week's StartTime and
            ' FinishTime.
            If (GetXmlNodeAttrBoolean(pParent, kEventAllDay) Or (GetXmlNodeAttrBoolean(pParent, kMemorial) And Not GetXmlNodeAttrBoolean(pParent, kMidweekEvent))) Then

                .strNote = GetXmlNodeText(pParent, kNote)
                .strTitle = .strNote
                .bCreateSpecialEvent = True
                .bEventAllDay = GetXmlNodeAttrBoolean(pParent, kEventAllDay)
                .strEventStartTime = pParent.Attributes(kStartTime).Value
                .strEventFinishTime = pParent.Attributes(kFinishTime).Value
                ' SetReminder is converted from text implicitly, which accepts "True"/"False" or a
                ' number, non-zero meaning True.
                .bSetReminder = pParent.Attributes(kSetReminder).Value
                .iReminderMinutes = pParent.Attributes(kReminderMinutes).Value
                rbCreated = True

            Else

                Dim pAssignments As XmlNode = pWeekend.SelectSingleNode("Assignments")

                ' Common items for the weekend meeting 
                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_CHAIRMAN", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, kChairman))
                ' Role lines use the single-value overload, so roles with no name are left out of
                ' the description.
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, kPrayerOpen))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_HOST", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, kVideoConferenceHost))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_COHOST", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, kVideoConferenceCohost))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_ZOOM_ATTENDANT", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, kZoomAttendant))
                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_INTERPRETER", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, "Interpreter"))
                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_HOSPITALITY", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, "Hospitality"))
                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_MISC", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, "Misc"))
                sEvent.strEventDetails &= vbCrLf

                ' Handle the home talk information
                Dim pItem As XmlNode = pWeekend.SelectSingleNode("HomeTalk")
                ' The home-talk block and its heading appear only when a speaker is named; the
                ' HomeTalk element itself must exist.
                If (GetXmlNodeText(pItem, "Speaker") <> "") Then

                    ' Add the home talk heading to the strEventDetails field
                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_PTS_OUTLOOK_TALK") & vbCrLf

                    AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_THEME", sEventSettings.dictLabels, GetXmlNodeText(pItem, kTheme))
                    AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_SPEAKER", sEventSettings.dictLabels, GetXmlNodeText(pItem, "Speaker"))
                    AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_CONGREGATION", sEventSettings.dictLabels, GetXmlNodeText(pItem, "Congregation"))

                End If
                sEvent.strEventDetails &= vbCrLf

                ' Handle the away talk information
                If (GetXmlNodeAttrBoolean(pWeekend, "AwayTalksAssigned")) Then

                    ' Add the away talk heading to the strEventDetails field
                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_PTS_OUTLOOK_AWAY_TALKS") & vbCrLf

                    ' Each AwayTalk element adds a speaker line, using the variant showing the
                    ' outline number when ThemeNumber is set, plus a congregation line.
                    Dim listItems As XmlNodeList = pWeekend.SelectNodes("AwayTalk")
                    For Each pAwayTalk As XmlElement In listItems

                        Dim strSpeaker As String = GetXmlNodeText(pAwayTalk, "Speaker")
                        Dim strThemeNumber As String = GetXmlNodeText(pAwayTalk, "ThemeNumber")
                        If (strThemeNumber <> "") Then
                            AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_SPEAKER_EX", sEventSettings.dictLabels, strSpeaker, strThemeNumber)
                        Else
                            AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_SPEAKER", sEventSettings.dictLabels, strSpeaker)
                        End If

                        AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_CONGREGATION", sEventSettings.dictLabels, GetXmlNodeText(pAwayTalk, "Congregation"))

                    Next

                    sEvent.strEventDetails &= vbCrLf

                End If

                ' Handle the watchtower study information
                Dim pWatchtowerStudy As XmlNode = pWeekend.SelectSingleNode("WatchtowerStudy")

                ' Add the watchtower heading to the strEventDetails field
                sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_PTS_OUTLOOK_WATCHTOWER") & vbCrLf

                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_THEME", sEventSettings.dictLabels, GetXmlNodeText(pWatchtowerStudy, kTheme))
                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_CONDUCTOR", sEventSettings.dictLabels, GetXmlNodeText(pWatchtowerStudy, "Conductor"))
                AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_READER", sEventSettings.dictLabels, GetXmlNodeText(pWatchtowerStudy, "Reader"))

                ' The service-talk block appears only when the WeekendMeeting element carries
                ' CircuitVisit="1".
                If (GetXmlNodeAttrBoolean(pWeekend, kCircuitVisit)) Then

                    ' Handle the SERVICE talk information
                    sEvent.strEventDetails &= vbCrLf

                    Dim pServiceTalk As XmlNode = pWeekend.SelectSingleNode("ServiceTalk")

                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_PTS_OUTLOOK_SERVICE_TALK") & vbCrLf

                    AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_THEME", sEventSettings.dictLabels, GetXmlNodeText(pServiceTalk, kTheme))
                    AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_SPEAKER", sEventSettings.dictLabels, GetXmlNodeText(pServiceTalk, "Speaker"))
                    AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_CONGREGATION", sEventSettings.dictLabels, GetXmlNodeText(pServiceTalk, "Congregation"))

                End If

                sEvent.strEventDetails &= vbCrLf

                ' Finish off with the final prayer and calendar special event
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pAssignments, kPrayerClose))

                ' Videoconference text is appended as written, without label templates, and empty
                ' parts are skipped by the text overload.
                If (GetXmlNodeAttrBoolean(pWeekend, kVideoconferenceEvent)) Then
                    sEvent.strEventDetails &= vbCrLf
                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_STR_VIDEOCONFERENCE") & vbCrLf
                    AddToEventDetails(sEvent, GetXmlNodeText(pWeekend, "VideoconferenceTextBefore"))
                    AddToEventDetails(sEvent, GetXmlNodeText(pWeekend, "VideoconferenceTitle"))
                    AddToEventDetails(sEvent, GetXmlNodeText(pWeekend, "VideoconferenceTextAfter"))
                End If

                rbCreated = True

            End If

        End With

        Return sEvent
    End Function

    ''' <summary>
    ''' Builds the midweek event for a Week element and always sets rbCreated True. A week that is
    ''' not a meeting becomes one special event from its Note and attributes; a meeting week gets a
    ''' description of opening roles, then the sections GetMeetingSectionsToInclude selects, each
    ''' with heading and numbered items, then the closing prayer.
    ''' </summary>
    Private Function CreateEventMWB(pWeek As XmlNode, sEventSettings As GoogleEventSettings, strEventType As String, ByRef rbCreated As Boolean) As My_GoogleEvent
        Dim sEvent As My_GoogleEvent = Nothing

        With sEvent

            .strTitle = pWeek.Attributes(kEventTitle).Value
            .strNote = GetXmlNodeText(pWeek, kNote)
            .strDate = pWeek.Attributes(kDate).Value
            .strTime = pWeek.Attributes(kStartTime).Value
            .strLocation = GetXmlNodeText(pWeek, kSpecialEventLocation)
            .iMeetingDuration = pWeek.Attributes(kEventDuration).Value
            .bSpecialEvent = GetXmlNodeBoolean(pWeek, kSpecialEvent)
            .bNoMeeting = GetXmlNodeBoolean(pWeek, kNoMeeting)
            .bFirstWeekOfMonth = GetXmlNodeBoolean(pWeek, kFirstWeek)
            .strTag1 = strEventType
            .strTag2 = ""
            .strEventDetails = ""
            .bCreateSpecialEvent = False
            Dim bIsNormalMeeting As Boolean = False

            Dim bIsCircuitVisit As Boolean = GetXmlNodeBoolean(pWeek, kCircuitVisit)
            Dim bIsMemorial As Boolean = False
            ' These attribute values convert implicitly to Boolean, so "1"/"0" or "True"/"False"
            ' are accepted; an absent attribute leaves False.
            If (pWeek.Attributes(kMemorial) IsNot Nothing) Then bIsMemorial = pWeek.Attributes(kMemorial).Value
            Dim bMidWeek As Boolean = False
            If (pWeek.Attributes(kMidweekEvent) IsNot Nothing) Then bMidWeek = pWeek.Attributes(kMidweekEvent).Value
            Dim bRegionalConvention As Boolean = False
            If (pWeek.Attributes(kRegionalConventionConference) IsNot Nothing) Then bRegionalConvention = pWeek.Attributes(kRegionalConventionConference).Value
            Dim bBSST As Boolean = False
            If (pWeek.Attributes(kBethelSpeakerServiceTalk) IsNot Nothing) Then bBSST = pWeek.Attributes(kBethelSpeakerServiceTalk).Value
            ' The week counts as a meeting when IsNormalMeeting holds or it is a BSST, circuit
            ' visit, regional convention or weekend Memorial week; anything else, such as an
            ' all-day midweek event, becomes one special event from the Note.
            If (IsNormalMeeting(pWeek) Or bBSST Or bIsCircuitVisit Or bRegionalConvention Or (bIsMemorial And Not bMidWeek)) Then bIsNormalMeeting = True

            If (Not bIsNormalMeeting) Then
                rbCreated = True
                .strNote = GetXmlNodeText(pWeek, kNote)
                .strTitle = .strNote
                .bCreateSpecialEvent = True
                .bEventAllDay = pWeek.Attributes(kEventAllDay).Value
                .strEventStartTime = pWeek.Attributes(kStartTime).Value
                .strEventFinishTime = pWeek.Attributes(kFinishTime).Value
                .bSetReminder = pWeek.Attributes(kSetReminder).Value
                .iReminderMinutes = pWeek.Attributes(kReminderMinutes).Value

            Else

                rbCreated = True

                ' Determine what sections of the Midweek Meeting that should be included for this week.
                Dim bTFGW As Boolean = False
                Dim bAYFM As Boolean = False
                Dim bLAC As Boolean = False
                ' The section flags decide which headings appear, so a section whose items are all
                ' empty gets no heading.
                GetMeetingSectionsToInclude(pWeek, bTFGW, bAYFM, bLAC)

                ' Add specifics to the details section
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_NOTE", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kNote))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kPrayerOpen))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_CHAIRMAN", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kChairman))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_AUX_CLASS_COUNSELLOR", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kAuxCounsellor))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_AUX_CLASS1_COUNSELLOR", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kAuxCounsellor1))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_AUX_CLASS2_COUNSELLOR", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kAuxCounsellor2))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_HOST", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kVideoConferenceHost))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_COHOST", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kVideoConferenceCohost))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_ZOOM_ATTENDANT", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kZoomAttendant))
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_WEEKLY_BIBLE_READING", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kWeeklyBibleReading))

                Dim xmlClasses As XmlNode = pWeek.SelectSingleNode(kClasses)
                ' Count stays a string and is compared with numbers by implicit conversion: "2"
                ' passes >= 2 but not >= 3, so only the Aux1 reading is added.
                Dim strClasses As String = xmlClasses.Attributes(kCount).Value
                Dim xmlMain As XmlNode = xmlClasses.SelectSingleNode(kClassMain)
                Dim xmlAux1 As XmlNode = xmlClasses.SelectSingleNode(kClassAux1)
                Dim xmlAux2 As XmlNode = xmlClasses.SelectSingleNode(kClassAux2)
                Dim xmlTeach As XmlNode = pWeek.SelectSingleNode(kTeaching)    ' For pre-2024, points to Treasure #10, for 2024+, points to first Ministry school talk
                Dim xmlTeach2 As XmlNode = pWeek.SelectSingleNode(kTeaching2)  ' For pre-2024, points to Bible Reading, For 2024+, points to second Ministry school talk
                Dim strVal As String = ""
                Dim iVal As Integer = 0

                If (bTFGW) Then

                    sEvent.strEventDetails &= vbCrLf
                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_MWB_GOOGLE_TFGW")
                    sEvent.strEventDetails &= vbCrLf

                    'Process the 3 main talks
                    Dim listTFGW As XmlNodeList = pWeek.SelectSingleNode(kTFGW).SelectNodes(kItem)
                    For Each pTalk As XmlNode In listTFGW

                        iVal += 1
                        strVal = GetXmlNodeText(pTalk, kName)
                        If (strVal <> "") Then
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_ITEM", sEventSettings.dictLabels,
                                              iVal.ToString(), GetXmlNodeText(pTalk, kTime),
                                              strVal, GetXmlNodeText(pTalk, kTheme))
                        End If

                    Next

                    ' Handle the bible study reading in the main class
                    Dim xmlReading As XmlNode = xmlMain.SelectSingleNode(kBibleReading)
                    Dim strStudyPt As String = GetXmlNodeText(xmlMain, kBibleReadingStudyPoint)
                    strVal = xmlReading.InnerText
                    If (strVal <> "") Then
                        ' A study point above zero selects the template that also shows it, while
                        ' "0" uses the plain reading template.
                        If strStudyPt > 0 Then
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_BIBLE_READING_MAIN_2019", sEventSettings.dictLabels, strVal, strStudyPt)
                        Else
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_BIBLE_READING_MAIN", sEventSettings.dictLabels, strVal)
                        End If
                    End If

                    ' Handle the aux 1 bible study reading
                    If (strClasses >= 2) Then

                        xmlReading = xmlAux1.SelectSingleNode(kBibleReading)
                        strStudyPt = GetXmlNodeText(xmlAux1, kBibleReadingStudyPoint)
                        strVal = xmlReading.InnerText
                        If (strVal <> "") Then
                            If strStudyPt > 0 Then
                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_BIBLE_READING_AUX1_2019", sEventSettings.dictLabels, strVal, strStudyPt)
                            Else
                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_BIBLE_READING_AUX1", sEventSettings.dictLabels, strVal)
                            End If
                        End If
                    End If

                    ' Handle the aux 2 bible study reading
                    If (strClasses >= 3) Then

                        xmlReading = xmlAux2.SelectSingleNode(kBibleReading)
                        strStudyPt = GetXmlNodeText(xmlAux2, kBibleReadingStudyPoint)
                        strVal = xmlReading.InnerText
                        If (strVal <> "") Then
                            If strStudyPt > 0 Then
                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_BIBLE_READING_AUX2_2019", sEventSettings.dictLabels, strVal, strStudyPt)
                            Else
                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_BIBLE_READING_AUX2", sEventSettings.dictLabels, strVal)
                            End If
                        End If
                    End If

                End If


                ' Handle applying yourself to field ministry
                If (bAYFM) Then

                    sEvent.strEventDetails &= vbCrLf
                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_MWB_GOOGLE_AYTFM")
                    sEvent.strEventDetails &= vbCrLf

                    If (.bFirstWeekOfMonth) Then    ' This is a label of Presentations and the theme of the specific month

                        ' Add information for the SPECIAL TALK given on the first Midweek Meeting of each month
                        Dim xmlSpecialTalk As XmlNode = pWeek.SelectSingleNode(kPresentations)
                        ' On a first week only the Presentations item is listed, numbered 1, and
                        ' the per-class details are skipped.
                        AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_ITEM", sEventSettings.dictLabels,
                                          "1", GetXmlNodeText(xmlSpecialTalk, kTime),
                                          GetXmlNodeText(xmlSpecialTalk, kName),
                                          GetXmlNodeText(xmlSpecialTalk, kTheme))
                    Else

                        ' add labels
                        Dim xmlOptionsClasses() As XmlNode = {xmlMain, xmlAux1, xmlAux2}
                        Const xmlNumOptionClasses As Integer = 3
                        Dim arClassLabels() As String = {"IDS_TPL_MWB_GOOGLE_MAIN", "IDS_TPL_MWB_GOOGLE_AUX1", "IDS_TPL_MWB_GOOGLE_AUX2"}

                        Dim iClass As Integer
                        Dim bAddDivider As Boolean = False
                        ' A class is listed when its element exists and it has a student or the
                        ' week has a Teaching item; a blank line separates consecutive listed
                        ' classes.
                        For iClass = 0 To (xmlNumOptionClasses - 1)
                            ' Check to see if this class has anyone assigned to it
                            If (Not IsNothing(xmlOptionsClasses(iClass)) AndAlso
                                (ClassHasStudents(xmlOptionsClasses(iClass)) Or Not IsNothing(xmlTeach))) Then
                                If (bAddDivider) Then
                                    sEvent.strEventDetails &= vbCrLf
                                End If
                                bAddDivider = True
                                sEvent.strEventDetails &= sEventSettings.dictLabels(arClassLabels(iClass))
                                sEvent.strEventDetails &= vbCrLf
                                Dim strTimePrev As String
                                Dim strTime2Prev As String

                                If (Not IsNothing(xmlTeach)) Then
                                    strTimePrev = xmlTeach.Attributes(kTime).Value
                                    ' Name[n] is a 1-based XPath position, so class index 0 reads
                                    ' the first name, Aux1 at index 1 the second and Aux2 the
                                    ' third.
                                    strVal = xmlTeach.SelectSingleNode("Names/Name[" & CStr(iClass + 1) & "]").InnerText
                                    If (strVal <> "") Then
                                        AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_DISCUSSION", sEventSettings.dictLabels, GetXmlNodeText(xmlTeach, kTheme), strTimePrev, strVal, GetXmlNodeText(xmlTeach, "SourceMaterial"))
                                    End If
                                End If
                                If (Not IsNothing(xmlTeach2)) Then
                                    strTime2Prev = xmlTeach2.Attributes(kTime).Value
                                    strVal = xmlTeach2.SelectSingleNode("Names/Name[" & CStr(iClass + 1) & "]").InnerText
                                    If (strVal <> "") Then
                                        AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_DISCUSSION", sEventSettings.dictLabels, GetXmlNodeText(xmlTeach2, kTheme), strTime2Prev, strVal, GetXmlNodeText(xmlTeach2, "SourceMaterial"))
                                    End If
                                End If

                                Dim listSTalk As XmlNodeList = xmlOptionsClasses(iClass).SelectNodes(kStudentTalk)
                                For Each xmlSTalk As XmlNode In listSTalk
                                    Dim strHouseholder As String = GetXmlNodeText(xmlSTalk, kHouseholder)
                                    Dim strStudyRef As String = xmlSTalk.Attributes(kLessonReference).Value
                                    strVal = GetXmlNodeText(xmlSTalk, kStudent)
                                    If (strVal <> "") Then
                                        ' Four templates are possible: a LessonReference selects
                                        ' the variants that show it, and a householder name
                                        ' selects the variants that name both people.
                                        If strStudyRef <> "" Then
                                            If (strHouseholder = "") Then
                                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_STUDENT_TALK_2023", sEventSettings.dictLabels,
                                                                      GetXmlNodeText(xmlSTalk, kType), GetXmlNodeText(xmlSTalk, kTime), strVal, strStudyRef)
                                            Else

                                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_STUDENT_2023", sEventSettings.dictLabels,
                                                                      GetXmlNodeText(xmlSTalk, kType), GetXmlNodeText(xmlSTalk, kTime), strVal, strHouseholder, strStudyRef)

                                            End If
                                        Else
                                            If (strHouseholder = "") Then
                                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_STUDENT_TALK", sEventSettings.dictLabels,
                                                                      GetXmlNodeText(xmlSTalk, kType), GetXmlNodeText(xmlSTalk, kTime), strVal)
                                            Else
                                                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_STUDENT", sEventSettings.dictLabels,
                                                                      GetXmlNodeText(xmlSTalk, kType), GetXmlNodeText(xmlSTalk, kTime), strVal, strHouseholder)
                                            End If
                                        End If
                                    End If

                                Next

                            End If

                        Next
                    End If

                End If

                If (bLAC) Then

                    ' Handle LIVING AS CHRISTANS
                    sEvent.strEventDetails &= vbCrLf
                    sEvent.strEventDetails &= sEventSettings.dictLabels("IDS_TPL_MWB_GOOGLE_LAC")
                    sEvent.strEventDetails &= vbCrLf
                    'Process the LAC main talks
                    Dim listLAC As XmlNodeList = pWeek.SelectSingleNode(kLAC).SelectNodes(kItem)

                    ' Living-as-Christians items are numbered from 1 again, independent of the
                    ' earlier section.
                    iVal = 0
                    For Each pTalk As XmlNode In listLAC

                        iVal += 1
                        strVal = GetXmlNodeText(pTalk, kName)
                        If (strVal <> "") Then
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_ITEM", sEventSettings.dictLabels,
                                              iVal.ToString(), GetXmlNodeText(pTalk, kTime),
                                              strVal, GetXmlNodeText(pTalk, kTheme))
                        End If

                    Next

                    ' Handle the CBS is only included incase this is a VISIT/CO visit week or being included due to it being
                    ' a special event 
                    If (Not bIsCircuitVisit Or GetXmlNodeBoolean(pWeek, kCircuitVisitGroup)) Then

                        ' The congregation Bible study is listed unless the week is a circuit
                        ' visit without CircuitVisitGroup set, and only when a conductor is named.
                        Dim xmlCBS As XmlNode = pWeek.SelectSingleNode(kCBS)
                        strVal = GetXmlNodeText(xmlCBS, kCBSConductor)
                        If (strVal <> "") Then
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_CBS", sEventSettings.dictLabels, GetXmlNodeText(xmlCBS, kTime), strVal)
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_CBS_READER", sEventSettings.dictLabels, GetXmlNodeText(xmlCBS, kCBSReader))
                            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_CBS_MATERIAL", sEventSettings.dictLabels, GetXmlNodeText(xmlCBS, kCBSMaterial))
                        End If

                    End If

                End If

                ' Finish off with any closing remarks and concluding song and prayer
                sEvent.strEventDetails &= vbCrLf
                AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pWeek, kPrayerClose))

            End If

        End With

        Return sEvent
    End Function

    ''' <summary>
    ''' Builds the Bethel speaker service talk event from the BethelSpeakerServiceTalkInfo child,
    ''' which must exist with every attribute read. bSpecialEvent makes AddEventToCalendar use this
    ''' element's reminder settings, while bCreateSpecialEvent False keeps the timing as StartTime
    ''' plus EventDuration minutes.
    ''' </summary>
    Private Function CreateEventMWB_BSST(pWeek As XmlNode, sEventSettings As GoogleEventSettings, strEventType As String, ByRef rbCreated As Boolean) As My_GoogleEvent
        Dim sEvent As My_GoogleEvent = Nothing
        Dim pBSST As XmlNode = pWeek.SelectSingleNode("BethelSpeakerServiceTalkInfo")

        With sEvent

            .strTitle = pBSST.Attributes(kEventTitle).Value
            .strNote = ""
            .strDate = pBSST.Attributes(kDate).Value
            .strTime = pBSST.Attributes(kStartTime).Value
            .strLocation = GetXmlNodeText(pWeek, kSpecialEventLocation)
            .iMeetingDuration = pBSST.Attributes(kEventDuration).Value
            .bSetReminder = pBSST.Attributes(kSetReminder).Value
            .iReminderMinutes = pBSST.Attributes(kReminderMinutes).Value
            .bSpecialEvent = True
            .bNoMeeting = False
            .bFirstWeekOfMonth = False
            .strTag1 = strEventType
            .strTag2 = ""
            .strEventDetails = ""
            .bCreateSpecialEvent = False

            rbCreated = True

            ' Common items for the weekend meeting 
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_CHAIRMAN", sEventSettings.dictLabels, GetXmlNodeText(pBSST, kChairman))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pBSST, kPrayerOpen))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_HOST", sEventSettings.dictLabels, GetXmlNodeText(pBSST, kVideoConferenceHost))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_COHOST", sEventSettings.dictLabels, GetXmlNodeText(pBSST, kVideoConferenceCohost))
            sEvent.strEventDetails &= vbCrLf
            AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_THEME", sEventSettings.dictLabels, GetXmlNodeText(pBSST, kTheme))
            AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_SPEAKER", sEventSettings.dictLabels, GetXmlNodeText(pBSST, "Speaker"))

        End With

        Return sEvent
    End Function

    ''' <summary>
    ''' Builds the Memorial event from the MemorialInfo child in the same way as the BSST event,
    ''' with a Zoom attendant line and a closing prayer added; bSpecialEvent selects its own
    ''' reminder settings and the timing is StartTime plus EventDuration minutes.
    ''' </summary>
    Private Function CreateEventMWB_MI(pWeek As XmlNode, sEventSettings As GoogleEventSettings, strEventType As String, ByRef rbCreated As Boolean) As My_GoogleEvent
        Dim sEvent As My_GoogleEvent = Nothing
        Dim pMI As XmlNode = pWeek.SelectSingleNode("MemorialInfo")

        With sEvent

            .strTitle = pMI.Attributes(kEventTitle).Value
            .strNote = ""
            .strDate = pMI.Attributes(kDate).Value
            .strTime = pMI.Attributes(kStartTime).Value
            .strLocation = GetXmlNodeText(pWeek, kSpecialEventLocation)
            .iMeetingDuration = pMI.Attributes(kEventDuration).Value
            .bSetReminder = pMI.Attributes(kSetReminder).Value
            .iReminderMinutes = pMI.Attributes(kReminderMinutes).Value
            .bSpecialEvent = True
            .bNoMeeting = False
            .bFirstWeekOfMonth = False
            .strTag1 = strEventType
            .strTag2 = ""
            .strEventDetails = ""
            .bCreateSpecialEvent = False

            rbCreated = True

            ' Common items for the weekend meeting 
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_CHAIRMAN", sEventSettings.dictLabels, GetXmlNodeText(pMI, kChairman))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pMI, kPrayerOpen))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_HOST", sEventSettings.dictLabels, GetXmlNodeText(pMI, kVideoConferenceHost))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_COHOST", sEventSettings.dictLabels, GetXmlNodeText(pMI, kVideoConferenceCohost))
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_ZOOM_ATTENDANT", sEventSettings.dictLabels, GetXmlNodeText(pMI, kZoomAttendant))
            sEvent.strEventDetails &= vbCrLf
            AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_THEME", sEventSettings.dictLabels, GetXmlNodeText(pMI, kTheme))
            AddToEventDetails(sEvent, "IDS_TPL_PTS_OUTLOOK_SPEAKER", sEventSettings.dictLabels, GetXmlNodeText(pMI, "Speaker"))
            sEvent.strEventDetails &= vbCrLf
            AddToEventDetails(sEvent, "IDS_TPL_MWB_GOOGLE_PRAYER", sEventSettings.dictLabels, GetXmlNodeText(pMI, kPrayerClose))

        End With

        Return sEvent
    End Function


    ''' <summary>
    ''' One demonstration item with its description, optional prefix and up to four participants,
    ''' each paired with a task in the array of the same index.
    ''' </summary>
    Private Structure DemoItem

        ' Defines a specific demo item for a weekday meeting (usually shared about 5 minutes)
        Public iNumParticipants As Integer                          ' This is the number of participants
        Public strPrefix As String                                  ' For instance: (SY), typically used to denote Sisters vs. Everyone
        Public strDescription As String                             ' Tells what demonstration is being done, for instance, Returning a Visitor
        Public strParticipant() As String
        Public strParticipantTask() As String                       ' Defines the names of the people doing the demo, for instance, "John Begood (DD)". It is only useful for categorizing within the Midweek_Meetings class. 

        Public Sub Init()
            ' ReDim takes upper bounds, so kParticipantCount - 1 gives slots 0 to 3 in both
            ' arrays.
            ReDim Me.strParticipant(kParticipantCount - 1)
            ReDim Me.strParticipantTask(kParticipantCount - 1)
        End Sub

    End Structure

    ''' <summary>
    ''' The demonstration items of one week, with iNumDemoItems taken from the Count attribute and
    ''' used by the formatting overload as the number of items to print.
    ''' </summary>
    Private Structure DemoInfo
        Public iNumDemoItems As Integer
        Public listDemoItems() As DemoItem

        Public Sub Init()
            ' Allocates the item array and sizes the participant arrays of items 0 to 2, the slots
            ' ReadDemoInfo fills from the first three Demo elements.
            ReDim Me.listDemoItems(kDemoItemsCount)
            Me.listDemoItems(0).Init()
            Me.listDemoItems(1).Init()
            Me.listDemoItems(2).Init()
        End Sub

    End Structure

    ''' <summary>
    ''' Reads the DemoItems element under pParent into a DemoInfo: Count becomes iNumDemoItems, and
    ''' each Demo element, in document order from slot 0, gives prefix, description, participant
    ''' count and the Name and Type of each Participant.
    ''' </summary>
    Private Function ReadDemoInfo(pParent As XmlNode) As DemoInfo
        Dim sResult As DemoInfo = Nothing

        Dim xmlDemoItems As XmlNode = pParent.SelectSingleNode(kDemoItems)
        Dim listDemos As XmlNodeList = xmlDemoItems.SelectNodes(kDemo)

        sResult.Init()
        sResult.iNumDemoItems = Convert.ToInt32(xmlDemoItems.Attributes(kCount).Value)

        Dim iDemo As Integer = -1
        For Each xmlDemo As XmlNode In listDemos

            iDemo += 1
            With sResult.listDemoItems(iDemo)

                .strPrefix = GetXmlNodeText(xmlDemo, kPrefix)
                .strDescription = xmlDemo.Attributes(kDescription).Value
                .iNumParticipants = Convert.ToInt32(xmlDemo.Attributes(kCount).Value)

                Dim listParticipants As XmlNodeList = xmlDemo.SelectNodes(kParticipant)
                Dim iParticipant As Integer = -1
                For Each xmlParticipant As XmlNode In listParticipants
                    iParticipant += 1
                    .strParticipant(iParticipant) = GetXmlNodeText(xmlParticipant, kName)
                    .strParticipantTask(iParticipant) = GetXmlNodeText(xmlParticipant, kType)
                Next

            End With

        Next

        Return sResult

    End Function

    ' If the LABELS section exists in the XML file, use that to populate the dictLabels, else leave the dictionary as is. The use of this assumes
    '  that the dictionary was appropriately initialized, otherwise, it will throw an error when it attempts to reference a dictionary item not defined
    Private Sub ReadLabelsFromXML(pNodeSettings As XmlNode, ByRef dictLabels As Dictionary(Of String, String))

        ' Clears first, so only this file's labels are present; each Label's id attribute is its
        ' key, and a repeated id makes Dictionary.Add throw.
        Dim listLabels As XmlNodeList = pNodeSettings.SelectSingleNode("Labels").SelectNodes("Label")

        dictLabels.Clear()
        For Each pLabel As XmlNode In listLabels

            Dim strID As String = pLabel.Attributes("id").Value
            Dim strValue As String = pLabel.InnerText
            dictLabels.Add(strID, strValue)

        Next

    End Sub

    ' For a label with a single format item
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, strLabelID As String, ByRef dictLabels As Dictionary(Of String, String), strValue As String)
        Dim strText As String

        ' The label is formatted before the test, so a missing key throws even when the value is
        ' empty; an empty value then leaves the description unchanged.
        strText = String.Format(dictLabels(strLabelID), strValue)

        If (strValue <> "") Then
            sEvent.strEventDetails &= strText & vbCrLf
        End If

    End Sub

    ' For a label with 2 format items
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, strLabelID As String, ByRef dictLabels As Dictionary(Of String, String),
                                  strValue1 As String, strValue2 As String)
        Dim strText As String

        ' This overload tests the formatted text rather than the values, so a line is written
        ' whenever the template yields any text, even with every value empty.
        strText = String.Format(dictLabels(strLabelID), strValue1, strValue2)

        If (strText <> "") Then
            sEvent.strEventDetails &= strText & vbCrLf
        End If

    End Sub

    ' For a label with 3 format items
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, strLabelID As String, ByRef dictLabels As Dictionary(Of String, String),
                                  strValue1 As String, strValue2 As String, strValue3 As String)
        Dim strText As String

        ' Same rule as the two-value overload: only a template that formats to nothing adds no
        ' line.
        strText = String.Format(dictLabels(strLabelID), strValue1, strValue2, strValue3)

        If (strText <> "") Then
            sEvent.strEventDetails &= strText & vbCrLf
        End If

    End Sub

    ' For a label with 4 format items
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, strLabelID As String, ByRef dictLabels As Dictionary(Of String, String),
                                  strValue1 As String, strValue2 As String, strValue3 As String, strValue4 As String)
        Dim strText As String

        ' Same rule with four values; missing keys throw a KeyNotFoundException from the
        ' dictionary lookup.
        strText = String.Format(dictLabels(strLabelID), strValue1, strValue2, strValue3, strValue4)

        If (strText <> "") Then
            sEvent.strEventDetails &= strText & vbCrLf
        End If

    End Sub

    ' For a label with 5 format items
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, strLabelID As String, ByRef dictLabels As Dictionary(Of String, String),
                                  strValue1 As String, strValue2 As String, strValue3 As String, strValue4 As String, strValue5 As String)
        Dim strText As String

        ' Same rule with five values.
        strText = String.Format(dictLabels(strLabelID), strValue1, strValue2, strValue3, strValue4, strValue5)

        If (strText <> "") Then
            sEvent.strEventDetails &= strText & vbCrLf
        End If

    End Sub

    ' Used to add the formatted Demo information to the event details
    Private Sub AddToEventDetails(ByRef sEvent As My_GoogleEvent, sEventSettings As GoogleEventSettings, pDemoInfo As DemoInfo)
        ' Formats the demo items as bracketed groups on one text, then appends it through the text
        ' overload. Consecutive items with the same description, compared case-insensitively,
        ' share a bracket separated by ", ". Example: items "Visit" with A then B (task equal to
        ' the assistant label) and "Visit" with C then D (other task) give " [Visit: A / B, C -
        ' D]".
        Dim strText As String = ""
        Dim iDemo As Integer

        For iDemo = 0 To (pDemoInfo.iNumDemoItems - 1)
            With pDemoInfo.listDemoItems(iDemo)
                If (iDemo = 0) Then
                    strText &= " [" & .strDescription & ": "
                Else
                    ' A new description closes the previous bracket and opens a new one on the
                    ' next line.
                    If (String.Compare(.strDescription, pDemoInfo.listDemoItems(iDemo - 1).strDescription, True) <> 0) Then
                        strText &= "]" & vbCrLf & " [" & .strDescription & ": "
                    Else
                        strText &= ", "
                    End If
                End If

                If (.strPrefix <> "") Then strText &= " " & .strPrefix & " "

                ' Add the participants

                Dim iParticipant As Integer
                For iParticipant = 0 To (.iNumParticipants - 1)
                    If (iParticipant > 0) Then
                        ' Participants are joined with " / " when the task repeats the previous
                        ' one or equals the assistant label, and with " - " otherwise.
                        If (String.Compare(.strParticipantTask(iParticipant), .strParticipantTask(iParticipant - 1), True) = 0 Or
                            String.Compare(.strParticipantTask(iParticipant), sEventSettings.dictLabels("IDS_TPL_MWB_GOOGLE_ASSISTANT"), True) = 0) Then
                            strText &= " / "
                        Else
                            strText &= " - "
                        End If
                    End If
                    strText &= .strParticipant(iParticipant)
                Next

                ' Only the last item closes the final bracket; with iNumDemoItems 0 the text stays
                ' empty and nothing is appended.
                If (iDemo = (pDemoInfo.iNumDemoItems - 1)) Then strText &= "]"
            End With
        Next

        AddToEventDetails(sEvent, strText)
    End Sub

    ''' <summary>
    ''' Deletes the stored token file so the next authorization must run the consent flow. The
    ''' folder is taken from a FileDataStore with the same name and relative setting as in
    ''' authorization, and the first file whose name contains "-user", the key used there, is
    ''' removed; failure is logged and returned as False.
    ''' </summary>
    Private Function DeleteToken() As Boolean

        Try

            ' Need to determine the actual file path asap
            Dim filePath As String = (New FileDataStore("PublicTalkSoftware.Calendar.Application", False)).FolderPath
            ' Every file path in the folder is echoed to the console while searching.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(filePath)
                Console.WriteLine(foundFile)
                If (foundFile.Contains("-user")) Then
                    File.Delete(foundFile)
                    Exit For
                End If
            Next

        Catch ex As Exception
            m_logger.Error(ex, "DeleteToken")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Decides which midweek sections have content for a week. Treasures counts when any of its
    ''' items has a name or any class reading up to Count is non-empty; the ministry section when
    ''' any class has a student or the Teaching item has a non-empty name; Living as Christians when
    ''' any of its items has a name or a CBS conductor is named.
    ''' </summary>
    Private Sub GetMeetingSectionsToInclude(pWeek As XmlNode, ByRef bTFGW As Boolean, ByRef bAYFM As Boolean, ByRef bLAC As Boolean)

        Dim bThereIsStuff As Boolean

        bTFGW = False
        bAYFM = False
        bLAC = False

        ' To determine if this week has any "Treasures From Gods Word" items, if only the Class 1 ones, then only the TFGW heading gets put out
        Dim xmlClasses As XmlNode = pWeek.SelectSingleNode(kClasses)
        Dim strClasses As String = xmlClasses.Attributes(kCount).Value
        Dim xmlMain As XmlNode = xmlClasses.SelectSingleNode(kClassMain)
        Dim xmlAux1 As XmlNode = xmlClasses.SelectSingleNode(kClassAux1)
        Dim xmlAux2 As XmlNode = xmlClasses.SelectSingleNode(kClassAux2)
        Dim xmlTeach As XmlNode = pWeek.SelectSingleNode(kTeaching)    ' For pre-2024, points to Treasure #10, for 2024+, points to first Ministry school talk

        'is TFGW active?
        Dim listTFGW As XmlNodeList = pWeek.SelectSingleNode(kTFGW).SelectNodes(kItem)
        For Each xmlTFGW As XmlNode In listTFGW
            If (GetXmlNodeText(xmlTFGW, kName) <> "") Then
                bTFGW = True
                Exit For
            End If
        Next

        'if not, look at Class1 if any readings
        If (Not bTFGW) Then

            ' Readings are checked class by class only while the earlier ones are empty, stopping
            ' at the first non-empty one and never reading beyond the class count.
            bThereIsStuff = xmlMain.SelectSingleNode(kBibleReading).InnerText <> ""
            If (bThereIsStuff = True) Then
                bTFGW = True
            Else

                If (strClasses >= 2) Then

                    'Look at aux 1
                    bThereIsStuff = xmlAux1.SelectSingleNode(kBibleReading).InnerText <> ""
                    If (bThereIsStuff = True) Then
                        bTFGW = True
                    Else

                        If (strClasses >= 3) Then

                            'Look at aux 2
                            bThereIsStuff = xmlAux2.SelectSingleNode(kBibleReading).InnerText <> ""
                            If (bThereIsStuff = True) Then
                                bTFGW = True
                            End If
                        End If
                    End If

                End If

            End If

        End If

        'is AYFM active?
        Dim xmlOptionsClasses() As XmlNode = {xmlMain, xmlAux1, xmlAux2}
        Const xmlNumOptionClasses As Integer = 3

        Dim iClass As Integer
        For iClass = 0 To (xmlNumOptionClasses - 1)

            ' Check to see if this class has anyone assigned to it
            bThereIsStuff = ClassHasStudents(xmlOptionsClasses(iClass))
            If (bThereIsStuff = True) Then
                bAYFM = True
                Exit For
            End If

        Next

        If (Not bAYFM) Then
            ' Handle watch out for spiritual dangers and go through the Bible 
            If (Not IsNothing(xmlTeach)) Then
                ' The XPath predicate keeps only Name elements with non-empty text, so a Teaching
                ' item with all names blank does not switch the section on.
                Dim xmlTeachNames As XmlNodeList = xmlTeach.SelectNodes("Names/Name[. != '']")
                If (xmlTeachNames.Count > 0) Then
                    bAYFM = True
                End If
            End If
        End If

        'is LAC active?
        Dim listLAC As XmlNodeList = pWeek.SelectSingleNode(kLAC).SelectNodes(kItem)
        For Each xmlLAC As XmlNode In listLAC
            If (GetXmlNodeText(xmlLAC, kName) <> "") Then
                bLAC = True
                Exit For
            End If
        Next

        'if not, look at CBS
        If (Not bLAC) Then

            Dim xmlCBS As XmlNode = pWeek.SelectSingleNode(kCBS)
            ' The CBS element may be absent here; AndAlso keeps its conductor from being read in
            ' that case.
            If ((xmlCBS IsNot Nothing) AndAlso (GetXmlNodeText(xmlCBS, kCBSConductor) <> "")) Then
                bLAC = True
            End If
        End If

    End Sub

    ' Checks if anyone is assigned (not blank) to any of the student talks given in the class
    Private Function ClassHasStudents(pClass As XmlNode) As Boolean
        ' Returns False for a missing class element and True as soon as any StudentTalk has a
        ' non-empty Student.
        Dim bHasStudents As Boolean = False

        If Not (IsNothing(pClass)) Then
            Dim listStudentTalks As XmlNodeList = pClass.SelectNodes(kStudentTalk)

            For Each xmlStudentTalk As XmlNode In listStudentTalks
                If (GetXmlNodeText(xmlStudentTalk, kStudent) <> "") Then
                    bHasStudents = True
                    Exit For
                End If
            Next

        End If

        Return bHasStudents
    End Function

End Module
