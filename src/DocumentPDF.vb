Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' A PDF file attached to a contract or tender (a row of Документы). Names are unique within one
''' contract, so two documents of the same name are the same document.
''' </summary>
Public Class DocumentPDF
    Implements INotifyPropertyChanged

    Private _name As String = String.Empty
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            SetProperty(_name, value)
        End Set
    End Property

    Private _dateDoc As Date?
    Public Property DateDoc As Date?
        Get
            Return _dateDoc
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateDoc, value)
        End Set
    End Property

    Private _dataFile As Byte()
    Public Property DataFile As Byte()
        Get
            Return _dataFile
        End Get
        Set(ByVal value As Byte())
            SetProperty(_dataFile, value)
        End Set
    End Property

    Sub New(ByVal name_ As String, ByVal date_ As Date?, ByVal dataFile_ As Byte())
        Name = name_
        DateDoc = date_
        DataFile = dataFile_
    End Sub

    ''' <summary>
    ''' doc must not be Nothing. The bytes are shared, not copied.
    ''' </summary>
    Sub New(ByVal doc As DocumentPDF)
        MakeEqual(doc)
    End Sub

    Sub MakeEqual(obj As DocumentPDF)
        Me.Name = obj.Name
        Me.DateDoc = obj.DateDoc
        Me.DataFile = obj.DataFile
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
    ''' A copy equals its original, so a grid given New DocumentPDF(doc) selects doc.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim doc As DocumentPDF = TryCast(obj, DocumentPDF)
        Return doc IsNot Nothing AndAlso doc.Name = Name
    End Function

    ''' <summary>
    ''' Constant, because the name can change through MakeEqual while the document is in a list.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return 0
    End Function

End Class
