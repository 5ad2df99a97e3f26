Imports System.Reflection
Imports System.IO
Imports System.Text

''' <summary>
''' Appends timestamped entries to a per-assembly log file, and for errors launches showAlert.exe if
''' present to display the message. Any failure while logging or launching falls back to a message
''' box that shows the original message.
''' </summary>
Module errorHandler_classLib
    Public Sub WriteErrorLog(Msg As String, Optional ByVal isError As Boolean = False, Optional ByVal Formname As String = "", Optional ByVal methodname As String = "", Optional ByVal stoprun As Boolean = False)
        Try
            Dim exeName As String = Assembly.GetExecutingAssembly().GetName().Name
            ' The log is logs\<assembly name>_log.txt under the base directory; Directory.Create
            ' makes the folder when missing and does nothing if it already exists.
            Dim strPath As String = AppDomain.CurrentDomain.BaseDirectory & "\logs\" & exeName & "_log.txt"
            Dim fi = New FileInfo(strPath)
            fi.Directory.Create()

            Using sw As StreamWriter = New StreamWriter(File.Open(strPath, FileMode.Append, FileAccess.Write))
                Dim builder As New StringBuilder
                builder.AppendLine("Date : " & My.Computer.Clock.LocalTime.ToString)
                If isError Then
                    builder.AppendLine("Form/Module :" & Formname & vbNewLine & "Procedure/Function : " & methodname)
                End If
                builder.AppendLine(Msg)
                builder.AppendLine("*********************************************************")
                builder.AppendLine()
                sw.WriteLine(builder.ToString)
            End Using
            If isError Then
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\showAlert.exe") Then
                    ' Double quotes become single quotes so the message stays one quoted
                    ' command-line argument for showAlert.exe.
                    Msg = Chr(34) & Replace(Msg, Chr(34), "'") & Chr(34)
                    exeName = Chr(34) & exeName & Chr(34)
                    Shell(Chr(34) & AppDomain.CurrentDomain.BaseDirectory & "\showAlert.exe" & Chr(34) & " " & Msg & " " & exeName & " 1 1")
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' This runs if the file cannot be opened or written, or the launch fails, and shows
            ' the failure together with the original message.
            MsgBox(ex.Message & vbNewLine & Msg)
        Finally

        End Try
    End Sub
End Module
