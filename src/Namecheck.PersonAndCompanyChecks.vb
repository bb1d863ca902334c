' Exposes web GET operations that screen people, identity documents, face photos and companies,
' each returning a result object whose RiskElements list gets one entry per finding. Person and
' company checks follow one pattern: a country-risk lookup sets ScoreAml, ScoreAml is banded into
' RiskAml, then the name goes through BeforeCheckingName and any hits add a flag. The MRZ
' operations parse fixed-position document lines, recompute check digits with calculateCheckSum
' and compare them to the printed ones before screening the decoded name. Outside services are
' reached over HTTP at addresses from AppSettings, and every public operation calls logUsage as
' its last step, so a check that throws records no usage.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports Newtonsoft.Json.Linq
Imports System.Configuration
Imports Formatting = Newtonsoft.Json.Formatting
Imports Newtonsoft.Json
Imports System.Web

Partial Public Class Namecheck

#Region "Creditcards"

    ''' <summary>
    ''' Fetches card details by appending cardNumber as is to the CreditCardAddress setting, and
    ''' returns the raw response text. On any transport error it logs the cause and throws a plain
    ''' "Service unavailable" exception, so callers never see the underlying error.
    ''' </summary>
    Private Function callCreditCardInformationWebService(ByVal cardNumber As String) As String
        Dim cliCredit As New Net.WebClient
        cliCredit.Encoding = System.Text.Encoding.UTF8

        Dim result As String

        cliCredit.Headers.Add("Accept-Version: 3")

        ' A CreditCardKey of exactly "NONE" turns authentication off. Any other value becomes the
        ' user part of a Basic credential, which is the Base64 of the ASCII text key:password.
        If Not System.Configuration.ConfigurationManager.AppSettings.Item("CreditCardKey") = "NONE" Then
            Dim encoded = Convert.ToBase64String(
  System.Text.Encoding.ASCII.GetBytes(
    System.Configuration.ConfigurationManager.AppSettings.Item("CreditCardKey") + ":CREDIT_CARD_API_PASSWORD"))

            cliCredit.Headers(HttpRequestHeader.Authorization) =
    String.Format("Basic {0}", encoded)
        End If

        Try
            result = cliCredit.DownloadString(System.Configuration.ConfigurationManager.AppSettings.Item("CreditCardAddress") & cardNumber)
        Catch ex As Exception
            ' Both the outer and the inner message go to the log, because the exception thrown
            ' below carries only a fixed message.
            mylog.Error("Could not call Credit Card Webservice {0}", ex.Message.ToString)
            If ex.InnerException IsNot Nothing Then
                mylog.Error(ex.InnerException.Message.ToString)
            End If
            Throw New Exception("Service unavailable")
        End Try

        Return result
    End Function
#End Region

#Region "Person"
    ''' <summary>
    ''' Copies the query values into the score and lets getPersonInformation fill in the AML score,
    ''' its band and the list hits. ResidenceCountry is upper-cased here, so a missing value makes
    ''' ToUpper throw before any lookup runs.
    ''' </summary>
    <OperationContract()> <WebGet(UriTemplate:="CheckPerson?name={name}&forename={forename}&residenceCountry={residenceCountry}&neutralCountry={neutralCountry}&probability={probability}&code={code}")> Public Function CheckPerson(Name As String, Forename As String, ResidenceCountry As String, NeutralCountry As String, Probability As Integer, Code As String) As PersonRiskScore
        Dim result As New PersonRiskScore
        result.Name = Name
        result.Forename = Forename
        result.Residence = ResidenceCountry.ToUpper
        result.NeutralCountry = NeutralCountry

        ' getPersonInformation fills the object it is given and returns that same instance, so
        ' this reassignment keeps result pointing at it.
        result = getPersonInformation(result, Probability, Code)

        ' The two 4 values are the cost arguments shared with the MRZ and picture checks; the
        ' extended and company checks pass 6.
        logUsage(Code, "CheckPerson", calculateCostByDate(New DateTime(2000, 1, 1), dteExtraction, 4, 4))
        Return result
    End Function

    ''' <summary>
    ''' Runs the same base scoring as CheckPerson on a PersonExtendedRiskScore, then adds article
    ''' and news searches. The risk elements from those searches are appended after the ones
    ''' getPersonInformation produced, so their order in the list is fixed.
    ''' </summary>
    <OperationContract()> <WebGet(UriTemplate:="CheckPersonExtended?name={name}&forename={forename}&residenceCountry={residenceCountry}&neutralCountry={neutralCountry}&jobPosition={jobPosition}&jobCompany={jobCompany}&probability={probability}&code={code}")> Public Function CheckPersonExtended(Name As String, Forename As String, ResidenceCountry As String, NeutralCountry As String, JobPosition As String, JobCompany As String, Probability As Integer, Code As String) As PersonExtendedRiskScore
        Dim result As New PersonExtendedRiskScore
        result.Name = Name
        result.Forename = Forename
        result.Residence = ResidenceCountry.ToUpper
        result.NeutralCountry = NeutralCountry

        ' The extended object is passed where a PersonRiskScore is expected and comes back as the
        ' same instance, so its article and news fields are still there to fill below.
        result = getPersonInformation(result, Probability, Code)

        Dim listeLanguage As New List(Of String)

        ' This list holds only en-us and is the language list for both collectArticles calls and
        ' for collectNews.
        listeLanguage.Add("en-us") 'languageCode
        ' The negative search passes True and no extra terms. The job search passes False plus a
        ' clause built from company and position: JobCompany Bank and JobPosition Director give "
        ' AND (Bank AND Director)".
        result.NegativeArticles = collectArticles(result.Name, result.Forename, True, listeLanguage, "")
        result.JobArticles = collectArticles(result.Name, result.Forename, False, listeLanguage, " AND (" & JobCompany & " AND " & JobPosition & ")")
        result.NegativeNews = collectNews(result.Name, result.Forename, True, listeLanguage)

        Dim positif As RiskElement

        ' Here the risk is an absence: zero job articles raise a flag. The two checks below flag
        ' any nonzero count instead.
        If result.JobArticles.Count = 0 Then
            positif = New RiskElement With {
                .RiskName = "PersonHasNoRelatedJobArticles",
                .Explanation = "The system found no articles confirming the person's job and position. Please check if he really holds his job in the stated company"
                    }
            result.RiskElements.Add(positif)
        End If

        If result.NegativeArticles.Count > 0 Then
            positif = New RiskElement With {
                .RiskName = "PersonHasNegativeArticles",
                .Explanation = "The person is highlighted in negative articles. Please read the articles to detect any potential AML risk"
                    }
            result.RiskElements.Add(positif)
        End If

        If result.NegativeNews.Count > 0 Then
            positif = New RiskElement With {
                .RiskName = "PersonHasNegativeNews",
                .Explanation = "The person is mentioned in negative news. Please read the articles to detect any potential AML risk"
                    }
            result.RiskElements.Add(positif)
        End If

        logUsage(Code, "CheckPersonExtended", calculateCostByDate(New DateTime(2000, 1, 1), dteExtraction, 6, 6))
        Return result
    End Function

    ''' <summary>
    ''' Fills personne and returns it. GetCountryRisk maps L to ScoreAml 0 and M to 2, and any other
    ''' answer to 5. A residence equal to NeutralCountry skips the lookup and scores 0. The score is
    ''' then banded as below 2 low, above 4 high and medium otherwise, so the only values produced
    ''' here, 0, 2 and 5, fall into L, M and H.
    ''' </summary>
    Private Function getPersonInformation(ByVal personne As PersonRiskScore, ByVal probability As Integer, ByVal code As String) As PersonRiskScore
        Dim riskItem As RiskElement
        If Not personne.NeutralCountry = personne.Residence Then
            Dim riskAML = GetCountryRisk(personne.Residence)

            If riskAML = "L" Then
                personne.ScoreAml = 0
            ElseIf riskAML = "M" Then
                personne.ScoreAml = 2

                riskItem = New RiskElement With {
                    .RiskName = "ScoreAml",
                    .Explanation = "The person lives in a medium risk country"
                        }
                personne.RiskElements.Add(riskItem)
            Else
                personne.ScoreAml = 5

                riskItem = New RiskElement With {
                    .RiskName = "ScoreAml",
                    .Explanation = "The person lives in a high risk country"
                        }
                personne.RiskElements.Add(riskItem)
            End If
        Else
            personne.ScoreAml = 0

            riskItem = New RiskElement With {
                .RiskName = "ScoreAml",
                .Explanation = "The person lives in the Neutral country"
                    }
        End If

        If personne.ScoreAml < 2 Then
            personne.RiskAml = "L"

            riskItem = New RiskElement With {
                .RiskName = "RiskAml",
                .Explanation = "The AML risk for this person is LOW"
                    }
            personne.RiskElements.Add(riskItem)


        ElseIf personne.ScoreAml > 4 Then
            personne.RiskAml = "H"

            riskItem = New RiskElement With {
                .RiskName = "RiskAml",
                .Explanation = "The AML risk for this person is HIGH"
                    }
            personne.RiskElements.Add(riskItem)

        Else
            personne.RiskAml = "M"

            riskItem = New RiskElement With {
                .RiskName = "RiskAml",
                .Explanation = "The AML risk for this person is MEDIUM"
                    }
            personne.RiskElements.Add(riskItem)

        End If

        ' True selects person screening with the forename, and the caller's probability is passed
        ' through. The DateTime argument is the same fixed value used in every screening call in
        ' this class.
        personne.HitsOnLists = BeforeCheckingName(personne.Name, personne.Forename, True, New DateTime(2000, 1, 1), probability, code)
        If personne.HitsOnLists.Count > 0 Then
            personne.PersonHasHits = True
            riskItem = New RiskElement With {
                .RiskName = "PersonHasHits",
                .Explanation = "The person's name is similar to names on sanctions' and PEP lists. Please check if the hits apply to the card holder."
                    }
            personne.RiskElements.Add(riskItem)
        Else
            personne.PersonHasHits = False
        End If

        Return personne
    End Function

    <OperationContract()> <WebGet(UriTemplate:="CheckMRZ3?line1={line1}&line2={line2}&line3={line3}&probability={probability}&code={code}")> Public Function CheckMRZ3(Line1 As String, Line2 As String, Line3 As String, Probability As Integer, Code As String) As Mrz3Information
        Dim result As New Mrz3Information

        ' Trimming and upper-casing happen before the length test, so surrounding spaces are
        ' accepted but a line still not exactly 30 characters long is rejected. A Nothing line
        ' throws here.
        Line1 = Line1.Trim.ToUpper
        Line2 = Line2.Trim.ToUpper
        Line3 = Line3.Trim.ToUpper

        If Not Line1.Length = 30 Or Not Line2.Length = 30 Or Not Line3.Length = 30 Then
            Throw New Exception("Invalid MRZ Length")
        End If

        If Line1.Substring(0, 1) = "P" Then
            result.Type = "Passport"
        ElseIf Line1.Substring(0, 1) = "I" Then
            result.Type = "ID card"
        Else
            result.Type = "Other"
        End If

        Dim nameZone = Line3.Substring(0, 29)
        'check if name or forename has two parts
        Dim names = nameZone.Split(New String() {"<<"}, StringSplitOptions.None)
        result.Name = names(0)
        Dim forename = names(1)

        result.ForeName = forename.Replace("<", " ")
        ' Trim removes filler from both ends, so a nine-slot field AB123<<<< becomes AB123.
        result.DocumentNumber = Line1.Substring(5, 9).Trim("<")
        result.Sex = Line2.Substring(7, 1)
        result.Nationality = Line2.Substring(15, 3).Trim("<")
        result.IssuingCountry = Line1.Substring(2, 3).Trim("<")

        Dim yearPrefix As String

        ' The two-digit birth year is placed in a century here. If it is not below the last two
        ' digits of the current year, the prefix comes from the year 100 years back;
        ' otherwise it comes from the current year. If the current year ends in 24, then 85 goes
        ' to the previous century and 05 stays in the current one. A birth year equal to 24 also
        ' goes back a century.
        If Not CInt(Line2.Substring(0, 2)) < CInt(System.DateTime.Today.Year.ToString.Substring(2, 2)) Then
            yearPrefix = System.DateTime.Today.Year - 100
        Else
            yearPrefix = System.DateTime.Today.Year
        End If

        ' yearPrefix holds a four-digit year as text, and only its first two digits are joined to
        ' the birth year. For example, a prefix of 1931 with birth year 40 gives 1940. The month
        ' and day text convert implicitly, and an impossible date such as month 13 throws.
        Dim dateOfBirth = New DateTime(yearPrefix.ToString.Substring(0, 2) & Line2.Substring(0, 2), Line2.Substring(2, 2), Line2.Substring(4, 2))
        result.DateOfBirth = dateOfBirth

        ' Expiry years are always placed in 20xx, so 05 becomes 2005 and 99 becomes 2099.
        Dim dateOfExpiry = New DateTime("20" & Line2.Substring(8, 2), Line2.Substring(10, 2), Line2.Substring(12, 2))
        result.DateOfExpiry = dateOfExpiry

        result.CheckDigitLine1Position15 = calculateCheckSum(Line1.Substring(5, 9))
        result.CheckDigitLine2Position7 = calculateCheckSum(Line2.Substring(0, 6))
        result.CheckDigitLine2Position15 = calculateCheckSum(Line2.Substring(8, 6))

        Dim compositeCheckSum = calculateCheckSum(Line1.Substring(5, 25) + Line2.Substring(0, 7) + Line2.Substring(8, 7) + Line2.Substring(18, 11))
        result.CheckDigitLine2Position30 = compositeCheckSum.ToString.Substring(compositeCheckSum.ToString.Length - 1, 1)

        ' isCorrect starts true. Each mismatch clears it and adds its own named element, so
        ' several bad digits give several elements while CheckSumsAreCorrect stays a single false.
        Dim isCorrect As Boolean = True
        Dim myElement As RiskElement

        If Not result.CheckDigitLine1Position15 = Line1(14).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine1Position15",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        If Not result.CheckDigitLine2Position7 = Line2(6).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position7",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        If Not result.CheckDigitLine2Position15 = Line2(14).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position15",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        If Not result.CheckDigitLine2Position30 = Line2(29).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position30",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        ' Screening runs even when check digits fail, so a document that fails its checks still
        ' reports list hits for the decoded name.
        result.HitsOnLists = BeforeCheckingName(result.Name, result.ForeName, True, New DateTime(2000, 1, 1), Probability, Code)
        If result.HitsOnLists.Count > 0 Then
            result.PersonHasHits = True
            myElement = New RiskElement With {
                .RiskName = "PersonHasHits",
                .Explanation = "The person's name is similar to names on sanctions' and PEP lists. Please check if the hits apply to the card holder."
                    }
            result.RiskElements.Add(myElement)
        Else
            result.PersonHasHits = False
        End If

        result.CheckSumsAreCorrect = isCorrect

        logUsage(Code, "CheckMRZ3", calculateCostByDate(New DateTime(2000, 1, 1), dteExtraction, 4, 4))
        Return result

    End Function

    <OperationContract()> <WebGet(UriTemplate:="CheckMRZ2?line1={line1}&line2={line2}&probability={probability}&code={code}")> Public Function CheckMRZ2(Line1 As String, Line2 As String, Probability As Integer, Code As String) As Mrz2Information
        Dim result As New Mrz2Information

        Line1 = Line1.Trim.ToUpper
        Line2 = Line2.Trim.ToUpper

        If Not Line1.Length = 44 Or Not Line2.Length = 44 Then
            Throw New Exception("Invalid MRZ Length")
        End If

        If Line1.Substring(0, 1) = "P" Then
            result.Type = "Passport"
        ElseIf Line1.Substring(0, 1) = "I" Then
            result.Type = "ID card"
        Else
            result.Type = "Other"
        End If

        Dim nameZone = Line1.Substring(5, 39)

        'check if name or forename has two parts
        Dim names = nameZone.Split(New String() {"<<"}, StringSplitOptions.None)
        result.Name = names(0)
        Dim forename = names(1)

        result.ForeName = forename.Replace("<", " ")

        result.DocumentNumber = Line2.Substring(0, 9).Trim("<")
        result.Sex = Line2.Substring(20, 1)
        result.Nationality = Line2.Substring(10, 3).Trim("<")
        result.IssuingCountry = Line1.Substring(2, 3).Trim("<")

        Dim yearPrefix As String

        If Not CInt(Line2.Substring(13, 2)) < CInt(System.DateTime.Today.Year.ToString.Substring(2, 2)) Then
            yearPrefix = System.DateTime.Today.Year - 100
        Else
            yearPrefix = System.DateTime.Today.Year
        End If

        Dim dateOfBirth = New DateTime(yearPrefix.ToString.Substring(0, 2) & Line2.Substring(13, 2), Line2.Substring(15, 2), Line2.Substring(17, 2))
        result.DateOfBirth = dateOfBirth

        Dim dateOfExpiry = New DateTime("20" & Line2.Substring(21, 2), Line2.Substring(23, 2), Line2.Substring(25, 2))
        result.DateOfExpiry = dateOfExpiry

        result.CheckDigitLine2Position10 = calculateCheckSum(Line2.Substring(0, 9))
        result.CheckDigitLine2Position20 = calculateCheckSum(Line2.Substring(13, 6))
        result.CheckDigitLine2Position28 = calculateCheckSum(Line2.Substring(21, 6))
        Dim checkSumLine2Position43, stringCheqpos43 As String

        stringCheqpos43 = String.Empty
        ' When the optional-data field is all filler, its check digit is recorded as "<" instead
        ' of being computed; otherwise the computed value is stored as text. Only the digits at
        ' offsets 9, 19, 27 and 43 are compared below, so this value is reported without affecting
        ' CheckSumsAreCorrect.
        If Line2.Substring(28, 14) <> "<<<<<<<<<<<<<<" Then
            checkSumLine2Position43 = calculateCheckSum(Line2.Substring(28, 14))
            stringCheqpos43 = checkSumLine2Position43.ToString
        Else
            Line2.Remove(42, 1).Insert(42, "<")
            stringCheqpos43 = "<"
        End If

        result.CheckDigitLine2Position43 = stringCheqpos43

        ' The composite input is the document number with its check digit (0-9), the birth date
        ' with its check digit (13-19), and the span from expiry through the optional-data check
        ' digit (21-42). As in CheckMRZ3, only the last character of the result is kept.
        Dim compositeCheckSum = calculateCheckSum(Line2.Substring(0, 10) + Line2.Substring(13, 7) + Line2.Substring(21, 22))
        result.CheckDigitLine2Position44 = compositeCheckSum.ToString.Substring(compositeCheckSum.ToString.Length - 1, 1)

        Dim isCorrect As Boolean = True
        Dim myElement As RiskElement

        If Not result.CheckDigitLine2Position10.ToString = Line2(9).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position10",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        If Not result.CheckDigitLine2Position20.ToString = Line2(19).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position20",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        If Not result.CheckDigitLine2Position28.ToString = Line2(27).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position28",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        If Not result.CheckDigitLine2Position44 = Line2(43).ToString Then
            isCorrect = False
            myElement = New RiskElement With {
                .RiskName = "CheckDigitLine2Position44",
                .Explanation = "The check digit is not correct"
                    }
            result.RiskElements.Add(myElement)
        End If

        ' Here the flag is set before screening, and screening results never change it.
        result.CheckSumsAreCorrect = isCorrect

        result.HitsOnLists = BeforeCheckingName(result.Name, result.ForeName, True, New DateTime(2000, 1, 1), Probability, Code)
        If result.HitsOnLists.Count > 0 Then
            result.PersonHasHits = True
            myElement = New RiskElement With {
                .RiskName = "PersonHasHits",
                .Explanation = "The person's name is similar to names on sanctions' and PEP lists. Please check if the hits apply to the card holder."
                    }
            result.RiskElements.Add(myElement)
        Else
            result.PersonHasHits = False
        End If

        logUsage(Code, "CheckMRZ2", calculateCostByDate(New DateTime(2000, 1, 1), dteExtraction, 4, 4))
        Return result

    End Function

    ''' <summary>
    ''' Both pictures go to face detection first, and the two face ids are then posted to the verify
    ''' endpoint, which needs them. Each byte array is capped at 4,000,000 bytes before any request
    ''' is made, and a Nothing array throws on Length.
    ''' </summary>
    <OperationContract()> <WebGet(UriTemplate:="CheckIdPicture?IdCardPicture={IdCardPicture}&PersonPicture={PersonPicture}&code={code}")> Public Function CheckIdPicture(IdCardPicture As Byte(), PersonPicture As Byte(), Code As String) As PictureComparison
        If IdCardPicture.Length > 4000000 Or PersonPicture.Length > 4000000 Then
            Throw New Exception("Picture size too big")
        End If

        Dim result As New PictureComparison

        Dim idCard = getPictureInformation(IdCardPicture, Code)
        Dim person = getPictureInformation(PersonPicture, Code)

        Dim request As HttpWebRequest
        request = CType(WebRequest.Create(ConfigurationManager.AppSettings.Item("FaceApiAddress") & "verify"), HttpWebRequest)
        request.Headers.Add("Ocp-Apim-Subscription-Key: YOUR_FACE_API_SUBSCRIPTION_KEY")
        request.ContentType = "application/json"
        request.Method = "POST"

        ' The body carries the face ids that getPictureInformation read from the two detect
        ' responses.
        Dim body As String = "{'faceId1':'" & idCard.PictureID & "','faceId2':'" & person.PictureID & "'}"
        Dim sWriter As StreamWriter = New StreamWriter(request.GetRequestStream)
        sWriter.Write(body)
        sWriter.Flush()
        sWriter.Close()

        Dim response As WebResponse
        response = request.GetResponse
        response = request.GetResponse

        Dim sr As StreamReader = New StreamReader(response.GetResponseStream)
        Dim stringJSON As String
        stringJSON = sr.ReadToEnd
        sr.Close()

        ' isIdentical is copied as returned, and confidence is scaled to a percentage, so 0.73
        ' becomes 73.
        Dim obj As JObject = CType(JsonConvert.DeserializeObject(stringJSON), JObject)

        result.IdCardPicture = idCard
        result.PersonPicture = person

        result.IsSamePerson = obj.Item("isIdentical")
        result.ConfidenceLevel = CDbl(obj.Item("confidence")) * 100

        logUsage(Code, "CheckIdPicture", calculateCostByDate(New DateTime(2000, 1, 1), dteExtraction, 4, 4))
        Return result

    End Function

    ''' <summary>
    ''' Posts the raw image bytes to the detect endpoint, asking for a face id and the gender, age,
    ''' emotion and noise attributes. It reads only the first face in the returned array: extra
    ''' faces are ignored, and an image with no detected face gives an empty array, so obj(0)
    ''' throws.
    ''' </summary>
    Private Function getPictureInformation(ByVal input() As Byte, ByVal code As String) As PictureInformation
        Dim result As New PictureInformation

        Dim request As HttpWebRequest
        request = CType(WebRequest.Create(ConfigurationManager.AppSettings.Item("FaceApiAddress") & "detect?returnFaceId=true&returnFaceLandmarks=false&returnFaceAttributes=gender,age,emotion,noise"), HttpWebRequest)
        request.Headers.Add("Ocp-Apim-Subscription-Key: YOUR_FACE_API_SUBSCRIPTION_KEY")
        request.ContentType = "application/octet-stream"
        request.Method = "POST"

        Dim sWriter As BinaryWriter = New BinaryWriter(request.GetRequestStream)
        sWriter.Write(input)
        sWriter.Flush()
        sWriter.Close()

        Dim response As WebResponse
        response = request.GetResponse

        Dim sr As StreamReader = New StreamReader(response.GetResponseStream)
        Dim stringJSON As String
        stringJSON = sr.ReadToEnd
        sr.Close()

        Dim obj As JArray = CType(JsonConvert.DeserializeObject(stringJSON), JArray)

        result.PictureID = obj(0).Item("faceId")

        result.FearLevel = obj(0).Item("faceAttributes").Item("emotion").Item("fear")
        result.Age = obj(0).Item("faceAttributes").Item("age")
        ' Gender is cut to its first letter in upper case, so male becomes M.
        result.Gender = obj(0).Item("faceAttributes").Item("gender").ToString.Substring(0, 1).ToUpper

        ' Quality is the complement of the noise value, so noise 0.2 gives 0.8 and a noise value
        ' of 0 gives 1.
        Dim myBaseScore = 1 - CDbl(obj(0).Item("faceAttributes").Item("noise").Item("value"))
        result.PictureQuality = myBaseScore


        Return result

    End Function

    ''' <summary>
    ''' Peaks at 1 when input is 0.5 and falls linearly to 0 at both 0 and 1. For example, 0.25
    ''' gives 1 - 0.25 × 2 = 0.5, and inputs outside 0 to 1 give negative results.
    ''' </summary>
    Private Function getExposureScore(ByVal input As Double) As Double
        Dim result As Double

        result = 1 - (Math.Abs(0.5 - input)) * 2

        Return result
    End Function

#End Region

#Region "Company"

    ''' <summary>
    ''' Follows the CheckPerson flow without a forename. ResidenceCountry is upper-cased, and
    ''' getCompanyInformation fills the scores, list hits and registry matches before usage is
    ''' logged.
    ''' </summary>
    <OperationContract()> <WebGet(UriTemplate:="CheckCompany?name={name}&residenceCountry={residenceCountry}&neutralCountry={neutralCountry}&probability={probability}&code={code}")> Public Function CheckCompany(Name As String, ResidenceCountry As String, NeutralCountry As String, Probability As Integer, Code As String) As CompanyRiskScore
        Dim result As New CompanyRiskScore
        result.Name = Name
        result.Residence = ResidenceCountry.ToUpper
        result.NeutralCountry = NeutralCountry

        result = getCompanyInformation(result, Probability, Code)

        logUsage(Code, "CheckCompany", calculateCostByDate(New DateTime(2000, 1, 1), dteExtraction, 6, 6))

        Return result
    End Function

    ''' <summary>
    ''' Scores and bands the company exactly as getPersonInformation does for a person. It then
    ''' screens the name with False and a fixed probability of 95 instead of the caller's value; the
    ''' caller's Probability is used only when screening each registry match in getOpenCorporates.
    ''' </summary>
    Private Function getCompanyInformation(ByVal personne As CompanyRiskScore, ByVal Probability As Integer, ByVal code As String) As CompanyRiskScore
        Dim riskItem As RiskElement
        If Not personne.NeutralCountry = personne.Residence Then
            Dim riskAML = GetCountryRisk(personne.Residence)

            If riskAML = "L" Then
                personne.ScoreAml = 0
            ElseIf riskAML = "M" Then
                personne.ScoreAml = 2

                riskItem = New RiskElement With {
                    .RiskName = "ScoreAml",
                    .Explanation = "The company is located in a medium risk country"
                        }
                personne.RiskElements.Add(riskItem)
            Else
                personne.ScoreAml = 5

                riskItem = New RiskElement With {
                    .RiskName = "ScoreAml",
                    .Explanation = "The company is located in a high risk country"
                        }
                personne.RiskElements.Add(riskItem)
            End If
        Else
            personne.ScoreAml = 0

            riskItem = New RiskElement With {
                .RiskName = "ScoreAml",
                .Explanation = "The company is located in the Neutral country"
                    }
        End If

        If personne.ScoreAml < 2 Then
            personne.RiskAml = "L"

            riskItem = New RiskElement With {
                .RiskName = "RiskAml",
                .Explanation = "The AML risk for this company is LOW"
                    }
            personne.RiskElements.Add(riskItem)


        ElseIf personne.ScoreAml > 4 Then
            personne.RiskAml = "H"

            riskItem = New RiskElement With {
                .RiskName = "RiskAml",
                .Explanation = "The AML risk for this company is HIGH"
                    }
            personne.RiskElements.Add(riskItem)

        Else
            personne.RiskAml = "M"

            riskItem = New RiskElement With {
                .RiskName = "RiskAml",
                .Explanation = "The AML risk for this company is MEDIUM"
                    }
            personne.RiskElements.Add(riskItem)

        End If

        personne.HitsOnLists = BeforeCheckingName(personne.Name, String.Empty, False, New DateTime(2000, 1, 1), 95, code)
        If personne.HitsOnLists.Count > 0 Then
            personne.CompanyHasHits = True
            riskItem = New RiskElement With {
                .RiskName = "CompanyHasHits",
                .Explanation = "The company's name is similar to names on sanctions' lists. Please check if the hits apply to the company."
                    }
            personne.RiskElements.Add(riskItem)
        Else
            personne.CompanyHasHits = False
        End If
        ' The registry search runs after the company's own screening. It uses the upper-cased
        ' residence as the jurisdiction, which callOpenCorporateWebService lower-cases again.
        personne.CompaniesFound = getOpenCorporates(personne.Name, personne.Residence, Probability, code)

        Return personne
    End Function

    ''' <summary>
    ''' Returns one CompanyInformation per entry under results.companies in the registry response,
    ''' or an empty list when either level is absent. A response that is not a JSON object makes the
    ''' CType throw.
    ''' </summary>
    Private Function getOpenCorporates(ByVal name As String, ByVal country As String, ByVal probability As Integer, ByVal code As String) As List(Of CompanyInformation)
        Dim result As New List(Of CompanyInformation)

        'Check la compagnie

        Dim compagnies As String
        compagnies = callOpenCorporateWebService(name, country)

        Dim objRaw As JObject = CType(JsonConvert.DeserializeObject(compagnies), JObject)

        If Not objRaw("results") Is Nothing Then
            If Not objRaw("results")("companies") Is Nothing Then
                Dim myCompany As CompanyInformation
                Dim positif As RiskElement
                Dim compagnieArray As JArray = CType(objRaw("results")("companies"), JArray)

                For Each objCompagnie As JToken In compagnieArray
                    myCompany = New CompanyInformation
                    myCompany.Name = estNull(objCompagnie("company")("name"), String.Empty)
                    myCompany.LegalIdentifier = estNull(objCompagnie("company")("company_number"), String.Empty)
                    myCompany.IncorporationDate = estNull(objCompagnie("company")("incorporation_date"), String.Empty)
                    myCompany.CompanyType = estNull(objCompagnie("company")("company_type"), String.Empty)
                    myCompany.InformationUrl = estNull(objCompagnie("company")("opencorporates_url"), String.Empty)
                    myCompany.Address = estNull(objCompagnie("company")("registered_address_in_full"), String.Empty)

                    ' previous_names is optional. When present, each entry's company_name is
                    ' added, so a company can carry several earlier names.
                    If Not objCompagnie("company")("previous_names") Is Nothing Then
                        Dim previousNames As JArray = objCompagnie("company")("previous_names")
                        For Each aka As JToken In previousNames
                            myCompany.PreviousNames.Add(estNull(aka("company_name"), String.Empty))
                        Next
                    End If

                    ' Each match is screened on its current name only, with the caller's
                    ' probability. CompanyHasHits is set only on a hit, so a match without hits
                    ' keeps the value CompanyInformation starts with.
                    myCompany.HitsOnLists = BeforeCheckingName(myCompany.Name, String.Empty, False, New DateTime(2000, 1, 1), probability, code)

                    If myCompany.HitsOnLists.Count > 0 Then
                        myCompany.CompanyHasHits = True
                        positif = New RiskElement With {
                            .RiskName = "CompanyHasHits",
                            .Explanation = "The company's name is similar to names on sanctions' lists. Please check if the hits apply to the company."
                                }
                        myCompany.RiskElements.Add(positif)
                    End If
                    result.Add(myCompany)
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Queries the registry with the URL-encoded name, the URL-encoded lower-cased country as the
    ''' jurisdiction code ("GB" becomes "gb") and the OpenCorporatesKey setting, and returns the raw
    ''' response text. Errors are logged and rethrown as "Service unavailable", as in the card
    ''' lookup.
    ''' </summary>
    Private Function callOpenCorporateWebService(ByVal name As String, ByVal country As String) As String
        Dim client As New Net.WebClient
        client.Encoding = System.Text.Encoding.UTF8

        Dim result As String

        Try
            ' ServicePointManager settings are process-wide, and this assignment replaces the
            ' protocol set rather than adding to it, so it affects every later outgoing request of
            ' the service.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            System.Net.ServicePointManager.Expect100Continue = True
            result = client.DownloadString(ConfigurationManager.AppSettings.Item("OpenCorporates") & String.Format("?q={0}&jurisdiction_code={1}&api_token={2}", System.Web.HttpUtility.UrlEncode(name), System.Web.HttpUtility.UrlEncode(country.ToLower), System.Configuration.ConfigurationManager.AppSettings.Item("OpenCorporatesKey")))
        Catch ex As Exception
            mylog.Error("Could not call OpenCorporates Webservice {0}", ex.Message.ToString)
            If ex.InnerException IsNot Nothing Then
                mylog.Error(ex.InnerException.Message.ToString)
            End If
            Throw New Exception("Service unavailable")
        End Try
        Return result
    End Function

#End Region

End Class
