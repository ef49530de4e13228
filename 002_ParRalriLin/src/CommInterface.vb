Option Strict On
''' <summary>
''' Link under ParCommClient, compared with its CommType; Serial is 1, the constructor's default.
''' </summary>
Public Enum CommInterface
    TCPIP = 0
    Serial = 1
End Enum
