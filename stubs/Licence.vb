' Stand-in for the licence source of the SSO engine, which is not to be had here. It always
' answers 0 (unlicensed), so the free edition's limits stay in force.
Namespace EnumWindows
Friend Module LicenceSource
    Public Function HighestCount() As Integer
        Return 0
    End Function
End Module
End Namespace
