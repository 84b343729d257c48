' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' A business entity read from the database: built from a DataRow (FillEntityFromDataRow), it can read itself
    ''' again (Reload through ReloadDataRow), and it keeps its database primary key.
    ''' </summary>
    ''' <remarks>
    ''' The row constructor fills the entity before the constructor of the derived class goes on: in Visual Basic the
    ''' field initialisers of a derived class run after the base constructor, so fields filled from the row must not
    ''' have initialisers.
    ''' </remarks>
    <Serializable>
    Public MustInherit Class DataEntity
        Inherits BaseEntity

        Private _PrimaryKey As Object
        Private _IsUserPrimaryKey As Boolean
        Private _RowPosition As Integer

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>An entity loaded from <paramref name="dRow"/>, the <paramref name="rowPosition"/>-th row of its result.</summary>
        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New()
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            LoadFromDataRow(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#Region "Serialization"

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(_PrimaryKey)
            writer.Write(_IsUserPrimaryKey)
            writer.WriteOptimized(_RowPosition)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _PrimaryKey = reader.ReadObject()
            _IsUserPrimaryKey = reader.ReadBoolean()
            _RowPosition = reader.ReadOptimizedInt32()
        End Sub

#End Region

#Region "Loading"

        ''' <summary>Fills the fields of the entity from a row of the database (override in each entity).</summary>
        Protected Overridable Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
        End Sub

        ''' <summary>The current row of this entity in the database (for <see cref="Reload"/>), or Nothing.</summary>
        Protected Overridable ReadOnly Property ReloadDataRow As DataRow
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Position of the row the entity was loaded from in its result (1-based, 0 when not loaded).</summary>
        Public ReadOnly Property RowPosition As Integer
            Get
                Return _RowPosition
            End Get
        End Property

        Private Sub LoadFromDataRow(dRow As DataRow, rowPosition As Integer)
            Dim key As Guid = LockDateStateValue()
            Try
                FillEntityFromDataRow(dRow, rowPosition)
            Finally
                UnlockDataStateValue(key)
            End Try
            _RowPosition = rowPosition
            SetDataState(DataState.Ready)
        End Sub

        ''' <summary>
        ''' Reads the entity again from the database (ReloadDataRow) and refills it: it is then Ready. Gives False when
        ''' its row cannot be read (a saved entity is then Invalide).
        ''' </summary>
        Public Overridable Function Reload() As Boolean
            Dim row As DataRow = ReloadDataRow
            If row Is Nothing Then
                If DataState = DataState.Ready OrElse DataState = DataState.ContentModified Then SetDataState(DataState.Invalide)
                Return False
            End If
            OnPropertyChangingWithoutDatastateCheck()
            LoadFromDataRow(row, If(_RowPosition > 0, _RowPosition, 1))
            OnPropertyChangedWithKeepDatastate()
            Return True
        End Function

        ''' <summary>For entities that cannot be read again from the database: refuses the reload.</summary>
        Protected Sub ThrowNoReloadSupportException()
            Throw New NotSupportedException(String.Format(Globalization.CultureInfo.CurrentCulture,
                "L'objet « {0} » ne peut pas être relu depuis la base de données.", TypeEntiteMetier))
        End Sub

#End Region

#Region "Primary key"

        ''' <summary>The primary key of the entity's row (Nothing while it has none).</summary>
        Public ReadOnly Property DatabasePrimaryKeyValue As Object
            Get
                Return _PrimaryKey
            End Get
        End Property

        ''' <summary>True when the primary key was given by the application rather than by the database.</summary>
        Public ReadOnly Property IsUserDefinedPrimaryKey As Boolean
            Get
                Return _IsUserPrimaryKey
            End Get
        End Property

        ''' <summary>Sets the primary key (from a row, or given by the database after an insert).</summary>
        Protected Sub SetObjectDatabasePrimaryKeyValue(value As Object)
            _PrimaryKey = If(TypeOf value Is DBNull, Nothing, value)
        End Sub

        ''' <summary>
        ''' Sets the primary key; <paramref name="isUserDefined"/> True means the key is chosen by the application (not
        ''' an identity): an insert then keeps it instead of taking the id the database gives.
        ''' </summary>
        Protected Sub SetObjectDatabasePrimaryKeyValue(value As Object, isUserDefined As Boolean)
            SetObjectDatabasePrimaryKeyValue(value)
            _IsUserPrimaryKey = isUserDefined
        End Sub

#End Region

    End Class

End Namespace
