Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' A court decision on a contract (a row of Суды): date, number, court name and note. Changes set
''' IsDirty. Two decisions with the same date and number are the same decision (CheckUnique).
''' </summary>
Public Class Court
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Set by SetProperty whenever a stored field changes; only the two constructors and a caller
    ''' writing IsDirty clear it.
    ''' </summary>
    Private _isDirty As Boolean = False
    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)
            ' The value is written directly rather than through SetProperty, so assigning the same
            ' value still raises PropertyChanged.
            _isDirty = value
            OnPropertyChanged()
        End Set
    End Property

    Private _dateC As Date?
    Public Property DateC As Date?
        Get
            Return _dateC
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateC, value)
        End Set
    End Property

    Private _numberC As String
    Public Property NumberC As String
        Get
            Return _numberC
        End Get
        Set(ByVal value As String)
            SetProperty(_numberC, value)
        End Set
    End Property

    Private _nameC As String
    Public Property NameC As String
        Get
            Return _nameC
        End Get
        Set(ByVal value As String)
            SetProperty(_nameC, value)
        End Set
    End Property

    Private _noteC As String
    Public Property NoteC As String
        Get
            Return _noteC
        End Get
        Set(ByVal value As String)
            SetProperty(_noteC, value)
        End Set
    End Property

    Sub New(ByVal dateC_ As Date?, ByVal numberC_ As String, ByVal nameC_ As String, ByVal noteC_ As String)
        DateC = dateC_
        NumberC = numberC_
        NameC = nameC_
        NoteC = noteC_
        ' Each assignment above went through SetProperty and set _isDirty, so it is cleared here
        ' for the new decision to start clean.
        _isDirty = False
    End Sub

    ''' <summary>
    ''' court must not be Nothing.
    ''' </summary>
    Sub New(ByVal court As Court)
        MakeEqual(court)
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Values are copied through the setters, so only fields that differ raise PropertyChanged and
    ''' mark the target dirty; IsDirty itself is not copied.
    ''' </summary>
    Sub MakeEqual(obj As Court)
        Me.DateC = obj.DateC
        Me.NumberC = obj.NumberC
        Me.NameC = obj.NameC
        Me.NoteC = obj.NoteC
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
        ' The disposed flag makes repeat calls skip the clearing; with disposing False nothing is
        ' cleared, but the flag is still set.
        If (Not Me.disposed) Then
            If (disposing) Then
                ' These assignments go through SetProperty, so clearing a decision whose number is
                ' "12" notifies NumberC and sets IsDirty, while an already empty field raises
                ' nothing.
                Me.DateC = Nothing
                Me.NumberC = String.Empty
                Me.NameC = String.Empty
                Me.NoteC = String.Empty
            End If
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Marks the object dirty only when a value really changes.
    ''' </summary>
    Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        ' For Date? this compares values, so setting DateC to the same date twice returns False
        ' the second time, with no event and no dirty mark.
        If EqualityComparer(Of T).Default.Equals(storage, value) Then
            Return False
        End If
        storage = value
        OnPropertyChanged(propertyName)
        _isDirty = True
        Return True
    End Function

End Class
