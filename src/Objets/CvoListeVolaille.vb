Namespace Objets
    ''' <summary>
    ''' Élément d'une liste CVO volaille : une quantité d'un type de volaille sur une période, telle qu'elle est
    ''' déclarée (par exemple par un abattoir), avant son rattachement à une catégorie ATM.
    ''' </summary>
    ''' <remarks>
    ''' Un <see cref="DetailCotisationVolaille"/> se construit à partir d'un élément ; la catégorie ATM est alors
    ''' cherchée pour le type et la période de l'élément.
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class CvoListeVolaille

        Private ReadOnly _CodeTypeVolaille As String
        Private ReadOnly _DateDebut As Date
        Private ReadOnly _DateFin As Date
        Private ReadOnly _Quantite As Decimal

        ''' <summary>
        ''' Crée un élément. Le code du type est pris sans espaces autour ; une fin antérieure au début est refusée.
        ''' </summary>
        Public Sub New(ByVal codeTypeVolaille As String, ByVal dateDebut As Date, ByVal dateFin As Date, ByVal quantite As Decimal)
            If String.IsNullOrWhiteSpace(codeTypeVolaille) Then Throw New ArgumentNullException(NameOf(codeTypeVolaille))
            If dateFin <> Date.MinValue AndAlso dateFin < dateDebut Then
                Throw New ArgumentException("La date de fin de l'élément CVO volaille précède sa date de début.", NameOf(dateFin))
            End If
            _CodeTypeVolaille = codeTypeVolaille.Trim()
            _DateDebut = dateDebut
            _DateFin = dateFin
            _Quantite = quantite
        End Sub

        ''' <summary>Code du type (espèce) de volaille, clé de <see cref="DictionarySpecialized.EspeceAtmVolailleDictionary"/>.</summary>
        Public ReadOnly Property CodeTypeVolaille As String
            Get
                Return _CodeTypeVolaille
            End Get
        End Property

        ''' <summary>Début de la période.</summary>
        Public ReadOnly Property DateDebut As Date
            Get
                Return _DateDebut
            End Get
        End Property

        ''' <summary>Fin de la période (Date.MinValue : non renseignée).</summary>
        Public ReadOnly Property DateFin As Date
            Get
                Return _DateFin
            End Get
        End Property

        ''' <summary>Quantité (nombre d'animaux).</summary>
        Public ReadOnly Property Quantite As Decimal
            Get
                Return _Quantite
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} : {1} du {2:dd/MM/yyyy} au {3:dd/MM/yyyy}", _CodeTypeVolaille, _Quantite, _DateDebut, _DateFin)
        End Function

    End Class
End Namespace
