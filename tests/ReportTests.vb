Imports System.IO
Imports System.Text
Imports ClosedXML.Excel

''' <summary>
''' Shares the single fixture of the "Site" collection with ScreeningTests, so these reports are
''' built from the same seeded lists database and the same running server.
''' </summary>
<Collection("Site")>
Public Class ReportTests
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Latin1 maps each byte to exactly one character, so the binary PDF survives as a searchable
    ''' string. The assertions look for parenthesised strings because PDF text operators wrap
    ''' literal text that way, so they only pass when page text is stored uncompressed.
    ''' </summary>
    Private Shared Function pdfText(base64 As String) As String
        Dim pdf As String = Encoding.Latin1.GetString(Convert.FromBase64String(base64))
        Assert.StartsWith("%PDF-", pdf)
        Return pdf
    End Function

    ''' <summary>
    ''' Opens the base64 xlsx carried in the root element's value with ClosedXML. nom is escaped
    ''' because company names contain spaces, and isPerson is written as True or False by string
    ''' interpolation.
    ''' </summary>
    Private Function excel(nom As String, isPerson As Boolean, language As String) As XLWorkbook
        Dim document As XElement = site.Get($"CreateNameCheckReportInExcel?nom={Uri.EscapeDataString(nom)}&prenom=JEAN&isPerson={isPerson}&probabilite=80&datefrom=2000-01-01&language={language}&code=test")
        Return New XLWorkbook(New MemoryStream(Convert.FromBase64String(document.Value)))
    End Function

    <Fact>
    Public Sub CreateNameCheckReportInPDFListsTheInputAndTheHits()
        Dim pdf As String = pdfText(site.Get("CreateNameCheckReportInPDF?nom=DUPONT&prenom=JEAN&passport=12AB34567&isPerson=true&probabilite=80&datefrom=2000-01-01&language=FR&code=test").Value)
        Assert.Contains("(Rapport de contrôle des noms)", pdf)
        Assert.Contains("(Nom: DUPONT)", pdf)
        Assert.Contains("(NumeroPassport: 12AB34567)", pdf)
        ' Each hit row is one string joined with " | ", so the sanctions row and the PEP row are
        ' matched on their leading columns only.
        Assert.Contains("(1 | DUPONT | JEAN | DUPONT | JEAN | -1 | Fraud | OFAC", pdf)
        Assert.Contains("(2 | DUPONT | JEAN | DUPONT | JEAN | FR | 1960 | Mayor", pdf)
    End Sub

    <Fact>
    Public Sub CheckNameWithDocumentAttachesThePdfInTheLanguage()
        Dim result As XElement = site.Get("CheckNameWithDocument?nom=MERKEL&prenom=ANGELA&passport=C01X00T47&isPerson=true&probabilite=80&dateFrom=2000-01-01&language=DE&code=test")
        Assert.Equal({"Peps"}, result.Values("HitType"))
        Dim pdf As String = pdfText(result.Values("PdfDocument").Single())
        Assert.Contains("(Namensprüfungsbericht)", pdf)
        Assert.Contains("| Chancellor |", pdf)
        ' With an empty passport and an empty language, the PdfDocument element is still present
        ' but empty, so Single succeeds and the emptiness is asserted.
        Assert.Empty(site.Get("CheckNameWithDocument?nom=MERKEL&prenom=ANGELA&passport=&isPerson=true&probabilite=80&dateFrom=2000-01-01&language=&code=test").Values("PdfDocument").Single())
    End Sub

    <Fact>
    Public Sub UnknownLanguageFailsTheReport()
        ' An unsupported language code gives a fault instead of a PDF, and the test only requires
        ' the fault reason to mention 'Nom' in quotes.
        Assert.Contains("'Nom'", site.Get("CreateNameCheckReportInPDF?nom=DUPONT&prenom=JEAN&passport=1&isPerson=true&probabilite=80&datefrom=2000-01-01&language=IT&code=test").FaultReason())
    End Sub

    <Fact>
    Public Sub CreateNameCheckReportInExcelFillsThePersonTemplate()
        Using classeur As XLWorkbook = excel("DUPONT", True, "EN")
            Dim donnees As IXLWorksheet = classeur.Worksheet("InputData")
            Assert.Equal("Name", donnees.Cell(9, 1).GetString())
            Assert.Equal("DUPONT", donnees.Cell(9, 2).GetString())
            Assert.Equal({1, 1, 0}, {donnees.Cell(18, 2).GetValue(Of Integer)(), donnees.Cell(19, 2).GetValue(Of Integer)(), donnees.Cell(20, 2).GetValue(Of Integer)()})
            Assert.Equal("OFAC", classeur.Worksheet("Sanction").Cell(2, 5).GetString())
            Assert.Equal("Mayor", classeur.Worksheet("Pep").Cell(2, 5).GetString())
            Assert.Equal("Jean Dupont charged with fraud", classeur.Worksheet("News").Cell(2, 1).GetString())
            Assert.Equal("https://courts.example.com/dupont", classeur.Worksheet("NegativeArticles").Cell(2, 1).GetHyperlink().ExternalAddress.ToString())
        End Using
        ' Once the workbook has been returned, App_Data must hold no xlsx whose name has four
        ' hyphens, which is the shape of a default-formatted Guid.
        Assert.Empty(Directory.GetFiles(Path.Combine(site.Folder, "App_Data"), "*-*-*-*-*.xlsx"))
    End Sub

    <Fact>
    Public Sub CreateNameCheckReportInExcelFillsTheCompanyTemplate()
        Using classeur As XLWorkbook = excel("ACME TRADING", False, "DE")
            Dim donnees As IXLWorksheet = classeur.Worksheet("InputData")
            Assert.Equal("Firmenname", donnees.Cell(9, 1).GetString())
            Assert.Equal("ACME TRADING", donnees.Cell(9, 2).GetString())
            ' The company template is checked at row 17, while the person template's three values
            ' sit in rows 18 to 20.
            Assert.Equal(1, donnees.Cell(17, 2).GetValue(Of Integer)())
            Assert.Equal({"ACME TRADING", "OFAC"}, {classeur.Worksheet("Sanction").Cell(2, 2).GetString(), classeur.Worksheet("Sanction").Cell(2, 4).GetString()})
        End Using
    End Sub
End Class
