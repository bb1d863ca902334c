''' <summary>
''' Exercises the screening web operations over HTTP and checks the XML each one returns.
''' SiteCollection binds the "Site" collection name to one SiteFixture, so ScreeningTests and
''' ReportTests share a single copied site, lists database and server process for the whole run.
''' Each test builds a query string, sends it through the fixture's Get, and asserts on the returned
''' elements or on a fault's reason. The expected names, scores and list names therefore come from
''' the seeded lists. ProductionTests and CultureTests take their own fixture classes, and each of
''' these starts a separate site with a different configuration or locale.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

<Collection("Site")>
Public Class ScreeningTests
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' A valid two-line passport zone used by both MRZ tests; MrzErrorsAreReported changes one of
    ''' its check digits to force a checksum failure.
    ''' </summary>
    Private Const Mrz2Line1 As String = "P<FRADUPONT<<JEAN<<<<<<<<<<<<<<<<<<<<<<<<<<<"
    Private Const Mrz2Line2 As String = "12AB345673FRA6005018M3001019<<<<<<<<<<<<<<<4"

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>
    ''' nom and prenom are escaped so that spaces and Cyrillic letters survive the URL. dateFrom
    ''' goes in unescaped, so a malformed value such as abc reaches the server as written.
    ''' </summary>
    Private Function checkName(nom As String, prenom As String, isPerson As Boolean, dateFrom As String, probabilite As Integer) As XElement
        Return site.Get($"CheckName?nom={Uri.EscapeDataString(nom)}&prenom={Uri.EscapeDataString(prenom)}&isPerson={isPerson}&dateFrom={dateFrom}&probabilite={probabilite}&code=test")
    End Function

    ''' <summary>
    ''' listes takes list names separated by semicolons, such as UN;EU. prenom is not escaped, so
    ''' callers pass plain letters or an empty string.
    ''' </summary>
    Private Function sanctionsOnList(nom As String, prenom As String, isPerson As Boolean, listes As String) As XElement
        Return site.Get($"CheckNameOnSanctionsList?nom={Uri.EscapeDataString(nom)}&prenom={prenom}&isPerson={isPerson}&dateFrom=2000-01-01&probabilite=80&listes={listes}&code=test")
    End Function

    ''' <summary>
    ''' Only the PEP country restriction varies, and the Interpol restriction stays at *. Passing *
    ''' for PEP keeps every hit, as CheckNameExtendedSearchesEveryList shows.
    ''' </summary>
    Private Function checkNameExtended(countryRestrictionForPepList As String) As XElement
        Return site.Get("CheckNameExtended?name=DUPONT&forename=JEAN&isPerson=true&dateFrom=2000-01-01&ProbabilityForSanctionsList=80&ProbabilityForPepList=80&ProbabilityForInterpolList=80" &
                        $"&CountryRestrictionForPepList={countryRestrictionForPepList}&CountryRestrictionForInterpolList=*&code=test")
    End Function

    <Fact>
    Public Sub IsServerUpNamesTheMachine()
        ' The answer equals this process's machine name only because the fixture runs the site on
        ' the same machine.
        Assert.Equal(Environment.MachineName, site.Get("IsServerUp").Value)
    End Sub

    <Fact>
    Public Sub GetCountryRiskRatesKnownAndUnknownCountries()
        ' A lower-case code is rated like its upper-case form, and a code with no rating gives the
        ' text UNKNOWN instead of a fault.
        Assert.Equal("L", site.Get("GetCountryRisk?CountryCode=fr").Value)
        Assert.Equal("M", site.Get("GetCountryRisk?CountryCode=TR").Value)
        Assert.Equal("H", site.Get("GetCountryRisk?CountryCode=IR").Value)
        Assert.Equal("UNKNOWN", site.Get("GetCountryRisk?CountryCode=XX").Value)
    End Sub

    <Fact>
    Public Sub GetSubscribedListsGivesEachListWithItsLastUpdate()
        Dim listes As XElement = site.Get("GetSubscribedLists?code=test")
        Assert.Equal({"EU", "OFAC", "UN", "PEPS", "Interpol"}, listes.Values("ListName"))
        Assert.Equal("2024-02-01", listes.Values("LastUpdate")(1))
    End Sub

    <Fact>
    Public Sub CheckNameFindsThePersonOnSanctionsAndPepLists()
        Dim hits As XElement = checkName("DUPONT", "JEAN", True, "2000-01-01", 80)
        Assert.Equal({"Sanction", "Peps"}, hits.Values("HitType"))
        Assert.Equal({"OFAC", "Peps"}, hits.Values("ListName"))
        Assert.Equal({"100", "100"}, hits.Values("Score"))
        Assert.Equal({"ACME TRADING"}, site.Get("CheckName?nom=ACME%20TRADING&isPerson=false&dateFrom=2000-01-01&probabilite=80&code=test").Values("Name"))
    End Sub

    <Fact>
    Public Sub CheckNameOnSanctionsListSearchesOnlySanctions()
        Dim hits As XElement = sanctionsOnList("DUPONT", "JEAN", True, "OFAC")
        Assert.Equal({"Sanction"}, hits.Values("HitType"))
        Assert.Equal({"Fraud"}, hits.Values("Reason"))
    End Sub

    <Fact>
    Public Sub SanctionsListRestrictionAppliesToPersonsAndCompanies()
        ' Restricting to UN;EU leaves out the OFAC entry that the unrestricted search finds, so no
        ' Hit element comes back; the same restriction applies to companies.
        Assert.Empty(sanctionsOnList("DUPONT", "JEAN", True, "UN;EU").Values("Hit"))
        Assert.Equal({"ACME TRADING"}, sanctionsOnList("ACME TRADING", "", False, "OFAC").Values("Name"))
        Assert.Empty(sanctionsOnList("ACME TRADING", "", False, "EU").Values("Hit"))
    End Sub

    <Fact>
    Public Sub CheckNameOnPepListFindsThePep()
        Dim hits As XElement = site.Get("CheckNameOnPepList?nom=MERKEL&prenom=ANGELA&isPerson=true&dateFrom=2000-01-01&probabilite=80&code=test")
        Assert.Equal({"Peps"}, hits.Values("HitType"))
        Assert.Equal({"Chancellor"}, hits.Values("Reason"))
    End Sub

    <Fact>
    Public Sub CheckNameOnInterpolListFindsTheNotice()
        Dim hits As XElement = site.Get("CheckNameOnInterpolList?nom=ROSSI&prenom=MARCO&isPerson=true&dateFrom=2000-01-01&probabilite=80&code=test")
        Assert.Equal({"Interpol"}, hits.Values("HitType"))
        Assert.Equal({"Italy"}, hits.Values("Nationality"))
    End Sub

    <Fact>
    Public Sub CheckNameExtendedSearchesEveryList()
        Assert.Equal({"Sanction", "Peps"}, checkNameExtended("*").Values("HitType"))
    End Sub

    <Fact>
    Public Sub PepCountryRestrictionDropsPepsOfOtherCountries()
        ' With DE the PEP hit disappears while the sanctions hit remains, since that entry's PEP
        ' report row shows FR. de;fr brings the PEP hit back, so codes are split on semicolons and
        ' lower case is accepted.
        Assert.Equal({"Sanction"}, checkNameExtended("DE").Values("HitType"))
        Assert.Equal({"Sanction", "Peps"}, checkNameExtended("de;fr").Values("HitType"))
    End Sub

    <Fact>
    Public Sub CheckFullNameMatchesTheNameInAnyOrder()
        ' The forename comes first, yet both hits carry the surname in Name, so word order does
        ' not block the match.
        Dim hits As XElement = site.Get("CheckFullName?fullname=JEAN%20DUPONT&dateFrom=2000-01-01&probabilite=80&code=test")
        Assert.Equal({"Sanction", "Peps"}, hits.Values("HitType"))
        Assert.Equal({"DUPONT", "DUPONT"}, hits.Values("Name"))
    End Sub

    <Fact>
    Public Sub CheckFullNameExtendedAppliesTheInterpolCountryRestriction()
        Dim query As String = "CheckFullNameExtended?fullname=ROSSI%20MARCO&dateFrom=2000-01-01&ProbabilityForSanctionsList=80&ProbabilityForPepList=80&ProbabilityForInterpolList=80&CountryRestrictionForPepList=*&CountryRestrictionForInterpolList="
        ' The query ends at the Interpol restriction so that each call appends its own country: IT
        ' keeps the notice, while FR removes it and leaves no Hit.
        Assert.Equal({"Interpol"}, site.Get(query & "IT&code=test").Values("HitType"))
        Assert.Empty(site.Get(query & "FR&code=test").Values("Hit"))
    End Sub

    <Fact>
    Public Sub IsNameOnListGivesTheBestLikelihoodOfEachList()
        ' One element comes back per list, in the order OFAC, Peps, Interpol. The two lists
        ' without this name give Numero -1 and Probability 0, and Interpol gives its entry number
        ' with 100.
        Dim likelihoods As XElement = site.Get("IsNameOnList?nom=ROSSI&prenom=MARCO&isPerson=true&code=test")
        Assert.Equal({"OFAC", "Peps", "Interpol"}, likelihoods.Values("Liste"))
        Assert.Equal({"-1", "-1", "201912345"}, likelihoods.Values("Numero"))
        Assert.Equal({"0", "0", "100"}, likelihoods.Values("Probability"))
    End Sub

    <Fact>
    Public Sub GetNameFromListReadsTheEntry()
        Dim hit As XElement = site.Get("GetNameFromList?numero=1&liste=OFAC&code=test")
        Assert.Equal("DUPONT", hit.Values("Name").Single())
        Assert.Equal("Fraud", hit.Values("Reason").Single())
    End Sub

    <Fact>
    Public Sub CheckMRZ2ReadsTheZoneAndScreensTheHolder()
        Dim mrz As XElement = site.Get($"CheckMRZ2?line1={Uri.EscapeDataString(Mrz2Line1)}&line2={Uri.EscapeDataString(Mrz2Line2)}&probability=80&code=test")
        Assert.Equal("true", mrz.Values("CheckSumsAreCorrect").Single())
        ' The birth date 600501 in line two is read as 1 May 1960.
        Assert.Equal("1960-05-01T00:00:00", mrz.Values("DateOfBirth").Single())
        Assert.Equal("12AB34567", mrz.Values("DocumentNumber").Single())
        Assert.Equal("true", mrz.Values("PersonHasHits").Single())
    End Sub

    <Fact>
    Public Sub CheckMRZ3ReadsTheIdCard()
        Dim mrz As XElement = site.Get("CheckMRZ3?line1=" & Uri.EscapeDataString("IDFRAAB12345671<<<<<<<<<<<<<<<") &
                                       "&line2=" & Uri.EscapeDataString("7501012M2906014ITA<<<<<<<<<<<8") &
                                       "&line3=" & Uri.EscapeDataString("ROSSI<<MARCO<<<<<<<<<<<<<<<<<<") & "&probability=80&code=test")
        Assert.Equal("ID card", mrz.Values("Type").Single())
        Assert.Equal("true", mrz.Values("CheckSumsAreCorrect").Single())
        Assert.Equal({"Interpol"}, mrz.Values("HitType"))
    End Sub

    <Fact>
    Public Sub MrzErrorsAreReported()
        Assert.Equal("Invalid MRZ Length", site.Get("CheckMRZ2?line1=P%3CFRA&line2=12&probability=80&code=test").FaultReason())
        ' Replaces the character at zero-based index 19, the birth-date check digit, with 7; the
        ' answer must flag it as position 20 counting from one.
        Dim wrongBirthDateDigit As String = Mrz2Line2.Substring(0, 19) & "7" & Mrz2Line2.Substring(20)
        Dim mrz As XElement = site.Get($"CheckMRZ2?line1={Uri.EscapeDataString(Mrz2Line1)}&line2={Uri.EscapeDataString(wrongBirthDateDigit)}&probability=80&code=test")
        Assert.Equal("false", mrz.Values("CheckSumsAreCorrect").Single())
        Assert.Contains("CheckDigitLine2Position20", mrz.Values("RiskName"))
    End Sub

    <Fact>
    Public Sub PhoneticMatchIsFoundAndUnrelatedNameIsNot()
        ' MUHAMMAD at threshold 90 returns the MOHAMMED entry scored 93. SMITH at the lower
        ' threshold 50 still returns nothing, so lowering the threshold does not admit an
        ' unrelated name.
        Dim hits As XElement = checkName("MUHAMMAD", "ALI", True, "2000-01-01", 90)
        Assert.Equal({"MOHAMMED"}, hits.Values("Name"))
        Assert.Equal({"93"}, hits.Values("Score"))
        Assert.Empty(checkName("SMITH", "JOHN", True, "2000-01-01", 50).Values("Hit"))
    End Sub

    <Fact>
    Public Sub NearSpellingPassesOnlyUpToItsScore()
        ' DUPOND scores 96 on both lists. A threshold of 96 keeps both hits and 97 drops them, so
        ' a score equal to the threshold passes.
        Assert.Equal({"96", "96"}, checkName("DUPOND", "JEAN", True, "2000-01-01", 96).Values("Score"))
        Assert.Empty(checkName("DUPOND", "JEAN", True, "2000-01-01", 97).Values("Hit"))
    End Sub

    <Fact>
    Public Sub DateFromLeavesOutOlderEntries()
        ' The entry passes with dateFrom 2010-01-01 and is left out with 2020-01-01.
        Assert.Equal({"MARTIN"}, checkName("MARTIN", "PAUL", True, "2010-01-01", 80).Values("Name"))
        Assert.Empty(checkName("MARTIN", "PAUL", True, "2020-01-01", 80).Values("Hit"))
    End Sub

    <Fact>
    Public Sub CyrillicNameIsMatchedInLatinLetters()
        Assert.Equal({"IVANOV"}, checkName("ИВАНОВ", "СЕРГЕЙ", True, "2000-01-01", 80).Values("Name"))
    End Sub

    <Fact>
    Public Sub ExcludedNamePartDoesNotMatch()
        ' At threshold 60 the AL RASHID entry matches itself, while AL HAKIM with the same
        ' forename finds nothing, so the shared AL part alone gives no hit.
        Assert.Equal({"AL RASHID"}, checkName("AL RASHID", "OMAR", True, "2000-01-01", 60).Values("Name"))
        Assert.Empty(checkName("AL HAKIM", "OMAR", True, "2000-01-01", 60).Values("Hit"))
    End Sub

    <Fact>
    Public Sub BadQueryValueAnswersAFaultAndTheSiteStaysUp()
        ' The fault names the bad value and the expected type, and the following IsServerUp call
        ' shows that the server still answers.
        Assert.Equal("Invalid value 'abc' for DateTime", checkName("DUPONT", "JEAN", True, "abc", 80).FaultReason())
        Assert.Equal(Environment.MachineName, site.Get("IsServerUp").Value)
    End Sub
End Class

''' <summary>
''' Uses its own site, started with IsProduction set to true, where a random Guid code is refused
''' with Invalid Code.
''' </summary>
Public Class ProductionTests
    Implements IClassFixture(Of ProductionSiteFixture)
    Private ReadOnly site As SiteFixture

    Public Sub New(site As ProductionSiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub KeyIsRefusedInProduction()
        Assert.Equal("Invalid Code", site.Get($"CheckName?nom=DUPONT&prenom=JEAN&isPerson=true&dateFrom=2000-01-01&probabilite=80&code={Guid.NewGuid()}").FaultReason())
    End Sub
End Class

''' <summary>
''' Uses its own site, started with LC_ALL set to fr_FR.UTF-8, whose decimal separator is a comma;
''' the hits must match those of the default site.
''' </summary>
Public Class CultureTests
    Implements IClassFixture(Of FrenchSiteFixture)
    Private ReadOnly site As SiteFixture

    Public Sub New(site As FrenchSiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub CommaDecimalCultureFindsTheSameHits()
        Assert.Equal({"Sanction", "Peps"}, site.Get("CheckName?nom=DUPONT&prenom=JEAN&isPerson=true&dateFrom=2000-01-01&probabilite=80&code=test").Values("HitType"))
    End Sub
End Class
