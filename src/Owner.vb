Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' A forest user of the register (a row of РеестрЛесопользователей), keyed by INN. Contracts holds
''' both its contracts (Grade "Д") and its tenders (Grade "Т").
''' </summary>
Public Class Owner
    Implements INotifyPropertyChanged

    Private _inn As String = String.Empty
    Public Property INN As String
        Get
            Return _inn
        End Get
        Set(ByVal value As String)
            SetProperty(_inn, value)
        End Set
    End Property

    Private _name As String = String.Empty
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            SetProperty(_name, value)
        End Set
    End Property

    ''' <summary>
    ''' The debtor (column Должник), shown in the register's "Должник" column.
    ''' </summary>
    Private _lastname As String = String.Empty
    Public Property Lastname As String
        Get
            Return _lastname
        End Get
        Set(ByVal value As String)
            SetProperty(_lastname, value)
        End Set
    End Property

    Private _address As String = String.Empty
    Public Property Address As String
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            SetProperty(_address, value)
        End Set
    End Property

    Private _contracts As New ObservableCollection(Of Contract)
    Public Property Contracts As ObservableCollection(Of Contract)
        Get
            Return _contracts
        End Get
        Set(ByVal value As ObservableCollection(Of Contract))
            SetProperty(_contracts, value)
        End Set
    End Property

    Private _selectedContract As Contract
    Public Property SelectedContract As Contract
        Get
            Return _selectedContract
        End Get
        Set(ByVal value As Contract)
            SetProperty(_selectedContract, value)
        End Set
    End Property

    Private _selectedBargain As Contract
    Public Property SelectedBargain As Contract
        Get
            Return _selectedBargain
        End Get
        Set(ByVal value As Contract)
            SetProperty(_selectedBargain, value)
        End Set
    End Property

    ''' <summary>
    ''' When the owner last went into a transport file (ДатаВклФайл).
    ''' </summary>
    Private _dateToFile As Date?
    Public Property DateToFile As Date?
        Get
            Return _dateToFile
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateToFile, value)
        End Set
    End Property

    ''' <summary>
    ''' Set when the owner is stored as new or edited, cleared when it goes into a transport file.
    ''' </summary>
    Private _isNewDirty As Boolean = False
    Public Property IsNewDirty As Boolean
        Get
            Return _isNewDirty
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isNewDirty, value)
        End Set
    End Property

    ''' <summary>
    ''' Contracts and tenders without the refusal mark (DateDelete).
    ''' </summary>
    Public ReadOnly Property CountActiveContracts As Integer
        Get
            If IsNothing(Contracts) Then Return 0
            Return Contracts.Where(Function(cnt) IsNothing(cnt.DateDelete)).Count
        End Get
    End Property

    Sub New()
    End Sub

    ''' <summary>
    ''' own must not be Nothing. The copy shares the contract list, so contracts stored while the
    ''' copy is edited also reach the original.
    ''' </summary>
    Sub New(ByVal own As Owner)
        MakeEqual(own)
        Contracts = own.Contracts
    End Sub

    Sub MakeEqual(obj As Owner)
        Me.INN = obj.INN
        Me.Name = obj.Name
        Me.Lastname = obj.Lastname
        Me.Address = obj.Address
        Me.DateToFile = obj.DateToFile
        Me.IsNewDirty = obj.IsNewDirty
    End Sub

    Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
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

    ''' <summary>
    ''' Compares the stored fields: INN, name, debtor and address. Operands must be non-Nothing.
    ''' </summary>
    Public Shared Operator =(objA As Owner, objB As Owner) As Boolean
        Return objA.INN = objB.INN AndAlso objA.Name = objB.Name AndAlso objA.Lastname = objB.Lastname AndAlso objA.Address = objB.Address
    End Operator

    Public Shared Operator <>(objA As Owner, objB As Owner) As Boolean
        Return Not objA = objB
    End Operator

End Class
