' Stand-in for the GallaTor framework (GallaTor.Objets.Editions.SqlServer): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.Editions.SqlServer

    ''' <summary>
    ''' One follow-up step (rank) of a historised edition, saved through the data layer by the derived
    ''' class (InternalSaveEntityToDatabase, e.g. dbo.Action_FAC_EDI_HISTO_SUIVI). Rank 0 is the first
    ''' letter, each reminder adds a rank; the answer (code and date) is recorded on the step answered.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class SqlServerBaseEditHistoSuivi
        Inherits GallaTor.Objets.Core.SqlServer.SqlServerUpdatableDataEntity
        Implements IEditHistoSuivi

        ''' <summary>Answer code recorded on a step answered by a reminder.</summary>
        Public Const CodeReponseRelance As String = "RE"

        Private _CodeEditHisto As Integer
        Private _Rang As Byte
        Private _DateHeureEdition As Date
        Private _SuiviReponse As Boolean
        ' No field initialisers: the base constructor fills the fields from the row (FillEntityFromDataRow of the
        ' derived class) before initialisers of this class would run, and they would wipe the values read.
        Private _CodeReponse As String
        Private _DateReponse As Date
        <NonSerialized()> Private _RangMaximum As Byte?

#Region "Constructeurs"
        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.Write(_CodeEditHisto)
            writer.Write(_Rang)
            writer.Write(_DateHeureEdition)
            writer.Write(_SuiviReponse)
            writer.Write(If(_CodeReponse, String.Empty))
            writer.Write(_DateReponse)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CodeEditHisto = reader.ReadInt32()
            _Rang = reader.ReadByte()
            _DateHeureEdition = reader.ReadDateTime()
            _SuiviReponse = reader.ReadBoolean()
            _CodeReponse = reader.ReadString()
            _DateReponse = reader.ReadDateTime()
            _RangMaximum = Nothing
        End Sub
#End Region

#Region "Propriétés"
        ''' <summary>Id of the historised edition this step belongs to (-1 before the edition is saved).</summary>
        Public Property CodeEditHisto As Integer Implements IEditHistoSuivi.CodeEditHisto
            Get
                Return _CodeEditHisto
            End Get
            Set(value As Integer)
                If value = _CodeEditHisto Then Return
                OnPropertyChanging(NameOf(CodeEditHisto))
                _CodeEditHisto = value
                _RangMaximum = Nothing
                OnPropertyChanged(NameOf(CodeEditHisto))
            End Set
        End Property

        ''' <summary>Rank of the step: 0 for the first letter, 1.. for the reminders.</summary>
        Public Property Rang As Byte Implements IEditHistoSuivi.Rang
            Get
                Return _Rang
            End Get
            Set(value As Byte)
                If value = _Rang Then Return
                OnPropertyChanging(NameOf(Rang))
                _Rang = value
                OnPropertyChanged(NameOf(Rang))
            End Set
        End Property

        Public Property DateHeureEdition As Date Implements IEditHistoSuivi.DateHeureEdition
            Get
                Return _DateHeureEdition
            End Get
            Set(value As Date)
                If value = _DateHeureEdition Then Return
                OnPropertyChanging(NameOf(DateHeureEdition))
                _DateHeureEdition = value
                OnPropertyChanged(NameOf(DateHeureEdition))
            End Set
        End Property

        ''' <summary>True when an answer to this letter is expected.</summary>
        Public Property SuiviReponse As Boolean Implements IEditHistoSuivi.SuiviReponse
            Get
                Return _SuiviReponse
            End Get
            Set(value As Boolean)
                If value = _SuiviReponse Then Return
                OnPropertyChanging(NameOf(SuiviReponse))
                _SuiviReponse = value
                OnPropertyChanged(NameOf(SuiviReponse))
            End Set
        End Property

        ''' <summary>Answer code (String.Empty: no answer recorded).</summary>
        Public Property CodeReponse As String Implements IEditHistoSuivi.CodeReponse
            Get
                Return If(_CodeReponse, String.Empty)
            End Get
            Set(value As String)
                value = If(value, String.Empty)
                If value = If(_CodeReponse, String.Empty) Then Return
                OnPropertyChanging(NameOf(CodeReponse))
                _CodeReponse = value
                OnPropertyChanged(NameOf(CodeReponse))
            End Set
        End Property

        ''' <summary>Answer date (Date.MinValue: no answer recorded).</summary>
        Public Property DateReponse As Date Implements IEditHistoSuivi.DateReponse
            Get
                Return _DateReponse
            End Get
            Set(value As Date)
                If value = _DateReponse Then Return
                OnPropertyChanging(NameOf(DateReponse))
                _DateReponse = value
                OnPropertyChanged(NameOf(DateReponse))
            End Set
        End Property

        ''' <summary>True when an answer has been recorded on this step.</summary>
        Public ReadOnly Property HasReponse As Boolean
            Get
                Return Not String.IsNullOrEmpty(_CodeReponse)
            End Get
        End Property

        ''' <summary>Highest rank recorded for the edition of this step (read once, see ForceReloadRangMaximum).</summary>
        Public ReadOnly Property RangMaximum As Byte
            Get
                If Not _RangMaximum.HasValue Then _RangMaximum = LoadRangMaximum()
                Return _RangMaximum.Value
            End Get
        End Property

        ''' <summary>True when this step is the last rank of its edition.</summary>
        Public ReadOnly Property EstDernierRang As Boolean
            Get
                Return _Rang >= RangMaximum
            End Get
        End Property
#End Region

#Region "Méthodes"
        ''' <summary>Reads the highest rank of the edition; the default knows only this step.</summary>
        Protected Overridable Function LoadRangMaximum() As Byte
            Return _Rang
        End Function

        ''' <summary>Forgets the highest rank read, so that it is read again on next use.</summary>
        Public Sub ForceReloadRangMaximum()
            _RangMaximum = Nothing
        End Sub

        ''' <summary>
        ''' Cancels the answer recorded on this step by a reminder (the reminder being deleted): the step
        ''' waits again for the answer it expected, and is saved.
        ''' </summary>
        Public Function AnnulerRelanceReponseEdition() As Boolean
            CodeReponse = String.Empty
            DateReponse = Date.MinValue
            Return SaveIfPersisted()
        End Function

        ''' <summary>
        ''' Same as AnnulerRelanceReponseEdition for a followed edition (e.g. an invoice): the step is
        ''' again waiting for an answer whatever it expected before the reminder.
        ''' </summary>
        Public Function AnnulerRelanceReponseEditionSuivie() As Boolean
            CodeReponse = String.Empty
            DateReponse = Date.MinValue
            SuiviReponse = True
            Return SaveIfPersisted()
        End Function

        Private Function SaveIfPersisted() As Boolean
            ' A step of an edition not saved yet is saved with its edition.
            If _CodeEditHisto <= 0 Then Return True
            Return Me.SaveToDatabase()
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return $"{_CodeEditHisto} - Rang:{_Rang}"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Suivi d'édition historisée"
            End Get
        End Property
#End Region

    End Class

End Namespace
