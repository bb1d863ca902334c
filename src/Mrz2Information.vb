' Holds the fields of a two-line machine-readable zone, its check digits and checksum verdict,
' plus screening hits and risk elements.
Imports System.Collections.Generic

Public Class Mrz2Information
    Public Type As String
    Public Name As String
    Public ForeName As String
    Public DocumentNumber As String

    Public DateOfBirth As Date
    Public DateOfExpiry As Date

    Public Nationality As String
    Public IssuingCountry As String
    Public Sex As String

    Public CheckDigitLine2Position10 As Integer
    Public CheckDigitLine2Position20 As Integer
    Public CheckDigitLine2Position28 As Integer
    ''' <summary>
    ''' This check digit is kept as a String, unlike the others, so it can hold a non-digit
    ''' character.
    ''' </summary>
    Public CheckDigitLine2Position43 As String
    Public CheckDigitLine2Position44 As Integer

    Public CheckSumsAreCorrect As Boolean

    Public PersonHasHits As Boolean
    Public HitsOnLists As List(Of Hit)
    Public RiskElements As New List(Of RiskElement)
End Class
