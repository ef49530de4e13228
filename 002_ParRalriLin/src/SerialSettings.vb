' Gathers the serial port choices as nested enums: parity, baud rate, stop bits, data bits, RTS
' mode and DTR mode. Each member is numbered from zero in listed order, so the values are
' positions, not physical quantities.
Option Strict On
Public Class SerialSettings

    ' *  @brief Parity
    '*
    ' *  Parity
    Enum Parity
        parityNone = 0
        parityOdd = 1
        parityEven = 2
        parityMark = 3
        paritySpace = 4
    End Enum

    ' *  @brief BaudRate
    '*
    ' *  BaudRate
    Enum BaudRate
        ''' <summary>
        ''' Casting gives indexes, not rates: baud9600 is 6 and baud115200 is 12.
        ''' </summary>
        baud110 = 0
        baud300 = 1
        baud600 = 2
        baud1200 = 3
        baud2400 = 4
        baud4800 = 5
        baud9600 = 6
        baud14400 = 7
        baud19200 = 8
        baud38400 = 9
        baud56000 = 10
        baud57600 = 11
        baud115200 = 12
        baud128000 = 13
        baud256000 = 14
    End Enum

    ' *  @brief StopBits
    '*
    ' *  StopBits
    Enum StopBits
        stopBits1 = 0
        stopBits1_5 = 1
        stopBits2 = 2
    End Enum

    ' *  @brief DataBits
    '*
    ' *  DataBits
    Enum DataBits
        ''' <summary>
        ''' Likewise dataBits8 holds 4, so no value here equals its bit count.
        ''' </summary>
        dataBits4 = 0
        dataBits5 = 1
        dataBits6 = 2
        dataBits7 = 3
        dataBits8 = 4
    End Enum

    ' *  @brief RTSMode
    '*
    ' *  RTSMode
    Enum RTSMode
        rtsDisable = 0
        rtsEnable = 1
        rtsHandshake = 2
        rtsToggle = 3
    End Enum

    ' *  @brief DataTerminalReadyMode
    '*
    ' *  DataTerminalReadyMode
    Enum DTRMode
        dtrDisable = 0
        dtrEnable = 1
        dtrHandshake = 2
    End Enum

End Class
