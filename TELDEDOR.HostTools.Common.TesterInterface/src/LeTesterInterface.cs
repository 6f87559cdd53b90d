/*
 * Bridges a serial-port tester to a device under test. Bytes arriving on the port are buffered, a
 * subclass parses them in ProcessCommand, and its Dut* calls forward each command to the ILeDut
 * while logging, raising events and tracking whether an RX or TX test runs. Open configures the
 * port, drains stale input and starts a background worker; the DataReceived handler only signals
 * that worker, which reads and parses on its own thread. A read, write or device failure sets a
 * shared error flag that stops the worker loop and further signalling until Open is called again.
 * Close cancels the worker and waits for it before closing the port.
 */
using TELDEDOR.HostTools.Common.Transport;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO.Ports;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;


namespace TELDEDOR.HostTools.Common.TesterInterface
{
    public abstract class LeTesterInterface
    {
        /// <summary>
        /// Receives each log line this class produces, from the worker thread during command
        /// handling as well as from the caller during Open and Close.
        /// </summary>
        public delegate void ReportDelegate(string aMessage);
        /// <summary>
        /// Called with each TifEvent; every call also marks the interface as initiated.
        /// </summary>
        public delegate void TifEventDelegate(LeTesterInterface.TifEvent aEventType);

        // BAUD RATE LIMITATION
        // There is a limitation to the combination of baud rates supported by the
        // .NET framework and those supported by the .NET SerialPort. Selected by
        // trial-and-error, the baud rates below are supported by the ROG3 UART
        // interface and are known to work on a range PCs. (The same baud rate can
        // be used for both RX and TX over the UART interface.)
        public enum UartProtocol { HCI, TWO_WIRE };
        public enum TestStatus { IDLE, TESTING_RX, TESTING_TX };
        public enum TifEvent { RESET, TEST_START, TEST_STOP, RECONNECT, READ_BDADDR };

        /// <summary>
        /// Bytes received but not yet consumed; subclasses parse it in ProcessCommand and clear it
        /// once a whole command is handled.
        /// </summary>
        protected List<byte> mCommandBuffer;
        private SerialPort _mSerialPort;

        public readonly static uint[] mBaudRates =
            { 115200, 57600, 38400, 19200, 14400, 9600, 4800, 2400, 1200 };

        private readonly ILeDut mDut;
        /// <summary>
        /// Becomes TESTING_RX or TESTING_TX only when the device accepts a start command, and
        /// returns to IDLE on reset or a successful test end; DutLete reads it to tell the device
        /// which kind of test is stopping.
        /// </summary>
        private TestStatus mTestStatus;
        /// <summary>
        /// Once true, DataReceived stops signalling and the worker loop exits; only Open sets it
        /// false again.
        /// </summary>
        private bool mCommsError;
        /// <summary>
        /// Set by any TifEvent and cleared by Close.
        /// </summary>
        private bool mInitiated;

        /// <summary>
        /// Signalled from the port's DataReceived thread and consumed by the worker loop.
        /// </summary>
        private AutoResetEvent mDataReceivedAutoResetEvent;
        /// <summary>
        /// Set by the worker as it exits; Close waits on it so the port is not closed under a
        /// running read.
        /// </summary>
        private AutoResetEvent mWorkerCompleteAutoResetEvent;
        private BackgroundWorker _mBackgroundWorker;

        private ReportDelegate mReportDelegate = null;
        private TifEventDelegate mTifEventDelegate = null;

        public static uint[] BaudRates { get { return mBaudRates; } }
        public TestStatus Status { get { return mTestStatus; } }
        public bool Connected { get { return mSerialPort.IsOpen; } }
        public bool Initiated { get { return mInitiated; } }

        /// <summary>
        /// Swapping the port moves the DataReceived subscription: the old port is unhooked and the
        /// new one hooked, so only the current port signals the worker.
        /// </summary>
        private SerialPort mSerialPort
        {
            get
            {
                return _mSerialPort;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // A fresh delegate still removes the earlier subscription, since delegates compare
                // equal when target and method match.
                SerialDataReceivedEventHandler DataReceivedHandler = new SerialDataReceivedEventHandler(this.DataReceivedHandler);
                var _SerialPort = _mSerialPort;
                if (_SerialPort != null)
                {
                    _SerialPort.DataReceived -= DataReceivedHandler;
                }

                _mSerialPort = value;
                _SerialPort = _mSerialPort;
                if (_SerialPort != null)
                {
                    _SerialPort.DataReceived += DataReceivedHandler;
                }
            }
        }

        /// <summary>
        /// Same pattern as mSerialPort: DoWork moves to the new worker, so a worker replaced by
        /// Open no longer runs DoWorkHandler.
        /// </summary>
        private BackgroundWorker mBackgroundWorker
        {
            get
            {
                return _mBackgroundWorker;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // DoWorkHandler takes EventArgs, which the method group conversion accepts for the
                // DoWorkEventArgs parameter.
                DoWorkEventHandler DoWorkHandler = new DoWorkEventHandler(this.DoWorkHandler);
                BackgroundWorker _BackgroundWorker = _mBackgroundWorker;
                if (_BackgroundWorker != null)
                {
                    _BackgroundWorker.DoWork -= DoWorkHandler;
                }

                _mBackgroundWorker = value;
                _BackgroundWorker = _mBackgroundWorker;
                if (_BackgroundWorker != null)
                {
                    _BackgroundWorker.DoWork += DoWorkHandler;
                }
            }
        }

        /// <summary>
        /// Runs on the serial port's event thread and reads nothing itself; all reading and parsing
        /// stays on the worker thread.
        /// </summary>
        private void DataReceivedHandler(object sender, SerialDataReceivedEventArgs e)
        {
            // Check for special case occurring when application closed
            if (!CommsError())
            {
                mDataReceivedAutoResetEvent.Set();
            }
        }

        private void DoWorkHandler(object sender, EventArgs e)
        {
            // The 100 ms wait below bounds how long CancelAsync or a set error flag takes to end
            // this loop.
            while ((((BackgroundWorker)sender).CancellationPending == false) && !CommsError())
            {
                // The event is auto-reset, so several DataReceived calls before this wait collapse
                // into one wake; TesterReadBytes then drains everything available. A timeout with
                // bytes waiting reads too, as Mono never raises DataReceived.
                if (mDataReceivedAutoResetEvent.WaitOne(100) || (mSerialPort.IsOpen && mSerialPort.BytesToRead > 0))
                {
                    TesterReadBytes();
                    // ProcessCommand runs after every read, so subclasses must cope with a buffer
                    // holding only part of a command.
                    ProcessCommand();
                }
            }

            // Set on every exit, including an error exit, so a later Close finds it signalled and
            // returns at once instead of waiting out its timeout.
            mWorkerCompleteAutoResetEvent.Set();
        }

        protected abstract void ProcessCommand();

        protected LeTesterInterface(ReportDelegate aReportDelegate, TifEventDelegate aTifEventDelegate, ILeDut aDut)
        {
            mCommandBuffer = new List<byte>();
            // The port object lives as long as the instance; Open reconfigures it rather than
            // replacing it.
            mSerialPort = new SerialPort();
            mTestStatus = TestStatus.IDLE;
            mCommsError = false;
            mInitiated = false;
            mDataReceivedAutoResetEvent = new AutoResetEvent(false);
            mWorkerCompleteAutoResetEvent = new AutoResetEvent(false);
            // No worker exists until Open creates one.
            mBackgroundWorker = null;

            mReportDelegate = aReportDelegate;
            mTifEventDelegate = aTifEventDelegate;
            mDut = aDut;
        }

        /// <summary>
        /// Close comes first, as an open port takes no new name; it only acts if the port is open,
        /// so a reconnect stops the old worker before a fresh worker and events are created.
        /// </summary>
        public void Open(string aPort, uint aBaudRate)
        {
            Close();
            mSerialPort.PortName = aPort;
            // The checked cast sits outside the try, so a rate above int.MaxValue throws
            // OverflowException to the caller instead of raising the comms-error prompt.
            mSerialPort.BaudRate = checked((int)aBaudRate);
            mSerialPort.Handshake = Handshake.None;
            mSerialPort.Parity = Parity.None;
            mSerialPort.StopBits = StopBits.One;
            mSerialPort.DataBits = 8;

            mBackgroundWorker = new BackgroundWorker();
            mBackgroundWorker.WorkerSupportsCancellation = true;
            // Cleared before the port opens so a previous session's error does not stop
            // DataReceived or the new worker loop.
            mCommsError = false;
            // Discards signals left over from a previous session.
            mDataReceivedAutoResetEvent.Reset();
            mWorkerCompleteAutoResetEvent.Reset();

            try
            {
                mSerialPort.Open();
                // Reads whatever the port already holds and then clears the buffer, so stale bytes
                // never reach ProcessCommand.
                TesterReadBytes();
                mCommandBuffer.Clear();
                // The worker starts only now, so from here on it alone touches the command buffer.
                mBackgroundWorker.RunWorkerAsync();

                string uart_protocol;
                // The logged protocol name comes from the exact runtime type; any class other than
                // LeTesterInterfaceTwoWire is reported as HCI.
                if (this.GetType() == typeof(LeTesterInterfaceTwoWire))
                {
                    uart_protocol = UartProtocol.TWO_WIRE.ToString();
                }
                else
                {
                    uart_protocol = UartProtocol.HCI.ToString();
                }

                Report(string.Format("Tester connection opened: {0}, {1}, {2}", aPort, aBaudRate.ToString(), uart_protocol));
            }
            catch (Exception ex)
            {
                // If the failure comes before RunWorkerAsync no worker runs, and the error flag
                // stays set until the next Open.
                TesterCommsError("Failed to open tester connection: "+ex.Message);
            }
        }

        public void Close()
        {
            // A port that never opened has no running worker, so nothing is cancelled or awaited.
            if (mSerialPort.IsOpen)
            {
                mBackgroundWorker.CancelAsync();

                // Wait for worker to complete, but limit time in
                // case there is an issue
                mWorkerCompleteAutoResetEvent.WaitOne(10000);

                mSerialPort.Close();
                Report("Closed tester connection");
                mInitiated = false;
            }
        }

        protected bool DutReset()
        {
            Report("TESTER: Reset command received");
            OnTifEvent(TifEvent.RESET);
            // Status returns to IDLE before the device is asked, whatever Reset then returns.
            UpdateState(TestStatus.IDLE);

            return mDut.Reset();
        }

        protected string DutReadBdAddr()
        {
            Report("TESTER: Read BD_ADDR command received");
            OnTifEvent(TifEvent.READ_BDADDR);

            return mDut.ReadBdAddr();
        }

        protected bool DutLert(byte aChannel)
        {
            Report(string.Format("TESTER: LERT command received (Channel {0})", aChannel));
            // TEST_START is raised even if the device then rejects the command; the status changes
            // only on success.
            OnTifEvent(TifEvent.TEST_START);
            bool retval = mDut.Lert(aChannel);
            if (retval)
                UpdateState(TestStatus.TESTING_RX);
            return retval;
        }

        protected bool DutLett(byte aChannel, byte aLength, byte aPayloadType)
        {
            Report(string.Format("TESTER: LETT command received (Channel {0}, Length {1}, " +
                "Payload Type {2})", aChannel, aLength, aPayloadType));
            OnTifEvent(TifEvent.TEST_START);
            bool retval = mDut.Lett(aChannel, aLength, aPayloadType);
            if (retval)
                UpdateState(TestStatus.TESTING_TX);
            return retval;
        }

        protected bool DutLeert(byte aChannel, byte aPhy, byte aModIndex)
        {
            Report(string.Format("TESTER: LEERT command received (Channel {0}, PHY {1}, " +
                "ModIndex {2})", aChannel, aPhy, aModIndex));
            OnTifEvent(TifEvent.TEST_START);
            bool retval = mDut.Leert(aChannel, aPhy, aModIndex);
            if (retval)
                UpdateState(TestStatus.TESTING_RX);
            return retval;
        }

        protected bool DutLeett(byte aChannel, byte aLength, byte aPayloadType, byte aPhy)
        {
            Report(string.Format("TESTER: LEETT command received (Channel {0}, Length {1}, " +
                "Payload Type {2}, PHY {3})", aChannel, aLength, aPayloadType, aPhy));
            OnTifEvent(TifEvent.TEST_START);
            bool retval = mDut.Leett(aChannel, aLength, aPayloadType, aPhy);
            if (retval)
                UpdateState(TestStatus.TESTING_TX);
            return retval;
        }

        protected bool DutLete(ref ushort aNumPackets)
        {
            Report("TESTER: LETE command received");
            OnTifEvent(TifEvent.TEST_STOP);
            // The current status tells the device whether the test being stopped was a receive
            // test; a TX test or IDLE passes false.
            bool retval = mDut.Lete(mTestStatus == TestStatus.TESTING_RX, ref aNumPackets);
            if (retval)
                UpdateState(TestStatus.IDLE);
            return retval;
        }

        protected bool DutLerlsf(ref ulong aFeatures)
        {
            // Unlike the other Dut* methods this raises no TifEvent, so it neither notifies the
            // host nor marks the interface initiated.
            Report("TESTER: LERLSF command received");

            return mDut.Lerlsf(ref aFeatures);
        }

        private void UpdateState(TestStatus aTestStatus)
        {
            mTestStatus = aTestStatus;
        }

        private void TesterReadBytes()
        {
            // Read may return fewer bytes than BytesToRead reported, so only the returned count is
            // appended.
            int bytesToRead = mSerialPort.BytesToRead;
            if (bytesToRead > 0)
            {
                byte[] rxBytes = new byte[bytesToRead];
                try
                {
                    int num = mSerialPort.Read(rxBytes, 0, bytesToRead);
                    for (int i = 0; i < num; i++)
                    {
                        mCommandBuffer.Add(rxBytes[i]);
                    }
                }
                catch (Exception ex)
                {
                    // A read failure appends nothing and sets the error flag, which ends the
                    // worker loop.
                    TesterCommsError("Error reading from tester: " + ex.Message);
                }
            }
        }

        protected void TesterWrite(byte[] aData)
        {
            try
            {
                // Runs on the worker thread while a command is processed; a failure sets the error
                // flag and shows the prompt from there.
                mSerialPort.Write(aData, 0, aData.Length);
            }
            catch (Exception ex)
            {
                TesterCommsError("Error writing to tester: " + ex.Message);
            }
        }

        /// <summary>
        /// Sets the error flag before showing the modal prompt, so the worker loop and DataReceived
        /// stop handling data while the dialog is open. Choosing Yes raises RECONNECT; only Open
        /// clears the flag.
        /// </summary>
        private void SetCommsError(string aErrorType)
        {
            mCommsError = true;

            // The host hears TEST_STOP before the blocking prompt, whichever button is then
            // chosen.
            OnTifEvent(TifEvent.TEST_STOP);
            if (MessageBox.Show(aErrorType + " error (see log for details). Subsequent tester commands " +
                "will be ignored.\r\nReconnect now?", "Error", MessageBoxButtons.YesNo,
                MessageBoxIcon.Error) == DialogResult.Yes)
            {
                OnTifEvent(TifEvent.RECONNECT);
            }
            else
            {
                Report("TESTER COMMUNICATIONS DISABLED");
            }
        }

        /// <summary>
        /// Subclasses check this after a command so a failure already prompted for, such as a
        /// failed reply write, does not raise a second, device-error prompt.
        /// </summary>
        protected bool CommsError()
        {
            return mCommsError;
        }

        protected void TesterCommsError(string aDescription)
        {
            Report(aDescription);
            SetCommsError("Tester communications");
        }

        protected void DutError()
        {
            // Called by subclasses when a command fails while no comms error is set yet.
            SetCommsError("Device");
        }

        protected string BytesAsHexString(byte[] aBytes)
        {
            // Each byte becomes two uppercase hex digits, separated by single spaces: { 0x01,
            // 0x03, 0x0C, 0x00 } gives "01 03 0C 00".
            System.Text.StringBuilder hexStr = new System.Text.StringBuilder();

            for (int idx = 0; idx <= (aBytes.Length - 1); idx++)
            {
                if (idx > 0)
                {
                    hexStr.Append(' ');
                }

                hexStr.AppendFormat("{0:X2}", aBytes[idx]);
            }

            return hexStr.ToString();
        }

        protected void ReportDataReceived()
        {
            // Logs the whole buffer, which may hold bytes beyond the command just parsed.
            Report(string.Format("Received from tester: {0}", BytesAsHexString(mCommandBuffer.ToArray())));
        }

        protected void ReportDataSent(byte[] aBytes)
        {
            Report(string.Format("Sent to tester: {0}", BytesAsHexString(aBytes)));
        }

        protected void Report(string aMessage)
        {
            mReportDelegate(aMessage);
        }
        protected void OnTifEvent(TifEvent aEventType)
        {
            // Every event, including TEST_STOP from an error prompt, marks the interface
            // initiated.
            mInitiated = true;
            mTifEventDelegate(aEventType);
        }
    }
}
