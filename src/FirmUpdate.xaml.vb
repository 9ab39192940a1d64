''' <summary>
''' Dialog that shows the port and wait it was given and lists firmware files; it accepts only once
''' a file is chosen.
''' </summary>
Public Class FirmUpdate

    Public Sub New(comPort As String, avrdudeWait As Integer)
        InitializeComponent()
        PortLabel.Content = "Port : " + comPort
        WaitLabel.Content = "Wait : " & avrdudeWait & " ms"
        ' Only file names are listed, and a missing firmware folder throws here.
        For Each file As String In Directory.GetFiles(Directory.GetCurrentDirectory() + "\firmware", "*.hex")
            HexList.Items.Add(Path.GetFileName(file))
        Next
    End Sub

    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click
        If HexList.SelectedItem IsNot Nothing Then
            DialogResult = True
        End If
    End Sub

End Class
