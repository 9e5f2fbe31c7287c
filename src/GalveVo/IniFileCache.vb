Namespace GalveVo
''' <summary>
''' State shared by every INIDatei instance of the process.
''' </summary>
Public Module IniFileCache
    ''' <summary>
    ''' Once set, every INIDatei uses the Unicode (W) profile calls.
    ''' </summary>
    Public DoForceUniCode As Boolean = False
End Module
End Namespace
