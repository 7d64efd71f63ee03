' Stand-in for the licence server that the plug-in's licence check (CBoxBase.IsActivated) asks.
' It always refuses.
Public Module LicenceServer

    Public Function IsModuleActivated(RegAppName As String, RegAppID As String, LimitedToCompanies As String, PlugIn As System.Reflection.Assembly) As Boolean
        Return False
    End Function

End Module
