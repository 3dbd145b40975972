Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' A contract (Grade "Д") or a tender (Grade "Т") of an owner: a row of Договоры with its uses,
''' termination reasons, court decisions, termination orders and documents. Its key is the one the
''' import matches Договоры on: INN, lessor, region, kind of right, date, number, grade and
''' CourtWas. Changes of the stored fields set IsDirty.
''' </summary>
Public Class Contract
    Implements INotifyPropertyChanged

    Private _isDirty As Boolean = False
    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal value As Boolean)
            SetSelected(_isDirty, value)
        End Set
    End Property

    ''' <summary>
    ''' The owner's INN (ИНН).
    ''' </summary>
    Private _inn As String
    Public Property INN As String
        Get
            Return _inn
        End Get
        Set(ByVal value As String)
            SetProperty(_inn, value)
        End Set
    End Property

    ''' <summary>
    ''' The contract's number or the tender's lot number (НомерДоговора).
    ''' </summary>
    Private _numberContact As String
    Public Property NumberContact As String
        Get
            Return _numberContact
        End Get
        Set(ByVal value As String)
            SetProperty(_numberContact, value)
        End Set
    End Property

    ''' <summary>
    ''' The contract's or tender's date (ДатаДоговора).
    ''' </summary>
    Private _dateContact As Date?
    Public Property DateContact As Date?
        Get
            Return _dateContact
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateContact, value)
        End Set
    End Property

    ''' <summary>
    ''' "Д" for a contract, "Т" for a tender (ДоговорИлиТорг).
    ''' </summary>
    Private _grade As String
    Public Property Grade As String
        Get
            Return _grade
        End Get
        Set(ByVal value As String)
            SetProperty(_grade, value)
        End Set
    End Property

    ''' <summary>
    ''' The tender's kind: True by a court decision (ТоргиСостоялись).
    ''' </summary>
    Private _courtWas As Boolean
    Public Property CourtWas As Boolean
        Get
            Return _courtWas
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_courtWas, value)
        End Set
    End Property

    ''' <summary>
    ''' The lessor or seller (КодАрендодателя).
    ''' </summary>
    Private _currentTenant As Tenant
    Public Property CurrentTenant As Tenant
        Get
            Return _currentTenant
        End Get
        Set(ByVal value As Tenant)
            SetProperty(_currentTenant, value)
        End Set
    End Property

    ''' <summary>
    ''' The region's code (КодСубъектаРФ).
    ''' </summary>
    Private _codeSubject As String
    Public Property codeSubject As String
        Get
            Return _codeSubject
        End Get
        Set(ByVal value As String)
            SetProperty(_codeSubject, value)
        End Set
    End Property

    ''' <summary>
    ''' The kind of right (КодВидПраваПользования).
    ''' </summary>
    Private _typeUsed As TypeUse
    Public Property TypeUsed As TypeUse
        Get
            Return _typeUsed
        End Get
        Set(ByVal value As TypeUse)
            SetProperty(_typeUsed, value)
        End Set
    End Property

    ''' <summary>
    ''' Every kind of use, the contract's own selected (ВидыИспользования).
    ''' </summary>
    Private _uses As ObservableCollection(Of ModeUsed)
    Public Property Uses As ObservableCollection(Of ModeUsed)
        Get
            Return _uses
        End Get
        Set(ByVal value As ObservableCollection(Of ModeUsed))
            SetProperty(_uses, value)
        End Set
    End Property

    ''' <summary>
    ''' Every termination reason, the contract's own selected (Прекращения).
    ''' </summary>
    Private _terminations As ObservableCollection(Of Termination)
    Public Property Terminations As ObservableCollection(Of Termination)
        Get
            Return _terminations
        End Get
        Set(ByVal value As ObservableCollection(Of Termination))
            SetProperty(_terminations, value)
        End Set
    End Property

    Private _isBranched As Boolean
    Public Property isBranched As Boolean
        Get
            Return _isBranched
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isBranched, value)
        End Set
    End Property

    ''' <summary>
    ''' The branch (НазваниеФилиала, АдресФилиала) while isBranched.
    ''' </summary>
    Private _currentBranch As Branch
    Public Property CurrentBranch As Branch
        Get
            Return _currentBranch
        End Get
        Set(ByVal value As Branch)
            SetProperty(_currentBranch, value)
        End Set
    End Property

    ''' <summary>
    ''' The tender's market place (Адрес).
    ''' </summary>
    Private _www As String
    Public Property WWW As String
        Get
            Return _www
        End Get
        Set(ByVal value As String)
            SetProperty(_www, value)
        End Set
    End Property

    ''' <summary>
    ''' The termination order's number (НомерПриказа).
    ''' </summary>
    Private _numberOrder As String
    Public Property NumberOrder As String
        Get
            Return _numberOrder
        End Get
        Set(ByVal value As String)
            SetProperty(_numberOrder, value)
        End Set
    End Property

    ''' <summary>
    ''' The termination order's date (ДатаПриказа).
    ''' </summary>
    Private _dateOrder As Date?
    Public Property DateOrder As Date?
        Get
            Return _dateOrder
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateOrder, value)
        End Set
    End Property

    ''' <summary>
    ''' The date of the unilateral termination (ДатаРасторжения).
    ''' </summary>
    Private _dateViolation As Date?
    Public Property DateViolation As Date?
        Get
            Return _dateViolation
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateViolation, value)
        End Set
    End Property

    ''' <summary>
    ''' Column Примечание.
    ''' </summary>
    Private _note As String
    Public Property Note As String
        Get
            Return _note
        End Get
        Set(ByVal value As String)
            SetProperty(_note, value)
        End Set
    End Property

    ''' <summary>
    ''' The measures taken (ПредпринятыеМеры).
    ''' </summary>
    Private _measures As String
    Public Property Measures As String
        Get
            Return _measures
        End Get
        Set(ByVal value As String)
            SetProperty(_measures, value)
        End Set
    End Property

    ''' <summary>
    ''' Column Причины.
    ''' </summary>
    Private _reasons As String
    Public Property Reasons As String
        Get
            Return _reasons
        End Get
        Set(ByVal value As String)
            SetProperty(_reasons, value)
        End Set
    End Property

    ''' <summary>
    ''' Court decisions (Суды).
    ''' </summary>
    Private _courts As New ObservableCollection(Of Court)
    Public Property Courts As ObservableCollection(Of Court)
        Get
            Return _courts
        End Get
        Set(ByVal value As ObservableCollection(Of Court))
            SetProperty(_courts, value)
        End Set
    End Property

    Private _selectedCourt As Court
    Public Property SelectedCourt As Court
        Get
            Return _selectedCourt
        End Get
        Set(ByVal value As Court)
            SetSelected(_selectedCourt, value)
        End Set
    End Property

    ''' <summary>
    ''' Termination orders (Расторжения).
    ''' </summary>
    Private _violations As New ObservableCollection(Of Violation)
    Public Property Violations As ObservableCollection(Of Violation)
        Get
            Return _violations
        End Get
        Set(ByVal value As ObservableCollection(Of Violation))
            SetProperty(_violations, value)
        End Set
    End Property

    Private _selectedViolation As Violation
    Public Property SelectedViolation As Violation
        Get
            Return _selectedViolation
        End Get
        Set(ByVal value As Violation)
            SetSelected(_selectedViolation, value)
        End Set
    End Property

    ''' <summary>
    ''' Attached PDF files (Документы).
    ''' </summary>
    Private _documents As New ObservableCollection(Of DocumentPDF)
    Public Property Documents As ObservableCollection(Of DocumentPDF)
        Get
            Return _documents
        End Get
        Set(ByVal value As ObservableCollection(Of DocumentPDF))
            SetProperty(_documents, value)
        End Set
    End Property

    Private _selectedDocument As DocumentPDF
    Public Property SelectedDocument As DocumentPDF
        Get
            Return _selectedDocument
        End Get
        Set(ByVal value As DocumentPDF)
            SetSelected(_selectedDocument, value)
        End Set
    End Property

    ''' <summary>
    ''' Column ДатаСоздания.
    ''' </summary>
    Private _dateCreate As Date?
    Public Property DateCreate As Date?
        Get
            Return _dateCreate
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateCreate, value)
        End Set
    End Property

    ''' <summary>
    ''' Column ДатаРедактирования.
    ''' </summary>
    Private _dateEdit As Date?
    Public Property DateEdit As Date?
        Get
            Return _dateEdit
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateEdit, value)
        End Set
    End Property

    ''' <summary>
    ''' The refusal mark (ДатаУдаления).
    ''' </summary>
    Private _dateDelete As Date?
    Public Property DateDelete As Date?
        Get
            Return _dateDelete
        End Get
        Set(ByVal value As Date?)
            SetProperty(_dateDelete, value)
        End Set
    End Property

    ''' <summary>
    ''' When it last went into a transport file (ДатаВклФайл).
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
    ''' Changed since it last went into a transport file.
    ''' </summary>
    Private _isChanged As Boolean
    Public Property IsChanged As Boolean
        Get
            Return _isChanged
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isChanged, value)
        End Set
    End Property

    ''' <summary>
    ''' Marked for the next transport file.
    ''' </summary>
    Private _isIntoFile As Boolean
    Public Property isIntoFile As Boolean
        Get
            Return _isIntoFile
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isIntoFile, value)
        End Set
    End Property
    ''' <summary>
    ''' True while the key is incomplete: no number, date, kind of right or lessor.
    ''' </summary>
    Public ReadOnly Property HasError As Boolean
        Get
            Return String.IsNullOrEmpty(NumberContact) OrElse IsNothing(DateContact) OrElse IsNothing(TypeUsed) OrElse IsNothing(CurrentTenant)
        End Get
    End Property

    Sub New()
    End Sub

    ''' <summary>
    ''' cnt must not be Nothing. See MakeEqual for what is shared and what is copied.
    ''' </summary>
    Sub New(ByVal cnt As Contract)
        MakeEqual(cnt)
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Copies every stored field. The uses and termination reasons are copied, since they are
    ''' ticked on the copy being edited; courts, termination orders and documents are shared, since
    ''' each of them is stored the moment it is changed.
    ''' </summary>
    Sub MakeEqual(obj As Contract)
        INN = obj.INN
        NumberContact = obj.NumberContact
        DateContact = obj.DateContact
        Grade = obj.Grade
        CourtWas = obj.CourtWas
        CurrentTenant = obj.CurrentTenant
        codeSubject = obj.codeSubject
        TypeUsed = obj.TypeUsed
        If Not IsNothing(obj.Uses) Then Uses = New ObservableCollection(Of ModeUsed)(obj.Uses.Select(Function(md) New ModeUsed(md.Code, md.Name, md.IsSelected)))
        If Not IsNothing(obj.Terminations) Then Terminations = New ObservableCollection(Of Termination)(obj.Terminations.Select(Function(tr) New Termination(tr.Code, tr.Name) With {.IsSelected = tr.IsSelected}))
        isBranched = obj.isBranched
        CurrentBranch = obj.CurrentBranch
        WWW = obj.WWW
        NumberOrder = obj.NumberOrder
        DateOrder = obj.DateOrder
        DateViolation = obj.DateViolation
        Note = obj.Note
        Measures = obj.Measures
        Reasons = obj.Reasons
        Courts = obj.Courts
        Violations = obj.Violations
        Documents = obj.Documents
        DateCreate = obj.DateCreate
        DateEdit = obj.DateEdit
        DateDelete = obj.DateDelete
        DateToFile = obj.DateToFile
        IsChanged = obj.IsChanged
        isIntoFile = obj.isIntoFile
    End Sub

    ''' <summary>
    ''' "key" compares the key only; any other mode ("all") also compares what the contract and
    ''' tender screens edit: branch, market place, order, termination date, note, measures,
    ''' reasons and the ticked uses and termination reasons. other must not be Nothing.
    ''' </summary>
    Public Function CheckEqual(ByVal other As Contract, ByVal mode As String) As Boolean
        If mode = "key" Then Return KeyText() = other.KeyText()
        Return AllText() = other.AllText()
    End Function

    Private Function KeyText() As String
        Return String.Join("|", INN, CurrentTenant?.Id, codeSubject, TypeUsed?.CodeType, DateContact, NumberContact, Grade, CourtWas)
    End Function

    Private Function AllText() As String
        Return String.Join("|", KeyText(), isBranched, CurrentBranch?.Name, WWW, NumberOrder, DateOrder, DateViolation, Note, Measures, Reasons,
                           SelectedCodes(Uses), SelectedCodes(Terminations))
    End Function

    ''' <summary>
    ''' The codes of the ticked items of a list of ModeUsed or Termination.
    ''' </summary>
    Private Shared Function SelectedCodes(ByVal items As IEnumerable) As String
        If IsNothing(items) Then Return ""
        Return String.Join(",", From it In items.Cast(Of Object)() Where it.IsSelected Select CStr(it.Code))
    End Function

    ''' <summary>
    ''' For the stored fields: notifies and sets IsDirty only when the value really changes.
    ''' </summary>
    Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        If Not SetSelected(storage, value, propertyName) Then Return False
        _isDirty = True
        Return True
    End Function

    ''' <summary>
    ''' For the selections and IsDirty: notifies without setting IsDirty.
    ''' </summary>
    Protected Function SetSelected(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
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

End Class
