/*
 * Abstract operations the tester interface drives on the device under test: reset, address read,
 * receive and transmit test starts, test end with a packet count, and feature read. Each boolean
 * result reports success.
 */
namespace TELDEDOR.HostTools.Common.TesterInterface
{
    public abstract class ILeDut
    {
        public abstract bool Reset();
        public abstract string ReadBdAddr();
        public abstract bool Lert(byte aChannel);
        public abstract bool Lett(byte aChannel, byte aLength, byte aPayloadType);
        public abstract bool Leert(byte aChannel, byte aPhy, byte aModIndex);
        public abstract bool Leett(byte aChannel, byte aLength, byte aPayloadType, byte aPhy);
        public abstract bool Lete(bool aRxRunning, ref ushort aNumPackets);
        public abstract bool Lerlsf(ref ulong aFeatures);
    }
}
