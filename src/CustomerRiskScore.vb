' Groups person and card risk scores with mismatch and AML results.
Imports System.Collections.Generic

Public Class CustomerRiskScore
    Public Person As PersonRiskScore
    Public CardInformation As CardRiskScore

    Public CustomerNameMayDifferFromCardholderName As Boolean

    Public ScoreCountryMismatch As Integer
    Public ScoreNameMismatch As Integer

    Public ScoreAml As Integer
    Public RiskAml As String

    ''' <summary>
    ''' Starts as an empty list rather than Nothing.
    ''' </summary>
    Public RiskElements As New List(Of RiskElement)
End Class
