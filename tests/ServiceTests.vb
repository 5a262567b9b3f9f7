Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' The service as mono-service drives it: OnStart, Timer1's Elapsed, OnStop and GetState, over a
''' temporary copy of the seed's server.xml whose clock runs 30 minutes ahead, with the registry
''' value under the key the service opens and the event log kept in files (MONO_EVENTLOG_TYPE).
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Svc makes the protected OnStart and OnStop callable from the tests, and reaches the private
    ''' Timer1_Elapsed by reflection, so a test can run one timer tick at a time instead of waiting
    ''' for the real timer.
    ''' </summary>
    Private Class Svc
        Inherits ESService.ESService
        Sub Start()
            OnStart(New String() {})
        End Sub
        Sub Halt()
            OnStop()
        End Sub
        Sub Tick()
            ' Timer1_Elapsed is non-public on the base type, so it is looked up on
            ' ESService.ESService rather than on Svc, and invoked with the service as sender and
            ' no event arguments.
            GetType(ESService.ESService).GetMethod("Timer1_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Me, New Object() {Me, Nothing})
        End Sub
    End Class

    ''' <summary>
    ''' Each test instance gets its own uniquely named temp folder, so tests never share a
    ''' server.xml or log files.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "svc" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mKey As String
    ''' <summary>
    ''' DBServer value found before the test, or Nothing when the key or value is absent; Dispose
    ''' hands it to SetServer, so an absent value becomes an absent key again.
    ''' </summary>
    Private ReadOnly mOld As Object
    ''' <summary>
    ''' Saved with mLog so Dispose can put both variables back as they were.
    ''' </summary>
    Private ReadOnly mData As String = Environment.GetEnvironmentVariable("ES_DATA_DIR")
    Private ReadOnly mLog As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
    Private ReadOnly mSvc As New Svc

    Public Sub New()
        ' Four levels above the build output is taken as the repository root; the trailing
        ' separator lets the paths below be appended by plain concatenation.
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../"))
        ' The key is read from the service's source, so that no product is named here.
        mKey = Regex.Match(File.ReadAllText(root & "ESService/ESService.vb"), "OpenSubKey\(""([^""]+)""").Groups(1).Value
        Dim k As RegistryKey = Registry.LocalMachine.OpenSubKey(mKey)
        If k IsNot Nothing Then mOld = k.GetValue("DBServer")
        Directory.CreateDirectory(mDir & "/log")
        Dim doc As New XmlDocument
        doc.Load(root & "stubs/data/server.xml")
        ' A clockShift of 30 makes the server report a time 30 minutes ahead, which is why the
        ' tests expect Now plus 30 minutes.
        doc.DocumentElement.SetAttribute("clockShift", "30")
        doc.Save(mDir & "/server.xml")
        ' Both variables are set before any Start, so the service reads the temp server.xml and
        ' writes its event log as files under mDir/log, where Log() reads it back.
        Environment.SetEnvironmentVariable("ES_DATA_DIR", mDir)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & mDir & "/log")
        SetServer("localhost")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Halt runs even in tests that signed off already or never started the service.
        mSvc.Halt()
        SetServer(mOld)
        Environment.SetEnvironmentVariable("ES_DATA_DIR", mData)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", mLog)
        Directory.Delete(mDir, True)
    End Sub

    ''' <summary>Writes DBServer; Nothing removes the key and the parents it leaves empty.</summary>
    Private Sub SetServer(ByVal server As Object)
        If server IsNot Nothing Then
            Registry.LocalMachine.CreateSubKey(mKey).SetValue("DBServer", server)
            Return
        End If
        ' With False, a missing key raises no error.
        Registry.LocalMachine.DeleteSubKeyTree(mKey, False)
        Dim p As String = mKey
        ' For a key "A\B\C" the loop checks "A\B", then "A", deleting each parent that has no
        ' subkeys and no values, and stops at the first one that still holds something.
        Do While p.Contains("\")
            p = p.Substring(0, p.LastIndexOf("\"))
            Dim k As RegistryKey = Registry.LocalMachine.OpenSubKey(p)
            If k IsNot Nothing AndAlso k.SubKeyCount + k.ValueCount > 0 Then Exit Do
            Registry.LocalMachine.DeleteSubKey(p, False)
        Loop
    End Sub

    Private Function Log() As String
        Log = ""
        ' Messages come back in the order they were written, each ending in LF, so tests can
        ' compare the log's exact start and end.
        For Each e As EventLogEntry In New EventLog("Application").Entries
            Log &= e.Message & vbLf
        Next
    End Function

    Private Function Registration() As XmlElement
        Dim doc As New XmlDocument
        doc.Load(mDir & "/server.xml")
        ' Returns Nothing when this machine has no registration element, which is how the tests
        ' detect a sign-off or a registration that never happened.
        Return doc.SelectSingleNode("/server/registrations/registration[@host='" & Environment.MachineName & "']")
    End Function

    Private Shared Sub AssertNear(ByVal expected As DateTime, ByVal actual As String)
        ' Five seconds either side absorbs the time between the service stamping the value and the
        ' check; CDate parses with the current culture.
        Assert.InRange(CDate(actual), expected.AddSeconds(-5), expected.AddSeconds(5))
    End Sub

    <Fact>
    Public Sub StartRegistersAtTheServersTime()
        mSvc.Start()
        Assert.Equal(1S, mSvc.GetState())
        AssertNear(Now.AddMinutes(30), Registration().GetAttribute("registered"))
        Assert.Equal("Service started" & vbLf, Log())
    End Sub

    <Fact>
    Public Sub EachTickRenewsWithTheShiftOneMore()
        mSvc.Start()
        ' Timer1 is a non-public property read by reflection; it is held as Object, so Enabled and
        ' Interval resolve late, at run time.
        Dim t As Object = GetType(ESService.ESService).GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mSvc)
        Assert.True(t.Enabled)
        Assert.Equal(60000.0, t.Interval)
        mSvc.Tick()
        ' One tick raises the shift from 30 to 31, and the renewal time follows it: Now plus 31
        ' minutes.
        Assert.Equal("31", Registration().GetAttribute("shift"))
        AssertNear(Now.AddMinutes(31), Registration().GetAttribute("renewed"))
    End Sub

    <Fact>
    Public Sub StopSignsOff()
        mSvc.Start()
        mSvc.Halt()
        Assert.Equal(0S, mSvc.GetState())
        Assert.Null(Registration())
        ' EndsWith, because "Service started" comes first in the log.
        Assert.EndsWith("Service stopped" & vbLf, Log())
    End Sub

    <Fact>
    Public Sub WithoutTheRegistryEntryStartsAndEachTickTriesAgain()
        ' The key goes before Start, so the service finds no server name and, as the log shows,
        ' then tries an empty one.
        SetServer(Nothing)
        mSvc.Start()
        Assert.Equal(1S, mSvc.GetState())
        mSvc.Tick()
        Dim s As String = Log()
        Assert.StartsWith("No register entry" & vbLf & "Server '' is not reachable", s)
        Assert.EndsWith("Unknown error, the service not running" & vbLf, s)
        Assert.Null(Registration())
    End Sub

    <Fact>
    Public Sub AnotherServerIsNotRegisteredWith()
        SetServer("otherhost")
        mSvc.Start()
        ' The whole log must be exactly two lines, each starting with the otherhost message, so
        ' not even "Service started" may appear.
        Assert.Matches("^(Server 'otherhost' is not reachable[^\n]*\n){2}$", Log())
        Assert.Null(Registration())
    End Sub
End Class
