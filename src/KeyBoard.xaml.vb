''' <summary>
''' Dialog for choosing up to three keys from one keyboard layout's key list, with the label showing
''' the combination joined by " + ". The three lists start at the keys passed in, and OK accepts
''' them.
''' </summary>
Public Class KeyBoard

    Public Sub New(firstKey As String, secondKey As String, thirdKey As String, keyboardLayout As String)
        InitializeComponent()
        For Each Data_ As String In MainWindow.KeyNameList(keyboardLayout)
            FirstKeyList.Items.Add(Data_)
            SecondKeyList.Items.Add(Data_)
            ThirdKeyList.Items.Add(Data_)
        Next
        FirstKeyList.SelectedItem = firstKey
        SecondKeyList.SelectedItem = secondKey
        ThirdKeyList.SelectedItem = thirdKey
    End Sub

    Private Sub KeyList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FirstKeyList.SelectionChanged, SecondKeyList.SelectionChanged, ThirdKeyList.SelectionChanged
        Dim assignedKeys As New List(Of String)
        ' The label lists keys in the order second, third, first, and unselected lists are
        ' skipped.
        For Each KeyList_ As ComboBox In {SecondKeyList, ThirdKeyList, FirstKeyList}
            If CStr(KeyList_.SelectedItem) <> "" Then
                assignedKeys.Add(KeyList_.SelectedItem)
            End If
        Next
        AssignedKeyLabel.Content = String.Join(" + ", assignedKeys)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

End Class
