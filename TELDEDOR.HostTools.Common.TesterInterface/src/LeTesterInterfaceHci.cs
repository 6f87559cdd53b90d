/*
 * Parses HCI command packets from the tester, forwards each recognised reset, address read or LE
 * test command to the device through the base Dut* methods, and answers with a Command Complete
 * event carrying the command's opcode, a status byte and any return values. ProcessCommand waits
 * until the buffer holds the four-byte header plus the parameter length it declares, then
 * ProcessHciCommand splits the opcode into group and command fields and dispatches. A failed
 * device call becomes an unspecified-error status followed by a device-error prompt; an unknown
 * command gets an unknown-command status and, except for one tolerated opcode, a comms-error
 * prompt.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TELDEDOR.HostTools.Common.TesterInterface
{
    public class LeTesterInterfaceHci : LeTesterInterface
    {
        /// <summary>
        /// Packet indicator, two opcode bytes and the parameter length byte; parameters start at
        /// index 4.
        /// </summary>
        private const int HCI_MIN_COMMAND_LENGTH = 4;

        // HCI packet indicators
        private const byte HCI_CMD_PACKET_TYPE = 0x01;      // From Bluetooth spec.

        private const byte HCI_EVENT_PACKET_TYPE = 0x04;      // From Bluetooth spec.

        // HCI event codes
        private const byte HCI_CMD_COMPLETE_EVENT_CODE = 0x0E;
        /// <summary>
        /// Holds a placeholder in the event header until each Send* method fills it in after
        /// appending all return values.
        /// </summary>
        private const int HCI_EVENT_PARAM_LEN_INDEX = 2;   // Byte index of parameter length field
        private const byte HCI_CMD_SUCCESS = 0x00;
        private const byte HCI_CMD_ERROR_UNKNOWN_CMD = 0x01;
        private const byte HCI_CMD_ERROR_UNSPECIFIED = 0x1F;

        // OpCode group fields (OGFs) used by test interface
        private const byte HCI_CONTROL_OGF = 0x03;

        private const byte HCI_INFO_OGF = 0x04;
        private const byte HCI_LE_CONTROLLER_OGF = 0x08;

        // OpCode command fields (OCFs) used by the test interface
        private const ushort HCI_OCF_RESET = 0x0003;
        private const ushort HCI_OCF_WRITE_SCAN_ENABLE = 0x001A;
        private const ushort HCI_OCF_READ_BDADDR = 0x0009;
        private const ushort HCI_OCF_LERLSF = 0x0003;
        private const ushort HCI_OCF_READ_ANTENNA_INFO = 0x0058;
        private const ushort HCI_OCF_LERT_V1 = 0x001D;
        private const ushort HCI_OCF_LERT_V2 = 0x0033;
        private const ushort HCI_OCF_LERT_V3 = 0x004F;
        private const ushort HCI_OCF_LETT_V1 = 0x001E;
        private const ushort HCI_OCF_LETT_V2 = 0x0034;
        private const ushort HCI_OCF_LETT_V3 = 0x0050;
        private const ushort HCI_OCF_LETT_V4 = 0x007B;
        private const ushort HCI_OCF_LETE = 0x001F;

        public LeTesterInterfaceHci(ReportDelegate aReportDelegate, TifEventDelegate aTifEventDelegate, ILeDut aDut)
            : base(aReportDelegate, aTifEventDelegate, aDut)
        {
        }

        protected override void ProcessCommand()
        {
            if (mCommandBuffer.Count > 0)
            {
                if (mCommandBuffer[0] == HCI_CMD_PACKET_TYPE)
                {
                    if (mCommandBuffer.Count >= HCI_MIN_COMMAND_LENGTH)
                    {
                        // The declared parameter count decides when the packet is whole: 01 03 0C
                        // 00 is complete at four bytes, while a header declaring 3 parameters
                        // waits for seven.
                        byte paramLength = mCommandBuffer[3];

                        if (mCommandBuffer.Count >= paramLength + HCI_MIN_COMMAND_LENGTH)
                        {
                            ProcessHciCommand();
                            // Clearing drops the whole buffer, so bytes that arrived behind this
                            // command in the same read are discarded with it.
                            mCommandBuffer.Clear();
                        }
                    }
                }
                else
                {
                    // Any first byte other than the command indicator is handled as a framing
                    // failure; the buffer is left as it is and the error flag stops further
                    // parsing.
                    ReportDataReceived();
                    TesterCommsError("Unexpected data received from tester");
                }
            }
        }

        private List<byte> BuildCmdCompleteEventHdr()
        {
            // Header: event indicator, event code, a length placeholder, the byte 0x01, then the
            // command's two opcode bytes in the order received.
            return new List<byte>() { HCI_EVENT_PACKET_TYPE, HCI_CMD_COMPLETE_EVENT_CODE, 0x00, 0x01, mCommandBuffer[1], mCommandBuffer[2] };
        }

        private void SendCmdCompleteEvent(byte aStatus)
        {
            List<byte> response = BuildCmdCompleteEventHdr();
            response.Add(aStatus);

            // The length counts every byte after the length field: a seven-byte event gives 7 - 3
            // = 4.
            response[HCI_EVENT_PARAM_LEN_INDEX] = (byte)(response.Count - (HCI_MIN_COMMAND_LENGTH - 1));

            TesterWrite(response.ToArray());
        }

        private void SendLeTeCmdCompleteEvent(byte aStatus, ushort aRxPackets)
        {
            List<byte> response = BuildCmdCompleteEventHdr();
            response.Add(aStatus);
            // The packet count goes out low byte first: 300 (0x012C) becomes 2C 01, and the event
            // length is 6.
            response.Add((byte)(aRxPackets & 0x00FF));
            response.Add((byte)((aRxPackets & 0xFF00) >> 8));

            response[HCI_EVENT_PARAM_LEN_INDEX] = (byte)(response.Count - (HCI_MIN_COMMAND_LENGTH - 1));

            TesterWrite(response.ToArray());
        }

        private void SendLeRlsfCmdCompleteEvent(byte aStatus, ulong aFeatures)
        {
            List<byte> response = BuildCmdCompleteEventHdr();
            response.Add(aStatus);

            for (int byteNum=0; byteNum <= 7; byteNum++)
            {
                // The feature word goes out low byte first as eight bytes, making the event length
                // 12.
                response.Add((byte)((aFeatures >> (byteNum * 8)) & 0xFF));
            }

            response[HCI_EVENT_PARAM_LEN_INDEX] = (byte)(response.Count - (HCI_MIN_COMMAND_LENGTH - 1));

            TesterWrite(response.ToArray());
        }

        private void SendReadBdAddrCmdCompleteEvent(byte aStatus, string aBdAddr)
        {
            List<byte> response = BuildCmdCompleteEventHdr();
            response.Add(aStatus);

            // Walks the address string from its last two characters back to the first, parsing
            // each pair as two hex digits, so bytes go out reversed: "A1B2C3D4E5F6" is sent as F6
            // E5 D4 C3 B2 A1 with event length 10. With an odd length the first character is
            // skipped.
            for (int byteNumStr = aBdAddr.Length - 2; byteNumStr >= 0; byteNumStr -= 2)
            {
                response.Add((byte)((byte)(Convert.ToByte(aBdAddr.ElementAt(byteNumStr).ToString(), 16) << 4) |
                    Convert.ToByte(aBdAddr.ElementAt(byteNumStr + 1).ToString(), 16)));
            }

            response[HCI_EVENT_PARAM_LEN_INDEX] = (byte)(response.Count - (HCI_MIN_COMMAND_LENGTH - 1));

            TesterWrite(response.ToArray());
        }
        /// <summary>
        /// The opcode arrives low byte first; its low 10 bits are the command field and its top 6
        /// bits the group, so bytes 03 0C give ocf 0x003 and ogf 0x03, a reset.
        /// </summary>
        private void ProcessHciCommand()
        {
            // Use combination of OGF and OCF to lookup command
            ushort ocf_msb = (ushort)((mCommandBuffer[2] & 0x3) << 8);
            ushort ocf = (ushort)(ocf_msb + mCommandBuffer[1]);

            byte ogf = (byte)((mCommandBuffer[2] & 0xFC) >> 2);

            // Stays success unless a device call fails; the unknown-command paths send their own
            // status without changing it, so they raise no device error.
            byte status = HCI_CMD_SUCCESS;

            if (ogf == HCI_CONTROL_OGF && (ocf == HCI_OCF_RESET || ocf == HCI_OCF_WRITE_SCAN_ENABLE))
            {
                if (ocf == HCI_OCF_RESET)
                {
                    if (!DutReset())
                    {
                        status = HCI_CMD_ERROR_UNSPECIFIED;
                    }

                    SendCmdCompleteEvent(status);
                }
                else if (ocf == HCI_OCF_WRITE_SCAN_ENABLE)
                {
                    // Scan enable is acknowledged with success without reaching the device.
                    SendCmdCompleteEvent(status);
                }
            }
            else if (ogf == HCI_INFO_OGF && ocf == HCI_OCF_READ_BDADDR)
            {
                string bd_addr = DutReadBdAddr();
                // An empty address sends no reply at all and, with status still success, raises no
                // error.
                if (bd_addr.Length == 0)
                {
                    Report("Read BD_ADDR unsupported, ignoring request.");
                }
                else
                {
                    // Note that ILeDUT is responsible for ensuring valid format.
                    SendReadBdAddrCmdCompleteEvent(status, bd_addr);
                }
            }
            else if (ogf == HCI_LE_CONTROLLER_OGF)
            {
                switch (ocf)
                {
                    case HCI_OCF_LERT_V1:
                        {
                            if (!DutLert(mCommandBuffer[4]))
                            {
                                status = HCI_CMD_ERROR_UNSPECIFIED;
                            }

                            SendCmdCompleteEvent(status);
                        }

                        break;
                    case HCI_OCF_LETT_V1:
                        {
                            if (!DutLett(mCommandBuffer[4], mCommandBuffer[5], mCommandBuffer[6]))
                            {
                                status = HCI_CMD_ERROR_UNSPECIFIED;
                            }

                            SendCmdCompleteEvent(status);
                        }

                        break;
                    // V2 and V3 share one path; the device gets channel, PHY and modulation index
                    // from indexes 4 to 6 only.
                    case HCI_OCF_LERT_V2:
                    case HCI_OCF_LERT_V3:
                        {
                            // Ignore unused parameters for now
                            if (!DutLeert(mCommandBuffer[4], mCommandBuffer[5], mCommandBuffer[6]))
                            {
                                status = HCI_CMD_ERROR_UNSPECIFIED;
                            }

                            SendCmdCompleteEvent(status);
                        }

                        break;
                    case HCI_OCF_LETT_V2:
                    case HCI_OCF_LETT_V3:
                    // All three transmit versions pass indexes 4 to 7 as channel, length, payload
                    // type and PHY.
                    case HCI_OCF_LETT_V4:
                        {
                            if (!DutLeett(mCommandBuffer[4], mCommandBuffer[5], mCommandBuffer[6], mCommandBuffer[7]))
                            {
                                status = HCI_CMD_ERROR_UNSPECIFIED;
                            }

                            SendCmdCompleteEvent(status);
                        }

                        break;
                    case HCI_OCF_LETE:
                        {
                            // Sent as is even on failure, so a device that leaves it untouched
                            // reports zero packets.
                            ushort packets = default;
                            if (!DutLete(ref packets))
                            {
                                status = HCI_CMD_ERROR_UNSPECIFIED;
                            }

                            SendLeTeCmdCompleteEvent(status, packets);
                        }

                        break;
                    case HCI_OCF_LERLSF:
                        {
                            ulong features = 0;       // 8 octets
                            if (!DutLerlsf(ref features))
                            {
                                status = HCI_CMD_ERROR_UNSPECIFIED;
                            }

                            SendLeRlsfCmdCompleteEvent(status, features);
                        }

                        break;
                    default:
                        // The unknown-command status goes out before logging; afterwards only the
                        // antenna-info request is tolerated, and any other opcode raises the
                        // comms-error prompt.
                        SendCmdCompleteEvent(HCI_CMD_ERROR_UNKNOWN_CMD);
                        ReportDataReceived();
                        if (ocf == HCI_OCF_READ_ANTENNA_INFO)
                        {
                            Report("Ignoring unsupported LE command sent by tester");
                        }
                        else
                        {
                            TesterCommsError("Unknown LE command received from tester");
                        }

                        break;
                }
            }
            else
            {
                // Reached by any group other than control, info or LE controller, and by an
                // unhandled opcode in the first two.
                SendCmdCompleteEvent(HCI_CMD_ERROR_UNKNOWN_CMD);
                ReportDataReceived();
                TesterCommsError("Unknown command received from tester");
            }

            // Skipped when the error flag is already set, for example by a failed reply write, so
            // one failure shows one prompt.
            if (!CommsError() && (status != HCI_CMD_SUCCESS))
            {
                DutError();
            }
        }
    }
}
