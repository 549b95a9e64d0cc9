''' <summary>
''' Builds a document of two sections with formatted text and a tab stop, and saves it to the path
''' given on the command line.
''' </summary>
Module Example

    Sub Main(ByVal Args() As String)
        Dim lDocument As New WMLDocument
        Dim lTitle As WMLParagraph = lDocument.Paragraphs.AddNew()
        With lTitle.AddTextElement("Quarterly report", False).Formatting
            .Bold = WMLBold.bdOn
            .FontSize = 16
            .Color.Value = System.Drawing.Color.DarkBlue
        End With
        Dim lLine As WMLParagraph = lDocument.Paragraphs.AddNew()
        lLine.Formatting.Tabs.AddNew(WMLTabAlignment.right, 8000)
        lLine.AddTextElement("Total", False).Formatting.Underline = WMLUnderline.ulSingle

        lDocument.AddSection()
        lDocument.Paragraphs.AddNew(True).AddTextElement("Second section", False)

        Console.WriteLine("Paragraphs: " & lDocument.Paragraphs.Count)
        Console.WriteLine("Sections: " & lDocument.Sections.Count)
        lDocument.Save(Args(0))
    End Sub

End Module
