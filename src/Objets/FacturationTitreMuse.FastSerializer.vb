' Writes and restores the titre's own state for the fast serializer, on top of the state the base
' class handles. InternalSerializeOwnedData and InternalDeserializeOwnedData must handle the same
' fields in the same order, with matching write and read kinds, because the stream carries values
' only and no field names. The SerializationInfo constructor and GetObjectData add nothing of
' their own and hand straight off to the base class.
Imports GallaTor.FastSerializer
Imports GallaTor.TimeDateHelpers

Namespace Objets
	Partial Public NotInheritable Class TitreMuse

#Region " Apsects de serialization "

    ''' <summary>
    ''' Constructor for deserialization : SerializationInfo.
    ''' </summary>
    ''' <param name="info">SerializationInfo instance.</param>
    ''' <param name="context">StreamingContext instance.</param>
    Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
      ' This constructor does no work of its own; the base constructor receives the
      ' SerializationInfo and context unchanged.
      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Overrides to load persistent property values into the given SerializationWriter.
    ''' </summary>
    ''' <param name="writer">SerializationWriter instance.</param>
    ''' <param name="context">Optional caller argument to specify additional context.</param>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
      If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))
      ' The base data is written before the titre's own fields, so InternalDeserializeOwnedData
      ' must also read the base data first.
      MyBase.InternalSerializeOwnedData(writer, context)

      With writer
        ' Each write here is paired, in the same position, with a read in
        ' InternalDeserializeOwnedData. Inserting, removing or reordering a field on only one side
        ' shifts every later value and corrupts the restored object.
        .WriteOptimized(_TypeFacture)
        .WriteObject(_Exercice)
        .WriteOptimized(_NumTitre)
        .WriteOptimized(_DtTitre)
        .WriteOptimized(_TotalHT)
        .WriteOptimized(_TotalTTC)
        .WriteOptimized(_ResteAPayer)
        .WriteOptimized(_NiveauRelance)
        .WriteOptimized(_DtDerniereRelance)
        .WriteOptimized(_IndicateurSynchroMuse)
        .WriteOptimized(_DiffMontantMuse)
        .Write(_TitreRecent)
        .Write(_PaiementValideService)
        .WriteOptimized(_DtMaj)
        .WriteOptimized(_CodeAction)

        ' Each lazy-load flag is written just before its object. A restored titre therefore keeps
        ' whether Restes, Factures, PieceVente and Sepa were already loaded, and the LoadRelated
        ' methods skip the database for those that were.
        .Write(_Loaded_Restes)
        .WriteObject(_Restes)
        .Write(_Loaded_Factures)
        .WriteObject(_Factures)
        .WriteObject(_RemovedFactures)
        .Write(_Loaded_Pve)
        .WriteObject(_Pve)
        .Write(_Loaded_Sepa)
        .WriteObject(_Sepa)
      End With
    End Sub

    ''' <summary>
    ''' Overrides to Restores persistent property values from the given SerializationReader.
    ''' </summary>
    ''' <param name="reader">SerializationReader instance.</param>
    ''' <param name="context">Optional caller argument to specify additional context.</param>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
      If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
      MyBase.InternalDeserializeOwnedData(reader, context)

      With reader
        Me._TypeFacture = .ReadOptimizedString()
        Me._Exercice = CType(.ReadObject, GallaTor.Objets.References.Annee)
        Me._NumTitre = .ReadOptimizedInt32
        Me._DtTitre = .ReadOptimizedDateOnly()
        Me._TotalHT = .ReadOptimizedDecimal()
        Me._TotalTTC = .ReadOptimizedDecimal()
        Me._ResteAPayer = .ReadOptimizedDecimal()
        Me._NiveauRelance = .ReadOptimizedString()
        Me._DtDerniereRelance = .ReadOptimizedDateTime()
        ' Enums are written as Int32 and cast back on reading, as _CodeAction is below.
        Me._IndicateurSynchroMuse = CType(.ReadOptimizedInt32, IndicateurSynchroTitreMuse)
        Me._DiffMontantMuse = .ReadOptimizedDecimal
        Me._TitreRecent = .ReadBoolean()
        Me._PaiementValideService = .ReadBoolean()
        Me._DtMaj = .ReadOptimizedDateTime()
        Me._CodeAction = CType(.ReadOptimizedInt32, ActionTitreMuse)

        Me._Loaded_Restes = .ReadBoolean()
        Me._Restes = CType(.ReadObject, ResteMuseCollection)
        Me._Loaded_Factures = .ReadBoolean()
        Me._Factures = CType(.ReadObject, FacturePaiementMuseCollection)
        ' _RemovedFactures has no flag of its own; it is restored together with the Factures data.
        Me._RemovedFactures = CType(.ReadObject, FacturePaiementMuseCollection)
        Me._Loaded_Pve = .ReadBoolean()
        Me._Pve = CType(.ReadObject, ComptaMuse.Objets.PieceVente)
        Me._Loaded_Sepa = .ReadBoolean()
        Me._Sepa = CType(.ReadObject, SepaMuse)
      End With

    End Sub

#End Region

	End Class
End Namespace
