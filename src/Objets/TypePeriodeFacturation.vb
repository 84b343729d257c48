' Period kinds with fixed codes; ToutesPeriodes uses 9, leaving a gap after Bimensuel.
Imports System.Runtime.CompilerServices

Namespace Objets
    Public Enum TypePeriodeFacturation
        NoPeriode = 0
        Mensuel = 1
        Bimensuel = 2
        ToutesPeriodes = 9
    End Enum

End Namespace
