/*
 * Handles a two-wire protocol in which each tester command is exactly two bytes: the top two bits
 * of the first byte select setup, receive test, transmit test or test end, and its low six bits
 * carry the channel or setup control. Setup commands store a PHY, modulation index and length
 * extension that later receive and transmit starts read to choose between the legacy and the
 * enhanced device call. Each command is answered with a two-byte status, or with a packet report
 * after a successful test end.
 */
namespace TELDEDOR.HostTools.Common.TesterInterface
{
    public class LeTesterInterfaceTwoWire : LeTesterInterface
    {
        /// <summary>
        /// A third buffered byte is a framing error.
        /// </summary>
        private const int NUM_CMD_EVENT_BYTES = 2;

        private const byte CMD_LETS = 0x00;
        private const byte CMD_LERT = 0x01;
        private const byte CMD_LETT = 0x02;
        private const byte CMD_LETE = 0x03;

        // Control parameter codes.
        private const byte LETS_CTRL_RESET = 0x00;
        private const byte LETS_CTRL_DATA_LEN_EXT = 0x01;
        private const byte LETS_CTRL_PHY = 0x02;
        private const byte LETS_CTRL_MOD_INDEX = 0x03;
        private const byte LETS_CTRL_GET_FEATURES = 0x04;
        private const byte LETS_CTRL_PDU_LEN = 0x05;
        private const byte LETS_CTRL_NO_CTE = 0x06;
        private const byte LETS_CTRL_CTE = 0x07;
        private const byte LETS_CTRL_ANTENNA = 0x08;

        /// <summary>
        /// Setup state kept between commands; ResetTestSetup restores the defaults that select the
        /// legacy LERT and LETT calls.
        /// </summary>
        private byte mDataLenExt;
        private byte mPhy;
        private byte mModIndex;

        public LeTesterInterfaceTwoWire(ReportDelegate aReportDelegate, TifEventDelegate aTifEventDelegate, ILeDut aDut)
            : base(aReportDelegate, aTifEventDelegate, aDut)
        {
            ResetTestSetup();
        }

        protected override void ProcessCommand()
        {
            // One byte waits for the next; more than two, even two whole commands read together,
            // raise the comms error without parsing.
            if (mCommandBuffer.Count == NUM_CMD_EVENT_BYTES)
            {
                ProcessTwoWireCommand();
                mCommandBuffer.Clear();
            }
            else if (mCommandBuffer.Count > NUM_CMD_EVENT_BYTES)
            {
                ReportDataReceived();
                TesterCommsError("Too many bytes received from tester");
            }
        }

        private void ResetTestSetup()
        {
            mDataLenExt = 0;
            mPhy = 1;
            mModIndex = 0;
        }

        private void SendStatusEvent(bool aSuccess)
        {
            byte[] responseBytes = new byte[2];

            if (!aSuccess)
            {
                // Bit 7 of the first byte stays clear, marking a status event; bit 0 of the second
                // byte flags failure.
                responseBytes[1] |= 1;
            }

            TesterWrite(responseBytes);
        }

        private void SendStatusEvent(bool aSuccess, ushort aResponse)
        {
            byte[] responseBytes = new byte[2];

            if (!aSuccess)
            {
                responseBytes[1] |= 1;
            }

            // Response bits 1 to 7 fill the second byte beside the failure bit, and bits 8 to 14
            // land in bits 1 to 7 of the first byte.
            responseBytes[0] |= (byte)((aResponse & 0x7F00) >> 7);
            responseBytes[1] |= (byte)(aResponse & 0xFE);

            TesterWrite(responseBytes);
        }

        private void SendPacketReportEvent(ushort aRxPackets)
        {
            byte[] responseBytes = new byte[2];

            // Bit 7 of the first byte marks a packet report; count bits 8 to 14 fill the rest of
            // that byte and bits 0 to 7 the second, so 0x1234 becomes 92 34 and bit 15 is dropped.
            responseBytes[0] = (byte)(0x80 | (byte)((aRxPackets & 0x7F00) >> 8));
            responseBytes[1] = (byte)(aRxPackets & 0xFF);

            TesterWrite(responseBytes);
        }

        private void ProcessTwoWireCommand()
        {
            // First byte 0x42 decodes as command 1 with low six bits 2, a receive test on channel
            // 2; every value of the two bits has a case below.
            byte cmd = (byte)((mCommandBuffer[0] & 0xC0) >> 6);
            bool success = true;
            ushort statusReport = 0;

            switch (cmd)
            {
                case CMD_LETS:
                    byte contr = (byte)(mCommandBuffer[0] & 0x3F);

                    switch (contr)
                    {
                        case LETS_CTRL_RESET:
                            success = DutReset();
                            ResetTestSetup();
                            break;
                        case LETS_CTRL_DATA_LEN_EXT:
                            // Bits 2 and 3 of the second byte, later placed above the six length
                            // bits of a transmit test.
                            mDataLenExt = (byte)((mCommandBuffer[1] & 0x0C) >> 2);
                            break;
                        case LETS_CTRL_PHY:
                            mPhy = (byte)((mCommandBuffer[1] & 0xFC) >> 2);
                            break;
                        case LETS_CTRL_MOD_INDEX:
                            mModIndex = (byte)((mCommandBuffer[1] & 0xFC) >> 2);
                            break;
                        case LETS_CTRL_GET_FEATURES:
                            ulong features = 0;
                            // The device's feature word is reduced to three bits: 0x0320 yields
                            // 0x02 | 0x04 | 0x08 = 0x0E, sent in the second status byte.
                            success = DutLerlsf(ref features);

                            // Other features not currently supported.
                            statusReport |= (ushort)((features & 0x0020) >> 4);
                            statusReport |= (ushort)((features & 0x0100) >> 6);
                            statusReport |= (ushort)((features & 0x0200) >> 6);
                            break;
                        case LETS_CTRL_PDU_LEN:
                        case LETS_CTRL_NO_CTE:
                        case LETS_CTRL_CTE:
                        case LETS_CTRL_ANTENNA:
                            // These are acknowledged with success, so the tester proceeds though
                            // nothing changes.
                            ReportDataReceived();
                            Report("Ignoring unsupported test setup control sent by tester");
                            break;
                        default:
                            ReportDataReceived();
                            // This failure also leads to the device-error prompt below.
                            success = false;
                            Report("Unknown test setup control sent by tester");
                            break;
                    }

                    SendStatusEvent(success, statusReport);
                    break;
                case CMD_LERT:
                    // mModIndex is a byte, so this matches PHY 0 or 1 with index 0; anything else
                    // goes through the enhanced call with the stored values.
                    if (mPhy <= 1 && mModIndex <= 0)
                    {
                        success = DutLert((byte)(mCommandBuffer[0] & 0x3F));
                    }
                    else
                    {
                        success = DutLeert((byte)(mCommandBuffer[0] & 0x3F), mPhy, mModIndex);
                    }

                    SendStatusEvent(success);
                    break;
                case CMD_LETT:
                    if (mPhy <= 1 && mModIndex <= 0)
                    {
                        // Length joins six bits of the second byte with mDataLenExt as bits 6 and
                        // 7: second byte 0x50 with extension 1 gives 20 | 64 = 84, payload type 0.
                        success = DutLett((byte)(mCommandBuffer[0] & 0x3F),
                            (byte)(((mCommandBuffer[1] & 0xFC) >> 2) | (mDataLenExt << 6)),
                            (byte)(mCommandBuffer[1] & 0x03));
                    }
                    else
                    {
                        // Same length and payload decoding plus the stored PHY; the modulation
                        // index is not passed to a transmit start.
                        success = DutLeett((byte)(mCommandBuffer[0] & 0x3F),
                            (byte)(((mCommandBuffer[1] & 0xFC) >> 2) | (mDataLenExt << 6)),
                            (byte)(mCommandBuffer[1] & 0x03), mPhy);
                    }

                    SendStatusEvent(success);
                    break;
                case CMD_LETE:
                    ushort packets = 0;
                    success = DutLete(ref packets);

                    // On success the packet report replaces the status event, so the tester reads
                    // a count rather than a status.
                    if (success)
                    {
                        SendPacketReportEvent(packets);
                    }
                    else
                    {
                        SendStatusEvent(false);
                    }

                    break;
            }

            // A failure with no comms error already set raises the device-error prompt, including
            // one from an unknown setup control.
            if (!CommsError() && !success)
            {
                DutError();
            }
        }
    }
}
