' Holds a company's descriptive details, beneficial owners, AML score and risk elements as public
' fields for callers to fill.
Imports System.Collections.Generic

Public Class CompanyInformation
    Public Name As String
    Public LegalIdentifier As String

    Public Nationality As String
    Public IncorporationDate As String
    Public CompanyType As String
    Public InformationUrl As String
    Public PreviousNames As New List(Of String)
    Public Address As String

    Public KnownBeneficialOwners As New List(Of String)

    Public CompanyHasHits As Boolean
    Public ScoreAml As Integer
    Public RiskAml As String
    Public RiskElements As New List(Of RiskElement)

    ''' <summary>
    ''' Unlike the other lists here, this one starts as Nothing, not as an empty list.
    ''' </summary>
    Public HitsOnLists As List(Of Hit)
End Class
