' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' Persistence state of a business entity. The module's files name the same states in several ways; the
    ''' synonyms share one value.
    ''' </summary>
    Public Enum DataState
        ''' <summary>Built in memory, not in the database yet (the next save inserts it).</summary>
        [New] = 0
        Undefined = 0
        Creation = 0
        Creating = 0
        Inserting = 0
        Inserted = 0
        IsNew = 0
        Added = 0
        ''' <summary>Loaded from (or saved to) the database and unchanged since.</summary>
        Ready = 1
        Unchanged = 1
        ''' <summary>In the database and changed in memory since (the next save updates it).</summary>
        ContentModified = 2
        IsModified = 2
        Modified = 2
        Saved = 2
        ''' <summary>Deleted: pending while the entity is dirty (the next save deletes it), done otherwise.</summary>
        Deleted = 3
        Deleting = 3
        Supprime = 3
        WasDeleted = 3
        ''' <summary>No longer valid (e.g. its row could not be read back from the database).</summary>
        Invalide = 4
        ''' <summary>A state of its own, told apart from <see cref="[New]"/>: no entity of the stand-in is ever in it.</summary>
        AddedNew = 5
    End Enum

    ''' <summary>
    ''' A three-valued flag (same values as Microsoft.VisualBasic.TriState): True, False, or "not set / use the
    ''' default" (the filter is not applied).
    ''' </summary>
    Public Enum TriState
        [False] = 0
        Faux = 0
        [True] = -1
        Vrai = -1
        UseDefault = -2
        NotSet = -2
        Flag_Par_Defaut = -2
    End Enum

    ''' <summary>How the values of a property compare when a list of entities is sorted on it.</summary>
    Public Enum SortType
        ''' <summary>The property's own comparison.</summary>
        [Default] = 0
        ''' <summary>Text compared with numbers in it taken as numbers ("A2" before "A10").</summary>
        StringLogical = 1
        ''' <summary>Plain text, ordinal and case-insensitive.</summary>
        [String] = 2
        [Decimal] = 3
        Currency = 4
        [Date] = 5
        ShortDate = 6
        SortByDate = 7
        [Integer] = 8
        [Boolean] = 9
        ''' <summary>
        ''' Sorted on the related properties the attribute names instead of its own values (e.g. an icon column
        ''' sorted on the flag it shows).
        ''' </summary>
        Euh2 = 10
    End Enum

    ''' <summary>What was done to an entity (carried by the module's update event arguments).</summary>
    Public Enum ActionRealiseSurObjet
        Aucune = 0
        Ajout = 1
        Update = 2
        Suppression = 3
        Modification = 2
        Delete = 3
    End Enum

End Namespace
