Imports Bravivel.WordProcessingML.BaseElements.WMLInternal
Imports System.Drawing


''' <summary>
''' Specifies a collection of Shapes.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class WMLShapeCollection
    Inherits WMLCollection

#Region " New "
    ''' <summary>
    ''' Initializes the collection.
    ''' </summary>
    ''' <param name="BaseElems"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        SearchRecursive = True
        Me.RefreshCollection()
    End Sub

#End Region

#Region " List "

    ''' <summary>
    ''' Adds a WMLDrawing to the collection. 
    ''' </summary>
    ''' <param name="Shape"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Shape As WMLPicture)
        Me.BaseAdd(Shape)
    End Sub

    ''' <summary>
    ''' Inserts a WMLDrawing to the collection at the specified index.
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="Shape"></param>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal Index As Integer, ByVal Shape As WMLPicture)
        Me.BaseInsert(Index, Shape)
    End Sub

    ''' <summary>
    ''' Gets a WMLDrawing at the specified index.
    ''' </summary>
    ''' <remarks></remarks>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As WMLPicture
        Get
            Return CType(FList.Item(Index), WMLPicture)
        End Get
    End Property

    Protected Overrides Sub RefreshCollection()
        Dim x As System.Collections.ICollection
        Dim pic As WMLPicture
        If SearchRecursive = True Then
            x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLPicture, DontSearchElementsOfType)
        Else
            x = Me.BaseElements.GetElementsOfType(New WMLPicture)
        End If
        If x IsNot Nothing Then
            For Each pic In x
                If pic.PictureType = WMLPictureType.other Then
                    Me.FList.Add(pic)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLShapeCollection Then
            Return DirectCast(CheckElementForCollection, IWMLShapeCollection).GetDirectReference
        End If
        Return Nothing
    End Function

#End Region

End Class
