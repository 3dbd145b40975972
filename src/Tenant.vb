' Represents a tenant identified by an integer Id and a name, with value equality based on both.
' Setters go through SetProperty, which raises PropertyChanged only when the value actually
' changes, and the copy constructor and MakeEqual reuse those setters.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class Tenant
    Implements INotifyPropertyChanged

    Private _id As Integer = 0
    Public Property Id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            SetProperty(_id, value)
        End Set
    End Property

    Private _name As String = String.Empty
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' A Nothing name is ignored, so Name keeps its empty-string default or last value and
            ' never becomes Nothing.
            If Not IsNothing(value) Then
                SetProperty(_name, value)
            End If
        End Set
    End Property


    Sub New(Optional ByVal id_ As Integer = 0, Optional name_ As String = Nothing)

        ' An Integer is never Nothing, so id_ is always assigned; with the default 0 no event
        ' fires, because Id already holds 0.
        If Not IsNothing(id_) Then
            Me.Id = id_
        End If

        If Not IsNothing(name_) Then
            Me.Name = name_
        End If
    End Sub

    Sub New(ByVal tn As Tenant)
        Id = tn.Id
        Name = tn.Name
    End Sub

    Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        ' Returns False without raising the event when the stored value already equals the new
        ' one, e.g. setting Id to 5 twice notifies only once.
        If EqualityComparer(Of T).Default.Equals(storage, value) Then
            Return False
        End If
        storage = value
        OnPropertyChanged(propertyName)
        Return True

    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        Dim changed As PropertyChangedEventHandler = PropertyChangedEvent
        If changed IsNot Nothing Then
            changed.Invoke(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Public Shared Operator =(objA As Tenant, objB As Tenant) As Boolean
        If objA.Id = objB.Id And objA.Name = objB.Name Then Return True Else Return False
    End Operator

    Public Shared Operator <>(objA As Tenant, objB As Tenant) As Boolean
        If objA.Id <> objB.Id Or objA.Name <> objB.Name Then Return True Else Return False
    End Operator

    ''' <summary>
    ''' Equal by value, as =, so that a list of tenants given New Tenant(tn) selects tn.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim tn As Tenant = TryCast(obj, Tenant)
        ' The Nothing check comes first because = reads Id and Name of both operands.
        Return tn IsNot Nothing AndAlso Me = tn
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equal tenants share an Id, so hashing on Id alone stays consistent with Equals; tenants
        ' 3/"A" and 3/"B" simply land in the same bucket.
        Return Id
    End Function

    Sub MakeEqual(obj As Tenant)
        Me.Id = obj.Id
        Me.Name = obj.Name
    End Sub

End Class
