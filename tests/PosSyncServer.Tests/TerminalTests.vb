''' <summary>
''' The test terminal control, as the terminal example hosts it, against a sync server on the
''' port it reaches.
''' </summary>
Public Class TerminalTests

	<Fact>
	Public Sub LogIn_TakesTheOperatorOverFromTheOtherTerminal()
		Using tdDatabase As New TestDatabase()
			DatabaseUpgrade.DoDatabaseUpgrade()
			Config.Instance.SyncPort = 32019
			Using ssServer As New SyncServer(), frmTills As New Form()
				Dim ucTill1 As New ucClient With {.ClientName = "Till 1", .ClientVersion = New Version(1, 0, 0, 0)}
				Dim ucTill2 As New ucClient With {.ClientName = "Till 2", .ClientVersion = New Version(1, 0, 0, 0)}
				frmTills.Controls.AddRange({ucTill1, ucTill2})
				frmTills.Show()

				ucTill1.txtOperatorCode.Text = "7"
				ucTill1.butLogIn.PerformClick()
				Assert.Equal("Current Operator: 7", ucTill1.lblCurrentOperator.Text)

				ucTill2.txtOperatorCode.Text = "7"
				ucTill2.butLogIn.PerformClick()
				TestDatabase.WaitFor(Function() ucTill1.lblCurrentOperator.Text = "Current Operator: -" AndAlso ucTill2.lblCurrentOperator.Text = "Current Operator: 7")
				frmTills.Close()
			End Using
		End Using
	End Sub
End Class
