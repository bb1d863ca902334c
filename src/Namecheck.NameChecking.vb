Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Threading.Tasks
Imports System.Web
Imports System.Data.SQLite
Imports namecheck.NameChecking
Imports Newtonsoft.Json
Imports System.ServiceModel.Channels
Imports System.Data.SqlClient
Imports System.Configuration


Partial Public Class Namecheck


    ''' <summary>
    ''' Scores one customer by combining a person check and a card check. It builds a person record
    ''' (surname, forename, upper-cased residence, neutral country) and a card record (holder names,
    ''' first six card digits), and has each looked up. It then adds penalties for a name mismatch
    ''' and a country mismatch to the higher of the two AML scores. The total is mapped to L, M or
    ''' H, with one RiskElement explaining each finding. Usage is logged only when every step
    ''' succeeds, so any exception on the way means nothing is charged.
    ''' </summary>
    <OperationContract(), WebGet(UriTemplate:="CheckCustomer?customername={customername}&customerforename={customerforename}&residenceCountry={residenceCountry}&neutralCountry={neutralCountry}&cardholdername={cardholdername}&cardholderforename={cardholderforename}&CustomerNameMayDifferFromCardholderName={CustomerNameMayDifferFromCardholderName}&cardNumber={cardNumber}&probability={probability}&code={code}")>
    Function CheckCustomer(
                           ByVal CustomerName As String,
                           ByVal CustomerForename As String,
                           ByVal ResidenceCountry As String,
                           ByVal NeutralCountry As String,
                           ByVal CardHolderName As String,
                           ByVal CardHolderForename As String,
                           ByVal CustomerNameMayDifferFromCardholderName As Boolean,
                           ByVal CardNumber As String,
                           ByVal Probability As Integer,
                           ByVal Code As String
                           ) As CustomerRiskScore

        Dim lCustomerRiskScore As New CustomerRiskScore

        Dim lPersonRiskScore As New PersonRiskScore
        lPersonRiskScore.Name = CustomerName
        lPersonRiskScore.Forename = CustomerForename
        ' Residence is upper-cased here because it is later compared directly with CardCountry. A
        ' Nothing residence raises a NullReferenceException before any lookup runs.
        lPersonRiskScore.Residence = ResidenceCountry.ToUpper
        lPersonRiskScore.NeutralCountry = NeutralCountry

        ' The returned object replaces the local one, so Name, Forename, Residence, ScoreAml and
        ' HitsOnLists are all read from whatever getPersonInformation hands back.
        lPersonRiskScore = getPersonInformation(lPersonRiskScore, Probability, Code)

        Dim lCardRiskScore As New CardRiskScore
        lCardRiskScore.HolderName = CardHolderName
        lCardRiskScore.HolderForeName = CardHolderForename

        ' Only the first six characters are passed on to the card lookup, so "4111111111111111"
        ' becomes "411111". Len of Nothing is 0, so a missing card number throws the same
        ' exception as a short one.
        If Len(CardNumber) >= 6 Then lCardRiskScore.Cardnumber = CardNumber.Substring(0, 6) Else Throw New Exception("Card number needs to have at least 6 digits")

        ' Names are trimmed, upper-cased and run through simplifyCharacters before comparing. If
        ' either the surname or the forename differs, the card is looked up with True and no hits.
        ' If both match, it gets False and the person's HitsOnLists. Any of the four names being
        ' Nothing throws on Trim.
        If simplifyCharacters(lPersonRiskScore.Name.Trim.ToUpper) <> simplifyCharacters(lCardRiskScore.HolderName.Trim.ToUpper) OrElse simplifyCharacters(lPersonRiskScore.Forename.Trim.ToUpper) <> simplifyCharacters(lCardRiskScore.HolderForeName.Trim.ToUpper) Then
            lCardRiskScore = getCardInformation(lCardRiskScore, True, Probability, Code, Nothing)
        Else
            lCardRiskScore = getCardInformation(lCardRiskScore, False, Probability, Code, lPersonRiskScore.HitsOnLists)
        End If

        lCustomerRiskScore.Person = lPersonRiskScore
        lCustomerRiskScore.CardInformation = lCardRiskScore

        Dim lRiskElement As RiskElement
        If CustomerNameMayDifferFromCardholderName = False Then
            If hasSameCharacters(lPersonRiskScore.Name, lCardRiskScore.HolderName) = False OrElse isSameForename(lPersonRiskScore.Forename, lCardRiskScore.HolderForeName) = False Then
                lCustomerRiskScore.ScoreNameMismatch = 5
                lRiskElement = New RiskElement
                lRiskElement.RiskName = "ScoreNameMismatch"
                lRiskElement.Explanation = "The customer's name is different from the cardholder's name"
                lCustomerRiskScore.RiskElements.Add(lRiskElement)
            End If
        End If

        ' Grading when the countries differ: two L-rated countries add 2, and one L with one M
        ' adds 3. Every other pairing adds 5, including M with M, anything rated H, and any
        ' "UNKNOWN". AndAlso binds tighter than OrElse, so the ElseIf reads as (L and M) or (M and
        ' L).
        If lPersonRiskScore.Residence <> lCardRiskScore.CardCountry Then
            If GetCountryRisk(lPersonRiskScore.Residence) = "L" AndAlso GetCountryRisk(lCardRiskScore.CardCountry) = "L" Then
                lCustomerRiskScore.ScoreCountryMismatch = 2
            ElseIf GetCountryRisk(lPersonRiskScore.Residence) = "L" AndAlso GetCountryRisk(lCardRiskScore.CardCountry) = "M" OrElse
           GetCountryRisk(lPersonRiskScore.Residence) = "M" AndAlso GetCountryRisk(lCardRiskScore.CardCountry) = "L" Then
                lCustomerRiskScore.ScoreCountryMismatch = 3
            Else
                lCustomerRiskScore.ScoreCountryMismatch = 5
            End If
            lRiskElement = New RiskElement
            lRiskElement.RiskName = "ScoreCountryMismatch"
            lRiskElement.Explanation = "The customer's residence country is different from the cardholder's issuer country"
            lCustomerRiskScore.RiskElements.Add(lRiskElement)
        End If

        ' Worked example: person ScoreAml 1, card ScoreAml 3, a name mismatch (5) and no country
        ' difference gives max(1,3)+5+0 = 8. That total is above 4, so the risk is H.
        lCustomerRiskScore.ScoreAml = Math.Max(lPersonRiskScore.ScoreAml, lCardRiskScore.ScoreAml) + lCustomerRiskScore.ScoreNameMismatch + lCustomerRiskScore.ScoreCountryMismatch
        ' Bands: below 2 is L, above 4 is H, and 2 to 4 inclusive is M. Exactly one RiskAml
        ' element is added in every case.
        If lCustomerRiskScore.ScoreAml < 2 Then
            lCustomerRiskScore.RiskAml = "L"
            lRiskElement = New RiskElement
            lRiskElement.RiskName = "RiskAml"
            lRiskElement.Explanation = "The AML risk for this customer is LOW"
            lCustomerRiskScore.RiskElements.Add(lRiskElement)
        ElseIf lCustomerRiskScore.ScoreAml > 4 Then
            lCustomerRiskScore.RiskAml = "H"
            lRiskElement = New RiskElement
            lRiskElement.RiskName = "RiskAml"
            lRiskElement.Explanation = "The AML risk for this customer is HIGH"
            lCustomerRiskScore.RiskElements.Add(lRiskElement)
        Else
            lCustomerRiskScore.RiskAml = "M"
            lRiskElement = New RiskElement
            lRiskElement.RiskName = "RiskAml"
            lRiskElement.Explanation = "The AML risk for this customer is MEDIUM"
            lCustomerRiskScore.RiskElements.Add(lRiskElement)
        End If

        ' Both cost arguments are 5, so the charge is 5 whatever calculateCostByDate picks from
        ' the dates.
        logUsage(Code, "CheckCustomer", calculateCostByDate(New Date(2000, 1, 1), dteExtraction, 5, 5))
        Return lCustomerRiskScore

    End Function

    ''' <summary>
    ''' Returns coutComplet when dteBegin is strictly earlier than dteCached, otherwise coutBase.
    ''' With dteBegin 2000-01-01 and a later dteCached, the result is coutComplet. Equal dates give
    ''' coutBase.
    ''' </summary>
    Private Function calculateCostByDate(dteBegin As Date, dteCached As Date, coutBase As Integer, coutComplet As Integer) As Integer

        If dteBegin < dteCached Then Return coutComplet Else Return coutBase

    End Function

    ''' <summary>
    ''' Runs the sanctions, PEP and Interpol searches through GetNames and turns every returned row
    ''' into a Hit. If a language is given, it also attaches a PDF report built from the same
    ''' DataSet. Each list has its own probability threshold and can be switched off by passing "-"
    ''' as its check value.
    ''' </summary>
    Public Function CheckingName(ByVal Nom As String, ByVal Prenom As String, Passport As String, ByVal IsPerson As Boolean, isFullName As Boolean, ByVal ProbabiliteSanction As Double, ByVal ProbabilitePep As Double, ProbabiliteInterpol As Double, CountriesPep As String, CountriesInterpol As String, DteBegin As Date, language As String, checkSanctions As String, checkPeps As String, checkInterpol As String, ByVal Code As String) As CheckNameResult

        Dim lCheckNameResult As New CheckNameResult

        Dim sanctionsResult As New DataView
        Dim sanctionsList As New DataTable("SanctionsList")
        Dim pepsResult As New DataView
        Dim pepsList As New DataTable("PEPsList")
        Dim interpolResult As New DataView
        Dim interpolList As New DataTable("InterpolList")


        Dim dstMatches As New DataSet
        Dim isProduction As Boolean
        Dim isValid As Boolean

        ' The app setting text is converted implicitly to Boolean. Outside production isValid is
        ' forced to True, so any code is accepted.
        isProduction = ConfigurationManager.AppSettings.Item("IsProduction")
        If isProduction = True Then isValid = checkCode(Code) Else isValid = True
        ' Failing validation throws ApplicationException from the Else branch, after a warning is
        ' logged, and no search is run.
        If isValid = True OrElse isProduction = False Then

            dstMatches = GetNames(Nom, Prenom, IsPerson, isFullName, ProbabiliteSanction, ProbabilitePep, ProbabiliteInterpol, CountriesPep, CountriesInterpol, DteBegin, checkSanctions, checkPeps, checkInterpol)
            ' For non-persons only the sanctions table is copied. The PEP and Interpol tables stay
            ' the empty ones created above, so their loops add nothing even when their checks are
            ' on.
            If IsPerson = True Then
                sanctionsList = dstMatches.Tables("SanctionsList").Copy()
                pepsList = dstMatches.Tables("PepsList").Copy()
                interpolList = dstMatches.Tables("InterpolList").Copy()
            Else
                sanctionsList = dstMatches.Tables("SanctionsList").Copy()
            End If

            Dim lHits As New List(Of Hit)
            Dim lHit As Hit
            ' The "-" check is repeated here because GetNames still adds an empty or
            ' sanctions-only table when a list is skipped. For non-persons it runs the sanctions
            ' query whatever checkSanctions says.
            If checkSanctions <> "-" Then
                For Each r As DataRow In sanctionsList.Rows
                    lHit = New Hit
                    lHit.ListNumber = r("UID")
                    lHit.Name = r("Nom").ToString
                    ' Missing forenames and reasons become the text "UNKNOWN" instead of an empty
                    ' value, so every Hit field is filled.
                    lHit.Forename = IIf(r("Prenom") Is DBNull.Value, "UNKNOWN", r("Prenom").ToString)
                    lHit.IsPerson = r("IsPerson")
                    lHit.Reason = IIf(r("Reason") Is DBNull.Value, "UNKNOWN", r("Reason").ToString)
                    lHit.ListName = r("Source")
                    lHit.Score = r("scoreRelatif")
                    ' A missing LastUpdate becomes 1901-01-01. Sanctions hits are always marked
                    ' active, because no removal date is read for them.
                    lHit.LastUpdateDate = IIf(r("LastUpdate") Is DBNull.Value, DateSerial(1901, 1, 1), r("LastUpdate"))
                    lHit.HitType = "Sanction"
                    lHit.IsActive = True
                    If Not r("Nationalite") Is DBNull.Value Then lHit.Nationality = r("Nationalite").ToString Else lHit.Nationality = "UNKNOWN"
                    If Not r("BirthDate") Is DBNull.Value Then lHit.BirthDate = r("BirthDate").ToString Else lHit.BirthDate = "UNKNOWN"

                    lHits.Add(lHit)
                Next
            End If

            If checkPeps <> "-" Then
                For Each r As DataRow In pepsList.Rows
                    lHit = New Hit
                    ' PEP rows are keyed by ID and use Office as the reason. The hit is inactive
                    ' as soon as DteRemoved holds any value.
                    lHit.ListNumber = r("ID")
                    lHit.Name = r("Nom").ToString
                    lHit.Forename = IIf(r("Prenom") Is DBNull.Value, "UNKNOWN", r("Prenom").ToString)
                    lHit.IsPerson = True
                    lHit.Reason = IIf(r("Office") Is DBNull.Value, "UNKNOWN", r("Office"))
                    lHit.ListName = "Peps"
                    lHit.Score = r("scoreRelatif")
                    lHit.LastUpdateDate = IIf(r("DteLastUpdate") Is DBNull.Value, DateSerial(1901, 1, 1), r("DteLastUpdate"))
                    lHit.HitType = "Peps"
                    lHit.IsActive = IIf(r("DteRemoved") Is DBNull.Value, True, False)
                    If Not r("Country") Is DBNull.Value Then lHit.Nationality = r("Country").ToString Else lHit.Nationality = "UNKNOWN"
                    ' AndAlso stops before the comparison when BirthDate is DBNull. A stored birth
                    ' date of 0 is also reported as "UNKNOWN".
                    If Not r("BirthDate") Is DBNull.Value AndAlso r("BirthDate") <> 0 Then lHit.BirthDate = r("BirthDate").ToString Else lHit.BirthDate = "UNKNOWN"

                    lHits.Add(lHit)
                Next
            End If

            If checkInterpol <> "-" Then

                ' Interpol rows are mapped exactly like PEP rows, including ID, Office and
                ' DteRemoved. Only ListName and HitType differ.
                For Each r As DataRow In interpolList.Rows
                    lHit = New Hit
                    lHit.ListNumber = r("ID")
                    lHit.Name = r("Nom").ToString
                    lHit.Forename = IIf(r("Prenom") Is DBNull.Value, "UNKNOWN", r("Prenom").ToString)
                    lHit.IsPerson = True
                    lHit.Reason = IIf(r("Office") Is DBNull.Value, "UNKNOWN", r("Office"))
                    lHit.ListName = "Interpol"
                    lHit.Score = r("scoreRelatif")
                    lHit.LastUpdateDate = IIf(r("DteLastUpdate") Is DBNull.Value, DateSerial(1901, 1, 1), r("DteLastUpdate"))
                    lHit.HitType = "Interpol"
                    lHit.IsActive = IIf(r("DteRemoved") Is DBNull.Value, True, False)
                    If Not r("Country") Is DBNull.Value Then lHit.Nationality = r("Country").ToString Else lHit.Nationality = "UNKNOWN"
                    If Not r("BirthDate") Is DBNull.Value AndAlso r("BirthDate") <> 0 Then lHit.BirthDate = r("BirthDate").ToString Else lHit.BirthDate = "UNKNOWN"

                    lHits.Add(lHit)
                Next

            End If

            lCheckNameResult.Hits = lHits

            ' Nothing compares equal to String.Empty in Visual Basic, so a missing language also
            ' skips the report. The report threshold is the highest of the three probabilities;
            ' for example 70, 80 and 60 give 80.
            If language <> String.Empty Then
                lCheckNameResult.PdfDocument = CreatingNameCheckReportFromDataset(dstMatches, Nom, Prenom, Passport, IsPerson, Math.Max(Math.Max(ProbabiliteSanction, ProbabilitePep), ProbabiliteInterpol), DteBegin, language, Code)
            End If
        Else
            mylog.Warn("Invalid code used {0}", Code)
            Throw New ApplicationException("Invalid Code")
        End If

        Return lCheckNameResult

    End Function

    ''' <summary>
    ''' Applies the single Probabilite to all three lists and searches every country with "*". The
    ''' raw DataSet from GetNames is returned with no Hit conversion.
    ''' </summary>
    Public Function GetNamesAsDataset(ByVal Nom As String, ByVal Prenom As String, ByVal IsPerson As Boolean, ByVal isFullName As Boolean, ByVal Probabilite As Double, DteBegin As Date, ByVal checkSanctions As String, ByVal checkPeps As String, ByVal checkInterpol As String, ByVal Code As String) As DataSet

        Dim lMatches As New DataSet
        lMatches = GetNames(Nom, Prenom, IsPerson, isFullName, Probabilite, Probabilite, Probabilite, "*", "*", DteBegin, checkSanctions, checkPeps, checkInterpol)
        Return lMatches

    End Function

    ''' <summary>
    ''' Returns the top row of each list as a Likelihood. Persons get three entries, always in the
    ''' order sanctions, PEPs, Interpol; other names get one sanctions entry. The search uses a
    ''' fixed threshold of 10, split names, a 1901-01-01 begin date and "*" for PEPs and Interpol.
    ''' The sanctions selection comes from the caller's code.
    ''' </summary>
    <OperationContract(), WebGet(UriTemplate:="IsNameOnList?nom={nom}&prenom={prenom}&isPerson={isPerson}&code={code}")>
    Function IsNameOnList(ByVal Nom As String, ByVal Prenom As String, ByVal IsPerson As Boolean, ByVal Code As String) As List(Of Likelihood)
        '''
        ''' 20131212 - now use mathing function for person name. Note that with the entity list, only the person name
        ''' is used.
        '''

        Dim sanctionsResult As New DataView
        Dim sanctionsList As New DataTable("SanctionsList")
        Dim pepsResult As New DataView
        Dim pepsList As New DataTable("PEPsList")
        Dim interpolResult As New DataView
        Dim interpolList As New DataTable("InterpolList")

        Dim dstMatches As New DataSet
        Dim lLikelihood As New List(Of Likelihood)
        Dim lOfacLikelihood As New Likelihood
        Dim lPepsLikelihood As New Likelihood
        Dim lInterpolLikelihood As New Likelihood
        Dim lNotAPersonLikelihood As New Likelihood
        mylog.Debug("IsNameOnList called by {0} ", Code)

        Dim isProduction As Boolean
        Dim isValid As Boolean

        isProduction = ConfigurationManager.AppSettings.Item("IsProduction")
        If isProduction = True Then isValid = checkCode(Code) Else isValid = True
        If isValid = True OrElse isProduction = False Then
            ' If this returns "-" for a person search, the sanctions table is empty, so the
            ' default "OFAC" entry with probability 0 is returned.
            Dim otherSanctions As String = GetOtherSanctionsFromCode(Code)
            dstMatches = GetNames(Nom, Prenom, IsPerson, False, 10, 10, 10, "*", "*", New Date(1901, 1, 1), otherSanctions, "*", "*")

            sanctionsList = dstMatches.Tables("SanctionsList").Copy()

            ' Rows(0) is taken as each list's result, so which hit is reported depends on the row
            ' order the query functions produce.
            If IsPerson = True Then
                If sanctionsList.Rows.Count > 0 Then
                    lOfacLikelihood.Liste = sanctionsList.Rows(0)("Source")
                Else
                    ' A list with no rows still produces an entry, with Probability 0 and Numero
                    ' -1, so callers always get the same number of entries.
                    lOfacLikelihood.Liste = "OFAC"
                End If
                lOfacLikelihood.IsPerson = True
                If sanctionsList.Rows.Count > 0 Then
                    lOfacLikelihood.Probability = sanctionsList.Rows(0)("ScoreRelatif")
                    lOfacLikelihood.Numero = sanctionsList.Rows(0)("UID")
                Else
                    lOfacLikelihood.Probability = 0
                    lOfacLikelihood.Numero = -1
                End If
                lLikelihood.Add(lOfacLikelihood)

                pepsList = dstMatches.Tables("PepsList").Copy()
                lPepsLikelihood.Liste = "Peps"
                lPepsLikelihood.IsPerson = True
                If pepsList.Rows.Count > 0 Then
                    lPepsLikelihood.Probability = pepsList.Rows(0)("ScoreRelatif")
                    lPepsLikelihood.Numero = pepsList.Rows(0)("ID")
                Else
                    lPepsLikelihood.Probability = 0
                    lPepsLikelihood.Numero = -1
                End If

                lLikelihood.Add(lPepsLikelihood)
                interpolList = dstMatches.Tables("InterpolList").Copy()
                lInterpolLikelihood.Liste = "Interpol"
                lInterpolLikelihood.IsPerson = True
                If interpolList.Rows.Count > 0 Then
                    lInterpolLikelihood.Probability = interpolList.Rows(0)("ScoreRelatif")
                    ' Interpol entries are numbered from the NoInterpol column, while CheckingName
                    ' uses ID for the same list.
                    lInterpolLikelihood.Numero = interpolList.Rows(0)("NoInterpol")
                Else
                    lInterpolLikelihood.Probability = 0
                    lInterpolLikelihood.Numero = -1
                End If
                lLikelihood.Add(lInterpolLikelihood)
            Else
                If sanctionsList.Rows.Count > 0 Then
                    lNotAPersonLikelihood.Liste = sanctionsList.Rows(0)("Source")
                Else
                    lNotAPersonLikelihood.Liste = "OFAC"
                End If
                lNotAPersonLikelihood.IsPerson = False
                If sanctionsList.Rows.Count > 0 Then
                    lNotAPersonLikelihood.Probability = sanctionsList.Rows(0)("ScoreRelatif")
                    lNotAPersonLikelihood.Numero = sanctionsList.Rows(0)("UID")
                Else
                    lNotAPersonLikelihood.Probability = 0
                    lNotAPersonLikelihood.Numero = -1
                End If
                lLikelihood.Add(lNotAPersonLikelihood)
            End If

            ' Both costs are 4, so every successful call is charged 4.
            logUsage(Code, "IsNameOnList", calculateCostByDate(New Date(2000, 1, 1), dteExtraction, 4, 4))
            Return lLikelihood
        Else
            mylog.Warn("Invalid code used {0}", Code)
            Throw New ApplicationException("Invalid Code")
        End If

    End Function

    ''' <summary>
    ''' Normalises the names, then runs the enabled list queries as parallel tasks and waits for
    ''' them all. The resulting DataViews are collected as DataTables in one DataSet.
    ''' </summary>
    Private Function GetNames(ByVal Nom As String, ByVal Prenom As String, ByVal IsPerson As Boolean, ByVal isFullName As Boolean, ByVal ProbabiliteSanction As Double, ByVal ProbabilitePep As Double, ByVal ProbabiliteInterpol As Double, ByVal CountriesPep As String, CountriesInterpol As String, ByVal dteBegin As Date, checkSanctions As String, checkPeps As String, checkInterpol As String) As DataSet

        Dim sanctionsResult As New DataView
        Dim sanctionsList As New DataTable("SanctionsList")
        Dim pepsResult As New DataView
        Dim pepsList As New DataTable("PEPsList")
        Dim interpolResult As New DataView
        Dim interpolList As New DataTable("InterpolList")

        Dim lMatches As New DataSet

        Dim lArrayOfNames As New List(Of String)
        lArrayOfNames.Add("PASSPORT1997")

        '''
        ''' As we are doing passport checking, the soundex for the name must not be added any characters
        ''' corrective factor that we would need to add to compensate the removal of characters that 
        ''' make the soundex longuer. This would result in the given name having a soundex that has a smaller length that 
        ''' the person's name and therefore would reduce its weight in the calculus. I eliminated the soudnex test.
        '''

        Dim lArrayOfSurnames As New List(Of String)
        Dim lArrayOfGivenNames As New List(Of String)

        '''
        ''' 20190219
        ''' If the name is a cyrillic name then first translate it to a latin version because the matching functions
        ''' account on the phonetic which is not possible with a cyrillic character name.
        '''
        Dim bIsCyrillic As Boolean
        ' A forename left out of the query arrives as Nothing: the name is then searched alone.
        If Prenom Is Nothing Then Prenom = String.Empty
        ' Cyrillic names are transliterated with the "PASSPORT1997" scheme before any matching.
        ' bIsCyrillic tells each query that the text was converted. An empty forename is not
        ' transliterated.
        If isCyrillic(Nom) OrElse isCyrillic(Prenom) Then
            Nom = getRomanFromCyrillic(Nom, "PASSPORT1997")
            bIsCyrillic = True
            If Prenom <> String.Empty Then Prenom = getRomanFromCyrillic(Prenom, "PASSPORT1997")
        Else
            bIsCyrillic = False
        End If

        ' The surname is always simplified. The given name is simplified and passed through
        ' simplifyName only for split names; a full name keeps its original spelling apart from
        ' case and spacing.
        Dim surname As String = Nom.ToUpper.Trim
        Dim givenName As String = Prenom.ToUpper.Trim

        surname = simplifyCharacters(surname)
        If Not isFullName Then
            givenName = simplifyCharacters(givenName)
            givenName = simplifyName(givenName, "NAME")
        End If

        lArrayOfSurnames.Add(surname)
        lArrayOfGivenNames.Add(givenName)


        Dim i As Integer = -1
        Dim result As Task(Of DataView) = Nothing
        Dim resultPeps As Task(Of DataView) = Nothing
        Dim resultInterpol As Task(Of DataView) = Nothing
        ' Persons and full names can query all three lists. A non-person with a split name takes
        ' the Else branch and only the sanctions list is searched.
        If IsPerson = True Or isFullName = True Then
            Dim lTasks As New List(Of Task)
            If checkSanctions <> "-" Then
                result = Task.Factory.StartNew(Of DataView)(Function() GetSanctionsListHitResultsForPerson(surname, givenName, IsPerson, isFullName, ProbabiliteSanction, dteBegin, bIsCyrillic, checkSanctions))
                lTasks.Add(result)
                i += 1
            End If
            If checkPeps <> "-" Then
                resultPeps = Task.Factory.StartNew(Of DataView)(Function() GetPepListHitResultsForPerson(surname, givenName, isFullName, ProbabilitePep, CountriesPep, dteBegin, bIsCyrillic))
                lTasks.Add(resultPeps)
                i += 1
            End If
            If checkInterpol <> "-" Then
                resultInterpol = Task.Factory.StartNew(Of DataView)(Function() GetInterpolListHitResultsForPerson(surname, givenName, isFullName, ProbabiliteInterpol, CountriesInterpol, dteBegin, bIsCyrillic))
                lTasks.Add(resultInterpol)
            End If

            ' If every check is "-", the array is empty and WaitAll returns at once. A task that
            ' throws makes WaitAll raise an AggregateException, so no partial DataSet is returned.
            Task.WaitAll(lTasks.ToArray)
            ' Results are read only for the tasks that were started, since the others are still
            ' Nothing.
            If checkSanctions <> "-" Then
                sanctionsResult = result.Result
                sanctionsList = sanctionsResult.ToTable
            End If
            If checkPeps <> "-" Then
                pepsResult = resultPeps.Result
                pepsList = pepsResult.ToTable
            End If
            If checkInterpol <> "-" Then
                interpolResult = resultInterpol.Result
                interpolList = interpolResult.ToTable
            End If
            ' All three tables are always added, with empty ones for skipped lists, so callers can
            ' index them by name without checking.
            lMatches.Tables.Add(sanctionsList)
            lMatches.Tables.Add(pepsList)
            lMatches.Tables.Add(interpolList)
        Else
            ' A single task is started and waited on at once, so this path runs the sanctions
            ' query synchronously.
            Dim lResult As Task(Of DataView) = Task.Factory.StartNew(Of DataView)(Function() GetSanctionsListHitResultsForPerson(surname, givenName, IsPerson, isFullName, ProbabiliteSanction, dteBegin, bIsCyrillic, checkSanctions))

            Task.WaitAll(lResult)

            sanctionsResult = lResult.Result
            sanctionsList = sanctionsResult.ToTable()
            lMatches.Tables.Add(sanctionsList)
        End If

        Return lMatches

    End Function

    ''' <summary>
    ''' Fetches one list entry by number and logs the calling key at Warn level on every call.
    ''' </summary>
    <OperationContract(), WebGet(UriTemplate:="GetNameFromList?numero={numero}&liste={liste}&code={code}")>
    Function GetNameFromList(ByVal Numero As Long, ByVal Liste As String, ByVal Code As String) As Hit
        mylog.Warn("GetNameFromList executed by key {0}", Code)
        Dim isProduction As Boolean
        Dim isValid As Boolean

        isProduction = ConfigurationManager.AppSettings.Item("IsProduction")
        If isProduction = True Then isValid = checkCode(Code) Else isValid = True
        If isValid = True OrElse isProduction = False Then
            Dim lPerson As New Hit
            ' Routing: any list name containing "PEP" in any case goes to the PEP list, and
            ' exactly "INTERPOL" in any case goes to Interpol. Anything else is passed upper-cased
            ' as a sanctions list name; for example "ofac" becomes "OFAC". A Nothing list name
            ' throws here.
            If Liste.ToUpper.Contains("PEP") Then
                lPerson = getPersonFromPepList(Numero)
            ElseIf Liste.ToUpper = "INTERPOL" Then
                lPerson = getPersonFromInterpolList(Numero)
            Else
                lPerson = getPersonFromSanctionsList(Numero, Liste.ToUpper)
            End If
            ' Both cost arguments are CoutBase, so the dates never change the charge.
            logUsage(Code, "GetNameFromList", calculateCostByDate(New Date(2000, 1, 1), dteExtraction, CoutBase, CoutBase))
            Return lPerson
        Else
            mylog.Warn("Invalid code used {0}", Code)
            Throw New ApplicationException("Invalid Code")
        End If

    End Function

    ''' <summary>
    ''' Maps a country code to L, M, H or "UNKNOWN" using the numeric Risk column of the shared
    ''' Countries table. CheckCustomer calls this up to six times per request.
    ''' </summary>
    <OperationContract(), WebGet(UriTemplate:="GetCountryRisk?CountryCode={CountryCode}")>
    Function GetCountryRisk(CountryCode As String) As String

        ' The lock is held only while the shared table is copied. The Select below then runs on a
        ' private copy.
        HttpContext.Current.Application.Lock()
        Dim lCountries As DataTable
        lCountries = CType(HttpContext.Current.Application("Countries"), DataTable).Copy()
        HttpContext.Current.Application.UnLock()

        Dim drows() As DataRow
        ' Single quotes are doubled so the code stays a literal inside the DataTable filter
        ' expression. A Nothing code throws on ToUpper.
        drows = lCountries.Select("Code='" & CountryCode.ToUpper.Replace("'", "''") & "'")
        If drows.Length > 0 AndAlso Not drows(0)("Risk") Is DBNull.Value Then
            ' A Risk below 1 gives L, above 1 gives H, and exactly 1 gives M; for example 0.5 is L
            ' and 2 is H. A missing row or a null Risk falls through to "UNKNOWN".
            If drows(0)("Risk") < 1 Then Return "L" Else If drows(0)("Risk") > 1 Then Return "H" Else Return "M"
        Else
            Return "UNKNOWN"
        End If

    End Function

End Class
