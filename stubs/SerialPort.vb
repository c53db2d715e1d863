' Stand-in for Mono: plugs EventSerialPort, which raises DataReceived, in under the name that the
' designer uses. Compiled only where '$(OS)' != 'Windows_NT'.
Namespace Global.System.IO.Ports
    Friend Class SerialPort
        Inherits EventSerialPort

        Public Sub New(container As System.ComponentModel.IContainer)
            MyBase.New(container)
        End Sub
    End Class
End Namespace
