' Stand-in for the maker's control library (Valtatia.Controls.ConnectionStringEditor): the
' connection string, edited in place as text.

Public Class DatabaseConnectionEditor
	Inherits UserControl

	Private ReadOnly m_txtConnectionString As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}

	Public Sub New()
		Controls.Add(m_txtConnectionString)
	End Sub

	Public Property ConnectionString As String
		Get
			Return m_txtConnectionString.Text
		End Get
		Set(value As String)
			m_txtConnectionString.Text = value
		End Set
	End Property
End Class
