' Wraps a test engine connection to one chip: Connect opens a handle over the configured
' transport, checks HQ support and reads the chip family, and Close releases the handle. The
' Transport property must be set before Connect. GetChipVersion must run after Connect to fill in
' the chip type, the Q-HCI flag, the display name and the firmware log. When the firmware supports
' HQ, a background thread polls for fault reports every second and logs them until a poll fails or
' Close aborts it.
Imports System.Runtime.InteropServices
Imports TELDEDOR.HostTools.Common.Transport
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.XapHelperClr

Public Class Device
    Inherits TestEngine

    Implements IDeviceControl

    Private Const FAULT_TIMER_DURATION_MS = 1000    ' Interval between fault checks.
    Private Const FAULT_POLL_TIMEOUT_MS = 10        ' Duration the fault checker should block for.

    Private mFaultThread As Threading.Thread
    Private ReadOnly mReporter As IReporter
    Private mConnected As Boolean
    Private mChipName As String
    Private mTransport As ITransport
    Private mHandle As UInteger
    ''' <summary>
    ''' Stays 0 when the family cannot be read, and Connect treats 0 as not connected.
    ''' </summary>
    Private mChipFamily As Byte = 0   ' Default value.
    ''' <summary>
    ''' Holds enum value 0 until GetChipVersion runs. LeDutTe chooses its command paths by comparing
    ''' this value.
    ''' </summary>
    Private mChipType As XapHelper.ChipTypes = CType(0, XapHelper.ChipTypes)
    Private mHqSupported As Boolean
    Private mChipUsesQHci As Boolean

    Public ReadOnly Property Connected As Boolean Implements IDeviceControl.Connected
        Get
            Return mConnected
        End Get
    End Property

    Public ReadOnly Property ChipName As String Implements IDeviceControl.ChipName
        Get
            Return mChipName
        End Get
    End Property

    ''' <summary>
    ''' Returns 1 only when the chip ID read, the display name read and every firmware build ID read
    ''' succeed; otherwise it returns the code of the first call that failed. It needs the handle
    ''' opened by Connect.
    ''' </summary>
    Public Function GetChipVersion() As Integer Implements IDeviceControl.GetChipVersion
        Dim Res As Integer
        Dim ChipId As UInteger

        Res = TestEngine.teGetChipId(mHandle, ChipId)
        If Res <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, "Failed call to teGetChipId")
        Else

            Dim FamId As UShort
            ' The upper 16 bits give the family ID. For example, ChipId &H00020045 gives FamId 2,
            ' while &H00000045 falls back to &H0045.
            FamId = CType(ChipId >> 16, UShort)
            If FamId = 0 Then
                ' The chip is pre-Nahum so the family is encoded in the ID
                FamId = CType(ChipId And &HFFFF, UShort)
            End If
            ' The helper always gets the raw low and high halves, not the fallback FamId.
            Dim xHelper As New XapHelper(CType(ChipId And &HFFFF, UShort), CType(ChipId >> 16, UShort))
            mChipType = xHelper.ChipType
            mChipUsesQHci = xHelper.UsesQHci

            ' The builder's capacity, 128, is passed as the buffer size for the display name.
            Dim Dname As New Text.StringBuilder(128)
            Res = TestEngine.teGetChipDisplayName(TestEngineHandle, CUInt(Dname.Capacity), Dname)
            If Res <> 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, "Failed call to teGetChipDisplayName")
            Else
                mChipName = Dname.ToString
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Chip Family {0} (Family ID 0x{1:X4}).", mChipName, FamId))

                ' The result of the firmware log becomes this method's return value.
                Res = PrintDeviceFirmwareInfo()
            End If
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Does nothing when already connected. Returns True only when a handle opened, the HQ query
    ''' returned 1 and a nonzero chip family was read.
    ''' </summary>
    Public Function Connect() As Boolean Implements IDeviceControl.Connect
        Dim Res As Integer
        Dim HqSupported As Byte
        Dim debugportid As Integer

        If Not mConnected Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Opening {0}.", mTransport.Port))
            ' Transport strings containing SPITRANS=TRB or SPITRANS=USBDBG are opened with type
            ' code 128 or 256 and the port number parsed from SPIPORT. This check runs before any
            ' check on the transport type.
            If mTransport.Trans.Contains("SPITRANS=TRB") Then
                mHandle = TestEngine.openTestEngine(128, GetDebugPortNumber(mTransport.Trans).ToString, 0, 5000, 0)
            ElseIf mTransport.Trans.Contains("SPITRANS=USBDBG") Then
                mHandle = TestEngine.openTestEngine(256, GetDebugPortNumber(mTransport.Trans).ToString, 0, 5000, 0)
            Else
                If mTransport.Type = TransportTypes.TYPE_DEBUG_TRANS Then
                    mHandle = TestEngine.openTestEngineDebugTrans(mTransport.Trans, -1)
                Else
                    debugportid = 0
                    If mTransport.Type = TransportTypes.TYPE_SPI Then
                        ' SPI transports pass 100 as the last argument; every other type passes 0.
                        debugportid = 100
                    End If
                    mHandle = TestEngine.openTestEngine(CInt(mTransport.Type), mTransport.Trans, mTransport.BaudRate, 5000, debugportid)
                End If
            End If
            mConnected = (mHandle <> 0)
            If mConnected Then
                ' If this query fails, the family read is skipped and Res stays other than 1, so
                ' the method reports not connected.
                Res = TestEngine.teSupportsHq(mHandle, HqSupported)
                If Res = 1 AndAlso HqSupported = 1 Then
                    ' Hq feature supported by FW, set private member to True.
                    mHqSupported = True

                    ' Start the fault checker thread.
                    mFaultThread = New Threading.Thread(AddressOf FaultChecker)
                    mFaultThread.Start()
                End If

                If Res = 1 Then
                    Res = TestEngine.teGetChipFamily(mHandle, mChipFamily)
                End If
                ' And evaluates both sides, so either a failed family read or a family of 0 leaves
                ' the device disconnected.
                mConnected = (Res = 1) And (mChipFamily <> 0)
            End If
        End If
        Return mConnected
    End Function

    Public Sub Disconnect() Implements IDeviceControl.Disconnect
        Close()
    End Sub

    Public Property Transport As ITransport Implements IDeviceControl.Transport
        Set(ByVal value As ITransport)
            mTransport = value
        End Set
        Get
            Return mTransport
        End Get
    End Property

    ''' <summary>
    ''' Aborts the fault thread if one was started, then closes the handle. Disconnect only calls
    ''' this method.
    ''' </summary>
    Public Sub Close()
        If mFaultThread IsNot Nothing Then mFaultThread.Abort()
        TestEngine.closeTestEngine(mHandle)
        mConnected = False
    End Sub

    Public ReadOnly Property TestEngineHandle As UInteger Implements IDeviceControl.TestEngineHandle
        Get
            Return mHandle
        End Get
    End Property

    ''' <summary>
    ''' Indicates which family of chip we are communicating with:
    ''' *   1 -> Xap family
    ''' *   2 -> PIO family/Hydra family
    ''' *   3 -> Apps P1 family
    ''' *   4 -> Firepath
    ''' </summary>
    ''' <remarks>Set to 0 at init. This value should remain 0 if communication can't be established.</remarks>
    Public ReadOnly Property ChipFamily As Byte Implements IDeviceControl.ChipFamily
        Get
            Return mChipFamily
        End Get
    End Property

    Public ReadOnly Property ChipType As XapHelper.ChipTypes Implements IDeviceControl.ChipType
        Get
            Return mChipType
        End Get
    End Property

    Public ReadOnly Property ChipSupportsHq As Boolean Implements IDeviceControl.ChipSupportsHq
        Get
            Return mHqSupported
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the DUT uses Q-HCI (via SPI) to achieve host communication
    ''' </summary>
    Public ReadOnly Property ChipUsesQHci As Boolean Implements IDeviceControl.ChipUsesQHci
        Get
            Return mChipUsesQHci
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 for Nothing, and -2 when there is no SPIPORT or no '=' after it. Otherwise it
    ''' converts the text after '=' up to the next space; for example, "SPITRANS=TRB SPIPORT=3 X"
    ''' yields 3. Non-numeric text makes Convert.ToInt32 throw.
    ''' </summary>
    Public Function GetDebugPortNumber(ByVal aDbgTransOpts As String) As Integer
        Dim ret As Integer = -2
        If aDbgTransOpts Is Nothing Then Return -1

        Dim idx As Integer = aDbgTransOpts.IndexOf("SPIPORT")
        If idx <> -1 Then
            ' IndexOf returns -1 when no '=' follows, so idx becomes 0, which the next test
            ' rejects.
            idx = aDbgTransOpts.IndexOf("="c, idx) + 1
            If idx <> 0 Then
                Dim Port As String = aDbgTransOpts.Substring(idx)
                idx = Port.IndexOf(" "c)
                If idx <> -1 Then
                    Port = Port.Remove(idx)
                End If
                ret = Convert.ToInt32(Port)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Runs on its own thread. Each array holds 11 entries (indices 0 to 10), and they must stay at
    ''' least as large as the report cap passed in each poll.
    ''' </summary>
    Private Sub FaultChecker()

        Dim codes(10) As UShort
        Dim timestamps(10) As UInteger
        Dim repeats(10) As UShort
        Dim numFaults As UShort = 0

        Dim Res As Integer
        Dim finished As Boolean = False

        While Not finished

            ' Both the report cap and the poll timeout come from FAULT_POLL_TIMEOUT_MS, so each
            ' poll asks for at most 10 reports and waits 10 ms.
            Dim maxReports As UShort = FAULT_POLL_TIMEOUT_MS
            Dim timeOut As Integer = FAULT_POLL_TIMEOUT_MS

            Res = GetFaults(maxReports, codes, timestamps, repeats, numFaults, timeOut)
            ' A result of 0 or 1 keeps polling; any other result ends the loop after one warning.
            If Res <> 0 AndAlso Res <> 1 Then
                finished = True
                mReporter.Report(IReporter.ReportWindows.LOG, "WARNING: Fault checker failed. Fault logging disabled.")
            End If

            ' Spend a little time off doing other things.
            Threading.Thread.Sleep(FAULT_TIMER_DURATION_MS)

        End While

    End Sub

    ''' <summary>
    ''' Fetches pending fault reports into the caller's arrays and logs each one with its code,
    ''' description, timestamp and repeat count. A missing description is logged as unrecognised and
    ''' does not turn the result into a failure, so FaultChecker keeps running.
    ''' </summary>
    Private Function GetFaults(ByRef aMaxReports As UShort, ByRef aCodes() As UShort,
                               ByRef aTimestamps() As UInteger, ByRef aRepeats() As UShort,
                               ByRef aNumReports As UShort, ByRef aTimeout As Integer) As Integer

        Dim Res As Integer

        Res = TestEngine.hqGetFaultReports(mHandle, aMaxReports, aCodes, aTimestamps, aRepeats, aNumReports, aTimeout)

        If Res = 1 Then
            If aNumReports <> 0 Then
                ' Process supplied fault reports.
                For fault As UShort = 0 To aNumReports - 1
                    Dim desc As New System.Text.StringBuilder(128)

                    mReporter.Report(IReporter.ReportWindows.LOG, "Fault Report:")
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Code: 0x{0:X}", aCodes(fault)))

                    Res = TestEngine.teGetFaultDesc(TestEngineHandle, aCodes(fault), desc)
                    If Res = 1 Then
                        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Description: {0}", desc))
                    Else
                        Res = 1
                        mReporter.Report(IReporter.ReportWindows.LOG, "    Description: UNRECOGNISED FAULT CODE")
                    End If

                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Timestamp: {0}", aTimestamps(fault)))
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Occurences: {0}", aRepeats(fault)))
                Next
            End If
            ' When the device filled every requested slot, more faults may be queued, so a warning
            ' is logged.
            If aNumReports = aMaxReports Then mReporter.Report(IReporter.ReportWindows.LOG, "WARNING: Fault buffer full. There may be other logged faults")
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Logs the build ID at index 0. For family 4 it also logs indexes 1, 2 and 3, stopping at the
    ''' first read that fails. Returns 1 on success; otherwise it returns the result of the failing
    ''' call.
    ''' </summary>
    Private Function PrintDeviceFirmwareInfo() As Integer
        Dim BuildID As UInteger
        Dim Res As Integer
        Dim Family As Byte

        Res = TestEngine.teGetBuildId(mHandle, 0, BuildID)
        If Res <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, "Failed call to teGetBuildId")
        Else
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("BT firmware version {0}.", BuildID))

            ' Reads the family into a local variable, leaving mChipFamily as Connect set it.
            Res = TestEngine.teGetChipFamily(mHandle, Family)
            If Res <> 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, "Failed call to teGetChipFamily")
            Else
                If Family = 4 Then

                    Res = TestEngine.teGetBuildId(mHandle, 1, BuildID)
                    If Res = 1 Then
                        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Audio firmware version {0}.", BuildID))
                    End If

                    If Res = 1 Then
                        Res = TestEngine.teGetBuildId(mHandle, 2, BuildID)
                        If Res = 1 Then
                            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Apps0 firmware version {0}.", BuildID))
                        End If
                    End If

                    If Res = 1 Then
                        Res = TestEngine.teGetBuildId(mHandle, 3, BuildID)
                        If Res = 1 Then
                            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Apps1 firmware version {0}.", BuildID))
                        End If
                    End If

                    If Res <> 1 Then
                        mReporter.Report(IReporter.ReportWindows.LOG, "Failed call to teGetBuildId")
                    End If
                End If
            End If
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Transport must be assigned before Connect, because Connect dereferences it.
    ''' </summary>
    Public Sub New(ByVal aReporter As IReporter)
        mReporter = aReporter
    End Sub

End Class
