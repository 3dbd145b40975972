' Holds an order number and order date as a bindable record that tracks whether it has been edited
' and validates itself for data-bound forms. Changes go through SetProperty, which notifies
' listeners and sets the dirty flag, while the constructors reset that flag after filling values
' so a new or copied record starts clean. Validation is computed on demand by the indexer, and
' Errors and HasError build on the indexer each time they are read.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel

Public Class Violation
    Implements INotifyPropertyChanged
    Implements IDisposable
    Implements IDataErrorInfo

    Private _isDirty As Boolean = False
    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)
            _isDirty = value
            OnPropertyChanged()
        End Set
    End Property

    Private _numberP As String = String.Empty
    Public Property NumberP As String
        Get
            Return _numberP
        End Get
        Set(ByVal value As String)
            SetProperty(_numberP, value)
        End Set
    End Property

    Private _dateP As New Date?
    Public Property DateP As Date?
        Get
            Return _dateP
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateP, value)
        End Set
    End Property

    Sub New(Optional ByVal dateP_ As Date? = Nothing, Optional ByVal numberP_ As String = Nothing)

        If Not IsNothing(numberP_) Then
            Me.NumberP = numberP_
        End If
        If Not IsNothing(dateP_) Then
            Me.DateP = dateP_
        End If

        ' SetProperty marks the record dirty while the arguments are applied, so the flag is
        ' cleared afterwards; writing the field avoids a PropertyChanged for IsDirty.
        _isDirty = False

    End Sub
    Sub New(ByVal viol As Violation)

        If Not IsNothing(viol.NumberP) Then
            Me.NumberP = viol.NumberP
        End If
        If Not IsNothing(viol.DateP) Then
            Me.DateP = viol.DateP
        End If

        _isDirty = False

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        Dim changed As PropertyChangedEventHandler = PropertyChangedEvent
        If changed IsNot Nothing Then
            changed.Invoke(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Protected disposed As Boolean = False

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If (Not Me.disposed) Then
            If (disposing) Then
                Me.NumberP = String.Empty
                Me.DateP = Nothing
            End If
        End If
        Me.disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        If EqualityComparer(Of T).Default.Equals(storage, value) Then
            Return False
        End If
        storage = value
        OnPropertyChanged(propertyName)
        ' The flag is written to its field, so an edit gives listeners no IsDirty notification,
        ' only the one for the edited property.
        _isDirty = True
        Return True

    End Function

    Public Shared Operator =(objA As Violation, objB As Violation) As Boolean
        If objA.DateP = objB.DateP AndAlso objA.NumberP = objB.NumberP Then Return True Else Return False
    End Operator

    Public Shared Operator <>(objA As Violation, objB As Violation) As Boolean
        If objA.DateP = objB.DateP AndAlso objA.NumberP = objB.NumberP Then Return False Else Return True
    End Operator

    Sub MakeEqual(obj As Violation)

        Me.DateP = obj.DateP
        Me.NumberP = obj.NumberP

    End Sub

#Region "IDataErrorInfo Members"
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim result As String = String.Empty
            If columnName = "NumberP" Then
                If Not IsNothing(NumberP) AndAlso NumberP <> "" Then
                    ' Up to 150 characters is accepted; a 151-character number returns the length
                    ' message.
                    If Len(NumberP) > 150 Then
                        Return "Номер приказа не должен превышать 150 знаков!"
                    End If
                End If
            ElseIf columnName = "DateP" Then
                Dim minDate As New Date(1947, 1, 1)
                Dim maxDate As Date = Date.Today
                ' A Nothing date makes both comparisons Nothing, which OrElse and If treat as
                ' false, so an empty date passes this range check; otherwise dates from 1 January
                ' 1947 through today inclusive pass.
                If DateP < minDate OrElse DateP > maxDate Then
                    Return "Дата приказа должна быть больше 01.01.1947 и меньше или равна сегодняшнему дню!"
                End If
            End If

            ' Applied for any column name, including ones other than the two above, and only when
            ' neither field has a value; VB treats a Nothing NumberP as equal to "".
            If IsNothing(DateP) And (IsNothing(NumberP) Or NumberP = "") Then
                Return "Все поля не могут быть пустыми!"
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Function HasError() As Boolean
        ' Reading Errors reruns validation, so the result reflects the current values.
        Return Not IsNothing(Errors) AndAlso Errors.Count > 0
    End Function

    Private _errors As ObservableCollection(Of String)
    Public Property Errors() As ObservableCollection(Of String)
        Get
            ' The collection is rebuilt from the indexer on every read, so anything stored through
            ' the setter is replaced on the next read; with both fields empty, the shared
            ' empty-fields message is added once for each key, giving two entries.
            _errors = New ObservableCollection(Of String)
            If Me("NumberP") <> "" Then
                _errors.Add(Me("NumberP"))
            End If
            If Me("DateP") <> "" Then
                _errors.Add(Me("DateP"))
            End If

            Return _errors
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _errors = value
        End Set
    End Property

#End Region


End Class
