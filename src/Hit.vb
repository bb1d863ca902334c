''' <summary>
''' Describes one match found on a list, with its name, reason, list identity, score and status
''' flags.
''' </summary>
Public Class Hit
    Public Property Name() As String
    Public Property Forename() As String
    Public ReadOnly Property CompleteName() As String
        Get
            ' Joins the two parts with a space and then trims. Name "Doe" with an empty Forename
            ' gives "Doe", and two Nothing parts give an empty string.
            Return (Me.Name & " " & Me.Forename).Trim()
        End Get
    End Property

    Public Property Reason() As String
    Public Property Nationality() As String
    Public Property BirthDate() As String
    Public Property HitType() As String
    Public Property ListNumber() As Integer
    Public Property ListName() As String
    Public Property Score() As Integer
    Public Property LastUpdateDate() As Date
    Public Property IsPerson() As Boolean
    Public Property IsActive() As Boolean
End Class
