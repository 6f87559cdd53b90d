/* Stand-in for the vendor library TestEngine.dll and the chip behind it, built into
   libTestEngine.so, which Mono loads for "TestEngine.dll". Plain: each function declared in
   TELDEDOR.HostTools.BlueTest3/src/TestEngine.vb writes one line, its name and arguments, to
   standard error and returns 1, filling its outputs with simple values. It keeps only what the
   code reads back after writing: NVM tags, PS keys (the xtal offset among them), PIO lines and
   a provoked fault, which the next fault poll reports once. An open naming no port fails.
   Environment: TE_FAMILY (default 4), TE_CHIP_ID (default 0x00300000), TE_CHIP_NAME, TE_HQ
   (1 = HQ supported, default 1), TE_FAIL (names of functions that return 0 (radiotestPcmTimingInIf: 2), comma-separated,
   or * for every call after open). */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <math.h>
#include <time.h>

typedef uint8_t u8; typedef uint16_t u16; typedef uint32_t u32; typedef int16_t s16;

static unsigned long env(const char *aName, unsigned long aDefault)
{
    const char *v = getenv(aName);
    return v && *v ? strtoul(v, NULL, 0) : aDefault;
}

static int failing(const char *aFn)
{
    const char *f = getenv("TE_FAIL"), *p;
    size_t n = strlen(aFn);
    if (!f || !*f) return 0;
    if (!strcmp(f, "*")) return strncmp(aFn, "open", 4) != 0;
    for (p = f; (p = strstr(p, aFn)) != NULL; p += n)
        if ((p == f || p[-1] == ',') && (p[n] == ',' || !p[n])) return 1;
    return 0;
}

/* Logs "name(arguments)"; true when the call is to fail. */
static int call(const char *aFn, const char *aFmt, ...)
{
    char line[4096];
    va_list ap;
    int n = snprintf(line, sizeof line - 2, "TestEngine: %s(", aFn);
    va_start(ap, aFmt);
    vsnprintf(line + n, sizeof line - 2 - n, aFmt, ap);
    va_end(ap);
    strcat(line, ")\n");
    fputs(line, stderr);
    return failing(aFn);
}
#define CALL(...) if (call(__func__, __VA_ARGS__)) return 0
#define FN(name, params, ...) int name params { CALL(__VA_ARGS__); return 1; }

/* Formats aCount bytes (aKind 0), words (1) as "{a, b}", or bytes as hex digits (2) into aBuf. */
static const char *list(char *aBuf, const void *aData, int aCount, int aKind)
{
    int i, n = 0;
    if (!aData) return "NULL";
    for (i = 0; i < aCount; i++)
        n += aKind == 2 ? sprintf(aBuf + n, "%02X", ((const u8 *)aData)[i])
                        : sprintf(aBuf + n, i ? ", %u" : "{%u", aKind ? ((const u16 *)aData)[i] : ((const u8 *)aData)[i]);
    strcpy(aBuf + n, aKind == 2 ? "" : n ? "}" : "{}");
    return aBuf;
}

/* What the chip keeps. */
static struct { u16 tag; u8 len; u8 data[255]; } nvm[64];
static struct { u32 key; u16 len; u16 data[64]; } ps[64];
static int nNvm, nPs;
static u32 pioDir[16], pioValue[16];
static u32 pendingFault;   /* bit 16 set: a fault is waiting, code in the low half */
static u32 nextHandle = 1, nextId = 1;
static u16 rxPayloadLen;

#define PSKEY_XTAL_OFFSET 9619

static int findPs(u32 aKey, int aAdd)
{
    int i;
    for (i = 0; i < nPs; i++) if (ps[i].key == aKey) return i;
    if (!aAdd || nPs == 64) return -1;
    ps[nPs].key = aKey;
    return nPs++;
}

static int findNvm(u16 aTag, int aAdd)
{
    int i;
    for (i = 0; i < nNvm; i++) if (nvm[i].tag == aTag) return i;
    if (!aAdd || nNvm == 64) return -1;
    nvm[nNvm].tag = aTag;
    return nNvm++;
}

static void setPio(u16 aBank, u32 aMask, u32 aDirection, u32 aValue)
{
    pioDir[aBank] = (pioDir[aBank] & ~aMask) | (aDirection & aMask);
    pioValue[aBank] = (pioValue[aBank] & ~aMask) | (aValue & aMask);
}

/* Connection and chip identity */
u32 openTestEngine(int aTransport, const char *aTrans, u32 aBaudRate, int aTimeout, int aDebugPort)
{
    call(__func__, "%d, \"%s\", %u, %d, %d", aTransport, aTrans ? aTrans : "(null)", aBaudRate, aTimeout, aDebugPort);
    return aTrans && *aTrans ? nextHandle++ : 0;
}
u32 openTestEngineDebugTrans(const char *aTrans, int aDebugPort)
{
    call(__func__, "\"%s\", %d", aTrans ? aTrans : "(null)", aDebugPort);
    return aTrans && *aTrans ? nextHandle++ : 0;
}
FN(closeTestEngine, (u32 h), "%u", h)
u32 teGetLastError(u32 h) { call(__func__, "%u", h); return h ? 0 : 0xFFFFFFFFu; }
int teGetChipId(u32 h, u32 *aId) { CALL("%u", h); *aId = env("TE_CHIP_ID", 0x00300000); return 1; }
int teGetChipFamily(u32 h, u8 *aFamily) { CALL("%u", h); *aFamily = env("TE_FAMILY", 4); return 1; }
int teSupportsHq(u32 h, u8 *aHq) { CALL("%u", h); *aHq = env("TE_HQ", 1) != 0; return 1; }
int teGetChipDisplayName(u32 h, u32 aSize, char *aName)
{
    const char *n = getenv("TE_CHIP_NAME");
    CALL("%u, %u", h, aSize);
    snprintf(aName, aSize, "%s", n && *n ? n : "Stand-in chip");
    return 1;
}
int teGetBuildId(u32 h, u16 aIndex, u32 *aId) { CALL("%u, %u", h, aIndex); *aId = 1000 + aIndex; return 1; }

/* Faults and resets */
int bccmdProvokeFault(u32 h, u16 aFault)
{
    CALL("%u, 0x%X", h, aFault);
    __atomic_store_n(&pendingFault, 0x10000u | aFault, __ATOMIC_SEQ_CST);
    return 1;
}
int hqGetFaultReports(u32 h, u16 aMax, u16 *aCodes, u32 *aTimestamps, u16 *aRepeats, u16 *aNum, int aTimeout)
{
    u32 f;
    CALL("%u, %u, %d", h, aMax, aTimeout);
    f = __atomic_exchange_n(&pendingFault, 0, __ATOMIC_SEQ_CST);
    *aNum = 0;
    if (f && aMax) {
        aCodes[0] = (u16)f;
        aTimestamps[0] = (u32)time(NULL);
        aRepeats[0] = 1;
        *aNum = 1;
    }
    return 1;
}
int teGetFaultDesc(u32 h, u16 aCode, char *aDesc) { CALL("%u, 0x%X", h, aCode); sprintf(aDesc, "Fault 0x%04X provoked", aCode); return 1; }
FN(teChipReset, (u32 h, int aMode), "%u, %d", h, aMode)
FN(bccmdSetColdReset, (u32 h, int aTimeout), "%u, %d", h, aTimeout)
FN(bccmdSetWarmReset, (u32 h, int aTimeout), "%u, %d", h, aTimeout)

/* DUT mode, HCI and BLE */
FN(bccmdEnableDeviceConnect, (u32 h), "%u", h)
FN(bccmdEnableDeviceUnderTestMode, (u32 h), "%u", h)
FN(hciSlave, (u32 h), "%u", h)
FN(hciEnableDeviceUnderTestMode, (u32 h), "%u", h)
FN(hciReset, (u32 h), "%u", h)
int hciReadBdAddr(u32 h, char *aBdAddr) { CALL("%u", h); strcpy(aBdAddr, "00025B00FF01"); return 1; }
int hciLeReadLocalSupportedFeatures(u32 h, uint64_t *aFeatures) { CALL("%u", h); *aFeatures = 1; return 1; }
int hciSetAfhHostChannelClass(u32 h, const u8 *aClass) { char b[128]; CALL("%u, %s", h, list(b, aClass, 10, 2)); return 1; }
FN(hciLeEnhancedReceiverTest, (u32 h, u8 aChannel, u8 aPhy, u8 aModIndex), "%u, %u, %u, %u", h, aChannel, aPhy, aModIndex)
FN(hciLeEnhancedTransmitterTest, (u32 h, u8 aChannel, u8 aLength, u8 aPayload, u8 aPhy), "%u, %u, %u, %u, %u", h, aChannel, aLength, aPayload, aPhy)
int hciLeTestEnd(u32 h, u16 *aNum) { CALL("%u", h); *aNum = 100; return 1; }
FN(radiotestBle, (u32 h, u8 aCommand, u8 aChannel, u8 aLength, u8 aPayload), "%u, %u, %u, %u, %u", h, aCommand, aChannel, aLength, aPayload)
int hqGetBleRxPktCount(u32 h, int aTimeout, u16 *aCount) { CALL("%u, %d", h, aTimeout); *aCount = 100; return 1; }

/* PS keys, NVM tags, xtal */
int psRead(u32 h, u32 aKey, u16 aStore, u16 aLength, u16 *aData, u16 *aNumRead)
{
    int i = findPs(aKey, 0);
    CALL("%u, %u, %u, %u", h, aKey, aStore, aLength);
    memset(aData, 0, aLength * sizeof *aData);
    *aNumRead = aLength;
    if (i >= 0) {
        *aNumRead = ps[i].len < aLength ? ps[i].len : aLength;
        memcpy(aData, ps[i].data, *aNumRead * sizeof *aData);
    }
    return 1;
}
int psReadBdAddr(u32 h, u32 *aLap, u8 *aUap, u16 *aNap) { CALL("%u", h); *aLap = 0x00FF01; *aUap = 0x5B; *aNap = 0x0002; return 1; }
int psReadXtalOffset(u32 h, s16 *aOffset)
{
    int i = findPs(PSKEY_XTAL_OFFSET, 0);
    CALL("%u", h);
    *aOffset = i >= 0 ? (s16)ps[i].data[0] : 0;
    return 1;
}
int psWriteXtalOffset(u32 h, s16 aOffset)
{
    int i;
    CALL("%u, %d", h, aOffset);
    if ((i = findPs(PSKEY_XTAL_OFFSET, 1)) < 0) return 0;
    ps[i].len = 1;
    ps[i].data[0] = (u16)aOffset;
    return 1;
}
/* The offset in ppm of the actual from the nominal frequency. */
int radiotestCalcXtalOffset(double aNominal, double aActual, s16 *aOffset)
{
    double ppm;
    CALL("%g, %g", aNominal, aActual);
    if (aNominal == 0 || aActual == 0) return 0;
    ppm = round((aActual - aNominal) / aNominal * 1e6);
    if (ppm < INT16_MIN || ppm > INT16_MAX) return 0;
    *aOffset = (s16)ppm;
    return 1;
}
int refEpGetRssiDbm(u32 h, u16 aFreq, double aLevel, double *aRssi) { CALL("%u, %u, %g", h, aFreq, aLevel); *aRssi = -50; return 1; }
int get_freq_offset(u32 h, double *aPpm, int aSamples) { CALL("%u, %d", h, aSamples); *aPpm = 1.5; return 1; }
FN(teMcSetXtalLoadCapacitance, (u32 h, u16 aLoadCap), "%u, %u", h, aLoadCap)
int teMcSetXtalFreqTrim(u32 h, u16 aTrim, s16 *aMib) { CALL("%u, 0x%X", h, aTrim); *aMib = (s16)aTrim; return 1; }
int teNvmTagRead(u32 h, u16 aTag, u8 aMax, u8 *aData, u8 *aLength)
{
    int i = findNvm(aTag, 0);
    CALL("%u, %u, %u", h, aTag, aMax);
    memset(aData, 0, aMax);
    *aLength = aMax;
    if (i >= 0) {
        *aLength = nvm[i].len < aMax ? nvm[i].len : aMax;
        memcpy(aData, nvm[i].data, *aLength);
    }
    return 1;
}
int teNvmTagWrite(u32 h, u16 aTag, u8 aLength, const u8 *aData)
{
    char b[1024];
    int i;
    CALL("%u, %u, %u, %s", h, aTag, aLength, list(b, aData, aLength, 2));
    if ((i = findNvm(aTag, 1)) < 0) return 0;
    nvm[i].len = aLength;
    memcpy(nvm[i].data, aData, aLength);
    return 1;
}

/* PIO lines; the 16- and 32-line calls use bank 0 */
int bccmdSetPio(u32 h, u16 aMask, u16 aValue) { CALL("%u, 0x%04X, 0x%04X", h, aMask, aValue); setPio(0, aMask, aMask, aValue); return 1; }
int bccmdGetPio(u32 h, u16 *aDir, u16 *aValue) { CALL("%u", h); *aDir = (u16)pioDir[0]; *aValue = (u16)pioValue[0]; return 1; }
int bccmdSetPio32(u32 h, u32 aMask, u32 aValue) { CALL("%u, 0x%08X, 0x%08X", h, aMask, aValue); setPio(0, aMask, aMask, aValue); return 1; }
int bccmdGetPio32(u32 h, u32 *aDir, u32 *aValue) { CALL("%u", h); *aDir = pioDir[0]; *aValue = pioValue[0]; return 1; }
int tePioMap(u32 h, u16 aBank, u32 aMask, u32 aPios, u32 *aErrLines)
{
    CALL("%u, %u, 0x%08X, 0x%08X", h, aBank, aMask, aPios);
    *aErrLines = aBank < 16 ? 0 : aMask;
    return aBank < 16;
}
int tePioGet(u32 h, u16 aBank, u32 *aDir, u32 *aValue)
{
    CALL("%u, %u", h, aBank);
    if (aBank >= 16) return 0;
    *aDir = pioDir[aBank];
    *aValue = pioValue[aBank];
    return 1;
}
int tePioSet(u32 h, u16 aBank, u32 aMask, u32 aDir, u32 aValue, u32 *aErrLines)
{
    CALL("%u, %u, 0x%08X, 0x%08X, 0x%08X", h, aBank, aMask, aDir, aValue);
    *aErrLines = aBank < 16 ? 0 : aMask;
    if (aBank >= 16) return 0;
    setPio(aBank, aMask, aDir, aValue);
    return 1;
}

/* Other chip functions */
FN(teNfcConfigure, (u32 h, u8 aEnable), "%u, %u", h, aEnable)
int teAdcGet(u32 h, u16 aAdc, u16 aDelay, u16 aFlag, u16 *aValue) { CALL("%u, %u, %u, %u", h, aAdc, aDelay, aFlag); *aValue = 0x200; return 1; }
int teCapacitiveSensorRead(u32 h, u16 aPad, u32 *aValue) { CALL("%u, %u", h, aPad); *aValue = 0x1000; return 1; }
FN(teAppDisable, (u32 h, u16 aAppId), "%u, %u", h, aAppId)
int teCheckLicenses(u32 h, u16 aCount, const u16 *aFeatures, u8 *aResults)
{
    char b[512];
    CALL("%u, %u, %s", h, aCount, list(b, aFeatures, aCount < 64 ? aCount : 64, 1));
    memset(aResults, 1, aCount);
    return 1;
}

/* Audio and PCM */
int teAudioOpenSource(u32 h, u16 aDevice, u16 aChannel, u16 *aId) { CALL("%u, %u, %u", h, aDevice, aChannel); *aId = (u16)nextId++; return 1; }
int teAudioOpenSink(u32 h, u16 aDevice, u16 aChannel, u16 *aId) { CALL("%u, %u, %u", h, aDevice, aChannel); *aId = (u16)nextId++; return 1; }
int teAudioConnect(u32 h, u16 aSource, u16 aSink, u16 *aId) { CALL("%u, %u, %u", h, aSource, aSink); *aId = (u16)nextId++; return 1; }
FN(teAudioStartTone, (u32 h, u16 aDevice, u16 aChannel, u16 aFreq, u16 aAmplitude), "%u, %u, %u, %u, %u", h, aDevice, aChannel, aFreq, aAmplitude)
FN(teAudioStopTone, (u32 h), "%u", h)
FN(teAudioDisconnect, (u32 h, u16 aId), "%u, %u", h, aId)
FN(teAudioCloseSource, (u32 h, u16 aId), "%u, %u", h, aId)
FN(teAudioCloseSink, (u32 h, u16 aId), "%u, %u", h, aId)
FN(radiotestPcmTone, (u32 h, u16 aFreq, u16 aAmpl, u16 aDc), "%u, %u, %u, %u", h, aFreq, aAmpl, aDc)
FN(radiotestPcmToneIf, (u32 h, u16 aFreq, u16 aAmpl, u16 aDc, u16 aIf), "%u, %u, %u, 0x%X, %u", h, aFreq, aAmpl, aDc, aIf)
FN(radiotestPcmToneStereo, (u32 h, u16 aFreq, u16 aAmpl, u16 aDc, u16 aChannels), "%u, %u, %u, 0x%X, %u", h, aFreq, aAmpl, aDc, aChannels)
/* A failing call answers 2, "not supported", as a chip without PCM interfaces does. */
int radiotestPcmTimingInIf(u32 h, u16 aClockPio, u16 aSyncPio, u16 aIf)
{
    return call(__func__, "%u, 0x%X, 0x%X, 0x%X", h, aClockPio, aSyncPio, aIf) ? 2 : 1;
}
FN(radiotestPcmTimingIn, (u32 h, u16 aClockPio, u16 aSyncPio), "%u, %u, %u", h, aClockPio, aSyncPio)
FN(radiotestPcmLb, (u32 h, u16 aMode), "%u, %u", h, aMode)
FN(radiotestPcmExtLb, (u32 h, u16 aMode), "%u, %u", h, aMode)
FN(radiotestPcmLbIf, (u32 h, u16 aMode, u16 aIf), "%u, 0x%X, %u", h, aMode, aIf)
FN(radiotestPcmExtLbIf, (u32 h, u16 aMode, u16 aIf), "%u, 0x%X, %u", h, aMode, aIf)
FN(radiotestStereoCodecLB, (u32 h, u16 aRate, u16 aRoute), "%u, %u, %u", h, aRate, aRoute)
FN(radiotestCtsRtsLb, (u32 h), "%u", h)
FN(radiotestDeepSleep, (u32 h), "%u", h)

/* Legacy radio tests */
FN(radiotestPause, (u32 h), "%u", h)
FN(radiotestRadioStatus, (u32 h), "%u", h)
FN(radiotestRadioStatusArray, (u32 h), "%u", h)
int hqGetRadioStatus(u32 h, u16 *aStatus, int aTimeout) { int i; CALL("%u, %d", h, aTimeout); for (i = 0; i < 8; i++) aStatus[i] = i; return 1; }
int hqGetRadioStatusArray(u32 h, u16 *aStatus, int aTimeout) { int i; CALL("%u, %d", h, aTimeout); for (i = 0; i < 11; i++) aStatus[i] = i; return 1; }
FN(radiotestTxstart, (u32 h, u16 aLo, u16 aIntPa, u16 aExtPa, s16 aMod), "%u, %u, %u, %u, %d", h, aLo, aIntPa, aExtPa, aMod)
FN(radiotestTxdata1, (u32 h, u16 aLo, u16 aP1, u16 aP2), "%u, %u, 0x%X, 0x%X", h, aLo, aP1, aP2)
FN(radiotestTxdata2, (u32 h, u16 aCc, u16 aP1, u16 aP2), "%u, %u, 0x%X, 0x%X", h, aCc, aP1, aP2)
FN(radiotestTxdata3, (u32 h, u16 aLo, u16 aP1, u16 aP2), "%u, %u, 0x%X, 0x%X", h, aLo, aP1, aP2)
FN(radiotestTxdata4, (u32 h, u16 aLo, u16 aP1, u16 aP2), "%u, %u, 0x%X, 0x%X", h, aLo, aP1, aP2)
FN(radiotestRxstart1, (u32 h, u16 aLo, u8 aHi, u16 aAtten), "%u, %u, %u, %u", h, aLo, aHi, aAtten)
FN(radiotestRxstart2, (u32 h, u16 aLo, u8 aHi, u16 aAtten, u16 aSamples), "%u, %u, %u, %u, %u", h, aLo, aHi, aAtten, aSamples)
int hqGetRssi(u32 h, int aTimeout, u16 aSamples, u16 *aRssi) { int i; CALL("%u, %d, %u", h, aTimeout, aSamples); for (i = 0; i < aSamples; i++) aRssi[i] = 60; return 1; }
FN(radiotestRxdata1, (u32 h, u16 aLo, u8 aHi, u16 aAtten), "%u, %u, %u, %u", h, aLo, aHi, aAtten)
FN(radiotestRxdata2, (u32 h, u16 aCc, u8 aHi, u16 aAtten), "%u, %u, %u, %u", h, aCc, aHi, aAtten)
int hqGetRxdata(u32 h, int aTimeout, u16 *aStats)
{
    static const u16 s[5] = {100, 99, 1, 60, 60};
    CALL("%u, %d", h, aTimeout);
    memcpy(aStats, s, sizeof s);
    return 1;
}
FN(radiotestBer1, (u32 h, u16 aLo, u8 aHi, u16 aAtten, u32 aSize), "%u, %u, %u, %u, %u", h, aLo, aHi, aAtten, aSize)
FN(radiotestBer2, (u32 h, u16 aCc, u8 aHi, u16 aAtten, u32 aSize), "%u, %u, %u, %u, %u", h, aCc, aHi, aAtten, aSize)
FN(radiotestBerLoopback, (u32 h, u16 aLo, u16 aP1, u16 aP2, u32 aSize), "%u, %u, 0x%X, 0x%X, %u", h, aLo, aP1, aP2, aSize)
int hqGetBer(u32 h, int aTimeout, u32 *aStats)
{
    static const u32 s[9] = {10000, 25, 0, 100, 100, 0, 0, 0, 0};
    CALL("%u, %d", h, aTimeout);
    memcpy(aStats, s, sizeof s);
    return 1;
}
FN(radiotestLoopback, (u32 h, u16 aLo, u16 aP1, u16 aP2), "%u, %u, 0x%X, 0x%X", h, aLo, aP1, aP2)
FN(radiotestSettle, (u32 h, u16 aStart, u16 aFinish), "%u, %u, %u", h, aStart, aFinish)
FN(radiotestCfgFreq, (u32 h, u16 aTxRx, u16 aLoop, u16 aReport), "%u, %u, %u, %u", h, aTxRx, aLoop, aReport)
FN(radiotestCfgFreqMs, (u32 h, u16 aTxRx, u16 aLoop, u16 aReport), "%u, %u, %u, %u", h, aTxRx, aLoop, aReport)
FN(radiotestCfgPkt, (u32 h, u16 aType, u16 aSize), "%u, %u, %u", h, aType, aSize)
FN(radiotestCfgBitError, (u32 h, u32 aSize, u8 aReset), "%u, %u, %u", h, aSize, aReset)
FN(radiotestCfgTxIf, (u32 h, s16 aOffset), "%u, %d", h, aOffset)
FN(radiotestCfgXtalFtrim, (u32 h, u16 aTrim), "%u, 0x%X", h, aTrim)
FN(radiotestCfgUapLap, (u32 h, u16 aUap, u32 aLap), "%u, 0x%X, 0x%X", h, aUap, aLap)
FN(radiotestCfgIqTrim, (u32 h, u16 aTrim), "%u, 0x%X", h, aTrim)
FN(radiotestCfgTxTrim, (u32 h, u16 aTrim), "%u, %u", h, aTrim)
FN(radiotestCfgLoLvl, (u32 h, u16 aLevel), "%u, %u", h, aLevel)
FN(radiotestCfgTxPaAtten, (u32 h, u16 aAtten), "%u, %u", h, aAtten)
int radiotestCfgHoppingSeq(u32 h, const u16 *aSeq) { char b[128]; CALL("%u, %s", h, list(b, aSeq, 5, 1)); return 1; }
FN(radiotestCfgTxPower, (u32 h, s16 aDbm), "%u, %d", h, aDbm)

/* Q-HCI radio tests */
/* Largest payload of each packet type (Bluetooth BR/EDR, LE and QHS); 0 for an unknown type. */
int teRadGetMaxPayloadLen(u8 aType, u16 *aMax)
{
    static const u16 k[][2] = {{0, 0}, {1, 0}, {2, 18}, {3, 17}, {4, 27}, {5, 10}, {6, 20}, {7, 30}, {8, 9},
        {9, 29}, {10, 121}, {11, 183}, {14, 224}, {15, 339}, {23, 30}, {28, 120}, {29, 180}, {36, 54},
        {40, 83}, {42, 367}, {43, 552}, {46, 679}, {47, 1021}, {54, 60}, {55, 90}, {60, 360}, {61, 540},
        {64, 255}, {65, 255}, {66, 255}, {67, 255}, {82, 1023}, {83, 1023}, {84, 1023}, {85, 1023}, {86, 1023}};
    unsigned i;
    CALL("%u", aType);
    for (i = 0; i < sizeof k / sizeof k[0]; i++)
        if (k[i][0] == aType) { *aMax = k[i][1]; return 1; }
    return 0;
}
FN(teRadStop, (u32 h), "%u", h)
FN(teRadTxCwStart, (u32 h, u8 aChannel, u8 aPower), "%u, %u, %u", h, aChannel, aPower)
FN(teRadTxContStart, (u32 h, u8 aChannel, u8 aPower, u8 aType, u8 aBits, u32 aPattern), "%u, %u, %u, %u, %u, 0x%X", h, aChannel, aPower, aType, aBits, aPattern)
FN(teRadRxContStart, (u32 h, u8 aTech, u8 aChannel, u8 aGain, u8 aPhy), "%u, %u, %u, %u, %u", h, aTech, aChannel, aGain, aPhy)
int teRadRxGetRssi(u32 h, u8 aTech, u8 aChannel, u8 aSamples, int8_t *aRssi) { CALL("%u, %u, %u, %u", h, aTech, aChannel, aSamples); *aRssi = -60; return 1; }
int teRadTxPktStart(u32 h, const u8 *aChannels, u8 aPayload, u8 aType, u8 aPower, const char *aBdAddr, u8 aHop, u16 aLen, u8 aLt, u8 aReserved)
{
    char b[64];
    CALL("%u, %s, %u, %u, %u, \"%s\", %u, %u, %u, %u", h, list(b, aChannels, 5, 0), aPayload, aType, aPower, aBdAddr, aHop, aLen, aLt, aReserved);
    return 1;
}
FN(teRadRxPktCfg, (u32 h, u16 aLimit), "%u, %u", h, aLimit)
int teRadRxPktStart(u32 h, const u8 *aChannels, u8 aPayload, u8 aType, const char *aBdAddr, u8 aHop, u16 aLen, u8 aLt, u8 aReserved)
{
    char b[64];
    CALL("%u, %s, %u, %u, \"%s\", %u, %u, %u, %u", h, list(b, aChannels, 5, 0), aPayload, aType, aBdAddr, aHop, aLen, aLt, aReserved);
    rxPayloadLen = aLen;
    return 1;
}
int teRadRxGetStats(u32 h, u16 *aLen, u32 *aPkts, u32 *aAcc, u32 *aHec, u32 *aCrc, u32 *aBits, s16 *aRssi, u32 *aClock)
{
    int i;
    CALL("%u", h);
    *aLen = rxPayloadLen;
    for (i = 0; i < 5; i++) { aPkts[i] = 100; aAcc[i] = aHec[i] = aCrc[i] = 1; aBits[i] = 50; aRssi[i] = -60; }
    *aClock = 0;
    return 1;
}
int teRadQhsStart(u32 h, u8 aMode, u8 aChannel, u16 aLen, u8 aPayload, u8 aRate, u8 aPower, u16 aLimit, u8 a1, u8 a2, u8 a3, u8 a4, const u8 *aData)
{
    CALL("%u, %u, %u, %u, %u, %u, %u, %u, %u, %u, %u, %u, %s", h, aMode, aChannel, aLen, aPayload, aRate, aPower, aLimit, a1, a2, a3, a4, aData ? "data" : "NULL");
    rxPayloadLen = aLen;
    return 1;
}
FN(teRadLeTxBurst, (u32 h, u8 aChannel, u16 aLen, u8 aPayload, u8 aType, u8 aPower), "%u, %u, %u, %u, %u, %u", h, aChannel, aLen, aPayload, aType, aPower)
FN(teRadTxEnhanced, (u32 h, u8 aChannel, u8 aTxLength, u16 aLen, u8 aPattern, u32 aType, u8 aAc, u8 aLt, u8 aUsage, const char *aHold, u32 aClock, u8 aPowerLe, u8 aPowerBr),
   "%u, %u, %u, %u, %u, %u, %u, %u, 0x%02X, \"%s\", %u, %u, %u", h, aChannel, aTxLength, aLen, aPattern, aType, aAc, aLt, aUsage, aHold, aClock, aPowerLe, aPowerBr)
FN(teRadRxEnhanced, (u32 h, u8 aChannel, u8 aRxLength, u16 aLen, u8 aType, u32 aAc, u8 aRecv, u8 aLt, u8 aUsage, const char *aHold, u32 aLimit, u8 aSync, u8 aGain),
   "%u, %u, %u, %u, %u, %u, %u, %u, 0x%02X, \"%s\", %u, %u, %u", h, aChannel, aRxLength, aLen, aType, aAc, aRecv, aLt, aUsage, aHold, aLimit, aSync, aGain)
int teRadRxGetStatsEnhanced(u32 h, u32 *aPkts, u32 *aAcc, u32 *aHec, u32 *aCrc, u32 *aBits, s16 *aRssi, u32 *aDesc)
{
    CALL("%u", h);
    *aPkts = 100; *aAcc = *aHec = *aCrc = 1; *aBits = 50; *aRssi = -60;
    return 1;
}
