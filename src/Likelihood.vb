''' <summary>
''' Pairs a Liste and Numero with a probability and a person flag.
''' </summary>
Public Class Likelihood
    Public Property Liste() As String
    Public Property Numero() As Integer
    Public Property Probability() As Double
    Public Property IsPerson() As Boolean
End Class
