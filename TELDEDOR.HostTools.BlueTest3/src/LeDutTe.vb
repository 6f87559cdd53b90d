' Drives LE radio tests on the chip behind a connected Device. It chooses between legacy
' radiotest, PS key and HCI commands by chip family and chip type. Each command result passes
' through CheckTeRes, which logs success or failure through the report delegate and returns the
' code unchanged, with 1 meaning success. A test-mode flag, set when a receiver or transmitter
' test starts, lets Lete stop a test only when one is running.
Imports TELDEDOR.HostTools.Common.XapHelperClr

Public Class LeDutTe

    Inherits TELDEDOR.HostTools.Common.TesterInterface.ILeDut

    Public Delegate Sub ReportDelegate(ByVal aMessage As String)

    Private mReportDelegate As ReportDelegate
    Private mTestEngine As Device = Nothing
    Private mConnHandle As UInteger = 0
    Private mTestModeActive As Boolean = False

    ''' <summary>
    ''' The handle is copied once here, so the Device must already be connected; a later reconnect
    ''' is not seen by this object.
    ''' </summary>
    Public Sub New(ByVal aReportDelegate As ReportDelegate, ByVal aTestEngine As Device)
        mReportDelegate = aReportDelegate
        mTestEngine = aTestEngine
        mConnHandle = aTestEngine.TestEngineHandle
    End Sub
    ''' <summary>
    ''' Family 1 chips get a warm reset with 2000 as its argument, and other chips get an HCI reset.
    ''' The test-mode flag is cleared whether or not the reset succeeded.
    ''' </summary>
    Public Overrides Function Reset() As Boolean
        Dim TeRes As Integer = 0

        If mTestEngine.ChipFamily = 1 Then
            TeRes = CheckTeRes(TestEngine.bccmdSetWarmReset(mConnHandle, 2000), "Chip warm reset :")
        Else
            TeRes = CheckTeRes(TestEngine.hciReset(mConnHandle), "HCI reset :")
        End If
        mTestModeActive = False
        Return TeRes = 1
    End Function

    ''' <summary>
    ''' Returns the address as hex text in NAP, UAP, LAP order, or an empty string on any failure.
    ''' The chip-type branch relies on the numeric order of the enum and on GetChipVersion having
    ''' filled in ChipType.
    ''' </summary>
    Public Overrides Function ReadBdAddr() As String
        Dim BdAddr As String = String.Empty
        Dim Lap As UInteger
        Dim Uap As Byte
        Dim Nap As UShort
        Dim TeRes As Integer = 0

        If mTestEngine.ChipFamily = 1 Then ' Xap device
            ' Xap
            TeRes = CheckTeRes(TestEngine.psReadBdAddr(mConnHandle, Lap, Uap, Nap), "Read BD_ADDR :")
        ElseIf mTestEngine.ChipType >= XapHelper.ChipTypes.Jalapeno Then ' AuraC onwards
            Dim localBdAddrStr As New Text.StringBuilder()
            TeRes = CheckTeRes(TestEngine.hciReadBdAddr(mConnHandle, localBdAddrStr), "Read BD_ADDR :")
            If (TeRes = 1) Then
                BdAddr = localBdAddrStr.ToString()
            End If
        Else ' Firepath device

            ' ----------------------------------------------------------------------
            ' Read BD_ADDR from ps or pskey-subsystem index 1, key 8
            ' ----------------------------------------------------------------------
            Dim RawBdAddr(3) As UShort
            Dim WordsRead As UShort

            ' RawBdAddr holds four words, and exactly four must come back.
            TeRes = CheckTeRes(TestEngine.psRead(mConnHandle, 1, 8, CUShort(RawBdAddr.Length), RawBdAddr, WordsRead), "Read BD_ADDR :")
            If TeRes = 1 Then

                If WordsRead <> RawBdAddr.Length Then
                    Report(String.Format("Error reading BD_ADDR, expected {0} words, got {1}", RawBdAddr.Length, WordsRead))
                    TeRes = 0
                Else
                    ' Reconstruct BD_ADDR into LAP, UAP and NAP
                    ' 0xWWNNXXXX XXYYYYYY -> 0xBBBBBB 0xAA 0xBBBB
                    Lap = (CUInt(RawBdAddr(0) And &HFF) << 16) Or RawBdAddr(1)
                    Uap = CByte(RawBdAddr(2) And &HFF)
                    Nap = RawBdAddr(3)
                End If
            End If
        End If

        If TeRes = 1 Then
            ' The HCI path already supplies the text; the other two paths build it here from the
            ' parts.
            If String.IsNullOrEmpty(BdAddr) Then
                BdAddr = String.Format("{0:X4}{1:X2}{2:X6}", Nap, Uap, Lap)
            End If
            Report(String.Format("BD_ADDR = 0x{0}", BdAddr))
        End If

        Return BdAddr

    End Function

    ''' <summary>
    ''' Family 4 chips from Jalapeno onwards use the enhanced receiver test with PHY 1 and
    ''' modulation index 0. Other chips use radiotestBle with 1 as the first argument.
    ''' </summary>
    Public Overrides Function Lert(ByVal aChannel As Byte) As Boolean
        Dim Result As Boolean
        If mTestEngine.ChipFamily = 4 AndAlso mTestEngine.ChipType >= XapHelper.ChipTypes.Jalapeno Then
            Result = Leert(aChannel, 1, 0)
        Else
            Dim TeRes As Integer = CheckTeRes(TestEngine.radiotestBle(mConnHandle, 1, aChannel, 0, 0), "BLE TEST RX")

            If TeRes = 1 Then
                mTestModeActive = True
            End If
            Result = (TeRes = 1)
        End If

        Return Result
    End Function

    Public Overrides Function Lett(ByVal aChannel As Byte, ByVal aLength As Byte, ByVal aPayloadType As Byte) As Boolean
        Dim Result As Boolean
        If mTestEngine.ChipFamily = 4 AndAlso mTestEngine.ChipType >= XapHelper.ChipTypes.Jalapeno Then
            Result = Leett(aChannel, aLength, aPayloadType, 1)
        Else
            ' Here the first argument is 2, where the receiver start uses 1 and the stop uses 0.
            Dim TeRes As Integer = CheckTeRes(TestEngine.radiotestBle(mConnHandle, 2, aChannel, aLength, aPayloadType), "BLE TEST TX")

            If TeRes = 1 Then
                mTestModeActive = True
            End If

            Result = (TeRes = 1)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Sets the test-mode flag only on success, so Lete ignores a start that failed.
    ''' </summary>
    Public Overrides Function Leert(ByVal aChannel As Byte, ByVal aPhy As Byte, ByVal aModIndex As Byte) As Boolean
        Dim TeRes As Integer = CheckTeRes(TestEngine.hciLeEnhancedReceiverTest(mConnHandle, aChannel, aPhy, aModIndex), "BLE TEST RX")

        If TeRes = 1 Then
            mTestModeActive = True
        End If

        Leert = (TeRes = 1)

    End Function

    Public Overrides Function Leett(ByVal aChannel As Byte, ByVal aLength As Byte, ByVal aPayloadType As Byte, aPhy As Byte) As Boolean
        Dim TeRes As Integer = CheckTeRes(TestEngine.hciLeEnhancedTransmitterTest(mConnHandle, aChannel, aLength, aPayloadType, aPhy), "BLE TEST TX")
        If TeRes = 1 Then
            mTestModeActive = True
        End If

        Leett = (TeRes = 1)

    End Function

    ''' <summary>
    ''' Returns True without any call when no test is running, and aNumPackets is left unchanged.
    ''' Family 4 chips from Nahum5021 onwards end the test with an HCI command that returns the
    ''' packet count. Other chips stop through radiotestBle and, when receiving, read the count with
    ''' a separate call.
    ''' </summary>
    Public Overrides Function Lete(ByVal aRxRunning As Boolean, ByRef aNumPackets As UShort) As Boolean

        Dim TeRes As Integer = 1

        If mTestModeActive = True Then
            If mTestEngine.ChipFamily = 4 AndAlso mTestEngine.ChipType >= XapHelper.ChipTypes.Nahum5021 Then
                TeRes = CheckTeRes(TestEngine.hciLeTestEnd(mConnHandle, aNumPackets), "BLE TEST END")
                If TeRes = 1 Then
                    mTestModeActive = False
                End If
            Else
                TeRes = CheckTeRes(TestEngine.radiotestBle(mConnHandle, 0, 0, 0, 0), "BLE TEST END")
                If TeRes = 1 Then
                    mTestModeActive = False
                    If aRxRunning Then
                        ' The stop has already succeeded at this point, so the flag stays cleared
                        ' even if reading the count fails.
                        TeRes = CheckTeRes(TestEngine.hqGetBleRxPktCount(mConnHandle, 1000, aNumPackets), "Get Rx Results")
                    End If
                End If
            End If

            If TeRes = 1 Then
                If aRxRunning = True Then
                    Report(String.Format("Packets received = {0}", aNumPackets))
                End If
            End If
        End If

        Lete = TeRes = 1

    End Function

    ''' <summary>
    ''' aFeatures is zeroed first, so unsupported chips return True with no features set. This path
    ''' logs by itself rather than through CheckTeRes.
    ''' </summary>
    Public Overrides Function Lerlsf(ByRef aFeatures As ULong) As Boolean

        Dim TeRes As Integer = 1
        aFeatures = 0

        If mTestEngine.ChipFamily = 4 AndAlso mTestEngine.ChipType >= XapHelper.ChipTypes.Aura Then
            TeRes = TestEngine.hciLeReadLocalSupportedFeatures(mConnHandle, aFeatures)
            If TeRes = 1 Then
                Report(String.Format("LE Features mask = 0x{0:X16}", aFeatures))
            Else
                Report("Error reading LE Local Supported Features")
            End If
        Else
            Report("LE supported features not read, no features reported")
        End If

        Lerlsf = TeRes = 1
    End Function

    ''' <summary>
    ''' Logs "&lt;name&gt; successful" or "&lt;name&gt; failed" and returns the code unchanged, so
    ''' callers can compare it with 1.
    ''' </summary>
    Private Function CheckTeRes(ByVal aResult As Integer, ByVal aName As String) As Integer

        If aResult = 1 Then
            Report(String.Format("{0} successful", aName))
        Else
            Report(String.Format("{0} failed", aName))
        End If
        Return aResult

    End Function
    Private Sub Report(ByVal aMessage As String)

        mReportDelegate(aMessage)

    End Sub
End Class
