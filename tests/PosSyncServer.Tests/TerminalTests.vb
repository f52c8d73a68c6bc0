''' <summary>
''' The test terminal control, as the terminal example hosts it, against a sync server on the
''' port it reaches.
''' </summary>
Public Class TerminalTests
	Implements IDisposable

	Private ReadOnly m_tdDatabase As New TestDatabase()
	Private ReadOnly m_ssServer As SyncServer
	Private ReadOnly m_frmTills As New Form()
	Private ReadOnly m_ucTill1 As New ucClient With {.ClientName = "Till 1", .ClientVersion = New Version(1, 0, 0, 0)}
	Private ReadOnly m_ucTill2 As New ucClient With {.ClientName = "Till 2", .ClientVersion = New Version(1, 0, 0, 0)}

	Public Sub New()
		DatabaseUpgrade.DoDatabaseUpgrade()
		Config.Instance.SyncPort = 32019
		m_ssServer = New SyncServer()
		m_frmTills.Controls.AddRange({m_ucTill1, m_ucTill2})
		m_frmTills.Show()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_frmTills.Close()
		m_ssServer.Dispose()
		m_tdDatabase.Dispose()
	End Sub

	<Fact>
	Public Sub LogIn_TakesTheOperatorOverFromTheOtherTerminal()
		m_ucTill1.txtOperatorCode.Text = "7"
		m_ucTill1.butLogIn.PerformClick()
		Assert.Equal("Current Operator: 7", m_ucTill1.lblCurrentOperator.Text)

		m_ucTill2.txtOperatorCode.Text = "7"
		m_ucTill2.butLogIn.PerformClick()
		TestDatabase.WaitFor(Function() m_ucTill1.lblCurrentOperator.Text = "Current Operator: -" AndAlso m_ucTill2.lblCurrentOperator.Text = "Current Operator: 7")
	End Sub

	''' <summary>
	''' Till 1 has forced another sale and operator than the server knows of; the server's requests
	''' for the ones it knows leave them alone. Update with no total only redraws the till.
	''' </summary>
	<Fact>
	Public Sub TakeOver_OfAnotherSaleOrOperatorLeavesTheTillsOwn()
		m_ucTill1.txtSaleID.Text = "500"
		m_ucTill1.butLoad.PerformClick()
		m_ucTill1.txtSaleID.Text = "600"
		m_ucTill1.butSaleForce.PerformClick()
		m_ucTill2.txtSaleID.Text = "500"
		m_ucTill2.butLoad.PerformClick()
		Application.DoEvents()
		m_ucTill1.butTotalUpdate.PerformClick()
		Assert.Equal("Current Sale ID: 500", m_ucTill2.lblCurrentSaleID.Text)
		Assert.Equal("Current Sale ID: 600", m_ucTill1.lblCurrentSaleID.Text)

		m_ucTill1.txtOperatorCode.Text = "8"
		m_ucTill1.butLogIn.PerformClick()
		m_ucTill1.txtOperatorCode.Text = "7"
		m_ucTill1.butOperatorForce.PerformClick()
		m_ucTill2.txtOperatorCode.Text = "8"
		m_ucTill2.butLogIn.PerformClick()
		Application.DoEvents()
		m_ucTill1.butTotalUpdate.PerformClick()
		Assert.Equal("Current Operator: 8", m_ucTill2.lblCurrentOperator.Text)
		Assert.Equal("Current Operator: 7", m_ucTill1.lblCurrentOperator.Text)
	End Sub

	<Fact>
	Public Sub Refresh_AfterKillReportsTheLostConnection()
		Dim blnReported As Boolean = False
		Dim tmrCloser As New Timer With {.Interval = 200}
		AddHandler tmrCloser.Tick, Sub()
									   For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Error").ToList()
										   blnReported = True
										   frmOpen.Close()
									   Next
								   End Sub
		tmrCloser.Start()
		m_ucTill1.butKill.PerformClick()
		m_ucTill1.butOperatorsRefresh.PerformClick()
		Assert.True(blnReported)
		' Closing a killed till reports its failed goodbye too.
		m_frmTills.Close()
		tmrCloser.Stop()
	End Sub
End Class
