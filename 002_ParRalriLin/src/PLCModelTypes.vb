' Identifies PLC models by I/O count, separating the transistor and relay 20-point units.
Option Strict On
Public Enum PLCModelTypes
    IO_10 = 0
    IO_16 = 1
    IO_20_TRANSISTOR = 2
    IO_24 = 3
    IO_40 = 4
    IO_20_RELAY = 5
End Enum
