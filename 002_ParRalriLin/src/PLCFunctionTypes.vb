' Lists the PLC request operations, read, write and clear, numbered from zero.
Option Strict On
Public Enum PLCFunctionTypes
    READ = 0
    WRITE = 1
    CLEAR = 2
End Enum
