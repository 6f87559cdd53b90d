Namespace Global

    ''' <summary>
    ''' The functions of the vendor library TestEngine.dll that this part calls; a ByVal String goes
    ''' as a plain C string. Each returns 1 on success; an open returns the handle, 0 when it failed.
    ''' </summary>
    Public Class TestEngine

        ''' <summary>
        ''' Only 1 and 4 are named. teGetChipFamily returns a Byte, and converting 2 or 3 to this
        ''' enum gives an unnamed value without any exception, so a Select on it needs a Case Else.
        ''' </summary>
        Public Enum eChipFamily
            CHIP_FAMILY_BERMUDA = 1
            CHIP_FAMILY_ATLAS = 4
        End Enum

        ''' <summary>
        ''' The returned UInteger is the aHandle that every other declaration here takes first,
        ''' except radiotestCalcXtalOffset and teRadGetMaxPayloadLen, which take none. Passing
        ''' Nothing for aTrans sends a null pointer.
        ''' </summary>
        Public Declare Function openTestEngine Lib "TestEngine.dll" (ByVal aTransport As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal aTrans As String, ByVal aBaudRate As UInteger, ByVal aTimeout As Integer, ByVal aDebugPort As Integer) As UInteger
        ''' <summary>
        ''' Returns the same kind of handle as openTestEngine, but takes only the transport string
        ''' and a debug port, with no baud rate or timeout.
        ''' </summary>
        Public Declare Function openTestEngineDebugTrans Lib "TestEngine.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal aTrans As String, ByVal aDebugPort As Integer) As UInteger
        ''' <summary>
        ''' Takes the UInteger from either open function. This class has no fields, so the handle
        ''' lives wherever the caller stores it, and the caller must pass it back here.
        ''' </summary>
        Public Declare Function closeTestEngine Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        ''' <summary>
        ''' Has no ByRef output, so its UInteger result is the only value it yields.
        ''' </summary>
        Public Declare Function teGetLastError Lib "TestEngine.dll" (ByVal aHandle As UInteger) As UInteger
        Public Declare Function teGetChipId Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aChipId As UInteger) As Integer
        ''' <summary>
        ''' The marshaller passes a native buffer sized to the StringBuilder's Capacity and copies
        ''' the text back after the call. aSize should not exceed that Capacity; for example, use
        ''' New StringBuilder(64) with aSize 64.
        ''' </summary>
        Public Declare Function teGetChipDisplayName Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aSize As UInteger, ByVal aName As Text.StringBuilder) As Integer
        ''' <summary>
        ''' aFamily comes back as a Byte, so compare it with CByte(eChipFamily.CHIP_FAMILY_ATLAS) or
        ''' convert it with CType before matching enum members.
        ''' </summary>
        Public Declare Function teGetChipFamily Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aFamily As Byte) As Integer
        Public Declare Function teSupportsHq Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aSupported As Byte) As Integer
        ''' <summary>
        ''' aIndex selects which build id is written to aBuildId, so reading several ids takes one
        ''' call per index.
        ''' </summary>
        Public Declare Function teGetBuildId Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aIndex As UShort, ByRef aBuildId As UInteger) As Integer
        ''' <summary>
        ''' The three arrays go as pointers to their first elements with no lengths, so aMaxReports
        ''' is the only bound the library receives. Each array should hold at least aMaxReports
        ''' elements. Being blittable, they are pinned and show the native writes after the call.
        ''' </summary>
        Public Declare Function hqGetFaultReports Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMaxReports As UShort, ByVal aCodes() As UShort, ByVal aTimestamps() As UInteger, ByVal aRepeats() As UShort, ByRef aNumReports As UShort, ByVal aTimeout As Integer) As Integer
        ''' <summary>
        ''' Unlike teGetChipDisplayName, no buffer size is passed, so the StringBuilder's Capacity
        ''' alone must cover the longest description the library writes.
        ''' </summary>
        Public Declare Function teGetFaultDesc Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aCode As UShort, ByVal aDesc As Text.StringBuilder) As Integer
        Public Declare Function bccmdProvokeFault Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aFault As UShort) As Integer
        Public Declare Function teChipReset Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMode As Integer) As Integer
        Public Declare Function bccmdSetColdReset Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTimeout As Integer) As Integer
        Public Declare Function bccmdSetWarmReset Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTimeout As Integer) As Integer
        Public Declare Function bccmdEnableDeviceConnect Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function bccmdEnableDeviceUnderTestMode Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function hciSlave Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function hciEnableDeviceUnderTestMode Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function hciReset Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        ''' <summary>
        ''' The address comes back as text in a StringBuilder with no size argument, whereas
        ''' psReadBdAddr returns it as three numeric parts.
        ''' </summary>
        Public Declare Function hciReadBdAddr Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aBdAddr As Text.StringBuilder) As Integer
        ''' <summary>
        ''' ULong is 64 bits, so the whole feature set arrives in one output. Test bit n with
        ''' (aFeatures &gt;&gt; n) And 1UL.
        ''' </summary>
        Public Declare Function hciLeReadLocalSupportedFeatures Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aFeatures As ULong) As Integer
        ''' <summary>
        ''' The Byte array goes as a pointer to element 0 with no length argument, so its size is
        ''' set by the library's contract rather than by this declaration.
        ''' </summary>
        Public Declare Function hciSetAfhHostChannelClass Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannelClass() As Byte) As Integer
        ''' <summary>
        ''' Every argument after the handle is a Byte, so converting a value such as 256 with CByte
        ''' throws OverflowException before the call is made. The transmitter form takes Byte
        ''' arguments in the same way.
        ''' </summary>
        Public Declare Function hciLeEnhancedReceiverTest Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aPhy As Byte, ByVal aModIndex As Byte) As Integer
        Public Declare Function hciLeEnhancedTransmitterTest Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aLength As Byte, ByVal aPayload As Byte, ByVal aPhy As Byte) As Integer
        ''' <summary>
        ''' The count comes back through ByRef aNumPackets as a UShort, so it cannot exceed 65535.
        ''' </summary>
        Public Declare Function hciLeTestEnd Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aNumPackets As UShort) As Integer
        Public Declare Function radiotestBle Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aCommand As Byte, ByVal aChannel As Byte, ByVal aLength As Byte, ByVal aPayload As Byte) As Integer
        Public Declare Function hqGetBleRxPktCount Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTimeout As Integer, ByRef aCount As UShort) As Integer
        ''' <summary>
        ''' aData is pinned and written in place, and aLength is the only bound passed with it, so
        ''' the array should hold at least aLength UShort elements. Read only as many as aNumRead
        ''' reports.
        ''' </summary>
        Public Declare Function psRead Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aKey As UInteger, ByVal aStore As UShort, ByVal aLength As UShort, ByVal aData() As UShort, ByRef aNumRead As UShort) As Integer
        ''' <summary>
        ''' Returns three separate outputs of different widths: aLap as UInteger, aUap as Byte and
        ''' aNap as UShort. They are not one packed number.
        ''' </summary>
        Public Declare Function psReadBdAddr Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aLap As UInteger, ByRef aUap As Byte, ByRef aNap As UShort) As Integer
        ''' <summary>
        ''' The offset is a signed Short here and in psWriteXtalOffset, so a value read can be
        ''' written back unchanged.
        ''' </summary>
        Public Declare Function psReadXtalOffset Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aOffset As Short) As Integer
        Public Declare Function psWriteXtalOffset Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aOffset As Short) As Integer
        ''' <summary>
        ''' Takes no handle, so it can run before any open. The offset it computes has the same
        ''' Short type that psWriteXtalOffset accepts.
        ''' </summary>
        Public Declare Function radiotestCalcXtalOffset Lib "TestEngine.dll" (ByVal aNominalMhz As Double, ByVal aActualMhz As Double, ByRef aOffset As Short) As Integer
        Public Declare Function refEpGetRssiDbm Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aFreqMhz As UShort, ByVal aLevel As Double, ByRef aRssiDbm As Double) As Integer
        Public Declare Function get_freq_offset Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aOffsetPpm As Double, ByVal aSamples As Integer) As Integer
        Public Declare Function teMcSetXtalLoadCapacitance Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoadCap As UShort) As Integer
        ''' <summary>
        ''' Takes an unsigned trim but returns a signed Short through aMibValue, so the output can
        ''' be negative even though the input cannot.
        ''' </summary>
        Public Declare Function teMcSetXtalFreqTrim Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTrim As UShort, ByRef aMibValue As Short) As Integer
        ''' <summary>
        ''' aMaxBytes is a Byte, so at most 255 bytes can be requested in one call. aData should
        ''' hold at least aMaxBytes; for example, request 32 with a 32-byte array and read the first
        ''' aLength entries.
        ''' </summary>
        Public Declare Function teNvmTagRead Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTag As UShort, ByVal aMaxBytes As Byte, ByVal aData() As Byte, ByRef aLength As Byte) As Integer
        ''' <summary>
        ''' aLength is also a Byte, so one write carries at most 255 bytes. CByte(data.Length)
        ''' throws OverflowException for longer arrays.
        ''' </summary>
        Public Declare Function teNvmTagWrite Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTag As UShort, ByVal aLength As Byte, ByVal aData() As Byte) As Integer
        ''' <summary>
        ''' Takes a 16-bit mask and value. CUShort(&amp;HFFFF) fits as 65535, while
        ''' CUShort(&amp;H10000) throws OverflowException.
        ''' </summary>
        Public Declare Function bccmdSetPio Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMask As UShort, ByVal aValue As UShort) As Integer
        ''' <summary>
        ''' Returns direction and value together through two ByRef outputs in one call.
        ''' </summary>
        Public Declare Function bccmdGetPio Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aDirection As UShort, ByRef aValue As UShort) As Integer
        ''' <summary>
        ''' The 32-bit forms take UInteger. &amp;HFFFFFFFFL is a Long of 4294967295 and converts
        ''' cleanly, but the Integer literal &amp;HFFFFFFFF is -1, and CUInt(-1) throws
        ''' OverflowException.
        ''' </summary>
        Public Declare Function bccmdSetPio32 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMask As UInteger, ByVal aValue As UInteger) As Integer
        Public Declare Function bccmdGetPio32 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aDirection As UInteger, ByRef aValue As UInteger) As Integer
        ''' <summary>
        ''' aBank selects the bank for a UInteger mask, and aErrLines is written back through ByRef
        ''' after the call.
        ''' </summary>
        Public Declare Function tePioMap Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aBank As UShort, ByVal aMask As UInteger, ByVal aPios As UInteger, ByRef aErrLines As UInteger) As Integer
        Public Declare Function tePioGet Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aBank As UShort, ByRef aDirection As UInteger, ByRef aValue As UInteger) As Integer
        ''' <summary>
        ''' Sets direction and value under one mask per bank, unlike bccmdSetPio32, which takes only
        ''' a mask and value.
        ''' </summary>
        Public Declare Function tePioSet Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aBank As UShort, ByVal aMask As UInteger, ByVal aDirection As UInteger, ByVal aValue As UInteger, ByRef aErrLines As UInteger) As Integer
        Public Declare Function teNfcConfigure Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aEnable As Byte) As Integer
        ''' <summary>
        ''' aDelayMs is a UShort, so the longest delay expressible is 65535.
        ''' </summary>
        Public Declare Function teAdcGet Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aAdc As UShort, ByVal aDelayMs As UShort, ByVal aFlag As UShort, ByRef aValue As UShort) As Integer
        Public Declare Function teCapacitiveSensorRead Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aPad As UShort, ByRef aValue As UInteger) As Integer
        Public Declare Function teAppDisable Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aAppId As UShort) As Integer
        ''' <summary>
        ''' aFeatures is read and aResults is written, and aCount is the only bound given for both.
        ''' Each array should therefore hold at least aCount elements; for example, aCount 2 with
        ''' two feature codes and a two-byte results array.
        ''' </summary>
        Public Declare Function teCheckLicenses Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aCount As UShort, ByVal aFeatures() As UShort, ByVal aResults() As Byte) As Integer
        ''' <summary>
        ''' StartAudioLoopbackTest passes a StreamDevice for aDevice, narrowed to UShort. The id
        ''' written to aSourceId is the one teAudioConnect and teAudioCloseSource take.
        ''' </summary>
        Public Declare Function teAudioOpenSource Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aDevice As UShort, ByVal aChannel As UShort, ByRef aSourceId As UShort) As Integer
        Public Declare Function teAudioOpenSink Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aDevice As UShort, ByVal aChannel As UShort, ByRef aSinkId As UShort) As Integer
        ''' <summary>
        ''' Takes the two ids from the open calls and writes back a transform id, which is the only
        ''' id teAudioDisconnect takes.
        ''' </summary>
        Public Declare Function teAudioConnect Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aSourceId As UShort, ByVal aSinkId As UShort, ByRef aTransformId As UShort) As Integer
        ''' <summary>
        ''' Frequency and amplitude go as UShort. StartAudioToneTest sends its defaults of 1000 and
        ''' 6 unchanged unless the user edits them.
        ''' </summary>
        Public Declare Function teAudioStartTone Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aDevice As UShort, ByVal aChannel As UShort, ByVal aFrequency As UShort, ByVal aAmplitude As UShort) As Integer
        ''' <summary>
        ''' Takes no device or channel, so it cannot target one sink among several.
        ''' </summary>
        Public Declare Function teAudioStopTone Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function teAudioDisconnect Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTransformId As UShort) As Integer
        ''' <summary>
        ''' Each close takes only the UShort id that the matching open wrote back, not the device or
        ''' channel.
        ''' </summary>
        Public Declare Function teAudioCloseSource Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aSourceId As UShort) As Integer
        Public Declare Function teAudioCloseSink Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aSinkId As UShort) As Integer
        ''' <summary>
        ''' The If and Stereo variants add one trailing UShort, aInterface or aChannels, to the same
        ''' frequency, amplitude and offset arguments.
        ''' </summary>
        Public Declare Function radiotestPcmTone Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aFreq As UShort, ByVal aAmplitude As UShort, ByVal aDcOffset As UShort) As Integer
        Public Declare Function radiotestPcmToneIf Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aFreq As UShort, ByVal aAmplitude As UShort, ByVal aDcOffset As UShort, ByVal aInterface As UShort) As Integer
        Public Declare Function radiotestPcmToneStereo Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aFreq As UShort, ByVal aAmplitude As UShort, ByVal aDcOffset As UShort, ByVal aChannels As UShort) As Integer
        ''' <summary>
        ''' Same as radiotestPcmTimingIn with one extra trailing aInterface argument. The Lb and
        ''' ExtLb pairs follow the same pattern.
        ''' </summary>
        Public Declare Function radiotestPcmTimingInIf Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aClockPio As UShort, ByVal aSyncPio As UShort, ByVal aInterface As UShort) As Integer
        Public Declare Function radiotestPcmTimingIn Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aClockPio As UShort, ByVal aSyncPio As UShort) As Integer
        Public Declare Function radiotestPcmLb Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMode As UShort) As Integer
        Public Declare Function radiotestPcmExtLb Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMode As UShort) As Integer
        Public Declare Function radiotestPcmLbIf Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMode As UShort, ByVal aInterface As UShort) As Integer
        Public Declare Function radiotestPcmExtLbIf Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMode As UShort, ByVal aInterface As UShort) As Integer
        Public Declare Function radiotestCtsRtsLb Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function radiotestDeepSleep Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function radiotestStereoCodecLB Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aSampleRate As UShort, ByVal aRoute As UShort) As Integer
        Public Declare Function radiotestPause Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function radiotestRadioStatus Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        ''' <summary>
        ''' hqGetRadioStatus and hqGetRadioStatusArray share one signature: a UShort array with no
        ''' length plus a timeout. The array size is therefore fixed by the library's contract.
        ''' </summary>
        Public Declare Function hqGetRadioStatus Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aStatus() As UShort, ByVal aTimeout As Integer) As Integer
        Public Declare Function radiotestRadioStatusArray Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function hqGetRadioStatusArray Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aStatus() As UShort, ByVal aTimeout As Integer) As Integer
        ''' <summary>
        ''' aModFreq is the only signed argument, a Short, so negative values pass through as-is.
        ''' </summary>
        Public Declare Function radiotestTxstart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aIntPa As UShort, ByVal aExtPa As UShort, ByVal aModFreq As Short) As Integer
        Public Declare Function radiotestTxdata1 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aPower1 As UShort, ByVal aPower2 As UShort) As Integer
        ''' <summary>
        ''' The 2 variants take aCountryCode where the 1, 3 and 4 variants take aLoFreq; the other
        ''' arguments match. Rxdata2 and Ber2 follow the same pattern.
        ''' </summary>
        Public Declare Function radiotestTxdata2 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aCountryCode As UShort, ByVal aPower1 As UShort, ByVal aPower2 As UShort) As Integer
        Public Declare Function radiotestTxdata3 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aPower1 As UShort, ByVal aPower2 As UShort) As Integer
        Public Declare Function radiotestTxdata4 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aPower1 As UShort, ByVal aPower2 As UShort) As Integer
        Public Declare Function radiotestRxstart1 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aHiSide As Byte, ByVal aRxAtten As UShort) As Integer
        Public Declare Function radiotestRxstart2 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aHiSide As Byte, ByVal aRxAtten As UShort, ByVal aSamples As UShort) As Integer
        ''' <summary>
        ''' aRssi should hold at least aSamples elements, since that count is the only bound the
        ''' library receives.
        ''' </summary>
        Public Declare Function hqGetRssi Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTimeout As Integer, ByVal aSamples As UShort, ByVal aRssi() As UShort) As Integer
        Public Declare Function radiotestRxdata1 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aHiSide As Byte, ByVal aRxAtten As UShort) As Integer
        Public Declare Function radiotestRxdata2 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aCountryCode As UShort, ByVal aHiSide As Byte, ByVal aRxAtten As UShort) As Integer
        ''' <summary>
        ''' Fills a UShort stats array, while hqGetBer fills a UInteger array, so one buffer cannot
        ''' serve both.
        ''' </summary>
        Public Declare Function hqGetRxdata Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTimeout As Integer, ByVal aStats() As UShort) As Integer
        ''' <summary>
        ''' aSampleSize is a UInteger, allowing values up to 4294967295, whereas most other counts
        ''' here are UShort.
        ''' </summary>
        Public Declare Function radiotestBer1 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aHiSide As Byte, ByVal aRxAtten As UShort, ByVal aSampleSize As UInteger) As Integer
        Public Declare Function radiotestBer2 Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aCountryCode As UShort, ByVal aHiSide As Byte, ByVal aRxAtten As UShort, ByVal aSampleSize As UInteger) As Integer
        Public Declare Function radiotestBerLoopback Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aPower1 As UShort, ByVal aPower2 As UShort, ByVal aSampleSize As UInteger) As Integer
        Public Declare Function hqGetBer Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTimeout As Integer, ByVal aStats() As UInteger) As Integer
        Public Declare Function radiotestLoopback Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLoFreq As UShort, ByVal aPower1 As UShort, ByVal aPower2 As UShort) As Integer
        Public Declare Function radiotestSettle Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aStartChannel As UShort, ByVal aFinishChannel As UShort) As Integer
        Public Declare Function radiotestCfgFreq Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTxRxInterval As UShort, ByVal aLoopback As UShort, ByVal aReport As UShort) As Integer
        ''' <summary>
        ''' Has the same signature as radiotestCfgFreq; only the last argument's name differs,
        ''' aReport versus aReportMs.
        ''' </summary>
        Public Declare Function radiotestCfgFreqMs Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTxRxInterval As UShort, ByVal aLoopback As UShort, ByVal aReportMs As UShort) As Integer
        Public Declare Function radiotestCfgPkt Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aPacketType As UShort, ByVal aPacketSize As UShort) As Integer
        Public Declare Function radiotestCfgBitError Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aSampleSize As UInteger, ByVal aReset As Byte) As Integer
        Public Declare Function radiotestCfgTxIf Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aOffset As Short) As Integer
        Public Declare Function radiotestCfgXtalFtrim Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTrim As UShort) As Integer
        ''' <summary>
        ''' aUap is a UShort here but a Byte in psReadBdAddr, so a value read there widens without
        ''' loss.
        ''' </summary>
        Public Declare Function radiotestCfgUapLap Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aUap As UShort, ByVal aLap As UInteger) As Integer
        Public Declare Function radiotestCfgIqTrim Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTrim As UShort) As Integer
        Public Declare Function radiotestCfgTxTrim Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTrim As UShort) As Integer
        Public Declare Function radiotestCfgLoLvl Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aLevel As UShort) As Integer
        Public Declare Function radiotestCfgTxPaAtten Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aAtten As UShort) As Integer
        ''' <summary>
        ''' The channel list goes as a pointer with no count argument, so its length is set by the
        ''' library's contract.
        ''' </summary>
        Public Declare Function radiotestCfgHoppingSeq Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannels() As UShort) As Integer
        ''' <summary>
        ''' aPowerDbm is a signed Short, so negative settings are allowed by the type.
        ''' </summary>
        Public Declare Function radiotestCfgTxPower Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aPowerDbm As Short) As Integer
        ''' <summary>
        ''' Takes no handle, so the length for a packet type can be looked up before any open.
        ''' </summary>
        Public Declare Function teRadGetMaxPayloadLen Lib "TestEngine.dll" (ByVal aPacketType As Byte, ByRef aMaxLen As UShort) As Integer
        Public Declare Function teRadStop Lib "TestEngine.dll" (ByVal aHandle As UInteger) As Integer
        Public Declare Function teRadTxCwStart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aPower As Byte) As Integer
        Public Declare Function teRadTxContStart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aPower As Byte, ByVal aType As Byte, ByVal aPatternBits As Byte, ByVal aPattern As UInteger) As Integer
        Public Declare Function teRadRxContStart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTechType As Byte, ByVal aChannel As Byte, ByVal aSwGain As Byte, ByVal aLePhy As Byte) As Integer
        ''' <summary>
        ''' aRssi is an SByte, so the result lies between -128 and 127.
        ''' </summary>
        Public Declare Function teRadRxGetRssi Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aTechType As Byte, ByVal aChannel As Byte, ByVal aSamples As Byte, ByRef aRssi As SByte) As Integer
        ''' <summary>
        ''' teRadTxPktStart and teRadRxPktStart take the same arguments, except that the Rx form has
        ''' no aPower.
        ''' </summary>
        Public Declare Function teRadTxPktStart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannels() As Byte, ByVal aPayload As Byte, ByVal aPacketType As Byte, ByVal aPower As Byte, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal aBdAddr As String, ByVal aHopMode As Byte, ByVal aPayloadLen As UShort, ByVal aLtAddr As Byte, ByVal aReserved As Byte) As Integer
        ''' <summary>
        ''' aPacketLimit is a UShort here, but a UInteger in teRadRxEnhanced.
        ''' </summary>
        Public Declare Function teRadRxPktCfg Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aPacketLimit As UShort) As Integer
        Public Declare Function teRadRxPktStart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannels() As Byte, ByVal aPayload As Byte, ByVal aPacketType As Byte, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal aBdAddr As String, ByVal aHopMode As Byte, ByVal aPayloadLen As UShort, ByVal aLtAddr As Byte, ByVal aReserved As Byte) As Integer
        ''' <summary>
        ''' Six arrays are passed with no length, alongside ByRef payload length and clock offset.
        ''' Each array must be sized to the library's contract before the call.
        ''' </summary>
        Public Declare Function teRadRxGetStats Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aPayloadLen As UShort, ByVal aPackets() As UInteger, ByVal aAccessErrs() As UInteger, ByVal aHecErrs() As UInteger, ByVal aCrcErrs() As UInteger, ByVal aBitErrs() As UInteger, ByVal aRssi() As Short, ByRef aClockOffset As UInteger) As Integer
        ''' <summary>
        ''' Takes twelve arguments after the handle. The trailing aData array has no length
        ''' argument.
        ''' </summary>
        Public Declare Function teRadQhsStart Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aMode As Byte, ByVal aChannel As Byte, ByVal aPayloadLen As UShort, ByVal aPayload As Byte, ByVal aPhyRate As Byte, ByVal aPower As Byte, ByVal aPacketLimit As UShort, ByVal aArg1 As Byte, ByVal aArg2 As Byte, ByVal aArg3 As Byte, ByVal aArg4 As Byte, ByVal aData() As Byte) As Integer
        Public Declare Function teRadLeTxBurst Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aPayloadLen As UShort, ByVal aPayload As Byte, ByVal aPacketType As Byte, ByVal aPower As Byte) As Integer
        ''' <summary>
        ''' aHoldMode is a string, and the transmit form takes separate LE and BR power bytes, where
        ''' the receive form takes a sync threshold and gain.
        ''' </summary>
        Public Declare Function teRadTxEnhanced Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aTxLength As Byte, ByVal aPayloadLen As UShort, ByVal aBitPattern As Byte, ByVal aAccessCode As UInteger, ByVal aPacketType As Byte, ByVal aLtAddr As Byte, ByVal aHopUsage As Byte, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal aHoldMode As String, ByVal aHoldCoarseClock As UInteger, ByVal aPowerLe As Byte, ByVal aPowerBr As Byte) As Integer
        Public Declare Function teRadRxEnhanced Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByVal aChannel As Byte, ByVal aRxLength As Byte, ByVal aPayloadLen As UShort, ByVal aPacketType As Byte, ByVal aExpectedAc As UInteger, ByVal aReceiveType As Byte, ByVal aLtAddr As Byte, ByVal aHopUsage As Byte, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal aHoldMode As String, ByVal aPacketLimit As UInteger, ByVal aSyncThreshold As Byte, ByVal aRxSwGain As Byte) As Integer
        ''' <summary>
        ''' Returns every statistic as one ByRef scalar, unlike teRadRxGetStats, which fills arrays.
        ''' </summary>
        Public Declare Function teRadRxGetStatsEnhanced Lib "TestEngine.dll" (ByVal aHandle As UInteger, ByRef aPackets As UInteger, ByRef aAccessErrs As UInteger, ByRef aHecErrs As UInteger, ByRef aCrcErrs As UInteger, ByRef aBitErrs As UInteger, ByRef aRssi As Short, ByRef aPacketDesc As UInteger) As Integer

    End Class

End Namespace
