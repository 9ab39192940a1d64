''' <summary>
''' Holds the WPF application class, which adds no members or startup logic.
''' </summary>
Class Application

End Class
