' Stand-in for showAlert.exe, the alert program that the library launches on an error:
' it appends the arguments it is given to showAlert.txt beside itself.
Module showAlert
    Sub Main(ByVal args As String())
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\", "/"))
        IO.File.AppendAllText(IO.Path.Combine(folder, "showAlert.txt"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
