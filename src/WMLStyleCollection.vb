Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' Specifies a local style collection.
''' </summary>
<Serializable()> _
Public Class WMLStyleCollection
    Inherits WMLCollection
#Region " New "

    ''' <summary>
    ''' Instancing is disabled.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Initializes the collection.
    ''' </summary>
    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        Me.BaseElements = BaseElementList
        RefreshCollection()
    End Sub

#End Region

#Region " List "

    ''' <summary>
    ''' Refreshes the content of the collection.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        Dim ss As WMLStyle
        Dim x As System.Collections.ICollection
        x = Me.BaseElements.GetElementsOfType(New WMLStyle)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
        Dim cst As WMLStyle
        Dim i As Integer
        'cast all raw styles into their respective styles
        For i = 0 To Me.FList.Count - 1 Step 1
            ss = CType(Me.FList(i), WMLStyle)
            cst = Nothing
            Select Case ss.StyleType
                Case WMLStyleType.Paragraph
                    cst = New WMLParagraphStyle(ss)
                Case WMLStyleType.Table
                    cst = New WMLTableStyle(ss)
                Case WMLStyleType.Character
                    cst = New WMLCharacterStyle(ss)
            End Select
            If cst IsNot Nothing Then
                FList(i) = cst
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds a style to the collection.
    ''' </summary>
    ''' <param name="Style"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Style As WMLStyle)
        If Me.FList.Contains(Style) = False Then
            BaseAdd(Style)
        End If
    End Sub

    ''' <summary>
    ''' Create and add a new (empty) style.
    ''' </summary>
    ''' <param name="StyleType">Specifies a style type.</param>
    ''' <param name="NewStyleID">Specifies a style ID or leave empty and the style ID will be set to "StyleX", where X is the total amount of list members</param>
    ''' <remarks></remarks>
    Protected Friend Function AddNew(ByVal StyleType As WMLStyleType, Optional ByVal NewStyleID As String = "") As WMLStyle
        Dim rns As New WMLStyle

        rns._StyleType = StyleType
        Dim cst As WMLStyle = Nothing
        Select Case StyleType
            Case WMLStyleType.Paragraph
                cst = New WMLParagraphStyle(rns)
            Case WMLStyleType.Table
                cst = New WMLTableStyle(rns)
            Case WMLStyleType.Character
                cst = New WMLCharacterStyle(rns)
        End Select

        If cst Is Nothing Then
            Return Nothing
        End If

        If NewStyleID <> "" Then
            cst.StyleID = NewStyleID
        Else
            cst.StyleID = "Style" & (Me.FList.Count + 1).ToString
        End If
        Me.Add(cst)
        Return cst
    End Function

    ''' <summary>
    ''' Retrieves a WMLStyle element at the specified index.
    ''' </summary>
    Protected Overloads Default Property Item(ByVal Index As Integer) As WMLStyle
        Get
            Return CType(FList.Item(Index), WMLStyle)
        End Get
        Set(ByVal value As WMLStyle)
            FList.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a style having the specified ID or NULL of no style is found.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetStyleByID(ByVal StyleID As String, Optional ByVal StyleType As WMLStyleType = WMLStyleType.Undefined) As WMLStyle

        Dim res As WMLStyle
        For Each res In FList
            If res.StyleID.Equals(StyleID, System.StringComparison.OrdinalIgnoreCase) Then
                If StyleType = WMLStyleType.Undefined Then
                    Return res
                ElseIf StyleType = res.StyleType Then
                    Return res
                End If
            End If
        Next
        Return Nothing
    End Function


    Public Function GetStyleByFriendLyName(ByVal StyleFriendlyName As String, Optional ByVal StyleType As WMLStyleType = WMLStyleType.Undefined) As WMLStyle

        Dim res As WMLStyle
        For Each res In FList
            If res.StyleFriendlyName.Equals(StyleFriendlyName, System.StringComparison.OrdinalIgnoreCase) Then
                If StyleType = WMLStyleType.Undefined Then
                    Return res
                ElseIf StyleType = res.StyleType Then
                    Return res
                End If
            End If
        Next
        Return Nothing
    End Function

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLStyleContainer Then
            Return DirectCast(CheckElementForCollection, IWMLStyleContainer).GetDirectReference
        End If
        Return Nothing
    End Function

#End Region


End Class
