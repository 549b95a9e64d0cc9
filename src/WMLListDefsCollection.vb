Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' Specifies a document list definition collection.
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class WMLListDefsCollection
    Inherits WMLCollection

#Region " New "

    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

#End Region

#Region " List "
    ''' <summary>
    ''' Creates a new list definition and adds it to the collection.
    ''' </summary>
    ''' <param name="DefID">List definition unique identifier.</param>
    ''' <remarks></remarks>
    Public Function AddNew(ByVal DefID As Integer) As WMLListDef
        If (Me.GetByID(DefID) IsNot Nothing) Then
            Throw New WMLExListDefError("List with the ID " & DefID.ToString & " already exists.")
        Else
            Dim ld = New WMLListDef
            ld.SetID(DefID)
            Me.Add(ld)
            InitNewList(ld)
            Return ld
        End If
    End Function

    ''' <summary>
    ''' Adds a list definition to the collection.
    ''' </summary>
    ''' <param name="listDef">List definition.</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal listDef As WMLListDef)
        BaseAdd(listDef)
    End Sub

    ''' <summary>
    ''' Initializes a new list and adds relevant resources.
    ''' </summary>
    Private Sub InitNewList(ByVal ld As WMLListDef)
        Dim lList, lListDefReference As WMLElement
        lList = Me.BaseElements.GetElementOfType(New _w_list, "w:ilfo", ld.ID.ToString, False, True, False)
        lListDefReference = lList.Children.GetElementOfType(New _w_ilst, True, False)
        lListDefReference.Properties.SetValue("w:val", ld.ID.ToString)
    End Sub

    ''' <summary>
    ''' Refreshes the collection, intended for internal use only.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RefreshCollection()
        Dim c = Me.BaseElements.GetElementsOfType(New WMLListDef)
        If c IsNot Nothing Then
            FList.AddRange(c)
        End If
    End Sub

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLListDefsCollection Then
            Return DirectCast(CheckElementForCollection, IWMLListDefsCollection).GetDirectReference
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Retrieves the list definition at the specified index.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As WMLListDef
        Get
            Return CType(FList(index), WMLListDef)
        End Get
    End Property

    ''' <summary>
    ''' Returns the list definition having the specified unique identifier.
    ''' </summary>
    ''' <param name="CreateIfNotExists">If <b>True</b> and the specified list does not exist it will be created and initialized.</param>
    Public ReadOnly Property GetByID(ByVal ID As Integer, Optional ByVal CreateIfNotExists As Boolean = False) As WMLListDef
        Get

            For Each _l As WMLListDef In FList
                If _l.ID = ID Then
                    Return _l
                End If
            Next
            If CreateIfNotExists Then
                Return AddNew(ID)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns <b>True</b> if a list definition with the specified unique identifier exists.
    ''' </summary>
    Public Function Exists(ByVal ID As Integer) As Boolean
        For Each _l As WMLListDef In FList
            If _l.ID = ID Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

End Class
