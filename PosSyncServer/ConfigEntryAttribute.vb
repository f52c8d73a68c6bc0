''' <summary>
''' Specifies the config key name to use
''' </summary>
Public Class ConfigEntryAttribute
	Inherits Attribute
	''' <summary>
	''' Initialises the config entry attribute with a given config key name
	''' </summary>
	Public Sub New(ByVal strConfigName As String)
		' This name must equal the stored fldConfigKey exactly, because Config matches keys
		' case-sensitively.
		_ConfigName = strConfigName
	End Sub
	''' <summary>
	''' Gets the config key name to use for the config setting value.
	''' </summary>
	Public ReadOnly Property ConfigName() As String
		Get
			Return _ConfigName
		End Get
	End Property
	Private ReadOnly _ConfigName As String
End Class
