' Represents a whole WordprocessingML document as the root element of an element tree, and exposes
' lazily built, cached views over its children: sections under the body, paragraphs, tables,
' styles, fonts, lists, fields, images, shapes and text. Most collection getters create their
' wrapper once, then on every read point its BaseElementsForAdd at the last section or last
' paragraph, so new items land at the end of the document. Documents come in through FromFile or
' FromStream and can be merged with AppendDocument. Save, SendToClient and RenderAsString all go
' through Render, which adds notes, runs PreRender to set root attributes and reorder children,
' then writes the tree. BeginUpdating and EndUpdating switch collection updating off and on around
' bulk work, and Close or Dispose empties the tree and every cached wrapper.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Bravivel.WordProcessingML.BaseElements

''' <summary>
''' Most GetDirectReference implementations at the end of the class return the cached field of their
''' collection without creating it, so they give Nothing until the matching property has been read
''' once.
''' </summary>
<Serializable()> _
Public Class WMLDocument : Inherits WMLElement : Implements IWMLFontDefContainer, IWMLParagraphContainer, IWMLSectionCollection, IWMLImageContainer, IWMLShapeCollection, IWMLTableContainer, IWMLListDefsCollection, IWMLTextElementCollection, IWMLSimpleFieldCollection, IWMLComplexFieldCollection, IWMLTextReplacer, IDisposable

#Region "Object Properties"

    ''' <summary>
    ''' When LicenseChecked is already set, nothing happens. Otherwise CheckLicense runs only when
    ''' lNeedCheck is False, that is, unless the request is local and a debugger or the breakpoint
    ''' flag is present.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        If LicenseChecked = False Then
            Dim lBreakPointExists As Boolean = False
            Dim lIsDebuggerAttached As Boolean = False

            lBreakPointExists = True

            lIsDebuggerAttached = Debugger.IsAttached
            Dim lIsLocal As Boolean = WMLElement.IslocalRequest()

            ' VB And on Booleans evaluates both sides. With lBreakPointExists True, a local
            ' request gives True And True, so CheckLicense is skipped; a non-local request gives
            ' False, so CheckLicense runs.
            Dim lNeedCheck As Boolean = lIsLocal And (lIsDebuggerAttached Or lBreakPointExists)

            If lNeedCheck = False Then CheckLicense()
        End If

    End Sub

#End Region

#Region "Private variables and classes"

    ''' <summary>
    ''' Returns a new empty WMLDocument, so operations that build another instance get this type
    ''' rather than a plain element; that instance runs the constructor and its license logic again.
    ''' </summary>
    Protected Friend Overrides Function CreateAnotherInstance() As WMLElement
        Return New WMLDocument
    End Function

#End Region

    ''' <summary>
    ''' Fixes the root element name used on render; the base class receives it through the ByRef
    ''' parameter.
    ''' </summary>
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:wordDocument"
    End Sub

#Region "Document properties"

    Private _DocumentProperties As WMLDocumentProperties

    ''' <summary>
    ''' The cached element is dropped when its Parent is Nothing, which is the case once it has been
    ''' detached from the tree, and is then looked up again with the flags (True, True). The result
    ''' stays cached until it is detached or Close runs.
    ''' </summary>
    Public ReadOnly Property DocumentProperties() As WMLDocumentProperties
        Get
            If _DocumentProperties IsNot Nothing Then
                If _DocumentProperties.Parent Is Nothing Then
                    _DocumentProperties = Nothing
                End If
            End If
            If _DocumentProperties Is Nothing Then
                _DocumentProperties = Me.Children.GetElementOfType(New WMLDocumentProperties, True, True)
            End If

            Return _DocumentProperties
        End Get
    End Property

    Private _Settings As WMLDocumentSettings

    ''' <summary>
    ''' Same detach check and lookup as DocumentProperties, applied to the settings element;
    ''' CopyDocumentLevelData and PreRender both write through this property.
    ''' </summary>
    Public ReadOnly Property Settings() As WMLDocumentSettings
        Get

            If _Settings IsNot Nothing Then
                If _Settings.Parent Is Nothing Then
                    _Settings = Nothing
                End If
            End If
            If _Settings Is Nothing Then
                _Settings = Me.Children.GetElementOfType(New WMLDocumentSettings, True, True)
            End If

            Return _Settings
        End Get
    End Property

#End Region

#Region "Work with Bookmarks"

    ''' <summary>
    ''' Flattens the tree depth-first in pre-order: each child is added before its own descendants,
    ''' so list order matches document order. BaseElement itself is not included, and recursion
    ''' depth equals tree depth.
    ''' </summary>
    Private Function GetAllDescendants(ByVal BaseElement As WMLElement) As System.Collections.ArrayList
        Dim lResult As New System.Collections.ArrayList
        Dim lChildElement As WMLElement
        For Each lChildElement In BaseElement.Children
            lResult.Add(lChildElement)
            lResult.AddRange(GetAllDescendants(lChildElement))
        Next
        Return lResult
    End Function

    ''' <summary>
    ''' Returns the body descendants lying strictly between StartElem and EndElem in pre-order.
    ''' Descendants of StartElem fall inside the range, while those of EndElem come after it and are
    ''' left out.
    ''' </summary>
    Protected Friend Function GetElementsRecursiveBetweenElements(ByVal StartElem As WMLElement, ByVal EndElem As WMLElement) As System.Collections.ICollection
        Dim lAllRecNodes As System.Collections.ArrayList = GetAllDescendants(body)
        Dim lStartIndex As Integer = lAllRecNodes.IndexOf(StartElem)
        Dim lEndIndex As Integer = lAllRecNodes.IndexOf(EndElem)
        ' Both indexes move inward by one to exclude the endpoints. Example: start 2 and end 6
        ' give indexes 3 to 5, three elements. Adjacent endpoints 2 and 3 give 3 to 2, so Nothing.
        ' A missing StartElem gives -1, which becomes 0, so the range starts at the first
        ' descendant. A missing EndElem gives -2 and returns Nothing.
        lStartIndex += 1
        lEndIndex -= 1
        If lStartIndex >= 0 AndAlso lEndIndex >= lStartIndex Then
            Return lAllRecNodes.GetRange(lStartIndex, lEndIndex - lStartIndex + 1)
        Else
            Return Nothing
        End If
    End Function

    Private _Bookmarks As WMLBookmarkCollection

    ''' <summary>
    ''' Unlike most wrappers here, this one calls Refresh on every read after the first, so
    ''' bookmarks added or removed since the last read are picked up.
    ''' </summary>
    Public ReadOnly Property Bookmarks() As WMLBookmarkCollection
        Get
            If _Bookmarks Is Nothing Then
                _Bookmarks = New WMLBookmarkCollection(Me.Children)
            Else
                _Bookmarks.Refresh()
            End If
            Return _Bookmarks
        End Get
    End Property

#End Region

#Region "Work with fonts"

    Private _FontDefs As WMLFontDefCollection

    ''' <summary>
    ''' Created once over the root's children and never refreshed; MergeDocument adds imported font
    ''' definitions through it.
    ''' </summary>
    Public ReadOnly Property FontDefs() As WMLFontDefCollection
        Get
            If _FontDefs Is Nothing Then
                _FontDefs = New WMLFontDefCollection(Me.Children)
            End If
            Return _FontDefs
        End Get
    End Property

#End Region

#Region "Internal document functions"

    Private _Body As WMLElement

    ''' <summary>
    ''' Cached on first use with flags (True, False) and, unlike DocumentProperties and Settings,
    ''' never checked for a Parent, so it stays cached until Close resets it. Sections, Images,
    ''' Shapes, Paragraphs and Tables all wrap the children of this element.
    ''' </summary>
    Protected Friend ReadOnly Property body() As WMLElement
        Get
            If _Body Is Nothing Then
                _Body = Me.Children.GetElementOfType(New WMLInternal._w_body, True, False)
            End If
            Return _Body
        End Get
    End Property

    Private _BackgroundPicture As WMLBackgroundPicture

    ''' <summary>
    ''' Same detach check as DocumentProperties: a cached picture whose Parent is Nothing is dropped
    ''' and looked up again.
    ''' </summary>
    Protected Friend ReadOnly Property BackgroundPicture() As WMLBackgroundPicture
        Get
            If _BackgroundPicture IsNot Nothing Then
                If _BackgroundPicture.Parent Is Nothing Then
                    _BackgroundPicture = Nothing
                End If
            End If
            If _BackgroundPicture Is Nothing Then
                _BackgroundPicture = Children.GetElementOfType(New WMLBackgroundPicture, True, False)
            End If
            Return _BackgroundPicture
        End Get
    End Property

#End Region

#Region "Working with lists"

    Private _ListDefs As WMLListDefsCollection

    ''' <summary>
    ''' ListDefs and ListBulletPictures each wrap the children of the same lists element, fetched
    ''' with flags (True, False).
    ''' </summary>
    Public ReadOnly Property ListDefs() As WMLListDefsCollection
        Get
            If _ListDefs Is Nothing Then
                _ListDefs = New WMLListDefsCollection(Children.GetElementOfType(New WMLInternal._w_lists, True, False).Children)
            End If
            Return _ListDefs
        End Get
    End Property

    Private _ListBulletPictures As WMLListBulletPictureCollection

    ''' <summary>
    ''' Shares the lists element with ListDefs. PreRender later moves every bullet picture to the
    ''' front of that element before writing.
    ''' </summary>
    Public ReadOnly Property ListBulletPictures() As WMLListBulletPictureCollection
        Get
            If _ListBulletPictures Is Nothing Then
                _ListBulletPictures = New WMLListBulletPictureCollection(Children.GetElementOfType(New WMLInternal._w_lists, True, False).Children)
            End If
            Return _ListBulletPictures
        End Get
    End Property

#End Region

#Region "Methods for work with doc parts"

    ''' <summary>
    ''' Brings over document-level data that section merging does not carry: OLE data elements,
    ''' dirty proofing flags and smart tag types. OLE data is cloned in only when this document has
    ''' none, so existing OLE data is never mixed with the source's.
    ''' </summary>
    Private Sub CopyDocumentLevelData(ByVal SourceDocument As WMLDocument)
        Dim lSourceElements As ICollection = SourceDocument.Children.GetElementsOfType(New WMLInternal._w_docOleData)
        If lSourceElements IsNot Nothing AndAlso Me.Children.GetElementOfType(New WMLInternal._w_docOleData, False, False) Is Nothing Then
            For Each lElement As WMLElement In lSourceElements
                Me.Children.Add(lElement.CloneInternal)
            Next
        End If
        ' Proofing state only moves towards dirty: a dirty source marks this document dirty, while
        ' a clean source leaves this document's state as it is.
        If SourceDocument.Settings.SpellingErrorsState = WMLProofingState.dirty Then
            Me.Settings.SpellingErrorsState = WMLProofingState.dirty
        End If
        If SourceDocument.Settings.GrammarErrorsState = WMLProofingState.dirty Then
            Me.Settings.GrammarErrorsState = WMLProofingState.dirty
        End If
        ' Smart tag types are matched by their uri property. Example: this document has types with
        ' uri A and B, and the source has B and C, so only C is cloned in.
        lSourceElements = SourceDocument.Children.GetElementsOfType(New WMLInternal._o_SmartTagType)
        Dim lExistingSmartTagTypes As ICollection = Me.Children.GetElementsOfType(New WMLInternal._o_SmartTagType)
        If lSourceElements IsNot Nothing Then
            Dim lIsNewSmartTagType As Boolean
            For Each lElement As WMLElement In lSourceElements
                lIsNewSmartTagType = True
                If lExistingSmartTagTypes IsNot Nothing Then
                    Dim lURI As String = lElement.Properties.GetValue("uri")
                    Dim lExistElement As WMLElement
                    For Each lExistElement In lExistingSmartTagTypes
                        If lExistElement.Properties.GetValue("uri") = lURI Then
                            lIsNewSmartTagType = False
                            Exit For
                        End If
                    Next
                End If
                If lIsNewSmartTagType = True Then
                    Children.Add(lElement.CloneInternal)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends the source's sections, then imports styles missing here by ID and font definitions
    ''' missing here by name, and finally the document-level data. The first source section decides
    ''' how the join looks. For a continuous join it is cloned and takes this document's last
    ''' section settings, so the joined page keeps the current layout. For a new-page join it keeps
    ''' its own settings.
    ''' </summary>
    Private Sub MergeDocument(ByVal SourceDocument As WMLDocument, ByVal UseAllPageSections As Boolean, ByVal StartOnNewPage As Boolean)
        Dim lFirstSection As WMLSection
        If StartOnNewPage = False Then
            lFirstSection = SourceDocument.FirstSection.Clone
            lFirstSection.Settings.CopyFrom(Me.LastSection.Settings)
        Else
            lFirstSection = SourceDocument.FirstSection
        End If
        lFirstSection.Settings.Type = IIf(StartOnNewPage, WMLSectionType.next_page, WMLSectionType.continuous)
        ' UseAllPageSections chooses between adding clones and adding the source's section objects
        ' without copying. Example: AppendDocument with a WMLDocument passes True; with
        ' StartOnNewPage True the first section is cloned here, and with False it was already
        ' cloned above.
        If UseAllPageSections And StartOnNewPage Then
            Me.Sections.Add(lFirstSection.Clone)
        Else
            Me.Sections.Add(lFirstSection)
        End If
        Dim lNextSection As WMLSection
        ' Starts at index 1 because the first section was handled above; a source with one section
        ' adds nothing here.
        For I As Integer = 1 To SourceDocument.Sections.Count - 1
            lNextSection = SourceDocument.Sections(I)
            If UseAllPageSections Then
                Me.Sections.Add(lNextSection.Clone)
            Else
                Me.Sections.Add(lNextSection)
            End If
        Next
        For Each lStyle As WMLStyle In SourceDocument.Styles
            ' A style is imported only when GetStyleByID finds no style with the same ID for
            ' WMLStyleType.Undefined, so an existing style with that ID wins over the source's.
            If Me.Styles.GetStyleByID(lStyle.StyleID, WMLStyleType.Undefined) Is Nothing Then
                Me.Styles.Add(lStyle.CloneInternal)
            End If
        Next
        Dim lImportFontDef As WMLFontDef
        For Each lImportFontDef In SourceDocument.FontDefs
            If Me.FontDefs.GetByName(lImportFontDef.Name) Is Nothing Then
                Me.FontDefs.Add(lImportFontDef.CloneInternal)
            End If
        Next
        ' A non-empty default font name in the source replaces this document's default.
        If SourceDocument.FontDefs.DefaultFontName <> "" Then Me.FontDefs.DefaultFontName = SourceDocument.FontDefs.DefaultFontName
        CopyDocumentLevelData(SourceDocument)
    End Sub

    ''' <summary>
    ''' Passes True, so every section added is a clone, and styles and fonts are cloned too;
    ''' DocumentToAppend keeps its own elements.
    ''' </summary>
    Public Sub AppendDocument(ByVal DocumentToAppend As WMLDocument, ByVal StartOnNewPage As Boolean)
        Me.MergeDocument(DocumentToAppend, True, StartOnNewPage)
    End Sub

    ''' <summary>
    ''' The document loaded here is not kept afterwards, so its sections are added without cloning.
    ''' Exceptions from FromFile reach the caller.
    ''' </summary>
    Public Sub AppendDocument(ByVal DocumentFileNameToAppend As String, ByVal StartOnNewPage As Boolean)
        Dim lDocToAppend As WMLDocument = WMLDocument.FromFile(DocumentFileNameToAppend)
        Me.MergeDocument(lDocToAppend, False, StartOnNewPage)
    End Sub

#End Region

    Private _Sections As WMLSectionCollection

    ''' <summary>
    ''' Wraps the body's children, so the first read also forces the body lookup. FirstSection and
    ''' LastSection add a next-page section when the collection is empty.
    ''' </summary>
    Public ReadOnly Property Sections() As WMLSectionCollection
        Get
            If _Sections Is Nothing Then
                _Sections = New WMLSectionCollection(body.Children)
            End If
            Return _Sections
        End Get
    End Property

    Private _Images As WMLImageCollection
    ''' <summary>
    ''' The wrapper is built once, but its add target is chosen on every read. Normally it is the
    ''' last paragraph of the last section. When that section has no paragraph, it is the paragraph
    ''' of the last existing image. Only when there are no images either is a paragraph created
    ''' through LastParagraph(True). Reading this on an empty document can therefore add a section
    ''' and a paragraph.
    ''' </summary>
    Public ReadOnly Property Images() As WMLImageCollection
        Get
            If _Images Is Nothing Then
                _Images = New WMLImageCollection(Me.body.Children, Nothing, True)
            End If
            If Me.LastParagraph() Is Nothing Then
                If _Images.Count > 0 Then
                    _Images.BaseElementsForAdd = _Images.Last._paragraph.Children
                Else
                    _Images.BaseElementsForAdd = LastParagraph(True).Children
                End If
            Else
                _Images.BaseElementsForAdd = LastParagraph().Children
            End If
            Return _Images
        End Get
    End Property

    Private _Shapes As WMLShapeCollection

    ''' <summary>
    ''' Same add-target rule as Images, applied to shapes.
    ''' </summary>
    Public ReadOnly Property Shapes() As WMLShapeCollection
        Get
            If _Shapes Is Nothing Then
                _Shapes = New WMLShapeCollection(Me.body.Children)
            End If
            If Me.LastParagraph() Is Nothing Then
                If _Shapes.Count > 0 Then
                    _Shapes.BaseElementsForAdd = _Shapes.Last._paragraph.Children
                Else
                    _Shapes.BaseElementsForAdd = LastParagraph(True).Children
                End If
            Else
                _Shapes.BaseElementsForAdd = LastParagraph().Children
            End If
            Return _Shapes
        End Get
    End Property

    Private _Paragraphs As WMLParagraphCollection

    ''' <summary>
    ''' New paragraphs go straight into the last section's children. Reading this on a document
    ''' without sections creates one through LastSection.
    ''' </summary>
    Public ReadOnly Property Paragraphs() As WMLParagraphCollection
        Get
            If _Paragraphs Is Nothing Then
                _Paragraphs = New WMLParagraphCollection(body.Children, True)
            End If
            _Paragraphs.BaseElementsForAdd = LastSection.Children
            Return _Paragraphs
        End Get
    End Property

    Private _Tables As WMLTableCollection

    ''' <summary>
    ''' Like Paragraphs, new tables are added to the last section, and the first read may create
    ''' that section.
    ''' </summary>
    Public ReadOnly Property Tables() As WMLTableCollection
        Get
            If _Tables Is Nothing Then
                _Tables = New WMLTableCollection(body.Children, True, False)
            End If
            _Tables.BaseElementsForAdd = LastSection.Children
            Return _Tables
        End Get
    End Property

    ''' <summary>
    ''' Goes through Tables, so on an empty document reading it can also create a section.
    ''' </summary>
    Public ReadOnly Property LastTable() As WMLTable Implements IWMLTableContainer.LastTable
        Get
            Return Me.Tables.Last
        End Get
    End Property

    Public ReadOnly Property FirstTable() As WMLTable Implements IWMLTableContainer.FirstTable
        Get
            Return Me.Tables.First
        End Get
    End Property

    Private _Runs As WMLRunCollection

    ''' <summary>
    ''' Wraps the root's own children rather than the body, uses the same add-target rule as Images,
    ''' and within this class serves only as the source for FootNotes.
    ''' </summary>
    Private ReadOnly Property Runs() As WMLRunCollection
        Get
            If _Runs Is Nothing Then
                _Runs = New WMLRunCollection(Me.Children)
            End If
            If Me.LastParagraph() Is Nothing Then
                If _Runs.Count > 0 Then
                    _Runs.BaseElementsForAdd = _Runs.Last._paragraph.Children
                Else
                    _Runs.BaseElementsForAdd = LastParagraph(True).Children
                End If
            Else
                _Runs.BaseElementsForAdd = LastParagraph().Children
            End If
            Return _Runs
        End Get
    End Property

    ''' <summary>
    ''' Overridden with an empty body and hidden from editors, so calling Remove on the document
    ''' does nothing.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Sub Remove()
    End Sub

    Private _FootNotes As WMLFootNoteCollection

    ''' <summary>
    ''' Built from Runs on the first read, which also sets the runs' add target at that moment.
    ''' Later reads of FootNotes return the cached collection without passing through Runs again.
    ''' </summary>
    Public ReadOnly Property FootNotes() As WMLFootNoteCollection
        Get
            If _FootNotes Is Nothing Then
                _FootNotes = New WMLFootNoteCollection(Me.Runs)
            End If
            Return _FootNotes
        End Get
    End Property

    Private _TextElements As WMLTextElementCollection

    ''' <summary>
    ''' Wraps the root's children and uses the same add-target rule as Images.
    ''' </summary>
    Public ReadOnly Property TextElements() As WMLTextElementCollection
        Get
            If _TextElements Is Nothing Then
                _TextElements = New WMLTextElementCollection(Me.Children, Nothing, True)
            End If
            If Me.LastParagraph() Is Nothing Then
                If _TextElements.Count > 0 Then
                    _TextElements.BaseElementsForAdd = _TextElements.Last._paragraph.Children
                Else
                    _TextElements.BaseElementsForAdd = LastParagraph(True).Children
                End If
            Else
                _TextElements.BaseElementsForAdd = LastParagraph().Children
            End If
            Return _TextElements
        End Get
    End Property

    ''' <summary>
    ''' Every read of TextElements recomputes the add target. So on an empty document this property
    ''' can create a section and a paragraph before returning Nothing.
    ''' </summary>
    Public ReadOnly Property LastTextElement() As WMLTextElement Implements IWMLTextElementCollection.LastTextElement
        Get
            If Me.TextElements.Count > 0 Then
                Return Me.TextElements(Me.TextElements.Count - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Searches the whole tree recursively. It returns Nothing, not an empty array, when the search
    ''' gives Nothing; the ArrayList copy only serves to produce a typed WMLPicture array.
    ''' </summary>
    Public ReadOnly Property AllPictures() As WMLPicture()
        Get
            Dim lAllItems As ICollection = Me.Children.GetElementsOfTypeRecursive(New WMLPicture)
            If lAllItems IsNot Nothing Then
                Dim lList As New System.Collections.ArrayList(lAllItems)
                Return CType(lList.ToArray(GetType(WMLPicture)), WMLPicture())
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the first paragraph style flagged IsDefault. The setter compares by
    ''' reference: value gets the flag and every other paragraph style loses it, so a value not in
    ''' the collection, or Nothing, leaves no default.
    ''' </summary>
    Public Shadows Property DefaultParagraphStyle() As WMLParagraphStyle
        Get
            For Each lStyle As WMLParagraphStyle In Me.ParagraphStyles
                If lStyle.IsDefault Then
                    Return lStyle
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal value As WMLParagraphStyle)
            Dim lStyle As WMLParagraphStyle
            For Each lStyle In Me.ParagraphStyles
                If lStyle Is value Then
                    lStyle.IsDefault = True
                Else
                    lStyle.IsDefault = False
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Same rule as DefaultParagraphStyle, applied to character styles; the getter stops at the
    ''' first style flagged as default.
    ''' </summary>
    Public Shadows Property DefaultCharacterStyle() As WMLCharacterStyle
        Get
            Dim lStyle As WMLCharacterStyle
            Dim lResult As WMLCharacterStyle = Nothing
            For Each lStyle In Me.CharacterStyles
                If lStyle.IsDefault Then
                    lResult = lStyle
                    Exit For
                End If
            Next
            Return lResult
        End Get
        Set(ByVal value As WMLCharacterStyle)
            Dim lStyle As WMLCharacterStyle
            For Each lStyle In Me.CharacterStyles
                If lStyle Is value Then
                    lStyle.IsDefault = True
                Else
                    lStyle.IsDefault = False
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Same rule as DefaultParagraphStyle, applied to table styles.
    ''' </summary>
    Public Shadows Property DefaultTableStyle() As WMLTableStyle
        Get
            For Each lStyle As WMLTableStyle In Me.TableStyles
                If lStyle.IsDefault Then
                    Return lStyle
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal value As WMLTableStyle)
            Dim lStyle As WMLTableStyle
            For Each lStyle In Me.TableStyles
                If lStyle Is value Then
                    lStyle.IsDefault = True
                Else
                    lStyle.IsDefault = False
                End If
            Next
        End Set
    End Property

    Private _Styles As WMLStyleCollection

    ''' <summary>
    ''' Styles, ParagraphStyles, CharacterStyles and TableStyles each build their own wrapper over
    ''' the children of the same styles element, so they share one underlying child list.
    ''' </summary>
    Public ReadOnly Property Styles() As WMLStyleCollection
        Get
            If _Styles Is Nothing Then
                _Styles = New WMLStyleCollection(Children.GetElementOfType(New WMLInternal._w_styles, True, False).Children)
            End If
            Return _Styles
        End Get
    End Property

    Private _ParagraphStyles As WMLParagraphStyleCollection

    Public ReadOnly Property ParagraphStyles() As WMLParagraphStyleCollection
        Get
            If _ParagraphStyles Is Nothing Then
                _ParagraphStyles = New WMLParagraphStyleCollection(Children.GetElementOfType(New WMLInternal._w_styles, True, False).Children)
            End If
            Return _ParagraphStyles
        End Get
    End Property

    Private _CharacterStyles As WMLCharacterStyleCollection

    Public ReadOnly Property CharacterStyles() As WMLCharacterStyleCollection
        Get
            If _CharacterStyles Is Nothing Then
                _CharacterStyles = New WMLCharacterStyleCollection(Children.GetElementOfType(New WMLInternal._w_styles, True, False).Children)
            End If
            Return _CharacterStyles
        End Get
    End Property

    Private _TableStyles As WMLTableStyleCollection

    Public ReadOnly Property TableStyles() As WMLTableStyleCollection
        Get
            If _TableStyles Is Nothing Then
                _TableStyles = New WMLTableStyleCollection(Children.GetElementOfType(New WMLInternal._w_styles, True, False).Children)
            End If
            Return _TableStyles
        End Get
    End Property

    ''' <summary>
    ''' Guarantees that a section exists: on an empty body a next-page section is added first, so
    ''' the index lookup always has an element.
    ''' </summary>
    Public ReadOnly Property FirstSection() As WMLSection Implements IWMLSectionCollection.FirstSection
        Get
            If Sections.Count = 0 Then
                Sections.AddNew(WMLSectionType.next_page)
            End If
            Return Sections(0)
        End Get
    End Property

    ''' <summary>
    ''' Same guarantee as FirstSection, returning the section at Count - 1.
    ''' </summary>
    Public ReadOnly Property LastSection() As WMLSection Implements IWMLSectionCollection.LastSection
        Get
            If Sections.Count = 0 Then
                Sections.AddNew(WMLSectionType.next_page)
            End If
            Return Sections(Sections.Count - 1)
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the last section, passing ForceIfNotExists through. The add-target logic above
    ''' calls it with True to obtain a paragraph when the section has none.
    ''' </summary>
    Public ReadOnly Property LastParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph
        Get
            Return LastSection.LastParagraph(ForceIfNotExists)
        End Get
    End Property

    Public ReadOnly Property FirstParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph Implements IWMLParagraphContainer.FirstParagraph
        Get
            Return FirstSection.FirstParagraph(ForceIfNotExists)
        End Get
    End Property

    ''' <summary>
    ''' Appends a next-page section through Sections, so later paragraphs and tables added through
    ''' the document go into it.
    ''' </summary>
    Public Function AddSection() As WMLSection
        Return Me.Sections.AddNew(WMLSectionType.next_page)
    End Function

    ''' <summary>
    ''' Create new instance of WMLDocument from WML File
    ''' </summary>
    ''' <param name="FileName">Name of file for read</param>
    ''' <returns>WMLDocument loaded from file</returns>
    Public Shared Function FromFile(ByVal FileName As String) As WMLDocument
        ' Loads with collection updating switched off by BeginUpdating. The inner Finally switches
        ' it back on without rebuilding collections, even when reading fails. Any exception,
        ' whether from creating the reader or from reading, is rethrown after lResult is cleared,
        ' so the caller never receives a partly read document.
        Dim lResult As WMLDocument = Nothing
        Try
            Dim lWMLReader As WMLBaseReader = WMLBaseReader.Create(FileName)
            lResult = New WMLDocument
            lResult.BeginUpdating()
            Try
                lWMLReader.StartReading(lResult)
            Finally
                lResult.EndUpdating(False)
            End Try
        Catch ex As Exception
            lResult = Nothing
            Throw ex
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Unlike FromFile, this reads without BeginUpdating and EndUpdating, so collection updating
    ''' stays on during the load, and exceptions pass straight out.
    ''' </summary>
    Public Shared Function FromStream(ByVal inputStream As Stream) As WMLDocument
        Dim lWMLReader As WMLBaseReader = WMLBaseReader.Create(inputStream)
        Dim lResult As New WMLDocument
        lWMLReader.StartReading(lResult)
        Return lResult
    End Function

    ''' <summary>
    ''' Sets the xml:space attribute of the root from an encoded constant; PreRender sets the same
    ''' attribute again on every render.
    ''' </summary>
    Protected Friend Sub PreserveXMLSpace()
        Me.Properties.SetValue("xml:space", StringDecoder.Decode("cAByAGUAcwBlAHIAdgBlAA=="))
    End Sub

    ''' <summary>
    ''' Prepares the root just before writing. It sets root attributes from encoded constants, moves
    ''' list bullet pictures to the start of the lists element and the body to the end of the root,
    ''' recomputes header flags, and sets presence attributes from child elements. The base class
    ''' finishes last.
    ''' </summary>
    Protected Overrides Sub PreRender()
        Me.Properties.SetValue("xmlns:w", StringDecoder.Decode("aAB0AHQAcAA6AC8ALwBzAGMAaABlAG0AYQBzAC4AbQBpAGMAcgBvAHMAbwBmAHQALgBjAG8AbQAvAG8AZgBmAGkAYwBlAC8AdwBvAHIAZAAvADIAMAAwADMALwB3AG8AcgBkAG0AbAA="))
        Me.Properties.SetValue("xmlns:v", StringDecoder.Decode("dQByAG4AOgBzAGMAaABlAG0AYQBzAC0AbQBpAGMAcgBvAHMAbwBmAHQALQBjAG8AbQA6AHYAbQBsAA=="))
        Me.Properties.SetValue("xmlns:w10", StringDecoder.Decode("dXJuOnNjaGVtYXMtbWljcm9zb2Z0LWNvbTpvZmZpY2U6d29yZA=="))
        Me.Properties.SetValue("xmlns:sl", StringDecoder.Decode("aAB0AHQAcAA6AC8ALwBzAGMAaABlAG0AYQBzAC4AbQBpAGMAcgBvAHMAbwBmAHQALgBjAG8AbQAvAHMAYwBoAGUAbQBhAEwAaQBiAHIAYQByAHkALwAyADAAMAAzAC8AYwBvAHIAZQA="))
        Me.Properties.SetValue("xmlns:ns0", StringDecoder.Decode("aAB0AHQAcAA6AC8ALwBzAGMAaABlAG0AYQBzAC4AbQBpAGMAcgBvAHMAbwBmAHQALgBjAG8AbQAvAGEAbQBsAC8AMgAwADAAMQAvAGMAbwByAGUA"))
        Me.Properties.SetValue("xmlns:wsp", StringDecoder.Decode("dXJuOnNjaGVtYXMtbWljcm9zb2Z0LWNvbTpvZmZpY2U6d29yZA=="))
        Me.Properties.SetValue("w:wsp", StringDecoder.Decode("dXJuOnNjaGVtYXMtbWljcm9zb2Z0LWNvbTpvZmZpY2U6d29yZA=="))
        Me.Properties.SetValue("w:docId", StringDecoder.Decode("dQB1AGkAZAA6AEMAMgBGADQAMQAwADEAMAAtADYANQBCADMALQAxADEAZAAxAC0AQQAyADkARgAtADAAMABBAEEAMAAwAEMAMQA0ADgAOAAyAA=="))
        Me.Properties.SetValue("xmlns:mc", StringDecoder.Decode("aAB0AHQAcAA6AC8ALwBzAGMAaABlAG0AYQBzAC4AbQBpAGMAcgBvAHMAbwBmAHQALgBjAG8AbQAvAG8AZgBmAGkAYwBlAC8AdwBvAHIAZAAvADIAMAAwADMALwB3AG8AcgBkAG0AbAAvAHMAcAAyAA=="))
        Me.Properties.SetValue("xmlns:aml", StringDecoder.Decode("aHR0cDovL3NjaGVtYXMubWljcm9zb2Z0LmNvbS9hbWwvMjAwMS9jb3Jl"))
        Me.Properties.SetValue("mc:Ignorable", StringDecoder.Decode("dXJuOnNjaGVtYXMtbWljcm9zb2Z0LWNvbTpvZmZpY2U6d29yZA=="))
        Me.Properties.SetValue("w:conformance", StringDecoder.Decode("dQByAG4AOgBzAGMAaABlAG0AYQBzAC0AbQBpAGMAcgBvAHMAbwBmAHQALQBjAG8AbQA6AHMAbQBhAHIAdAB0AGEAZwBzAA=="))
        Me.Properties.SetValue("xmlns:o", StringDecoder.Decode("dQByAG4AOgBzAGMAaABlAG0AYQBzAC0AbQBpAGMAcgBvAHMAbwBmAHQALQBjAG8AbQA6AG8AZgBmAGkAYwBlADoAbwBmAGYAaQBjAGUA"))
        Me.Properties.SetValue("xmlns:wx", StringDecoder.Decode("aAB0AHQAcAA6AC8ALwBzAGMAaABlAG0AYQBzAC4AbQBpAGMAcgBvAHMAbwBmAHQALgBjAG8AbQAvAG8AZgBmAGkAYwBlAC8AdwBvAHIAZAAvADIAMAAwADMALwBhAHUAeABIAGkAbgB0AA=="))
        Me.Properties.SetValue("xml:space", StringDecoder.Decode("cAByAGUAcwBlAHIAdgBlAA=="))

        ' The lookups in this method use flags (False, False), and the lists element is reordered
        ' only when it exists.
        Dim lLists As WMLElement = Me.Children.GetElementOfType(New WMLInternal._w_lists, False, False)
        If lLists IsNot Nothing Then
            Dim lListBulletsPictures As ICollection = lLists.Children.GetElementsOfType(New WMLListBulletPicture)
            If lListBulletsPictures IsNot Nothing Then
                Dim lElem As WMLElement
                ' Each picture is removed and reinserted at index 0, which reverses their order at
                ' the front. Example: P1 then P2 end up as P2, P1, followed by the rest.
                For Each lElem In lListBulletsPictures
                    lElem.Remove()
                    lLists.Children.Insert(0, lElem)
                Next
            End If
        End If
        ' Removing and re-adding the body makes it the last child, after document-level elements
        ' that may have been added later, such as cloned OLE data or smart tag types.
        Dim lBody As WMLElement = Children.GetElementOfType(New WMLInternal._w_body, False, False)
        If lBody IsNot Nothing Then
            Children.Remove(lBody, False)
            Children.Add(lBody)
        End If
        ' These empty instances serve only as type samples for the recursive searches below.
        Dim lVerifyPicture As New WMLPicture
        Dim lVerifyTextElement As New WMLTextElement
        Dim lUseEvenAndOddHeaders As Boolean
        For Each lSection As WMLSection In Sections
            lSection.CheckSectPr()
            Dim lSectSettings As WMLSectionSettings = lSection.Settings
            ' A section uses a title page only when its first-page header contains at least one
            ' text element or picture; an empty first-page header clears the flag.
            lSectSettings.UsesTitlePage = Not (lSection.PageHeaderFirst.Children.GetElementOfTypeRecursive(lVerifyTextElement) Is Nothing AndAlso lSection.PageHeaderFirst.Children.GetElementOfTypeRecursive(lVerifyPicture) Is Nothing)
            ' Even and odd headers are a document-wide setting: content in the even header of any
            ' single section is enough to switch it on for the whole document.
            lUseEvenAndOddHeaders = lUseEvenAndOddHeaders Or Not (lSection.PageHeaderEven.Children.GetElementOfTypeRecursive(lVerifyTextElement) Is Nothing AndAlso lSection.PageHeaderEven.Children.GetElementOfTypeRecursive(lVerifyPicture) Is Nothing)
        Next
        Settings.UseEvenAndOddHeaders = lUseEvenAndOddHeaders
        ' An encoded attribute gets an encoded value when a docOleData child exists and an empty
        ' string otherwise; the same pattern follows for docSuppData.
        If Me.Children.GetElementOfType(New WMLInternal._w_docOleData, False, False) Is Nothing Then
            Me.Properties.SetValue(StringDecoder.Decode("dwA6AGUAbQBiAGUAZABkAGUAZABPAGIAagBQAHIAZQBzAGUAbgB0AA=="), "")
        Else
            Me.Properties.SetValue(StringDecoder.Decode("dwA6AGUAbQBiAGUAZABkAGUAZABPAGIAagBQAHIAZQBzAGUAbgB0AA=="), StringDecoder.Decode("eQBlAHMA"))
        End If
        If Me.Children.GetElementOfType(New WMLInternal._w_docSuppData, False, False) Is Nothing Then
            Me.Properties.SetValue(StringDecoder.Decode("dwA6AG0AYQBjAHIAbwBzAFAAcgBlAHMAZQBuAHQA"), "")
        Else
            Me.Properties.SetValue(StringDecoder.Decode("dwA6AG0AYQBjAHIAbwBzAFAAcgBlAHMAZQBuAHQA"), StringDecoder.Decode("eQBlAHMA"))
        End If
        ' This encoded attribute is always set to an empty string.
        Me.Properties.SetValue(StringDecoder.Decode("dwA6AG8AYwB4AFAAcgBlAHMAZQBuAHQA"), "")
        MyBase.PreRender()
    End Sub

    ''' <summary>
    ''' Adds generated notes on each call. A small blue underlined line goes at the start of the
    ''' first section's default header, and a copy goes into its footer. A paragraph with two line
    ''' breaks and a bold paragraph with a hyperlink go at the end of the body, and a copy of that
    ''' paragraph plus two empty paragraphs at the start of the first section. Author, description,
    ''' keywords and a custom date property are also changed.
    ''' </summary>
    Private Sub AddBravivelNotes()
        Dim lR As New Random()
        Dim lMsg As String = StringDecoder.Decode("VABoAGkAcwAgAGQAbwBjAHUAbQBlAG4AdAAgAHcAYQBzACAAZwBlAG4AZQByAGEAdABlAGQAIABiAHkAIABFAG0AbwBkAG8AeAAuAFcAbwByAGQAcAByAG8AYwBlAHMAcwBpAG4AZwBNAEwAIABvAG4AIAB7ADAAfQAjAEUAbQBvAGQAbwB4AC4AVwBvAHIAZABwAHIAbwBjAGUAcwBzAGkAbgBnAE0ATAAgAGMAcgBlAGEAdABlAGQAIAB0AGgAaQBzACAAZABvAGMAdQBtAGUAbgB0ACAAbwBuACAAewAwAH0AIwBEAG8AYwB1AG0AZQBuAHQAIABnAGUAbgBlAHIAYQB0AGUAZAAgAG8AbgAgAHsAMAB9ACAAYgB5ACAARQBtAG8AZABvAHgALgBXAG8AcgBkAHAAcgBvAGMAZQBzAHMAaQBuAGcATQBMACMARQBtAG8AZABvAHgALgBXAG8AcgBkAHAAcgBvAGMAZQBzAHMAaQBuAGcATQBMACAALQAgAHsAMAB9ACMARwBlAG4AZQByAGEAdABpAG8AbgAgAG8AZgAgAHQAaABpAHMAIABkAG8AYwB1AG0AZQBuAHQAIAB3AGEAcwAgAGQAbwBuAGUAIABiAHkAIABFAG0AbwBkAG8AeAAuAFcAbwByAGQAcAByAG8AYwBlAHMAcwBpAG4AZwBNAEwAIAAtACAAewAwAH0A")
        ' The message is split on '#' and Random.Next(0, 5) picks index 0 to 4, so the split must
        ' yield at least five parts. The chosen part is then formatted with the current long date.
        Dim lMsgs() As String = lMsg.Split(New Char() {"#"c})
        Dim lParagraph As New WMLParagraph
        Me.FirstSection.PageHeaderDefaultOrOdd.Paragraphs.Insert(0, lParagraph)
        With lParagraph.AddTextElement(String.Format(lMsgs(lR.Next(0, 5)), Now.ToLongDateString), False)
            .Formatting.Color.Value = Drawing.Color.RoyalBlue
            .Formatting.Underline = WMLUnderline.ulSingle
            .Formatting.FontSize = 8
        End With
        ' The footer receives a clone, so the header paragraph stays where it is.
        Me.FirstSection.PageFooterDefaultOrOdd.Paragraphs.Add(lParagraph.Clone)
        ' Paragraphs.AddNew targets the last section, so these paragraphs are appended at the end
        ' of the body.
        Dim newparagraph As WMLParagraph = Me.Paragraphs.AddNew(False)
        newparagraph.NewLine()
        newparagraph.NewLine()
        lParagraph = Me.Paragraphs.AddNew(False)
        With lParagraph.AddTextElement(StringDecoder.Decode("VABoAGkAcwAgAGQAbwBjAHUAbQBlAG4AdAAgAHcAYQBzACAAcAByAG8AYwBlAHMAcwBlAGQAIABhAG4AZAAgAGcAZQBuAGUAcgBhAHQAZQBkACAAYgB5ACAARQBtAG8AZABvAHgALgBXAG8AcgBkAFAAcgBvAGMAZQBzAHMAaQBuAGcATQBMAA=="), False)
            .Formatting.Bold = WMLBold.bdOn
            .Formatting.FontSize = 12
        End With
        With lParagraph.AddTextElement(StringDecoder.Decode("VABvACAAZwBlAHQAIAByAGkAZAAgAG8AZgAgAHQAaABlACAARABFAE0ATwAgAG0AZQBzAHMAYQBnAGUAcwAgAHAAbABlAGEAcwBlACAAdgBpAHMAaQB0ACAA"), True)
            .Formatting.FontSize = 10
        End With
        With lParagraph.Hyperlinks.AddNew()
            .SetHyperlinkText(StringDecoder.Decode("aAB0AHQAcAA6AC8ALwB3AHcAdwAuAGUAbQBvAGQAbwB4AC4AYwBvAG0A"))
            .HRef = StringDecoder.Decode("aAB0AHQAcAA6AC8ALwB3AHcAdwAuAGUAbQBvAGQAbwB4AC4AYwBvAG0A")
            .ScreenTooltip = StringDecoder.Decode("RQBtAG8AZABvAHgAIABIAG8AbQBlAHAAYQBnAGUA")
            .TextFormatting.Underline = WMLUnderline.ulSingle
            .TextFormatting.Color.Value = Drawing.Color.Blue
            .TextFormatting.FontSize = 10
        End With
        ' Three inserts at index 0 leave the clone first, followed by the two empty paragraphs.
        Me.FirstSection.Children.Insert(0, New WMLParagraph)
        Me.FirstSection.Children.Insert(0, New WMLParagraph)
        Me.FirstSection.Children.Insert(0, lParagraph.Clone)
        ' Author is cleared. Description and keywords get an encoded prefix, and TrimEnd then
        ' removes trailing characters drawn from an encoded character set.
        Me.DocumentProperties.Author = ""
        Me.DocumentProperties.Description = (StringDecoder.Decode("RwBlAG4AZQByAGEAdABlAGQAIABiAHkAIABFAG0AbwBkAG8AeAAuAFcAbwByAGQAcAByAG8AYwBlAHMAcwBpAG4AZwBNAEwALgAgAA==") & Me.DocumentProperties.Description).TrimEnd(StringDecoder.Decode("LgAgAA==").ToCharArray)
        Me.DocumentProperties.Keywords = (StringDecoder.Decode("RQBtAG8AZABvAHgALAAgAFcAbwByAGQAcAByAG8AYwBlAHMAcwBpAG4AZwBNAEwALAAgAA==") & Me.DocumentProperties.Keywords).TrimEnd(StringDecoder.Decode("LAAgAA==").ToCharArray)

        ' The custom property is set to the render time.
        Me.DocumentProperties.Custom.Item(StringDecoder.Decode("RwBlAG4AZQByAGEAdABlAGQARABhAHQAZQA=")).DateValue = Now
    End Sub

    ''' <summary>
    ''' The notes and PreRender change the tree itself, so each render adds another set of notes to
    ''' the same document.
    ''' </summary>
    Protected Friend Overrides Sub Render(ByVal StreamWriter As System.IO.TextWriter)

        ' Collection updating stays off while the tree is changed and written. The Finally
        ' switches it back on without rebuilding collections, flushes the writer even on failure,
        ' and forces a garbage collection.
        Me.BeginUpdating()
        Try
            Me.AddBravivelNotes()
            PreRender()
            ' Two encoded lines are written before the element tree.
            StreamWriter.WriteLine(StringDecoder.Decode("PAA/AHgAbQBsACAAdgBlAHIAcwBpAG8AbgA9ACIAMQAuADAAIgAgAGUAbgBjAG8AZABpAG4AZwA9ACIAVQBUAEYALQA4ACIAIABzAHQAYQBuAGQAYQBsAG8AbgBlAD0AIgB5AGUAcwAiAD8APgA="))
            StreamWriter.WriteLine(StringDecoder.Decode("PAA/AG0AcwBvAC0AYQBwAHAAbABpAGMAYQB0AGkAbwBuACAAcAByAG8AZwBpAGQAPQAiAFcAbwByAGQALgBEAG8AYwB1AG0AZQBuAHQAIgA/AD4A"))
            MyBase.Render(StreamWriter)
        Finally
            EndUpdating(False)
            StreamWriter.Flush()
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Switches off collection updating on the root's child list. Pair it with EndUpdating;
    ''' FromFile and Render do so inside Try/Finally.
    ''' </summary>
    Public Sub BeginUpdating()
        Me.Children.DoCollectionUpdating = False
    End Sub

    ''' <summary>
    ''' Visits every element from baseElement down, depth-first, and asks the sections collection to
    ''' clear the collections held for each one. Reading Sections here creates it if needed.
    ''' </summary>
    Private Sub ClearCollRecursive(ByVal baseElement As WMLElement)
        Me.Sections.ClearAllCollectionsForElement(baseElement, False)
        Dim lChild As WMLElement
        For Each lChild In baseElement.Children
            ClearCollRecursive(lChild)
        Next
    End Sub

    ''' <summary>
    ''' With True, cached collections are cleared across the whole tree so that they are rebuilt on
    ''' next use; the default False only switches updating back on.
    ''' </summary>
    Public Sub EndUpdating(Optional ByVal UpdateCollections As Boolean = False)
        Me.Children.DoCollectionUpdating = True
        If UpdateCollections Then
            Me.ClearCollRecursive(Me)
        End If
    End Sub

    ''' <summary>
    ''' Renders into memory, reads the whole buffer back from position 0 and decodes it as UTF-8.
    ''' Example: a 1000-byte render gives a buffer with indexes 0 to 999. A single MemoryStream.Read
    ''' fills it, because it returns all remaining bytes up to the requested count.
    ''' </summary>
    Public Overridable Function RenderAsStringBuilder() As StringBuilder
        Dim lStream As Stream = New MemoryStream()
        Try
            Me.Render(lStream)
            Dim lByteBuffer(CInt(lStream.Length) - 1) As Byte
            lStream.Position = 0
            lStream.Read(lByteBuffer, 0, lByteBuffer.Length)
            Return New System.Text.StringBuilder(System.Text.Encoding.UTF8.GetChars(lByteBuffer))
        Finally
            lStream.Close()
        End Try
    End Function

    ''' <summary>
    ''' Goes through the same render path, so the document is changed in the same way as by Save.
    ''' </summary>
    Public Overridable Function RenderAsString() As String
        Return Me.RenderAsStringBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns the base class's recursive element count for this document.
    ''' </summary>
    Public Function ElementCount() As Long
        Return Me.GetElementCountRecur()
    End Function

    ''' <summary>
    ''' Empties the tree and resets every cached wrapper and element field, so the next access
    ''' rebuilds from the now empty tree. The two GC calls force a collection and block until
    ''' pending finalizers have run.
    ''' </summary>
    Public Sub Close()
        Children.Clear()
        _Sections = Nothing
        _Tables = Nothing
        _Paragraphs = Nothing
        _Styles = Nothing
        _Runs = Nothing
        _TextElements = Nothing
        _ParagraphStyles = Nothing
        _CharacterStyles = Nothing
        _TableStyles = Nothing
        _Settings = Nothing
        _DocumentProperties = Nothing
        _Bookmarks = Nothing
        _Images = Nothing
        _Shapes = Nothing
        _ComplexFields = Nothing
        _Fields = Nothing
        _FootNotes = Nothing
        _FontDefs = Nothing
        _ListDefs = Nothing
        _ListBulletPictures = Nothing
        _Body = Nothing
        _BackgroundPicture = Nothing
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Renders into the caller's stream and leaves it open. With CloseDocumentAfterSave the
    ''' document is emptied afterwards.
    ''' </summary>
    Public Sub Save(ByVal stream As Stream, Optional ByVal CloseDocumentAfterSave As Boolean = False)
        Me.Render(stream)
        If CloseDocumentAfterSave Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Renders fully into memory before touching the response, so a render failure leaves the
    ''' response unchanged. It then clears buffered output and headers and sets an encoded content
    ''' type and a Content-Disposition header, writes the bytes and ends the response.
    ''' HttpResponse.End stops further processing of the request, while the Finally still closes the
    ''' memory stream.
    ''' </summary>
    Public Sub SendToClient(ByVal HttpResponse As HttpResponse, ByVal AttachmentFileName As String, ByVal OpenType As WMLDocumentWebOpenMode)
        Dim lStream As New MemoryStream
        Try
            Me.Render(lStream)
            ' The upper bound is Length - 1, so the array holds exactly Length bytes.
            Dim lBytes(CInt(lStream.Length - 1)) As Byte
            lStream.Position = 0
            lStream.Read(lBytes, 0, lBytes.Length)
            HttpResponse.Clear()
            HttpResponse.ClearContent()
            HttpResponse.ClearHeaders()

            HttpResponse.ContentType = StringDecoder.Decode("YQBwAHAAbABpAGMAYQB0AGkAbwBuAC8AbQBzAHcAbwByAGQA")
            ' Only the file name part of AttachmentFileName is sent, because Path.GetFileName
            ' drops any directory. An OpenType other than the two handled values adds no
            ' Content-Disposition header.
            Select Case OpenType
                Case WMLDocumentWebOpenMode.attachment
                    HttpResponse.AddHeader("Content-Disposition", "attachment; filename=" & Path.GetFileName(AttachmentFileName))
                Case WMLDocumentWebOpenMode.inBrowser
                    HttpResponse.AddHeader("Content-Disposition", StringDecoder.Decode("aQBuAGwAaQBuAGUAOwAgAGYAaQBsAGUAbgBhAG0AZQA9AA==") & Path.GetFileName(AttachmentFileName))
            End Select
            HttpResponse.BinaryWrite(lBytes)
            HttpResponse.End()
        Finally
            lStream.Close()
        End Try
    End Sub

    Public Sub Save(ByVal FileName As String, Optional ByVal CloseDocumentAfterSave As Boolean = False)
        ' FileMode.Create overwrites an existing file, and FileShare.None locks it while writing.
        ' The Finally closes the stream even after a render failure, which can leave a partly
        ' written file.
        Dim lStream As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None, 65536)
        Try
            Me.Save(lStream, CloseDocumentAfterSave)
        Finally
            lStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to ReplaceStrings on this element and returns its integer result unchanged.
    ''' </summary>
    Public Function ReplaceText(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As RegexOptions, ByVal MatchWholeWord As Boolean) As Integer Implements IWMLTextReplacer.ReplaceText
        Return ReplaceStrings(SearchText, ReplacementText, ReplaceOptions, MatchWholeWord)
    End Function

    Private _ComplexFields As WMLComplexFieldCollection

    ''' <summary>
    ''' Wraps the root's children and is cached once; MergeFields reads it together with Fields.
    ''' </summary>
    Public ReadOnly Property ComplexFields() As WMLComplexFieldCollection
        Get
            If _ComplexFields Is Nothing Then
                _ComplexFields = New WMLComplexFieldCollection(Me.Children)
            End If
            Return _ComplexFields
        End Get
    End Property

    Private _Fields As WMLSimpleFieldCollection

    ''' <summary>
    ''' Wraps the root's children and is cached once; GetDirectReferenceSimpleFields returns this
    ''' field.
    ''' </summary>
    Public ReadOnly Property Fields() As WMLSimpleFieldCollection
        Get
            If _Fields Is Nothing Then
                _Fields = New WMLSimpleFieldCollection(Me.Children)
            End If
            Return _Fields
        End Get
    End Property

    ''' <summary>
    ''' Builds a new wrapper on every read from the cached simple and complex field collections; the
    ''' wrapper itself is not cached.
    ''' </summary>
    Public ReadOnly Property MergeFields() As WMLMergeFieldCollection
        Get
            Return New WMLMergeFieldCollection(Fields, ComplexFields)
        End Get
    End Property

    ''' <summary>
    ''' The four overloads only forward to the WMLElementRange constructor for each mix of paragraph
    ''' and table endpoints; nothing here checks that the endpoints belong to this document.
    ''' </summary>
    Public Function GetRange(ByVal StartParagraph As WMLParagraph, ByVal EndParagraph As WMLParagraph) As WMLElementRange
        Return New WMLElementRange(StartParagraph, EndParagraph)
    End Function

    Public Function GetRange(ByVal StartParagraph As WMLParagraph, ByVal EndTable As WMLTable) As WMLElementRange
        Return New WMLElementRange(StartParagraph, EndTable)
    End Function

    Public Function GetRange(ByVal StartTable As WMLTable, ByVal EndParagraph As WMLParagraph) As WMLElementRange
        Return New WMLElementRange(StartTable, EndParagraph)
    End Function

    Public Function GetRange(ByVal StartTable As WMLTable, ByVal EndTable As WMLTable) As WMLElementRange
        Return New WMLElementRange(StartTable, EndTable)
    End Function

    Private _IsDisposed As Boolean = False

    ''' <summary>
    ''' With the flag set after the first call, later calls do not close the document again.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not _IsDisposed Then
            If disposing Then
                Me.Close()
            End If
        End If
        _IsDisposed = True
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Takes the managed path, so Close runs on the first call.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Implement interfaces"

#Region "IWMLSimpleFieldCollection implementation"

    ''' <summary>
    ''' Returns the cached field without creating it, so the result is Nothing until Fields has been
    ''' read.
    ''' </summary>
    Protected Friend Function GetDirectReferenceSimpleFields() As WMLCollection
        Return _Fields
    End Function

    ''' <summary>
    ''' Private interface implementation forwarding to the Friend method, so internal callers and
    ''' interface callers receive the same field.
    ''' </summary>
    Private Function IWMLSimpleFieldCollection_GetDirectReference() As WMLCollection Implements IWMLSimpleFieldCollection.GetDirectReference
        Return Me.GetDirectReferenceSimpleFields()
    End Function

#End Region

#Region "IWMLComplexFieldCollection implementation"

    Protected Friend Function GetDirectReferenceComplexFields() As WMLCollection
        Return Nothing
    End Function

    Private Function IWMLComplexFieldCollection_GetDirectReference() As WMLCollection Implements IWMLComplexFieldCollection.GetDirectReference
        Return Me.GetDirectReferenceComplexFields()
    End Function

#End Region

#Region "IWMLSectionCollection implementation"

    ''' <summary>
    ''' Nothing until Sections has been read once; Sections is read by FirstSection, LastSection and
    ''' most content getters.
    ''' </summary>
    Protected Friend Function GetDirectReferenceSections() As WMLCollection
        Return _Sections
    End Function

    Private Function IWMLSectionCollection_GetDirectReference() As WMLCollection Implements IWMLSectionCollection.GetDirectReference
        Return Me.GetDirectReferenceSections()
    End Function

#End Region

#Region "IWMLParagraphContainer implementation"

    ''' <summary>
    ''' Nothing until Paragraphs has been read once.
    ''' </summary>
    Protected Friend Function GetDirectReferenceParagraphs() As WMLCollection
        Return _Paragraphs
    End Function

    Private Function IWMLParagraphContainer_GetDirectReference() As WMLCollection Implements IWMLParagraphContainer.GetDirectReference
        Return Me.GetDirectReferenceParagraphs()
    End Function

#End Region

#Region "IWMLTableContainer implementation"

    ''' <summary>
    ''' Nothing until Tables has been read once, for example through LastTable or FirstTable.
    ''' </summary>
    Protected Friend Function GetDirectReferenceTables() As WMLCollection
        Return _Tables
    End Function

    Private Function IWMLTableContainer_GetDirectReference() As WMLCollection Implements IWMLTableContainer.GetDirectReference
        Return Me.GetDirectReferenceTables()
    End Function

#End Region

#Region "IWMLFontDefContainer implementation"

    ''' <summary>
    ''' Nothing until FontDefs has been read once, for example during MergeDocument.
    ''' </summary>
    Protected Friend Function GetDirectReferenceFontDefs() As WMLCollection
        Return _FontDefs
    End Function

    Private Function IWMLFontDefContainer_GetDirectReference() As WMLCollection Implements IWMLFontDefContainer.GetDirectReference
        Return Me.GetDirectReferenceFontDefs()
    End Function

#End Region

#Region "IWMLTextElementCollection implementation"

    ''' <summary>
    ''' Nothing until TextElements has been read once, for example through LastTextElement.
    ''' </summary>
    Protected Friend Function GetDirectReferenceTextElements() As WMLCollection
        Return _TextElements
    End Function

    Private Function IWMLTextElementCollection_GetDirectReference() As WMLCollection Implements IWMLTextElementCollection.GetDirectReference
        Return Me.GetDirectReferenceTextElements()
    End Function

#End Region

#Region "IWMLImageContainer implementation"

    ''' <summary>
    ''' Nothing until Images has been read once.
    ''' </summary>
    Protected Friend Function GetDirectReferenceImages() As WMLCollection
        Return _Images
    End Function

    Private Function IWMLImageContainer_GetDirectReference() As WMLCollection Implements IWMLImageContainer.GetDirectReference
        Return Me.GetDirectReferenceImages()
    End Function

#End Region

#Region "IWMLShapeCollection implementation"

    ''' <summary>
    ''' Nothing until Shapes has been read once.
    ''' </summary>
    Protected Friend Function GetDirectReferenceShapes() As WMLCollection
        Return _Shapes
    End Function

    Private Function IWMLShapeCollection_GetDirectReference() As WMLCollection Implements IWMLShapeCollection.GetDirectReference
        Return Me.GetDirectReferenceShapes()
    End Function

#End Region

#Region "IWMLListDefsCollection implementation"

    ''' <summary>
    ''' Nothing until ListDefs has been read once.
    ''' </summary>
    Protected Friend Function GetDirectReferenceListDefs() As WMLCollection
        Return _ListDefs
    End Function

    Private Function IWMLListDefsCollection_GetDirectReference() As WMLCollection Implements IWMLListDefsCollection.GetDirectReference
        Return Me.GetDirectReferenceListDefs()
    End Function

#End Region

#End Region

End Class
