' Lets the user edit the database connection string and the configuration stored in that database.
' On load the form shows the saved string and tries to load the configuration into the property
' grid. If there is no string or the load fails, it opens the connection dialog, and it cancels
' itself only if that also fails. Saving a new string writes the settings file first and then
' reloads the grid from the new database. OK saves the grid's configuration back to the database
' and offers to start the service if it is stopped.
Option Explicit On
Option Strict On


Public Class frmConfig
    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A False result here means there is no connection string or the load failed. A False from
        ' EditConnectionString means the dialog was cancelled, the settings file failed to save,
        ' or the reload failed. Only then does the form close.
        If Not PopulateForm() Then
            If Not EditConnectionString() Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
            End If
        End If
    End Sub

    Private Sub butConnectionStringEdit_Click(sender As Object, e As EventArgs) Handles butConnectionStringEdit.Click
        EditConnectionString()
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        Try
            ' Without a connection string the grid never received a configuration, so there is
            ' nothing to save.
            If Not String.IsNullOrEmpty(Settings.ConnectionString) Then
                Config.Instance.SaveConfig()
            End If

            ' Reached only if the save did not throw, because an exception skips to the handler
            ' and leaves the form open.
            If Not ServiceManager.IsServiceRunning() Then
                If MessageBox.Show(Me, "Service is not running. Do you want to start the service now?", "Start Service", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    ServiceManager.StartService(Me)
                End If
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(Me, String.Format("Failed to save config to database.{0}{1}{2}: {3}", vbCrLf, vbCrLf, ex.GetType().Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Function PopulateForm() As Boolean
        Me.txtConnectionString.Text = Settings.ConnectionString
        ' Clearing and disabling the grid first means a failed or skipped load leaves it blank
        ' rather than showing an earlier object.
        pgConfig.SelectedObject = Nothing
        pgConfig.Enabled = False
        If Not String.IsNullOrEmpty(Settings.ConnectionString) Then
            Try
                Config.Instance.LoadConfig()
            Catch ex As Exception
                MessageBox.Show(Me, String.Format("Failed to load config from database.{0}{1}{2}: {3}", vbCrLf, vbCrLf, ex.GetType().Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
            pgConfig.SelectedObject = Config.Instance
            pgConfig.Enabled = True
            Return True
        Else
            Return False
        End If
    End Function

    Private Function EditConnectionString() As Boolean
        Using dlgSettings As New frmConnection()
            ' Kept so the in-memory setting can be reverted if the settings file cannot be
            ' written.
            Dim strOldConnectionString As String = Settings.ConnectionString
            dlgSettings.ConnectionString = Settings.ConnectionString
            If dlgSettings.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Settings.ConnectionString = dlgSettings.ConnectionString
                Try
                    Settings.SaveSettings()
                Catch ex As Exception
                    MessageBox.Show(Me, String.Format("Settings file failed to save. You may need to run config as admin.{0}{1}{2}: {3}", vbCrLf, vbCrLf, ex.GetType().Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Settings.ConnectionString = strOldConnectionString
                    Return False
                End Try
                ' Success now also requires that the new string actually loads a configuration.
                Return PopulateForm()
            End If
        End Using
        ' Reached when the dialog is closed with anything other than OK.
        Return False
    End Function
End Class
