Imports System.IO
Imports System.Xml
Imports Bravivel.WordProcessingML.BaseElements
Imports Xunit

Public Class ElementTreeTests

    <Fact>
    Public Sub FactoryGivesTheClassOfATag()
        Assert.IsType(Of WMLParagraph)(WMLElementFactory.Create("w:p"))
        Assert.IsType(Of WMLTable)(WMLElementFactory.Create("w:tbl"))
        Assert.IsType(Of WMLSection)(WMLElementFactory.Create("wx:sect"))
        Assert.IsType(Of WMLStandardElement)(WMLElementFactory.Create("w:unknownTag"))
    End Sub

End Class
