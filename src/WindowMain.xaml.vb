''' <summary>
''' The main window and the start: it connects to data.dat, reads the region and the dictionaries,
''' runs the initial registration when no region is stored, loads the register and hosts the
''' screens.
''' </summary>
Public Class WindowMain

    ''' <summary>
    ''' The one view model of the program, shared by every screen.
    ''' </summary>
    Public mdl As AppViewModel

    Public Sub New()
        InitializeComponent()
        Me.Title = appTitle & " " & appVersion
    End Sub

    Private Sub onLoaded(sender As Object, e As RoutedEventArgs)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            addDataDirectory()
            m_Connections()
            DropAdditionalTables()
            m_ВзятьВходныеДанные()
            m_ВзятьСловариВDataSet()
            mdl = New AppViewModel
            Me.DataContext = mdl
            CheckInitReg()
            mdl.LoadReestr()
            changeViewApp("reestr", "")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        Finally
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' view: "reestr" shows the register; "owner" shows the owner screen in mode "new" or "edit";
    ''' "court" tells that the contract screen opened its court or termination panel.
    ''' </summary>
    Public Sub changeViewApp(ByVal view As String, ByVal mode As String)
        Select Case view
            Case "reestr"
                Dim reestr As New cnt1Reestr(Me, mdl)
                reestr.txtSearchINN.Text = mdl.FilterString
                AreaMain.Content = reestr
                butReestr.IsChecked = True
                butExport.IsChecked = False
                butContract.IsChecked = False
            Case "owner"
                AreaMain.Content = New cnt2Owner(Me, mdl, mode)
                butReestr.IsChecked = False
            Case "court"
                butContract.IsChecked = False
        End Select
    End Sub

    Private Sub onReestr(sender As Object, e As RoutedEventArgs)
        changeViewApp("reestr", "")
    End Sub

    ''' <summary>
    ''' The register in export mode, set once the register has loaded in its normal mode.
    ''' </summary>
    Private Sub onExport(sender As Object, e As RoutedEventArgs)
        changeViewApp("reestr", "")
        Dim reestr As cnt1Reestr = AreaMain.Content
        AddHandler reestr.Loaded, Sub() reestr.viewPanelImport(False)
        butReestr.IsChecked = False
        butExport.IsChecked = True
    End Sub

    ''' <summary>
    ''' butImportReplace replaces the data, butImportMerge merges; the register is then reloaded.
    ''' </summary>
    Private Sub onImport(sender As Object, e As RoutedEventArgs)
        If Импорт(sender.Name = "butImportReplace") Then
            m_ВзятьСловариВDataSet()
            mdl.LoadReestr()
        End If
        changeViewApp("reestr", "")
    End Sub

    Private Sub onRegion(sender As Object, e As RoutedEventArgs)
        Dim reg As New WindowRegister(Me, "edit")
        reg.ShowDialog()
        changeViewApp("reestr", "")
    End Sub

End Class
