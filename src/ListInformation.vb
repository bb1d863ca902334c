''' <summary>
''' Names a list and keeps its last update as text.
''' </summary>
Public Class ListInformation
    Public ListName As String
    Public LastUpdate As String
End Class
