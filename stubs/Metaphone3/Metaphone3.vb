' Stand-in for the commercial Metaphone3 phonetic encoder, which no package registry serves.
' A small encoder of its own: names that sound alike get the same primary code, and a word
' gets an alternate code only where one of its letter groups has a second reading (CH as K,
' a soft G as K); otherwise GetAlternateMetaph returns Nothing.
Namespace Metaphone3
    Public Class Metaphone3
        Private Const Voyelles As String = "AEIOU"
        Private mot As String = String.Empty
        Private principal As String = String.Empty
        Private alterne As String = String.Empty

        Public Sub SetWord(ByVal word As String)
            mot = New String(If(word, String.Empty).ToUpperInvariant().Where(Function(c) Char.IsLetter(c)).ToArray())
        End Sub

        ''' <summary>
        ''' Encode here follows only a short set of letter rules, so its codes need not match those
        ''' the Metaphone3 library gives for the same word.
        ''' </summary>
        Public Sub Encode()
            principal = String.Empty
            alterne = String.Empty
            Dim i As Integer = 0
            Dim precedent As String = String.Empty
            ' Silent first letters: KNIGHT, GNOME, PNEU, WRIGHT.
            If mot.Length > 1 AndAlso {"KN", "GN", "PN", "WR"}.Contains(mot.Substring(0, 2)) Then i = 1
            While i < mot.Length
                Dim c As Char = mot(i)
                Dim suivant As Char = lettre(i + 1)
                Dim code As String = String.Empty
                Dim second As String = Nothing
                If i > 0 AndAlso c = mot(i - 1) AndAlso c <> "C"c Then
                    ' A doubled letter sounds once.
                ElseIf Voyelles.Contains(c) Then
                    If i = 0 Then code = "A"
                Else
                    Select Case c
                        Case "B"c, "F"c, "J"c, "L"c, "M"c, "N"c, "R"c
                            code = c
                        Case "C"c
                            If suivant = "H"c Then
                                code = "X" : second = "K" : i += 1
                            ElseIf "EIY".Contains(suivant) Then
                                code = "S"
                            Else
                                code = "K"
                            End If
                        Case "D"c
                            If suivant = "G"c AndAlso "EIY".Contains(lettre(i + 2)) Then
                                code = "J" : i += 1
                            Else
                                code = "T"
                            End If
                        Case "G"c
                            If suivant = "H"c Then
                                If i = 0 Then code = "K"
                                i += 1
                            ElseIf suivant = "N"c AndAlso i + 2 >= mot.Length Then
                            ElseIf "EIY".Contains(suivant) Then
                                code = "J" : second = "K"
                            Else
                                code = "K"
                            End If
                        Case "H"c
                            If Voyelles.Contains(suivant) AndAlso (i = 0 OrElse Not Voyelles.Contains(mot(i - 1))) Then code = "H"
                        Case "K"c
                            If i = 0 OrElse mot(i - 1) <> "C"c Then code = "K"
                        Case "P"c
                            If suivant = "H"c Then code = "F" : i += 1 Else code = "P"
                        Case "Q"c
                            code = "K"
                        Case "S"c
                            If suivant = "H"c Then
                                code = "X" : i += 1
                            ElseIf suivant = "C"c AndAlso lettre(i + 2) = "H"c Then
                                code = "SK" : i += 2
                            Else
                                code = "S"
                            End If
                        Case "T"c
                            If suivant = "H"c Then
                                code = "0" : i += 1
                            ElseIf suivant = "I"c AndAlso "AO".Contains(lettre(i + 2)) Then
                                code = "X"
                            Else
                                code = "T"
                            End If
                        Case "V"c
                            code = "F"
                        Case "W"c, "Y"c
                            If Voyelles.Contains(suivant) Then code = c
                        Case "X"c
                            code = If(i = 0, "S", "KS")
                        Case "Z"c
                            code = "S"
                        Case Else
                            code = c
                    End Select
                End If
                ' Neighbouring letters that sound alike, as DT, give one code.
                If code <> precedent Then
                    principal &= code
                    alterne &= If(second, code)
                End If
                precedent = code
                i += 1
            End While
        End Sub

        Private Function lettre(ByVal position As Integer) As Char
            If position < mot.Length Then Return mot(position)
            Return " "c
        End Function

        Public Function GetMetaph() As String
            Return principal
        End Function

        Public Function GetAlternateMetaph() As String
            If alterne = principal Then Return Nothing
            Return alterne
        End Function
    End Class
End Namespace
