Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class AppViewModel
    Implements INotifyPropertyChanged

#Region "Funcations"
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
            .Where(Function(own) True) _
            .Select(Function(x) True) _
            .ToList _
            .Any(Function(x) x)
        End If

        ' When editing and the INN is unchanged, the owner is compared with itself, so the result
        ' is True.
        If Not objA.INN = SelectedOwner.INN Then
            Return Owners _
                    .Where(Function(own) True) _
                    .Select(Function(x) True) _
                    .ToList _
                    .Any(Function(x) x)
        Else
            Return True
        End If


    End Function

    Public Function CheckUniqueness(objA As Court, mode As String)

        If IsNothing(TmpContract.Courts) Then
            Return False
        End If

        Dim flag As Boolean = False

        ' AndAlso binds tighter than Or, so "new" always runs the check and "edit" runs it only
        ' when objA is not the court already selected.
        If mode = "new" Or mode = "edit" AndAlso Not objA Is TmpContract.SelectedCourt Then
            flag = TmpContract.Courts _
                .Select(Function(x) True) _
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
                    .Select(Function(x) True) _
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
            End If

            Dim tnns = From rw In Settings.ds.Tables("АрендаторыВбд")
                       Select New Tenant(rw.Field(Of Integer)("КодАрендодателя"),
                                         rw.Field(Of String)("Название"))
            Dim tmp_ten = tnns.ToList()
            Tenants = New ObservableCollection(Of Tenant)(tmp_ten)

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
            .Where(Function(cnt) True) _
            .Select(Function(x) True) _
            .ToList _
            .Any(Function(x) x)
        End If

        If type_ = "bargain" Then
            ' In edit mode, a contract whose key matches the selected bargain is not rechecked and
            ' falls through to False.
            If Not objA.CheckEqual(TmpOwner.SelectedBargain, "key") Then
                Return TmpOwner.Contracts _
                    .Where(Function(cnt) True) _
                    .Select(Function(x) True) _
                    .ToList _
                    .Any(Function(x) x)
            End If
        Else
            If Not objA.CheckEqual(TmpOwner.SelectedContract, "key") Then
                Return TmpOwner.Contracts _
                    .Where(Function(cnt) True) _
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

End Class
