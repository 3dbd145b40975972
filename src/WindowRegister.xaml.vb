' Lets the user pick a region from the dictionary table in the shared dataset ds, then rewrites
' the Вход and Арендодатели tables for that choice on save. The constructor binds CmbSubj to that
' table's default view. onSave clears data with m_ClearAllData, writes new rows over the shared
' OleDb connection, reloads inputs and dictionaries, refreshes parentMe.mdl when it exists, and
' calls __removeStranger. The connection opens on demand and is closed in Finally.
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class WindowRegister

    Public parentMe As WindowMain
    ''' <summary>
    ''' Any value other than "new" makes onSave ask for confirmation before wiping data.
    ''' </summary>
    Public mode As String = "new"

    Public Sub New(ByRef parentMe_ As WindowMain, ByVal mode_ As String)
        Try
            Me.Title = Settings.appTitle & " " & Settings.appVersion
            parentMe = parentMe_
            mode = mode_
            ' Добавьте все инициализирующие действия после вызова InitializeComponent().
            InitializeComponent()
            'Компоненты
            If ds.Tables.Contains("_СловарьСубъектовРФ") Then
                ' Index 0 preselects the first dictionary row, so saving without picking uses it.
                CmbSubj.DataContext = ds.Tables("_СловарьСубъектовРФ").DefaultView
                CmbSubj.SelectedIndex = 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        End Try
    End Sub

    Private Sub onSave(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try


            Dim currenMsg As Boolean = False
            If mode <> "new" Then
                currenMsg = MessageBox.Show("Хотите изменить настройки?" & vbNewLine & "Все данные будут удалены.",
                                             "Выбор субъекта", MessageBoxButton.YesNo, MessageBoxImage.Question) _
                                             = MessageBoxResult.Yes

            Else
                ' In "new" mode the save goes ahead without asking.
                currenMsg = True
            End If

            If currenMsg Then
                m_ClearAllData()
                If connect.State <> ConnectionState.Open Then connect.Open()
                Dim cmd As New OleDbCommand
                cmd.Connection = connect
                ' SelectedItem(0) is the first column of the chosen row, used as the region code.
                ' An empty code skips the inserts, but the reload below still runs.
                If CmbSubj.SelectedItem(0).ToString <> "" Then
                    cmd.CommandText = "DELETE FROM Вход"
                    cmd.ExecuteNonQuery()
                    ' The region code fills the positional ? placeholder, while the current year
                    ' and a fixed date literal are formatted straight into the SQL text.
                    cmd.CommandText = String.Format("INSERT INTO Вход VALUES (?,'{0}', {1});", Date.Today.Year, "#01/01/1940#")
                    cmd.Parameters.AddWithValue("@КодСубъекта", CmbSubj.SelectedItem(0).ToString)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    ' lstResult(0) below assumes the selected code matches at least one dictionary
                    ' row.
                    Dim _Query = From row In ds.Tables("_СловарьСубъектовРФ") Where row.Field(Of String)("КодСубъектаРФ") = CmbSubj.SelectedItem(0).ToString
                    Dim lstResult As List(Of String) = _Query.Select(Function(row) row.Field(Of String)("НаименованиеПолноеОИВ")).ToList
                    Dim name_arendodat As String = lstResult(0)
                    cmd.CommandText = "INSERT INTO Арендодатели(КодАрендодателя, КодСубъекта, Название) VALUES (0, ?, ?);"
                    cmd.Parameters.AddWithValue("@КодСубъекта", CmbSubj.SelectedItem(0).ToString)
                    ' A Nothing name is stored as an empty string.
                    cmd.Parameters.AddWithValue("@Название", If(name_arendodat, ""))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    Me.Close()
                End If
                ' Me.Close does not end this method, so the reload still runs after the window
                ' closes.
                m_ВзятьВходныеДанные()
                m_ВзятьСловариВDataSet()
                If Not IsNothing(parentMe.mdl) Then
                    parentMe.mdl.Clear()
                    parentMe.mdl.UpdateTenants("")
                    parentMe.mdl.LoadMarketPlaces()
                    parentMe.mdl.LoadBranches()
                End If
                __removeStranger() ' очистка лишних данных
            Else
                Me.Close()
            End If


        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Sub

End Class
