' Reads the process command line once, at construction, into a run mode, a log level and a usage
' flag, keeping the defaults for any switch that is absent. ParseOkay is set only when every
' argument has been consumed without a missing log level value.
Imports Valtatia.Logging

Public Class CommandLineArgs

    Public ReadOnly Property ParseOkay() As Boolean

    Public ReadOnly Property ShowUsage() As Boolean = False

    Public ReadOnly Property AppMode As AppMode = AppMode.Init

    Public ReadOnly Property LogLevel As LogLevel = LogLevel.Warning

    Public Sub New()
        Dim args() = Environment.GetCommandLineArgs()
        Dim iCurrArg As Integer
        ' Starts at 1 because element 0 of GetCommandLineArgs is the program path.
        For iCurrArg = 1 To args.Length - 1
            ' Switches are matched case-insensitively with either prefix, unknown arguments are
            ' ignored, and a later mode switch overrides an earlier one.
            Dim tCurrArg = args(iCurrArg).ToLower
            Select Case tCurrArg
                Case "-?", "/?"
                    _ShowUsage = True

                Case "-service", "/service"
                    _AppMode = AppMode.Service

                Case "-config", "/config"
                    _AppMode = AppMode.Config

                Case "-debug", "/debug"
                    _AppMode = AppMode.Debug

                Case "-start", "/start"
                    _AppMode = AppMode.StartService

                Case "-stop", "/stop"
                    _AppMode = AppMode.StopService

                Case "-loglevel", "/loglevel"
                    If iCurrArg + 1 < args.Length Then
                        iCurrArg += 1
                        ' Parses the level name ignoring case; an unknown name makes Enum.Parse
                        ' throw out of the constructor.
                        _LogLevel = [Enum].Parse(GetType(Valtatia.Logging.LogLevel), args(iCurrArg), True)
                    Else
                        Console.Error.WriteLine("Missing argument to command line switch ""LogLevel"".")
                        ' Leaves ParseOkay False so the caller can detect the bad command line.
                        Exit Sub
                    End If

            End Select
        Next
        _ParseOkay = True
    End Sub

End Class
