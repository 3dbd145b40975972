''' <summary>
''' A branch named by a contract (НазваниеФилиала, АдресФилиала of Договоры).
''' </summary>
Public Class Branch

    Public Property Name As String
    Public Property Address As String

    Sub New(ByVal name_ As String, ByVal address_ As String)
        Name = name_
        Address = address_
    End Sub

End Class
