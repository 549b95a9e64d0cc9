Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' Contains a collection of WMLSection instances.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class WMLSectionCollection
    Inherits WMLCollection

    Private RecursiveSearch As Boolean

#Region " Constructors "

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        RecursiveSearch = True
        Me.BaseElements = BaseElementList
        Me.RefreshCollection()
    End Sub

#End Region

#Region " List "

    ''' <summary>
    ''' Creates a new section, adds it to the Sections collection and returns it.
    ''' </summary>
    ''' <param name="SectionType">Section break type.</param>
    Public Function AddNew(Optional ByVal SectionType As WMLSectionType = WMLSectionType.next_page) As WMLSection
        Dim sec As New WMLSection
        sec.Settings.Type = SectionType
        Me.Add(sec)
        Return sec
    End Function

    ''' <summary>
    ''' Adds a section to the collection.
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Section As WMLSection)
        BaseAdd(Section)
    End Sub

    ''' <summary>
    ''' Inserts a section to the collection.
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="Section"></param>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal Index As Integer, ByVal Section As WMLSection)
        BaseInsert(Index, Section)
    End Sub

    ''' <summary>
    ''' Refreshes the list of nodes. Do not call this method directly.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        Dim x = Me.BaseElements.GetElementsOfType(New WMLSection)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    ''' <summary>
    ''' Retrieves a document section at the specified index.
    ''' </summary>
    ''' <param name="index">Element index.</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Overloads ReadOnly Property Items(ByVal index As Integer) As WMLSection
        Get
            Return CType(FList.Item(index), WMLSection)
        End Get
    End Property

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLSectionCollection Then
            Return DirectCast(CheckElementForCollection, IWMLSectionCollection).GetDirectReference
        End If
        Return Nothing
    End Function
#End Region
End Class
