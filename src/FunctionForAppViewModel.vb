''' <summary>
''' Compares pairs of Court, Violation or Owner records field by field and returns True when they
''' match. WereChanges returns True when date, number, name and note are all equal, so True means
''' nothing differs. CheckUnique and the Violation overload compare only date and number. The Owner
''' overload compares only INN when param is exactly "only keys", and otherwise uses the Owner =
''' operator.
''' </summary>
Module FunctionForAppViewModel

    Public Function WereChanges(ByVal objA As Court, ByVal objB As Court) As Boolean
        If objA.DateC = objB.DateC AndAlso objA.NumberC = objB.NumberC AndAlso objA.NameC = objB.NameC AndAlso objA.NoteC = objB.NoteC Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function CheckUnique(ByVal objA As Court, ByVal objB As Court) As Boolean
        If objA.DateC = objB.DateC AndAlso objA.NumberC = objB.NumberC Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Uniqueness(ByVal objA As Violation, ByVal objB As Violation) As Boolean
        If objA.DateP = objB.DateP AndAlso objA.NumberP = objB.NumberP Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Uniqueness(ByVal objA As Owner, ByVal objB As Owner, ByVal param As String) As Boolean
        If param = "only keys" Then
            If objA.INN = objB.INN Then
                Return True
            Else
                Return False
            End If
        Else
            If objA = objB Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Module
