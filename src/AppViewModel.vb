Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices

Partial Public Class AppViewModel
    Implements INotifyPropertyChanged

#Region "Properties"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        Dim changed As PropertyChangedEventHandler = PropertyChangedEvent
        If changed IsNot Nothing Then
            changed.Invoke(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        If EqualityComparer(Of T).Default.Equals(storage, value) Then
            Return False
        End If
        storage = value
        OnPropertyChanged(propertyName)
        Return True
    End Function

    ''' <summary>
    ''' The register: every owner with its contracts and tenders.
    ''' </summary>
    Private _owners As New ObservableCollection(Of Owner)
    Public Property Owners As ObservableCollection(Of Owner)
        Get
            Return _owners
        End Get
        Set(ByVal value As ObservableCollection(Of Owner))
            SetProperty(_owners, value)
        End Set
    End Property

    ''' <summary>
    ''' The owner selected in the register.
    ''' </summary>
    Private _selectedOwner As Owner
    Public Property SelectedOwner As Owner
        Get
            Return _selectedOwner
        End Get
        Set(ByVal value As Owner)
            SetProperty(_selectedOwner, value)
        End Set
    End Property

    ''' <summary>
    ''' The owner open on the owner screen: a new one, or a copy of SelectedOwner.
    ''' </summary>
    Private _tmpOwner As Owner
    Public Property TmpOwner As Owner
        Get
            Return _tmpOwner
        End Get
        Set(ByVal value As Owner)
            SetProperty(_tmpOwner, value)
        End Set
    End Property

    ''' <summary>
    ''' The contract or tender open on its screen: a new one, or a copy of the selected one.
    ''' </summary>
    Private _tmpContract As Contract
    Public Property TmpContract As Contract
        Get
            Return _tmpContract
        End Get
        Set(ByVal value As Contract)
            SetProperty(_tmpContract, value)
        End Set
    End Property

    ''' <summary>
    ''' The court decision open on its panel.
    ''' </summary>
    Private _tmpCourt As Court
    Public Property TmpCourt As Court
        Get
            Return _tmpCourt
        End Get
        Set(ByVal value As Court)
            SetProperty(_tmpCourt, value)
        End Set
    End Property

    ''' <summary>
    ''' The termination order open on its panel.
    ''' </summary>
    Private _tmpViolation As Violation
    Public Property TmpViolation As Violation
        Get
            Return _tmpViolation
        End Get
        Set(ByVal value As Violation)
            SetProperty(_tmpViolation, value)
        End Set
    End Property

    ''' <summary>
    ''' The number of contracts and tenders of all owners (UpdateCountDogs).
    ''' </summary>
    Private _counterContracts As Integer
    Public Property CounterContracts As Integer
        Get
            Return _counterContracts
        End Get
        Set(ByVal value As Integer)
            SetProperty(_counterContracts, value)
        End Set
    End Property

    ''' <summary>
    ''' The lessors of АрендаторыВбд (UpdateTenants).
    ''' </summary>
    Private _tenants As New ObservableCollection(Of Tenant)
    Public Property Tenants As ObservableCollection(Of Tenant)
        Get
            Return _tenants
        End Get
        Set(ByVal value As ObservableCollection(Of Tenant))
            SetProperty(_tenants, value)
        End Set
    End Property

    ''' <summary>
    ''' The branches the contracts name (LoadBranches).
    ''' </summary>
    Private _branches As New ObservableCollection(Of Branch)
    Public Property Branches As ObservableCollection(Of Branch)
        Get
            Return _branches
        End Get
        Set(ByVal value As ObservableCollection(Of Branch))
            SetProperty(_branches, value)
        End Set
    End Property

    ''' <summary>
    ''' The market places the tenders name (LoadMarketPlaces).
    ''' </summary>
    Private _marketPlaces As New ObservableCollection(Of String)
    Public Property MarketPlaces As ObservableCollection(Of String)
        Get
            Return _marketPlaces
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            SetProperty(_marketPlaces, value)
        End Set
    End Property

    ''' <summary>
    ''' The kinds of right of _СловарьВидПраваПользования, in code order.
    ''' </summary>
    Private _typesUsed As New ObservableCollection(Of TypeUse)
    Public Property TypesUsed As ObservableCollection(Of TypeUse)
        Get
            Return _typesUsed
        End Get
        Set(ByVal value As ObservableCollection(Of TypeUse))
            SetProperty(_typesUsed, value)
        End Set
    End Property

    ''' <summary>
    ''' True while contracts are being marked for a transport file.
    ''' </summary>
    Private _isExport As Boolean
    Public Property IsExport As Boolean
        Get
            Return _isExport
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isExport, value)
        End Set
    End Property
    ''' <summary>
    ''' The register shows only the owners whose INN holds this text; an empty string shows all.
    ''' </summary>
    Private _filterString As String = String.Empty
    Public Property FilterString As String
        Get
            Return _filterString
        End Get
        Set(ByVal value As String)
            SetProperty(_filterString, If(value, String.Empty))
            ApplyFilter()
        End Set
    End Property

    Private Sub ApplyFilter()
        If IsNothing(Owners) Then Exit Sub
        CollectionViewSource.GetDefaultView(Owners).Filter = Function(own) CType(own, Owner).INN.Contains(FilterString)
    End Sub
#End Region

#Region "Functions"
    Public Sub UpdateCountDogs()
        ' Reset before summing. Owners whose Contracts is Nothing add zero.
        CounterContracts = 0
        For Each own In Owners
            If Not IsNothing(own.Contracts) Then
                CounterContracts += own.Contracts.Count
            End If
        Next
    End Sub

    Public Function CheckUniqueness(objA As Owner, param As String)

        If param = "new" Then
            Return Owners _
            .Where(Function(own) Uniqueness(own, objA, "only keys")) _
            .Select(Function(x) True) _
            .ToList _
            .Any(Function(x) x)
        End If

        ' When editing and the INN is unchanged, the only owner of that INN is the one being edited,
        ' so there is no duplicate.
        If Not objA.INN = SelectedOwner.INN Then
            Return Owners _
                    .Where(Function(own) Uniqueness(own, objA, "only keys")) _
                    .Select(Function(x) True) _
                    .ToList _
                    .Any(Function(x) x)
        Else
            Return False
        End If


    End Function

    Public Function CheckUniqueness(objA As Court, mode As String)

        If IsNothing(TmpContract.Courts) Then
            Return False
        End If

        Dim flag As Boolean = False

        ' AndAlso binds tighter than Or, so "new" always runs the check and "edit" runs it only
        ' when objA is not the court already selected. In "edit" objA is a copy of the selected
        ' court, which is left out: the court being edited is not its own duplicate.
        If mode = "new" Or mode = "edit" AndAlso Not objA Is TmpContract.SelectedCourt Then
            flag = TmpContract.Courts _
                .Where(Function(x) mode = "new" OrElse x IsNot TmpContract.SelectedCourt) _
                .Select(Function(x) CheckUnique(x, objA)) _
                .ToList _
                .Any(Function(x) x)
        End If

        Return flag

    End Function

    Public Function CheckUniqueness(objA As Violation, mode As String)

        If IsNothing(TmpContract.Violations) Then
            Return False
        End If

        Dim flag As Boolean = True

        ' Same grouping as for courts. Any other mode, or editing the selected violation itself,
        ' keeps the default of True.
        If mode = "new" Or mode = "edit" AndAlso Not objA Is TmpContract.SelectedViolation Then
            flag = TmpContract.Violations _
                    .Select(Function(x) Uniqueness(x, objA)) _
                    .ToList _
                    .Any(Function(x) x)
        End If

        Return flag

    End Function

    Public Sub UpdateTenants(Optional newValue As String = "")
        Try
            ' A failed conversion throws here, before any update, so the message box shows and
            ' Tenants keeps its old list.
            Dim newIdTen As Integer = CInt(newIdTenant())
            ' A non-empty value updates one tenant. An empty value clears tenants that have no
            ' contracts.
            If Not newValue = "" Then
                CommonFunctions.UpdateTB(newValue, newIdTen)
            End If
            If newValue = "" Then
                CommonFunctions.m_ClearTenantsWithoutContracts()
                CommonFunctions.UpdateTB()
            End If

            Dim tnns = From rw In Settings.ds.Tables("АрендаторыВбд")
                       Select New Tenant(rw.Field(Of Integer)("КодАрендодателя"),
                                         rw.Field(Of String)("Название"))
            Tenants = New ObservableCollection(Of Tenant)(tnns)

            Return

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
        End Try



    End Sub

    Public Function CheckUniqueness(objA As Contract, param As String, type_ As String)

        If IsNothing(TmpOwner.Contracts) Then
            Return False
        End If


        If param = "new" Then
            Return TmpOwner.Contracts _
            .Where(Function(cnt) cnt.CheckEqual(objA, "key")) _
            .Select(Function(x) True) _
            .ToList _
            .Any(Function(x) x)
        End If

        If type_ = "bargain" Then
            ' In edit mode, a contract whose key matches the selected bargain is not rechecked and
            ' falls through to False.
            If Not objA.CheckEqual(TmpOwner.SelectedBargain, "key") Then
                Return TmpOwner.Contracts _
                    .Where(Function(cnt) cnt.CheckEqual(objA, "key")) _
                    .Select(Function(x) True) _
                    .ToList _
                    .Any(Function(x) x)
            End If
        Else
            If Not objA.CheckEqual(TmpOwner.SelectedContract, "key") Then
                Return TmpOwner.Contracts _
                    .Where(Function(cnt) cnt.CheckEqual(objA, "key")) _
                    .Select(Function(x) True) _
                    .ToList _
                    .Any(Function(x) x)
            End If
        End If


        Return False
    End Function

    Public Sub CheckedAll(Optional mode_ As String = "all")

    End Sub


#End Region

#Region "Loading"
    ''' <summary>
    ''' Loads the register: every owner of РеестрЛесопользователей with its contracts and tenders
    ''' from Договоры, each with its uses, termination reasons, courts, termination orders and
    ''' documents; then the lessors, branches, market places and the contract count.
    ''' </summary>
    Public Sub LoadReestr()
        Try
            Dim types = (From rw In ds.Tables("_СловарьВидПраваПользования") Select New TypeUse(rw.Field(Of String)(0), rw.Field(Of String)(1))).ToList
            types.Sort()
            TypesUsed = New ObservableCollection(Of TypeUse)(types)

            Dim tables = listTablesMain.ToDictionary(Function(nameTable) nameTable, Function(nameTable) Query("SELECT * FROM " & nameTable))
            Dim children = ContractTables().ToDictionary(Function(nameTable) nameTable, Function(nameTable) tables(nameTable).AsEnumerable.ToLookup(AddressOf RowKey))
            Dim tenantNames = tables("Арендодатели").AsEnumerable.ToDictionary(Function(rw) rw.Field(Of Integer)("КодАрендодателя"), Function(rw) rw.Field(Of String)("Название"))
            Dim contracts = tables("Договоры").AsEnumerable.ToLookup(Function(rw) rw.Field(Of String)("ИНН"))

            Owners = New ObservableCollection(Of Owner)(
                From rw In tables("РеестрЛесопользователей")
                Order By rw.Field(Of String)("Наименование")
                Select New Owner With {
                    .INN = rw.Field(Of String)("ИНН"),
                    .Name = rw.Field(Of String)("Наименование"),
                    .Address = rw.Field(Of String)("Адрес"),
                    .Lastname = rw.Field(Of String)("Должник"),
                    .DateToFile = rw.Field(Of Date?)("ДатаВклФайл"),
                    .Contracts = New ObservableCollection(Of Contract)(
                        From cnt In contracts(rw.Field(Of String)("ИНН")) Select ContractFromRow(cnt, children, tenantNames))})
            ApplyFilter()
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        End Try
        UpdateTenants()
        LoadBranches()
        LoadMarketPlaces()
        UpdateCountDogs()
    End Sub

    Private Function ContractFromRow(rw As DataRow, children As Dictionary(Of String, ILookup(Of String, DataRow)), tenantNames As Dictionary(Of Integer, String)) As Contract
        Dim key As String = RowKey(rw)
        Dim idTenant As Integer = rw.Field(Of Integer)("КодАрендодателя")
        Dim branch As String = rw.Field(Of String)("НазваниеФилиала")
        Dim cnt As New Contract With {
            .INN = rw.Field(Of String)("ИНН"),
            .CurrentTenant = New Tenant(idTenant, If(tenantNames.ContainsKey(idTenant), tenantNames(idTenant), Nothing)),
            .codeSubject = rw.Field(Of String)("КодСубъектаРФ"),
            .TypeUsed = TypesUsed.FirstOrDefault(Function(tp) tp.CodeType = rw.Field(Of String)("КодВидПраваПользования")),
            .DateContact = rw.Field(Of Date?)("ДатаДоговора"),
            .NumberContact = rw.Field(Of String)("НомерДоговора"),
            .Grade = rw.Field(Of String)("ДоговорИлиТорг"),
            .CourtWas = rw.Field(Of Boolean)("ТоргиСостоялись"),
            .Uses = NewUses(From x In children("ВидыИспользования")(key) Select x.Field(Of String)("КодВида")),
            .Terminations = NewTerminations(From x In children("Прекращения")(key) Select x.Field(Of String)("КодОснованияПрекращения")),
            .isBranched = Not String.IsNullOrEmpty(branch),
            .CurrentBranch = If(String.IsNullOrEmpty(branch), Nothing, New Branch(branch, rw.Field(Of String)("АдресФилиала"))),
            .WWW = rw.Field(Of String)("Адрес"),
            .NumberOrder = rw.Field(Of String)("НомерПриказа"),
            .DateOrder = rw.Field(Of Date?)("ДатаПриказа"),
            .DateViolation = rw.Field(Of Date?)("ДатаРасторжения"),
            .Note = rw.Field(Of String)("Примечание"),
            .Measures = rw.Field(Of String)("ПредпринятыеМеры"),
            .Reasons = rw.Field(Of String)("Причины"),
            .Courts = New ObservableCollection(Of Court)(From x In children("Суды")(key)
                                                         Select New Court(x.Field(Of Date?)("ДатаСудРешения"), x.Field(Of String)("НомерСудРешения"), x.Field(Of String)("НаименованиеСуда"), x.Field(Of String)("Примечание"))),
            .Violations = New ObservableCollection(Of Violation)(From x In children("Расторжения")(key)
                                                                 Select New Violation(x.Field(Of Date?)("ДатаПриказа"), x.Field(Of String)("НомерПриказа"))),
            .Documents = New ObservableCollection(Of DocumentPDF)(From x In children("Документы")(key)
                                                                  Select New DocumentPDF(x.Field(Of String)("Название"), x.Field(Of Date?)("ДатаДобавления"), x.Field(Of Byte())("Файл"))),
            .DateCreate = rw.Field(Of Date?)("ДатаСоздания"),
            .DateEdit = rw.Field(Of Date?)("ДатаРедактирования"),
            .DateDelete = rw.Field(Of Date?)("ДатаУдаления"),
            .DateToFile = rw.Field(Of Date?)("ДатаВклФайл")}
        ' Edited after its last transport file; a contract never exported is new anyway.
        cnt.IsChanged = cnt.DateEdit.GetValueOrDefault > cnt.DateToFile.GetValueOrDefault
        cnt.IsDirty = False
        Return cnt
    End Function

    ''' <summary>
    ''' Every kind of use of _СловарьВидовИспользования, those of the given codes selected.
    ''' </summary>
    Public Function NewUses(codes As IEnumerable(Of String)) As ObservableCollection(Of ModeUsed)
        Return New ObservableCollection(Of ModeUsed)(From rw In ds.Tables("_СловарьВидовИспользования")
                                                     Select New ModeUsed(rw.Field(Of String)("КодВида"), rw.Field(Of String)("Наименование"), codes.Contains(rw.Field(Of String)("КодВида"))))
    End Function

    ''' <summary>
    ''' Every termination reason of _СловарьОснованияПрекращения, those of the given codes selected.
    ''' </summary>
    Public Function NewTerminations(codes As IEnumerable(Of String)) As ObservableCollection(Of Termination)
        Return New ObservableCollection(Of Termination)(From rw In ds.Tables("_СловарьОснованияПрекращения")
                                                        Select New Termination(rw.Field(Of String)("КодОснованияПрекращения"), rw.Field(Of String)("Наименование")) With {
                                                            .IsSelected = codes.Contains(rw.Field(Of String)("КодОснованияПрекращения"))})
    End Function

    ''' <summary>
    ''' Empties what WindowRegister reloads after it wiped the data.
    ''' </summary>
    Public Sub Clear()
        Owners = New ObservableCollection(Of Owner)
        SelectedOwner = Nothing
        TmpOwner = Nothing
        TmpContract = Nothing
        ApplyFilter()
        UpdateCountDogs()
    End Sub

    ''' <summary>
    ''' The next free КодАрендодателя.
    ''' </summary>
    Public Function newIdTenant() As Integer
        Dim dt As DataTable = Query("SELECT Max(КодАрендодателя) FROM Арендодатели")
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 1
        Return CInt(dt.Rows(0)(0)) + 1
    End Function

    Public Sub LoadBranches()
        Branches = New ObservableCollection(Of Branch)(From rw In Query("SELECT DISTINCT НазваниеФилиала, АдресФилиала FROM Договоры WHERE НазваниеФилиала <> ?", "")
                                                       Select New Branch(rw.Field(Of String)(0), rw.Field(Of String)(1)))
    End Sub

    Public Sub LoadMarketPlaces()
        MarketPlaces = New ObservableCollection(Of String)(From rw In Query("SELECT DISTINCT Адрес FROM Договоры WHERE ДоговорИлиТорг = ? AND Адрес <> ?", "Т", "")
                                                           Select rw.Field(Of String)(0))
    End Sub

    ''' <summary>
    ''' Reads sql, with values bound to its "?" in order, through the shared connection. A failure
    ''' is shown and gives an empty table.
    ''' </summary>
    Private Shared Function Query(sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            Using cmd As New OleDbCommand(sql, connect)
                For Each value In values
                    cmd.Parameters.AddWithValue("?", value)
                Next
                Using ad As New OleDbDataAdapter(cmd)
                    ad.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
        Return dt
    End Function
#End Region

#Region "Storing"
    ''' <summary>
    ''' The key of Договоры, which its child tables repeat.
    ''' </summary>
    Private Shared ReadOnly keyColumns As String() = {"ИНН", "КодАрендодателя", "КодСубъектаРФ", "КодВидПраваПользования", "ДатаДоговора", "НомерДоговора", "ДоговорИлиТорг", "ТоргиСостоялись"}
    Private Shared ReadOnly dataColumns As String() = {"ПереченьВидовИспользования", "ПереченьПрекращений", "НомерПриказа", "ДатаПриказа", "ДатаРасторжения", "Адрес", "ПредпринятыеМеры", "Причины", "Примечание", "НазваниеФилиала", "АдресФилиала"}
    Private Shared ReadOnly keyWhere As String = Assign(keyColumns, " AND ")

    Private Shared Function RowKey(rw As DataRow) As String
        Return String.Join("|", From col In keyColumns Select Convert.ToString(rw(col)))
    End Function

    Private Shared Function KeyValues(cnt As Contract) As Object()
        Return {cnt.INN, cnt.CurrentTenant?.Id, cnt.codeSubject, cnt.TypeUsed?.CodeType, cnt.DateContact, cnt.NumberContact, cnt.Grade, cnt.CourtWas}
    End Function

    Private Shared Function DataValues(cnt As Contract) As Object()
        Return {String.Join("; ", From md In cnt.Uses Where md.IsSelected Select md.Name),
                String.Join("; ", From tr In cnt.Terminations Where tr.IsSelected Select tr.Name),
                cnt.NumberOrder, cnt.DateOrder, cnt.DateViolation, cnt.WWW, cnt.Measures, cnt.Reasons, cnt.Note,
                If(cnt.isBranched, cnt.CurrentBranch?.Name, Nothing), If(cnt.isBranched, cnt.CurrentBranch?.Address, Nothing)}
    End Function

    Private Shared Function Assign(columns As IEnumerable(Of String), Optional separator As String = ", ") As String
        Return String.Join(separator, From col In columns Select col & "=?")
    End Function

    Private Shared Function Insert(table As String, columns As IEnumerable(Of String)) As String
        Return $"INSERT INTO {table} ({String.Join(", ", columns)}) VALUES ({String.Join(", ", columns.Select(Function(col) "?"))})"
    End Function

    ''' <summary>
    ''' Runs sql with values bound to its "?" in order: Nothing as Null, dates as OleDbType.Date.
    ''' </summary>
    Private Shared Function Exec(cmd As OleDbCommand, sql As String, values As IEnumerable(Of Object)) As Integer
        cmd.CommandText = sql
        cmd.Parameters.Clear()
        For Each value In values
            If TypeOf value Is Date Then
                cmd.Parameters.Add("?", OleDbType.Date).Value = value
            Else
                cmd.Parameters.AddWithValue("?", If(value, DBNull.Value))
            End If
        Next
        Return cmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Stores the current edit in data.dat in one transaction. Returns True when it was stored,
    ''' False after showing why when not. table: "owner" (TmpOwner, SelectedOwner), "contract" and
    ''' "bargain" (TmpContract), "court" (TmpCourt, SelectedCourt), "violation" (TmpViolation,
    ''' SelectedViolation), "document" (SelectedDocument); action: "new", "edit", "delete", and
    ''' "stop" for the refusal mark of a contract or tender.
    ''' </summary>
    Public Function updateDate(table As String, action As String) As Boolean
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            Using tran As OleDbTransaction = connect.BeginTransaction(), cmd As New OleDbCommand With {.Connection = connect, .Transaction = tran}
                Select Case table
                    Case "owner"
                        StoreOwner(cmd, action)
                    Case "contract", "bargain"
                        StoreContract(cmd, action)
                    Case "court"
                        StoreRow(cmd, "Суды", action, {"НомерСудРешения", "ДатаСудРешения", "НаименованиеСуда", "Примечание"}, 2,
                                 {TmpCourt?.NumberC, TmpCourt?.DateC, TmpCourt?.NameC, TmpCourt?.NoteC},
                                 {TmpContract.SelectedCourt?.NumberC, TmpContract.SelectedCourt?.DateC})
                    Case "violation"
                        StoreRow(cmd, "Расторжения", action, {"НомерПриказа", "ДатаПриказа"}, 2,
                                 {TmpViolation?.NumberP, TmpViolation?.DateP},
                                 {TmpContract.SelectedViolation?.NumberP, TmpContract.SelectedViolation?.DateP})
                    Case "document"
                        Dim doc As DocumentPDF = TmpContract.SelectedDocument
                        StoreRow(cmd, "Документы", action, {"Название", "ДатаДобавления", "Файл"}, 1, {doc?.Name, doc?.DateDoc, doc?.DataFile}, {doc?.Name})
                End Select
                tran.Commit()
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Невозможно сохранить")
            Return False
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Function

    Private Sub StoreOwner(cmd As OleDbCommand, action As String)
        Dim ownerColumns As String() = {"ИНН", "Наименование", "Адрес", "Должник"}
        Select Case action
            Case "new"
                Exec(cmd, Insert("РеестрЛесопользователей", ownerColumns), {TmpOwner.INN, TmpOwner.Name, TmpOwner.Address, TmpOwner.Lastname})
                TmpOwner.IsNewDirty = True
            Case "edit"
                Exec(cmd, $"UPDATE РеестрЛесопользователей SET {Assign(ownerColumns)} WHERE ИНН=?", {TmpOwner.INN, TmpOwner.Name, TmpOwner.Address, TmpOwner.Lastname, SelectedOwner.INN})
                ' A new INN moves the owner's contracts and their rows with it (the schema cascades).
                If TmpOwner.INN <> SelectedOwner.INN Then
                    For Each cnt In TmpOwner.Contracts
                        cnt.INN = TmpOwner.INN
                    Next
                End If
                TmpOwner.IsNewDirty = True
            Case "delete"
                ' A deleted owner takes its contracts and their rows with it (the schema cascades).
                Exec(cmd, "DELETE FROM РеестрЛесопользователей WHERE ИНН=?", {SelectedOwner.INN})
        End Select
    End Sub

    ''' <summary>
    ''' Договоры and its child tables: the main tables but the owners and the lessors.
    ''' </summary>
    Private Shared Function ContractTables() As IEnumerable(Of String)
        Return listTablesMain.Except({"РеестрЛесопользователей", "Арендодатели"})
    End Function

    ''' <summary>
    ''' The open contract or tender as it is stored: the one selected in the owner's list.
    ''' </summary>
    Private Function StoredContract() As Contract
        Dim stored As Contract = If(TmpContract.Grade = "Т", TmpOwner.SelectedBargain, TmpOwner.SelectedContract)
        If IsNothing(stored) Then Throw New Exception("Сначала сохраните договор!")
        Return stored
    End Function

    Private Sub StoreContract(cmd As OleDbCommand, action As String)
        Dim stamp As Date = DateTime.Now
        Select Case action
            Case "new"
                Exec(cmd, Insert("Договоры", keyColumns.Concat(dataColumns).Append("ДатаСоздания")), KeyValues(TmpContract).Concat(DataValues(TmpContract)).Append(stamp))
                TmpContract.DateCreate = stamp
            Case "edit"
                Dim oldKey As Object() = KeyValues(StoredContract())
                Exec(cmd, $"UPDATE Договоры SET {Assign(keyColumns.Concat(dataColumns).Append("ДатаРедактирования"))} WHERE {keyWhere}",
                     KeyValues(TmpContract).Concat(DataValues(TmpContract)).Append(stamp).Concat(oldKey))
                ' The uses and reasons are written anew below; the other rows move to the new key.
                For Each nameTable In {"ВидыИспользования", "Прекращения"}
                    Exec(cmd, $"DELETE FROM {nameTable} WHERE {keyWhere}", oldKey)
                Next
                For Each nameTable In ContractTables().Except({"Договоры", "ВидыИспользования", "Прекращения"})
                    Exec(cmd, $"UPDATE {nameTable} SET {Assign(keyColumns)} WHERE {keyWhere}", KeyValues(TmpContract).Concat(oldKey))
                Next
            Case "stop"
                ' Sets the refusal mark when the contract has none and clears it when it has one.
                Dim mark As Object = If(IsNothing(TmpContract.DateDelete), CObj(stamp), Nothing)
                If Exec(cmd, $"UPDATE Договоры SET ДатаУдаления=?, ДатаРедактирования=? WHERE {keyWhere}", KeyValues(StoredContract()).Prepend(stamp).Prepend(mark)) = 0 Then
                    Throw New Exception("Сначала сохраните договор!")
                End If
        End Select
        If action <> "stop" Then
            For Each md In TmpContract.Uses.Where(Function(x) x.IsSelected)
                Exec(cmd, Insert("ВидыИспользования", keyColumns.Append("КодВида")), KeyValues(TmpContract).Append(md.Code))
            Next
            For Each tr In TmpContract.Terminations.Where(Function(x) x.IsSelected)
                Exec(cmd, Insert("Прекращения", keyColumns.Append("КодОснованияПрекращения")), KeyValues(TmpContract).Append(tr.Code))
            Next
        End If
        MarkChanged(If(action = "new", Nothing, CType(stamp, Date?)))
    End Sub

    ''' <summary>
    ''' Stores a row of a child table of the open contract: "new" inserts newValues, "edit" sets
    ''' them on the row whose first matchCount columns hold oldValues, "delete" deletes that row.
    ''' A Nothing in oldValues matches Null.
    ''' </summary>
    Private Sub StoreRow(cmd As OleDbCommand, table As String, action As String, columns As String(), matchCount As Integer, newValues As Object(), oldValues As Object())
        Dim key As Object() = KeyValues(StoredContract())
        Dim match As String = String.Join(" AND ", columns.Take(matchCount).Select(Function(col, i) col & If(IsNothing(oldValues(i)), " Is Null", "=?")))
        Dim matchValues = oldValues.Where(Function(value) Not IsNothing(value))
        Select Case action
            Case "new"
                Exec(cmd, Insert(table, keyColumns.Concat(columns)), key.Concat(newValues))
            Case "edit"
                Exec(cmd, $"UPDATE {table} SET {Assign(columns)} WHERE {keyWhere} AND {match}", newValues.Concat(key).Concat(matchValues))
            Case "delete"
                Exec(cmd, $"DELETE FROM {table} WHERE {keyWhere} AND {match}", key.Concat(matchValues))
        End Select
        Dim stamp As Date = DateTime.Now
        Exec(cmd, $"UPDATE Договоры SET ДатаРедактирования=? WHERE {keyWhere}", key.Prepend(stamp))
        MarkChanged(stamp)
    End Sub

    ''' <summary>
    ''' Marks the open contract, and the owner's contract of the same key, as changed since the
    ''' last transport file; with edited, both also get it as their edit date, as stored.
    ''' </summary>
    Private Sub MarkChanged(Optional edited As Date? = Nothing)
        TmpContract.IsChanged = True
        TmpContract.DateEdit = If(edited, TmpContract.DateEdit)
        For Each cnt In TmpOwner.Contracts.Where(Function(x) x.CheckEqual(TmpContract, "key"))
            cnt.IsChanged = True
            cnt.DateEdit = If(edited, cnt.DateEdit)
        Next
    End Sub
#End Region


End Class
