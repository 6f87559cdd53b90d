' Starts an LE enhanced transmitter test. The channel, payload length, bit pattern and PHY come
' from four parameters, in that order. PerformTest first ends any earlier LE test through
' EndIfRequired. It then warns if the 2M PHY is paired with a restricted channel, and calls the
' engine. Only a status of 1 records TX as the last good command.
Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports System.ComponentModel


Public Class BleRadioTxTestEnhanced
    Inherits BleRadioTestEnhanced

    ''' <summary>
    ''' PHY codes start at 1: 1M is 1, 2M is 2, and the two coded options are 3 and 4.
    ''' WarnIf2LePhyNotApplicable relies on 2M being 2.
    ''' </summary>
    Private Enum TxPhy As Byte
        <Description("1M")> PHY_1M = 1
        <Description("2M")> PHY_2M
        <Description("Coded S=8")> PHY_CODED_S8
        <Description("Coded S=2")> PHY_CODED_S2
    End Enum

    Public Sub New()

        MyBase.New("BLE TEST TX")

        Parameters.Add(New TestParameter("Channel (0-39)", 0))
        Parameters.Add(New TestParameter("Length (0-255)", 37))
        Parameters.Add(New TestParameter("Bit pattern", 0, , GetType(BitPattern)))
        Parameters.Add(New TestParameter("PHY", 1, , GetType(TxPhy)))

    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer
        Dim Channel As Byte
        Dim Phy As Byte

        Status = EndIfRequired()

        Channel = CByte(Parameters(0).Value)
        Phy = CByte(Parameters(3).Value)

        If (Status = 1) Then
            WarnIf2LePhyNotApplicable(Channel, Phy)

            Status = Global.TestEngine.hciLeEnhancedTransmitterTest(TestEngine.TestEngineHandle, _
                                                     Channel, _
                                                     CByte(Parameters(1).Value), _
                                                     CByte(Parameters(2).Value), _
                                                     Phy)
            If (Status = 1) Then
                mLastGoodCommand = TestCommands.TEST_TX
            End If

        End If

        Return Status
    End Function


End Class
