' Writes semicolon-separated log lines to a text file, and uses the Windows event log to record
' its own failures. A constructor or Init stores the application name, the requested file path and
' a size limit; Init also reads a threshold level from the local machine registry. Each Log call
' resolves the target path, starts a new timestamped file when the target is missing or over the
' limit, then appends one line. The current file path is kept in a field that Log rewrites, so
' later calls keep appending to the file the last call chose.
Option Strict On
Option Explicit On
Option Compare Binary


Imports System.IO
Imports Microsoft.Win32

Public Class clsLog
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Lower values are more severe. Log drops an entry whose level number is greater than the
    ''' threshold, so ErrorType (0) passes any threshold of 0 or more and MessageType (2) needs a
    ''' threshold of 2.
    ''' </summary>
    Enum _logLevelType
        ErrorType
        WarningType
        MessageType
    End Enum

    Dim _fileSizeLimit As Long
    Const DEFAULT_APP_NAME As String = "WGRAPP"
    Const LOG_HEADER As String = "ModuleName/FileName; Date Time   ;    Loglevel;   Message"
    Dim _psFileName As String
    Dim _psAppName As String
    ''' <summary>
    ''' Bare file name from the constructor or Init. Rollover names are built from it rather than
    ''' from the current timestamped file, so timestamps do not pile up in the name.
    ''' </summary>
    Dim _psNameSuppliedByApp As String
    ''' <summary>
    ''' Threshold compared against each entry's level. Only Init sets it, so after a constructor
    ''' alone it stays 0 and only ErrorType entries are written.
    ''' </summary>
    Dim _logLevel As Integer

    Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        _fileSizeLimit = 2000000

    End Sub

    Sub New(ByVal applicationName As String, ByVal fileName As String, Optional ByVal fileSize As Long = 2000000)
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        _psAppName = applicationName
        _psFileName = fileName
        Dim fileInfo As System.IO.FileInfo
        fileInfo = New System.IO.FileInfo(fileName)
        _psNameSuppliedByApp = fileInfo.Name

        _fileSizeLimit = fileSize
    End Sub

    Public Sub Init(ByVal applicationName As String, ByVal fileName As String, Optional ByVal fileSize As Long = 2000000)
        _psAppName = applicationName
        _psFileName = fileName
        Dim fileInfo As System.IO.FileInfo
        fileInfo = New System.IO.FileInfo(fileName)
        _psNameSuppliedByApp = fileInfo.Name

        _fileSizeLimit = fileSize
        '     Is LogLevel logging enabled

        Dim curGeneralSettings As RegistryKey

        ' Opened read-only; a missing key leaves the threshold at MessageType, which logs every
        ' level.
        curGeneralSettings = Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
        If curGeneralSettings Is Nothing Then
            _logLevel = _logLevelType.MessageType
            Exit Sub
        End If
        ' A missing value compares equal to "" here, so both a missing and an empty value end
        ' up at MessageType, which logs every level.
        If CType(curGeneralSettings.GetValue("SMSServiceLogLevel"), String) = "" Then _logLevel = _logLevelType.MessageType : curGeneralSettings.Close() : Exit Sub
        _logLevel = CType(curGeneralSettings.GetValue("SMSServiceLogLevel"), Integer)
        curGeneralSettings.Close()
    End Sub

    Public Property FileSize() As Long
        Get
            Return _fileSizeLimit
        End Get
        Set(ByVal Value As Long)
            _fileSizeLimit = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            ' Returns the path Log would write to, which can differ from the value last set here.
            Return ResolveFileName()
        End Get
        Set(ByVal Value As String)
            _psFileName = Value
        End Set
    End Property

    Public Property AppName() As String
        Get
            Return _psAppName
        End Get
        Set(ByVal Value As String)
            _psAppName = Value
        End Set
    End Property

    'Required by the Component Designer
    Private components As System.ComponentModel.Container

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
    Private Function ResolveFileName() As String
        Dim curDirectory As String
        Dim fallbackFileName As String
        Dim DirectoryPortionOfFName As String
        Dim resolvedFileName As String

        Dim FileInfo As System.IO.FileInfo

        curDirectory = Environment.CurrentDirectory
        If Right(curDirectory, 1) <> "\" Then curDirectory = curDirectory & "\"
        ' The fallback is WGRLog.txt in the process's current directory, which is read on every
        ' call and so can change between calls.
        fallbackFileName = curDirectory & "WGRLog.txt"
        ' Nothing also compares equal to the empty string in Visual Basic, so an unset name takes
        ' the fallback too.
        If _psFileName = "" Then Return fallbackFileName

        ' A file that does not exist yet is accepted as long as its directory does; a path that
        ' throws while being parsed takes the fallback.
        If Not (System.IO.File.Exists(_psFileName)) Then
            Try
                FileInfo = New System.IO.FileInfo(_psFileName)
                DirectoryPortionOfFName = FileInfo.DirectoryName
                If Not (System.IO.Directory.Exists(DirectoryPortionOfFName)) Then
                    resolvedFileName = fallbackFileName
                Else
                    resolvedFileName = _psFileName
                End If
            Catch
                resolvedFileName = fallbackFileName
            End Try
        Else
            resolvedFileName = _psFileName
        End If
        Return resolvedFileName
    End Function

    Sub Log(ByVal TextValue As String, Optional ByVal ModuleName As String = "", Optional ByVal newLogLevel As _logLevelType = _logLevelType.WarningType)
        Dim NewSW As StreamWriter
        Dim FName As String
        Dim fileInfo As System.IO.FileInfo
        Dim sp As String()
        Dim newFName As System.Text.StringBuilder
        Dim dt As String
        Dim fi As System.IO.FileInfo
        Dim spApp As String()
        Dim newFNameApp As System.Text.StringBuilder
        Dim dtApp As String


        ' Example: with threshold 1, a WarningType (1) entry is written and a MessageType (2)
        ' entry is dropped.
        If newLogLevel > _logLevel Then Exit Sub
        NewSW = Nothing

        If ModuleName = "" Then ModuleName = _psAppName
        Try
            FName = ResolveFileName()

            ' A missing target is never created under its own name. The name is rebuilt from the
            ' part before the first dot, an underscore, the current time with slashes, colons and
            ' spaces turned into underscores, and the extension after the last dot, so a.b.log
            ' becomes a_<time>.log in the same directory.
            If Not (System.IO.File.Exists(FName)) Then
                fileInfo = New System.IO.FileInfo(FName)
                sp = Split(fileInfo.Name, ".")
                dt = Replace(Now().ToString(), "/", "_")
                newFName = New System.Text.StringBuilder(sp(0))
                dt = Replace(dt, ":", "_")
                dt = Replace(dt, " ", "_")
                newFName.Append("_")
                newFName.Append(dt)
                newFName.Append(fileInfo.Extension)
                FName = fileInfo.DirectoryName & "\" & newFName.ToString
                ' Storing the new path makes later calls find an existing file and append to it
                ' instead of starting another.
                _psFileName = FName
                NewSW = System.IO.File.CreateText(FName)
                NewSW.WriteLine(LOG_HEADER)
            Else
                fi = New System.IO.FileInfo(FName)
                ' Rollover happens only when the size is strictly above the limit: with the
                ' default 2000000, a 2000001-byte file rolls over and a 2000000-byte one does not.
                ' The size checked is the size before this entry is added.
                If fi.Length > _fileSizeLimit Then
                    spApp = Split(_psNameSuppliedByApp, ".")
                    dtApp = Replace(Now().ToString(), "/", "_")
                    newFNameApp = New System.Text.StringBuilder(spApp(0))
                    dtApp = Replace(dtApp, ":", "_")
                    dtApp = Replace(dtApp, " ", "_")
                    newFNameApp.Append("_")
                    newFNameApp.Append(dtApp)
                    newFNameApp.Append(fi.Extension)
                    FName = fi.DirectoryName & "\" & newFNameApp.ToString
                    _psFileName = FName
                    ' The new file starts with the same header line as the first one.
                    If Not (System.IO.File.Exists(FName)) Then System.IO.File.WriteAllText(FName, LOG_HEADER & Environment.NewLine)
                End If
                ' Appends to the rolled file if one was just made, otherwise to the current one.
                NewSW = System.IO.File.AppendText(FName)
            End If
        Catch ioError As IOException
            ' On failure the writer stays Nothing, so the entry itself is skipped and only the
            ' event log records the problem.
            WriteToEventLog(ioError.Message, EventLogEntryType.Error)
        Catch ex As Exception
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try
        ' Now write the log entry
        Try
            ' The line layout is module;local time;numeric level;text with no escaping, so a
            ' semicolon inside the text adds a field.
            Dim sb As New System.Text.StringBuilder(ModuleName)
            sb.Append(";")
            sb.Append(Now)
            sb.Append(";")
            sb.Append(CInt(newLogLevel))
            sb.Append(";")
            sb.Append(TextValue)

            If Not (NewSW Is Nothing) Then
                NewSW.WriteLine(sb.ToString)
                NewSW.Close()
            End If

        Catch ex As Exception
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ' Write failures, unlike open failures, are passed on to the caller after being
            ' recorded.
            Err.Raise(Err.Number, , ex.Message)
        Finally
            ' Closes the writer when WriteLine threw before the close above.
            If Not (NewSW Is Nothing) Then NewSW.Close()
        End Try
    End Sub

    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal EventType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information) As Boolean
        Dim eventLog As System.Diagnostics.EventLog

        eventLog = New System.Diagnostics.EventLog
        ' A blank or whitespace-only application name falls back to the default event source name.
        Dim ApplicationName As String = IIf(Trim(_psAppName) = "", DEFAULT_APP_NAME, _psAppName).ToString()

        Try
            If Not System.Diagnostics.EventLog.SourceExists(ApplicationName) Then
                ' The source is registered under the Application log the first time it is seen.
                System.Diagnostics.EventLog.CreateEventSource(ApplicationName, "Application")
            End If
            eventLog.Source = ApplicationName

            eventLog.WriteEntry(Entry, EventType)

            Return True
        Catch
            ' Any failure, including registering the source, yields False instead of an exception,
            ' so Log's error paths do not throw from here.
            Return False
        Finally
            eventLog.Dispose()
        End Try
    End Function

    Public Sub LogException(ByVal Ex As Exception, Optional ByVal ProcedureName As String = "")
        Dim formattedText As String

        formattedText = "Exception " & Ex.Message & " occurred"
        If ProcedureName <> "" Then formattedText = formattedText & " in " & ProcedureName
        formattedText = formattedText & " [" & Now.ToLongDateString & "]"
        ' The module name is left blank so Log uses the application name. ErrorType passes any
        ' threshold of 0 or more.
        Me.Log(formattedText, , _logLevelType.ErrorType)
    End Sub

    Public Sub Reset()
        Dim FileName As String

        FileName = ResolveFileName()

        Try
            ' Deleting leaves the stored path unchanged, so the next Log finds it missing and
            ' starts a new timestamped file. Errors from the delete are ignored.
            System.IO.File.Delete(FileName)
        Catch
        End Try
    End Sub

End Class
