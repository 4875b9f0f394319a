Option Explicit On

Imports System
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class TwainProcessor

#Region "Constants"
    'This is a pattern to match for commands
    Private Class Patterns
        Public Const cmd As String = "(\S+)"
    End Class
    'Action, the first parameter of any command
    Private Enum Actions
        Exec
        Help
        [Exit]
    End Enum
    'Response type
    Private Enum Response
        ACK
        NACK
    End Enum
    'Functions available
    Private Enum FunctionCalls
        AbortAllPendingXfers
        Acquire
        CloseSource
        CloseSourceManager
        DIB_Free
        DIB_GetAsFormat
        DisableParent
        DisableSource
        EnableSource
        EnableDuplex
        EndMultipageFile
        EndXfer
        GetDuplexSupport
        IsCapAvailable
        IsDone
        IsFeederLoaded
        LastErrorCode
        LoadSourceManager
        LogFile
        Mgr
        OpenSource
        OpenSourceManager
        ReportLastError
        Reset
        SelectFeeder
        SetApplicationKey
        SetAppTitle
        SetAutoBright
        SetAutoCrop
        SetAutoDeskew
        SetAutoFeed
        SetAutoScan
        SetBitDepth
        SetCapBool
        SetHideUI
        SetIndicators
        SetJpegQuality
        SetLightPath
        SetLogFolder
        SetMultiTransfer
        SetPaperSize
        SetPixelType
        SetResolution
        SetUnits
        SetWindowPosition
        SetXferCount
        Shutdown
        State
        SuppressErrorMessages
        UnloadSourceManager
        UniversalLicense
    End Enum
    'TWAIN operations typically require a response, either success or failure
    Private Delegate Function TwainDelegate(Args As Object()) As Boolean

    'Null index into DIB data
    Private Const NULL_INDEX As Integer = 0
    'The length of time a typical API call should take. If executions do not
    'complete within this time span it's probably time to exit the processor.
    Private Const DEFAULT_TIME_OUT As Integer = 7000
    Private Const ACQUIRE_TIME_OUT As Integer = 103000
    Private Const ACQUIRE_FINISHED_WAIT As Integer = 250
    Private Const WATCH_WAIT As Integer = 250
#End Region

#Region "Variables"
    'Function call dictionary
    Private mFunctionCall As Dictionary(Of Integer, TwainDelegate)
    'DIB data store
    Private mDIB As Dictionary(Of Integer, Byte())
    'Feeder selected
    Private mFeederSelected As Boolean = False
    'Pixel type
    Private mPixelType As Integer = 0
#End Region

#Region "Procedures"
    'Standard processor
    Public Sub New()
        'Connect processor routines
        mFunctionCall = New Dictionary(Of Integer, TwainDelegate)
        mFunctionCall.Add(FunctionCalls.AbortAllPendingXfers, New TwainDelegate(AddressOf AbortAllPendingXfers))
        mFunctionCall.Add(FunctionCalls.Acquire, New TwainDelegate(AddressOf Acquire))
        mFunctionCall.Add(FunctionCalls.CloseSource, New TwainDelegate(AddressOf CloseSource))
        mFunctionCall.Add(FunctionCalls.CloseSourceManager, New TwainDelegate(AddressOf CloseSourceManager))
        mFunctionCall.Add(FunctionCalls.DIB_Free, New TwainDelegate(AddressOf DIB_Free))
        mFunctionCall.Add(FunctionCalls.DIB_GetAsFormat, New TwainDelegate(AddressOf DIB_GetAsFormat))
        mFunctionCall.Add(FunctionCalls.DisableParent, New TwainDelegate(AddressOf DisableParent))
        mFunctionCall.Add(FunctionCalls.DisableSource, New TwainDelegate(AddressOf DisableSource))
        mFunctionCall.Add(FunctionCalls.EnableSource, New TwainDelegate(AddressOf EnableSource))
        mFunctionCall.Add(FunctionCalls.EnableDuplex, New TwainDelegate(AddressOf EnableDuplex))
        mFunctionCall.Add(FunctionCalls.EndMultipageFile, New TwainDelegate(AddressOf EndMultipageFile))
        mFunctionCall.Add(FunctionCalls.EndXfer, New TwainDelegate(AddressOf EndXfer))
        mFunctionCall.Add(FunctionCalls.GetDuplexSupport, New TwainDelegate(AddressOf GetDuplexSupport))
        mFunctionCall.Add(FunctionCalls.IsCapAvailable, New TwainDelegate(AddressOf IsCapAvailable))
        mFunctionCall.Add(FunctionCalls.IsDone, New TwainDelegate(AddressOf IsDone))
        mFunctionCall.Add(FunctionCalls.IsFeederLoaded, New TwainDelegate(AddressOf IsFeederLoaded))
        mFunctionCall.Add(FunctionCalls.LastErrorCode, New TwainDelegate(AddressOf LastErrorCode))
        mFunctionCall.Add(FunctionCalls.LoadSourceManager, New TwainDelegate(AddressOf LoadSourceManager))
        mFunctionCall.Add(FunctionCalls.LogFile, New TwainDelegate(AddressOf LogFile))
        mFunctionCall.Add(FunctionCalls.Mgr, New TwainDelegate(AddressOf Mgr))
        mFunctionCall.Add(FunctionCalls.OpenSource, New TwainDelegate(AddressOf OpenSource))
        mFunctionCall.Add(FunctionCalls.OpenSourceManager, New TwainDelegate(AddressOf OpenSourceManager))
        mFunctionCall.Add(FunctionCalls.ReportLastError, New TwainDelegate(AddressOf ReportLastError))
        mFunctionCall.Add(FunctionCalls.Reset, New TwainDelegate(AddressOf Reset))
        mFunctionCall.Add(FunctionCalls.SelectFeeder, New TwainDelegate(AddressOf SelectFeeder))
        mFunctionCall.Add(FunctionCalls.SetApplicationKey, New TwainDelegate(AddressOf SetApplicationKey))
        mFunctionCall.Add(FunctionCalls.SetAppTitle, New TwainDelegate(AddressOf SetAppTitle))
        mFunctionCall.Add(FunctionCalls.SetAutoBright, New TwainDelegate(AddressOf SetAutoBright))
        mFunctionCall.Add(FunctionCalls.SetAutoCrop, New TwainDelegate(AddressOf SetAutoCrop))
        mFunctionCall.Add(FunctionCalls.SetAutoDeskew, New TwainDelegate(AddressOf SetAutoDeskew))
        mFunctionCall.Add(FunctionCalls.SetAutoFeed, New TwainDelegate(AddressOf SetAutoFeed))
        mFunctionCall.Add(FunctionCalls.SetAutoScan, New TwainDelegate(AddressOf SetAutoScan))
        mFunctionCall.Add(FunctionCalls.SetBitDepth, New TwainDelegate(AddressOf SetBitDepth))
        mFunctionCall.Add(FunctionCalls.SetCapBool, New TwainDelegate(AddressOf SetCapBool))
        mFunctionCall.Add(FunctionCalls.SetHideUI, New TwainDelegate(AddressOf SetHideUI))
        mFunctionCall.Add(FunctionCalls.SetIndicators, New TwainDelegate(AddressOf SetIndicators))
        mFunctionCall.Add(FunctionCalls.SetJpegQuality, New TwainDelegate(AddressOf SetJpegQuality))
        mFunctionCall.Add(FunctionCalls.SetLightPath, New TwainDelegate(AddressOf SetLightPath))
        mFunctionCall.Add(FunctionCalls.SetLogFolder, New TwainDelegate(AddressOf SetLogFolder))
        mFunctionCall.Add(FunctionCalls.SetMultiTransfer, New TwainDelegate(AddressOf SetMultiTransfer))
        mFunctionCall.Add(FunctionCalls.SetPaperSize, New TwainDelegate(AddressOf SetPaperSize))
        mFunctionCall.Add(FunctionCalls.SetPixelType, New TwainDelegate(AddressOf SetPixelType))
        mFunctionCall.Add(FunctionCalls.SetResolution, New TwainDelegate(AddressOf SetResolution))
        mFunctionCall.Add(FunctionCalls.SetUnits, New TwainDelegate(AddressOf SetUnits))
        mFunctionCall.Add(FunctionCalls.SetWindowPosition, New TwainDelegate(AddressOf SetWindowPosition))
        mFunctionCall.Add(FunctionCalls.SetXferCount, New TwainDelegate(AddressOf SetXferCount))
        mFunctionCall.Add(FunctionCalls.Shutdown, New TwainDelegate(AddressOf Shutdown))
        mFunctionCall.Add(FunctionCalls.State, New TwainDelegate(AddressOf State))
        mFunctionCall.Add(FunctionCalls.SuppressErrorMessages, New TwainDelegate(AddressOf SuppressErrorMessages))
        mFunctionCall.Add(FunctionCalls.UniversalLicense, New TwainDelegate(AddressOf UniversalLicense))
        mFunctionCall.Add(FunctionCalls.UnloadSourceManager, New TwainDelegate(AddressOf UnloadSourceManager))
        'Instantiate the DIB store and prepare it for initial use
        mDIB = New Dictionary(Of Integer, Byte())
        mDIB.Add(NULL_INDEX, Nothing)
        'Create the message pump
        mPump = New TwainMessagePump
        'Provides a calling window for TWAIN
        mPump.Show()
        mPump.Hide()
    End Sub
    'Acknowledgement
    Private Shared Function Ack(ParamArray Value As Object()) As Boolean
        If Value Is Nothing OrElse Value.Length = 0 Then
            Console.WriteLine([Enum].GetName(GetType(Response), Response.ACK))
        ElseIf Value.Length > 0 Then
            Console.WriteLine([Enum].GetName(GetType(Response), Response.ACK) & vbTab & BinarySerialize(Value))
        End If
        Return True
    End Function
    'Add a DIB representation
    Private Function AddDIB(hDIB As IntPtr) As Integer
        Dim idx As Integer = mDIB.Count
        'Stored as file format 0 (TIFF), which DIB_GetAsFormat gives back as stored
        Dim fmt As Integer = 0
        If hDIB <> IntPtr.Zero Then
            Dim sz As Integer = CInt(EZTwain.DIB_WriteToBuffer(hDIB, fmt, Nothing, 0))
            If sz > 0 Then
                Dim buffer(0 To sz - 1) As Byte
                EZTwain.DIB_WriteToBuffer(hDIB, fmt, buffer(0), sz)
                mDIB.Add(idx, buffer)
            Else
                idx = NULL_INDEX
            End If
        Else
            idx = NULL_INDEX
        End If
        Return idx
    End Function
    'Deserialize an object
    Private Shared Function BinaryDeserialize(value As String) As Object
        Dim bf As BinaryFormatter = Nothing
        Try
            'Create the formatter
            bf = New BinaryFormatter
            'We'll deserialize from a buffer
            Using ms As MemoryStream = New MemoryStream(Convert.FromBase64String(value))
                Return bf.Deserialize(ms)
            End Using
        Finally
            bf = Nothing
        End Try
    End Function
    'Serialize an object
    Private Shared Function BinarySerialize(ParamArray value As Object()) As String
        Dim bf As BinaryFormatter = Nothing
        Try
            'Create the formatter
            bf = New BinaryFormatter
            'We'll serialize into a buffer
            Using ms As MemoryStream = New MemoryStream
                'Do it
                bf.Serialize(ms, value)
                'Seek to the beginning and save the data
                ms.Position = 0
                Return Convert.ToBase64String(ms.ToArray)
            End Using
        Finally
            bf = Nothing
        End Try
    End Function
    'Execute functions. How interesting.
    Private Function ExecuteCall(CallName As FunctionCalls, ParamArray Args As Object()) As Boolean
        'SafeTrap
        Try
            'See if the call exists
            If mFunctionCall.ContainsKey(CallName) Then
                Dim waitFor As Integer = DEFAULT_TIME_OUT
                'Make sure execution is flagged
                mPump.ExecutionTime = 0
                mPump.Executing = True
                If CallName = FunctionCalls.Acquire Then
                    'Bring the pump to the front
                    mPump.BringToFront()
                    'Process refresh, allowing the window to render properly
                    Application.DoEvents()
                    'Add to the wait if acquire
                    waitFor += ACQUIRE_TIME_OUT + ACQUIRE_FINISHED_WAIT
                End If
                'Create a TWAIN watch dog timer object
                Dim watchThread As Thread = Nothing
                Dim threadStatus As Boolean = False
                'SafeTrap
                Try
                    'Start the watch dog, using the message pump and join time as arguments
                    watchThread = New Thread(New ParameterizedThreadStart(AddressOf WatchExecuteCall))
                    watchThread.Start(New Object() {mPump, waitFor})
                    'Execute the function and get the status
                    threadStatus = mFunctionCall(CallName)(Args)
                Finally
                    'Wrap the execution time flag in a finally clause
                    mPump.Executing = False
                    'Cleanup the thread
                    If watchThread IsNot Nothing Then
                        Try
                            watchThread.Abort()
                        Catch ex As Exception

                        End Try
                    End If
                End Try
                'Return the function status
                Return threadStatus
            Else
                Return NAck(New NotImplementedException("Function call " & [Enum].GetName(GetType(FunctionCalls), CallName) & " is not implemented."))
            End If
        Catch ex As Exception
            Return NAck(ex)
        End Try
    End Function
    '"Watch dog" timer that ensures the TWAIN message pump
    'has not died, entered an infinite loop for whatever reason,
    'or is otherwise just blocked
    Private Shared Sub WatchExecuteCall(args As Object())
        'Extract the objects
        Dim pump As TwainMessagePump = CType(args(0), TwainMessagePump)
        Dim joinTime As Long = CType(args(1), Long)
        'Enter a wait loop
        Do
            'Wait a bit
            System.Threading.Thread.Sleep(WATCH_WAIT)
            pump.ExecutionTime += WATCH_WAIT
            If pump.Visible AndAlso pump.ExecutionTime >= ACQUIRE_FINISHED_WAIT * 2 Then
                'Lower the window, on the pump's own thread
                pump.BeginInvoke(New MethodInvoker(Sub() pump.Visible = False))
            End If
        Loop Until pump.ExecutionTime > joinTime
        'We've realized we are still being blocked, see if we are not pumping messages
        If pump.Executing AndAlso EZTwain.Blocked Then
            NAck(New TimeoutException("The function call has timed out."))
            'Ensure that all EZ-Twain instances are flushed
            System.Threading.Thread.Sleep(1000)
            'We can't wait forever, leave prematurely
            End
        End If
    End Sub
    'Get a DIB data
    Private Function GetDIB(index As Integer) As IntPtr
        If 0 <= index AndAlso index < mDIB.Count Then
            If mDIB(index) IsNot Nothing Then
                Return EZTwain.DIB_LoadFromBuffer(mDIB(index)(0), mDIB(index).Length)
            Else
                Return IntPtr.Zero
            End If
        Else
            Return IntPtr.Zero
        End If
    End Function
    'No acknowledgement
    Private Shared Function NAck(Optional ex As Exception = Nothing) As Boolean
        If ex Is Nothing Then
            Console.WriteLine([Enum].GetName(GetType(Response), Response.NACK))
        ElseIf ex IsNot Nothing Then
            Console.WriteLine([Enum].GetName(GetType(Response), Response.NACK) & vbTab & BinarySerialize(ex))
        End If
        Return True
    End Function
    'Execute TWAIN calls
    Private Function CallFunction(s() As String) As Boolean
        Dim callName As String = Nothing
        Dim callIndex As Integer = Integer.MinValue
        Dim callArgSerial As String = Nothing
        Dim callArgs() As Object = Nothing
        'Extract the call name
        If s IsNot Nothing AndAlso s.Count > 1 Then
            callName = (String.Empty & s(1)).Trim
            'Try to convert it to a numeric type
            Try
                callIndex = CInt([Enum].Parse(GetType(FunctionCalls), callName, True))
            Catch ex As Exception
                callIndex = Integer.MinValue
            End Try
        End If
        If callIndex = Integer.MinValue Then
            'An invalid function call name was specified
            If callName Is Nothing OrElse callName.Length = 0 Then
                'No call name was specified
                Return NAck(New EntryPointNotFoundException("Function name was not specified."))
            Else
                'An invalid call name was specified
                Return NAck(New EntryPointNotFoundException("Function call " & callName & " does not exist."))
            End If
        End If
        'Extract the arguments, if any
        If s IsNot Nothing AndAlso s.Count > 2 Then
            callArgSerial = (String.Empty & s(2)).Trim
            If callArgSerial IsNot Nothing AndAlso callArgSerial.Length > 0 Then
                'Deserialize and execute the function, returning the result
                Try
                    callArgs = CType(BinaryDeserialize(callArgSerial), Object())
                Catch ex As Exception
                    Return NAck(ex)
                End Try
            End If
        End If
        Return ExecuteCall(CType(callIndex, FunctionCalls), callArgs)
    End Function
    'Starting point for processing input
    Public Function ProcessInput(ByVal input As String) As Boolean
        Dim s() As String = ParseInput(input)
        If s IsNot Nothing AndAlso s.Count > 0 Then
            Dim action As String = (String.Empty & s(0)).ToLower
            Dim actionValue As Integer = Integer.MinValue
            'See if this is a valid action
            Try
                actionValue = CInt([Enum].Parse(GetType(Actions), action, True))
            Catch ex As Exception
                actionValue = Integer.MinValue
            End Try
            If [Enum].IsDefined(GetType(Actions), actionValue) Then
                Select Case CType(actionValue, Actions)
                    Case Actions.Exec : Return CallFunction(s)
                    Case Actions.Help : Return ShowHelp(If(s.Count > 1, s(1), String.Empty))
                    Case Actions.Exit : Return ExitProcess()
                    Case Else : Return NAck(Nothing)
                End Select
            Else
                Return NAck(Nothing)
            End If
        Else
            Return NAck(Nothing)
        End If
    End Function
    'Exit
    Private Function ExitProcess() As Boolean
        Console.WriteLine([Enum].GetName(GetType(Response), Response.ACK))
        Return False
    End Function
    'Extract a list of a given enumeration
    Private Function GetHelpList(enumeration As Type) As Boolean
        Dim lst As Array = [Enum].GetNames(enumeration)
        Dim hList As String = String.Empty
        For Each anAction As String In lst
            If hList.Length > 0 Then hList &= " "
            hList &= anAction
        Next
        Console.WriteLine([Enum].GetName(GetType(Response), Response.ACK) & vbTab & hList)
        Return True
    End Function
    'Show help
    Private Function ShowHelp(ByVal Token As String) As Boolean
        'Wrap SafeTrap
        Try
            Token = (String.Empty & Token).Trim.ToLower
            Dim actionValue As Integer = Integer.MinValue
            'See if this is a valid action
            Try
                actionValue = CInt([Enum].Parse(GetType(Actions), Token, True))
            Catch ex As Exception
                actionValue = Integer.MinValue
            End Try
            If String.IsNullOrEmpty(Token) OrElse actionValue = Actions.Help Then
                Return GetHelpList(GetType(Actions))
            End If
            If actionValue = Actions.Exec Then
                Return GetHelpList(GetType(FunctionCalls))
            End If
            Return NAck(Nothing)
        Catch ex As Exception
            Return NAck(ex)
        End Try
    End Function
    'Parse input into individual elements
    Private Function ParseInput(ByVal input As String) As String()

        input = (String.Empty & input).Trim
        Dim matches As MatchCollection = Regex.Matches(input, Patterns.cmd)
        Dim s(-1) As String
        For Each m As Match In matches
            If m.Value.Length > 0 Then
                ReDim Preserve s(0 To s.Length)
                s(s.Length - 1) = m.Value
            End If
        Next
        Return s

    End Function
#End Region

End Class
