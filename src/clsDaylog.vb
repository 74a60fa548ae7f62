Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports System.Threading

Public Class clsDayLog
    Implements IDisposable


    ' keeps track of whether Dispose has been called
    Dim m_bDisposedValue As Boolean
    ' Holds the filestream 
    Dim m_oStream As FileStream
    ' Holds the writer
    Dim m_oStreamWriter As StreamWriter
    Dim m_sLogDir As String = ""
    Dim m_sLogNameBody As String = ""
    Dim m_sLogFilePathName As String = ""
    Dim m_sTracePrefix As String = ""


    'Default number of days that daylogfiles should be kept on the system.
    Const LOG_DAYS_TO_KEEP As Integer = 5

    'Default maximum size for a logentry.
    Const LOG_MAX_ENTRY_SIZE = 16 * 1024

#Region "Represents the Log Entry-types"
    ''' <summary>Types that can be logged, adjust as needed.
    ''' </summary>
    ''' <remarks>Types are assigned numbers so that e.g. alertlevel on the file (or logs) can be set 
    ''' to log for example warnings and higher.
    ''' </remarks>
    Enum LOG_ENTRYTYPE
        LOGBIT_NONE                 '   0   Used for no logging.  0, because log entries have to be larger than 0 to be logged
        LOGBIT_USER_ACTION          '   1   
        LOGBIT_ERROR = 10
        LOGBIT_WARNING = 11
        LOGBIT_INFO = 12
        LOGBIT_COMM_STATS = 18
        LOGBIT_COMM_FAILURE = 19
        LOGBIT_COMM_DATATRANSMIT = 20
        LOGBIT_DB_STATS = 25
        LOGBIT_DB_QUERY = 26
        LOGBIT_DB_FAILURE = 27
        LOGBIT_INTERNAL_INFO = 30
    End Enum
#End Region


    ''' <summary>
    ''' The trailing separator is removed because CatenateLogfileName adds one. If the temp path
    ''' does not exist, the directory stays empty.
    ''' </summary>
    Public Sub New()
        Dim p As String = System.IO.Path.GetTempPath
        If (p.Length > 0) Then
            If Directory.Exists(p) Then
                m_sLogDir = p
                If (m_sLogDir.EndsWith(Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) Then
                    m_sLogDir = m_sLogDir.Remove(m_sLogDir.Length - 1, 1)
                End If
            End If
        End If
        m_sLogNameBody = "Daylog"
        m_sTracePrefix = ""
        m_iDaysToKeep = LOG_DAYS_TO_KEEP
        m_iMaxEntrySize = LOG_MAX_ENTRY_SIZE
    End Sub

#Region " IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_bDisposedValue Then
            If disposing Then
                ' Old logs are removed before closing so the deletions can still be written to the
                ' current file.
                DeleteOldLogs(m_iDaysToKeep)
                CloseFile()
                If Not m_oStream Is Nothing Then
                    m_oStream.Dispose()
                    m_oStream = Nothing
                End If
                If Not m_oStreamWriter Is Nothing Then
                    m_oStreamWriter.Dispose()
                    m_oStreamWriter = Nothing
                End If
            End If

        End If
        ' The flag is set even when called with disposing False, so a later Dispose(True) does no
        ' cleanup.
        Me.m_bDisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary> </summary>
    ''' <value>Type: <c>PropertyType</c>.
    ''' Forces the writing of of debug-lines to the logfile</value>
    ''' <remarks> Should always be false in production.</remarks>
    Property DebugLines As Boolean
        Get
            Return m_bDebug
        End Get
        Set(ByVal bDebugOn As Boolean)
            m_bDebug = bDebugOn
        End Set
    End Property '  DebugLines()

    ''' <summary> Used for disabling writing of all log entries 
    ''' (to disabled logging as a whole or for avoiding empty logs in development).</summary>
    ''' <value>Type: <c>PropertyType</c>.</value>
    ''' <remarks> True = all logging disabled.
    ''' False = normal wirting of logs.</remarks>
    Property DisableLogWriting As Boolean
        Get
            Return m_bDisableLogWriting
        End Get
        Set(ByVal bDeLogging As Boolean)
            m_bDisableLogWriting = bDeLogging
        End Set
    End Property '   DisableLogWriting()

    ''' <summary>Also writes the log entries to the trace output, for debugging purposes.
    ''' </summary>
    ''' <value>Boolean or a False if nothing assigned</value>
    Property TraceOutput As Boolean
        Get
            Return m_bTraceOutPut
        End Get
        Set(ByVal Value As Boolean)
            m_bTraceOutPut = Value
        End Set
    End Property
    Private m_bTraceOutPut As Boolean


    ''' <summary> Adds a prefix to trace-entries.
    ''' </summary>
    ''' <value>A string, may be null.</value>
    ''' <remarks>The prefix makes it easier to filter the out-put in the debugging-console.</remarks>
    Property TraceOutputPrefix As String
        Get
            Return m_sTracePrefix
        End Get
        Set(ByVal Value As String)
            ' In VB, comparing a string to Nothing is also true for "", so both become
            ' String.Empty.
            If Value = Nothing Then
                m_sTracePrefix = String.Empty
            Else
                m_sTracePrefix = Value
            End If
        End Set
    End Property

    Shared Function GenerateLogFileName(ByVal Name As String) As String
        Dim sDayNow As String = DateTime.Today.ToString(
            "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        ' Invariant culture keeps the stamp as Gregorian digits whatever the user culture is. For
        ' example, "Daylog" gives "Daylog_yyyyMMdd.LOG" for the local date, so the name changes at
        ' local midnight.
        Dim LogfileName As String = Name & "_" & sDayNow & LOG_FILE_EXTENSION
        Return LogfileName
    End Function

    '  Deduces the logfile name based on the Logname base & date etc.
    Private Function CatenateLogfileName() As String
        CatenateLogfileName = Me.m_sLogDir & Path.DirectorySeparatorChar & GenerateLogFileName(m_sLogNameBody)
    End Function

    Private Sub DeleteOldLogs(ByVal lDaysOlderThan As Integer)
        If (Me.m_sLogNameBody Is Nothing OrElse Me.m_sLogNameBody.Length = 0) Then
            Exit Sub
        End If
        Try

            ' DaysToKeepFiles already maps negative values to the default, so this guards only
            ' direct calls with a negative argument.
            lDaysOlderThan = Math.Abs(lDaysOlderThan)

            ' Cutoff is today minus the keep count. With 5 days, files stamped earlier than five
            ' days ago are deleted, so today's file plus the five before it remain. A keep count
            ' of 0 leaves only today's file.
            Dim dtOldest As DateTime = DateTime.FromOADate(DateTime.Today.ToOADate - lDaysOlderThan)
            Dim sYear As String = dtOldest.Year.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Dim sMonth As String = dtOldest.Month.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sMonth = sMonth.PadLeft(2, "0"c)
            Dim sDay As String = dtOldest.Day.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sDay = sDay.PadLeft(2, "0"c)
            ' Year, two-digit month and two-digit day form the same yyyyMMdd stamp as the file
            ' names, so an ordinal string comparison gives chronological order.
            Dim sSearchFor As String = sYear & sMonth & sDay
            Dim sSearchStr As String = m_sLogNameBody & "_????????" & LOG_FILE_EXTENSION
            Dim dirStats As New DirectoryInfo(m_sLogDir)

            For Each fileInf As IO.FileInfo In dirStats.GetFiles(sSearchStr, SearchOption.TopDirectoryOnly)
                If (String.Compare(fileInf.Name.Replace(m_sLogNameBody & "_", "").Replace(LOG_FILE_EXTENSION, ""), sSearchFor,
                    StringComparison.OrdinalIgnoreCase) < 0) Then
                    ' The writer stays assigned after CloseFile, so deletions are logged into the
                    ' current file only once a file has been opened by this instance.
                    If Not (Me.m_oStreamWriter Is Nothing) Then
                        If OpenFileForWriting(Me.m_sLogFilePathName, FileMode.Append) Then
                            m_oStreamWriter.WriteLine(DateTime.Now.TimeOfDay.ToString() & " --  Deleting old log " &
                                                      fileInf.FullName)
                            CloseFile()
                        End If
                        ' Marking today as written stops WriteLine from treating the day as
                        ' changed and writing another header.
                        Me.m_dLastLogUpDate = DateTime.Today
                    End If

                    If (fileInf.Exists) Then
                        fileInf.Delete()
                    End If
                End If
            Next
        Catch ex As IO.IOException
            Trace.WriteLine("Daylog:  EXCEPTION when deleting old logs - " & ex.Message)
        Catch ex As Security.SecurityException
            Trace.WriteLine("Daylog:  EXCEPTION when deleting old logs - " & ex.Message)
        Catch ex As UnauthorizedAccessException
            Trace.WriteLine("Daylog:  EXCEPTION when deleting old logs - " & ex.Message)
        End Try
    End Sub 'DeleteOldLogs()

    ''' <summary>Returns the full path-name for the logfile.</summary>
    ''' <value>A string.</value>
    ''' <remarks>Logname will include lognamebase (default path and .log) date.</remarks>
    ReadOnly Property FileName As String
        Get
            FileName = CatenateLogfileName()
        End Get
    End Property


    ''' <summary>Returns/sets the log-path.</summary>
    ''' <value>A string.</value>
    ''' <remarks>Must be set before anything else. Should be called for each new log-method call 
    ''' when used as a static class.</remarks>
    Property FilePath As String
        Get
            Return m_sLogDir
        End Get
        Set(ByVal Value As String)
            ' Nothing and "" leave the previous directory in place. Only one trailing separator is
            ' removed.
            If ((Value Is Nothing) OrElse (Value.Equals(String.Empty))) Then
                Exit Property
            End If
            m_sLogDir = Value
            If (m_sLogDir.EndsWith(Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) Then
                m_sLogDir = m_sLogDir.Remove(m_sLogDir.Length - 1, 1)
            End If
        End Set
    End Property

    ''' <summary>Returns/sets the base name of the logfile.</summary>
    ''' <value>A string without a directory separator.</value>
    ''' <remarks>Creates the logfile of the day with a header when it does not exist yet.</remarks>
    Property NameBody As String
        Get
            Return m_sLogNameBody
        End Get
        Set(ByVal Value As String)
            ' Nothing, "" and names containing a directory separator are ignored without notice.
            If (Value <> Nothing) AndAlso Not Value.Contains(Path.DirectorySeparatorChar) Then
                m_sLogNameBody = Value
                Dim sFileNamePath As String = CatenateLogfileName()
                ' An existing file of the day is only remembered. A new file is created and given
                ' a header.
                If File.Exists(sFileNamePath) Then
                    m_sLogFilePathName = sFileNamePath
                ElseIf OpenFileForWriting(sFileNamePath, FileMode.OpenOrCreate) Then
                    WriteLogHeader()
                    CloseFile()
                End If
                ' Recording today prevents the next WriteLine from adding a second header.
                m_dLastLogUpDate = DateTime.Today
            End If
        End Set
    End Property

    '  Opens the logfile and remembers its path-name.
    Private Function OpenFileForWriting(ByVal sFileNamePath As String, ByVal oMode As FileMode) As Boolean
        Try
            ' FileShare.Write lets other writers open the same file while this stream is open.
            m_oStream = New FileStream(sFileNamePath, oMode, FileAccess.Write, FileShare.Write)
            m_oStreamWriter = New StreamWriter(m_oStream)
            ' AutoFlush pushes each line to the stream so nothing waits in the writer buffer until
            ' Close.
            m_oStreamWriter.AutoFlush = True
            m_sLogFilePathName = sFileNamePath
            Return True
        Catch ex As ArgumentNullException
            Trace.WriteLine("Daylog:  EXCEPTION when opening log file for writing - " & sFileNamePath)
            Trace.WriteLine("         EXCEPTION:  " & ex.Message)
        Catch ex As ArgumentException
            Trace.WriteLine("Daylog:  EXCEPTION when opening log file for writing  - " & sFileNamePath)
            Trace.WriteLine("         EXCEPTION:  " & ex.Message)
        Catch ex As IOException
            Trace.WriteLine("Daylog:  EXCEPTION when opening log file for writing  - " & sFileNamePath)
            Trace.WriteLine("         EXCEPTION:  " & ex.Message)
        Catch ex As ObjectDisposedException
            Trace.WriteLine("Daylog:  EXCEPTION when opening log file for writing  - " & sFileNamePath)
            Trace.WriteLine("         EXCEPTION:  " & ex.Message)
        Catch ex As NotSupportedException
            Trace.WriteLine("Daylog:  EXCEPTION when opening log file for writing  - " & sFileNamePath)
            Trace.WriteLine("         EXCEPTION:  " & ex.Message)
        Catch ex As UnauthorizedAccessException
            Trace.WriteLine("Daylog:  EXCEPTION when opening log file for writing  - " & sFileNamePath)
            Trace.WriteLine("         EXCEPTION:  " & ex.Message)
        End Try
        Return False
    End Function

    Private Sub CloseFile()
        If Not (m_oStreamWriter Is Nothing) Then
            m_oStreamWriter.Close()
        End If
        If Not (m_oStream Is Nothing) Then
            m_oStream.Close()
        End If
    End Sub

    Property DaysToKeepFiles As Integer
        Get
            Return m_iDaysToKeep
        End Get
        Set(ByVal value As Integer)
            ' 0 is accepted and keeps only today's file. Negative values fall back to the default.
            If (value >= 0) Then
                m_iDaysToKeep = value
            Else
                m_iDaysToKeep = LOG_DAYS_TO_KEEP
            End If
        End Set
    End Property
    Private m_iDaysToKeep As Integer
    Private m_iMaxEntrySize As Integer
    Private m_dLastLogUpDate As DateTime
    Private m_bDebug As Boolean
    Private m_bDisableLogWriting As Boolean

    Sub WriteLine()
        WriteLine("")
    End Sub

    Sub WriteLine(ByVal sLogEntry As String)
        WriteLine(LOG_ENTRYTYPE.LOGBIT_INFO, sLogEntry)
    End Sub

    Sub WriteLine(ByVal lEntryType As LOG_ENTRYTYPE, ByVal sLogEntry As String)

        If (sLogEntry Is Nothing) Then
            sLogEntry = "-NULL-"
        End If

        If Me.m_bTraceOutPut Then
            ' The prefix and a space are always added, even when the prefix is empty. This runs
            ' before the disable check, so tracing continues while file logging is disabled.
            Trace.WriteLine(m_sTracePrefix & " " & sLogEntry)
        End If

        If (m_bDisableLogWriting) Then
            Exit Sub
        End If

        Try
            ' Enter is inside Try so the early Exit Sub below still releases the lock in Finally.
            ' Locking on this instance serializes writers that share it.
            Monitor.Enter(Me)
            ' With no base name set, the assembly's simple name is used: the text before the first
            ' comma of its full name. Setting NameBody also creates today's file with a header.
            If (Me.NameBody.Length = 0) Then
                Dim arrName As String() = Assembly.GetExecutingAssembly.ToString.Split(","c)
                If (arrName.Length = 0) Then 'Sanity check.
                    Exit Sub
                End If
                Me.NameBody = arrName(0)
            End If

            ' The last-write date starts at DateTime.MinValue, so the first entry of each instance
            ' appends a header, even to an existing file of the day. Old logs are then pruned.
            If (DateTime.Compare(DateTime.Today, m_dLastLogUpDate) <> 0) Then
                CloseFile()
                '  Date has changed, so we open the file of the day and write a header in it.
                If (OpenFileForWriting(CatenateLogfileName(), FileMode.Append)) Then
                    WriteLogHeader()
                    CloseFile()
                End If
                '  Delete old logfiles
                DeleteOldLogs(m_iDaysToKeep)
            End If
            ' Each entry reopens and closes the file, so no handle is held between entries. If
            ' opening fails, the entry is not written and only trace output reports it.
            If (OpenFileForWriting(m_sLogFilePathName, FileMode.Append)) Then
                ' CStr on an enum gives its number. Padding makes USER_ACTION "01" and INFO "12",
                ' so a line reads as time of day, the two-digit type, two spaces, then the text.
                Dim sLogType As String = CStr(lEntryType)
                sLogType = sLogType.PadLeft(2, "0"c)
                ' Error entries are never truncated. Other entries longer than 16384 characters
                ' are cut to that length and marked.
                If ((lEntryType <> LOG_ENTRYTYPE.LOGBIT_ERROR) AndAlso (sLogEntry.Length > m_iMaxEntrySize)) Then
                    sLogEntry = sLogEntry.Substring(0, m_iMaxEntrySize) & " [LOG ENTRTY TRUNCATED]"
                End If
                m_oStreamWriter.WriteLine(DateTime.Now.TimeOfDay.ToString & " " & sLogType & "  " & sLogEntry)
                m_dLastLogUpDate = DateTime.Today
                CloseFile()
            End If
        Finally
            ' A failed write leaves the file open; closing it here releases the handle.
            CloseFile()
            Monitor.Exit(Me)
        End Try
    End Sub

    Private Sub WriteLogHeader()
        ' No header is written while logging is disabled or before any file has been opened.
        If (m_bDisableLogWriting OrElse (m_oStreamWriter Is Nothing)) Then
            Exit Sub
        End If
        Dim sStr As String
        Dim oInternals As FileVersionInfo
        Dim oAssembly As Assembly = Assembly.GetExecutingAssembly
        ' The version shown is the file version of the assembly containing this class.
        oInternals = FileVersionInfo.GetVersionInfo(oAssembly.Location)
        sStr = String.Format("{0}.{1}.{2}.{3}", oInternals.FileMajorPart, oInternals.FileMinorPart, _
            oInternals.FileBuildPart, oInternals.FilePrivatePart)

        m_oStreamWriter.WriteLine()
        m_oStreamWriter.WriteLine("--------------------------------------------------------------------")
        m_oStreamWriter.WriteLine("  ")
        m_oStreamWriter.WriteLine("  PRIDELIO APPLICATION - EVENT LOG FILE")
        m_oStreamWriter.WriteLine("  File           " & m_oStream.Name)
        m_oStreamWriter.WriteLine("  ")
        m_oStreamWriter.WriteLine("  Created by     " & m_sLogNameBody)
        m_oStreamWriter.WriteLine("  Copyright      ©" & DateTime.Now.Year.ToString(CultureInfo.CurrentCulture) & _
            " PRIDELIO Corporation. All rights reserved.")
        m_oStreamWriter.WriteLine("  ")
        m_oStreamWriter.WriteLine("  ")
        m_oStreamWriter.WriteLine("  ")
        m_oStreamWriter.WriteLine("  Version        " & sStr)
        m_oStreamWriter.WriteLine("  Started        " & DateTime.Now.ToString(CultureInfo.CurrentCulture))
        m_oStreamWriter.WriteLine("  ")
        m_oStreamWriter.WriteLine("--------------------------------------------------------------------")
        m_oStreamWriter.WriteLine()
    End Sub

    Const ENVVAR_TEMP As String = "TEMP"
    Const ENVVAR_TMP As String = "TMP"
    Const LOG_FILE_EXTENSION As String = ".LOG"

End Class
