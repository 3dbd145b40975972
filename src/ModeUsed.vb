' Holds a code, a name and a selection flag as a bindable item that reports each property
' assignment through PropertyChanged. The constructor applies only the values it is given, and
' Dispose blanks the code and name through their setters, so bound views see the change.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class ModeUsed
    Implements INotifyPropertyChanged
    Implements IDisposable

    Private _code As String
    Public Property Code As String
        Get
            Return _code
        End Get
        Set(ByVal value As String)
            _code = value
            OnPropertyChanged("Code")
        End Set
    End Property

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            OnPropertyChanged()
        End Set
    End Property

    Sub New(Optional ByVal Code_ As String = Nothing, Optional name_ As String = Nothing, Optional isSelected_ As Boolean = False)

        ' Arguments left as Nothing are skipped, so Code and Name stay Nothing rather than
        ' becoming empty strings.
        If Not IsNothing(Code_) Then
            Me.Code = Code_
        End If

        If Not IsNothing(name_) Then
            Me.Name = name_
        End If

        ' Assigned to the field, so no PropertyChanged is raised for the initial selection.
        _isSelected = isSelected_
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        ' The event's hidden backing field is copied first, so a handler removed between the check
        ' and the call cannot leave a null delegate to invoke.
        Dim changed As PropertyChangedEventHandler = PropertyChangedEvent
        If changed IsNot Nothing Then
            changed.Invoke(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Protected disposed As Boolean = False

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If (Not Me.disposed) Then
            If (disposing) Then
                Code = String.Empty
                Name = String.Empty


            End If
        End If
        Me.disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
