''' <summary>
''' Appends a timestamped entry to a per-assembly log file in a logs folder under the application's
''' base directory, creating that folder when needed. For errors, the entry also records the form or
''' module name and the procedure name. If showAlert.exe exists in the base directory, it is
''' launched with the message (double quotes swapped for single quotes, then the whole message
''' quoted), the quoted assembly name and two further arguments. Any failure while logging falls
''' back to a message box showing the exception and the original message. stoprun is never read.
''' </summary>
Module errorHandler_classLib
    Sub WriteErrorLog(ByVal Msg As String, Optional ByVal isError As Boolean = False, Optional ByVal Formname As String = "", Optional ByVal methodname As String = "", Optional ByVal stoprun As Boolean = False)
        Try
            Dim appname As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim FilePath As String
            FilePath = System.AppDomain.CurrentDomain.BaseDirectory & "\logs\" & appname & "_log.txt"
            Dim fi As New System.IO.FileInfo(FilePath)
            fi.Directory.Create()
            Using sw As New System.IO.StreamWriter(System.IO.File.Open(FilePath, IO.FileMode.Append, IO.FileAccess.Write))
                Dim msgInfo As New System.Text.StringBuilder
                msgInfo.AppendLine("Date : " & My.Computer.Clock.LocalTime.ToString())
                If isError Then msgInfo.AppendLine("Form/Module :" & Formname & vbCrLf & "Procedure/Function : " & methodname)
                msgInfo.AppendLine(Msg)
                msgInfo.AppendLine("*********************************************************")
                msgInfo.AppendLine()
                sw.WriteLine(msgInfo.ToString())
            End Using
            If isError Then
                If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\showAlert.exe") Then
                    Msg = """" & Replace(Msg, """", "'") & """"
                    appname = """" & appname & """"
                    Shell("""" & System.AppDomain.CurrentDomain.BaseDirectory & "\showAlert.exe"" " & Msg & " " & appname & " 1 1")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & Msg)
        Finally
        End Try
    End Sub
End Module
