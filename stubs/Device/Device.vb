' Stand-in for the OBDEZA-Alpha keypad, not its firmware: it answers on a serial port what the
' configuration tool (src/MainWindow.xaml.vb) sends, and keeps every setting of both channels in memory.
' Usage: Device <serial port> [firmware version, 2 if none]
Module Device

    ' Addresses over the channel (100 or 200), in the order a read sends them: the key of each of the
    ' 22 buttons, wheel speed, switch sensitivity, stick emulation, first held keys, second held keys,
    ' mode; channel + 71 (the last button's first held key) goes last, as the tool ends the load on it.
    Dim ArrayAddress As New List(Of Integer)
    Dim settings As New Dictionary(Of Integer, String)
    Dim shape As String = "0"

    Sub Main(args As String())
        Dim version As String = "2"
        If args.Length > 1 Then
            version = args(1)
        End If
        ArrayAddress.AddRange(Enumerable.Range(0, 22))
        ArrayAddress.AddRange(Enumerable.Range(42, 6))
        ArrayAddress.AddRange(Enumerable.Range(50, 21))
        ArrayAddress.AddRange(Enumerable.Range(300, 22))
        ArrayAddress.AddRange({97, 98, 71})
        For Each channel As Integer In {100, 200}
            For Each address As Integer In ArrayAddress
                If address >= 43 And address <= 46 Then
                    settings(channel + address) = "4"
                Else
                    settings(channel + address) = "0"
                End If
            Next
        Next

        Dim port As New SerialPort(args(0), 9600, Parity.None, 8, StopBits.One)
        port.Open()
        Console.WriteLine("Keypad stand-in on " + args(0) + ", firmware version " + version + ".")
        Do
            Dim command As String = port.ReadTo(";")
            Console.WriteLine("< " + command)
            If command = "ready" Then
                port.Write("mh-alpha")
            ElseIf command = "version" Then
                port.Write(version)
            ElseIf command.StartsWith("read") Then
                Dim channel As Integer = Integer.Parse(command.Substring(4, 3))
                Dim wait As Integer = Integer.Parse(command.Substring(7))
                For Each address As Integer In ArrayAddress
                    port.Write((channel + address).ToString() + settings(channel + address) + vbCrLf)
                    Thread.Sleep(wait)
                Next
            ElseIf command.StartsWith("shape") Then
                shape = command.Substring(5)
            ElseIf command <> "complete" Then
                settings(Integer.Parse(command.Substring(0, 3))) = command.Substring(3)
            End If
        Loop
    End Sub

End Module
