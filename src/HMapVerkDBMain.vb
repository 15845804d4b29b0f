''' <summary>
''' The plug-in's main class, as far as HMapSkatInt uses it.
''' </summary>
Public Class HMapVerkDBMain
    ''' <summary>
    ''' The active drawing's scale 1:N, 1000 until the plug-in sets another.
    ''' </summary>
    Public Shared CurrentDwgScale As Double = 1000.0

    ''' <summary>
    ''' The symbol folders from the settings, separated by ";", with the &lt;TORTERIOAcadAppsPath&gt;
    ''' placeholder replaced by the configured path as in MdbIsEnabled.
    ''' </summary>
    Public Shared Function getHMapVerkehrSymbPaths() As String()
        Return My.Settings.HMapVerkehrSymbPaths.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath).Split(";"c)
    End Function
End Class
