Option Strict On
''' <summary>
''' Result of one write. SUCCESS is zero, which is also what WriteToComm returns with nothing
''' queued.
''' </summary>
Public Enum WriteStatus
    SUCCESS = 0
    TIMEOUT = 1
    CTSTIMEOUT = 2
    WRITEFAIL = 3
End Enum
