' Gathers every WMLSimpleField found under the given element list, searching recursively, and does
' so once from the constructor through RefreshCollection. Fields can be read by position or by
' field name. The name lookup scans in list order, ignores case under the current culture, returns
' the first match, and gives Nothing when no field matches.
Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' Returns a collection containing WMLSimpleField elements having the specified fields.
''' </summary>
''' <remarks></remarks>

Public Class WMLSimpleFieldCollection
    Inherits WMLCollection

#Region " New "

    ''' <summary>
    ''' Sets no BaseElements and runs no refresh, so the collection starts empty.
    ''' </summary>
    Protected Sub New()

    End Sub

    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        Me.RefreshCollection()
    End Sub
#End Region

#Region " List "
    Private Sub RefreshSimpFields()
        Dim x As System.Collections.ICollection
        ' The recursive search finds fields nested at any depth, not only direct children.
        x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLSimpleField)
        ' Nothing means no fields were found, so the list is left unchanged.
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As WMLSimpleField
        Get
            Return CType(Me.FList(index), WMLSimpleField)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal fieldname As String) As WMLSimpleField
        Get
            Dim sf As WMLSimpleField
            For Each sf In FList
                If sf.FieldName.Equals(fieldname, System.StringComparison.CurrentCultureIgnoreCase) Then
                    Return sf
                End If
            Next
            Return Nothing
        End Get
    End Property
    Protected Overrides Sub RefreshCollection()
        RefreshSimpFields()
    End Sub

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        ' Only elements implementing this interface yield a collection, taken from their direct
        ' reference. All other elements give Nothing.
        If TypeOf CheckElementForCollection Is IWMLSimpleFieldCollection Then
            Return DirectCast(CheckElementForCollection, IWMLSimpleFieldCollection).GetDirectReference
        End If
        Return Nothing
    End Function

#End Region

End Class
