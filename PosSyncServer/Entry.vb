''' <summary>
''' Two enums number the program's run modes and service start/stop requests.
''' </summary>
Public Enum AppMode
    Init = 0
    Service = 1
    Config = 2
    Debug = 3
    StartService = 4
    StopService = 5
End Enum

''' <summary>
''' Unlike AppMode's same-named members (4 and 5), these are 0 and 1.
''' </summary>
Public Enum ServiceStartStopMode
    StartService = 0
    StopService = 1
End Enum
