Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' The complex fields: each w:fldChar of type begin, all levels.
''' </summary>
<Serializable()> _
Public Class WMLComplexFieldCollection
    Inherits WMLCollection

    ''' <summary>
    ''' Fills the list once here. Later tree changes reach it through Refresh, which starts a new
    ''' FList because RefreshCollection only appends.
    ''' </summary>
    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

    Protected Overrides Sub RefreshCollection()
        ' Searches every level below BaseElements. The Nothing check covers the case of no fields,
        ' where the search returns Nothing rather than an empty list.
        Dim x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLComplexField)
        If x IsNot Nothing Then
            For Each cf As WMLComplexField In x
                ' Marks of the same class with any other w:fldCharType are skipped, so a field is
                ' listed by its begin mark only.
                If cf.Properties.GetValue("w:fldCharType") = "begin" Then Me.FList.Add(cf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The w:instrText of the field that the begin mark opens, up to its next mark.
    ''' </summary>
    Protected Friend Shared Function FieldCode(ByVal BeginMark As WMLComplexField) As String
        Dim code As String = ""
        ' The mark's parent is taken as a run and that run's parent as the holder of the following
        ' runs. The scan starts at the mark's own run and walks the later sibling runs in order.
        Dim runs = BeginMark.Parent.Parent.Children
        For i As Integer = BeginMark.Parent.Index To runs.Count - 1
            For Each e As WMLElement In runs(i).Children
                ' The first field mark other than BeginMark ends the code; w:instrText met before
                ' it is joined in order. For example, texts " MERGEFIELD " and "Name " in two runs
                ' give " MERGEFIELD Name ".
                If TypeOf e Is WMLComplexField AndAlso e IsNot BeginMark Then Return code
                If TypeOf e Is _w_instrText Then code &= e.InnerText
            Next
        Next
        Return code
    End Function

    ''' <summary>
    ''' RefreshHeldCollections calls this on an uninitialized instance, so nothing is read from Me.
    ''' An element that implements IWMLComplexFieldCollection hands back the collection it holds.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLComplexFieldCollection Then
            Return DirectCast(CheckElementForCollection, IWMLComplexFieldCollection).GetDirectReference
        End If
        Return Nothing
    End Function

End Class

''' <summary>
''' The simple and complex fields whose field code is MERGEFIELD.
''' </summary>
<Serializable()> _
Public Class WMLMergeFieldCollection
    Inherits WMLCollection

    ''' <summary>
    ''' Built from two other collections rather than the tree, so its contents are only as current
    ''' as theirs when it refreshes.
    ''' </summary>
    Private SimpleFields As WMLSimpleFieldCollection
    Private ComplexFields As WMLComplexFieldCollection

    Protected Friend Sub New(ByVal SimpleFields As WMLSimpleFieldCollection, ByVal ComplexFields As WMLComplexFieldCollection)
        Me.SimpleFields = SimpleFields
        Me.ComplexFields = ComplexFields
        RefreshCollection()
    End Sub

    Private Shared Function IsMergeField(ByVal FieldName As String) As Boolean
        ' Ordinal and case-insensitive, so mergefield and MergeField both match.
        Return FieldName.Equals("MERGEFIELD", StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Overrides Sub RefreshCollection()
        For Each sf As WMLSimpleField In SimpleFields
            If IsMergeField(sf.FieldName) Then Me.FList.Add(sf)
        Next
        For Each cf As WMLComplexField In ComplexFields
            ' The field name is the first space-separated word of the trimmed code. " MERGEFIELD
            ' Name " trims to "MERGEFIELD Name" and splits to MERGEFIELD, while an empty code
            ' gives "" and no match.
            If IsMergeField(WMLComplexFieldCollection.FieldCode(cf).Trim.Split(" "c)(0)) Then Me.FList.Add(cf)
        Next
    End Sub

    ''' <summary>
    ''' Returning Nothing means no element is asked for this collection, so tree changes do not
    ''' refresh it through RefreshHeldCollections.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

End Class

''' <summary>
''' The bookmarks (aml:annotation of w:type Word.Bookmark.Start), all levels.
''' </summary>
<Serializable()> _
Public Class WMLBookmarkCollection
    Inherits WMLCollection

    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

    Protected Overrides Sub RefreshCollection()
        Dim x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLBookmark)
        If x IsNot Nothing Then
            For Each bm As WMLBookmark In x
                ' Annotations of the same class with any other w:type are skipped.
                If bm.Properties.GetValue("w:type") = "Word.Bookmark.Start" Then Me.FList.Add(bm)
            Next
        End If
    End Sub

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

End Class

''' <summary>
''' The footnotes that the runs hold.
''' </summary>
<Serializable()> _
Public Class WMLFootNoteCollection
    Inherits WMLCollection

    Private Runs As WMLRunCollection

    Protected Friend Sub New(ByVal Runs As WMLRunCollection)
        Me.Runs = Runs
        RefreshCollection()
    End Sub

    Protected Overrides Sub RefreshCollection()
        ' Only the direct children of each run are checked, so a footnote nested deeper inside a
        ' run is not listed.
        For Each r As WMLRunElement In Runs
            Dim x = r.Children.GetElementsOfType(New WMLFootNote)
            If x IsNot Nothing Then
                Me.FList.AddRange(x)
            End If
        Next
    End Sub

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

End Class

''' <summary>
''' The pictures that hold an image.
''' </summary>
<Serializable()> _
Public Class WMLImageCollection
    Inherits WMLCollection

    Protected Friend Sub New(ByVal Elements As BaseElements.WMLElementList, ByVal DontSearchElemsOfType As WMLElement, ByVal SearchRecur As Boolean)
        ' Passing Nothing leaves DontSearchElementsOfType unset, and then the recursive search
        ' enters every element.
        If DontSearchElemsOfType IsNot Nothing Then DontSearchElementsOfType = DontSearchElemsOfType.GetType
        SearchRecursive = SearchRecur
        Me.BaseElements = Elements
        RefreshCollection()
    End Sub

    Protected Overrides Sub RefreshCollection()
        Dim x As ICollection
        If SearchRecursive Then
            x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLPicture, DontSearchElementsOfType)
        Else
            x = Me.BaseElements.GetElementsOfType(New WMLPicture)
        End If
        If x IsNot Nothing Then
            For Each pic As WMLPicture In x
                ' Pictures whose PictureType is anything but image are left out.
                If pic.PictureType = WMLPictureType.image Then Me.FList.Add(pic)
            Next
        End If
    End Sub

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLImageContainer Then
            Return DirectCast(CheckElementForCollection, IWMLImageContainer).GetDirectReference
        End If
        Return Nothing
    End Function

End Class

''' <summary>
''' The elements of the document body between two elements, both ends left out.
''' </summary>
<Serializable()> _
Public Class WMLElementRange
    Inherits WMLCollection

    Private StartElement As WMLElement
    Private EndElement As WMLElement

    Protected Friend Sub New(ByVal StartElement As WMLElement, ByVal EndElement As WMLElement)
        Me.StartElement = StartElement
        Me.EndElement = EndElement
        RefreshCollection()
    End Sub

    Protected Overrides Sub RefreshCollection()
        ' Nearest starts at StartElement itself and walks up. A start that is not inside a
        ' document leaves the range empty.
        Dim doc As WMLDocument = StartElement.Nearest(GetType(WMLDocument))
        If doc Is Nothing Then Exit Sub
        Dim x = doc.GetElementsRecursiveBetweenElements(StartElement, EndElement)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

End Class
