' Stand-in for a traffic-sign object of SKAT, the traffic-sign register, which is a COM server in
' the real plug-in: a plain class whose first interface holds the sign's properties.
Namespace Skat

    Public Interface IVsch
        Property Vsch_status As Integer
        Property Vsch_Text As String
        Property Vsch_Groesse As Integer
        Property Vsch_Hoehe As Double
        Property Vsch_AnordDatum As Date
    End Interface

    Public Class Vsch
        Implements IVsch
        Public Property Vsch_status As Integer Implements IVsch.Vsch_status
        Public Property Vsch_Text As String = "" Implements IVsch.Vsch_Text
        Public Property Vsch_Groesse As Integer Implements IVsch.Vsch_Groesse
        Public Property Vsch_Hoehe As Double Implements IVsch.Vsch_Hoehe
        Public Property Vsch_AnordDatum As Date Implements IVsch.Vsch_AnordDatum
    End Class

End Namespace
