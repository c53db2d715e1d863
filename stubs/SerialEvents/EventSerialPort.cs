// Stand-in for the DataReceived event of System.IO.Ports.SerialPort, which Mono never raises:
// while the port is open, a background thread raises DataReceived whenever bytes wait.
using System.ComponentModel;
using System.Reflection;
using System.Threading;

namespace System.IO.Ports
{
    public class EventSerialPort : SerialPort
    {
        public EventSerialPort(IContainer container) : base(container)
        {
        }

        public new event SerialDataReceivedEventHandler DataReceived;

        public new void Open()
        {
            base.Open();
            new Thread(Poll) { IsBackground = true }.Start();
        }

        private void Poll()
        {
            // The event arguments' constructor is internal to System.dll.
            var args = (SerialDataReceivedEventArgs)Activator.CreateInstance(typeof(SerialDataReceivedEventArgs),
                BindingFlags.Instance | BindingFlags.NonPublic, null, new object[] { SerialData.Chars }, null);
            try
            {
                while (IsOpen)
                {
                    if (BytesToRead > 0)
                        DataReceived?.Invoke(this, args);
                    Thread.Sleep(10);
                }
            }
            catch (Exception)
            {
                // The port was closed, or its other end went away: no more data will come.
            }
        }
    }
}
