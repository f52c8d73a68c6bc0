' Starts or stops the Windows service named by ServiceManager.SERVICE_NAME on a background worker
' while a timer fills a progress bar. The bar doubles as a timeout: if it reaches 100 before the
' worker finishes, the form reports failure. A successful finish fills the bar and starts a second
' timer that closes the form with OK, so the completed bar is briefly visible.
Option Explicit On

Imports System.ComponentModel
Imports System.ServiceProcess

Public Class frmStartStopService

    ''' <summary>
    ''' Starts at 0 and is advanced only by the progress timer, which treats 100 as the timeout.
    ''' </summary>
    Private m_intProgress As Integer
    Public Property Action As ServiceStartStopMode

    Private Sub frmStartStopService_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            If Action = ServiceStartStopMode.StartService Then
                ' The worker argument is True to start the service and False to stop it.
                bwServiceOperation.RunWorkerAsync(True)
            Else
                bwServiceOperation.RunWorkerAsync(False)
            End If
            timProgressTimer.Enabled = True
        Catch ex As Exception
            MessageBox.Show(Me, String.Format("There was an error performing this operation.{0}{1}{2}: {3}", vbCrLf, vbCrLf, ex.GetType().Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End Try
    End Sub

    Private Sub frmStartStopService_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        timProgressTimer.Enabled = False
    End Sub

    Private Sub bwServiceOperation_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles bwServiceOperation.DoWork
        If e.Argument = True Then
            Using cntService As New ServiceController() With {.ServiceName = ServiceManager.SERVICE_NAME}
                ' Only a service that is fully stopped is started. In any other state, such as one
                ' already starting, the worker finishes at once. WaitForStatus has no limit, so
                ' the progress timer supplies the timeout.
                If cntService.Status = ServiceControllerStatus.Stopped Then
                    cntService.Start()
                    cntService.WaitForStatus(ServiceControllerStatus.Running)
                End If
            End Using
        Else
            Using cntService As New ServiceController() With {.ServiceName = ServiceManager.SERVICE_NAME}
                ' Only a running service is stopped, and the timeout comes from the progress timer
                ' as in the start branch.
                If cntService.Status = ServiceControllerStatus.Running Then
                    cntService.Stop()
                    cntService.WaitForStatus(ServiceControllerStatus.Stopped)
                End If
            End Using
        End If
    End Sub

    Private Sub bwServiceOperation_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles bwServiceOperation.RunWorkerCompleted
        ' The timer is switched off once it reports a timeout (or the form closes), so a late result
        ' is ignored.
        If timProgressTimer.Enabled Then
            timProgressTimer.Enabled = False
            ' e.Error carries any exception thrown inside DoWork, such as a failed Start or Stop.
            If e.Error IsNot Nothing Then
                timProgressTimer.Enabled = False
                MessageBox.Show(Me, String.Format("The service operation failed.{0}{1}{2}: {3}", vbCrLf, vbCrLf, e.Error.GetType().Name, e.Error.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
            Else
                timProgressTimer.Enabled = False
                pbProgress.Value = 100
                ' The form is not closed here. The close timer does it, so the full bar stays
                ' visible until that tick.
                timCloseTimer.Enabled = True
            End If
        End If
    End Sub

    Private Sub timProgressTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timProgressTimer.Tick
        Try
            If m_intProgress >= 100 Then
                timProgressTimer.Enabled = False
                MessageBox.Show(Me, "The service operation did not complete in a timely manner.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
            ElseIf m_intProgress < 50 Then
                m_intProgress += 2
                pbProgress.Value = m_intProgress
            Else
                timProgressTimer.Interval = 1000
                m_intProgress += 1
                pbProgress.Value = m_intProgress
            End If
        Catch
        End Try
    End Sub

    Private Sub timCloseTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timCloseTimer.Tick
        timCloseTimer.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
