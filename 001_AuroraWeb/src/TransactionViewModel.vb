Imports System.Threading
Imports Valvivio
''' <summary>
''' Wraps one logged transaction and finds the person behind it through the current principal.
''' </summary>
Public Class TransactionViewModel
    Private _transactionID As Guid
    Private _transaction As Transaction
    Private _person As Person
#Region "Properties"

    Public Property TransactionID() As Guid
        Get
            Return _transactionID
        End Get
        Set(ByVal value As Guid)
            ' Reloads only when the ID changes. The field starts as Guid.Empty, so constructing
            ' with Guid.Empty leaves Transaction as Nothing.
            If Not Equals(_transactionID, value) Then
                _transaction = Transaction.RetrieveTransaction(value)
                _transactionID = value
            End If
        End Set
    End Property

    Public ReadOnly Property Person() As Person
        Get
            If Not _transaction Is Nothing Then
                ' The cached person is reused until the transaction points at a different person
                ' ID. CType throws if the principal is not a ValvivioPrincipal.
                If _person Is Nothing OrElse Not Equals(_person.ID, _transaction.Person_ID) Then
                    'try to retrieve the person via the current principal
                    _person = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.FirstOrDefault(Function(x) Equals(x.ID, _transaction.Person_ID))
                    ' The list is refreshed only after a miss, and the person stays Nothing if it
                    ' is still absent.
                    If _person Is Nothing Then
                        'refresh list just in case it is a new addition
                        CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh(True)
                        _person = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.FirstOrDefault(Function(x) Equals(x.ID, _transaction.Person_ID))
                    End If
                End If
            Else
                ' With no transaction there is no person, so any earlier cached person is dropped.
                _person = Nothing
            End If
            Return _person
        End Get
    End Property

    Public ReadOnly Property Transaction() As Transaction
        Get
            Return _transaction
        End Get
    End Property
#End Region

    Public Sub New(ByVal transID As Guid)
        TransactionID = transID
    End Sub

End Class
