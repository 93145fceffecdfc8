' Part of the stand-in for the xBIM toolkit, which no package registry here serves: the in-memory model,
' its entity collection and its transactions.
Namespace Xbim.Ifc

    Public Class XbimEditorCredentials
        Public Property ApplicationDevelopersName As String
        Public Property ApplicationFullName As String
        Public Property ApplicationIdentifier As String
        Public Property ApplicationVersion As String
        Public Property EditorsFamilyName As String
        Public Property EditorsGivenName As String
        Public Property EditorsOrganisationName As String
    End Class

    Partial Public Class IfcStore
        Implements IModel, IDisposable

        Public Property FileName As String = ""
        Public ReadOnly Property Instances As EntityCollection
        Friend Property Credentials As XbimEditorCredentials
        Friend Property CurrentTransaction As StoreTransaction

        Private Sub New()
            Instances = New EntityCollection(Me)
        End Sub

        Public Shared Function Create(credentials As XbimEditorCredentials, schema As XbimSchemaVersion, storeType As XbimStoreType) As IfcStore
            ' Unlike xBIM, which builds the model for the schema and storage type it is given,
            ' this stub ignores both arguments and keeps every model in memory.
            Return New IfcStore With {.Credentials = credentials}
        End Function

        Public Function BeginTransaction(name As String) As ITransaction
            If CurrentTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is already running: " & CurrentTransaction.Name)
            CurrentTransaction = New StoreTransaction(Me, name)
            Return CurrentTransaction
        End Function

        ''' <summary>
        ''' This Dispose is empty, unlike xBIM, whose IfcStore releases the model it wraps when
        ''' disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary> The entities of one model in label order. </summary>
    Public Class EntityCollection
        Implements IEnumerable(Of IPersistEntity)

        Private ReadOnly m_Model As IfcStore
        Friend ReadOnly Items As New List(Of PersistEntity)
        Friend Property NextLabel As Integer = 1

        Friend Sub New(model As IfcStore)
            m_Model = model
        End Sub

        ''' <summary> Makes an entity of T with the next label, an IfcRoot with a new GlobalId; edits need an open transaction. </summary>
        Public Function [New](Of T As IInstantiableEntity)() As T
            If m_Model.CurrentTransaction Is Nothing Then Throw New InvalidOperationException("Model edits need an open transaction.")
            Dim entity = CType(Activator.CreateInstance(GetType(T)), PersistEntity)
            If TypeOf entity Is IfcRoot Then CType(entity, IfcRoot).GlobalId = IfcGloballyUniqueId.FromGuid(Guid.NewGuid)
            Add(entity, NextLabel)
            Return CType(CObj(entity), T)
        End Function

        Friend Sub Add(entity As PersistEntity, label As Integer)
            entity.EntityLabel = label
            entity.Model = m_Model
            Items.Add(entity)
            NextLabel = Math.Max(NextLabel, label + 1)
        End Sub

        ''' <summary> A snapshot of the entities that are a T, subtypes and interfaces included. </summary>
        Public Function OfType(Of T)() As IEnumerable(Of T)
            Return Items.OfType(Of T)().ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IPersistEntity) Implements IEnumerable(Of IPersistEntity).GetEnumerator
            Return Items.Cast(Of IPersistEntity)().ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary> RollBack, and Dispose without Commit, remove the entities made since it began. </summary>
    Friend Class StoreTransaction
        Implements ITransaction

        Private ReadOnly m_Model As IfcStore
        Private ReadOnly m_FirstLabel As Integer
        Friend ReadOnly Name As String

        Friend Sub New(model As IfcStore, name As String)
            m_Model = model
            Me.Name = name
            m_FirstLabel = model.Instances.NextLabel
        End Sub

        Public Sub Commit() Implements ITransaction.Commit
            [End]()
        End Sub

        Public Sub RollBack() Implements ITransaction.RollBack
            If m_Model.CurrentTransaction IsNot Me Then Return
            ' Only entities labelled from m_FirstLabel on are removed, so edits made to older
            ' entities during the transaction stay; xBIM's rollback undoes those edits as well.
            m_Model.Instances.Items.RemoveAll(Function(e) e.EntityLabel >= m_FirstLabel)
            m_Model.Instances.NextLabel = m_FirstLabel
            [End]()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RollBack()
        End Sub

        Private Sub [End]()
            If m_Model.CurrentTransaction Is Me Then m_Model.CurrentTransaction = Nothing
        End Sub
    End Class

End Namespace
