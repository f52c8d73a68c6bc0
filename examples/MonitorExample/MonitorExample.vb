' Example: connects a monitor client to a running POS Sync Server and prints every event and log
' line it receives, until Enter. Arguments: [host] [port], default 127.0.0.1 32020.

Imports System.Collections
Imports System.Reflection
Imports Valtatia.Logging
Imports Valtatia.PosSync.Monitoring

Public Class MonitorExample
	Implements ILogListener

	Public Shared Sub Main(ByVal args() As String)
		Dim meExample As New MonitorExample()
		Log.AddListener(meExample)
		Dim psmcClient As New PosSyncMonitorClient(If(args.Length > 0, args(0), "127.0.0.1"), If(args.Length > 1, Integer.Parse(args(1)), 32020))
		' Every event of the client goes to PrintEvent.
		Dim miPrint As MethodInfo = GetType(MonitorExample).GetMethod("PrintEvent")
		For Each eiEvent As EventInfo In GetType(PosSyncMonitorClient).GetEvents()
			eiEvent.AddEventHandler(psmcClient, [Delegate].CreateDelegate(eiEvent.EventHandlerType, meExample, miPrint))
		Next
		Console.WriteLine("Connected. Press Enter to stop.")
		Console.ReadLine()
	End Sub

	''' <summary>
	''' Prints the event's name and its fields; a list prints one line per item.
	''' </summary>
	Public Sub PrintEvent(ByVal sender As Object, ByVal e As EventArgs)
		Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & e.GetType().Name.Replace("EventArgs", "") & ": " & Describe(e))
		' ConnectionLost carries the reason the client stopped reading.
		If TypeOf e Is IO.ErrorEventArgs Then Console.WriteLine("    Connection lost: " & CType(e, IO.ErrorEventArgs).GetException().Message)
		For Each piList As PropertyInfo In e.GetType().GetProperties().Where(Function(pi) GetType(IList).IsAssignableFrom(pi.PropertyType))
			For Each objItem As Object In CType(piList.GetValue(e), IList)
				Console.WriteLine("    " & objItem.GetType().Name & ": " & Describe(objItem))
			Next
		Next
	End Sub

	Private Shared Function Describe(ByVal objValue As Object) As String
		Dim lstFields As New List(Of String)
		For Each miMember As MemberInfo In objValue.GetType().GetMembers().Where(Function(mi) TypeOf mi Is FieldInfo OrElse TypeOf mi Is PropertyInfo)
			Dim objField As Object = If(TypeOf miMember Is FieldInfo, CType(miMember, FieldInfo).GetValue(objValue), CType(miMember, PropertyInfo).GetValue(objValue))
			If TypeOf objField Is IList Then objField = CType(objField, IList).Count & " item(s)"
			lstFields.Add(miMember.Name & "=" & If(objField Is Nothing, "-", objField.ToString()))
		Next
		Return String.Join(", ", lstFields)
	End Function

	' The server's log lines arrive through the monitor client's own Log.
	Public Property LogLevelForTag(ByVal tag As String) As LogLevel Implements ILogListener.LogLevelForTag
		Get
			Return LogLevel.Trace
		End Get
		Set(value As LogLevel)
		End Set
	End Property

	Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
		Get
			Return LogLevel.Trace
		End Get
	End Property

	Public Sub WriteLog(ByVal leEntry As LogEntry) Implements ILogListener.WriteLog
		Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " Log " & leEntry.Level.ToString() & ": " & leEntry.Text)
	End Sub
End Class
