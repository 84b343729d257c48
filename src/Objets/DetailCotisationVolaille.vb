' Models one poultry line of a complementary contribution: a contribution code, a poultry type, a
' period, a quantity and an ATM category code, keyed by a database primary key. A line is built
' empty, filled from a data row, or built from a CvoListeVolaille element, whose category is
' looked up by period and type. OnValidating runs local checks in a fixed order and then asks the
' database about overlapping periods. Saving sends every field to one action procedure whose mode
' selects add, update or delete. The + operators merge quantities and widen the period of the left
' operand in place, but only when both sides share the same category.
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.FastSerializer
Imports System.Runtime.Serialization
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data

Namespace Objets
    <Serializable()>
    Public NotInheritable Class DetailCotisationVolaille
        Inherits SqlServerUpdatableDataEntity
        Implements ICopyable(Of DetailCotisationVolaille)

        ''' <summary>
        ''' Code of the parent contribution. 0 means not set, and OnValidating rejects it.
        ''' </summary>
        Private _CdCotisation As Integer
        Private _CdTypeVolaille As String
        ''' <summary>
        ''' Date.MinValue marks an unset start date, which OnValidating refuses.
        ''' </summary>
        Private _DtDebPeriode As Date
        ''' <summary>
        ''' Date.MinValue marks an open-ended period, which OnValidating accepts.
        ''' </summary>
        Private _DtFinPeriode As Date
        Private _Quantite As Decimal
        ''' <summary>
        ''' 0 means no category. CategorieAtmVolaille then returns Nothing, GetTarif returns
        ''' Nothing, and OnValidating refuses the line.
        ''' </summary>
        Private _CdCategorieAtmVolaille As Integer

#Region " Constructeurs "

        ''' <summary>
        ''' Creates a new instance of <see cref="DetailCotisationVolaille"/> empty.
        ''' </summary>
        ''' <remarks>Strongly prefer use NewInstance(cvoElement).</remarks>
        Public Sub New()
            MyBase.New()
            ' An empty type and MinValue dates are the "not set" markers that OnValidating tests
            ' for, so a blank instance fails validation with a message instead of a null error.
            _CdTypeVolaille = String.Empty
            _DtDebPeriode = Date.MinValue
            _DtFinPeriode = Date.MinValue
        End Sub

        ''' <summary>
        ''' Creates a new instance of <see cref="DetailCotisationVolaille"/> from <paramref name="cvoElement"/>.
        ''' </summary>
        ''' <param name="cvoElement">CVO Element.</param>
        Public Sub New(ByVal cvoElement As CvoListeVolaille)
            MyBase.New()

            If (cvoElement Is Nothing) Then
                Throw New ArgumentNullException("cvoElement")
            End If

            ' The contribution code is never taken from the element and must be set before
            ' validation can pass.
            _CdCotisation = 0
            _CdTypeVolaille = cvoElement.CodeTypeVolaille
            _Quantite = cvoElement.Quantite
            _DtDebPeriode = cvoElement.DateDebut
            _DtFinPeriode = cvoElement.DateFin

            ' Queries the categories that match this period and poultry type. Every detail built
            ' from an element, including the temporary one made by the + operator, runs this
            ' lookup.
            Dim catAtmColl As CategorieAtmVolailleCollection = CategorieAtmVolailleCollection.Load(cvoElement.DateDebut, cvoElement.DateFin, cvoElement.CodeTypeVolaille)
            _CdCategorieAtmVolaille = 0
            ' A category is kept only when exactly one matches. No match, several matches or a
            ' Nothing result leave 0, which later fails validation and makes + throw against any
            ' line that has a category.
            If (catAtmColl IsNot Nothing) AndAlso (catAtmColl.Count = 1) Then
                _CdCategorieAtmVolaille = catAtmColl.Item(0).IdCategorieAtmVolaille
            End If
        End Sub

        ''' <summary>
        ''' Create a new instance of <see cref="DetailCotisationVolaille"/> by filling with the data row.
        ''' </summary>
        ''' <param name="dRow">Table Data row.</param>
        ''' <param name="rowPosition">Data row position.</param>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

#End Region

#Region "Serialization"

#Region "Constructors"

        ''' <summary>
        ''' Special constructor for deserialization.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

        ''' <see cref="BaseTransactionalEntity.GetObjectData"/>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
            If (writer Is Nothing) Then
                Throw New ArgumentNullException("writer")
            End If

            MyBase.InternalSerializeOwnedData(writer, context)

            ' Base data first, then the fields in a fixed order. InternalDeserializeOwnedData must
            ' read the same types in the same sequence, or every later field is misread.
            writer.WriteOptimized(_CdCotisation)

            writer.WriteOptimized(_CdTypeVolaille)
            writer.WriteOptimized(_DtDebPeriode)
            writer.WriteOptimized(_DtFinPeriode)

            writer.WriteOptimized(_Quantite)

            writer.WriteOptimized(_CdCategorieAtmVolaille)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
            If (reader Is Nothing) Then
                Throw New ArgumentNullException("reader")
            End If

            MyBase.InternalDeserializeOwnedData(reader, context)

            ' Uses "With" to cut down on line noise
            With reader
                ' Mirrors the write order exactly: contribution code, type, start, end, quantity,
                ' category.
                _CdCotisation = .ReadOptimizedInt32()

                _CdTypeVolaille = .ReadOptimizedString()
                _DtDebPeriode = .ReadOptimizedDateTime()
                _DtFinPeriode = .ReadOptimizedDateTime()

                _Quantite = .ReadOptimizedDecimal()

                _CdCategorieAtmVolaille = .ReadOptimizedInt32()
            End With
        End Sub

#End Region

#Region " Redefinition des methodes "

        ''' <see cref="DataEntity.Equals"/>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If (obj Is Nothing) Then
                Return False
            End If

            ' TryCast gives Nothing for any other type, so comparing with a different kind of
            ' object returns False instead of throwing.
            Dim other As DetailCotisationVolaille = TryCast(obj, DetailCotisationVolaille)
            If (other Is Nothing) Then
                Return False
            End If

            ' Equality compares every field that takes part in the hash code.
            Return (Me.IdDetailCotisationVolaille = other.IdDetailCotisationVolaille) AndAlso _
                   (_CdCotisation = other._CdCotisation) AndAlso _
                   System.String.Equals(_CdTypeVolaille, other._CdTypeVolaille) AndAlso _
                   (_DtDebPeriode = other._DtDebPeriode) AndAlso _
                   (_DtFinPeriode = other._DtFinPeriode) AndAlso _
                   (_Quantite = other._Quantite) AndAlso _
                   (_CdCategorieAtmVolaille = other._CdCategorieAtmVolaille)
        End Function

        ''' <see cref="DataEntity.GetHashCode"/>
        Public Overrides Function GetHashCode() As Integer
            ' XORs the key, the two integer codes and the hashes of the other fields, so objects
            ' that are equal under Equals get the same value. Equal integer terms cancel out: a
            ' key of 5 and a category of 5 contribute 0 together. Reading CodeTypeVolaille needs a
            ' non-Nothing type string.
            Return Me.IdDetailCotisationVolaille() Xor _
                   Me.CodeCotisation() Xor _
                   Me.CodeTypeVolaille().GetHashCode() Xor _
                   Me.DateDebutPeriode.GetHashCode() Xor _
                   Me.DateFinPeriode.GetHashCode() Xor _
                   Me.Quantite.GetHashCode() Xor _
                   Me.CodeCategorieAtmVolaille()
        End Function

#End Region

#Region " ICloneable members "

        Public Overloads Function Copy() As DetailCotisationVolaille Implements ICopyable(Of DetailCotisationVolaille).Copy
            ' Casts the base CopyCore result. It holds because CopyCore is called on an instance
            ' of this class.
            Return DirectCast(MyBase.CopyCore(), DetailCotisationVolaille)
        End Function

#End Region

#Region " Implémentation des méthodes abstraites "

        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                ' Re-reads the row by the current primary key through ReadData, using the same
                ' single-row procedure.
                Return ReadData(Me.IdDetailCotisationVolaille)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
            Get
                ' Returns a new worker on every read.
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Fill entity from data row.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            If (dRow Is Nothing) Then
                Throw New ArgumentNullException("dRow")
            End If

            ' The key comes from column IDComplCotisVolaille and sets the primary key that
            ' IdDetailCotisationVolaille reads back.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IDComplCotisVolaille")))

            ' CInt, CDate and CDec throw on DBNull, so these columns must hold values.
            ' TypeVolaille is the exception: DBNull.ToString() yields an empty string, which
            ' validation then reports.
            _CdCotisation = CInt(dRow("CdComplCotisation"))
            _CdTypeVolaille = dRow("TypeVolaille").ToString()
            _DtDebPeriode = CDate(dRow("DtDebPeriode"))
            _DtFinPeriode = CDate(dRow("DtFinPeriode"))

            _Quantite = CDec(dRow("Quantite"))

            _CdCategorieAtmVolaille = CInt(dRow("CdCategorieAtmVolaille"))
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_COMPL_COTISATION_VOLAILLES",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IDComplCotisVolaille", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New SqlParameter("@CdComplCotisation", SqlDbType.Int) With {.Value = FillParameter(_CdCotisation)},
                New SqlParameter("@TypeVolaille", SqlDbType.VarChar) With {.Value = FillParameter(_CdTypeVolaille)},
                New SqlParameter("@DtDebPeriode", SqlDbType.DateTime) With {.Value = FillParameter(_DtDebPeriode)},
                New SqlParameter("@DtFinPeriode", SqlDbType.DateTime) With {.Value = FillParameter(_DtFinPeriode)},
                New SqlParameter("@Quantite", SqlDbType.Decimal) With {.Value = FillParameter(_Quantite)},
                New SqlParameter("@CdCategorieAtmVolaille", SqlDbType.Int) With {.Value = FillParameter(_CdCategorieAtmVolaille)})
            ' The base interprets the query result, and its Boolean becomes the result of the
            ' save.
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        ''' <see cref="BaseEntity.OnValidating"/>
        Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
            If (e Is Nothing) Then
                Throw New ArgumentNullException("e")
            End If

            ' The base checks run first. Each check below stops at the first failure, so the user
            ' sees one warning at a time in this order.
            MyBase.OnValidating(e)

            If System.String.IsNullOrEmpty(_CdTypeVolaille) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de volaille de ce détail de cotisation est obligatoire !")
                e.Validated = False
                Return
            End If

            If _CdCotisation = 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code cotisation de ce détail de cotisation est obligatoire !")
                e.Validated = False
                Return
            End If

            If _CdCategorieAtmVolaille = 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code catégorie ATM volaille de ce détail de cotisation est obligatoire !")
                e.Validated = False
                Return
            End If

            ' Zero and negative quantities are both refused: 0 fails, 0.5 passes.
            If (_Quantite <= 0) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La quantité de ce détail de cotisation doit être supérieur ou égale à 0 !")
                e.Validated = False
                Return
            End If

            ' MinValue is the unset start marker set by the empty constructor.
            If (_DtDebPeriode = Date.MinValue) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début de période de ce détail de cotisation est obligatoire !")
                e.Validated = False
                Return
            End If

            ' An end of MinValue means open-ended and is allowed. Otherwise the end must be
            ' strictly after the start. Example: start 01/03 with end 01/03 is refused, and end
            ' 02/03 passes.
            If (_DtFinPeriode <> Date.MinValue) AndAlso (_DtFinPeriode <= _DtDebPeriode) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin de période de ce détail de cotisation ne peut être inférieure ou égale à la date de début de période !")
                e.Validated = False
                Return
            End If

            ' The database overlap query comes last, so it runs only once every local check has
            ' passed.
            If EstChevauchement(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de période de cette catégorie est incompatible avec les autres périodes de ce détail de cotisation !")
                e.Validated = False
            End If
        End Sub

#End Region

#Region " Implémentation des propriétés abstraites "

        ''' <see cref="Entity.IdentiteEntiteMetier"/>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                ' The business identity is the primary key formatted by the
                ' ToNumberInvariantString extension.
                Return IdDetailCotisationVolaille.ToNumberInvariantString()
            End Get
        End Property

        ''' <see cref="Entity.TypeEntiteMetier"/>
        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Détail de cotisation Volaille"
            End Get
        End Property

#End Region

        Public ReadOnly Property IdDetailCotisationVolaille() As Integer
            Get
                ' The stored primary key value converted with CInt.
                Return CInt(Me.DatabasePrimaryKeyValue())
            End Get
        End Property

        Public Property CodeCotisation() As Integer
            Get
                Return _CdCotisation
            End Get
            Set(value As Integer)
                ' Object.Equals on the boxed values makes setting the same value a no-op, so no
                ' change events are raised. All the setters below follow the same rule.
                If Object.Equals(_CdCotisation, value) Then
                    Return
                End If

                Me.OnPropertyChanging("CodeCotisation")
                _CdCotisation = value
                Me.OnPropertyChanged("CodeCotisation")
            End Set
        End Property

        Public Property CodeTypeVolaille() As String
            Get
                Return _CdTypeVolaille
            End Get
            Set(ByVal value As String)
                If Object.Equals(_CdTypeVolaille, value) Then
                    Return
                End If

                ' The label is derived from this code, so its change is announced with the code.
                Me.OnPropertyChanging("CodeTypeVolaille", "LibelleTypeVolaille")
                _CdTypeVolaille = value
                Me.OnPropertyChanged("CodeTypeVolaille", "LibelleTypeVolaille")
            End Set
        End Property

        Public ReadOnly Property LibelleTypeVolaille() As String
            Get
                ' Gets a dictionary instance on every read. An unknown code returns the fixed
                ' error marker instead of throwing.
                Dim coll As Lordaren.Facturation.Objets.DictionarySpecialized.EspeceAtmVolailleDictionary = DictionarySpecialized.EspeceAtmVolailleDictionary.NewInstance()
                If (coll.ContainsKey(_CdTypeVolaille) = False) Then
                    Return "!! ERROR !!"
                Else
                    Return coll.Item(_CdTypeVolaille).LibRef
                End If
            End Get
        End Property

        Public Property DateDebutPeriode() As Date
            Get
                Return _DtDebPeriode
            End Get
            Set(ByVal value As Date)
                If Object.Equals(_DtDebPeriode, value) Then
                    Return
                End If

                Me.OnPropertyChanging("DateDebutPeriode")
                _DtDebPeriode = value
                Me.OnPropertyChanged("DateDebutPeriode")
            End Set
        End Property

        Public Property DateFinPeriode() As Date
            Get
                Return _DtFinPeriode
            End Get
            Set(ByVal value As Date)
                If Object.Equals(_DtFinPeriode, value) Then
                    Return
                End If

                Me.OnPropertyChanging("DateFinPeriode")
                _DtFinPeriode = value
                Me.OnPropertyChanged("DateFinPeriode")
            End Set
        End Property

        Public Property Quantite() As Decimal
            Get
                Return _Quantite
            End Get
            Set(ByVal value As Decimal)
                If Object.Equals(_Quantite, value) Then
                    Return
                End If

                Me.OnPropertyChanging("Quantite")
                _Quantite = value
                Me.OnPropertyChanged("Quantite")
            End Set
        End Property

        Public Property CodeCategorieAtmVolaille() As Integer
            Get
                Return _CdCategorieAtmVolaille
            End Get
            Set(ByVal value As Integer)
                If Object.Equals(_CdCategorieAtmVolaille, value) Then
                    Return
                End If

                Me.OnPropertyChanging("CodeCategorieAtmVolaille")
                _CdCategorieAtmVolaille = value
                Me.OnPropertyChanged("CodeCategorieAtmVolaille")
            End Set
        End Property

        Public ReadOnly Property CategorieAtmVolaille() As CategorieAtmVolaille
            Get
                ' 0 returns Nothing without any lookup.
                If (_CdCategorieAtmVolaille = 0) Then
                    Return Nothing
                End If

                ' Checks that the category exists before fetching it, so an unknown code yields
                ' Nothing instead of a failed get.
                If Not Lordaren.Facturation.Objets.CategorieAtmVolaille.CategorieAtmVolailleExists(_CdCategorieAtmVolaille) Then
                    Return Nothing
                Else
                    Return Lordaren.Facturation.Objets.CategorieAtmVolaille.GetCategorieAtmVolaille(_CdCategorieAtmVolaille)
                End If
            End Get
        End Property

#Region " Add Methods "

        Public Function Add(ByVal det As DetailCotisationVolaille) As DetailCotisationVolaille
            ' Delegates to the + operator, which changes and returns this same instance.
            Return Me + det
        End Function

        ''' <summary>
        ''' Ajoute le <paramref name="elem"/> au <see cref="DetailCotisationVolaille"/>.
        ''' </summary>
        ''' <param name="elem"><see cref="CvoListeVolaille"/> to add.</param>
        ''' <returns>This <see cref="DetailCotisationVolaille"/>, updated with the addition.</returns>
        ''' <remarks>
        ''' Addition is only valid if the categorie equals each other (and type volaille equals).
        ''' Sum of quantite.
        ''' Sum the PeriodeCorrigee with the min of DtDedPeriode of the two, and the max of DtFinPeriode of the two.
        ''' - Even if elem.StatutCalculElement equals "ErreurCategoriePourType" nothing is done (still a result of Sum).
        ''' </remarks>
        Public Function Add(ByVal elem As CvoListeVolaille) As DetailCotisationVolaille
            ' Delegates to the + operator, which turns elem into a temporary detail (one category
            ' query) and then merges it into this instance.
            Return Me + elem
        End Function

#End Region

#Region " GetTarif Method "

        Public Function GetTarif(ByVal dtRech As DateOnly) As TarifArticle
            ' CategorieAtmVolaille is Nothing when no category is set or the category does not
            ' exist, and then no tariff is returned, as for a missing article reference.
            Dim cat As CategorieAtmVolaille = Me.CategorieAtmVolaille
            If (cat Is Nothing) Then
                Return Nothing
            End If
            Dim refArt As ReferenceArticle = cat.ReferenceArticle
            If (refArt Is Nothing) Then
                Return Nothing
            End If

            ' Returns whatever tariff TarifArticle.Load finds for the search date and the
            ' category's article reference.
            Return TarifArticle.Load(dtRech, refArt)
        End Function

#End Region

#Region " Méthodes 'static' / Shared "

        Private Shared Function ReadData(ByVal idDetailCotisVolaille As Integer) As DataRow
            Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            ' Fetches the single row for this key. The result may be whatever the worker returns
            ' when no row matches.
            Dim drow As DataRow = worker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPL_COTISATION_VOLAILLES", _
                    New SqlParameter("@IDComplCotisVolaille", idDetailCotisVolaille))

            Return drow
        End Function

        Public Shared Function EstChevauchement(ByVal det As DetailCotisationVolaille) As Boolean
            If det Is Nothing Then
                Throw New ArgumentNullException("det")
            End If

            ' Parameters are built with explicit SQL types so that FillParameter values, including
            ' MinValue dates, are sent with those types.
            Dim sqlParamIDDetailCotisVolaille As New SqlParameter("@IDComplCotisVolaille", SqlDbType.Int)
            Dim sqlParamDtDebPeriode As New SqlParameter("@DtDebPeriode", SqlDbType.DateTime)
            Dim sqlParamDtFinPeriode As New SqlParameter("@DtFinPeriode", SqlDbType.DateTime)
            Dim sqlParamCdCotisation As New SqlParameter("@CdComplCotisation", SqlDbType.Int)
            Dim sqlParamCodeType As New SqlParameter("@TypeVolaille", SqlDbType.VarChar, 4)

            Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            ' Passes the line's own key along with its contribution code, type and period, which
            ' are all the procedure receives.
            sqlParamIDDetailCotisVolaille.Value = SqlServerWorker.FillParameter(det.IdDetailCotisationVolaille)
            sqlParamDtDebPeriode.Value = SqlServerWorker.FillParameter(det.DateDebutPeriode)
            sqlParamDtFinPeriode.Value = SqlServerWorker.FillParameter(det.DateFinPeriode)
            sqlParamCdCotisation.Value = SqlServerWorker.FillParameter(det.CodeCotisation)
            sqlParamCodeType.Value = SqlServerWorker.FillParameter(det.CodeTypeVolaille)

            Dim iNbChvt As Integer = CInt(worker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_FAC_COMPL_COTISATION_VOLAILLES", _
                                                         sqlParamIDDetailCotisVolaille, sqlParamCodeType, sqlParamDtDebPeriode, _
                                                         sqlParamDtFinPeriode, sqlParamCdCotisation))

            ' Any count above zero is treated as an overlap. Example: 1 gives True and 0 gives
            ' False.
            Return (iNbChvt > 0)
        End Function

#End Region

#Region " Operators "

        ''' <summary>
        ''' Operator == (Overload) : Compares <paramref name="det1"/> := <paramref name="det2"/>, return <see langword="true "/> if behavor like Shared Object.Equals(Obj1, Obj2), else return <see langword="false"/>.
        ''' </summary>
        Public Shared Operator =(ByVal det1 As DetailCotisationVolaille, ByVal det2 As DetailCotisationVolaille) As Boolean
            ' Object.Equals returns True for the same reference and False when only one side is
            ' Nothing. Otherwise it calls the field-by-field Equals override.
            Return Object.Equals(det1, det2)
        End Operator

        ''' <summary>
        ''' Operator != (Overload) : Compares <paramref name="det1"/> <> <paramref name="det2"/>, return <see langword="false "/> if behavor like Shared Object.Equals(Obj1, Obj2), else return <see langword="true"/>.
        ''' </summary>
        Public Shared Operator <>(ByVal det1 As DetailCotisationVolaille, ByVal det2 As DetailCotisationVolaille) As Boolean
            ' Exact negation of the = operator, including its Nothing handling.
            Return Not Object.Equals(det1, det2)
        End Operator

        ''' <summary>
        ''' Sum of detail of volaille: det1 + elem2.
        ''' </summary>
        ''' <param name="det1"><see cref="DetailCotisationVolaille"/>.</param>
        ''' <param name="elem2"><see cref="CvoListeVolaille"/>.</param>
        ''' <returns><paramref name="det1"/>, updated with the addition.</returns>
        ''' <remarks>
        ''' Addition is only valid if the categorie equals each other (and type volaille equals).
        ''' Sum of quantite.
        ''' Sum the PeriodeCorrigee with the min of DtDedPeriode of the two, and the max of DtFinPeriode of the two.
        ''' - Even if elem2.StatutCalculElement equals "ErreurCategoriePourType" nothing is done (still a result of Sum).
        ''' </remarks>
        Public Shared Operator +(ByVal det1 As DetailCotisationVolaille, ByVal elem2 As CvoListeVolaille) As DetailCotisationVolaille
            If det1 Is Nothing Then
                Throw New ArgumentNullException("det1")
            End If
            If elem2 Is Nothing Then
                Throw New ArgumentNullException("elem2")
            End If

            ' Converts the element to a detail only to reuse the category lookup. This is a
            ' database query on every addition.
            Dim det2 As New DetailCotisationVolaille(elem2)

            ' Only the category codes are compared. A mismatch throws before anything changes, so
            ' det1 is left untouched on failure.
            If (det1.CodeCategorieAtmVolaille <> det2.CodeCategorieAtmVolaille) Then
                Throw New InvalidOperationException("L'addition de <DetailCotisationVolaille> avec <CvoListeVolaille> n'est pas valide car les catégories A.T.M ne sont pas identiques.")
            End If

            ' Updated through the property so the change events fire. Example: det1 holds 10 for
            ' 01/03–31/03 and elem2 holds 5 for 15/02–20/03; det1 becomes 15 for 15/02–31/03.
            det1.Quantite = det1.Quantite + elem2.Quantite

            ' Je mets à jour la période si nécessaire.
            If det2.DateDebutPeriode < det1.DateDebutPeriode Then
                det1.DateDebutPeriode = det2.DateDebutPeriode
            End If
            ' If det1 has an open end (MinValue), any set end on the other side replaces it. An
            ' open end on the other side never replaces det1's end.
            If det2.DateFinPeriode > det1.DateFinPeriode Then
                det1.DateFinPeriode = det2.DateFinPeriode
            End If
            ' Returns det1 itself, so a + b changes a instead of producing a new object.
            Return det1
        End Operator

        ''' <summary>
        ''' Sum of detail of volaille: det1 + det2.
        ''' </summary>
        ''' <param name="det1">1st <see cref="DetailCotisationVolaille"/>.</param>
        ''' <param name="det2">2nd <see cref="DetailCotisationVolaille"/>.</param>
        ''' <returns><paramref name="det1"/>, updated with the addition.</returns>
        ''' <remarks>
        ''' Addition is only valid if the categorie equals each other (and type volaille equals).
        ''' Sum of quantite.
        ''' Sum the PeriodeCorrigee with the min of DtDedPeriode of the two, and the max of DtFinPeriode of the two.
        ''' </remarks>
        Public Shared Operator +(ByVal det1 As DetailCotisationVolaille, ByVal det2 As DetailCotisationVolaille) As DetailCotisationVolaille
            If det1 Is Nothing Then
                Throw New ArgumentNullException("det1")
            End If
            If det2 Is Nothing Then
                Throw New ArgumentNullException("det2")
            End If

            ' Only the category codes are compared. A mismatch throws before any change, so det1
            ' is untouched on failure and det2 is never modified.
            If (det1.CodeCategorieAtmVolaille <> det2.CodeCategorieAtmVolaille) Then
                Throw New InvalidOperationException("L'addition de <DetailCotisationVolaille> n'est pas valide car les catégories A.T.M ne sont pas identiques.")
            End If

            ' Example: 10 plus 5 gives 15 on det1. The quantity of det2 is left as it was.
            det1.Quantite = det1.Quantite + det2.Quantite

            ' Je mets à jour la période si nécessaire.
            If det2.DateDebutPeriode < det1.DateDebutPeriode Then
                det1.DateDebutPeriode = det2.DateDebutPeriode
            End If
            If det2.DateFinPeriode > det1.DateFinPeriode Then
                det1.DateFinPeriode = det2.DateFinPeriode
            End If
            ' det1 itself is returned, with its quantity and period widened.
            Return det1
        End Operator

#End Region
    End Class
End Namespace
