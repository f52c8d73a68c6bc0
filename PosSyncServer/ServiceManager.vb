' Starts, stops and queries the PosSyncServer Windows service. When the process already runs as
' administrator, starting and stopping open the start/stop form. Otherwise the process relaunches
' its own executable with the runas verb and a -start or -stop switch, so the elevated copy
' carries out the action.
Imports Valtatia.PosSync

Public NotInheritable Class ServiceManager

    Public Const SERVICE_NAME = "PosSyncServer"

    Public Shared Sub TriggerServiceStart()
        Dim strCmd = Process.GetCurrentProcess.MainModule.FileName
        ' Always relaunches elevated, whatever rights the current process has.
        Dim psi As New ProcessStartInfo(strCmd) With {.Verb = "runas", .Arguments = "-start"}
        Process.Start(psi)
    End Sub

    Public Shared Sub StartService(Optional fOwner As IWin32Window = Nothing)
        If IsAdministrator() Then
            Using frm As New frmStartStopService
                frm.Action = ServiceStartStopMode.StartService
                ' With an owner the form is shown modally over it; without one, Application.Run
                ' gives it its own message loop, as when launched by switch.
                If fOwner IsNot Nothing Then
                    frm.ShowDialog(fOwner)
                Else
                    Application.Run(frm)
                End If
            End Using
        Else
            RunElevated("-start")
        End If
    End Sub

    Public Shared Sub StopService(Optional fOwner As IWin32Window = Nothing)
        If IsAdministrator() Then
            Using frm As New frmStartStopService
                frm.Action = ServiceStartStopMode.StopService
                If fOwner IsNot Nothing Then
                    frm.ShowDialog(fOwner)

                Else
                    Application.Run(frm)
                End If
            End Using
        Else
            RunElevated("-stop")
        End If
    End Sub

    Public Shared Function IsAdministrator()
        ' Under UAC, a non-elevated token is not reported as being in the Administrators role.
        Dim wi = System.Security.Principal.WindowsIdentity.GetCurrent()
        Dim wp = New System.Security.Principal.WindowsPrincipal(wi)
        Return wp.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)    ' Return True if User is in Admin role.
    End Function        ' Return False if not

    Public Shared Function IsServiceRunning() As Boolean
        Dim o As New ServiceProcess.ServiceController
        o.ServiceName = SERVICE_NAME
        Using o
            ' Any status other than Stopped, including pending states, counts as running.
            IsServiceRunning = o.Status <> ServiceProcess.ServiceControllerStatus.Stopped
        End Using
    End Function

    Private Shared Sub RunElevated(strArguments As String)
        Dim strCmd = Process.GetCurrentProcess.MainModule.FileName
        Dim psi As New ProcessStartInfo(strCmd) With {.Verb = "runas", .Arguments = strArguments}
        Process.Start(psi)
    End Sub

    ''' <summary>
    ''' Private so that no instance can be created; every member is shared.
    ''' </summary>
    Private Sub New()

    End Sub

End Class
