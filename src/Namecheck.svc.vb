Imports System.Data.SQLite
Imports System.Text.RegularExpressions 'pour utiliser les classes regex
Imports System.Data
Imports System.Threading
Imports NLog
Imports Metaphone3
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Web.Services
Imports System.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Fastenshtein
Imports ClosedXML


<ServiceModel.ServiceContract>
Partial Public Class Namecheck

    ''' <summary>
    ''' Exposes a web service that checks person or company names against sanctions, PEP and
    ''' Interpol lists. It also offers news and negative-article searches, name transliteration, a
    ''' list inventory and a payment-card risk score. Most name-check operations turn their query
    ''' parameters into one CheckingName call, passing a sanctions-list string and a PEP and an
    ''' Interpol selector, and then record usage through logUsage. Most operations bill with a cost
    ''' from calculateCostByDate, which compares a request date with dteExtraction. The constructor
    ''' takes per-instance copies of name-normalisation tables from application state. Card checks
    ''' score the card's first six digits from an external JSON lookup and run the holder's name
    ''' through BeforeCheckingName.
    ''' </summary>
    Const MINIMUMLENGTH As Integer = 3

    Const PoidsPrenom As Double = 0.3

    Const ScorePhoneticHighest As Integer = 90
    Const ScorePhoneticHigh As Integer = 80
    Const ScorePhoneticMedium As Integer = 70
    Const ScorePhoneticLow As Integer = 40

    Const ScoreDistanceHigh As Integer = 95
    Const ScoreDistanceMedium As Integer = 65

    Const LimiteReturnPerson As Integer = 40
    Const LimiteReturnCompany As Integer = 40

    Const ReductionFactor As Integer = 8
    Const ReductionFactorNomCompose As Integer = 5

    ''' <summary>
    ''' These per-instance tables are filled only by the constructor, as DataTable.Copy copies of
    ''' application-state tables, so changes made through them leave the shared originals untouched.
    ''' </summary>
    Private dtNomsExclus As New DataTable
    Private dtNomsTransformes As New DataTable
    Private dtCharacteresRemplaces As New DataTable

    ''' <summary>
    ''' Unlike the three tables, this array is assigned the same instance held in application state,
    ''' because array assignment copies only the reference.
    ''' </summary>
    Private characteresremplaces() As Char
    Private dsPeps As New DataSet
    Private PepPartitions As Integer

    ''' <summary>
    ''' These costs go to calculateCostByDate. Name checks pass CoutBase and CoutCheckName as its
    ''' two cost arguments, while the news and negative-article searches pass their own cost twice
    ''' with a fixed date.
    ''' </summary>
    Const CoutNews As Integer = 5
    Const CoutNegativeArticles As Integer = 5
    Const CoutCheckName As Integer = 4
    Const CoutBase As Integer = 1


    Private lockSanctions As New Object
    Private lockPeps As New Object
    Private lockInterpol As New Object

    ''' <summary>
    ''' Every billed operation converts this value with CDate and passes it to calculateCostByDate
    ''' as the second argument.
    ''' </summary>
    Private dteExtraction As Object
    Private mylog As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' This needs HttpContext.Current, so it can only run inside an HTTP request with application
    ''' state; a missing request context or a missing application entry ends in a
    ''' NullReferenceException. Application.Lock keeps other requests from writing application state
    ''' while the four entries are read together.
    ''' </summary>
    Public Sub New()
        checkExcludedNames = CBool(ConfigurationManager.AppSettings("CheckExcludedNames"))
        HttpContext.Current.Application.Lock()
        dtNomsExclus = CType(HttpContext.Current.Application("ExcludedNames"), DataTable).Copy
        dtNomsTransformes = CType(HttpContext.Current.Application("TransformedNames"), DataTable).Copy
        dtCharacteresRemplaces = CType(HttpContext.Current.Application("ChangedCharacters"), DataTable).Copy
        characteresremplaces = CType(HttpContext.Current.Application("ChangedCharactersString"), Char())
        HttpContext.Current.Application.UnLock()
    End Sub

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckNameOnSanctionsList?nom={nom}&prenom={prenom}&isPerson={isPerson}&dateFrom={dateFrom}&probabilite={probabilite}&listes={listes}&code={code}")>
    Public Function CheckNameOnSanctionsList(Nom As String, Prenom As String, IsPerson As Boolean, DateFrom As Date, Listes As String, Probabilite As Double, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        mylog.Debug("CheckNameOnSanctionsList called by {0} with DateFrom {1} and Probability {2}", Code, DateFrom.ToString("yyyy-MM-dd"), Probabilite.ToString)

        ' The caller's Listes goes in the sanctions slot, while the PEP and Interpol selectors get
        ' "-" and both country restrictions get "*". One Probabilite value serves as all three
        ' thresholds, and only the Hits of the result are returned.
        toutehit = CheckingName(Nom, Prenom, String.Empty, IsPerson, False, Probabilite, Probabilite, Probabilite, "*", "*", DateFrom, String.Empty, Listes, "-", "-", Code).Hits
        ' Usage is recorded only after CheckingName returns, so an exception thrown during the
        ' check skips billing.
        logUsage(Code, "CheckNameOnSanctionsList", calculateCostByDate(DateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))
        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckNameOnPepList?nom={nom}&prenom={prenom}&isPerson={isPerson}&dateFrom={dateFrom}&probabilite={probabilite}&code={code}")>
    Public Function CheckNameOnPepList(Nom As String, Prenom As String, IsPerson As Boolean, DateFrom As Date, Probabilite As Double, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        mylog.Debug("CheckNameOnPepList called by {0} with DateFrom {1} and Probability {2}", Code, DateFrom.ToString("yyyy-MM-dd"), Probabilite.ToString)

        ' This mirrors the sanctions-only check, but the sanctions string is "-" and the PEP
        ' selector is "*".
        toutehit = CheckingName(Nom, Prenom, String.Empty, IsPerson, False, Probabilite, Probabilite, Probabilite, "*", "*", DateFrom, String.Empty, "-", "*", "-", Code).Hits
        logUsage(Code, "CheckNameOnPepList", calculateCostByDate(DateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))
        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckNameOnInterpolList?nom={nom}&prenom={prenom}&isPerson={isPerson}&dateFrom={dateFrom}&probabilite={probabilite}&code={code}")>
    Public Function CheckNameOnInterpolList(Nom As String, Prenom As String, IsPerson As Boolean, DateFrom As Date, Probabilite As Double, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        mylog.Debug("CheckNameOnInterpolList called by {0} with DateFrom {1} and Probability {2}", Code, DateFrom.ToString("yyyy-MM-dd"), Probabilite.ToString)

        ' Only the Interpol selector gets "*"; the sanctions string and the PEP selector get "-".
        toutehit = CheckingName(Nom, Prenom, String.Empty, IsPerson, False, Probabilite, Probabilite, Probabilite, "*", "*", DateFrom, String.Empty, "-", "-", "*", Code).Hits
        logUsage(Code, "CheckNameOnInterpolList", calculateCostByDate(DateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))
        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="GetNews?nom={nom}&prenom={prenom}&langue={langue}&codenews={CodeNews}")>
    Public Function GetNews(Nom As String, Prenom As String, Langue As String, CodeNews As String) As List(Of News)
        mylog.Debug("GetNews called by {0}", CodeNews)

        ' The on-premise flag is tested first, so such a deployment refuses the call before any
        ' code check, news lookup or billing.
        If CBool(ConfigurationManager.AppSettings("IsInternalWebservice")) = True Then
            mylog.Warn("GetNews called on the on premise solution by {0}", CodeNews)
            Throw New ApplicationException("Not available in the on premise namecheck solution")
        End If

        Dim listOfNews As New List(Of News)
        Dim listOfMarkets As List(Of String) = getBingMarkets(Langue)
        ' In production the news code must pass checkCode, while outside production the check is
        ' skipped entirely. The market list from Langue is built before this test, even for a
        ' request that is then rejected.
        If (CBool(ConfigurationManager.AppSettings("IsProduction")) = True AndAlso checkCode(CodeNews) = True) OrElse CBool(ConfigurationManager.AppSettings("IsProduction")) = False Then
            listOfNews = collectNews(Nom, Prenom, False, listOfMarkets)
            ' The fixed 2000-01-01 date and the same cost in both cost arguments leave no request
            ' value that could change the charge.
            logUsage(CodeNews, "GetNews", calculateCostByDate(New Date(2000, 1, 1), CDate(dteExtraction), CoutNews, CoutNews))
        Else
            Throw New ApplicationException("Invalid News Code")
        End If

        Return listOfNews
    End Function

    <WebMethod()>
    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="GetTransliteratedName?nom={nom}&code={code}")>
    Public Function GetTransliteratedName(Nom As String, Code As String) As Translation
        mylog.Debug("GetTransliterated name called by {0}", Code)
        If CBool(ConfigurationManager.AppSettings("IsInternalWebservice")) = True Then
            mylog.Warn("GetTransliteratedName called on the on premise solution by {0}", Code)
            Throw New ApplicationException("Not available in the on premise namecheck solution")
        End If

        Dim translatedName As Translation
        ' This follows the same production rule as GetNews: outside production any code is
        ' accepted.
        If (CBool(ConfigurationManager.AppSettings("IsProduction")) = True AndAlso checkCode(Code) = True) OrElse CBool(ConfigurationManager.AppSettings("IsProduction")) = False Then
            translatedName = TransliterateName(Nom)
            ' The literal 3 is passed as both cost arguments with the fixed date, so the charge
            ' does not depend on the input.
            logUsage(Code, "GetTransliteratedName", calculateCostByDate(New Date(2000, 1, 1), CDate(dteExtraction), 3, 3))
        Else
            ' translatedName is assigned only in the accepted branch; every other path leaves
            ' through an exception.
            Throw New ApplicationException("Invalid Code")

        End If


        Return translatedName
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="GetNegativeArticles?nom={nom}&prenom={prenom}&langue={langue}&codenews={CodeNews}")>
    Public Function GetNegativeArticles(Nom As String, Prenom As String, Langue As String, CodeNews As String) As List(Of Article)
        If CBool(ConfigurationManager.AppSettings("IsInternalWebservice")) = True Then
            mylog.Warn("GetNegativeArticles called on the on premise solution by {0}", CodeNews)
            Throw New ApplicationException("Not available in the on premise solution")
        End If

        Dim listOfNegativeArticles As New List(Of Article)
        Dim listOfMarkets As List(Of String) = getBingMarkets(Langue)
        ' This uses the same production and code rule as GetNews, with the markets derived from
        ' Langue.
        If (CBool(ConfigurationManager.AppSettings("IsProduction")) = True AndAlso checkCode(CodeNews) = True) OrElse CBool(ConfigurationManager.AppSettings("IsProduction")) = False Then
            listOfNegativeArticles = collectArticles(Nom, Prenom, True, listOfMarkets, "")
            logUsage(CodeNews, "GetNegativeArticles", calculateCostByDate(New Date(2000, 1, 1), CDate(dteExtraction), CoutNegativeArticles, CoutNegativeArticles))
        Else
            Throw New ApplicationException("Invalid News Code")
        End If

        Return listOfNegativeArticles
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckName?nom={nom}&prenom={prenom}&isPerson={isPerson}&dateFrom={dateFrom}&probabilite={probabilite}&code={code}")>
    Public Function CheckName(Nom As String, Prenom As String, IsPerson As Boolean, DateFrom As Date, Probabilite As Double, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        ' BeforeCheckingName records no usage, so the charge is logged here after the hits come
        ' back.
        toutehit = BeforeCheckingName(Nom, Prenom, IsPerson, DateFrom, Probabilite, Code)
        logUsage(Code, "CheckName", calculateCostByDate(DateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))
        Return toutehit
    End Function


    ''' <summary>
    ''' CheckName and getCardInformation share this method. It resolves the sanctions lists from the
    ''' caller's code with GetOtherSanctionsFromCode, passes "*" for both list selectors and country
    ''' restrictions, and bills nothing itself. As a result, CheckCard charges only its flat card
    ''' cost for the embedded name check.
    ''' </summary>
    Public Function BeforeCheckingName(Nom As String, Prenom As String, IsPerson As Boolean, DateFrom As Date, Probabilite As Double, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        Dim Listes As String = GetOtherSanctionsFromCode(Code)

        mylog.Debug("CheckName called by {0} with DateFrom {1} and Probability {2} for Lists {3}", Code, DateFrom.ToString("yyyy-MM-dd"), Probabilite.ToString, Listes)

        toutehit = CheckingName(Nom, Prenom, String.Empty, IsPerson, False, Probabilite, Probabilite, Probabilite, "*", "*", DateFrom, String.Empty, Listes, "*", "*", Code).Hits
        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckNameExtended?name={name}&forename={forename}&isPerson={isPerson}&dateFrom={dateFrom}&ProbabilityForSanctionsList={ProbabilityForSanctionsList}&ProbabilityForPepList={ProbabilityForPepList}&ProbabilityForInterpolList={ProbabilityForInterpolList}&CountryRestrictionForPepList={CountryRestrictionForPepList}&CountryRestrictionForInterpolList={CountryRestrictionForInterpolList}&code={code}")>
    Public Function CheckNameExtended(Name As String, Forename As String, IsPerson As Boolean, DateFrom As Date, ProbabilityForSanctionsList As Double, ProbabilityForPepList As Double, ProbabilityForInterpolList As Double, CountryRestrictionForPepList As String, CountryRestrictionForInterpolList As String, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        ' The sanctions lists come from the caller's code, not from a request parameter.
        Dim Listes As String = GetOtherSanctionsFromCode(Code)

        mylog.Debug("CheckNameExtended called by {0} with DateFrom {1} and Probability {2} for Lists {3}", Code, DateFrom.ToString("yyyy-MM-dd"), ProbabilityForSanctionsList.ToString, Listes)

        ' The per-list probabilities and country restrictions are forwarded as given. Here the PEP
        ' and Interpol selector slots receive Nothing, where CheckName passes "*".
        toutehit = CheckingName(Name, Forename, String.Empty, IsPerson, False, ProbabilityForSanctionsList, ProbabilityForPepList, ProbabilityForInterpolList, CountryRestrictionForPepList, CountryRestrictionForInterpolList, DateFrom, String.Empty, Listes, Nothing, Nothing, Code).Hits
        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckNameExtendedWithNegativeArticles?name={name}&forename={forename}&isPerson={isPerson}&dateFrom={dateFrom}&ProbabilityForSanctionsList={ProbabilityForSanctionsList}&ProbabilityForPepList={ProbabilityForPepList}&ProbabilityForInterpolList={ProbabilityForInterpolList}&CountryRestrictionForPepList={CountryRestrictionForPepList}&CountryRestrictionForInterpolList={CountryRestrictionForInterpolList}&code={code}")>
    Public Function CheckNameExtendedWithNegativeArticles(Name As String, Forename As String, IsPerson As Boolean, DateFrom As Date, ProbabilityForSanctionsList As Double, ProbabilityForPepList As Double, ProbabilityForInterpolList As Double, CountryRestrictionForPepList As String, CountryRestrictionForInterpolList As String, Code As String) As NamecheckInformation
        Dim namecheckInformation As New NamecheckInformation
        Dim Listes As String = GetOtherSanctionsFromCode(Code)

        mylog.Debug("CheckNameExtendedWithNegativeArticles called by {0} with DateFrom {1} and Probability {2} for Lists {3}", Code, DateFrom.ToString("yyyy-MM-dd"), ProbabilityForSanctionsList.ToString, Listes)

        ' The hits are computed exactly as in CheckNameExtended and then stored in the combined
        ' result.
        namecheckInformation.Hits = CheckingName(Name, Forename, String.Empty, IsPerson, False, ProbabilityForSanctionsList, ProbabilityForPepList, ProbabilityForInterpolList, CountryRestrictionForPepList, CountryRestrictionForInterpolList, DateFrom, String.Empty, Listes, Nothing, Nothing, Code).Hits
        Dim listeLanguage As New List(Of String)
        ' Negative articles are searched only in the single "en-us" market, whatever the name's
        ' language.
        listeLanguage.Add("en-us")

        namecheckInformation.NegativeArticles = collectArticles(Name, Forename, True, listeLanguage, "")
        ' The 4 and 6 cost figures cover the name check and the article search together.
        logUsage(Code, "CheckNameExtendedWithNegativeArticles", calculateCostByDate(DateFrom, CDate(dteExtraction), 4, 6))

        Return namecheckInformation
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckFullName?fullname={fullname}&dateFrom={dateFrom}&probabilite={probabilite}&code={code}")>
    Public Function CheckFullName(FullName As String, DateFrom As Date, Probabilite As Double, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        Dim Listes As String = GetOtherSanctionsFromCode(Code)

        mylog.Debug("CheckFullName called by {0} with DateFrom {1} and Probability {2} for Lists {3}", Code, DateFrom.ToString("yyyy-MM-dd"), Probabilite.ToString, Listes)

        ' The whole name goes in the surname slot with an empty forename. IsPerson is forced to
        ' True and the fifth argument is True, which separates this path from the forename-based
        ' checks.
        toutehit = CheckingName(FullName, String.Empty, String.Empty, True, True, Probabilite, Probabilite, Probabilite, "*", "*", DateFrom, String.Empty, Listes, "*", "*", Code).Hits
        logUsage(Code, "CheckFullName", calculateCostByDate(DateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))

        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckFullNameExtended?fullname={fullname}&dateFrom={dateFrom}&ProbabilityForSanctionsList={ProbabilityForSanctionsList}&ProbabilityForPepList={ProbabilityForPepList}&ProbabilityForInterpolList={ProbabilityForInterpolList}&CountryRestrictionForPepList={CountryRestrictionForPepList}&CountryRestrictionForInterpolList={CountryRestrictionForInterpolList}&code={code}")>
    Public Function CheckFullNameExtended(FullName As String, DateFrom As Date, ProbabilityForSanctionsList As Double, ProbabilityForPepList As Double, ProbabilityForInterpolList As Double, CountryRestrictionForPepList As String, CountryRestrictionForInterpolList As String, Code As String) As List(Of Hit)
        Dim toutehit As New List(Of Hit)
        Dim Listes As String = GetOtherSanctionsFromCode(Code)

        mylog.Debug("CheckFullNameExtended called by {0} with DateFrom {1} and Probability {2} for Lists {3}", Code, DateFrom.ToString("yyyy-MM-dd"), ProbabilityForSanctionsList.ToString, Listes)

        toutehit = CheckingName(FullName, String.Empty, String.Empty, True, True, ProbabilityForSanctionsList, ProbabilityForPepList, ProbabilityForInterpolList, CountryRestrictionForPepList, CountryRestrictionForInterpolList, DateFrom, String.Empty, Listes, Nothing, Nothing, Code).Hits
        logUsage(Code, "CheckFullNameExtended", calculateCostByDate(DateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))

        Return toutehit
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckFullNameExtendedWithNegativeArticles?fullname={fullname}&dateFrom={dateFrom}&ProbabilityForSanctionsList={ProbabilityForSanctionsList}&ProbabilityForPepList={ProbabilityForPepList}&ProbabilityForInterpolList={ProbabilityForInterpolList}&CountryRestrictionForPepList={CountryRestrictionForPepList}&CountryRestrictionForInterpolList={CountryRestrictionForInterpolList}&code={code}")>
    Public Function CheckFullNameExtendedWithNegativeArticles(FullName As String, DateFrom As Date, ProbabilityForSanctionsList As Double, ProbabilityForPepList As Double, ProbabilityForInterpolList As Double, CountryRestrictionForPepList As String, CountryRestrictionForInterpolList As String, Code As String) As NamecheckInformation
        Dim namecheckInformation As New NamecheckInformation
        Dim Listes As String = GetOtherSanctionsFromCode(Code)
        ' A probability above 100 switches that list off. For example, ProbabilityForPepList = 120
        ' with the other two at 80 sends "-" as the PEP selector while keeping the caller's
        ' sanctions lists and "*" for Interpol.
        If ProbabilityForSanctionsList > 100 Then
            Listes = "-"
        End If
        Dim IsPep As String = If(ProbabilityForPepList > 100, "-", "*")
        Dim IsInterpol As String = If(ProbabilityForInterpolList > 100, "-", "*")

        ' The log line reuses the CheckFullNameExtended label.
        mylog.Debug("CheckFullNameExtended called by {0} with DateFrom {1} and Probability {2} for Lists {3}", Code, DateFrom.ToString("yyyy-MM-dd"), ProbabilityForSanctionsList.ToString, Listes)

        namecheckInformation.Hits = CheckingName(FullName, String.Empty, String.Empty, True, True, ProbabilityForSanctionsList, ProbabilityForPepList, ProbabilityForInterpolList, CountryRestrictionForPepList, CountryRestrictionForInterpolList, DateFrom, String.Empty, Listes, IsPep, IsInterpol, Code).Hits
        Dim listeLanguage As New List(Of String)
        listeLanguage.Add("en-us")

        ' The full name is searched with an empty forename in the "en-us" market only.
        namecheckInformation.NegativeArticles = collectArticles(FullName, String.Empty, True, listeLanguage, "")
        logUsage(Code, "CheckFullNameExtendedWithNegativeArticles", calculateCostByDate(DateFrom, CDate(dteExtraction), 4, 6))

        Return namecheckInformation
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckNameWithDocument?nom={nom}&prenom={prenom}&passport={passport}&isPerson={isPerson}&dateFrom={dateFrom}&probabilite={probabilite}&language={language}&code={code}")>
    Public Function CheckNameWithDocument(nom As String, prenom As String, passport As String, isPerson As Boolean, probabilite As Double, dateFrom As Date, language As String, code As String) As CheckNameResult
        ' WCF binds query values to parameters by name, so probabilite and dateFrom may appear in
        ' a different order here than in the URI template.
        Dim listes As String = GetOtherSanctionsFromCode(code)

        mylog.Debug("CheckNameWithDocument called by {0} with DateFrom {1} and Probability {2} for Lists {3}", code, dateFrom.ToString("yyyy-MM-dd"), probabilite.ToString, listes)

        ' Unlike the other checks, the whole CheckNameResult is returned rather than just its
        ' Hits. The passport and language are passed into the slots the other entry points leave
        ' empty.
        Dim result As CheckNameResult = CheckingName(nom, prenom, passport, isPerson, False, probabilite, probabilite, probabilite, "*", "*", dateFrom, language, listes, "*", "*", code)
        logUsage(code, "CheckNameWithDocument", calculateCostByDate(dateFrom, CDate(dteExtraction), CoutBase, CoutCheckName))

        Return result
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="/IsServerUp")>
    Public Function IsServerUp() As String
        ' No code is required and nothing is billed; returning the machine name shows which server
        ' answered.
        Return Environment.MachineName.ToString
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="CheckCard?HolderName={HolderName}&HolderForename={HolderForename}&CardNumber={CardNumber}&probability={probability}&code={code}")>
    Public Function CheckCard(HolderName As String, HolderForename As String, CardNumber As String, Probability As Integer, Code As String) As CardRiskScore
        Dim riskCardScore As New CardRiskScore
        riskCardScore.HolderName = HolderName
        riskCardScore.HolderForeName = HolderForename
        ' Len returns 0 for Nothing, so a missing card number also raises this exception. Only the
        ' first six characters are kept: "4111111111111111" becomes "411111", and the full number
        ' never reaches the result.
        If Len(CardNumber) >= 6 Then
            riskCardScore.Cardnumber = CardNumber.Substring(0, 6)
        Else
            Throw New Exception("Card number needs to have at least 6 digits")
        End If


        ' checkHits is True, so the holder's name goes through BeforeCheckingName; no prepared hit
        ' list is needed.
        riskCardScore = getCardInformation(riskCardScore, True, Probability, Code, Nothing)
        ' The card check costs a flat 5 through the fixed date, whatever hits are found.
        logUsage(Code, "CheckCard", calculateCostByDate(New Date(2000, 1, 1), CDate(dteExtraction), 5, 5))

        Return riskCardScore
    End Function

    <ServiceModel.OperationContract>
    <WebGet(UriTemplate:="GetSubscribedLists?code={code}")>
    Public Function GetSubscribedLists(Code As String) As List(Of ListInformation)
        Dim listoflist As New List(Of ListInformation)
        Dim sublists As String = GetOtherSanctionsFromCode(Code)

        ' All three queries return ListName and LastUpdate columns, so their rows can share one
        ' table. Sanctions give one row per Source, while PEP and Interpol each give a single row
        ' with their latest update.
        Dim selCmdCount As New SQLiteCommand("SELECT Source as ListName, Max(LastUpdate) as LastUpdate from Sanctions Group by Source Order by Source", Global_asax.connGlobalSanction)
        Dim selCmdCountPeps As New SQLiteCommand("SELECT 'PEPS' as ListName, Max(DteLastUpdate) as LastUpdate from Peps", Global_asax.connGlobalPep)
        Dim selCmdCountInterpol As New SQLiteCommand("SELECT 'Interpol' as ListName, Max(DteLastUpdate) as LastUpdate from Interpol", Global_asax.connGlobalInterpol)

        Dim dtCount As New DataTable
        Dim dadCount As New SQLiteDataAdapter()
        dadCount.SelectCommand = selCmdCount
        Dim dadCountPeps As New SQLiteDataAdapter()
        dadCountPeps.SelectCommand = selCmdCountPeps
        Dim dadCountInterpol As New SQLiteDataAdapter()
        dadCountInterpol.SelectCommand = selCmdCountInterpol
        ' The first Fill creates the two columns, and the later fills append their rows to the
        ' same table by matching column names.
        dadCount.Fill(dtCount)
        dadCountPeps.Fill(dtCount)
        dadCountInterpol.Fill(dtCount)

        Dim strfilter As String
        ' "*" means the code subscribes to every sanctions list, so the empty filter keeps all
        ' rows.
        If sublists = "*" Then
            strfilter = ""
        Else
            ' PEP and Interpol rows are always kept. For example, sublists "a;b;" yields "
            ' ListName In ('PEPS', 'INTERPOL'  , 'A' , 'B') ", and the empty entry after the last
            ' semicolon is skipped.
            strfilter = " ListName In ('PEPS', 'INTERPOL' "
            For Each listtosearch As String In sublists.Split(";"c)
                If listtosearch.Trim <> String.Empty Then
                    strfilter &= " , '" & listtosearch.Trim.ToUpper & "'"
                End If
            Next
            strfilter &= ") "
        End If

        Dim dv As New DataView(dtCount)
        ' DataTable comparisons are case-insensitive by default, so 'INTERPOL' matches the
        ' 'Interpol' row and the upper-cased list names match Source values in any case.
        dv.RowFilter = strfilter
        Dim dt As DataTable = dv.ToTable.Copy

        For Each dr As DataRow In dt.Rows
            Dim listtoadd As New ListInformation
            ' A sanctions group whose Source is NULL yields a row with a DBNull ListName, and that
            ' row is left out of the result.
            If Not dr("ListName") Is Nothing AndAlso dr("ListName") IsNot DBNull.Value Then
                listtoadd.ListName = CStr(dr("ListName"))
                listtoadd.LastUpdate = CDate(dr("LastUpdate")).ToString("yyyy-MM-dd")
                listoflist.Add(listtoadd)
            End If
        Next

        Return listoflist
    End Function

    ''' <summary>
    ''' This fills maCarte in place and returns the same object. When checkHits is False, hitList
    ''' must be a real list, because its Count is read later and the default Nothing would fail
    ''' there. Only the country, prepaid and industry scores add up to ScoreAml; name hits
    ''' contribute just a risk element.
    ''' </summary>
    Private Function getCardInformation(maCarte As CardRiskScore, checkHits As Boolean, probability As Integer, code As String, Optional ByVal hitList As List(Of Hit) = Nothing) As CardRiskScore
        'First call the service that will get the information on the card
        Dim cardinfojson As String = callCreditCardInformationWebService(maCarte.Cardnumber)
        Dim riskElement As RiskElement
        'Parse the JSON result
        Dim o As JObject = JsonConvert.DeserializeObject(cardinfojson)

        'First check bank industry
        If maCarte.Cardnumber.Substring(0, 1) = "4" OrElse maCarte.Cardnumber.Substring(0, 1) = "5" Then
            ' Only prefixes starting with 4 or 5 count as banking; any other first digit adds 3
            ' points to the AML score.
            maCarte.IssuerIndustry = "BANKING"
            maCarte.ScoreIssuerIndustry = 0
        Else
            maCarte.IssuerIndustry = "NON-BANKING"
            maCarte.ScoreIssuerIndustry = 3
            riskElement = New RiskElement With {.RiskName = "ScoreIssuerIndustry", .Explanation = "The Issuer Is Not a bank And so KYC rules might Not have been applied according To banking standards"}
            maCarte.RiskElements.Add(riskElement)
        End If

        'Get card type
        If Not o("type") Is Nothing Then
            ' The JObject indexer returns Nothing for an absent key, which is what these Is
            ' Nothing tests catch.
            maCarte.CardType = o("type").ToString.ToUpper
        Else
            maCarte.CardType = "UNKNOWN"
        End If

        'Get card origin
        If Not o("country") Is Nothing AndAlso Not o("country")("alpha2") Is Nothing Then
            maCarte.CardCountry = o("country")("alpha2").ToString.ToUpper
            ' Risk "L" scores 0 and "M" scores 2, while any other value, including an unrecognised
            ' country, scores 5. When the lookup has no country, ScoreCardCountry is not set here.
            Dim countryRisk As String = GetCountryRisk(maCarte.CardCountry)
            If countryRisk = "L" Then
                maCarte.ScoreCardCountry = 0
            Else
                If countryRisk = "M" Then
                    maCarte.ScoreCardCountry = 2
                    riskElement = New RiskElement With {.RiskName = "ScoreCardCountry", .Explanation = "The issuer Of the card Is located In a medium risk country"}
                    maCarte.RiskElements.Add(riskElement)
                Else
                    maCarte.ScoreCardCountry = 5
                    riskElement = New RiskElement With {.RiskName = "ScoreCardCountry", .Explanation = "The issuer Of the card Is located In a high risk country"}
                    maCarte.RiskElements.Add(riskElement)
                End If
            End If
        End If

        'Get pre-paid
        If Not o("prepaid") Is Nothing Then
            ' A confirmed prepaid card adds 5 points and a confirmed non-prepaid card adds 0.
            If CBool(o("prepaid")) Then
                maCarte.IsPrepaid = "YES"
                maCarte.ScoreIsPrepaid = 5
                riskElement = New RiskElement With {.RiskName = "ScoreIsPrepaid", .Explanation = "The card Is a prepaid card And therefore has a higher risk"}
                maCarte.RiskElements.Add(riskElement)
            Else
                maCarte.IsPrepaid = "NO"
                maCarte.ScoreIsPrepaid = 0
            End If
        Else
            ' A missing prepaid field still adds 2 points, so uncertainty costs less than a
            ' confirmed prepaid card.
            maCarte.IsPrepaid = "UNKNOWN"
            maCarte.ScoreIsPrepaid = 2
            riskElement = New RiskElement With {.RiskName = "ScoreIsPrepaid", .Explanation = "It Is unknown If the card Is prepaid Or Not. Prepaid cards have a higher risk"}
            maCarte.RiskElements.Add(riskElement)
        End If

        'Check for the name of the issuer
        If Not o("bank") Is Nothing AndAlso Not o("bank")("name") Is Nothing Then
            maCarte.IssuerName = o("bank")("name").ToString.ToUpper
        End If

        'If required, check the holder's name
        If checkHits Then
            ' The fixed 2000-01-01 date and the caller's code go to BeforeCheckingName, which
            ' searches every list the code allows.
            maCarte.HitsOnLists = BeforeCheckingName(maCarte.HolderName, maCarte.HolderForeName, True, New Date(2000, 1, 1), probability, code)
        Else
            maCarte.HitsOnLists = hitList
        End If

        ' Any hit at all flags the holder and adds an explanation, but leaves ScoreAml unchanged.
        If maCarte.HitsOnLists.Count > 0 Then
            maCarte.CardHolderHasHits = True
            riskElement = New RiskElement With {.RiskName = "CardHolderHasHits", .Explanation = "The card holder's name is similar to names on sanctions' and PEP lists. Please check if the hits apply to the card holder."}
            maCarte.RiskElements.Add(riskElement)
        Else
            maCarte.CardHolderHasHits = False
        End If

        'Calculate AML score and risk
        maCarte.ScoreAml = (maCarte.ScoreCardCountry + maCarte.ScoreIsPrepaid + maCarte.ScoreIssuerIndustry)
        ' Below 2 is LOW, above 4 is HIGH, and 2 to 4 inclusive is MEDIUM. Every band adds a
        ' RiskAml explanation, including LOW.
        If maCarte.ScoreAml < 2 Then
            maCarte.RiskAml = "L"
            riskElement = New RiskElement With {.RiskName = "RiskAml", .Explanation = "The AML risk for this card is LOW"}
            maCarte.RiskElements.Add(riskElement)
        Else
            If maCarte.ScoreAml > 4 Then
                maCarte.RiskAml = "H"
                riskElement = New RiskElement With {.RiskName = "RiskAml", .Explanation = "The AML risk for this card is HIGH"}
                maCarte.RiskElements.Add(riskElement)
            Else
                maCarte.RiskAml = "M"
                riskElement = New RiskElement With {.RiskName = "RiskAml", .Explanation = "The AML risk for this card is MEDIUM"}
                maCarte.RiskElements.Add(riskElement)
            End If
        End If

        Return maCarte
    End Function
End Class
