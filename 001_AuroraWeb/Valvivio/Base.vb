''' <summary>
''' Common root of the business objects: an ID, and equality by that ID, so two copies of one
''' row compare equal.
''' </summary>
Public MustInherit Class Base
    Public Property ID As Guid = Guid.NewGuid()

    ''' <summary>
    ''' True until the object has been saved (or when it was created in memory only).
    ''' </summary>
    Public Property IsNew As Boolean = True

    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is Guid Then Return ID.Equals(obj)
        Dim other As Base = TryCast(obj, Base)
        Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other.ID.Equals(ID)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

    Public Shared Operator =(left As Base, right As Base) As Boolean
        If left Is Nothing OrElse right Is Nothing Then Return left Is right
        Return left.Equals(right)
    End Operator

    Public Shared Operator <>(left As Base, right As Base) As Boolean
        Return Not left = right
    End Operator
End Class

''' <summary>
''' A list of business objects that loads itself from the database through its loader on first
''' use. Refresh(False) reloads only when the list is older than a minute; Refresh(True) always.
''' </summary>
Public Class BusinessObjectList(Of T)
    Implements IList(Of T)

    Private ReadOnly _items As New List(Of T)
    Private ReadOnly _loader As Func(Of IEnumerable(Of T))
    Private _loadedAt As Date?

    Public Sub New(loader As Func(Of IEnumerable(Of T)))
        _loader = loader
    End Sub

    Public Sub Refresh(Optional force As Boolean = False)
        If force OrElse Not _loadedAt.HasValue OrElse (Now - _loadedAt.Value).TotalSeconds > 60 Then
            _items.Clear()
            _items.AddRange(_loader())
            _loadedAt = Now
        End If
    End Sub

    Private ReadOnly Property Items As List(Of T)
        Get
            If Not _loadedAt.HasValue Then Refresh(True)
            Return _items
        End Get
    End Property

    Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
        Get
            Return Items(index)
        End Get
        Set(value As T)
            Items(index) = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
        Get
            Return Items.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub Add(item As T) Implements ICollection(Of T).Add
        Items.Add(item)
    End Sub

    Public Sub AddRange(newItems As IEnumerable(Of T))
        Items.AddRange(newItems)
    End Sub

    Public Sub Clear() Implements ICollection(Of T).Clear
        Items.Clear()
    End Sub

    Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
        Return Items.Contains(item)
    End Function

    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
        Items.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
        Return Items.IndexOf(item)
    End Function

    Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
        Items.Insert(index, item)
    End Sub

    Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
        Return Items.Remove(item)
    End Function

    Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
        Items.RemoveAt(index)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Items.GetEnumerator()
    End Function

    Private Function GetObjectEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>
''' One broken rule of a business object: the object, the properties concerned and the message.
''' </summary>
Public Class ValvivioValidationError
    Public Property Instance As Object
    Public Property PropertyNames As New List(Of String)
    Public Property ErrorMessage As String

    Public Sub New(instance As Object, errorMessage As String, ParamArray propertyNames As String())
        Me.Instance = instance
        Me.ErrorMessage = errorMessage
        Me.PropertyNames.AddRange(propertyNames)
    End Sub

    Public Overrides Function ToString() As String
        Return ErrorMessage
    End Function
End Class
