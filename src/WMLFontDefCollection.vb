Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' The font definitions in the document's w:fonts.
''' </summary>
<Serializable()> _
Public Class WMLFontDefCollection
    Inherits WMLCollection

    ''' <summary>
    ''' Fills FList at once from the fonts already in the document, so the collection is ready as
    ''' soon as it is built.
    ''' </summary>
    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

    ''' <summary>
    ''' With False this gives Nothing when the document has no w:fonts element; with True it creates
    ''' that element.
    ''' </summary>
    Private Function Fonts(ByVal CreateIfNotExists As Boolean) As WMLElement
        Return Me.BaseElements.GetElementOfType(New _w_fonts, CreateIfNotExists, True)
    End Function

    ''' <summary>
    ''' Appends every w:font child of w:fonts to FList. When w:fonts is missing, nothing is added.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        Dim f = Fonts(False)
        If f Is Nothing Then Exit Sub
        Dim x = f.Children.GetElementsOfType(New WMLFontDef)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    ''' <summary>
    ''' Adds a font definition to w:fonts, which is made when missing.
    ''' </summary>
    Public Sub Add(ByVal FontDef As WMLFontDef)
        ' Points BaseAdd at the children of w:fonts rather than at the list given to the
        ' constructor, so the new font lands inside w:fonts.
        Me.BaseElementsForAdd = Fonts(True).Children
        BaseAdd(FontDef)
    End Sub

    ''' <summary>
    ''' Returns the font definition of that name, or Nothing.
    ''' </summary>
    Public Function GetByName(ByVal Name As String) As WMLFontDef
        ' A linear scan in collection order, so where two fonts share a name the first one wins.
        For Each fd As WMLFontDef In FList
            If fd.Name = Name Then Return fd
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The w:ascii font of w:defaultFonts.
    ''' </summary>
    Public Property DefaultFontName() As String
        Get
            ' The getter never creates anything: a missing w:fonts or w:defaultFonts yields
            ' Nothing. The setter below creates both as needed.
            Dim f = Fonts(False)
            If f Is Nothing Then Return Nothing
            Dim df = f.Children.GetElementOfType(New _w_defaultFonts, False, False)
            If df Is Nothing Then Return Nothing
            Return df.Properties.GetValue("w:ascii")
        End Get
        Set(ByVal value As String)
            Fonts(True).Children.GetElementOfType(New _w_defaultFonts, True, True).Properties.SetValue("w:ascii", value)
        End Set
    End Property

    ''' <summary>
    ''' An element holding font definitions hands over its own collection; any other element yields
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLFontDefContainer Then
            Return DirectCast(CheckElementForCollection, IWMLFontDefContainer).GetDirectReference
        End If
        Return Nothing
    End Function

End Class
