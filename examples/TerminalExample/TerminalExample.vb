' Example: two test terminals ("Till 1" and "Till 2") side by side, each talking to the sync
' server on 127.0.0.1:32019.

Public Class TerminalExample
	Inherits Form

	Public Sub New()
		Text = "POS Sync test terminals"
		ClientSize = New Drawing.Size(1100, 420)
		Dim flpTills As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
		For Each strName As String In {"Till 1", "Till 2"}
			flpTills.Controls.Add(New PosSyncServer.ucClient With {.ClientName = strName, .ClientVersion = New Version(1, 0, 0, 0)})
		Next
		Controls.Add(flpTills)
	End Sub

	<STAThread()>
	Public Shared Sub Main()
		Application.Run(New TerminalExample())
	End Sub
End Class
