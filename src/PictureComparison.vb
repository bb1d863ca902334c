''' <summary>
''' Pairs the details of two pictures with a same-person verdict and a confidence level.
''' </summary>
Public Class PictureComparison
    Public IdCardPicture As PictureInformation
    Public PersonPicture As PictureInformation

    Public IsSamePerson As Boolean
    Public ConfidenceLevel As Double
End Class
