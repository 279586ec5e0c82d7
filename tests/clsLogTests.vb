' The registry, the current directory and the environment belong to the whole process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class clsLogTests
    Implements IDisposable

    ''' <summary>
    ''' Every test deletes and recreates this registry key. The constructor saves its values and
    ''' Dispose puts them back.
    ''' </summary>
    Const KeyName As String = "Software\Cypress"
    ''' <summary>
    ''' Each test instance gets its own temporary folder. The constructor makes it the current
    ''' directory, so the fallback log file is also created inside it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _oldDirectory As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Stays Nothing when the key did not exist beforehand, and then Dispose leaves the key absent.
    ''' </summary>
    Private ReadOnly _savedValues As Dictionary(Of String, Object)

    Sub New()
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyName)
        If key IsNot Nothing Then
            _savedValues = New Dictionary(Of String, Object)
            For Each name As String In key.GetValueNames()
                _savedValues(name) = key.GetValue(name)
            Next
            key.Close()
        End If
        ' Each test starts with no threshold key, so Init sees no stored level.
        SetThreshold(Nothing)
        Directory.CreateDirectory(_dir)
        Environment.CurrentDirectory = _dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes any value a test stored before only the saved values are written back.
        SetThreshold(Nothing)
        If _savedValues IsNot Nothing Then
            Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyName)
            For Each pair In _savedValues
                key.SetValue(pair.Key, pair.Value)
            Next
            key.Close()
        End If
        ' The previous directory is restored before the folder is deleted, so the folder is no
        ' longer the working directory when it is removed.
        Environment.CurrentDirectory = _oldDirectory
        Directory.Delete(_dir, True)
    End Sub

    ' Nothing removes the key; anything else is stored as the SMSServiceLogLevel value.
    Private Shared Sub SetThreshold(ByVal value As Object)
        ' Passing False means a missing key raises no error.
        Registry.LocalMachine.DeleteSubKeyTree(KeyName, False)
        If value Is Nothing Then Return
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyName)
        key.SetValue("SMSServiceLogLevel", value)
        key.Close()
    End Sub

    Private Function LogFiles() As String()
        Return Directory.GetFiles(_dir)
    End Function

    ' The entry lines of the only log file in the folder, header left out.
    Private Function Entries() As String()
        Dim files As String() = LogFiles()
        Assert.Single(files)
        ' Skip(1) drops the header line that starts every log file.
        Return File.ReadAllLines(files(0)).Skip(1).ToArray()
    End Function

    ' The level field of each entry, after logging one entry at each level.
    Private Function LevelsWritten(ByVal log As clsLog) As String
        log.Log("e", , clsLog._logLevelType.ErrorType)
        log.Log("w", , clsLog._logLevelType.WarningType)
        log.Log("m", , clsLog._logLevelType.MessageType)
        ' Field 2 of an entry is its level: 0 error, 1 warning, 2 message. With a threshold of 1
        ' the result is "0,1".
        Return String.Join(",", Entries().Select(Function(line) line.Split(";"c)(2)))
    End Function

    Private Function InitLog(Optional ByVal fileSize As Long = 2000000) As clsLog
        Dim log As New clsLog()
        log.Init("App", _dir & "\my.app.log", fileSize)
        Return log
    End Function

    ''' <summary>
    ''' The threshold is the highest level written. A missing key or an empty value lets all three
    ''' levels through.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, "0,1,2")>
    <InlineData("", "0,1,2")>
    <InlineData(1, "0,1")>
    <InlineData(0, "0")>
    Public Sub InitReadsThresholdFromRegistry(ByVal value As Object, ByVal expected As String)
        SetThreshold(value)
        Assert.Equal(expected, LevelsWritten(InitLog()))
    End Sub

    <Fact>
    Public Sub NewWithoutInitWritesErrorsOnly()
        ' Without Init the registry is never read, and only level 0 entries are written.
        Assert.Equal("0", LevelsWritten(New clsLog("App", _dir & "\my.app.log")))
    End Sub

    <Fact>
    Public Sub LogCreatesStampedFileThenAppends()
        Dim log As clsLog = InitLog()
        log.Log("first")
        log.Log("second", "Mod", clsLog._logLevelType.MessageType)

        Dim logFile As String = LogFiles().Single()
        ' "my.app.log" becomes "my_" plus a stamp plus ".log". The part after the first dot is
        ' dropped, and the stamp contains no slash, colon, space or dot.
        Assert.Matches("^my_[^/: .]+\.log$", Path.GetFileName(logFile))
        Assert.EndsWith(Path.GetFileName(logFile), log.FileName)
        Dim lines As String() = File.ReadAllLines(logFile)
        ' One header line and two entries show that the second Log call appended to the same file.
        Assert.Equal(3, lines.Length)
        Assert.Equal("ModuleName/FileName; Date Time   ;    Loglevel;   Message", lines(0))
        ' A call given only a message uses the AppName as module and level 1.
        Assert.Matches("^App;[^;]+;1;first$", lines(1))
        Assert.Matches("^Mod;[^;]+;2;second$", lines(2))
    End Sub

    <Fact>
    Public Sub LogPastFileSizeRollsToNewStampedFile()
        ' The existing 10-character file is already larger than the size limit of 9 passed below.
        File.WriteAllText(_dir & "/my.app.log", "0123456789")
        Dim log As clsLog = InitLog(9)
        log.Log("rolled")

        ' The oversized file stays untouched, and the entry goes to a new stamped file.
        Assert.Equal("0123456789", File.ReadAllText(_dir & "/my.app.log"))
        Dim rolled As String = LogFiles().Single(Function(f) Path.GetFileName(f) <> "my.app.log")
        Assert.Matches("^my_[^/: .]+\.log$", Path.GetFileName(rolled))
        Dim lines As String() = File.ReadAllLines(rolled)
        Assert.Equal("ModuleName/FileName; Date Time   ;    Loglevel;   Message", lines(0))
        Assert.Matches("^App;[^;]+;1;rolled$", lines.Skip(1).Single())
    End Sub

    <Fact>
    Public Sub LogExceptionWritesErrorEntry()
        InitLog().LogException(New Exception("boom"), "Proc")
        ' An exception entry has level 0, names the procedure and ends with today's long date.
        Assert.EndsWith(";0;Exception boom occurred in Proc [" & Now.ToLongDateString & "]", Entries().Single())
    End Sub

    <Theory>
    <InlineData("App", "App")>
    <InlineData(Nothing, "WGRAPP")>
    Public Sub WriteToEventLogUsesAppNameAsSource(ByVal appName As String, ByVal source As String)
        Dim events As String = Path.Combine(_dir, "events")
        ' With "local:", Mono's event log stores each entry as a file under this folder, in a
        ' subfolder named after the log. The assertions below read that file back.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & events)
        Try
            Dim log As New clsLog()
            log.AppName = appName
            Assert.True(log.WriteToEventLog("hello", EventLogEntryType.Warning))
        Finally
            ' Cleared in Finally so that later tests use the normal event log.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        End Try
        Dim entry As String = File.ReadAllText(Directory.GetFiles(Path.Combine(events, "Application")).Single())
        Assert.Contains("Source: " & source, entry)
        Assert.Contains("hello", entry)
    End Sub

    <Fact>
    Public Sub ResetDeletesCurrentLogFile()
        Dim log As clsLog = InitLog()
        log.Log("entry")
        Assert.Single(LogFiles())
        log.Reset()
        Assert.Empty(LogFiles())
    End Sub

    <Fact>
    Public Sub FileNameFallsBackToWGRLogInCurrentDirectory()
        Dim log As New clsLog()
        ' Before Init, FileName falls back to WGRLog.txt in the current directory.
        Assert.Equal(_dir & "\WGRLog.txt", log.FileName)
        log.FileName = _dir & "\my.app.log"
        Assert.Equal(_dir & "\my.app.log", log.FileName)

        ' A path in a folder that does not exist sends FileName back to the fallback and discards
        ' the value set above.
        log.Init("App", _dir & "\missing\my.app.log")
        Assert.Equal(_dir & "\WGRLog.txt", log.FileName)
        log.Log("fallback")
        ' The fallback file is stamped the same way: "WGRLog_" plus a stamp plus ".txt".
        Assert.Matches("^WGRLog_[^/: .]+\.txt$", Path.GetFileName(LogFiles().Single()))
    End Sub
End Class
