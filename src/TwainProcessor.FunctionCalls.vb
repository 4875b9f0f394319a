Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class TwainProcessor

#Region " Variables "
    'Message pump, used in acquisition
    Private WithEvents mPump As TwainMessagePump
#End Region

#Region " Procedures "
    'Abort all pending transfers
    Private Function AbortAllPendingXfers(Args() As Object) As Boolean
        'Failure is certainly an option
        Return Ack(EZTwain.AbortAllPendingXfers)
    End Function
    'Acquire an image
    Private Function Acquire(Args() As Object) As Boolean
        Dim img As IntPtr = IntPtr.Zero
        'Wrap in a SafeTrap
        Try
            'Show the message pump
            Try
                'Bring the pump to focus
                mPump.BringToFront()
                'Acquire an image
                img = EZTwain.Acquire(mPump.Handle)
            Finally
                'Push the pump to send dialogs to the background
                mPump.SendToBack()
            End Try
            'This is a pickle...
            'Require time for TWAIN to switch to the feeder and allow the main thread to catch up
            If Not mFeederSelected Then
                'Process application messages, allowing the TWAIN Dialog to blur
                Application.DoEvents()
                'And sleep long enough for the main to fully render
                System.Threading.Thread.Sleep(ACQUIRE_FINISHED_WAIT)
            End If
            Return Ack(AddDIB(img))
        Finally
            If img <> IntPtr.Zero Then EZTwain.DIB_Free(img)
        End Try
    End Function
    'Close source
    Private Function CloseSource(Args() As Object) As Boolean
        Return Ack(EZTwain.CloseSource)
    End Function
    'Close source manager
    Private Function CloseSourceManager(Args() As Object) As Boolean
        Return Ack(EZTwain.CloseSourceManager(mPump.Handle))
    End Function
    'Release a DIB
    Private Function DIB_Free(Args() As Object) As Boolean
        Dim index As Integer = CInt(Args(0))
        If 0 <= index AndAlso index < mDIB.Count Then
            'Lose the reference and free the memory
            mDIB(index) = Nothing
        End If
        Return Ack(True)
    End Function
    'Extract a DIB data in a given file
    Private Function DIB_GetAsFormat(Args() As Object) As Boolean
        Dim index As Integer = CInt(Args(0))
        Dim fmt As Integer = CInt(Args(1))
        Dim hDIB As IntPtr = IntPtr.Zero
        Try
            If fmt = 0 Then
                If 0 <= index AndAlso index < mDIB.Count Then
                    'Return the buffer data
                    Return Ack(mDIB(index))
                End If
            Else
                hDIB = GetDIB(index)
                If hDIB <> IntPtr.Zero Then
                    Dim sz As Integer = CInt(EZTwain.DIB_WriteToBuffer(hDIB, fmt, Nothing, 0))
                    If sz > 0 Then
                        Dim buffer(0 To sz - 1) As Byte
                        EZTwain.DIB_WriteToBuffer(hDIB, fmt, buffer(0), sz)
                        Return Ack(buffer)
                    End If
                End If
            End If
        Catch ex As Exception
            Return NAck(ex)
        Finally
            If hDIB <> IntPtr.Zero Then EZTwain.DIB_Free(hDIB)
        End Try
        Return Ack(True)

    End Function
    'Set disabled
    Private Function DisableParent(Args() As Object) As Boolean
        EZTwain.DisableParent(CBool(Args(0)))
        Return Ack(True)
    End Function
    'Disable the source
    Private Function DisableSource(Args() As Object) As Boolean
        Return Ack(EZTwain.DisableSource())
    End Function
    'Enable the source
    Private Function EnableSource(Args() As Object) As Boolean
        Return Ack(EZTwain.EnableSource(mPump.Handle))
    End Function
    'Enable duplex
    Private Function EnableDuplex(Args() As Object) As Boolean
        Return Ack(EZTwain.EnableDuplex(CBool(Args(0))))
    End Function
    'End multipage file
    Private Function EndMultipageFile(Args() As Object) As Boolean
        Return Ack(EZTwain.EndMultipageFile())
    End Function
    'End transfer
    Private Function EndXfer(Args() As Object) As Boolean
        Return Ack(EZTwain.EndXfer())
    End Function
    'Return duplex support
    Private Function GetDuplexSupport(Args() As Object) As Boolean
        Return Ack(EZTwain.GetDuplexSupport())
    End Function
    'Determine if the specified capability is available
    Private Function IsCapAvailable(Args() As Object) As Boolean
        Return Ack(EZTwain.IsCapAvailable(CInt(Args(0))))
    End Function
    'Return whether EZTwain is no longer busy
    Private Function IsDone(Args() As Object) As Boolean
        Return Ack(EZTwain.IsDone)
    End Function
    'Return whether the feeder is ready and loaded
    Private Function IsFeederLoaded(Args() As Object) As Boolean
        Return Ack(EZTwain.IsFeederLoaded)
    End Function
    'Return the last error code
    Private Function LastErrorCode(Args() As Object) As Boolean
        Return Ack(EZTwain.LastErrorCode)
    End Function
    'Load the source manager
    Private Function LoadSourceManager(Args() As Object) As Boolean
        Return Ack(EZTwain.LoadSourceManager)
    End Function
    'Log file
    Private Function LogFile(Args() As Object) As Boolean
        EZTwain.LogFile(CInt(Args(0)))
        Return Ack(True)
    End Function
    'Direct access, trust
    Private Function Mgr(Args() As Object) As Boolean
        'It's a pain to deserialize pointers.. so byte arrays are what we will have to support here
        Dim buf() As Byte = CType(Args(3), Byte())
        Dim ptr As IntPtr = IntPtr.Zero
        If buf IsNot Nothing AndAlso buf.Length > 0 Then
            ptr = Marshal.AllocHGlobal(buf.Length)
            Marshal.Copy(buf, 0, ptr, buf.Length)
        End If
        Dim result As Boolean = EZTwain.Mgr(CInt(Args(0)), CInt(Args(1)), CInt(Args(2)), ptr)
        If ptr <> IntPtr.Zero Then
            Marshal.Copy(ptr, buf, 0, buf.Length)
            Marshal.FreeHGlobal(ptr)
        End If
        Return Ack(result, buf)
    End Function
    'Open a source
    Private Function OpenSource(Args() As Object) As Boolean
        Return Ack(EZTwain.OpenSource(CStr(Args(0))))
    End Function
    'Open the source manager
    Private Function OpenSourceManager(Args() As Object) As Boolean
        Return Ack(EZTwain.OpenSourceManager(mPump.Handle))
    End Function
    'Request the last error
    Private Function ReportLastError(Args() As Object) As Boolean
        EZTwain.ReportLastError(CStr(Args(0)))
        Return Ack(True)
    End Function
    'Reset subsystem
    Private Function Reset(Args() As Object) As Boolean
        Return Ack(EZTwain.Reset(CInt(Args(0))))
    End Function
    'Select the feeder
    Private Function SelectFeeder(Args() As Object) As Boolean
        mFeederSelected = CBool(Args(0))
        Return Ack(EZTwain.SelectFeeder(mFeederSelected))
    End Function
    'Set the application key
    Private Function SetApplicationKey(Args() As Object) As Boolean
        EZTwain.SetApplicationKey(CInt(Args(0)))
        Return Ack(True)
    End Function
    'Set the application title
    Private Function SetAppTitle(Args() As Object) As Boolean
        EZTwain.SetAppTitle(CStr(Args(0)))
        Return Ack(True)
    End Function
    'Set auto brightness
    Private Function SetAutoBright(args() As Object) As Boolean
        Return Ack(EZTwain.SetAutoBright(CBool(args(0))))
    End Function
    'Set auto crop
    Private Function SetAutoCrop(Args() As Object) As Boolean
        EZTwain.SetAutoCrop(CInt(Args(0)))
        Return Ack(True)
    End Function
    'Set auto deskew
    Private Function SetAutoDeskew(Args() As Object) As Boolean
        EZTwain.SetAutoDeskew(CInt(Args(0)))
        Return Ack(True)
    End Function
    'Set auto feed
    Private Function SetAutoFeed(Args() As Object) As Boolean
        Return Ack(EZTwain.SetAutoFeed(CBool(Args(0))))
    End Function
    'Set the autoscan
    Private Function SetAutoScan(Args() As Object) As Boolean
        Return Ack(EZTwain.SetAutoScan(CBool(Args(0))))
    End Function
    'Set the bit depth
    Private Function SetBitDepth(Args() As Object) As Boolean
        Return Ack(EZTwain.SetBitDepth(CInt(Args(0))))
    End Function
    'Set bool
    Private Function SetCapBool(Args() As Object) As Boolean
        Return Ack(EZTwain.SetCapBool(CInt(Args(0)), CBool(Args(1))))
    End Function
    'Set HideUI
    Private Function SetHideUI(Args() As Object) As Boolean
        EZTwain.SetHideUI(CBool(Args(0)))
        Return Ack(True)
    End Function
    'Set indicators
    Private Function SetIndicators(Args() As Object) As Boolean
        Return Ack(EZTwain.SetIndicators(CBool(Args(0))))
    End Function
    'Set jpeg quality
    Private Function SetJpegQuality(Args() As Object) As Boolean
        EZTwain.SetJpegQuality(CInt(Args(0)))
        Return Ack(True)
    End Function
    'Set light path
    Private Function SetLightPath(Args() As Object) As Boolean
        Return Ack(EZTwain.SetLightPath(CBool(Args(0))))
    End Function
    'Set log folder
    Private Function SetLogFolder(args() As Object) As Boolean
        Return Ack(EZTwain.SetLogFolder(CStr(args(0))))
    End Function
    'Set multi-transfer
    Private Function SetMultiTransfer(args() As Object) As Boolean
        EZTwain.SetMultiTransfer(CBool(args(0)))
        Return Ack(True)
    End Function
    'Set the paper size
    Private Function SetPaperSize(Args() As Object) As Boolean
        Return Ack(EZTwain.SetPaperSize(CInt(Args(0))))
    End Function
    'Set the pixel type
    Private Function SetPixelType(Args() As Object) As Boolean
        mPixelType = CInt(Args(0))
        Return Ack(EZTwain.SetPixelType(mPixelType))
    End Function
    'Set the resolution
    Private Function SetResolution(Args() As Object) As Boolean
        Return Ack(EZTwain.SetResolution(CDbl(Args(0))))
    End Function
    'Set the measurement units
    Private Function SetUnits(Args() As Object) As Boolean
        Return Ack(EZTwain.SetUnits(CInt(Args(0))))
    End Function
    'Set the window position
    Private Function SetWindowPosition(Args() As Object) As Boolean
        If mPump IsNot Nothing Then
            mPump.Left = CInt(Args(0))
            mPump.Top = CInt(Args(1))
            mPump.Width = CInt(Args(2))
            mPump.Height = CInt(Args(3))
        End If
        Return Ack(True)
    End Function
    'Set xfer count
    Private Function SetXferCount(Args() As Object) As Boolean
        Return Ack(EZTwain.SetXferCount(CInt(Args(0))))
    End Function
    'Shutdown
    Private Function Shutdown(Args() As Object) As Boolean
        'Returns void
        EZTwain.Shutdown()
        Return Ack(True)
    End Function
    'Return the state
    Private Function State(Args() As Object) As Boolean
        Return Ack(EZTwain.State)
    End Function
    'Suppress error messages
    Private Function SuppressErrorMessages(Args() As Object) As Boolean
        Return Ack(EZTwain.SuppressErrorMessages(CBool(Args(0))))
    End Function
    'Unload source manager
    Private Function UnloadSourceManager(Args() As Object) As Boolean
        Return Ack(EZTwain.UnloadSourceManager())
    End Function
    'Set universal license
    Private Function UniversalLicense(Args() As Object) As Boolean
        EZTwain.UniversalLicense(CStr(Args(0)), CInt(Args(1)))
        Return Ack(True)
    End Function
#End Region

End Class
