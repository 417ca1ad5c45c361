Imports System.IO
Imports System.Text.Json.Nodes
Imports GoogleStandIn
Imports Xunit

' Runs the built GoogleAuthandSync.exe under mono with bracketed arguments, as the desktop program does,
' against the Google stand-in, with a HOME, state file and certificate of its own.
Public Class ProgramRunner
    Implements IDisposable

    Public Const kHome As String = "home@example.com"
    Public Const kTalks As String = "talks@group.calendar.google.com"

    ''' <summary>
    ''' Each runner gets its own directory under the system temp folder, so nothing it writes
    ''' outlives the fixture; Dispose deletes the whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gas-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly StatePath As String = Path.Combine(Root, "state.json")
    ''' <summary>
    ''' The path sits under Root/home, the HOME every child process is given, so the program reads
    ''' the token that Seed prepares here; tests also edit, copy or delete this file to steer
    ''' sign-in.
    ''' </summary>
    Public ReadOnly TokenFile As String = Path.Combine(Root, "home/.local/share/google-filedatastore/PublicTalkSoftware.Calendar.Application",
                                                       "Google.Apis.Auth.OAuth2.Responses.TokenResponse-user")
    ''' <summary>
    ''' This starts as the test output directory; the constructor walks it upward to the folder that
    ''' holds the solution file, and Run, Input and Seed resolve the built program and examples from
    ''' there.
    ''' </summary>
    Private ReadOnly m_strRepo As String = AppContext.BaseDirectory
    Private ReadOnly m_Server As StandInServer

    Public Sub New()
        While (Not File.Exists(Path.Combine(m_strRepo, "GoogleAuthandSync.slnx")))
            ' Trimming the trailing slash makes GetDirectoryName step up one folder; on "/a/b/" it
            ' would only drop the slash and return "/a/b".
            m_strRepo = Path.GetDirectoryName(m_strRepo.TrimEnd("/"c))
        End While
        Directory.CreateDirectory(Root)
        m_Server = New StandInServer(0, StatePath, Path.Combine(Root, "cert.pem"))
        ' Failing here stops every test in the class at once, instead of each one failing later on
        ' its HTTPS calls.
        Assert.Equal(0, Start("cert-sync", "--user", Path.Combine(Root, "cert.pem")))
    End Sub

    ' Runs the program; its exit code
    Public Function Run(ParamArray astrArgs As String()) As Integer
        ' The configuration is read from the output path, e.g. ".../bin/Debug/net8.0/" gives
        ' "Debug", so the tests run the program built in the same configuration.
        Dim strConfig As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
        Return Start("mono", {Path.Combine(m_strRepo, "src/bin", strConfig, "net48/GoogleAuthandSync.exe")}.Concat(astrArgs).ToArray())
    End Function

    Private Function Start(strFile As String, ParamArray astrArgs As String()) As Integer
        ' Standard output is redirected and drained to the end before WaitForExit, so a chatty
        ' child can't block on a full pipe; the text itself is thrown away.
        Dim info As New ProcessStartInfo(strFile, astrArgs) With {.RedirectStandardOutput = True}
        info.Environment("HOME") = Path.Combine(Root, "home")
        info.Environment("https_proxy") = "http://127.0.0.1:" & m_Server.Port
        Using oProcess As Process = Process.Start(info)
            oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            Return oProcess.ExitCode
        End Using
    End Function

    ' A copy of an example input, under a lower-case path of the tests' own, with each pair of strings replaced
    Public Function Input(strExample As String, ParamArray astrReplace As String()) As String
        Dim strText As String = File.ReadAllText(Path.Combine(m_strRepo, "examples", strExample))
        ' Arguments come in pairs, search text then replacement, applied in order, so a later pair
        ' sees earlier results; Assert.Contains fails the test when a search text is absent, so a
        ' pair that would match nothing is caught.
        For i As Integer = 0 To astrReplace.Length - 1 Step 2
            Assert.Contains(astrReplace(i), strText)
            strText = strText.Replace(astrReplace(i), astrReplace(i + 1))
        Next
        ' A fresh random name per call lets tests check that the program deleted its input, and
        ' lets one test call Input twice.
        Dim strPath As String = Path.Combine(Root, Guid.NewGuid().ToString("N") & Path.GetExtension(strExample))
        File.WriteAllText(strPath, strText)
        Return strPath
    End Function

    ' The example calendars, with these events in one of them, and a fresh sign-in
    Public Sub Seed(strCalendar As String, ParamArray aoEvents As JsonObject())
        ' The example state is reloaded on each call, so a second Seed in one test starts clean;
        ' only the named calendar's events are replaced, and First throws when no calendar has
        ' that id.
        Dim oState As JsonNode = JsonNode.Parse(File.ReadAllText(Path.Combine(m_strRepo, "examples/state.json")))
        oState("calendars").AsArray().First(Function(c) CStr(c("id")) = strCalendar)("events") = New JsonArray(aoEvents)
        File.WriteAllText(StatePath, oState.ToJsonString())
        StandInServer.SignIn(StatePath, Path.GetDirectoryName(TokenFile))
    End Sub

    ''' <summary>
    ''' Tags become shared extended properties named GarriRia1, GarriRia2 and so on in argument
    ''' order; the end is one hour after the start, e.g. a 10:00 start ends at 11:00.
    ''' </summary>
    Public Shared Function NewEvent(strSummary As String, strStart As String, ParamArray astrTags As String()) As JsonObject
        Dim oShared As New JsonObject()
        For i As Integer = 0 To astrTags.Length - 1
            oShared("GarriRia" & (i + 1)) = astrTags(i)
        Next
        Return New JsonObject From {{"id", Guid.NewGuid().ToString("N")}, {"summary", strSummary},
            {"start", New JsonObject From {{"dateTime", strStart}}},
            {"end", New JsonObject From {{"dateTime", DateTimeOffset.Parse(strStart).AddHours(1).ToString("o")}}},
            {"extendedProperties", New JsonObject From {{"shared", oShared}}}}
    End Function

    Public Function State() As JsonNode
        Return JsonNode.Parse(File.ReadAllText(StatePath))
    End Function

    ' The events of a calendar in the stand-in, by start
    Public Function Events(strCalendar As String) As List(Of JsonNode)
        ' All-day events have only a date, so it stands in for the sort key; as a prefix of the
        ' same day's dateTime strings it sorts before the timed events of that day.
        Return State()("calendars").AsArray().First(Function(c) CStr(c("id")) = strCalendar)("events").AsArray() _
            .OrderBy(Function(e) CStr(If(e("start")("dateTime"), e("start")("date")))).ToList()
    End Function

    Public Function Summaries(strCalendar As String) As String()
        Return Events(strCalendar).Select(Function(e) CStr(e("summary"))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class
