''' <summary>
''' The FENROZA_Activity table's values, as the program's SQL and its readers and writers use them.
''' </summary>
Public Class FENROZAActivity

    ''' <summary>FENROZA_Activity.Disposition.</summary>
    Public Enum Dispositions
        ''' <summary>An "E" row: a further instance of a tool that is already in the zone.</summary>
        PolicyViolations = -1
        ''' <summary>Checked out of the zone (a row with quantity left stays 1).</summary>
        Unknown = 0
        ''' <summary>In the zone: every list of the zone's tools reads Disposition = 1.</summary>
        NormalOperation = 1
        Quarantined = 2
        ''' <summary>Left in the zone as installed or consumed (the Installed Items report reads 3).</summary>
        Damaged = 3
    End Enum

End Class
