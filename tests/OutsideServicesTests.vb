''' <summary>
''' Drives the namecheck site end to end through the SiteFixture shared by the "Site" collection:
''' each test sends one GET query for a service operation and reads the XML answer with the Answers
''' extensions. The expected values depend on the data served by the outside-services listener.
''' Scores add up across operations, so the score a card gets in one test reappears inside the
''' customer totals of another. Faults are read through FaultReason, which gives the exception
''' message that NamecheckErrorHandler puts into the fault. InternalWebserviceTests runs against its
''' own InternalSiteFixture and checks the operations that site refuses.
''' </summary>
<Collection("Site")>
Public Class OutsideServicesTests
    Private ReadOnly site As SiteFixture

    ''' <summary>
    ''' xUnit builds one SiteFixture for the whole "Site" collection and passes that same instance
    ''' to each test class of the collection.
    ''' </summary>
    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>
    ''' The holder SMITH JOHN, probability 80 and code are fixed, so across the card tests only the
    ''' card number varies.
    ''' </summary>
    Private Function checkCard(cardNumber As String) As XElement
        Return site.Get($"CheckCard?HolderName=SMITH&HolderForename=JOHN&CardNumber={cardNumber}&probability=80&code=test")
    End Function

    ''' <summary>
    ''' The customer DUPONT JEAN lives in fr with CH as neutral country, and
    ''' CustomerNameMayDifferFromCardholderName is false. The cardholder and card passed in decide
    ''' whether a name or country mismatch is scored.
    ''' </summary>
    Private Function checkCustomer(cardHolderName As String, cardHolderForename As String, cardNumber As String) As XElement
        Return site.Get("CheckCustomer?customername=DUPONT&customerforename=JEAN&residenceCountry=fr&neutralCountry=CH" &
                        $"&cardholdername={cardHolderName}&cardholderforename={cardHolderForename}&CustomerNameMayDifferFromCardholderName=false&cardNumber={cardNumber}&probability=80&code=test")
    End Function

    Private Function checkPerson(residenceCountry As String, neutralCountry As String) As XElement
        Return site.Get($"CheckPerson?name=DUPONT&forename=JEAN&residenceCountry={residenceCountry}&neutralCountry={neutralCountry}&probability=80&code=test")
    End Function

    ''' <summary>
    ''' Builds a picture of 60 consecutive byte values starting at premier, so picture(30) holds
    ''' bytes 30 to 89. premier must stay at or below 196, or CByte overflows. The Base64 text is
    ''' escaped because its + / and = would otherwise be altered in the query string.
    ''' </summary>
    Private Shared Function picture(premier As Integer) As String
        Return Uri.EscapeDataString(Convert.ToBase64String(Enumerable.Range(premier, 60).Select(Function(i) CByte(i)).ToArray()))
    End Function

    <Fact>
    Public Sub CheckCardScoresTheCardAndScreensTheHolder()
        Dim card As XElement = site.Get("CheckCard?HolderName=DUPONT&HolderForename=JEAN&CardNumber=4970123456789012&probability=80&code=test")
        Assert.Equal({"BANKING", "FR", "NO", "BANQUE EXEMPLE"}, {card.Values("IssuerIndustry")(0), card.Values("CardCountry")(0), card.Values("IsPrepaid")(0), card.Values("IssuerName")(0)})
        ' A ScoreAml of 0 gives risk L, while the prepaid card's 7 in the next test gives H.
        Assert.Equal({"0", "L", "true"}, {card.Values("ScoreAml")(0), card.Values("RiskAml")(0), card.Values("CardHolderHasHits")(0)})
    End Sub

    <Fact>
    Public Sub CardRiskScoresFollowIssuerCountryAndPrepaid()
        Dim prepaid As XElement = checkCard("5355001234567890")
        ' ScoreAml is the sum of the part scores: 2 + 5 + 0 = 7.
        Assert.Equal({"2", "5", "0", "7", "H"}, {"ScoreCardCountry", "ScoreIsPrepaid", "ScoreIssuerIndustry", "ScoreAml", "RiskAml"}.Select(Function(n) prepaid.Values(n)(0)))
        Dim nonBanking As XElement = checkCard("371400000000000")
        Assert.Equal({"NON-BANKING", "UNKNOWN"}, {nonBanking.Values("IssuerIndustry")(0), nonBanking.Values("IsPrepaid")(0)})
        ' Here the sum is 5 + 2 + 3 = 10. An UNKNOWN prepaid status scores 2, less than the 5 of a
        ' prepaid card.
        Assert.Equal({"5", "2", "3", "10"}, {"ScoreCardCountry", "ScoreIsPrepaid", "ScoreIssuerIndustry", "ScoreAml"}.Select(Function(n) nonBanking.Values(n)(0)))
    End Sub

    <Fact>
    Public Sub CardErrorsAreReported()
        ' A five-digit number fails the length rule, and the fault carries that exception's
        ' message word for word.
        Assert.Equal("Card number needs to have at least 6 digits", checkCard("49701").FaultReason())
        Assert.Equal("Service unavailable", checkCard("6011000000000000").FaultReason())
    End Sub

    <Fact>
    Public Sub CheckCustomerAddsNameAndCountryMismatches()
        ' Only direct children are read, because Values would also gather same-named elements
        ' nested deeper in the answer. 15 is the card's own 7 from the prepaid test, plus 5 for
        ' the name mismatch, plus 3 for the country mismatch.
        Dim customer As XElement = checkCustomer("SMITH", "JOHN", "5355001234567890")
        Assert.Equal({"5", "3", "15", "H"}, {"ScoreNameMismatch", "ScoreCountryMismatch", "ScoreAml", "RiskAml"}.Select(Function(n) customer.Elements().Single(Function(e) e.Name.LocalName = n).Value))
    End Sub

    <Fact>
    Public Sub CustomerMatchingTheCardHasNoMismatch()
        ' The first test shows this card is FR, and its holder is the customer, so 0 + 0 + 0 keeps
        ' the risk at L.
        Dim customer As XElement = checkCustomer("DUPONT", "JEAN", "4970123456789012")
        Assert.Equal({"0", "0", "0", "L"}, {"ScoreNameMismatch", "ScoreCountryMismatch", "ScoreAml", "RiskAml"}.Select(Function(n) customer.Elements().Single(Function(e) e.Name.LocalName = n).Value))
    End Sub

    <Fact>
    Public Sub CheckPersonRatesTheResidenceAndScreensTheName()
        Dim person As XElement = checkPerson("ir", "CH")
        ' Residence ir alone scores 5, which is already rated H.
        Assert.Equal({"5", "H", "true"}, {person.Values("ScoreAml").Last(), person.Values("RiskAml").Last(), person.Values("PersonHasHits").Single()})
    End Sub

    <Fact>
    Public Sub NeutralCountryIsNotRated()
        ' The residence equals the neutral country written in the other case, so the test expects
        ' that comparison to ignore case and the score to stay 0.
        Dim person As XElement = checkPerson("ir", "IR")
        Assert.Equal({"0", "L"}, {person.Values("ScoreAml").Last(), person.Values("RiskAml").Last()})
    End Sub

    <Fact>
    Public Sub CheckPersonExtendedCollectsJobAndNegativeArticlesAndNews()
        Dim person As XElement = site.Get("CheckPersonExtended?name=DUPONT&forename=JEAN&residenceCountry=FR&neutralCountry=FR&jobPosition=Director&jobCompany=Bank&probability=80&code=test")
        ' Address is read only under the named list element, because the job, negative-article and
        ' news lists all use that element name.
        Dim article = Function(liste As String) person.Elements().Single(Function(e) e.Name.LocalName = liste).Values("Address")
        Assert.Equal({"https://bank.example.com/team/dupont"}, article("JobArticles"))
        Assert.Equal({"https://courts.example.com/dupont"}, article("NegativeArticles"))
        Assert.Equal({"https://news.example.com/dupont-fraud"}, article("NegativeNews"))
        Assert.Contains("PersonHasNegativeNews", person.Values("RiskName"))
        Assert.DoesNotContain("PersonHasNoRelatedJobArticles", person.Values("RiskName"))
    End Sub

    <Fact>
    Public Sub CheckCompanyScreensTheCompaniesFound()
        ' The %20 sends the two-word name ACME TRADING as a single query value.
        Dim company As XElement = site.Get("CheckCompany?name=ACME%20TRADING&residenceCountry=FR&neutralCountry=CH&probability=80&code=test")
        Assert.Equal({"552100554", "812345678"}, company.Values("LegalIdentifier"))
        Assert.Equal({"ACME IMPORT"}, company.Values("string"))
        Assert.Equal({"true", "true", "true"}, company.Values("CompanyHasHits"))
        Assert.Equal("L", company.Values("RiskAml").Last())
    End Sub

    <Fact>
    Public Sub GetNewsLeavesOutExcludedSites()
        Dim news As XElement = site.Get("GetNews?nom=DUPONT&prenom=JEAN&langue=EN&codenews=test")
        Assert.Equal({"https://news.example.com/dupont-fraud", "https://local.example.org/dupont-bakery"}, news.Values("Address"))
        Assert.Equal({"Example News", "Local Paper"}, news.Values("Publisher"))
        ' A name with no news comes back as a fault instead of an empty list.
        Assert.Equal("Service unavailable", site.Get("GetNews?nom=MARTIN&prenom=PAUL&langue=EN&codenews=test").FaultReason())
    End Sub

    <Fact>
    Public Sub GetNegativeArticlesKeepsOneOfEachAddressOutsideExcludedSites()
        Dim articles As XElement = site.Get("GetNegativeArticles?nom=DUPONT&prenom=JEAN&langue=EN&codenews=test")
        Assert.Equal({"https://courts.example.com/dupont"}, articles.Values("Address"))
        Assert.Equal({"NEGATIVE"}, articles.Values("Tag"))
        Assert.Equal("Service unavailable", site.Get("GetNegativeArticles?nom=MARTIN&prenom=PAUL&langue=EN&codenews=test").FaultReason())
    End Sub

    <Fact>
    Public Sub CheckNameExtendedWithNegativeArticlesGivesHitsAndArticles()
        Dim information As XElement = site.Get("CheckNameExtendedWithNegativeArticles?name=DUPONT&forename=JEAN&isPerson=true&dateFrom=2000-01-01&ProbabilityForSanctionsList=80&ProbabilityForPepList=80&ProbabilityForInterpolList=80&CountryRestrictionForPepList=*&CountryRestrictionForInterpolList=*&code=test")
        ' At probability 80, both the sanctions list and the PEP list give a hit.
        Assert.Equal({"Sanction", "Peps"}, information.Values("HitType"))
        Assert.Equal({"https://courts.example.com/dupont"}, information.Values("Address"))
    End Sub

    <Fact>
    Public Sub CheckFullNameExtendedWithNegativeArticlesSkipsListsAbove100()
        Dim information As XElement = site.Get("CheckFullNameExtendedWithNegativeArticles?fullname=JEAN%20DUPONT&dateFrom=2000-01-01&ProbabilityForSanctionsList=80&ProbabilityForPepList=101&ProbabilityForInterpolList=80&CountryRestrictionForPepList=*&CountryRestrictionForInterpolList=*&code=test")
        ' Raising the PEP probability to 101 leaves only the sanctions hit, while the negative
        ' article is still returned.
        Assert.Equal({"Sanction"}, information.Values("HitType"))
        Assert.Equal({"https://courts.example.com/dupont"}, information.Values("Address"))
    End Sub

    <Fact>
    Public Sub GetTransliteratedNameWritesCyrillicInLatinLetters()
        ' Each of the six letters of Иванов is Cyrillic and maps to I, v, a, n, o, v, giving
        ' Ivanov. The listener's score is 6 / 6 = 1, which the answer reports as 100.
        Dim translation As XElement = site.Get("GetTransliteratedName?nom=" & Uri.EscapeDataString("Иванов") & "&code=test")
        Assert.Equal({"Ivanov", "ru", "100"}, {translation.Values("OutputName").Single(), translation.Values("DetectedLanguage").Single(), translation.Values("DetectionScore").Single()})
    End Sub

    <Fact>
    Public Sub CheckIdPictureComparesTheFaces()
        Dim same As XElement = site.Get($"CheckIdPicture?IdCardPicture={picture(30)}&PersonPicture={picture(30)}&code=test")
        ' The same 60 bytes give the same face id twice, so the faces compare as identical and the
        ' confidence of 1 is reported as 100.
        Assert.Equal({"true", "100"}, {same.Values("IsSamePerson").Single(), same.Values("ConfidenceLevel").Single()})
        Assert.Equal(same.Values("PictureID")(0), same.Values("PictureID")(1))
        ' Bytes 60 to 119 form another picture, hence another face id and no match.
        Assert.Equal("false", site.Get($"CheckIdPicture?IdCardPicture={picture(30)}&PersonPicture={picture(60)}&code=test").Values("IsSamePerson").Single())
    End Sub
End Class

Public Class InternalWebserviceTests
    Implements IClassFixture(Of InternalSiteFixture)
    Private ReadOnly site As SiteFixture

    ''' <summary>
    ''' IClassFixture builds one InternalSiteFixture for this class's tests, separate from the
    ''' fixture of the "Site" collection.
    ''' </summary>
    Public Sub New(site As InternalSiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub OnPremiseSiteRefusesTheNewsOperations()
        ' The refusal texts differ, since GetNegativeArticles's message omits the word namecheck,
        ' so each text is asserted exactly.
        Assert.Equal("Not available in the on premise namecheck solution", site.Get("GetNews?nom=DUPONT&prenom=JEAN&langue=EN&codenews=test").FaultReason())
        Assert.Equal("Not available in the on premise solution", site.Get("GetNegativeArticles?nom=DUPONT&prenom=JEAN&langue=EN&codenews=test").FaultReason())
        Assert.Equal("Not available in the on premise namecheck solution", site.Get("GetTransliteratedName?nom=Ivanov&code=test").FaultReason())
    End Sub
End Class
