' Declares ScinderCvo, returning Boolean, alongside read-only CanScinderCvo, MotifRefusScinderCvo
' and LibelleInfoMontantHorsCvo.
Imports GallaTor
Namespace Objets
    Public Interface IScinderCvo
        ReadOnly Property LibelleInfoMontantHorsCvo As String
        ReadOnly Property CanScinderCvo As Boolean
        ReadOnly Property MotifRefusScinderCvo As String
        Function ScinderCvo() As Boolean
    End Interface
End Namespace
