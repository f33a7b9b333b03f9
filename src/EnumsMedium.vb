''' <summary> Using serial or Ethernet connection. </summary>
Public Enum MediumType
    None = 0
    Serial = 1
    Ethernet = 2
End Enum

''' <summary> Serial connection speed. </summary>
Public Enum SerialBaudRate
    ''' <summary>
    ''' Each value is the speed in bits per second, so CInt on a member gives the rate directly.
    ''' </summary>
    BR_110 = 110
    BR_300 = 300
    BR_600 = 600
    BR_1200 = 1200
    BR_2400 = 2400
    BR_4800 = 4800
    BR_9600 = 9600
    BR_14400 = 14400
    BR_19200 = 19200
    BR_38400 = 38400
    BR_56000 = 56000
    BR_57600 = 57600
    BR_115200 = 115200
    BR_230400 = 230400
    BR_460800 = 460800
    BR_921600 = 921600
    ''' <summary>
    ''' The declaration order is not ascending because 128000 and 256000 come last, so members must
    ''' not be ranked by position.
    ''' </summary>
    BR_128000 = 128000
    BR_256000 = 256000
End Enum

''' <summary> Each byte sent / received is encoded using a specific number of data bits. </summary>
''' <remarks>This depends on the settings of the two communicating devices.</remarks>
Public Enum SerialDataBits
    ''' <summary>5 - bit data.</summary>
    DB_5 = 5
    ''' <summary>6 - bit data.</summary>
    DB_6 = 6
    ''' <summary>7 - bit data.</summary>
    DB_7 = 7
    ''' <summary>8 - bit data.</summary>
    DB_8 = 8
End Enum
