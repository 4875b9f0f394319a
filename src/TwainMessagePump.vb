Imports System.Runtime.InteropServices
Public Class TwainMessagePump
    Inherits Form
    ''' <summary>
    ''' Number of milliseconds this form has been executing.
    ''' </summary>
    Private mExecutionTime As Long

    ''' <summary>
    ''' Specifies whether a call is executing. While true, each message that TWAIN
    ''' handles restarts the execution time.
    ''' </summary>
    Private mExecuting As Boolean

    Private Const WM_CLOSE As Integer = &H10
    ''' <summary>
    ''' Milliseconds counted by the watchdog; DefWndProc zeroes this on each message the hook handles while
    ''' executing, so it measures idle time.
    ''' </summary>
    Public Property ExecutionTime As Long
        Get
            Return mExecutionTime
        End Get
        Set(value As Long)
            mExecutionTime = value
        End Set
    End Property

    Public Property Executing As Boolean
        Get
            Return mExecuting
        End Get
        Set(value As Boolean)
            ' Any assignment, true or false, also restarts the count at zero.
            mExecuting = value

            'Reset the execution time to zero
            mExecutionTime = 0
        End Set
    End Property

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand,
        Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)>
    Protected Overrides Sub DefWndProc(ByRef m As Message)
        Dim ptrMessage As IntPtr = IntPtr.Zero
        Dim TwainMessage As Boolean = False

        ' Messages reach the native hook only when the library reports state 2 or higher;
        ' otherwise only default processing runs.
        If EZTwain.State() >= 2 Then
            Try
                'Allocate a global memory pointer
                ptrMessage = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Message)))

                'Copy the current message structure to the newly allocated pointer location
                Marshal.StructureToPtr(m, ptrMessage, True)

                'Note whether TWAIN processed the message
                TwainMessage = (TwainWndProc(ptrMessage) <> 0)

            Catch exc As Exception
                'Ignore the exception
                TwainMessage = False

            Finally

                'If the pointer was allocated then clear it.
                If Not ptrMessage = IntPtr.Zero Then
                    ' Freed in Finally so the unmanaged copy is released even when the hook
                    ' throws.
                    Marshal.FreeHGlobal(ptrMessage)
                    ptrMessage = IntPtr.Zero
                End If

            End Try
        End If

        MyBase.DefWndProc(m)

        'If TWAIN did process the message and the form is executing then
        'reset the execution time to 0 (still running).
        If (TwainMessage = True) AndAlso (mExecuting = True) Then
            mExecutionTime = 0
        End If

    End Sub


    <DllImport("Eztwain4.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, EntryPoint:="TWAIN_MessageHook")>
    Private Shared Function TwainWndProc(ByVal hMessage As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Override WndProc to sense a close message by checking for WM_CLOSE message.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If (m.Msg = WM_CLOSE) Then
            Try
            Catch exc As Exception
                'Ignore, app is in process of closing
            End Try
        End If

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' The form exists only to receive window messages, so it has no border, zero size and starts
    ''' hidden.
    ''' </summary>
    Public Sub New()
        FormBorderStyle = FormBorderStyle.None

        'Make the window size zero to make it invisible
        Width = 0
        Height = 0
        Visible = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' Set's visible to True, brings to front (within application space) then 
    ''' immediately invokes this form's Focus() to set focus to it.
    ''' </summary>
    Public Overloads Sub BringToFront()
        ' Shown and restored to normal before Focus, which fails on a hidden form.
        Visible = True
        WindowState = FormWindowState.Normal
        MyBase.BringToFront()
        Focus()
    End Sub

    Public Overloads Sub SendToBack()
        Visible = False
    End Sub
End Class
