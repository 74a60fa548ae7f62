' Tests of clsDayLog. Trace.Listeners is shared by the whole process, so all tests stay in this
' one class and run one after another.
Public Class DayLogTests

    ''' <summary>
    ''' Each test gets its own new, empty folder under the temp path, so files from other tests or
    ''' earlier runs cannot match its checks. The Assert.Empty check in the missing-folder test
    ''' depends on the folder starting empty.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Builds the date part of a day file name in yyyyMMdd form with the invariant culture. A
    ''' daysBack of 0 gives today's stamp, as the GenerateLogFileName test expects.
    ''' </summary>
    Private Shared Function Stamp(ByVal daysBack As Integer) As String
        Return DateTime.Today.AddDays(-daysBack).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    ' Creates <name>_<today minus daysBack>.LOG in dir and returns its full path.
    Private Shared Function OldFile(ByVal dir As String, ByVal name As String, ByVal daysBack As Integer) As String
        ' Uses the same name_stamp.LOG pattern that clsDayLog gives its day files, so the pruning
        ' tests can plant files that look a given number of days old.
        Dim f As String = Path.Combine(dir, name & "_" & Stamp(daysBack) & ".LOG")
        File.WriteAllText(f, "old")
        Return f
    End Function

    ' The text after the time of day of each timed line of the file.
    Private Shared Function Entries(ByVal file As String) As List(Of String)
        ' Header lines start with two spaces and fail the time-of-day pattern, so only entries
        ' remain. Each kept text starts with a two-character type code and two spaces, for example
        ' "12  text".
        Return IO.File.ReadAllLines(file).
            Select(Function(l) Regex.Match(l, "^\d\d:\d\d:\d\d(\.\d+)? (.*)$", RegexOptions.Singleline)).
            Where(Function(m) m.Success).Select(Function(m) m.Groups(2).Value).ToList()
    End Function

    <Fact>
    Public Sub DefaultLogGoesToTempFolder()
        ' The temp-folder file is shared by every run on the same day and is never deleted. The
        ' Guid makes this run's entry unique to that file.
        Dim text As String = "default " & Guid.NewGuid().ToString()
        Using log As New clsDayLog()
            ' With no FilePath set, the folder is the temp path without its trailing separator.
            ' The file name body defaults to Daylog, as the path built below shows.
            Assert.Equal(Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar), log.FilePath)
            log.WriteLine(text)
        End Using
        Dim f As String = Path.Combine(Path.GetTempPath(), "Daylog_" & Stamp(0) & ".LOG")
        Assert.Contains("  Created by     Daylog", File.ReadAllLines(f))
        Assert.Contains("12  " & text, Entries(f))
    End Sub

    <Fact>
    Public Sub FolderAndNameCreateTheDayFileWithHeader()
        Dim dir As String = NewFolder()
        Dim f As String = Path.Combine(dir, "App_" & Stamp(0) & ".LOG")
        Using log As New clsDayLog()
            log.FilePath = dir
            log.NameBody = "App"
            Assert.Equal(f, log.FileName)
            ' The day file and its header exist as soon as both properties are set, before any
            ' entry is written.
            Dim lines As String() = File.ReadAllLines(f)
            Assert.Contains("  File           " & f, lines)
            Assert.Contains("  Created by     App", lines)
            Assert.Contains(lines, Function(l) l.StartsWith("  Version        "))
            Assert.Contains(lines, Function(l) l.StartsWith("  Started        "))

            ' Nothing, an empty string and a name holding a directory separator are all ignored,
            ' and the earlier values stay.
            log.NameBody = Nothing
            log.NameBody = ""
            log.NameBody = "a" & Path.DirectorySeparatorChar & "b"
            log.FilePath = Nothing
            log.FilePath = ""
            Assert.Equal("App", log.NameBody)
            Assert.Equal(dir, log.FilePath)
        End Using
        ' A second instance opened on the same day appends to the file. Assert.Single proves the
        ' header is written only once.
        Using again As New clsDayLog()
            again.FilePath = dir
            again.NameBody = "App"
        End Using
        Assert.Single(File.ReadAllLines(f), "  Created by     App")
    End Sub

    <Fact>
    Public Sub TypedEntries()
        Dim dir As String = NewFolder()
        Dim longText As New String("a"c, 16385)
        Dim longError As New String("e"c, 16385)
        Using log As New clsDayLog()
            log.FilePath = dir
            log.NameBody = "App"
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_USER_ACTION, "user")
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_WARNING, "warn")
            log.WriteLine()
            log.WriteLine(Nothing)
            log.WriteLine(longText)
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_ERROR, longError)
            ' The codes are 01 for user action, 11 for warning, 10 for error and 12 for a plain
            ' line. A Nothing message is logged as -NULL-. The plain 16385-character text is cut
            ' to 16384 characters plus a marker, while the error entry of the same length is kept
            ' whole.
            Assert.Equal(New String() {"01  user", "11  warn", "12  ", "12  -NULL-",
                                       "12  " & longText.Substring(0, 16384) & " [LOG ENTRTY TRUNCATED]",
                                       "10  " & longError}, Entries(log.FileName))
        End Using
    End Sub

    <Fact>
    Public Sub OldFilesArePrunedOnFirstEntryAndDispose()
        Dim dir As String = NewFolder()
        Dim kept As String = OldFile(dir, "Daylog", 2)
        Dim old As String = OldFile(dir, "Daylog", 3)
        Dim other As String = OldFile(dir, "Other", 30)
        Dim log As New clsDayLog()
        log.FilePath = dir
        ' With 2 days kept, the 2-day-old file survives. The 3-day-old file is gone after the
        ' first entry, and the 4-day-old file made afterwards is gone after Dispose, so pruning
        ' runs at both points. A file with another name body is never touched.
        log.DaysToKeepFiles = 2
        log.WriteLine("first")
        Assert.False(File.Exists(old))
        Dim older As String = OldFile(dir, "Daylog", 4)
        log.Dispose()
        Assert.False(File.Exists(older))
        Assert.True(File.Exists(kept))
        Assert.True(File.Exists(other))
        Dim notes As List(Of String) = Entries(log.FileName)
        Assert.Contains("--  Deleting old log " & old, notes)
        Assert.Contains("--  Deleting old log " & older, notes)
    End Sub

    <Fact>
    Public Sub DisabledWritingLeavesTheFileEmpty()
        Dim dir As String = NewFolder()
        Dim log As New clsDayLog()
        log.DisableLogWriting = True
        log.FilePath = dir
        log.NameBody = "App"
        log.WriteLine("hidden")
        log.Dispose()
        ' Writing was switched off before the path was set, so not even the header reaches the
        ' file.
        Assert.True(Not File.Exists(log.FileName) OrElse New FileInfo(log.FileName).Length = 0)
    End Sub

    <Fact>
    Public Sub EntriesGoToTraceWithPrefix()
        Dim dir As String = NewFolder()
        Dim output As New StringWriter()
        Dim listener As New TextWriterTraceListener(output)
        ' Trace.Listeners is global, so the listener is removed in Finally even if the test fails.
        ' It is flushed before its text is read.
        Trace.Listeners.Add(listener)
        Try
            Using log As New clsDayLog()
                log.FilePath = dir
                log.TraceOutput = True
                log.TraceOutputPrefix = "P"
                log.WriteLine("written")
                log.DisableLogWriting = True
                log.WriteLine("switched off")
            End Using
            listener.Flush()
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Dim lines As String() = output.ToString().Split(Environment.NewLine)
        Assert.Contains("P written", lines)
        ' Each entry reaches Trace as the prefix, a space and the text. This happens even after
        ' DisableLogWriting is set, so trace output does not depend on file writing.
        Assert.Contains("P switched off", lines)
    End Sub

    <Fact>
    Public Sub GenerateLogFileName()
        Assert.Equal("X_" & Stamp(0) & ".LOG", clsDayLog.GenerateLogFileName("X"))
    End Sub

    <Fact>
    Public Sub FilePath_MissingFolderOrDeniedFileWritesNothing_TrailingSeparatorDropped()
        Dim dir As String = NewFolder()
        Dim missing As String = Path.Combine(dir, "missing")
        Using log As New clsDayLog()
            ' The trailing separator is stripped. The missing folder is not created and no file
            ' appears anywhere.
            log.FilePath = missing & Path.DirectorySeparatorChar
            Assert.Equal(missing, log.FilePath)
            log.WriteLine("lost")
        End Using
        Assert.False(Directory.Exists(missing))
        Assert.Empty(Directory.GetFileSystemEntries(dir))
        ' A folder in place of the day file denies access to it, even to root.
        Directory.CreateDirectory(Path.Combine(dir, "App_" & Stamp(0) & ".LOG"))
        ' The file path is a folder, so writing fails. The test passes only if no exception
        ' escapes the constructor, WriteLine or Dispose.
        Using log As New clsDayLog()
            log.FilePath = dir
            log.NameBody = "App"
            log.WriteLine("denied")
        End Using
    End Sub

    <Fact>
    Public Sub DaysToKeepFiles_NegativeGivesTheDefaultOfFive()
        Dim dir As String = NewFolder()
        Dim fifth As String = OldFile(dir, "Daylog", 5)
        Dim sixth As String = OldFile(dir, "Daylog", 6)
        Using log As New clsDayLog()
            log.FilePath = dir
            log.DaysToKeepFiles = -3
            ' No entry is written, yet after Dispose the 6-day-old file is gone and the 5-day-old
            ' one stays, matching the default of 5 kept days.
            Assert.Equal(5, log.DaysToKeepFiles)
        End Using
        Assert.True(File.Exists(fifth))
        Assert.False(File.Exists(sixth))
    End Sub

End Class
