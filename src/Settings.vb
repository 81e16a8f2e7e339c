''' <summary>
''' The plug-in's settings, kept in the host's INI file under the section "Settings". Location is the
''' fan's address: PostBackProc hands it to CheckAndCreateDevices, and new devices take it as their
''' Location. TimerInterval is the poll period in milliseconds.
''' </summary>
Public Class Settings
    Private Const SECTION As String = "Settings"

    Public Location As String
    Public Location2 As String
    Public TimerInterval As Integer

    Public Sub New()
        Location = hs.GetINISetting(SECTION, "Location", "", INIFILE)
        Location2 = hs.GetINISetting(SECTION, "Location2", "", INIFILE)
        TimerInterval = CInt(hs.GetINISetting(SECTION, "TimerInterval", "60000", INIFILE))
    End Sub

    Public Sub Save()
        hs.SaveINISetting(SECTION, "Location", Location, INIFILE)
        hs.SaveINISetting(SECTION, "Location2", Location2, INIFILE)
        hs.SaveINISetting(SECTION, "TimerInterval", TimerInterval.ToString, INIFILE)
    End Sub
End Class
