' Stand-in for the native EZTwain TWAIN library (Eztwain4.dll), its TWAIN source manager and one
' scanner, none of which can be had here. It keeps TWAIN's states and condition codes and makes
' blank white pages as in-memory System.Drawing images. The feeder holds the number of sheets that
' the environment variable EZTWAIN_FEEDER_SHEETS gives when the source opens (0 when unset).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Public Class EZTwain

#Region "Constants"
    'TWAIN condition codes (TWCC_)
    Private Const TWCC_NODS As Integer = 3
    Private Const TWCC_BADPROTOCOL As Integer = 9
    Private Const TWCC_BADVALUE As Integer = 10
    Private Const TWCC_SEQERROR As Integer = 11
    Private Const TWCC_NOMEDIA As Integer = 29
    'Capabilities of the scanner
    Private Const CAP_XFERCOUNT As Integer = &H1
    Private Const ICAP_PIXELTYPE As Integer = &H101
    Private Const ICAP_UNITS As Integer = &H102
    Private Const CAP_FEEDERENABLED As Integer = &H1002
    Private Const CAP_AUTOFEED As Integer = &H1007
    Private Const CAP_INDICATORS As Integer = &H100B
    Private Const CAP_AUTOSCAN As Integer = &H1010
    Private Const CAP_DUPLEXENABLED As Integer = &H1013
    Private Const ICAP_AUTOBRIGHT As Integer = &H1100
    Private Const ICAP_XRESOLUTION As Integer = &H1118
    Private Const ICAP_LIGHTPATH As Integer = &H111E
    Private Const ICAP_SUPPORTEDSIZES As Integer = &H1122
    Private Const ICAP_BITDEPTH As Integer = &H112B
    Private Const TWUN_CENTIMETERS As Integer = 1
    Private Const TWDX_1PASSDUPLEX As Integer = 1
    Private Const MIN_DPI As Double = 50
    Private Const MAX_DPI As Double = 600
    'The one source of the source manager
    Private Const SOURCE_NAME As String = "Stand-in Scanner"
    'Bit depth and pixel format of each pixel type: 0 BW, 1 gray, 2 RGB
    Private Shared ReadOnly BIT_DEPTHS As Integer() = {1, 8, 24}
    Private Shared ReadOnly PIXEL_FORMATS As PixelFormat() = {PixelFormat.Format1bppIndexed, PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb}
    'Paper sizes (TWSS_) in inches: 1 A4, 3 US letter, 4 US legal
    Private Shared ReadOnly PAPER_INCHES As New Dictionary(Of Integer, SizeF) From {
        {1, New SizeF(21 / 2.54F, 29.7F / 2.54F)}, {3, New SizeF(8.5F, 11)}, {4, New SizeF(8.5F, 14)}}
    'File formats (TWFF_): 0 TIFF, 2 BMP, 4 JPEG, 7 PNG
    Private Shared ReadOnly FILE_FORMATS As New Dictionary(Of Integer, ImageFormat) From {
        {0, ImageFormat.Tiff}, {2, ImageFormat.Bmp}, {4, ImageFormat.Jpeg}, {7, ImageFormat.Png}}
#End Region

#Region "Variables"
    'Session
    Private Shared mState As Integer = 1
    Private Shared mLastError As Integer = 0
    Private Shared mBatchStart As Integer
    Private Shared mPending As Integer = 0
    Private Shared mBack As Boolean = False
    Private Shared mSheets As Integer = 0
    'Scanner settings, made anew when the source opens
    Private Shared mCaps As Dictionary(Of Integer, Object) = DefaultCaps()
    'Library settings
    Private Shared mAppTitle As String = String.Empty
    Private Shared mHideUI As Boolean = False
    Private Shared mMultiTransfer As Boolean = False
    Private Shared mJpegQuality As Integer = 75
    Private Shared mAutoCrop As Integer = 0
    Private Shared mAutoDeskew As Integer = 0
    Private Shared mDisableParent As Boolean = False
    Private Shared mApplicationKey As Integer = 0
    Private Shared mLicenseName As String = String.Empty
    Private Shared mLicenseKey As Integer = 0
    Private Shared mLogOn As Boolean = False
    Private Shared mLogFolder As String = String.Empty
    Private Shared mSuppressErrors As Boolean = False
    'Images behind DIB handles
    Private Shared mDIBs As New Dictionary(Of IntPtr, Bitmap)
    Private Shared mNextDIB As Integer = 0
#End Region

#Region "Session"
    Private Shared Function DefaultCaps() As Dictionary(Of Integer, Object)
        Return New Dictionary(Of Integer, Object) From {
            {CAP_XFERCOUNT, -1}, {ICAP_PIXELTYPE, 0}, {ICAP_BITDEPTH, 1}, {ICAP_UNITS, 0}, {ICAP_XRESOLUTION, 100.0},
            {ICAP_SUPPORTEDSIZES, 3}, {ICAP_LIGHTPATH, 0}, {CAP_FEEDERENABLED, False}, {CAP_AUTOFEED, True},
            {CAP_INDICATORS, True}, {CAP_AUTOSCAN, False}, {CAP_DUPLEXENABLED, False}, {ICAP_AUTOBRIGHT, False}}
    End Function
    'Leave a condition code, and a log line, and fail
    Private Shared Function Fail(code As Integer) As Boolean
        mLastError = code
        Log("error: TWAIN condition code " & code)
        Return False
    End Function
    Private Shared Sub Log(text As String)
        If mLogOn Then File.AppendAllText(Path.Combine(mLogFolder, "eztwain.log"), Date.Now.ToString("s") & " " & text & Environment.NewLine)
    End Sub
    'One step of TWAIN's states
    Private Shared Function [Step](fromState As Integer, toState As Integer) As Boolean
        If mState <> fromState Then Return Fail(TWCC_SEQERROR)
        mState = toState
        Return True
    End Function
    Public Shared Function State() As Integer
        Return mState
    End Function
    Public Shared Function LastErrorCode() As Integer
        Return mLastError
    End Function
    Public Shared Function LoadSourceManager() As Boolean
        Return [Step](1, 2)
    End Function
    Public Shared Function OpenSourceManager(hwnd As IntPtr) As Boolean
        Return [Step](2, 3)
    End Function
    'Loads and opens the source manager when they are not open
    Public Shared Function OpenSource(name As String) As Boolean
        If mState = 1 Then LoadSourceManager()
        If mState = 2 Then OpenSourceManager(IntPtr.Zero)
        If mState = 3 AndAlso name <> String.Empty AndAlso name <> SOURCE_NAME Then Return Fail(TWCC_NODS)
        If Not [Step](3, 4) Then Return False
        mCaps = DefaultCaps()
        Integer.TryParse(Environment.GetEnvironmentVariable("EZTWAIN_FEEDER_SHEETS"), mSheets)
        Return True
    End Function
    Public Shared Function EnableSource(hwnd As IntPtr) As Boolean
        Return [Step](4, 5)
    End Function
    Public Shared Function DisableSource() As Boolean
        Return [Step](5, 4)
    End Function
    Public Shared Function CloseSource() As Boolean
        Return [Step](4, 3)
    End Function
    Public Shared Function CloseSourceManager(hwnd As IntPtr) As Boolean
        Return [Step](3, 2)
    End Function
    Public Shared Function UnloadSourceManager() As Boolean
        Return [Step](2, 1)
    End Function
    'Close down to state n
    Public Shared Function Reset(n As Integer) As Boolean
        If mState >= 6 AndAlso n < 6 Then AbortAllPendingXfers()
        If mState = 5 AndAlso n < 5 Then DisableSource()
        If mState = 4 AndAlso n < 4 Then CloseSource()
        If mState = 3 AndAlso n < 3 Then CloseSourceManager(IntPtr.Zero)
        If mState = 2 AndAlso n < 2 Then UnloadSourceManager()
        Return True
    End Function
    Public Shared Sub Shutdown()
        Reset(1)
        mLastError = 0
    End Sub
    Public Shared Function IsDone() As Boolean
        Return mPending = 0
    End Function
    Public Shared Function Blocked() As Boolean
        Return mState = 7
    End Function
    Public Shared Function Mgr(dg As Integer, dat As Integer, msg As Integer, pData As IntPtr) As Boolean
        ' This stub passes no triplet on to a source manager: it answers only the status request,
        ' writes just the last condition code as a 16-bit value into pData, and fails every other
        ' triplet with TWCC_BADPROTOCOL, whereas EZTwain's Mgr hands any triplet to the TWAIN
        ' source manager.
        If mState < 3 Then Return Fail(TWCC_SEQERROR)
        'DG_CONTROL / DAT_STATUS / MSG_GET
        If dg <> 1 OrElse dat <> 8 OrElse msg <> 1 Then Return Fail(TWCC_BADPROTOCOL)
        If pData = IntPtr.Zero Then Return Fail(TWCC_BADVALUE)
        Marshal.WriteInt16(pData, CShort(mLastError))
        Return True
    End Function
#End Region

#Region "Scanner settings"
    Private Shared Function SetCap(cap As Integer, value As Object, valid As Boolean) As Boolean
        If mState <> 4 Then Return Fail(TWCC_SEQERROR)
        If Not valid Then Return Fail(TWCC_BADVALUE)
        mCaps(cap) = value
        Return True
    End Function
    Private Shared Function SourceOpen() As Boolean
        Return mState >= 4 OrElse Fail(TWCC_SEQERROR)
    End Function
    Public Shared Function SetCapBool(cap As Integer, value As Boolean) As Boolean
        Return SetCap(cap, value, mCaps.ContainsKey(cap) AndAlso TypeOf mCaps(cap) Is Boolean)
    End Function
    Public Shared Function IsCapAvailable(cap As Integer) As Boolean
        Return SourceOpen() AndAlso mCaps.ContainsKey(cap)
    End Function
    Public Shared Function SetResolution(resolution As Double) As Boolean
        Dim dpi As Double = resolution * If(CInt(mCaps(ICAP_UNITS)) = TWUN_CENTIMETERS, 2.54, 1)
        Return SetCap(ICAP_XRESOLUTION, dpi, MIN_DPI <= dpi AndAlso dpi <= MAX_DPI)
    End Function
    Public Shared Function SetUnits(units As Integer) As Boolean
        Return SetCap(ICAP_UNITS, units, units = 0 OrElse units = TWUN_CENTIMETERS)
    End Function
    Public Shared Function SetPaperSize(paper As Integer) As Boolean
        Return SetCap(ICAP_SUPPORTEDSIZES, paper, PAPER_INCHES.ContainsKey(paper))
    End Function
    Public Shared Function SetPixelType(pixelType As Integer) As Boolean
        If Not SetCap(ICAP_PIXELTYPE, pixelType, 0 <= pixelType AndAlso pixelType < BIT_DEPTHS.Length) Then Return False
        mCaps(ICAP_BITDEPTH) = BIT_DEPTHS(pixelType)
        Return True
    End Function
    Public Shared Function SetBitDepth(bits As Integer) As Boolean
        Return SetCap(ICAP_BITDEPTH, bits, bits = BIT_DEPTHS(CInt(mCaps(ICAP_PIXELTYPE))))
    End Function
    Public Shared Function SetAutoBright(value As Boolean) As Boolean
        Return SetCapBool(ICAP_AUTOBRIGHT, value)
    End Function
    'Reflective only: the scanner has no transparency unit
    Public Shared Function SetLightPath(transmissive As Boolean) As Boolean
        Return SetCap(ICAP_LIGHTPATH, 0, Not transmissive)
    End Function
    Public Shared Function SetIndicators(value As Boolean) As Boolean
        Return SetCapBool(CAP_INDICATORS, value)
    End Function
    Public Shared Function SetAutoFeed(value As Boolean) As Boolean
        Return SetCapBool(CAP_AUTOFEED, value)
    End Function
    Public Shared Function SetAutoScan(value As Boolean) As Boolean
        Return SetCapBool(CAP_AUTOSCAN, value)
    End Function
    Public Shared Function EnableDuplex(value As Boolean) As Boolean
        Return SetCapBool(CAP_DUPLEXENABLED, value)
    End Function
    Public Shared Function SelectFeeder(value As Boolean) As Boolean
        Return SetCapBool(CAP_FEEDERENABLED, value)
    End Function
    Public Shared Function SetXferCount(count As Integer) As Boolean
        Return SetCap(CAP_XFERCOUNT, count, count = -1 OrElse count > 0)
    End Function
    Public Shared Function GetDuplexSupport() As Integer
        Return If(SourceOpen(), TWDX_1PASSDUPLEX, -1)
    End Function
    Public Shared Function IsFeederLoaded() As Boolean
        Return SourceOpen() AndAlso mSheets > 0
    End Function
#End Region

#Region "Library settings"
    Public Shared Sub SetAppTitle(title As String)
        mAppTitle = title
    End Sub
    Public Shared Sub SetHideUI(hide As Boolean)
        mHideUI = hide
    End Sub
    Public Shared Sub SetMultiTransfer(multi As Boolean)
        mMultiTransfer = multi
    End Sub
    Public Shared Sub SetJpegQuality(quality As Integer)
        mJpegQuality = quality
    End Sub
    Public Shared Sub SetAutoCrop(mode As Integer)
        mAutoCrop = mode
    End Sub
    Public Shared Sub SetAutoDeskew(mode As Integer)
        mAutoDeskew = mode
    End Sub
    Public Shared Sub DisableParent(disable As Boolean)
        mDisableParent = disable
    End Sub
    'Licence calls keep what they are given; nothing here makes or checks a key
    Public Shared Sub SetApplicationKey(key As Integer)
        mApplicationKey = key
    End Sub
    Public Shared Sub UniversalLicense(name As String, key As Integer)
        mLicenseName = name
        mLicenseKey = key
    End Sub
    Public Shared Sub LogFile(n As Integer)
        mLogOn = (n <> 0)
    End Sub
    Public Shared Function SetLogFolder(folder As String) As Boolean
        If Not Directory.Exists(folder) Then Return Fail(TWCC_BADVALUE)
        mLogFolder = folder
        Return True
    End Function
    'Returns the former setting
    Public Shared Function SuppressErrorMessages(suppress As Boolean) As Boolean
        SuppressErrorMessages = mSuppressErrors
        mSuppressErrors = suppress
    End Function
    'Standard output carries the protocol, so the report goes to standard error
    Public Shared Sub ReportLastError(msg As String)
        ' EZTwain shows the last error in a message box, while this stub writes one line to
        ' standard error and shows no window.
        If Not mSuppressErrors Then Console.Error.WriteLine(mAppTitle & ": " & msg & " (TWAIN condition code " & mLastError & ")")
    End Sub
#End Region

#Region "Transfers"
    'Opens what is not open, and gives the next page of the batch
    Public Shared Function Acquire(hwnd As IntPtr) As IntPtr
        ' The handle returned here is only a key into mDIBs, not a global-memory DIB as EZTwain
        ' returns, so it cannot be locked or read as memory. mHideUI is never consulted, so no
        ' source dialog ever appears, whereas EZTwain shows the source's own UI unless
        ' SetHideUI(True) was called.
        Dim parent As Control = If(mDisableParent, Control.FromHandle(hwnd), Nothing)
        If parent IsNot Nothing Then parent.Enabled = False
        Try
            If mState < 6 Then
                mBatchStart = mState
                If mState < 4 Then OpenSource(String.Empty)
                If mState = 4 Then EnableSource(hwnd)
                mPending = If(CBool(mCaps(CAP_FEEDERENABLED)), mSheets * If(CBool(mCaps(CAP_DUPLEXENABLED)), 2, 1), 1)
                If CInt(mCaps(CAP_XFERCOUNT)) <> -1 Then mPending = Math.Min(mPending, CInt(mCaps(CAP_XFERCOUNT)))
                If mPending = 0 Then
                    Fail(TWCC_NOMEDIA)
                    Reset(mBatchStart)
                    Return IntPtr.Zero
                End If
            End If
            mState = 7
            TakePage()
            Dim hdib As IntPtr = NewPage()
            mState = 6
            If Not mMultiTransfer OrElse mPending = 0 Then EndBatch(mBatchStart)
            Return hdib
        Finally
            If parent IsNot Nothing Then parent.Enabled = True
        End Try
    End Function
    'Draws the next pending page, a new sheet from the feeder unless it is the back of the last one
    Private Shared Sub TakePage()
        mPending -= 1
        If Not CBool(mCaps(CAP_FEEDERENABLED)) Then Return
        If mBack Then mBack = False Else mSheets -= 1 : mBack = CBool(mCaps(CAP_DUPLEXENABLED))
    End Sub
    Private Shared Sub EndBatch(toState As Integer)
        mPending = 0
        mBack = False
        mState = 5
        Reset(toState)
    End Sub
    'A blank white page of the paper size at the resolution
    Private Shared Function NewPage() As IntPtr
        Dim paper As SizeF = PAPER_INCHES(CInt(mCaps(ICAP_SUPPORTEDSIZES)))
        Dim dpi As Double = CDbl(mCaps(ICAP_XRESOLUTION))
        Dim page As New Bitmap(CInt(paper.Width * dpi), CInt(paper.Height * dpi), PIXEL_FORMATS(CInt(mCaps(ICAP_PIXELTYPE))))
        If page.PixelFormat = PixelFormat.Format8bppIndexed Then
            Dim palette As ColorPalette = page.Palette
            For i As Integer = 0 To 255
                palette.Entries(i) = Color.FromArgb(i, i, i)
            Next
            page.Palette = palette
        End If
        Dim bits As BitmapData = page.LockBits(New Rectangle(0, 0, page.Width, page.Height), ImageLockMode.WriteOnly, page.PixelFormat)
        Dim white(bits.Stride * page.Height - 1) As Byte
        For i As Integer = 0 To white.Length - 1
            white(i) = 255
        Next
        Marshal.Copy(white, 0, bits.Scan0, white.Length)
        page.UnlockBits(bits)
        'Recorded in the image; libgdiplus writes it into none of the file formats
        page.SetResolution(CSng(dpi), CSng(dpi))
        Log("page: " & page.Width & "x" & page.Height & " " & page.PixelFormat.ToString)
        Return AddImage(page)
    End Function
    Public Shared Function EndXfer() As Boolean
        If mState <> 6 Then Return Fail(TWCC_SEQERROR)
        TakePage()
        If mPending = 0 Then EndBatch(5)
        Return True
    End Function
    Public Shared Function AbortAllPendingXfers() As Boolean
        If mState <> 6 Then Return Fail(TWCC_SEQERROR)
        EndBatch(5)
        Return True
    End Function
    'Nothing here begins a multipage file
    Public Shared Function EndMultipageFile() As Boolean
        Return Fail(TWCC_SEQERROR)
    End Function
#End Region

#Region "DIBs"
    Private Shared Function AddImage(image As Bitmap) As IntPtr
        mNextDIB += 1
        mDIBs.Add(New IntPtr(mNextDIB), image)
        Return New IntPtr(mNextDIB)
    End Function
    Public Shared Sub DIB_Free(hdib As IntPtr)
        mDIBs(hdib).Dispose()
        mDIBs.Remove(hdib)
    End Sub
    'Writes the image in a file format into the buffer when size holds it; returns the bytes it takes
    Public Shared Function DIB_WriteToBuffer(hdib As IntPtr, format As Integer, ByRef buffer As Byte, size As Integer) As Integer
        If Not FILE_FORMATS.ContainsKey(format) Then
            Fail(TWCC_BADVALUE)
            Return 0
        End If
        Dim image As Bitmap = mDIBs(hdib)
        Dim data As Byte()
        Using ms As New MemoryStream
            If format = 0 AndAlso image.PixelFormat <> PixelFormat.Format24bppRgb Then
                'libgdiplus cannot write 1- or 8-bit TIFF: such a page goes to TIFF as 24-bit
                Using rgb As New Bitmap(image.Width, image.Height, PixelFormat.Format24bppRgb)
                    rgb.SetResolution(image.HorizontalResolution, image.VerticalResolution)
                    Using g As Graphics = Graphics.FromImage(rgb)
                        g.DrawImage(image, 0, 0, image.Width, image.Height)
                    End Using
                    rgb.Save(ms, ImageFormat.Tiff)
                End Using
            ElseIf format = 4 Then
                Dim jpeg As ImageCodecInfo = Array.Find(ImageCodecInfo.GetImageEncoders, Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
                Using params As New EncoderParameters(1)
                    params.Param(0) = New EncoderParameter(Encoder.Quality, CLng(mJpegQuality))
                    image.Save(ms, jpeg, params)
                End Using
            Else
                image.Save(ms, FILE_FORMATS(format))
            End If
            data = ms.ToArray
        End Using
        If size >= data.Length Then Unsafe.CopyBlock(buffer, data(0), CUInt(data.Length))
        Return data.Length
    End Function
    'Decodes a whole file in memory, from its first byte, to a new image
    Public Shared Function DIB_LoadFromBuffer(ByRef buffer As Byte, length As Integer) As IntPtr
        Dim data(length - 1) As Byte
        Unsafe.CopyBlock(data(0), buffer, CUInt(length))
        Return AddImage(New Bitmap(New MemoryStream(data)))
    End Function
#End Region

End Class
