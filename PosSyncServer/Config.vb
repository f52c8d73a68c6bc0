Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Reflection
Imports System.Drawing

''' <summary>
''' Sync server config
''' </summary>
Public Class Config
	''' <summary>
	''' The single config object instance to use.
	''' </summary>
	Private Shared m_cInstance As Config

	''' <summary>
	''' Gets the single config object instance to use.
	''' </summary>
	Public Shared ReadOnly Property Instance As Config
		Get
			' Created on first access. Every caller shares this one instance, so values set by
			' LoadConfig are seen by all readers.
			If m_cInstance Is Nothing Then
				m_cInstance = New Config()
			End If
			Return m_cInstance
		End Get
	End Property

	''' <summary>
	''' Sync server address to use for clients to talk to this service
	''' </summary>
	<Category("Network")>
	<Description("Sync server address to use for POS terminals to talk to each other.")>
	<ConfigEntryAttribute("POSSyncServer")>
	Public Property SyncServer() As String = String.Empty
	''' <summary>
	''' Sync server port to use for clients to talk to this service
	''' </summary>
	<Category("Network")>
	<Description("Sync server port to use for POS temrinals to talk to each other.")>
	<ConfigEntryAttribute("POSSyncPort")>
	Public Property SyncPort() As Integer = 32019

	''' <summary>
	''' Sync server monitor port to use for clients to monitor the state of POS terminals
	''' </summary>
	<Category("Network")>
	<Description("Sync server monitor port to use for the POS Monitor application.")>
	<ConfigEntryAttribute("POSSyncMonitorPort")>
	Public Property SyncMonitorPort() As Integer = 32020

	''' <summary>
	''' Loads the config from the POS system database
	''' </summary>
	Public Sub LoadConfig()
		LoadConfig(modMain.Settings.ConnectionString)
	End Sub
	''' <summary>
	''' Loads the config from the passed-in connection string
	''' </summary>
	''' <param name="strConnectionString">Connection string</param>
	Public Sub LoadConfig(ByVal strConnectionString As String)
		Using scConnection As New SqlConnection(strConnectionString)
			scConnection.Open()
			LoadConfig(scConnection)
			scConnection.Close()
		End Using
	End Sub

	''' <summary>
	''' Config entry and descriptor
	''' </summary>
	Private Class ConfigEntry
		''' <summary>
		''' Initialises the config entry
		''' </summary>
		''' <param name="piProp">The property that holds the config value</param>
		''' <param name="ceaConfigEntry">The name and type information about the config value</param>
		''' <param name="deDescription">Descriptive information about the config value</param>
		Public Sub New(ByVal piProp As PropertyInfo, ByVal ceaConfigEntry As ConfigEntryAttribute, ByVal deDescription As DescriptionAttribute)
			' Only GetConfigProperties builds these, and it requires both attributes, so
			' EntryAttribute and Description are never Nothing.
			Prop = piProp
			EntryAttribute = ceaConfigEntry
			Description = deDescription
		End Sub

		''' <summary>
		''' Property to hold the property that holds the config value
		''' </summary>

		Public Property Prop() As PropertyInfo
			Get
				Return _Prop
			End Get
			Set(value As PropertyInfo)
				_Prop = value
			End Set
		End Property
		Dim _Prop As PropertyInfo

		''' <summary>
		''' Property to hold the name and type of the config value
		''' </summary>
		Public Property EntryAttribute() As ConfigEntryAttribute
			Get
				Return _ConfigEntry
			End Get
			Set(value As ConfigEntryAttribute)
				_ConfigEntry = value
			End Set
		End Property
		Dim _ConfigEntry As ConfigEntryAttribute

		''' <summary>
		''' Property to hold the description of the config value
		''' </summary>

		Public Property Description() As System.ComponentModel.DescriptionAttribute
			Get
				Return _Description
			End Get
			Set(value As System.ComponentModel.DescriptionAttribute)
				_Description = value
			End Set
		End Property
		Dim _Description As System.ComponentModel.DescriptionAttribute
	End Class
	''' <summary>
	''' Config value and description
	''' </summary>
	Private Class ConfigValue
		''' <summary>
		''' Initialises a config value
		''' </summary>
		''' <param name="strValue">Serialised config value</param>
		''' <param name="strDescription">Description of the config value</param>

		Public Sub New(ByVal strValue As String, ByVal strDescription As String)
			' Description holds String.Empty when the stored description is NULL.
			Value = strValue

			Description = strDescription
		End Sub

		''' <summary>
		''' Holds the serialised config value
		''' </summary>
		Public Property Value() As String
			Get
				Return _Value
			End Get
			Set(value As String)
				_Value = value
			End Set
		End Property
		Dim _Value As String

		''' <summary>
		''' Holds the description of the config value
		''' </summary>
		Public Property Description() As String
			Get
				Return _Description
			End Get
			Set(value As String)
				_Description = value
			End Set
		End Property
		Dim _Description As String
	End Class
	''' <summary>
	''' Loads the config from the desired connection
	''' </summary>
	''' <param name="scConnection">SQL connection to use</param>
	Public Sub LoadConfig(ByVal scConnection As SqlConnection)
		' Lookups use the dictionary's default comparer, so ConfigEntryAttribute names must
		' match fldConfigKey exactly, including case.
		Dim dctConfig As Dictionary(Of String, ConfigValue) = GetConfig(scConnection)
		For Each pdCfg As ConfigEntry In GetConfigProperties()
			If dctConfig.ContainsKey(pdCfg.EntryAttribute.ConfigName) Then
				Dim cvValue As ConfigValue = dctConfig(pdCfg.EntryAttribute.ConfigName)
				' The attribute text wins: the stored description is overwritten when it
				' differs. An empty attribute description leaves the stored one alone.
				If Not String.IsNullOrEmpty(pdCfg.Description.Description) AndAlso cvValue.Description <> pdCfg.Description.Description Then
					UpdateDescription(scConnection, pdCfg.EntryAttribute.ConfigName, pdCfg.Description.Description)
				End If
				Dim objValue As Object = Nothing
				' A value that fails to parse is ignored. The property keeps its current value
				' and the stored row is left as it is.
				Try
					objValue = ParseValue(pdCfg.Prop, cvValue.Value)
				Catch
				End Try
				' Nothing here only means ParseValue threw.
				If objValue IsNot Nothing Then
					pdCfg.Prop.SetValue(Me, objValue, Nothing)
				End If
			Else
				' A missing key is seeded with the property's current value. On first load
				' that is the initializer, for example "32019" for POSSyncPort.
				AddConfig(scConnection, pdCfg.EntryAttribute.ConfigName, SerializeValue(pdCfg.Prop, pdCfg.Prop.GetValue(Me, Nothing)), pdCfg.Description.Description)
			End If
		Next
	End Sub
	''' <summary>
	''' Saves the config to the POS system database
	''' </summary>
	Public Sub SaveConfig()
		SaveConfig(modMain.Settings.ConnectionString)
	End Sub
	''' <summary>
	''' Saves the config to the passed-in connection string
	''' </summary>
	''' <param name="strConnectionString">Connection string</param>
	Public Sub SaveConfig(ByVal strConnectionString As String)
		Using scConnection As New SqlConnection(strConnectionString)
			scConnection.Open()
			SaveConfig(scConnection)
			scConnection.Close()
		End Using
	End Sub
	''' <summary>
	''' Saves the config to the desired connection
	''' </summary>
	''' <param name="scConnection">SQL connection to use</param>
	Public Sub SaveConfig(ByVal scConnection As SqlConnection)
		Dim dctConfig As Dictionary(Of String, ConfigValue) = GetConfig(scConnection)
		Dim strValue As String
		For Each pdCfg As ConfigEntry In GetConfigProperties()
			strValue = SerializeValue(pdCfg.Prop, pdCfg.Prop.GetValue(Me, Nothing))
			' Zero rows affected means the key is absent, so it is inserted. Descriptions of
			' existing rows are not changed by saving.
			If UpdateValue(scConnection, pdCfg.EntryAttribute.ConfigName, strValue) = 0 Then
				AddConfig(scConnection, pdCfg.EntryAttribute.ConfigName, strValue, pdCfg.Description.Description)
			End If
		Next
	End Sub

	''' <summary>
	''' Gets the config value properties
	''' </summary>
	Private Function GetConfigProperties() As List(Of ConfigEntry)
		Dim lstProps As New List(Of ConfigEntry)()
		' Only public instance properties with both ConfigEntryAttribute and
		' DescriptionAttribute are loaded or saved. One lacking Description is skipped.
		For Each piProp As PropertyInfo In GetType(Config).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
			If Attribute.IsDefined(piProp, GetType(ConfigEntryAttribute)) Then
				Dim aoCfg() As Object = piProp.GetCustomAttributes(GetType(ConfigEntryAttribute), False)
				Dim aoDescription() As Object = piProp.GetCustomAttributes(GetType(DescriptionAttribute), False)
				If aoCfg.Length > 0 AndAlso TypeOf aoCfg(0) Is ConfigEntryAttribute AndAlso aoDescription.Length > 0 AndAlso TypeOf aoDescription(0) Is DescriptionAttribute Then
					lstProps.Add(New ConfigEntry(piProp, CType(aoCfg(0), ConfigEntryAttribute), CType(aoDescription(0), DescriptionAttribute)))
				End If
			End If
		Next
		Return lstProps
	End Function
	''' <summary>
	''' Loads the config from the POS system database
	''' </summary>
	''' <param name="scConnection">SQL connection to use</param>
	''' <returns>The relevant config from the POS system database</returns>
	Private Function GetConfig(ByVal scConnection As SqlConnection) As Dictionary(Of String, ConfigValue)
		Dim dctConfig As New Dictionary(Of String, ConfigValue)()
		' The whole table is read. Rows whose key matches no property are ignored. Two rows
		' with the same key make Dictionary.Add throw, and the load fails.
		Dim strQuery As String = "SELECT [fldConfigKey], [fldConfigValue], [ConfigDescription] FROM [Config]"
		Using scCommand As New SqlCommand(strQuery, scConnection)
			Using sdrReader As SqlDataReader = scCommand.ExecuteReader()
				Try
					Do While sdrReader.Read()
						If sdrReader.IsDBNull(2) Then
							dctConfig.Add(CStr(sdrReader(0)), New ConfigValue(CStr(sdrReader(1)), String.Empty))
						Else
							dctConfig.Add(CStr(sdrReader(0)), New ConfigValue(CStr(sdrReader(1)), CStr(sdrReader(2))))
						End If
					Loop
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using
		Return dctConfig
	End Function
	''' <summary>
	''' Adds a setting to the POS system database
	''' </summary>
	''' <param name="scConnection">SQL connection to use</param>
	''' <param name="strKey">Config key</param>
	''' <param name="strValue">Config value</param>
	''' <param name="strDescription">Config Description</param>
	Private Sub AddConfig(ByVal scConnection As SqlConnection, ByVal strKey As String, ByVal strValue As String, ByVal strDescription As String)
		Dim strQuery As String = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) VALUES (@Key, @Value, @Description)"
		Using scCommand As New SqlCommand(strQuery, scConnection)
			scCommand.Parameters.Add("@Key", SqlDbType.VarChar).Value = strKey
			scCommand.Parameters.Add("@Value", SqlDbType.VarChar).Value = strValue
			scCommand.Parameters.Add("@Description", SqlDbType.VarChar).Value = strDescription
			scCommand.ExecuteNonQuery()
		End Using
	End Sub
	''' <summary>
	''' Updates a setting in the POS system database
	''' </summary>
	''' <param name="scConnection">SQL connection to use</param>
	''' <param name="strKey">Setting key</param>
	''' <param name="strValue">Setting value</param>
	''' <returns>The number of rows affected by the update</returns>
	Private Function UpdateValue(ByVal scConnection As SqlConnection, ByVal strKey As String, ByVal strValue As String) As Integer
		Dim strQuery As String = "UPDATE [Config] SET [fldConfigValue] = @Value WHERE [fldConfigKey] = @Key"
		Using scCommand As New SqlCommand(strQuery, scConnection)
			scCommand.Parameters.Add("@Key", SqlDbType.VarChar).Value = strKey
			scCommand.Parameters.Add("@Value", SqlDbType.VarChar).Value = strValue
			Return scCommand.ExecuteNonQuery()
		End Using
	End Function

	Private Sub UpdateDescription(ByVal scConnection As SqlConnection, ByVal strKey As String, ByVal strDescription As String)
		Dim strQuery As String = "UPDATE [Config] SET [ConfigDescription] = @Description WHERE [fldConfigKey] = @Key"
		Using scCommand As New SqlCommand(strQuery, scConnection)
			scCommand.Parameters.Add("@Key", SqlDbType.VarChar).Value = strKey
			scCommand.Parameters.Add("@Description", SqlDbType.VarChar).Value = strDescription
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Parses a serialised value
	''' </summary>
	''' <param name="piProp">Property to parse</param>
	''' <param name="strValue">Serialised value to parse</param>
	Private Function ParseValue(ByVal piProp As PropertyInfo, ByVal strValue As String) As Object
		' Enum.Parse here is case-sensitive and also accepts numeric strings. Names written by
		' SerializeValue parse back.
		If piProp.PropertyType.IsEnum Then
			Return [Enum].Parse(piProp.PropertyType, strValue)
		Else
			Select Case piProp.PropertyType
				Case GetType(String)
					Return strValue

				Case GetType(Boolean)
					' TRUE, YES, Y and 1 are accepted in any case. Anything else, including an
					' empty string, gives False instead of failing.
					Return (strValue.ToUpper() = "TRUE" OrElse strValue.ToUpper() = "YES" OrElse strValue.ToUpper() = "Y" OrElse strValue.ToUpper() = "1")

				Case GetType(Integer)
					' Numbers are parsed and serialised with the current culture, so values
					' round-trip only under the same culture settings.
					Return Integer.Parse(strValue)

				Case GetType(Long)
					Return Long.Parse(strValue)

				Case GetType(Decimal)
					Return Decimal.Parse(strValue)

				Case GetType(List(Of String))
					' There is no trimming: "a, b" gives "a" and " b", and an empty string
					' gives one empty item.
					Return New List(Of String)(strValue.Split(","c))

				Case GetType(Color)
					' Stored as six hex digits RRGGBB, with alpha forced opaque: "FF8000"
					' becomes &HFF8000 Or &HFF000000 = ARGB FF,FF,80,00.
					Return Color.FromArgb(Integer.Parse(strValue.ToUpper(), NumberStyles.HexNumber) Or &HFF000000)

				Case Else
					' On load this is caught and the property keeps its value. On save it
					' propagates to the caller.
					Throw New Exception()
			End Select
		End If
	End Function

	''' <summary>
	''' Serialises a value
	''' </summary>
	''' <param name="piProp">Property to serialise</param>
	''' <param name="objValue">Value to serialise</param>
	Private Function SerializeValue(ByVal piProp As PropertyInfo, ByVal objValue As Object) As String
		If piProp.PropertyType.IsEnum Then
			' Saved by name, so stored values survive reordering of enum members.
			Return [Enum].GetName(piProp.PropertyType, objValue)
		Else
			Select Case piProp.PropertyType
				Case GetType(String)
					Return CStr(objValue)

				Case GetType(Boolean)
					Return objValue.ToString()

				Case GetType(Integer)
					Return objValue.ToString()

				Case GetType(Long)
					Return objValue.ToString()

				Case GetType(Decimal)
					Return objValue.ToString()

				Case GetType(List(Of String))
					Return String.Join(",", DirectCast(objValue, List(Of String)))

				Case GetType(Color)
					' Alpha is dropped: Color.FromArgb(128, 255, 0, 0) saves "FF0000" and
					' loads back fully opaque.
					Return (DirectCast(objValue, Color).ToArgb() And &HFFFFFF).ToString("X6")

				Case Else
					Throw New Exception()
			End Select
		End If
	End Function
End Class
