' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Services), which cannot be had here.
' The PDF itself is written by the PdfPig package.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Namespace Services

    ''' <summary>
    ''' Writes plain-text reports as PDF documents.
    ''' </summary>
    Public NotInheritable Class PdfReport

        Private Const Margin As Double = 50
        Private Const TextSize As Double = 9
        Private Const LineHeight As Double = 12

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes an A4 PDF with the title in its document information and each line of the text
        ''' in a fixed-width font, starting a new page when one is full. Callers pass the text's
        ''' first line as the title, so the title is not drawn again. Throws on failure.
        ''' </summary>
        Public Shared Sub Write(title As String, text As String, filePath As String)
            Using builder As New PdfDocumentBuilder()
                builder.DocumentInformation.Title = title
                Dim textFont = builder.AddStandard14Font(Standard14Font.Courier)
                Dim page = builder.AddPage(PageSize.A4)
                Dim top = page.PageSize.Height - Margin
                Dim y = top
                Dim lines = If(text, String.Empty).Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                For Each line In lines
                    If y < Margin Then
                        page = builder.AddPage(PageSize.A4)
                        y = top
                    End If
                    If line.Length > 0 Then page.AddText(Writable(line), TextSize, New PdfPoint(Margin, y), textFont)
                    y -= LineHeight
                Next
                File.WriteAllBytes(filePath, builder.Build())
            End Using
        End Sub

        ''' <summary>
        ''' PdfPig writes the standard fonts in their standard encoding, which holds plain ASCII but
        ''' no accented letters, so accents are dropped ("é" is written "e") and any other
        ''' character is written as "?".
        ''' </summary>
        Private Shared Function Writable(line As String) As String
            Dim result As New StringBuilder()
            For Each c In line.Replace(ControlChars.Tab, " "c).Normalize(NormalizationForm.FormD)
                If Char.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
                result.Append(If(c >= " "c AndAlso c <= "~"c, c, "?"c))
            Next
            Return result.ToString()
        End Function

    End Class

End Namespace
