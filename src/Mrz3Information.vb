' Holds the fields of a three-line machine-readable zone, its check digits and checksum verdict,
' plus screening hits and risk elements.
Imports System.Collections.Generic

Public Class Mrz3Information
    Public Type As String
    Public Name As String
    Public ForeName As String
    Public DocumentNumber As String

    Public DateOfBirth As Date
    Public DateOfExpiry As Date

    Public Nationality As String
    Public IssuingCountry As String
    Public Sex As String

    Public CheckDigitLine1Position15 As Integer

    Public CheckDigitLine2Position7 As Integer
    Public CheckDigitLine2Position15 As Integer
    Public CheckDigitLine2Position30 As Integer

    Public CheckSumsAreCorrect As Boolean

    Public PersonHasHits As Boolean
    Public HitsOnLists As List(Of Hit)
    Public RiskElements As New List(Of RiskElement)
End Class
