using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace WBCsvc
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class WBCsvc : global::System.ServiceProcess.ServiceBase
    {
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                    components.Dispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // The main entry point for the process
        [MTAThread()]
        [DebuggerNonUserCode()]
        public static void Main()
        {
            System.ServiceProcess.ServiceBase[] ServicesToRun = new System.ServiceProcess.ServiceBase[] { new WBCsvc() };
            Run(ServicesToRun);
        }

        // Required by the Component Designer
        private IContainer components;

        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            EventLog1 = new EventLog();
            SerialPort1 = new System.IO.Ports.SerialPort(components);
            BgWorker_Radio = new System.ComponentModel.BackgroundWorker();
            ((System.ComponentModel.ISupportInitialize)EventLog1).BeginInit();
            ServiceName = "WBCsvc";
            ((System.ComponentModel.ISupportInitialize)EventLog1).EndInit();
        }

        private EventLog _EventLog1;

        internal virtual EventLog EventLog1
        {
            get
            {
                return _EventLog1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _EventLog1 = value;
            }
        }

        private System.IO.Ports.SerialPort _SerialPort1;

        internal virtual System.IO.Ports.SerialPort SerialPort1
        {
            get
            {
                return _SerialPort1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                System.IO.Ports.SerialDataReceivedEventHandler handler = SerialPort1_DataReceived;
                if (_SerialPort1 != null)
                {
                    _SerialPort1.DataReceived -= handler;
                }

                _SerialPort1 = value;
                if (_SerialPort1 != null)
                {
                    _SerialPort1.DataReceived += handler;
                }
            }
        }

        private System.ComponentModel.BackgroundWorker _BgWorker_Radio;

        internal virtual System.ComponentModel.BackgroundWorker BgWorker_Radio
        {
            get
            {
                return _BgWorker_Radio;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                ProgressChangedEventHandler ProgressChangedHandler = BackgroundWorker1_ProgressChanged;
                DoWorkEventHandler DoWorkHandler = BackgroundWorker1_DoWork;
                if (_BgWorker_Radio != null)
                {
                    _BgWorker_Radio.ProgressChanged -= ProgressChangedHandler;
                    _BgWorker_Radio.DoWork -= DoWorkHandler;
                }

                _BgWorker_Radio = value;
                if (_BgWorker_Radio != null)
                {
                    _BgWorker_Radio.ProgressChanged += ProgressChangedHandler;
                    _BgWorker_Radio.DoWork += DoWorkHandler;
                }
            }
        }
    }
}
