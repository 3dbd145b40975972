' Models a selectable termination entry with a code and a name, compared by value through the =
' and <> operators. Each setter stores the value and raises PropertyChanged even when it is
' unchanged. The constructor marks the entry selected only when both parts are supplied, and
' Dispose resets all three properties through their setters.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class Termination
    Implements INotifyPropertyChanged
    Implements IDisposable

    Private _code As String = String.Empty
    Public Property Code As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
            OnPropertyChanged()
        End Set
    End Property

    Private _name As String = String.Empty
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            OnPropertyChanged()
        End Set
    End Property

    Private _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            OnPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Giving both arguments, e.g. ("01", "Ended"), yields a selected entry; if either is Nothing
    ''' the entry starts unselected and the missing part keeps its empty default.
    ''' </summary>
    Sub New(Optional ByVal code_ As String = Nothing, Optional name_ As String = Nothing)

        If Not IsNothing(code_) Then
            Me.Code = code_
        End If
        If Not IsNothing(name_) Then
            Me.Name = name_
        End If

        If Not IsNothing(name_) AndAlso Not IsNothing(code_) Then
            Me.IsSelected = True
        End If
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
                Code = String.Empty
                Name = String.Empty
                IsSelected = False


            End If
        End If
        Me.disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Equality ignores IsSelected, so a selected and an unselected entry with the same code and
    ''' name compare equal.
    ''' </summary>
    Public Shared Operator =(objA As Termination, objB As Termination) As Boolean
        If objA.Code = objB.Code AndAlso objA.Name = objB.Name Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(objA As Termination, objB As Termination) As Boolean
        ' Written as the negation of =, so the two operators always give opposite answers.
        If objA.Code = objB.Code AndAlso objA.Name = objB.Name Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Copies only Code and Name; the selection state of this instance is left as it was.
    ''' </summary>
    Sub MakeEqual(obj As Termination)
        Me.Code = obj.Code
        Me.Name = obj.Name


    End Sub

End Class
