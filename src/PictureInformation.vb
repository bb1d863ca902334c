''' <summary>
''' Describes one picture by its ID, age, fear level, gender and quality.
''' </summary>
Public Class PictureInformation
    Public PictureID As String
    Public Age As Double
    Public FearLevel As Double
    Public Gender As String
    Public PictureQuality As Double
End Class
