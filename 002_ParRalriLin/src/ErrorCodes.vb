Option Strict On
''' <summary>
''' Zero is success, so a result variable that was never set reads as ERR_SUCCESS.
''' </summary>
Public Enum ErrorCodes
    ' message level
    ERR_SUCCESS = 0 '/< success 
    ERR_TIMEOUT = 1
    ERR_FUNCTION = 2
    ERR_LENGTH = 3
    ''' <summary>
    ''' Values 4 and 5 are unused, so the numbering has gaps. Test codes by member, never by
    ''' stepping through a numeric range.
    ''' </summary>
    ERR_CONNCLOSED = 6
    ERR_TOOFEWBYTES = 7
    ERR_DIDNTCONNECT = 8
    ERR_ALREADYCLOSED = 9
    ERR_TOOMANYBYTES = 10
    ERR_BADCHKSUM = 11
    ERR_NOCOLON = 12 '/< no start character 
    ERR_NOCRLF = 13 '/< no end character 
    ERR_UNSOLICITED = 14 '/< no response for action 
    ERR_CTSTIMEOUT = 15
    ERR_WRITEFAIL = 16
    ERR_NAK = 17 '/< negative response for action

    ' system level
    ERR_SYSTEM = 100

    'exception
    ERR_EXCEPTION = 1000 '/< 1000~1099 for system exception 

    'fx1s error code 
    ERR_BCC = 1001 ' BCC retry
    ERR_FRAME = 1002 ' frame length wrong
    ERR_SEND_RECV = 1003 ' 0xFA response error code
    ERR_COMMAND = 1004 ' 0xFB 0xFC response error code
    ERR_PROCEDURE_DATA_QTY = 1005 ' procedure data qty

    ''' <summary>
    ''' This group starts at 2001, apart from the 1001 to 1005 codes above, so a range check must
    ''' name its own bounds.
    ''' </summary>
    ERR_PROGRAM_SIZE = 2001 '/< Program size exceeds memory storage limit of PLC in extended memory.
    ERR_PROTECT = 2002 '/< PLC is protected. Cancel protection by turning on protect clear pin of PLC.
    ERR_RUN = 2003 '/< PLC still runs in RUN status to execute the command. PLC can only write programs in STOP or PAUSE mode.
    ERR_CRC = 2004 '/< PLC detects abnormality in ROM. This error code also occurs if an error is detected when comparing PLC program.
    ERR_PROTECT_CODE = 2005 '/< Incorrect protect code.
    ERR_DATA_RANGE = 2006 '/< Out of range.
    ERR_TIMER_COUNTER_PRESET_VALUE_CHANGE = 2007 '/< This error code also occurs if the timer or counter preset value is changed during ON status.
    ERR_CALENDAR_CLOCK_DATA = 2008 '/< Calendar clock data setting out of range.
    ERR_DATA_CLEAR = 2009 '/< Data has been cleared from device memory of PLC and cannot be restored by the system.
    ERR_DATA = 2010
    ERR_SETTING = 2011
    ERR_PLC_MODEL_TYPE = 2012

    'file method
    ERR_FILELOAD = 3000 '/< fail to load a file/data 
    ''' <summary>
    ''' The file group starts at 3000 itself, unlike the group above, which starts at 2001.
    ''' </summary>
    ERR_FILENOTFOUND = 3001 '/< file is missing/not found
End Enum
