''' <summary>
''' Debug window that loads configuration, creates a sync server, and shows one list row per
''' operator code as the server reports operator changes. The server's event may arrive on another
''' thread, so its handler moves the update onto the UI thread before the list is touched. The debug
''' checkbox switches the shown log between Debug and Info levels.
''' </summary>
Public Class frmServer

	Private WithEvents m_ssServer As SyncServer

	Private Sub frmServer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Try
			Config.Instance.LoadConfig()
		Catch ex As Exception
			MessageBox.Show(Me, String.Format("There was an error loading the configuration from the database.{0}{0}{1}: {2}", vbCrLf, ex.GetType().Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
			' If loading fails, the form cancels and closes before the server is created, so no
			' operator events can ever arrive.
			DialogResult = DialogResult.Cancel
			Close()
			Return
		End Try

		m_ssServer = New SyncServer()
	End Sub

	Private Sub cbDebug_CheckedChanged(sender As Object, e As EventArgs) Handles cbDebug.CheckedChanged
		If cbDebug.Checked Then
			sllLog.LogLevel = Valtatia.Logging.LogLevel.Debug
		Else
			sllLog.LogLevel = Valtatia.Logging.LogLevel.Info
		End If
	End Sub

	Private Sub m_ssServer_OperatorUpdated(intOperatorCode As Integer,
										   strTerminal As String,
										   lngSaleID As Long?,
										   decTotal As Decimal?,
										   blnInTender As Boolean?) Handles m_ssServer.OperatorUpdated
		If InvokeRequired Then
			' BeginInvoke queues the update and does not block the server's thread while it waits
			' for the UI.
			BeginInvoke(Sub() UpdateOperator(intOperatorCode, strTerminal, lngSaleID, decTotal, blnInTender))
		Else
			UpdateOperator(intOperatorCode, strTerminal, lngSaleID, decTotal, blnInTender)
		End If
	End Sub

	Private Sub UpdateOperator(intOperatorCode As Integer,
							   strTerminal As String,
							   lngSaleID As Long?,
							   decTotal As Decimal?,
							   blnInTender As Boolean?)
		' Rows are matched on the operator code in the first column. A matching row is updated in
		' place and the method returns, so a new row is added only when no row matches. Null
		' values show as "-", and a total of 12.5 shows in local currency with two decimals.
		For Each lviOperator As ListViewItem In lvOperators.Items
			If CDbl(lviOperator.Text) = intOperatorCode Then
				lviOperator.SubItems(1).Text = If(strTerminal, "-")
				lviOperator.SubItems(2).Text = If(lngSaleID.HasValue, lngSaleID.Value, "-")
				lviOperator.SubItems(3).Text = If(decTotal.HasValue, decTotal.Value.ToString("C2"), "-")
				lviOperator.SubItems(4).Text = If(blnInTender.HasValue, blnInTender.Value, "-")
				Return
			End If
		Next

		Dim lviNewOperator As New ListViewItem({CStr(intOperatorCode),
												If(strTerminal, "-"),
												If(lngSaleID.HasValue, CStr(lngSaleID.Value), "-"),
												If(decTotal.HasValue, decTotal.Value.ToString("C2"), "-"),
												If(blnInTender.HasValue, CStr(blnInTender.Value), "-")})
		lvOperators.Items.Add(lviNewOperator)
	End Sub
End Class
