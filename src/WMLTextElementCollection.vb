' Gathers text elements either from an element list or from a span of runs, then searches or
' replaces text in them. The first constructor reads the list directly or recursively, skipping
' elements of one given type. The second constructor keeps a run collection with its start and end
' runs, which makes RefreshCollection choose LoadFromRuns. The search methods scan FList from a
' start index using current-culture comparison. ConvertTextToTextElements and ReplaceText hand
' each element's work to the element itself.
Imports Bravivel.WordProcessingML.BaseElements
<Serializable()> _
Public Class WMLTextElementCollection : Inherits WMLCollection : Implements IWMLTextReplacer


#Region "Fields"
    ''' <summary>
    ''' These are set only by the run-span constructor; when MyRuns is Nothing, the collection loads
    ''' from BaseElements instead.
    ''' </summary>
    Private MyRuns As WMLRunCollection
    Private StartRun As WMLRunElement
    Private EndRun As WMLRunElement
#End Region

#Region "Constructors"
    Protected Friend Sub New(ByVal BaseElems As WMLElementList, ByVal DontSearchElemsOfType As WMLElement, ByVal SearchRecur As Boolean)
        ' Only the type of the sample element is kept, for the recursive search to pass over.
        If Not DontSearchElemsOfType Is Nothing Then DontSearchElementsOfType = DontSearchElemsOfType.GetType()
        SearchRecursive = SearchRecur
        BaseElements = BaseElems
        RefreshCollection()
    End Sub

    Protected Friend Sub New(ByVal Runs As WMLRunCollection, ByVal StartRun As WMLRunElement, ByVal EndRun As WMLRunElement)
        MyRuns = Runs
        Me.StartRun = StartRun
        Me.EndRun = EndRun
        ' StartRun must not be Nothing here, because its parent's children become BaseElements.
        BaseElements = Me.StartRun.Parent.Children
        RefreshCollection()
    End Sub
#End Region

#Region "Methods"


    Public Function AddNew(ByVal text As String) As WMLTextElement
        Dim MyTextElement As WMLTextElement = AddNew()
        MyTextElement.Text = text
        Return MyTextElement
    End Function

    Public Function AddNew() As WMLTextElement
        Dim MyTextElement As New WMLTextElement
        If EndRun Is Nothing Then
            Me.Add(MyTextElement)
        Else
            ' With an end run, the new element goes into the end run's parent at EndRun's index,
            ' so it lands just before that run rather than at the end of the list.
            EndRun.Parent.Children.Insert(EndRun.Index, MyTextElement)
        End If

        Return MyTextElement
    End Function

    Public Sub Add(ByVal TextElem As WMLTextElement)
        BaseAdd(TextElem)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByVal TextElem As WMLTextElement)
        BaseInsert(Index, TextElem)
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As Integer) As WMLTextElement
        Get
            Return FList(Index)
        End Get
    End Property

    Protected Overrides Sub RefreshCollection()
        If MyRuns Is Nothing Then LoadFromBaseElements() Else LoadFromRuns()
    End Sub


    Private Sub LoadFromRuns()
        Dim AllRunsContaining As WMLRunElement() = MyRuns.GetRunsContainingType(New WMLTextElement())
        ' With no start run, runs count from the first; otherwise runs are skipped until one has
        ' an index at or past StartRun's.
        Dim PassedStartSearchRun As Boolean = StartRun Is Nothing
        For Each CheckRunElement As WMLRunElement In AllRunsContaining
            If Not PassedStartSearchRun AndAlso CheckRunElement.Index >= StartRun.Index Then PassedStartSearchRun = True
            If PassedStartSearchRun Then
                Dim TextElems As ICollection = CheckRunElement.Children.GetElementsOfType(New WMLTextElement())
                If Not TextElems Is Nothing Then FList.AddRange(TextElems)
            End If
            ' The end check comes after the add, so EndRun's own text is included; for example, a
            ' start at 2 and an end at 4 take the text of runs 2 through 4.
            If Not EndRun Is Nothing AndAlso CheckRunElement.Index >= EndRun.Index Then Exit For
        Next
    End Sub

    Private Sub LoadFromBaseElements()
        Dim CollectionToAdd As ICollection

        ' The recursive search passes DontSearchElementsOfType, which stays unset when the
        ' constructor was given Nothing.
        If SearchRecursive Then
            CollectionToAdd = BaseElements.GetElementsOfTypeRecursive(New WMLTextElement(), DontSearchElementsOfType)
        Else
            CollectionToAdd = BaseElements.GetElementsOfType(New WMLTextElement())
        End If

        If Not CollectionToAdd Is Nothing Then FList.AddRange(CollectionToAdd)
    End Sub

    Public Function GetAllByText(ByVal Text As String, ByVal SearchCaseInSensitive As Boolean, ByVal StartIndex As Integer) As WMLTextElement()
        Dim SearchOption As StringComparison
        If SearchCaseInSensitive Then SearchOption = StringComparison.CurrentCultureIgnoreCase Else SearchOption = StringComparison.CurrentCulture
        Dim AllTextElements As New ArrayList
        ' StartIndex must lie between 0 and FList.Count, and a StartIndex equal to Count gives an
        ' empty array; matching is by substring, so "at" matches "Cat".
        For Each MyTextElement As WMLTextElement In FList.GetRange(StartIndex, FList.Count - StartIndex)
            If MyTextElement.Text.IndexOf(Text, SearchOption) >= 0 Then AllTextElements.Add(MyTextElement)
        Next
        Return CType(AllTextElements.ToArray(GetType(WMLTextElement)), WMLTextElement())
    End Function

    Public Function GetByText(ByVal Text As String, ByVal SearchCaseInSensitive As Boolean, ByVal StartIndex As Integer) As WMLTextElement
        Dim SearchOption As StringComparison
        If SearchCaseInSensitive Then SearchOption = StringComparison.CurrentCultureIgnoreCase Else SearchOption = StringComparison.CurrentCulture
        ' Returns the first element at or after StartIndex whose text contains the search text, or
        ' Nothing if no element does.
        For Each MyTextElement As WMLTextElement In FList.GetRange(StartIndex, FList.Count - StartIndex)
            If MyTextElement.Text.IndexOf(Text, SearchOption) >= 0 Then Return MyTextElement
        Next
        Return Nothing
    End Function

    Public Function ConvertTextToTextElements(ByVal TextToMatch As String, ByVal MatchCaseSensitive As Boolean) As WMLTextElement()
        ' The flag is inverted because GetAllByText takes a case-insensitive flag, while this
        ' method takes a case-sensitive one.
        Dim MatchingTextElements As WMLTextElement() = GetAllByText(TextToMatch, Not MatchCaseSensitive, 0)
        Dim SplitTextElements As New ArrayList
        For Each MyTextElement As WMLTextElement In MatchingTextElements
            ' Each matching element returns the text elements of its matches; they are joined in collection order.
            SplitTextElements.AddRange(MyTextElement.ConvertTextToTextElement(TextToMatch, MatchCaseSensitive))
        Next
        Return CType(SplitTextElements.ToArray(GetType(WMLTextElement)), WMLTextElement())
    End Function

    Public Function ReplaceText(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As Text.RegularExpressions.RegexOptions, ByVal MatchWholeWord As Boolean) As Integer Implements IWMLTextReplacer.ReplaceText
        Dim TotalReplacements As Integer = 0
        ' Adds up each element's own replacement count, in FList order.
        For Each TextElem As WMLTextElement In FList
            TotalReplacements += TextElem.ReplaceText(SearchText, ReplacementText, ReplaceOptions, MatchWholeWord)
        Next
        Return TotalReplacements
    End Function

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf (CheckElementForCollection) Is IWMLTextElementCollection Then Return CType(CheckElementForCollection, IWMLTextElementCollection).GetDirectReference()
        Return Nothing
    End Function

#End Region
End Class
