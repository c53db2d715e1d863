/*
 * Runs a Windows service that finds the WBC USB serial device through WMI, opens its COM port and
 * writes the outcome of periodic "ping?" requests and a one-time "ver" request to the event log.
 * Outgoing text is resent by a one-second timer until acknowledged. Incoming bytes flow from the
 * DataReceived handler into a locked shared buffer, the background worker splits them into lines,
 * and the progress handler sets the acknowledgement fields that the next send tick reads. Only one
 * request can be in flight, because pings and version queries share the same send state.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO.Ports;
using System.Management;
using System.Text;
using System.Threading;

namespace WBCsvc
{
    public partial class WBCsvc
    {
        public WBCsvc()
        {
            InitializeComponent();
            // Add any initialization after the InitializeComponent() call
            EventLog1 = new EventLog();
            // Creating the event source needs it to be absent; both the source and the log name
            // must match those assigned just below.
            if (!EventLog.SourceExists("WBC"))
                EventLog.CreateEventSource("WBC", "WBCsvcLog");

            EventLog1.Source = "WBC";
            EventLog1.Log = "WBCsvcLog";
        }

        /// <summary>
        /// Bytes received but not yet split into lines; written by the serial event thread and read
        /// by the worker, so every access goes through dataLock.
        /// </summary>
        private List<byte> dataByts = new List<byte>();
        private readonly object dataLock = new object();
        /// <summary>
        /// Wakes the worker when new bytes arrive, so it does not spin while no complete line is
        /// buffered.
        /// </summary>
        private AutoResetEvent dataAvailable = new AutoResetEvent(false);

        private const byte LF = 0x0A;

        /// <summary>
        /// Set by the progress handler: 5 means a pong arrived, 6 means device info arrived, 0
        /// means any other line.
        /// </summary>
        private int reply_msg = 0;
        private string comport = string.Empty;
        private string snd_str = string.Empty;
        private int snd_cntr = 0;
        private int snd_ack = 0;

        System.Timers.Timer tmr_wd = new System.Timers.Timer();
        System.Timers.Timer tmr_send = new System.Timers.Timer();
        System.Timers.Timer tmr_fw = new System.Timers.Timer();

        private string verStr = "v1.0";
        string fw_reply = "";

        protected override void OnStart(string[] args)
        {
            EventLog1.WriteEntry("Starting WBCsvc " + verStr);
            // 60000 ms times 4.5 gives 270000 ms, so the device is pinged every four and a half
            // minutes.
            tmr_wd.Interval = (60000d * 4.5d);
            tmr_wd.Elapsed += tmr_wd_Tick;

            tmr_send.Interval = 1000d;
            tmr_send.Elapsed += tmr_send_Tick;

            // The firmware timer stops itself on its first tick, so the version query runs only
            // once, 10 seconds after start.
            tmr_fw.Interval = 10000d;
            tmr_fw.Elapsed += tmr_fw_Tick;

            scanports();

            BgWorker_Radio.WorkerReportsProgress = true;
            BgWorker_Radio.WorkerSupportsCancellation = true;
            // The worker is started before the port opens; it blocks on dataAvailable until bytes
            // arrive.
            BgWorker_Radio.RunWorkerAsync();

            if (comport != string.Empty)
            {
                SerialPort1.PortName = comport;
                // Lines are decoded in the worker with the same code page, so incoming and
                // outgoing text agree.
                SerialPort1.Encoding = Encoding.GetEncoding(28591);
                SerialPort1.Parity = Parity.None;
                SerialPort1.StopBits = StopBits.One;
                SerialPort1.DataBits = 8;
                SerialPort1.BaudRate = 115200;

                try
                {
                    SerialPort1.Open();
                    Thread.Sleep(1000);                                                      
                    EventLog1.WriteEntry("COM port opened");
                }
                catch (Exception ex)
                {
                    EventLog1.WriteEntry("Error:\r\n" + ex.Message);
                }
            }

            // When the port failed to open, no timer is started, so the service stays running
            // without talking to the device.
            if (SerialPort1.IsOpen)
            {
                tmr_wd.Start();
                connect_wd();

                tmr_fw.Start();
            }
        }

        protected override void OnStop()
        {
            EventLog1.WriteEntry("Stopping WBCsvc");
            if (SerialPort1.IsOpen)
                SerialPort1.Close();
        }

        private void scanports()
        {
            var searcher = new ManagementObjectSearcher("root\\cimv2", "SELECT * FROM Win32_PnPEntity WHERE Name LIKE 'WBC%(COM%'");

            var devices = searcher.Get();

            if (devices.Count > 0)
            {
                foreach (ManagementObject mo in devices)
                {
                    if (mo.Properties["Name"].Value.ToString().StartsWith("WBC USB"))
                    {
                        // Keeps the text between the parentheses, e.g. "WBC USB Serial (COM5)"
                        // becomes "COM5"; if several devices match, the last one wins.
                        comport = mo.Properties["Name"].Value.ToString().Split('(')[1].Replace(")", "");
                        EventLog1.WriteEntry("WBC found: " + comport);
                    }
                }
            }

            if (comport == string.Empty)
            {
                EventLog1.WriteEntry("WBC not found!");
                Stop();
            }
        }

        /// <summary>
        /// Starting a request resets the retry count and acknowledgement, so calling it while a
        /// ping is pending replaces that ping.
        /// </summary>
        private void connect_fw()
        {
            if (SerialPort1.IsOpen)
            {
                snd_cntr = 0;
                snd_ack = 0;
                snd_str = "ver";
                tmr_send.Start();
            }
            else
            {
                EventLog1.WriteEntry("WBC not found!");
                Stop();
            }
        }

        private void connect_wd()
        {
            if (SerialPort1.IsOpen)
            {
                snd_cntr = 0;
                snd_ack = 0;
                snd_str = "ping?";
                tmr_send.Start();
            }
            else
            {
                EventLog1.WriteEntry("WBC not found!");
                Stop();
            }
        }

        private void tmr_send_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            send_string();
        }

        private void send_string()
        {
            // snd_ack is set by the progress handler and read here on the next one-second tick.
            if (snd_ack == 0)
            {
                // Sends on up to four ticks; on the fifth tick with no acknowledgement the request
                // is given up and logged as a COM error.
                if (snd_cntr < 4)
                {
                    snd_cntr += 1;
                    SerialPort1.Write(snd_str);

                    if (snd_str == "ping?")
                        EventLog1.WriteEntry("sending ping #" + snd_cntr + " of 4 to WBC");
                }
                else
                {
                    tmr_send.Stop();
                    EventLog1.WriteEntry("Error: COM error");
                    snd_str = "";
                }
            }
            else
            {
                tmr_send.Stop();
                snd_str = "";

                if (reply_msg == 5)
                    EventLog1.WriteEntry("WBC reply: pong :)");
                else if (reply_msg == 6)
                {
                    if (fw_reply != string.Empty)
                    {
                        EventLog1.WriteEntry("WBC hw/fw info: " + fw_reply);
                        fw_reply = "";
                    }
                }
                    
            }                    
        }

        private void tmr_wd_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            connect_wd();
        }

        private void tmr_fw_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            tmr_fw.Stop();
            connect_fw();
        }

        private void SerialPort1_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            int bytes = SerialPort1.BytesToRead;
            if (bytes > 0)
            {
                var buffer = new byte[bytes];
                try
                {
                    bytes = SerialPort1.Read(buffer, 0, buffer.Length);
                    // Read may return fewer bytes than BytesToRead reported, so the buffer is
                    // trimmed to avoid appending stale zero bytes.
                    if (bytes < buffer.Length)
                        Array.Resize(ref buffer, bytes);
                    lock (dataLock)
                        dataByts.AddRange(buffer);
                    dataAvailable.Set();
                }
                catch (Exception ex)
                {
                    EventLog1.WriteEntry("Error:\r\n" + ex.Message);
                }
            }
        }

        // this do work is happening in separate thread
        private void BackgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            while (!BgWorker_Radio.CancellationPending)
            {
                int pos;
                lock (dataLock)
                    pos = dataByts.IndexOf(LF);
                if (pos >= 0)
                {
                    string s;
                    lock (dataLock)
                    {
                        // Drops the byte just before LF along with the LF itself: for bytes
                        // "pong\r\n" LF is at 5, so 4 characters give "pong". Math.Max keeps the
                        // count at 0 when LF is the first byte.
                        s = new string(Encoding.GetEncoding(28591).GetChars(dataByts.ToArray(), 0, Math.Max(pos - 1, 0)));
                        // Removes the line through its LF, leaving any following partial line for
                        // the next pass.
                        dataByts.RemoveRange(0, pos + 1);
                    }

                    BgWorker_Radio.ReportProgress(1, s);
                }
                else
                {
                    dataAvailable.WaitOne();
                }
            }
        }

        // this progress routine is called from within the BGWorker thread
        private void BackgroundWorker1_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            var msg = Convert.ToString(e.UserState);

            // Any line that is neither a pong nor device info resets reply_msg without touching
            // snd_ack.
            reply_msg = 0;

            if (msg.StartsWith("pong"))
            {
                snd_ack = 1;
                reply_msg = 5;                
            }
            else if (msg.StartsWith("CyneNia WBC"))
            {
                snd_ack = 1;
                reply_msg = 6;
                fw_reply = msg;
            }
        }
    }
}
