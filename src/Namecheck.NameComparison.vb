' Builds phonetic name records for persons, companies and combined surname-plus-forename names,
' and scores how closely two such records match. Each name is trimmed and split on separators into
' parts. Every part gets a primary and an optional alternate Metaphone3 code. Parts found in an
' exclusion table can be dropped, and a record left with no usable parts falls back to its whole
' name as its only part. The comparison methods pair each part of the first record with its
' best-scoring part in the second through CompareNames, then either average those best scores or
' keep only the highest. Several of them write hit values back onto the second record.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Configuration.ConfigurationManager
Imports System.Data.OleDb
Imports System.Text
Imports System.Data.SQLite
Imports NLog
Imports System.ServiceModel.Description
Imports System.Security.Cryptography
Imports System.ServiceModel.Web

Partial Public Class Namecheck

    ''' <summary>
    ''' Builds a Personne whose part lists feed ComparePersons. Both part lists always end up with
    ''' at least one entry, because an empty list is replaced by the whole trimmed name. Example:
    ''' surname "Aaa-Bbb" yields the parts AaaBbb, Aaa and Bbb, while surname "Aaa" yields no split
    ''' parts, so its list holds only the principal entry.
    ''' </summary>
    Public Function GetNomComplet(nom As String, prenom As String, checkExcludedName As Boolean) As Personne
        ' One Metaphone3 instance is reused for every word. Each read of the codes follows SetWord
        ' and Encode for that same word, and that order must be kept when adding new parts.
        Dim metaphone As New Metaphone3.Metaphone3()
        Dim nomPrincipal As New Num()
        Dim nomsIntermediaires As New List(Of Num)
        Dim prenomPrincipal As New Num()
        Dim prenomsIntermediaires As New List(Of Num)
        Dim nomsParDefaut As New List(Of Num)
        Dim prenomsParDefaut As New List(Of Num)

        nomPrincipal.Nom = nom.Trim()
        metaphone.SetWord(nomPrincipal.Nom)
        metaphone.Encode()
        nomPrincipal.HashPrincipal = metaphone.GetMetaph()
        ' The alternate code is optional. HasHashSecondaire records whether one exists, so
        ' CompareNames can tell an absent alternate apart from a differing one.
        If metaphone.GetAlternateMetaph() IsNot Nothing Then
            nomPrincipal.HasHashSecondaire = True
            nomPrincipal.HashSecondaire = metaphone.GetAlternateMetaph()
        End If

        prenomPrincipal.Nom = prenom.Trim()
        metaphone.SetWord(prenomPrincipal.Nom)
        metaphone.Encode()
        prenomPrincipal.HashPrincipal = metaphone.GetMetaph()
        If metaphone.GetAlternateMetaph() IsNot Nothing Then
            prenomPrincipal.HasHashSecondaire = True
            prenomPrincipal.HashSecondaire = metaphone.GetAlternateMetaph()
        End If

        Dim parts As String()
        ' A hyphenated surname is also kept as one joined part with the hyphens removed, so
        ' "Aaa-Bbb" can still match a record written "AaaBbb". This joined part is added without
        ' the exclusion check applied to the split parts below.
        If nomPrincipal.Nom.Contains("-") Then
            parts = nom.Trim().Split({" "c, ","c, "."c})
            For Each part As String In parts
                If part.Contains("-") Then
                    Dim partSansTiret As String = part.Replace("-", "")
                    Dim partNum As New Num()
                    partNum.Nom = partSansTiret.Trim()
                    metaphone.SetWord(partNum.Nom)
                    metaphone.Encode()
                    partNum.HashPrincipal = metaphone.GetMetaph()
                    If metaphone.GetAlternateMetaph() IsNot Nothing Then
                        partNum.HasHashSecondaire = True
                        partNum.HashSecondaire = metaphone.GetAlternateMetaph()
                    End If
                    If partNum.Nom <> String.Empty Then nomsIntermediaires.Add(partNum)
                End If
            Next
        End If

        ' Here the hyphen is a separator as well, unlike in the split above. Adjacent separators
        ' produce empty strings, which are encoded but never added. A single word splits into one
        ' element, so no parts are added.
        parts = nom.Trim().Split({" "c, "-"c, ","c, "."c})
        If parts.Length > 1 Then
            For Each part As String In parts
                Dim partNum As New Num()
                partNum.Nom = part.Trim()
                metaphone.SetWord(partNum.Nom)
                metaphone.Encode()
                partNum.HashPrincipal = metaphone.GetMetaph()
                If metaphone.GetAlternateMetaph() IsNot Nothing Then
                    partNum.HasHashSecondaire = True
                    partNum.HashSecondaire = metaphone.GetAlternateMetaph()
                End If
                If partNum.Nom <> String.Empty Then
                    If Not checkExcludedName OrElse Not isExcludedName(partNum.Nom, "name") Then nomsIntermediaires.Add(partNum)
                End If
            Next
        End If

        ' A compound forename is kept whole, hyphens included and with its codes already computed,
        ' as the first part before its pieces. For example, "Aaa-Bbb" yields Aaa-Bbb, Aaa and Bbb.
        If prenomPrincipal.Nom.Contains("-") OrElse prenomPrincipal.Nom.Contains(" ") OrElse prenomPrincipal.Nom.Contains(",") OrElse prenomPrincipal.Nom.Contains(".") Then
            If prenomPrincipal.Nom <> String.Empty Then prenomsIntermediaires.Add(prenomPrincipal)
        End If

        parts = prenom.Trim().Split({" "c, "-"c, ","c, "."c})
        If parts.Length > 1 Then
            For Each part As String In parts
                Dim partNum As New Num()
                partNum.Nom = part.Trim()
                metaphone.SetWord(partNum.Nom)
                metaphone.Encode()
                partNum.HashPrincipal = metaphone.GetMetaph()
                If metaphone.GetAlternateMetaph() IsNot Nothing Then
                    partNum.HasHashSecondaire = True
                    partNum.HashSecondaire = metaphone.GetAlternateMetaph()
                End If
                If partNum.Nom <> String.Empty Then
                    If Not checkExcludedName OrElse Not isExcludedName(partNum.Nom, "name") Then prenomsIntermediaires.Add(partNum)
                End If
            Next
        End If

        Dim resultat As New Personne()
        resultat.Nom = nomPrincipal
        ' Falling back to the principal entry keeps the lists non-empty, so the averaging divisors
        ' in ComparePersons are at least 1.
        If nomsIntermediaires.Count > 0 Then
            resultat.NomsIntermediaires = nomsIntermediaires
        Else
            nomsParDefaut.Add(nomPrincipal)
            resultat.NomsIntermediaires = nomsParDefaut
        End If
        resultat.Prenom = prenomPrincipal
        If prenomsIntermediaires.Count > 0 Then
            resultat.PrenomsIntermediaires = prenomsIntermediaires
        Else
            prenomsParDefaut.Add(prenomPrincipal)
            resultat.PrenomsIntermediaires = prenomsParDefaut
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetNomComplet for a company name, with three differences. Only
    ''' space, hyphen and comma split the name, not the period. No joined hyphen-free form is added.
    ''' Exclusions are looked up under the company type.
    ''' </summary>
    Public Function GetNomSocieteComplet(nom As String, checkExcludedName As Boolean) As Societe
        Dim metaphone As New Metaphone3.Metaphone3()
        Dim nomPrincipal As New Num()
        Dim nomsIntermediaires As New List(Of Num)
        Dim nomsParDefaut As New List(Of Num)

        nomPrincipal.Nom = nom.Trim()
        metaphone.SetWord(nomPrincipal.Nom)
        metaphone.Encode()
        nomPrincipal.HashPrincipal = metaphone.GetMetaph()
        If metaphone.GetAlternateMetaph() IsNot Nothing Then
            nomPrincipal.HasHashSecondaire = True
            nomPrincipal.HashSecondaire = metaphone.GetAlternateMetaph()
        End If

        Dim parts As String() = nom.Trim().Split({" "c, "-"c, ","c})
        If parts.Length > 1 Then
            For Each part As String In parts
                Dim partNum As New Num()
                partNum.Nom = part.Trim()
                metaphone.SetWord(partNum.Nom)
                metaphone.Encode()
                partNum.HashPrincipal = metaphone.GetMetaph()
                If metaphone.GetAlternateMetaph() IsNot Nothing Then
                    partNum.HasHashSecondaire = True
                    partNum.HashSecondaire = metaphone.GetAlternateMetaph()
                End If
                If partNum.Nom <> String.Empty AndAlso (Not checkExcludedName OrElse Not isExcludedName(partNum.Nom, "company")) Then nomsIntermediaires.Add(partNum)
            Next
        End If

        Dim resultat As New Societe()
        resultat.Nom = nomPrincipal
        If nomsIntermediaires.Count > 0 Then
            resultat.NomsIntermediaires = nomsIntermediaires
        Else
            nomsParDefaut.Add(nomPrincipal)
            resultat.NomsIntermediaires = nomsParDefaut
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Treats surname and forename as one combined name, "nom prenom", which is compared by
    ''' CompareFullNames. Only the combined text is stored on the principal entry; no phonetic codes
    ''' are computed for it.
    ''' </summary>
    Public Function GetNomComposeComplet(nom As String, prenom As String, checkExcludedName As Boolean) As FullName
        Dim metaphone As New Metaphone3.Metaphone3()
        Dim nomPrincipal As New Num()
        Dim nomsIntermediaires As New List(Of Num)
        Dim nomsParDefaut As New List(Of Num)

        nomPrincipal.Nom = nom.Trim() & " " & prenom.Trim()

        Dim parts As String()
        ' The test looks at the combined text, but only the surname is split here. Each surname
        ' piece holding a hyphen or apostrophe is added once with both characters removed, so
        ' "Aaa'Bbb" becomes AaaBbb.
        If nomPrincipal.Nom.Contains("-") OrElse nomPrincipal.Nom.Contains("'") Then
            parts = nom.Trim().Split({" "c, ","c, "."c})
            For Each part As String In parts
                If part.Contains("-") OrElse part.Contains("'") Then
                    Dim partSansTiret As String = part.Replace("-", "")
                    Dim partSansApostrophe As String = partSansTiret.Replace("'", "")
                    Dim partNum As New Num()
                    partNum.Nom = partSansApostrophe.Trim()
                    metaphone.SetWord(partNum.Nom)
                    metaphone.Encode()
                    partNum.HashPrincipal = metaphone.GetMetaph()
                    If metaphone.GetAlternateMetaph() IsNot Nothing Then
                        partNum.HasHashSecondaire = True
                        partNum.HashSecondaire = metaphone.GetAlternateMetaph()
                    End If
                    If partNum.Nom <> String.Empty Then nomsIntermediaires.Add(partNum)
                End If
            Next
        End If

        ' A space is always inserted between surname and forename, so this split always has at
        ' least two elements. The fallback below is therefore reached only when nothing was added
        ' above and every part here is empty or excluded.
        parts = nomPrincipal.Nom.Split({" "c, "-"c, ","c, "."c})
        If parts.Length > 1 Then
            For Each part As String In parts
                Dim partNum As New Num()
                partNum.Nom = part.Trim()
                metaphone.SetWord(partNum.Nom)
                metaphone.Encode()
                partNum.HashPrincipal = metaphone.GetMetaph()
                If metaphone.GetAlternateMetaph() IsNot Nothing Then
                    partNum.HasHashSecondaire = True
                    partNum.HashSecondaire = metaphone.GetAlternateMetaph()
                End If
                If partNum.Nom <> String.Empty AndAlso (Not checkExcludedName OrElse Not isExcludedName(partNum.Nom, "name")) Then nomsIntermediaires.Add(partNum)
            Next
        End If

        Dim resultat As New FullName()
        resultat.Nom = nomPrincipal
        If nomsIntermediaires.Count > 0 Then
            resultat.NomsIntermediaires = nomsIntermediaires
        Else
            nomsParDefaut.Add(nomPrincipal)
            resultat.NomsIntermediaires = nomsParDefaut
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Scores two persons on surname parts first, and on forename parts only when the surname score
    ''' is within 30 of the threshold probabilite. For each part of pers1, the best CompareNames
    ''' score against any part of pers2 is summed. The sum is then divided by the larger of two
    ''' values: the smaller part count, or the number of parts that matched at all.
    ''' </summary>
    Public Function ComparePersons(pers1 As Personne, pers2 As Personne, probabilite As Integer) As Integer
        Dim resultat As Integer
        Dim meilleurScoreNom As Integer = 0
        Dim meilleurScorePrenom As Integer = 0
        Dim scoreNoms As Integer = 0
        Dim scorePrenoms As Integer
        Dim nbCorrespondances As Integer = 0

        For Each nom1 As Num In pers1.NomsIntermediaires
            For Each nom2 As Num In pers2.NomsIntermediaires
                meilleurScoreNom = Math.Max(meilleurScoreNom, CompareNames(nom1, nom2))
            Next
            scoreNoms += meilleurScoreNom
            If meilleurScoreNom > 0 Then nbCorrespondances += 1
            meilleurScoreNom = 0
        Next
        ' Example: pers1 has parts A, B and C, pers2 has parts A and B, and the best scores are
        ' 90, 80 and 0. The sum 170 is divided by max(min(3, 2), 2) = 2, giving 85. An unmatched
        ' extra part in the longer record therefore does not lower the average. The floating-point
        ' division is rounded by CInt.
        scoreNoms = CInt(scoreNoms / Math.Max(Math.Min(pers1.NomsIntermediaires.Count, pers2.NomsIntermediaires.Count), nbCorrespondances))
        ' The average is capped at ScoreExact and then scaled by the surname weight.
        scoreNoms = CInt(Math.Min(scoreNoms, ScoreExact) * PoidsNomFamille)

        ' If even 30 more points could not reach probabilite, forenames are skipped, pers2's hit
        ' values are left untouched, and only the weighted surname score is returned.
        If scoreNoms + 30.0 >= probabilite Then
            scorePrenoms = 0
            nbCorrespondances = 0
            For Each prenom1 As Num In pers1.PrenomsIntermediaires
                For Each prenom2 As Num In pers2.PrenomsIntermediaires
                    meilleurScorePrenom = Math.Max(meilleurScorePrenom, CompareNames(prenom1, prenom2))
                Next
                scorePrenoms += meilleurScorePrenom
                If meilleurScorePrenom > 0 Then nbCorrespondances += 1
                meilleurScorePrenom = 0
            Next
            scorePrenoms = CInt(scorePrenoms / Math.Max(Math.Min(pers1.PrenomsIntermediaires.Count, pers2.PrenomsIntermediaires.Count), nbCorrespondances))
            scorePrenoms = CInt(Math.Min(scorePrenoms, ScoreExact) * PoidsPrenom)
            ' Hit values are written onto pers2 only on this path. After a low surname score, they
            ' keep whatever they held before.
            pers2.HitValueNomsIntermediaires = scoreNoms
            pers2.HitValuePrenomsIntermediaires = scorePrenoms
            resultat = scoreNoms + scorePrenoms
            pers2.HitValueTotal = resultat
        Else
            resultat = scoreNoms
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Variant in which one strong part pair is enough. Instead of averaging, the single highest
    ''' part score is kept for surnames and for forenames, with the same 30-point gate before
    ''' forenames are scored. No hit values are written. The surname strings of pers1 are replaced
    ''' in place by simplifyCharacters, which changes the caller's record; its phonetic codes are
    ''' not recomputed.
    ''' </summary>
    Public Function ComparePersonsOneMatchIsEnough(pers1 As Personne, pers2 As Personne, probabilite As Integer) As Integer
        Dim resultat As Integer
        Dim meilleurScoreNom As Integer = 0
        Dim meilleurScorePrenom As Integer = 0
        Dim scoreNoms As Integer = 0
        Dim scorePrenoms As Integer = 0

        For Each nom1 As Num In pers1.NomsIntermediaires
            nom1.Nom = simplifyCharacters(nom1.Nom)
            For Each nom2 As Num In pers2.NomsIntermediaires
                meilleurScoreNom = Math.Max(meilleurScoreNom, CompareNames(nom1, nom2))
            Next
            ' Example: surname parts scoring 0 and 90 give 90 here, where ComparePersons would
            ' average them.
            scoreNoms = Math.Max(scoreNoms, meilleurScoreNom)
            meilleurScoreNom = 0
        Next
        scoreNoms = CInt(scoreNoms * PoidsNomFamille)

        If scoreNoms + 30.0 >= probabilite Then
            For Each prenom1 As Num In pers1.PrenomsIntermediaires
                For Each prenom2 As Num In pers2.PrenomsIntermediaires
                    meilleurScorePrenom = Math.Max(meilleurScorePrenom, CompareNames(prenom1, prenom2))
                Next
                scorePrenoms = Math.Max(scorePrenoms, meilleurScorePrenom)
                meilleurScorePrenom = 0
            Next
            scorePrenoms = CInt(scorePrenoms * PoidsPrenom)
        End If
        resultat = scoreNoms + scorePrenoms
        Return resultat
    End Function

    ''' <summary>
    ''' Keeps the highest part-pair score, with no cap and no penalty for differing part counts, and
    ''' records it on soc2.
    ''' </summary>
    Public Function CompareSocietesOneMatchIsEnough(soc1 As Societe, soc2 As Societe) As Integer
        Dim resultat As Integer
        Dim meilleurScore As Integer = 0
        Dim scoreNoms As Integer = 0

        For Each nom1 As Num In soc1.NomsIntermediaires
            For Each nom2 As Num In soc2.NomsIntermediaires
                meilleurScore = Math.Max(meilleurScore, CompareNames(nom1, nom2))
            Next
            scoreNoms = Math.Max(scoreNoms, meilleurScore)
            meilleurScore = 0
        Next
        soc2.HitValueNomsIntermediaires = scoreNoms
        resultat = scoreNoms
        soc2.HitValueTotal = resultat
        Return resultat
    End Function

    ''' <summary>
    ''' Averages the best part scores as ComparePersons does, caps the result at ScoreExact, then
    ''' subtracts ReductionFactor for each part of difference in count. HitValueNomsIntermediaires
    ''' keeps the score before that penalty, and HitValueTotal the score after it.
    ''' </summary>
    Public Function CompareSocietes(soc1 As Societe, soc2 As Societe) As Integer
        Dim resultat As Integer
        Dim meilleurScore As Integer = 0
        Dim scoreNoms As Integer = 0
        Dim nbCorrespondances As Integer = 0
        Dim partiesEnTrop As Integer = Math.Max(0, soc1.NomsIntermediaires.Count - soc2.NomsIntermediaires.Count)
        Dim differenceParties As Integer = Math.Abs(soc1.NomsIntermediaires.Count - soc2.NomsIntermediaires.Count)

        For Each nom1 As Num In soc1.NomsIntermediaires
            For Each nom2 As Num In soc2.NomsIntermediaires
                meilleurScore = Math.Max(meilleurScore, CompareNames(nom1, nom2))
            Next
            scoreNoms += meilleurScore
            If meilleurScore > 0 Then nbCorrespondances += 1
            meilleurScore = 0
        Next
        scoreNoms = CInt(scoreNoms / Math.Max(Math.Min(soc1.NomsIntermediaires.Count, soc2.NomsIntermediaires.Count), nbCorrespondances))
        scoreNoms = Math.Min(scoreNoms, ScoreExact)
        soc2.HitValueNomsIntermediaires = scoreNoms
        ' Above 99, only surplus parts in soc1 are penalised; otherwise every part of difference
        ' counts, in either direction. Example: soc1 with 3 parts and soc2 with 1 part gives 2
        ' penalties in both cases. Soc1 with 1 part and soc2 with 3 parts gives no penalty above
        ' 99 but 2 below it. The result can drop below zero.
        If scoreNoms > 99 Then
            resultat = scoreNoms - partiesEnTrop * ReductionFactor
        Else
            resultat = scoreNoms - differenceParties * ReductionFactor
        End If
        soc2.HitValueTotal = resultat
        Return resultat
    End Function

    ''' <summary>
    ''' Uses the same scoring as CompareSocietes for the combined names built by
    ''' GetNomComposeComplet, with ReductionFactorNomCompose as the per-part penalty.
    ''' </summary>
    Public Function CompareFullNames(name1 As FullName, name2 As FullName) As Integer
        Dim resultat As Integer
        Dim meilleurScore As Integer = 0
        Dim scoreNoms As Integer = 0
        Dim nbCorrespondances As Integer = 0
        Dim partiesEnTrop As Integer = Math.Max(0, name1.NomsIntermediaires.Count - name2.NomsIntermediaires.Count)
        Dim differenceParties As Integer = Math.Abs(name1.NomsIntermediaires.Count - name2.NomsIntermediaires.Count)

        For Each nom1 As Num In name1.NomsIntermediaires
            For Each nom2 As Num In name2.NomsIntermediaires
                meilleurScore = Math.Max(meilleurScore, CompareNames(nom1, nom2))
            Next
            scoreNoms += meilleurScore
            If meilleurScore > 0 Then nbCorrespondances += 1
            meilleurScore = 0
        Next
        scoreNoms = CInt(scoreNoms / Math.Max(Math.Min(name1.NomsIntermediaires.Count, name2.NomsIntermediaires.Count), nbCorrespondances))
        scoreNoms = Math.Min(scoreNoms, ScoreExact)
        name2.HitValueNomsIntermediaires = scoreNoms
        If scoreNoms > 99 Then
            resultat = scoreNoms - partiesEnTrop * ReductionFactorNomCompose
        Else
            resultat = scoreNoms - differenceParties * ReductionFactorNomCompose
        End If
        name2.HitValueTotal = resultat
        Return resultat
    End Function

    ''' <summary>
    ''' Scores one part pair as the highest result of several tests. Exact text equality gives
    ''' ScoreExact at any length; every other test needs both names to be at least MINIMUMLENGTH
    ''' long. Equal primary codes longer than two characters score highest when the alternate codes
    ''' also agree (both absent, or both present and equal), and high otherwise. A primary code
    ''' matching the other name's alternate scores medium. Matching alternates alone score low.
    ''' </summary>
    Public Function CompareNames(nom1 As Num, nom2 As Num) As Integer
        Dim score As Integer = 0
        If nom1.Nom = nom2.Nom Then score = ScoreExact
        If nom1.Nom.Length >= MINIMUMLENGTH And nom2.Nom.Length >= MINIMUMLENGTH Then
            If nom1.HashPrincipal = nom2.HashPrincipal And nom1.HashPrincipal.Length > 2 Then
                If (Not nom1.HasHashSecondaire And Not nom2.HasHashSecondaire) OrElse ((nom1.HasHashSecondaire AndAlso nom2.HasHashSecondaire) And nom1.HashSecondaire = nom2.HashSecondaire) Then
                    score = Math.Max(score, ScorePhoneticHighest)
                Else
                    score = Math.Max(score, ScorePhoneticHigh)
                End If
            End If
            If nom2.HasHashSecondaire And nom1.HashPrincipal = nom2.HashSecondaire Then score = Math.Max(score, ScorePhoneticMedium)
            If nom1.HasHashSecondaire And nom2.HashPrincipal = nom1.HashSecondaire Then score = Math.Max(score, ScorePhoneticMedium)
            If nom1.HasHashSecondaire And nom2.HasHashSecondaire And nom1.HashSecondaire = nom2.HashSecondaire Then score = Math.Max(score, ScorePhoneticLow)
            ' Edit distance is never less than the length difference, so pairs differing by more
            ' than 3 characters cannot reach even the distance-3 tier and are not computed.
            ' Example: "Smith" and "Smyth" have distance 1 and score ScoreDistanceHigh. Distance 3
            ' counts only when both names have at least 6 characters, and distance 0 adds nothing
            ' because identical text already scored ScoreExact.
            If Math.Abs(nom1.Nom.Length - nom2.Nom.Length) <= 3 Then
                Dim distance As Integer = Fastenshtein.Levenshtein.Distance(nom1.Nom, nom2.Nom)
                If distance = 1 Then score = Math.Max(score, ScoreDistanceHigh)
                If distance = 2 Then score = Math.Max(score, ScoreDistanceMedium)
                If distance = 3 And nom1.Nom.Length >= 6 And nom2.Nom.Length >= 6 Then score = Math.Max(score, ScoreDistanceLow)
            End If
        End If
        Return score
    End Function

    ''' <summary>
    ''' Looks the name up in the exclusion table under the given type, which is upper-cased, so
    ''' "name" becomes NAME. Apostrophes in the name are doubled so that a name such as O'Neil stays
    ''' a valid quoted literal in the DataTable filter expression.
    ''' </summary>
    Private Function isExcludedName(inputNom As String, typus As String) As Boolean
        Dim lignes As DataRow() = dtNomsExclus.Select("Typus='" & typus.ToUpper() & "' and Nom='" & inputNom.Replace("'", "''") & "'")
        If lignes.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only rows whose Depart equals the whole input are selected, so a replacement rewrites the
    ''' full name into its Destination. With no matching row, the input comes back unchanged.
    ''' </summary>
    Private Function simplifyName(inputName As String, typus As String) As String
        Dim lignes As DataRow() = dtNomsTransformes.Select("Typus='" & typus.ToUpper() & "' AND Depart='" & inputName.Replace("'", "''") & "'")
        Dim resultat As New StringBuilder(inputName)
        For Each ligne As DataRow In lignes
            resultat.Replace(ligne("Depart"), ligne("Destination"))
        Next
        Return resultat.ToString()
    End Function

    ''' <summary>
    ''' IndexOfAny against characteresremplaces is a quick pre-check. Only when the name holds at
    ''' least one of those characters is every replacement row in dtCharacteresRemplaces applied, in
    ''' table order.
    ''' </summary>
    Private Function simplifyCharacters(inputName As String) As String
        Dim resultat As New StringBuilder(inputName)
        If inputName.IndexOfAny(characteresremplaces) <> -1 Then
            For Each ligne As DataRow In dtCharacteresRemplaces.Rows
                resultat.Replace(ligne("Depart"), ligne("Destination"))
            Next
        End If
        Return resultat.ToString()
    End Function

    ''' <summary>
    ''' Anagram test after trimming, upper-casing and character simplification. Lengths are compared
    ''' after simplification, since replacements may change them. Then the sorted character arrays
    ''' are compared; for example, ANNA and NANA both sort to AANN.
    ''' </summary>
    Private Function hasSameCharacters(name1 As String, name2 As String) As Boolean
        name1 = simplifyCharacters(name1.Trim().ToUpper())
        name2 = simplifyCharacters(name2.Trim().ToUpper())
        Dim resultat As Boolean
        If name1.Length <> name2.Length Then
            resultat = False
        Else
            resultat = True
            Dim caracteres1 As Char() = name1.ToCharArray()
            Dim caracteres2 As Char() = name2.ToCharArray()
            Array.Sort(caracteres1)
            Array.Sort(caracteres2)
            For i As Integer = 0 To caracteres1.Length - 1
                If caracteres1(i) <> caracteres2(i) Then resultat = False
            Next
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Forenames match when they are equal, when they are same-length anagrams, or when the longer
    ''' one contains the shorter or starts with an anagram of it. Example: JEAN and JEANNE match by
    ''' containment. MARC and MRACO match because the first four letters, MRAC, sort the same as
    ''' MARC.
    ''' </summary>
    Private Function isSameForename(name1 As String, name2 As String) As Boolean
        name1 = name1.Trim().ToUpper()
        name2 = name2.Trim().ToUpper()
        Dim resultat As Boolean
        If name1 = name2 Then
            resultat = True
        ElseIf name1.Length = name2.Length Then
            resultat = hasSameCharacters(name1, name2)
        Else
            If name1.Length > name2.Length Then
                resultat = name1.Contains(name2) Or hasSameCharacters(name1.Substring(0, name2.Length), name2)
            Else
                resultat = name2.Contains(name1) Or hasSameCharacters(name1, name2.Substring(0, name1.Length))
            End If
        End If
        Return resultat
    End Function

End Class
