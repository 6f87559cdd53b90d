' Defines small device tests. Each one reads its inputs from Parameters, calls one TestEngine
' function with TestEngine.TestEngineHandle, and returns that function's status, with 1 treated as
' success. The banked PIO tests share PioTestBanked, whose Read and Write both map a bank's lines
' before reading or setting them. The Set test runs Write and then Read, so the resulting line
' state is echoed to RESULTS. Several tests return an empty GetReport and report their outcome to
' the RESULTS window instead; others build report text that keeps a literal {0} placeholder.
' EnableDutModeTest keeps the outcome of its connect step in a field for its report.
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.XapHelperClr

Public MustInherit Class PioTestBanked
    Inherits PioTest
    ''' <summary>
    ''' Formats a 32-bit value as eight upper-case hex digits, so 0x30 becomes 0x00000030. It is
    ''' used both with String.Format and appended to report labels as the pattern for ReportBits.
    ''' </summary>
    Protected Const HEX_FORMAT_32 As String = "0x{0:X8}"
    ''' <summary>
    ''' These fields are refilled from Parameters on every Read or Write call. mErrLines is passed
    ''' to the map and set calls and then quoted in the failure reports.
    ''' </summary>
    Protected mMapMask As UInteger
    Protected mDirection As UInteger
    Protected mErrLines As UInteger
    Protected mBank As UInt16

    Protected Sub New(aName As String)
        MyBase.New(aName)
    End Sub
    ''' <summary>
    ''' Takes the bank and map mask from the first two parameters, so it works in both subclasses,
    ''' since each adds Bank and Map Mask first. The map mask is passed for both mask arguments of
    ''' tePioMap. If mapping does not return 1, that status is returned and nothing is read or
    ''' reported.
    ''' </summary>
    Public Overrides Function Read() As Integer
        Dim retVal As Integer
        SetReport("") 'Reset report back to default
        mBank = Parameters(0).Value
        mMapMask = Parameters(1).Value
        retVal = TestEngine.tePioMap(TestEngine.TestEngineHandle, mBank, mMapMask, mMapMask, mErrLines)
        If retVal = 1 Then
            retVal = TestEngine.tePioGet(TestEngine.TestEngineHandle, mBank, mDirection, mValue)
            If retVal = 1 Then
                ' Direction and values are reported only when both the map and the get call return
                ' 1.
                mReporter.ReportBits(IReporter.ReportWindows.RESULTS, "PIO Direction: " & HEX_FORMAT_32, mDirection)
                mReporter.ReportBits(IReporter.ReportWindows.RESULTS, "PIO Values:    " & HEX_FORMAT_32, mValue)
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reads five parameters, so it can only be called by a subclass that adds Bank, Map Mask, PIO
    ''' Mask, Direction and Values in that order, as SetPioTestBanked does.
    ''' </summary>
    Public Overrides Function Write() As Integer
        Dim retVal As Integer
        SetReport("") 'Reset report back to default
        mBank = Parameters(0).Value
        mMapMask = Parameters(1).Value
        mPioMask = Parameters(2).Value
        mDirection = Parameters(3).Value
        mValue = Parameters(4).Value
        retVal = TestEngine.tePioMap(TestEngine.TestEngineHandle, mBank, mMapMask, mMapMask, mErrLines)
        ' Mapping must succeed first; otherwise tePioSet is skipped and the map status is
        ' returned.
        If retVal = 1 Then
            retVal = TestEngine.tePioSet(TestEngine.TestEngineHandle, mBank, mPioMask, mDirection, mValue, mErrLines)
        End If
        Return retVal
    End Function
End Class

Public Class ReadPioTestBanked
    Inherits PioTestBanked
    Public Sub New()
        MyBase.New("Read PIO")
        Parameters.Add(New TestParameter("Bank", 0, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Map Mask (hex)", 0, TestParameter.eDataType.Hex32))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim lRetVal As Integer
        lRetVal = Read()
        ' On failure the report becomes the test name, then a {0} placeholder that is concatenated
        ' rather than formatted, then the error lines. For example, mErrLines 0x30 gives "Read PIO
        ' {0}: Lines could not be read 0x00000030".
        If Not lRetVal = 1 Then
            SetReport(Name + " {0}" + ": Lines could not be read " + String.Format(HEX_FORMAT_32, mErrLines))
        End If
        Return lRetVal
    End Function
End Class

Public Class SetPioTestBanked
    Inherits PioTestBanked
    Public Sub New()
        MyBase.New("Set PIO")
        Parameters.Add(New TestParameter("Bank", 0, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Map Mask (hex)", 0, TestParameter.eDataType.Hex32))
        Parameters.Add(New TestParameter("PIO Mask (hex)", 0, TestParameter.eDataType.Hex32))
        Parameters.Add(New TestParameter("Direction (hex)", 0, TestParameter.eDataType.Hex32))
        Parameters.Add(New TestParameter("Values (hex)", 0, TestParameter.eDataType.Hex32))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim lRetVal As Integer
        lRetVal = Write()
        ' Reads back only after a successful write, so the resulting direction and values appear
        ' in RESULTS; a failed write skips the read.
        If lRetVal = 1 Then
            lRetVal = Read()
        End If
        ' Covers a failure of either Write or the read-back, so the message says "set" even when
        ' only the read failed.
        If Not lRetVal = 1 Then
            SetReport(Name + " {0}" + ": Lines could not be set " + String.Format(HEX_FORMAT_32, mErrLines))
        End If
        Return lRetVal
    End Function
End Class

Public Class NfcTest
    Inherits Test
    Public Sub New()
        MyBase.New("Configure NFC")
        Parameters.Add(New TestParameter("Enable", True))
    End Sub
    Public Overrides Function PerformTest() As Integer
        ' The Enable flag is passed straight through, and the engine status becomes the test
        ' result.
        Return TestEngine.teNfcConfigure(TestEngine.TestEngineHandle, Parameters(0).Value)
    End Function
End Class

Public Class ReadAdcTest
    Inherits Test
    Public Sub New()
        MyBase.New("Read ADC")
        Dim defaultAdcNumber As Long = 0
        ' The default is chosen from the chip at construction. Family 4 with Jalapeno2 gives 24,
        ' any other family 4 chip gives 9, and every other family keeps 0.
        If TestEngine.ChipFamily = 4 Then
            If TestEngine.ChipType = XapHelper.ChipTypes.Jalapeno2 Then
                defaultAdcNumber = 24
            Else
                defaultAdcNumber = 9
            End If
        End If
        Parameters.Add(New TestParameter("ADC number", defaultAdcNumber, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Delay (ms)", 0, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Extra flag", 0, TestParameter.eDataType.Decimal16))
    End Sub
    ''' <summary>
    ''' Replaces the base report with an empty string; PerformTest writes the ADC value or the
    ''' failure to RESULTS instead.
    ''' </summary>
    Protected Overrides Function GetReport() As String
        Return String.Empty
    End Function
    Public Overrides Function PerformTest() As Integer
        Dim adcValue As System.UInt16
        ' The three parameters go to teAdcGet in their list order, and adcValue receives the
        ' reading. The reading is shown in hex without padding, e.g. 0x1F3.
        Dim ret As Integer = TestEngine.teAdcGet(TestEngine.TestEngineHandle, Parameters(0).Value, Parameters(1).Value, Parameters(2).Value, adcValue)
        If (ret = 1) Then
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("ADC {0} value: 0x{1:X}", Parameters(0).Value, adcValue))
            Return ret
        Else
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("ADC {0} could not be read", Parameters(0).Value))
            Return ret
        End If
    End Function
End Class

Public Class ReadCSenseTest
    Inherits Test
    Public Sub New()
        MyBase.New("Read Capacitive Sensor")
        Parameters.Add(New TestParameter("Pad number", 0, TestParameter.eDataType.Decimal16))
    End Sub
    Protected Overrides Function GetReport() As String
        Return String.Empty
    End Function
    Public Overrides Function PerformTest() As Integer
        Dim csenseValue As System.UInt32
        ' The pad reading lands in csenseValue and is shown as unpadded hex only when the call
        ' returns 1.
        Dim ret As Integer = TestEngine.teCapacitiveSensorRead(TestEngine.TestEngineHandle, Parameters(0).Value, csenseValue)
        If (ret = 1) Then
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("Capacitive Sense Pad {0} value: 0x{1:X}", Parameters(0).Value, csenseValue))
            Return ret
        Else
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("Capacitive Sense Pad {0} could not be read", Parameters(0).Value))
            Return ret
        End If
    End Function
End Class

Public Class AppDisableTest
    Inherits Test
    Public Sub New()
        MyBase.New("Disable Application")
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim appId As System.UInt16
        Return TestEngine.teAppDisable(TestEngine.TestEngineHandle, appId)
    End Function
End Class

Public Class CheckLicenseTest
    Inherits Test
    Public Sub New()
        MyBase.New("Check License")
        Parameters.Add(New TestParameter("Feature ID", 0, TestParameter.eDataType.Decimal16))
    End Sub
    Protected Overrides Function GetReport() As String
        Return String.Empty
    End Function
    Public Overrides Function PerformTest() As Integer
        Dim index As Integer
        ' Only one feature is checked per run, because licenseList(0) declares a single element.
        ' results is sized from the same upper bound, so each feature has one result byte at the
        ' same index.
        Dim licenseList(0) As System.UInt16
        licenseList(0) = Parameters(0).Value
        Dim results(licenseList.GetUpperBound(0)) As Byte
        Dim ret As Integer = TestEngine.teCheckLicenses(TestEngine.TestEngineHandle, licenseList.Length, licenseList, results)
        If (ret = 1) Then
            For index = 0 To licenseList.GetUpperBound(0)
                ' Any non-zero result byte counts as licensed.
                mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("Feature {0} is {1}.", licenseList(index), If(results(index) = 0, "unlicensed", "licensed")))
            Next
        Else
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0} FAILED", Name))
        End If
        Return ret
    End Function
End Class

Public Class EnableDutModeTest
    Inherits Test
    Private mExtraResult As String = String.Empty

    Public Sub New()
        MyBase.New("ENABLE DUT MODE")
    End Sub
    ''' <summary>
    ''' Shows whatever the last PerformTest stored. For example, after a successful connect step
    ''' this gives "ENABLE DUT MODE {0} (Device made connectable)".
    ''' </summary>
    Protected Overrides Function GetReport() As String
        Return MyBase.Name + " {0}" + mExtraResult
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lRetVal As Integer = 0

        ' Chips that use QHci go through the HCI calls; all others use the BCCMD calls.
        If TestEngine.ChipUsesQHci Then
            lRetVal = TestEngine.hciSlave(TestEngine.TestEngineHandle)
            ' DUT mode is requested only after hciSlave returns 1, and then its status, not the
            ' hciSlave status, is returned.
            If lRetVal = 1 Then
                mExtraResult = " (Device made connectable)"
                lRetVal = TestEngine.hciEnableDeviceUnderTestMode(TestEngine.TestEngineHandle)
            Else
                mExtraResult = " (Enable Dev Connect error)"
            End If
        Else
            lRetVal = TestEngine.bccmdEnableDeviceConnect(TestEngine.TestEngineHandle)
            If lRetVal = 1 Then
                mExtraResult = " (Device made connectable)"
            ElseIf lRetVal = 2 Then
                mExtraResult = " (Device not made connectable)"
            Else
                mExtraResult = " (Enable Dev Connect error)"
                Return lRetVal
            End If

            ' The test result is the status of this call, so a connect result of 2 does not fail
            ' the test on its own.
            lRetVal = TestEngine.bccmdEnableDeviceUnderTestMode(TestEngine.TestEngineHandle)
        End If

        Return lRetVal
    End Function
End Class

Public Class ProvokeFaultTest
    Inherits Test
    Private mFaultToProvoke As System.UInt16
    Public Sub New()
        MyBase.New("Provoke Fault")
        Parameters.Add(New TestParameter("Fault (hex)", &H0, TestParameter.eDataType.Hexadecimal))
        mRequiresHq = True
    End Sub
    Protected Overrides Function GetReport() As String
        ' The doubled braces escape to a literal {0}, so fault 0x1A gives "Provoke Fault 0x1A
        ' {0}". The value shown is the one stored by the last PerformTest.
        Return String.Format(MyBase.Name + " 0x{0:X} {{0}}", mFaultToProvoke)
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lRetVal As Integer
        ' Stored in a field so that GetReport can show it after the call.
        mFaultToProvoke = Parameters(0).Value

        lRetVal = TestEngine.bccmdProvokeFault(TestEngine.TestEngineHandle, mFaultToProvoke)

        Return lRetVal
    End Function
End Class

Public Class ReadChipVersionTest
    Inherits Test
    Public Sub New()
        MyBase.New("Read Chip Version")
    End Sub
    Protected Overrides Function GetReport() As String
        Return String.Empty
    End Function
    Public Overrides Function PerformTest() As Integer
        ' The value returned by GetChipVersion is used directly as the test status.
        Return TestEngine.GetChipVersion()
    End Function
End Class
