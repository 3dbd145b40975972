' Describes a usage type as a code and name pair that can be bound, compared by value and sorted.
' Setters always raise PropertyChanged, the copy constructor and MakeEqual copy both strings
' through those setters, and CompareTo orders instances first by code and then by name, so sorted
' lists keep entries with the same code together.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class TypeUse
    Implements INotifyPropertyChanged
    Implements IDisposable
    Implements IComparable

    Private _codetype As String
    Public Property CodeType As String
        Get
            Return _codetype
        End Get
        Set(value As String)
            _codetype = value
            OnPropertyChanged()
        End Set
    End Property

    Private _nametype As String
    Public Property NameType As String
        Get
            Return _nametype
        End Get
        Set(value As String)
            _nametype = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Both values are required here; passing Nothing stores Nothing, since the setters do not
    ''' check for it.
    ''' </summary>
    Sub New(ByVal codetype_ As String, ByVal nametype_ As String)
        CodeType = codetype_
        NameType = nametype_
    End Sub
    Sub New(ByVal tp As TypeUse)
        CodeType = tp.CodeType
        NameType = tp.NameType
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
                Me.CodeType = String.Empty
                Me.NameType = String.Empty
            End If
        End If
        Me.disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Shared Operator =(objA As TypeUse, objB As TypeUse) As Boolean
        ' VB string comparison treats Nothing and an empty string as equal, so a type with a
        ' Nothing name equals one with an empty name.
        If objA.CodeType = objB.CodeType AndAlso objA.NameType = objB.NameType Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(objA As TypeUse, objB As TypeUse) As Boolean
        If objA.CodeType = objB.CodeType AndAlso objA.NameType = objB.NameType Then
            Return False
        Else
            Return True
        End If
    End Operator

    Public Sub MakeEqual(obj As TypeUse)
        Me.CodeType = obj.CodeType
        Me.NameType = obj.NameType
    End Sub

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' CType throws if obj is not a TypeUse; a Nothing obj leaves other as Nothing and temp at
        ' its default 0, so Nothing compares as equal.
        Dim other As TypeUse = CType(obj, TypeUse)
        Dim temp As Integer
        If other IsNot Nothing Then
            ' The name decides only when the codes tie: ("A","Z") sorts before ("B","A") because
            ' the codes differ, while ("A","B") sorts before ("A","C").
            If Me.CodeType = other.CodeType Then
                temp = Me.NameType.CompareTo(other.NameType)
            Else
                temp = Me.CodeType.CompareTo(other.CodeType)
            End If
        End If
        Return temp
    End Function

End Class
