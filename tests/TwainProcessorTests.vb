Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xunit

' Each test feeds lines to one TwainProcessor as Main does. EZTwain's state is shared, so the
' tests of this one class run one at a time, each from exec Shutdown.
Public Class TwainProcessorTests
    ''' <summary>
    ''' One processor serves every test, so whatever a test leaves behind, in the processor or in
    ''' EZTwain's shared fields, is what the next test starts with; this is why each test begins
    ''' with Shutdown or OpenSession.
    ''' </summary>
    Private Shared ReadOnly Processor As New TwainProcessor

    ''' <summary>
    ''' ProcessInput answers on standard output, so the answer is captured by swapping Console.Out
    ''' for a StringWriter. The Finally restores the real writer even if the call throws. `more`
    ''' receives ProcessInput's result, which is False only after "exit", and TrimEnd drops the
    ''' trailing newline.
    ''' </summary>
    Private Shared Function Send(line As String, Optional ByRef more As Boolean = True) As String
        Dim written As New StringWriter
        Dim stdout As TextWriter = Console.Out
        Console.SetOut(written)
        Try
            more = Processor.ProcessInput(line)
        Finally
            Console.SetOut(stdout)
        End Try
        Return written.ToString.TrimEnd
    End Function

    ''' <summary>
    ''' A payload is the Base64 text of a BinaryFormatter stream, taken from the field after the tab
    ''' in an "ACK&lt;tab&gt;payload" answer.
    ''' </summary>
    Private Shared Function Decode(payload As String) As Object
        Using ms As New MemoryStream(Convert.FromBase64String(payload))
            Return New BinaryFormatter().Deserialize(ms)
        End Using
    End Function

    'The line exec NAME ARGS
    Private Shared Function Command(name As String, ParamArray args As Object()) As String
        ' With no arguments the line is a bare "exec NAME", as sent for State or LastErrorCode.
        ' Otherwise the whole Object() array is serialized and Base64-encoded, so each Args(i) on
        ' the processor side keeps its .NET type, such as Double for SetResolution.
        Dim line As String = "exec " & name
        If args.Length > 0 Then
            Using ms As New MemoryStream
                ' Call is needed because a Visual Basic statement cannot begin with New.
                Call New BinaryFormatter().Serialize(ms, args)
                line &= " " & Convert.ToBase64String(ms.ToArray)
            End Using
        End If
        Return line
    End Function

    'exec NAME ARGS, which must answer ACK; gives the payload
    Private Shared Function Exec(name As String, ParamArray args As Object()) As Object()
        ' The payload is an Object() array: element 0 is the call's result, and later elements
        ' carry extra data, such as the buffer Mgr writes into, which MgrGetsTheStatusOnly reads
        ' as status(1).
        Dim answer As String() = Send(Command(name, args)).Split(vbTab(0))
        Assert.Equal("ACK", answer(0))
        Return CType(Decode(answer(1)), Object())
    End Function

    Private Shared Function Ok(name As String, ParamArray args As Object()) As Boolean
        Return CBool(Exec(name, args)(0))
    End Function

    ''' <summary>
    ''' Checks both halves of a failure: the call answered False, and LastErrorCode then gives the
    ''' expected TWAIN condition code, for example 11 (sequence error) or 10 (bad value).
    ''' </summary>
    Private Shared Sub Rejected(code As Integer, name As String, ParamArray args As Object())
        Assert.False(Ok(name, args), name)
        Assert.Equal(code, Exec("LastErrorCode")(0))
    End Sub

    ''' <summary>
    ''' Shutdown returns EZTwain to state 1 and clears the last error. OpenSource with an empty name
    ''' then loads and opens the source manager itself and ends in state 4 with the default
    ''' capabilities.
    ''' </summary>
    Private Shared Sub OpenSession()
        Exec("Shutdown")
        Assert.True(Ok("OpenSource", ""))
    End Sub

    'Starts the built program, writes the lines and ends its input; gives what it wrote once it has ended
    Private Shared Function RunProgram(ParamArray lines As String()) As String
        ' The built program runs in its own mono process, so its EZTwain state starts fresh and is
        ' independent of the shared Processor. The path is quoted so that a directory containing
        ' spaces stays one argument.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Twain32.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using program As Process = Process.Start(start)
            ' Reading starts before any input is written, so the child cannot block on a full
            ' output pipe while the test is still writing to it.
            Dim output As Task(Of String) = program.StandardOutput.ReadToEndAsync
            For Each line As String In lines
                program.StandardInput.WriteLine(line)
            Next
            ' Closing standard input is the only end-of-input signal here; no "exit" line is sent.
            ' After the wait the exit code must be 0, and a process still running after 60 seconds
            ' is killed.
            program.StandardInput.Close()
            If Not program.WaitForExit(60000) Then program.Kill()
            Assert.Equal(0, program.ExitCode)
            Return output.Result.TrimEnd
        End Using
    End Function

    Private Shared Function Page(index As Object, format As Integer) As Bitmap
        ' The format numbers follow FILE_FORMATS in the EZTwain stub: 0 TIFF, 2 BMP, 4 JPEG, 7
        ' PNG.
        Return New Bitmap(New MemoryStream(CType(Exec("DIB_GetAsFormat", index, format)(0), Byte())))
    End Function

    <Fact>
    Public Sub HelpListsTheActionsAndTheCalls()
        Assert.Equal("ACK" & vbTab & "Exec Help Exit", Send("help"))
        Assert.Equal("ACK" & vbTab & "Exec Help Exit", Send("help help"))
        Dim calls As String() = Send("help exec").Split(vbTab(0))(1).Split(" "c)
        ' 51 equals the number of Args() call functions in TwainProcessor.FunctionCalls.vb, so
        ' adding or removing one there changes this count.
        Assert.Equal(51, calls.Length)
        Assert.Contains("SetWindowPosition", calls)
        Assert.Equal("NACK", Send("help exit"))
    End Sub

    <Fact>
    Public Sub ExitEndsTheLoopAndBadLinesAnswerNack()
        Dim more As Boolean
        Assert.Equal("NACK", Send("scan", more))
        Assert.True(more)
        Assert.IsType(Of EntryPointNotFoundException)(Decode(Send("exec NoSuchCall").Split(vbTab(0))(1))(0))
        ' With no argument text, Args is Nothing, and reading Args(0) throws
        ' NullReferenceException.
        Assert.IsType(Of NullReferenceException)(Decode(Send("exec SetResolution").Split(vbTab(0))(1))(0))
        ' "abc" is not valid Base64 text (three characters), so decoding the arguments throws
        ' FormatException before any call is made.
        Assert.IsType(Of FormatException)(Decode(Send("exec State abc").Split(vbTab(0))(1))(0))
        Assert.Equal("ACK", Send("exit", more))
        Assert.False(more)
    End Sub

    <Fact>
    Public Sub ProgramEndsWhenItsInputEndsWithoutExit()
        Assert.Equal("ACK" & vbTab & "Exec Help Exit", RunProgram("help"))
    End Sub

    <Fact>
    Public Sub SessionStepsFollowTwainStates()
        Exec("Shutdown")
        Assert.Equal(1, Exec("State")(0))
        ' From state 1, opening the manager skips the load step, so [Step](2, 3) fails with
        ' TWCC_SEQERROR.
        Rejected(11, "OpenSourceManager")
        Assert.True(Ok("LoadSourceManager") AndAlso Ok("OpenSourceManager"))
        Rejected(3, "OpenSource", "No Such Scanner")
        Assert.True(Ok("OpenSource", "Stand-in Scanner"))
        For Each [step] As String In {"EnableSource", "DisableSource", "CloseSource", "CloseSourceManager", "UnloadSourceManager"}
            Dim before As Integer = CInt(Exec("State")(0))
            Assert.True(Ok([step]), [step])
            ' Going through the loop, EnableSource moves 4 to 5, and each later step lowers the
            ' state by one: 5 to 4, 4 to 3, 3 to 2, then 2 to 1.
            Assert.Equal(If([step] = "EnableSource", 5, before - 1), Exec("State")(0))
        Next
        OpenSession()
        Assert.True(Ok("EnableSource"))
        ' CloseSource needs state 4 exactly; in state 5, Reset(2) instead walks down 5 to 4 to 3
        ' to 2.
        Rejected(11, "CloseSource")
        Assert.True(Ok("Reset", 2))
        Assert.Equal(2, Exec("State")(0))
    End Sub

    <Fact>
    Public Sub ScannerSettingsNeedAnOpenSourceAndASupportedValue()
        Exec("Shutdown")
        ' In state 1 the sequence check fails first, so even a valid resolution gives 11, not 10.
        Rejected(11, "SetResolution", 100.0)
        OpenSession()
        Rejected(10, "SetPixelType", 3)
        Assert.True(Ok("SetPixelType", 1))
        ' Pixel type 1 (gray) allows only bit depth 8, so 24 is rejected.
        Rejected(10, "SetBitDepth", 24)
        Assert.True(Ok("SetBitDepth", 8))
        Rejected(10, "SetPaperSize", 2)
        Assert.True(Ok("SetUnits", 1))
        ' With units in centimetres the value is multiplied by 2.54: 300 becomes 762 dpi, above
        ' the 600 maximum, while 200 becomes 508 dpi and is accepted.
        Rejected(10, "SetResolution", 300.0)
        Assert.True(Ok("SetResolution", 200.0))
        Rejected(10, "SetLightPath", True)
        ' &H101 holds an Integer (pixel type), so SetCapBool refuses it. &H1013 holds a Boolean
        ' and is accepted.
        Rejected(10, "SetCapBool", &H101, True)
        Assert.True(Ok("SetCapBool", &H1013, True))
        Assert.True(Ok("IsCapAvailable", &H1013))
        ' An unknown capability answers False without setting a condition code, which is why
        ' Rejected is not used here.
        Assert.False(Ok("IsCapAvailable", &H9999))
        Assert.True(Ok("EnableSource"))
        ' After EnableSource the state is 5, and SetCap requires exactly 4. GetDuplexSupport only
        ' needs state 4 or above, so it still answers.
        Rejected(11, "SetAutoBright", True)
        Assert.Equal(1, Exec("GetDuplexSupport")(0))
    End Sub

    <Fact>
    Public Sub AcquireOpensWhatIsNotOpenAndClosesItAgain()
        Exec("Shutdown")
        Exec("DisableParent", True)
        ' Acquire from state 1 opens and enables the source, takes one page, and then resets to
        ' the state the batch began in, which is 1. DisableParent is turned off again at once
        ' because later tests share it.
        Dim index As Object = Exec("Acquire")(0)
        Exec("DisableParent", False)
        Assert.Equal(1, Exec("State")(0))
        Using tiff As Bitmap = Page(index, 0)
            ' The default caps are US letter at 100 dpi, so 8.5 × 100 by 11 × 100 gives 850 × 1100
            ' pixels.
            Assert.Equal(New Size(850, 1100), tiff.Size)
            Assert.Equal(Color.White.ToArgb, tiff.GetPixel(425, 550).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub PagesFollowPaperResolutionAndFormat()
        OpenSession()
        ' 40 per centimetre becomes 101.6 dpi. On A4 that gives 21 / 2.54 × 101.6 = 840 by 29.7 /
        ' 2.54 × 101.6 = 1188 pixels. The batch began in state 4, so the state returns to 4.
        Assert.True(Ok("SetUnits", 1) AndAlso Ok("SetResolution", 40.0) AndAlso Ok("SetPaperSize", 1) AndAlso Ok("SetPixelType", 2))
        Dim index As Object = Exec("Acquire")(0)
        Assert.Equal(4, Exec("State")(0))
        Using png As Bitmap = Page(index, 7)
            Assert.Equal(New Size(840, 1188), png.Size)
        End Using
        Using jpeg As Bitmap = Page(index, 4)
            Assert.Equal(Imaging.ImageFormat.Jpeg, jpeg.RawFormat)
        End Using
        ' Format 5 is not in the stub's format table, so DIB_WriteToBuffer returns size 0 and
        ' DIB_GetAsFormat falls through to Ack(True) instead of returning bytes.
        Assert.Equal(True, Exec("DIB_GetAsFormat", index, 5)(0))
        Exec("DIB_Free", index)
        ' After DIB_Free, the same index is expected to answer True instead of file bytes.
        Assert.Equal(True, Exec("DIB_GetAsFormat", index, 2)(0))
        'A page made for longer than half a second: the watchdog lowers the pump meanwhile
        Dim answers As String() = RunProgram(Command("OpenSource", ""), Command("SetPixelType", 2), Command("SetPaperSize", 4),
                                             Command("SetResolution", 600.0), Command("Acquire")).Split(vbLf(0))
        Assert.Equal(1, Decode(answers(4).Split(vbTab(0))(1))(0))
    End Sub

    <Fact>
    Public Sub FeederBatchesEndWhenTheSheetsOrTheCountRunOut()
        ' The sheet count is read when the source opens, so it must be set before OpenSession.
        ' Multi-transfer keeps a batch open between pages.
        Environment.SetEnvironmentVariable("EZTWAIN_FEEDER_SHEETS", "2")
        Exec("SetMultiTransfer", True)
        Try
            OpenSession()
            Assert.True(Ok("SelectFeeder", True) AndAlso Ok("EnableDuplex", True) AndAlso Ok("IsFeederLoaded"))
            ' Two duplex sheets give 2 × 2 = 4 pending pages, so IsDone turns True only after the
            ' fourth. The batch then closes back to state 4, where it began.
            For pages As Integer = 1 To 4
                Assert.NotEqual(0, Exec("Acquire")(0))
                Assert.Equal(pages = 4, Ok("IsDone"))
            Next
            Assert.Equal(4, Exec("State")(0))
            Assert.False(Ok("IsFeederLoaded"))
            ' No sheets are left, so mPending is 0 and Acquire fails with TWCC_NOMEDIA, 29.
            Assert.Equal(0, Exec("Acquire")(0))
            Assert.Equal(29, Exec("LastErrorCode")(0))

            OpenSession()
            ' An XferCount of 1 limits the batch to Min(2, 1) = 1 page, so it ends after one sheet
            ' and the other sheet is still loaded.
            Assert.True(Ok("SelectFeeder", True) AndAlso Ok("SetXferCount", 1))
            Exec("Acquire")
            Assert.True(Ok("IsDone") AndAlso Ok("IsFeederLoaded"))

            OpenSession()
            Assert.True(Ok("SelectFeeder", True))
            ' The caps were reset, so duplex is off and 2 pages are pending. After the first page,
            ' multi-transfer keeps the state at 6.
            Exec("Acquire")
            Assert.Equal(6, Exec("State")(0))
            ' EndXfer takes the second page, which empties the batch. EndBatch(5) then leaves
            ' state 5, not the state the batch began in, so AbortAllPendingXfers, which needs
            ' state 6, is rejected.
            Assert.True(Ok("EndXfer"))
            Assert.True(Ok("IsDone"))
            Assert.Equal(5, Exec("State")(0))
            Rejected(11, "AbortAllPendingXfers")
        Finally
            ' Both settings are shared by every later test, so they are restored even if an
            ' assertion fails.
            Exec("SetMultiTransfer", False)
            Environment.SetEnvironmentVariable("EZTWAIN_FEEDER_SHEETS", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub MgrGetsTheStatusOnly()
        Exec("Shutdown")
        Rejected(11, "Mgr", 1, 8, 1, New Byte(3) {})
        Assert.True(Ok("LoadSourceManager") AndAlso Ok("OpenSourceManager"))
        Rejected(3, "OpenSource", "No Such Scanner")
        ' The failed OpenSource left condition code 3. It is written as a 16-bit value, so on a
        ' little-endian machine the 4-byte buffer comes back as 3, 0, 0, 0.
        Dim status As Object() = Exec("Mgr", 1, 8, 1, New Byte(3) {})
        Assert.Equal(True, status(0))
        Assert.Equal(New Byte() {3, 0, 0, 0}, CType(status(1), Byte()))
        ' Message 2 is not the status request the stub answers, so it fails with TWCC_BADPROTOCOL,
        ' 9.
        Rejected(9, "Mgr", 1, 8, 2, New Byte(3) {})
    End Sub

    <Fact>
    Public Sub ErrorsAreReportedAndLogged()
        Dim folder As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
        Dim errors As New StringWriter
        Dim stderr As TextWriter = Console.Error
        Console.SetError(errors)
        Try
            Exec("Shutdown")
            Exec("SetAppTitle", "Tester")
            ' The folder does not exist yet, so SetLogFolder fails with 10.
            Rejected(10, "SetLogFolder", folder)
            Directory.CreateDirectory(folder)
            Assert.True(Ok("SetLogFolder", folder))
            Exec("LogFile", 1)
            Rejected(11, "CloseSource")
            ' With logging on, two lines are written: the CloseSource sequence error and the
            ' "page:" line from Acquire. Acquire sets no new code, so the last error is still 11.
            Exec("Acquire")
            Exec("LogFile", 0)
            Exec("ReportLastError", "scan failed")
            Exec("SuppressErrorMessages", True)
            Exec("ReportLastError", "not shown")
            ' SuppressErrorMessages returns the former setting, True, which is why Ok passes here.
            Assert.True(Ok("SuppressErrorMessages", False))
        Finally
            Console.SetError(stderr)
        End Try
        Assert.Equal("Tester: scan failed (TWAIN condition code 11)", errors.ToString.Trim)
        ' Only the two lines logged while logging was on should be in the folder, summed over
        ' whatever files it holds.
        Assert.Equal(2, Directory.GetFiles(folder).Sum(Function(f) File.ReadAllLines(f).Length))
        Directory.Delete(folder, True)
    End Sub

End Class
