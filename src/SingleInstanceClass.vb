' Ends the current process at once, optionally after a message box, when another process with the
' same name is already running.
Imports System.Windows
Imports System.Diagnostics

Public Class SingleInstanceClass
    Public Sub CheckProcess()
        CheckProcess(True)
    End Sub
    Public Sub CheckProcess(ByVal ShowMessage As Boolean)
        Dim ThisProc = Process.GetCurrentProcess()
        Dim ThisName = ThisProc.ProcessName
        Dim SameNameProcesses() = Process.GetProcessesByName(ThisName)
        ' The list includes this process, so more than one entry means another instance exists.
        If SameNameProcesses.Length > 1 Then
            If ShowMessage Then
                MessageBox.Show("Another instance of " + ThisName + " is already running!" +
                     vbCrLf + "This one will now exit.", "Single Process Check")
            End If
            End
        End If
    End Sub
End Class
