// Stand-in for Mono: plugs EventSerialPort, which raises DataReceived, in under the name that the
// designer uses. Compiled only where '$(OS)' != 'Windows_NT'.
namespace System.IO.Ports
{
    internal class SerialPort : EventSerialPort
    {
        public SerialPort(System.ComponentModel.IContainer container) : base(container)
        {
        }
    }
}
