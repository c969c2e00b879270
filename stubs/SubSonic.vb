' Stand-in for SubSonic, the data-access library the lookup tables are written on (NuGet does not
' serve it). It holds only the comparison that the lookups are asked for.
Namespace Global.SubSonic

    Public Enum Comparison
        [In]
    End Enum

End Namespace
