''' <summary>
''' An entry of Settings.__History. Nothing reads its members yet, so it has none.
''' </summary>
Public Class History
End Class
