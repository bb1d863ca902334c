Imports Telerik.Reporting

''' <summary>
''' The name check report: the parameters that CreatingNameCheckReport sets and a MainSection
''' holding the sanctions, PEP and Interpol tables. Each language gives its own title.
''' </summary>
Public Class rpNamecheck
    Inherits Report

    Public Sub New(ByVal titre As String)
        DocumentName = titre
        For Each nom As String In {"Nom", "Prenom", "NumeroPassport", "Probabilite", "DteFrom", "NomFichierLogo",
                                   "CentralEuropeanTime", "EasternEuropeanTime", "SingaporeTime", "ChineseTime", "EasternTime", "PacificTime"}
            ReportParameters.Add(New ReportParameter With {.Name = nom})
        Next
        Dim mainSection As New ReportItemBase With {.Name = "MainSection"}
        For Each nom As String In {"tblSanctionsList", "tblPepList", "tblInterpolList"}
            mainSection.Items.Add(New Table With {.Name = nom})
        Next
        Items.Add(mainSection)
    End Sub
End Class

Public Class rpNamecheck_FR
    Inherits rpNamecheck
    Public Sub New()
        MyBase.New("Rapport de contrôle des noms")
    End Sub
End Class

Public Class rpNamecheck_EN
    Inherits rpNamecheck
    Public Sub New()
        MyBase.New("Name check report")
    End Sub
End Class

Public Class rpNamecheck_DE
    Inherits rpNamecheck
    Public Sub New()
        MyBase.New("Namensprüfungsbericht")
    End Sub
End Class
