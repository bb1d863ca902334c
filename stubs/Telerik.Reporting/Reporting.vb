' Stand-in for Telerik Reporting, a commercial report engine that no package registry serves.
' It holds only what the namecheck reports use, and its ReportProcessor writes a small, plain
' PDF listing the report's title, its parameters and the rows of each of its tables.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text

Namespace Telerik.Reporting
    ''' <summary>
    ''' Items here carry only a name and child items. Telerik's report items also hold location,
    ''' size and style, which this stub neither stores nor draws.
    ''' </summary>
    Public Class ReportItemBase
        Public Property Name As String
        Public ReadOnly Property Items As New ReportItemCollection
    End Class

    Public Class ReportItemCollection
        Inherits KeyedCollection(Of String, ReportItemBase)
        Protected Overrides Function GetKeyForItem(ByVal item As ReportItemBase) As String
            Return item.Name
        End Function
    End Class

    Public Class Table
        Inherits ReportItemBase
        Public Property DataSource As Object
    End Class

    Public Class ReportParameter
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ReportParameterCollection
        Inherits KeyedCollection(Of String, ReportParameter)
        Protected Overrides Function GetKeyForItem(ByVal item As ReportParameter) As String
            Return item.Name
        End Function
    End Class

    Public Class Report
        Inherits ReportItemBase
        Public Property DocumentName As String
        Public ReadOnly Property ReportParameters As New ReportParameterCollection
    End Class
End Namespace

Namespace Telerik.Reporting.Processing
    Public Class RenderingResult
        Public Property DocumentBytes As Byte()
    End Class

    Public Class ReportProcessor
        Private Const LignesParPage As Integer = 60

        ''' <summary>
        ''' Only "PDF" is known. deviceInfo is accepted and ignored.
        ''' </summary>
        Public Function RenderReport(ByVal format As String, ByVal report As Report, ByVal deviceInfo As Hashtable) As RenderingResult
            ' Only PDF is rendered here. Telerik Reporting also renders other formats, such as
            ' XLSX and DOCX, which throw NotSupportedException in this stub.
            If format.ToUpper <> "PDF" Then Throw New NotSupportedException(format)
            Dim lignes As New List(Of String) From {report.DocumentName, ""}
            For Each parametre As ReportParameter In report.ReportParameters
                lignes.Add(parametre.Name & ": " & Convert.ToString(parametre.Value))
            Next
            ajouterTables(report, lignes)
            Return New RenderingResult With {.DocumentBytes = ecrirePdf(lignes)}
        End Function

        Private Sub ajouterTables(ByVal item As ReportItemBase, ByVal lignes As List(Of String))
            For Each enfant As ReportItemBase In item.Items
                Dim table = TryCast(enfant, Table)
                If table IsNot Nothing Then
                    lignes.Add("")
                    lignes.Add(table.Name)
                    ' Only a DataTable source yields rows here. Other data sources, such as the
                    ' object lists Telerik binds, print just the table's name.
                    Dim donnees = TryCast(table.DataSource, DataTable)
                    If donnees IsNot Nothing Then
                        For Each row As DataRow In donnees.Rows
                            lignes.Add(String.Join(" | ", row.ItemArray.Select(Function(v) Convert.ToString(v))))
                        Next
                    End If
                End If
                ajouterTables(enfant, lignes)
            Next
        End Sub

        ''' <summary>
        ''' One Helvetica text line per entry, 60 lines a page, in Latin-1.
        ''' </summary>
        Private Function ecrirePdf(ByVal lignes As List(Of String)) As Byte()
            Dim pages As Integer = Math.Max(1, CInt(Math.Ceiling(lignes.Count / LignesParPage)))
            Dim objets As New List(Of String)
            objets.Add("<< /Type /Catalog /Pages 2 0 R >>")
            Dim kids As New StringBuilder
            For p As Integer = 0 To pages - 1
                kids.Append(4 + 2 * p).Append(" 0 R ")
            Next
            objets.Add("<< /Type /Pages /Kids [" & kids.ToString & "] /Count " & pages & " >>")
            objets.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For p As Integer = 0 To pages - 1
                Dim contenu As New StringBuilder("BT /F1 9 Tf 12 TL 40 800 Td ")
                For Each ligne As String In lignes.Skip(p * LignesParPage).Take(LignesParPage)
                    Dim texte As String = If(ligne, String.Empty)
                    If texte.Length > 110 Then texte = texte.Substring(0, 110)
                    contenu.Append("(").Append(texte.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") Tj T* ")
                Next
                contenu.Append("ET")
                objets.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * p) & " 0 R >>")
                objets.Add("<< /Length " & contenu.Length & " >>" & vbLf & "stream" & vbLf & contenu.ToString & vbLf & "endstream")
            Next

            Dim latin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
            Dim flux As New MemoryStream
            Dim ecrire = Sub(s As String)
                             Dim octets = latin1.GetBytes(s)
                             flux.Write(octets, 0, octets.Length)
                         End Sub
            ecrire("%PDF-1.4" & vbLf)
            Dim positions As New List(Of Long)
            For n As Integer = 0 To objets.Count - 1
                positions.Add(flux.Position)
                ecrire((n + 1) & " 0 obj" & vbLf & objets(n) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Long = flux.Position
            Dim table As New StringBuilder("xref" & vbLf & "0 " & (objets.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each position As Long In positions
                table.Append(position.ToString("0000000000")).Append(" 00000 n " & vbLf)
            Next
            table.Append("trailer" & vbLf & "<< /Size " & (objets.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            ecrire(table.ToString)
            Return flux.ToArray
        End Function
    End Class
End Namespace
