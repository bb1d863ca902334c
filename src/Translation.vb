''' <summary>
''' Pairs an input name and an output name with a detected language and its score.
''' </summary>
Public Class Translation
    Public InputName As String
    Public OutputName As String
    Public DetectedLanguage As String
    Public DetectionScore As Integer
End Class
