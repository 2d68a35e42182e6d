' Exposes a three-level store of map books, their sections and each section's layout templates,
' all held in the shared BookCollection module, as a COM class. Most lookups first check the key
' with ExistsInCollection and return 0, an empty string or Nothing when it is unknown, then pass
' through to BookCollection. The Add methods check Common_Functions.LicenseLevel, build a unique
' key from the parent key plus a padded counter, pick a unique display name, and store the item
' with its property set. Adding a template also records per-template UI settings in the section's
' property set, and the first template added becomes the section's MasterTemplate.
' ActivateTemplate and UpdateTemplate move layouts between the running ArcMap document and the
' store. Option Compare Text makes every string comparison here case-insensitive, including key
' and name lookups.
Option Compare Text
Option Explicit On
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' ComClass and ProgId register this class for COM clients, using the three GUID constants declared
''' below as its class, interface and event interface identities.
''' </summary>
<ComClass(FENDEVEXBookLayoutManager.ClassId, FENDEVEXBookLayoutManager.InterfaceId, FENDEVEXBookLayoutManager.EventsId), _
 System.Runtime.InteropServices.ProgId("WelreZa.FENDEVEXBookLayoutManager")> _
Public Class FENDEVEXBookLayoutManager
    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    End Sub
#End Region

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the class's COM identity; changing any of them makes earlier registrations
    ''' and clients that bound to them stop resolving this class.
    ''' </summary>
    Public Const ClassId As String = "F3150447-98FB-4752-89EF-D7B57148FB0C"
    Public Const InterfaceId As String = "F88905EE-8133-4EE8-BB0A-7F63C37EDFA6"
    Public Const EventsId As String = "CC9293E8-41DB-4FB4-8513-00A18CEB4F59"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Starts at 1, so MoveUp=1, MoveDown=2, MoveTop=3, MoveBottom=4; the value is handed unchanged
    ''' to the BookCollection Change*Position routines.
    ''' </summary>
    Public Enum FENDEVEX_Move
        MoveUp = 1
        MoveDown
        MoveTop
        MoveBottom
    End Enum
    ''' <summary>
    ''' Properties declared without an As clause return Object, so callers get the count late-bound
    ''' rather than as a typed Integer.
    ''' </summary>
    Public ReadOnly Property AllTemplateCount()
        Get
            Return BookCollection.CountAllLayouts
        End Get
    End Property
    Public ReadOnly Property AllTemplateKeys() As Collection
        Get
            Return BookCollection.GetAllLayoutKeys()
        End Get
    End Property
    Public ReadOnly Property TemplateCount(ByVal SectionKey As String)
        Get
            Return BookCollection.CountLayouts(SectionKey)
        End Get
    End Property
    Public ReadOnly Property SectionCount(ByVal BookKey As String)
        Get
            Return BookCollection.CountSections(BookKey)
        End Get
    End Property
    Public ReadOnly Property BookCount()
        Get
            Return BookCollection.CountBooks
        End Get
    End Property
    ''' <summary>
    ''' Unknown template keys yield 0 rather than an error; the check scans every layout key in
    ''' every section on each call.
    ''' </summary>
    Public ReadOnly Property TemplatePageCount(ByVal TemplateKey As String)
        Get
            If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) = False Then Return 0
            Return BookCollection.CountTemplatePages(TemplateKey)
        End Get
    End Property
    Public ReadOnly Property TemplateDefaultPage(ByVal Key As String)
        Get
            If ExistsInCollection(BookCollection.GetAllLayoutKeys, Key) = False Then Return 0
            Return BookCollection.GetTemplateDefaultPage(Key)
        End Get
    End Property
    ''' <summary>
    ''' Unlike SectionPageTemplateKeys, an unknown key returns Nothing rather than an empty
    ''' collection, so callers must test for Nothing before iterating.
    ''' </summary>
    Public ReadOnly Property PartialTemplatePageNames(ByVal Key As String, ByVal MaxPageNumber As Integer) As Collection
        Get
            If ExistsInCollection(BookCollection.GetAllLayoutKeys, Key) = False Then Return Nothing
            Return BookCollection.GetTemplatePageNames(Key, MaxPageNumber)
        End Get
    End Property
    Public ReadOnly Property SectionPageCount(ByVal SectionKey As String)
        Get
            If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) = False Then Return 0
            Return BookCollection.CountSectionPages(SectionKey)
        End Get
    End Property
    Public ReadOnly Property BookPageCount(ByVal BookKey As String)
        Get
            If ExistsInCollection(BookCollection.GetBookKeys, BookKey) = False Then Return 0
            Return BookCollection.CountBookPages(BookKey)
        End Get
    End Property
    ''' <summary>
    ''' Walks the parent book's sections in stored order, keeping a running start number, until it
    ''' reaches the requested section. A section with ContinuePageNumbers False resets the running
    ''' value to its NewPageNumber; every earlier section then adds its page count. Example: A (3
    ''' pages, continue), B (5 pages, restart at 10), target C (continue): start 1, after A 4, B
    ''' resets to 10 then adds 5 to give 15, C exits and 15 is returned. If C itself restarted at
    ''' 20, the reset happens before Exit For, so 20 is returned.
    ''' </summary>
    Public ReadOnly Property SectionStartingPageNumber(ByVal SectionKey As String)
        Get
            Dim i As Integer
            Dim bContinue As Boolean
            Dim PageNumber As Integer
            Dim SectionCount As Integer
            Dim SectionKeys As Collection
            Dim SectionProperties As IPropertySet
            Dim BookKey As String
            Dim aSectionKey As String

            If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) = False Then Return 0

            BookKey = BookCollection.GetParentBookKey(SectionKey)
            SectionKeys = BookCollection.GetSectionKeys(BookKey)
            SectionStartingPageNumber = 1
            PageNumber = 1
            For i = 1 To SectionKeys.Count
                aSectionKey = SectionKeys(i)
                SectionProperties = Me.SectionProperties(aSectionKey)
                bContinue = SectionProperties.GetProperty("ContinuePageNumbers")
                ' NewPageNumber is read for every section but only used when that section does not
                ' continue numbering.
                PageNumber = SectionProperties.GetProperty("NewPageNumber")
                If bContinue = False Then
                    'If continous page numbers is not checked then continue counting from new number
                    SectionStartingPageNumber = PageNumber
                End If
                ' The target's own pages are never added, because the result is the number its
                ' first page receives.
                If aSectionKey <> SectionKey Then
                    'If context isnt equal we need to count the pages of this section
                    SectionCount = BookCollection.CountSectionPages(aSectionKey)
                    SectionStartingPageNumber = SectionStartingPageNumber + SectionCount
                Else
                    Exit For
                End If
                'Loop all sections and stop when reached current section to get starting page number
            Next i
            Return SectionStartingPageNumber
        End Get
    End Property
    ''' <summary>
    ''' These key and name pass-throughs do no existence check, so what an unknown key produces is
    ''' decided by BookCollection.
    ''' </summary>
    Public ReadOnly Property BookKeys() As Collection
        Get
            Return BookCollection.GetBookKeys()
        End Get
    End Property
    Public ReadOnly Property SectionKeys(ByVal BookKey As String) As Collection
        Get
            Return BookCollection.GetSectionKeys(BookKey)
        End Get
    End Property
    Public ReadOnly Property TemplateKeys(ByVal SectionKey As String) As Collection
        Get
            Return BookCollection.GetLayoutKeys(SectionKey)
        End Get
    End Property
    Public ReadOnly Property TemplateNames(ByVal SectionKey As String) As Collection
        Get
            Return BookCollection.GetLayoutNames(SectionKey)
        End Get
    End Property
    Public ReadOnly Property SectionNames(ByVal BookKey As String) As Collection
        Get
            Return BookCollection.GetSectionNames(BookKey)
        End Get
    End Property
    Public ReadOnly Property BookNames() As Collection
        Get
            Return BookCollection.GetBookNames()
        End Get
    End Property
    Public ReadOnly Property ParentSectionKey(ByVal TemplateKey As String) As String
        Get
            Return BookCollection.GetParentSectionKey(TemplateKey)
        End Get
    End Property
    Public ReadOnly Property ParentBookKey(ByVal SectionKey As String) As String
        Get
            Return BookCollection.GetParentBookKey(SectionKey)
        End Get
    End Property
    ''' <summary>
    ''' Lookups return an empty string for unknown keys, so an empty result cannot tell a missing
    ''' item from an item with an empty name.
    ''' </summary>
    Public ReadOnly Property TemplateName(ByVal TemplateKey As String) As String
        Get
            If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) = False Then Return ""
            Return BookCollection.GetAllLayoutNames(TemplateKey)
        End Get
    End Property
    Public ReadOnly Property SectionName(ByVal SectionKey As String) As String
        Get
            If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) = False Then Return ""
            Return BookCollection.GetAllSectionNames(SectionKey)
        End Get
    End Property
    Public ReadOnly Property SectionProperties(ByVal SectionKey As String) As IPropertySet
        Get
            If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) = False Then Return Nothing
            Return BookCollection.GetAllSectionProperties(SectionKey)
        End Get
    End Property
    Public ReadOnly Property BookName(ByVal BookKey As String) As String
        Get
            If ExistsInCollection(BookCollection.GetBookKeys, BookKey) = False Then Return ""
            Return BookCollection.GetBookNames(BookKey)
        End Get
    End Property
    Public ReadOnly Property Template(ByVal TemplateKey As String) As IPageLayout
        Get
            If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) = False Then Return Nothing
            Return BookCollection.GetLayouts(TemplateKey)
        End Get
    End Property
    ''' <summary>
    ''' A Nothing result is replaced with an empty Collection so callers can loop over it without a
    ''' null check.
    ''' </summary>
    Public ReadOnly Property SectionPageTemplateKeys(ByVal SectionKey As String) As Collection
        Get
            Dim RtnValue As Collection
            RtnValue = BookCollection.GetSectionPageTemplates(SectionKey)
            If RtnValue Is Nothing Then RtnValue = New Collection
            Return RtnValue
        End Get
    End Property
    Public Sub SetTemplateDefaultPage(ByRef Key As String, ByRef PageNumber As Integer)
        If ExistsInCollection(BookCollection.GetAllLayoutKeys, Key) = False Then Exit Sub
        BookCollection.ChangeTemplateDefaultPage(Key, PageNumber)
    End Sub

    ''' <summary>
    ''' The running application is reached through the esriFramework.AppRef singleton. The stored
    ''' layout for the key becomes the document's page layout. An unknown key leaves the document's
    ''' layout unchanged.
    ''' </summary>
    Public Sub ActivateTemplate(ByVal TemplateKey As String)
        Dim Template As IPageLayout
        Dim pApplication As IApplication
        Dim pMxDocument As IMxDocument

        pApplication = CreateObject("esriFramework.AppRef")

        If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) = False Then Exit Sub

        pMxDocument = pApplication.Document
        Template = BookCollection.GetLayouts(TemplateKey)

        pMxDocument.PageLayout = Template
    End Sub
    ''' <summary>
    ''' The document's current page layout is copied with IObjectCopy before it is stored, so later
    ''' edits in the live document do not reach the stored template. An unknown key is silently
    ''' ignored.
    ''' </summary>
    Public Sub UpdateTemplate(ByVal TemplateKey As String)
        Dim PageLayout As IPageLayout
        Dim pApplication As IApplication
        Dim pMxDocument As IMxDocument
        Dim pObjectCopy As IObjectCopy

        pApplication = CreateObject("esriFramework.AppRef")

        pMxDocument = pApplication.Document

        If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) Then
            pObjectCopy = New ObjectCopyClass
            PageLayout = pObjectCopy.Copy(pMxDocument.PageLayout)
            BookCollection.UpdateLayout(TemplateKey, PageLayout)
        End If

    End Sub
    Public Sub UpdateSectionProperties(ByVal SectionKey As String, ByRef SectionProperties As IPropertySet)
        If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) Then
            BookCollection.ChangeSectionProperties(SectionKey, SectionProperties)
        End If
    End Sub
    Public Sub UpdateBookProperties(ByVal BookKey As String, ByRef BookProperties As IPropertySet)
        If ExistsInCollection(BookCollection.GetBookKeys, BookKey) = True Then
            BookCollection.ChangeBookProperties(BookKey, BookProperties)
        End If
    End Sub
    ''' <summary>
    ''' Adds a caller-supplied layout to a section. License level below 2 exits silently. Below 3, a
    ''' section may hold only one template: when one already exists, the user is told and nothing is
    ''' added.
    ''' </summary>
    Public Sub AddTemplate(ByVal SectionKey As String, ByRef PageLayout As IPageLayout, ByRef Name As String)
        Dim Key As String
        Dim NewItemName As String
        Dim TemplateCount As Integer
        Dim appNew As IApplication
        Dim Templates As Collection
        Dim pTemplates As ITemplates
        Dim MasterTemplate As String
        Dim UIProperties As IPropertySet
        Dim SectionProperties As IPropertySet
        Dim pLicenseInitialized As Boolean

        pLicenseInitialized = False
        If Common_Functions.LicenseLevel(pLicenseInitialized) < 2 Then Exit Sub

        appNew = CreateObject("esriFramework.AppRef")

        ' The key is formed from the section key, so each template key begins with the key of the
        ' section it was added to.
        Key = MakeLayoutKey(SectionKey)
        Templates = BookCollection.GetLayoutNames(SectionKey)

        pLicenseInitialized = False
        If Common_Functions.LicenseLevel(pLicenseInitialized) < 3 And Templates.Count > 0 Then
            MsgBox("A Pro license is required to add multiple templates to a section!" & vbNewLine & vbNewLine & _
            "Please remove existing template before adding new template." _
            , MsgBoxStyle.Critical, "Can't Add Template!")
            Exit Sub
        End If

        ' A clashing name becomes "Copy of Name", then "Copy (2) of Name" and so on, checked only
        ' against this section's template names.
        If ExistsInCollection(Templates, Name) = True Then
            NewItemName = MakeName(Name, Templates)
        Else
            NewItemName = Name
        End If

        pTemplates = appNew.Templates
        MasterTemplate = ""
        ' The master template path is taken from the entry at index 1 only when the application
        ' reports exactly three templates; otherwise an empty string is stored.
        If pTemplates.Count = 3 Then
            MasterTemplate = pTemplates(1)
        End If

        BookCollection.AddLayout(Key, NewItemName, PageLayout, MasterTemplate)

        ' The count is read after AddLayout, so it already includes the new template; a count of 1
        ' means this is the section's first template.
        TemplateCount = Me.TemplateCount(SectionKey)

        SectionProperties = Me.SectionProperties(SectionKey)
        ' Default UI settings for the new template are stored in the section's property set under
        ' the template key itself, so template keys sit beside section-level names such as
        ' ContinuePageNumbers and MasterTemplate.
        UIProperties = New PropertySetClass
        UIProperties.SetProperty("Method", "Add")
        UIProperties.SetProperty("AddMethod", "AddToEnd")
        UIProperties.SetProperty("AddPageNumber", 1)
        UIProperties.SetProperty("SubstituteMethod", "SubstituteAlternating")
        UIProperties.SetProperty("SubstitutePageList", 1)

        ' Both branches store the UI settings; only the first template in a section also becomes
        ' MasterTemplate, so later additions leave the existing master in place.
        If TemplateCount <= 1 Then
            SectionProperties.SetProperty("MasterTemplate", Key)
            SectionProperties.SetProperty(Key, UIProperties)
        Else
            SectionProperties.SetProperty(Key, UIProperties)
        End If
    End Sub
    ''' <summary>
    ''' Returns an independent IObjectCopy duplicate of the stored layout, so the caller can change
    ''' it without altering the stored template. An unknown key raises error vbObjectError + 513
    ''' instead of returning Nothing.
    ''' </summary>
    Public Function CopyTemplate(ByVal LayoutKey As String) As IPageLayout
        Dim appNew As IApplication
        Dim Layouts As Collection

        If ExistsInCollection(BookCollection.GetAllLayoutKeys, LayoutKey) = False Then
            Err.Raise(vbObjectError + 513, "FENDEVEXBookLayoutManager.Copy", "Key does not exist in Layout Collection")
        End If

        appNew = CreateObject("esriFramework.AppRef")

        ' GetLayouts with no argument returns the whole layout collection, indexed here by the
        ' string key.
        Layouts = BookCollection.GetLayouts

        Dim pObjectCopy As IObjectCopy
        pObjectCopy = New ObjectCopyClass
        CopyTemplate = pObjectCopy.Copy(Layouts(LayoutKey))

    End Function
    ''' <summary>
    ''' Same license rules, key generation and section bookkeeping as AddTemplate, but builds a
    ''' blank template from the active document. The default name is "Template 1", or the first free
    ''' "Template N" in the section.
    ''' </summary>
    Public Sub AddNewTemplate(ByVal SectionKey As String)
        Dim TemplateCount As Integer
        Dim appNew As IApplication
        Dim Templates As Collection
        Dim pTemplates As ITemplates
        Dim UIProperties As IPropertySet
        Dim SectionProperties As IPropertySet
        Dim Key As String
        Dim NewLayout As IPageLayout
        Dim MasterTemplate As String
        Dim pLicenseInitialized As Boolean
        Dim NewName As String
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pActiveView As IActiveView
        Dim pMxApp As IMxApplication
        Dim pMxDoc As IMxDocument
        Dim pObjectCopy As IObjectCopy

        pLicenseInitialized = False
        If Common_Functions.LicenseLevel(pLicenseInitialized) < 2 Then Exit Sub

        appNew = CreateObject("esriFramework.AppRef")

        Key = MakeLayoutKey(SectionKey)
        NewName = "Template 1"
        Templates = BookCollection.GetLayoutNames(SectionKey)

        pLicenseInitialized = False
        If Common_Functions.LicenseLevel(pLicenseInitialized) < 3 And Templates.Count > 0 Then
            MsgBox("A Pro license is required to add multiple templates to a section!" & vbNewLine & vbNewLine & _
            "Please remove existing template before adding new template." _
            , MsgBoxStyle.Critical, "Can't Add Template!")
            Exit Sub
        End If

        If ExistsInCollection(Templates, NewName) Then
            NewName = MakeNewName("Template", Templates)
        End If

        pMxDoc = appNew.Document
        pObjectCopy = New ObjectCopyClass
        ' The document's page layout is copied first so the steps below change only the new
        ' template, not the open document.
        NewLayout = pObjectCopy.Copy(pMxDoc.PageLayout)

        ' The same layout object is reached through IActiveView and IGraphicsContainer. It takes
        ' the application's current printer, is zoomed to the whole page, and has every graphic
        ' element removed, keeping page setup but no content.
        pActiveView = NewLayout
        pMxApp = appNew
        pActiveView.PrinterChanged(pMxApp.Printer)
        NewLayout.ZoomToWhole()
        pGraphicsContainer = NewLayout
        pGraphicsContainer.DeleteAllElements()

        pTemplates = appNew.Templates
        MasterTemplate = ""
        If pTemplates.Count = 3 Then
            MasterTemplate = pTemplates(1)
        End If

        BookCollection.AddLayout(Key, NewName, NewLayout, MasterTemplate)

        TemplateCount = Me.TemplateCount(SectionKey)

        SectionProperties = Me.SectionProperties(SectionKey)
        UIProperties = New PropertySetClass
        UIProperties.SetProperty("Method", "Add")
        UIProperties.SetProperty("AddMethod", "AddToEnd")
        UIProperties.SetProperty("AddPageNumber", 1)
        UIProperties.SetProperty("SubstituteMethod", "SubstituteAlternating")
        UIProperties.SetProperty("SubstitutePageList", 1)

        If TemplateCount <= 1 Then
            SectionProperties.SetProperty("MasterTemplate", Key)
            SectionProperties.SetProperty(Key, UIProperties)
        Else
            SectionProperties.SetProperty(Key, UIProperties)
        End If
    End Sub
    ''' <summary>
    ''' Creates a section under the book. The default name is "Section 1", or the first free
    ''' "Section N" among this book's sections only. New sections continue page numbering, carry
    ''' NewPageNumber 1 for a later restart, have no master template, and have Version 1.
    ''' </summary>
    Public Sub AddNewSection(ByVal BookKey As String)
        Dim SectionKey As String
        Dim SectionName As String
        Dim SectionNames As Collection
        Dim SectionProperties As IPropertySet
        Dim bContinue As Boolean
        Dim pageNumber As Integer
        Dim pLicenseInitialized As Boolean

        pLicenseInitialized = False
        If Common_Functions.LicenseLevel(pLicenseInitialized) < 2 Then Exit Sub

        SectionKey = MakeSectionKey(BookKey)
        SectionName = "Section 1"
        SectionNames = BookCollection.GetSectionNames(BookKey)

        If ExistsInCollection(SectionNames, SectionName) = True Then
            SectionName = MakeNewName("Section", SectionNames)
        End If

        SectionProperties = New PropertySetClass
        bContinue = True
        pageNumber = 1
        SectionProperties.SetProperty("ContinuePageNumbers", bContinue)
        SectionProperties.SetProperty("NewPageNumber", pageNumber)
        SectionProperties.SetProperty("MasterTemplate", "")
        SectionProperties.SetProperty("Version", 1)

        BookCollection.AddSection(SectionKey, SectionName, SectionProperties)
    End Sub
    ''' <summary>
    ''' Creates a book named "Map Book 1", or the first free "Map Book N", with an empty property
    ''' set.
    ''' </summary>
    Public Sub AddNewBook()
        Dim BookKey As String
        Dim BookName As String
        Dim BookNames As Collection
        Dim BookProperties As IPropertySet
        Dim pLicenseInitialized As Boolean

        pLicenseInitialized = False
        If Common_Functions.LicenseLevel(pLicenseInitialized) < 2 Then Exit Sub

        BookKey = MakeBookKey()
        BookName = "Map Book 1"
        BookNames = BookCollection.GetBookNames()

        If ExistsInCollection(BookNames, BookName) = True Then
            BookName = MakeNewName("Map Book", BookNames)
        End If

        BookProperties = New PropertySetClass
        BookCollection.AddBook(BookKey, BookName, BookProperties)

    End Sub
    ''' <summary>
    ''' Appends "Template" and a counter padded to four digits to the section key, then counts up
    ''' until the key is unused among all layout keys in every section. Example: for section key S,
    ''' with S &amp; "Template0001" to "Template0009" taken, the loop stops at S &amp;
    ''' "Template0010". From 10000 on, the counter simply grows past four digits. Each try rescans
    ''' the key collection.
    ''' </summary>
    Private Function MakeLayoutKey(ByVal SectionKey As String) As String
        Dim Keys As Collection
        Dim i, Key
        Keys = BookCollection.GetAllLayoutKeys()
        i = 1
        Key = SectionKey & "Template000" & CStr(i)
        Do While ExistsInCollection(Keys, Key) = True
            i = i + 1
            If i < 10 Then
                Key = SectionKey & "Template000" & CStr(i)
            ElseIf i >= 10 And i < 100 Then
                Key = SectionKey & "Template00" & CStr(i)
            ElseIf i >= 100 And i < 1000 Then
                Key = SectionKey & "Template0" & CStr(i)
            ElseIf i >= 1000 Then
                Key = SectionKey & "Template" & CStr(i)
            End If
        Loop
        MakeLayoutKey = Key
    End Function
    ''' <summary>
    ''' Same scheme as MakeLayoutKey with "Section", checked against all section keys of every book.
    ''' </summary>
    Private Function MakeSectionKey(ByVal BookKey) As String
        Dim Keys As Collection
        Dim i, Key
        Keys = BookCollection.GetAllSectionKeys()
        i = 1
        Key = BookKey & "Section000" & CStr(i)
        Do While ExistsInCollection(Keys, Key) = True
            i = i + 1
            If i < 10 Then
                Key = BookKey & "Section000" & CStr(i)
            ElseIf i >= 10 And i < 100 Then
                Key = BookKey & "Section00" & CStr(i)
            ElseIf i >= 100 And i < 1000 Then
                Key = BookKey & "Section0" & CStr(i)
            ElseIf i >= 1000 Then
                Key = BookKey & "Section" & CStr(i)
            End If
        Loop
        MakeSectionKey = Key
    End Function
    ''' <summary>
    ''' Same scheme without a parent prefix: MapBook0001, MapBook0002 and so on, checked against all
    ''' book keys.
    ''' </summary>
    Private Function MakeBookKey() As String
        Dim Keys As Collection
        Dim i, Key
        Keys = BookCollection.GetBookKeys()
        i = 1
        Key = "MapBook000" & CStr(i)
        Do While ExistsInCollection(Keys, Key) = True
            i = i + 1
            If i < 10 Then
                Key = "MapBook000" & CStr(i)
            ElseIf i >= 10 And i < 100 Then
                Key = "MapBook00" & CStr(i)
            ElseIf i >= 100 And i < 1000 Then
                Key = "MapBook0" & CStr(i)
            ElseIf i >= 1000 Then
                Key = "MapBook" & CStr(i)
            End If
        Loop
        MakeBookKey = Key
    End Function
    ''' <summary>
    ''' Example: with "Roads" and "Copy of Roads" present, "Copy (2) of Roads" is returned; the
    ''' counter jumps from the unnumbered form straight to 2.
    ''' </summary>
    Private Function MakeName(ByRef Name As String, ByRef Names As Collection) As String
        Dim i
        Dim NewName
        i = 1
        NewName = "Copy of " & Name
        Do While ExistsInCollection(Names, NewName) = True
            i = i + 1
            NewName = "Copy (" & i & ") of " & Name
        Loop
        MakeName = NewName
    End Function
    ''' <summary>
    ''' Returns the lowest free "Name N" starting at 1. With "Section 1" and "Section 2" taken it
    ''' returns "Section 3", even if higher numbers exist.
    ''' </summary>
    Private Function MakeNewName(ByRef Name As String, ByRef Names As Collection) As String
        Dim i
        Dim NewName
        i = 1
        NewName = Name & " " & i
        Do While ExistsInCollection(Names, NewName) = True
            i = i + 1
            NewName = Name & " " & i
        Loop
        MakeNewName = NewName
    End Function
    ''' <summary>
    ''' The three remove methods do no existence check; what an unknown key does, and whether
    ''' children are removed, is decided by BookCollection.
    ''' </summary>
    Public Sub RemoveTemplate(ByVal TemplateKey As String)
        BookCollection.DeleteLayout(TemplateKey)
    End Sub
    Public Sub RemoveSection(ByVal SectionKey As String)
        BookCollection.DeleteSection(SectionKey)
    End Sub
    Public Sub RemoveBook(ByVal BookKey As String)
        BookCollection.DeleteBook(BookKey)
    End Sub
    ''' <summary>
    ''' Linear scan comparing each item with pItem through late-bound =, which under Option Compare
    ''' Text matches strings regardless of case, so "map book 1" finds "Map Book 1". Returns True on
    ''' the first match and False for an empty collection. The collection must not be Nothing, since
    ''' its Count is read.
    ''' </summary>
    Private Function ExistsInCollection(ByRef pCollection As Collection, ByRef pItem As Object) As Boolean
        Dim ItemExists As Boolean
        Dim Item As Object, i As Object
        ItemExists = False
        For i = 1 To pCollection.Count
            Item = pCollection.Item(i)
            If Item = pItem Then
                ItemExists = True
                Exit For
            End If
        Next i
        ExistsInCollection = ItemExists
    End Function
    ''' <summary>
    ''' Only the key is checked; the new name is passed on as given, without the uniqueness step the
    ''' Add methods apply to names.
    ''' </summary>
    Public Sub RenameTemplate(ByVal TemplateKey As String, ByRef Name As String)
        If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) = False Then Exit Sub
        BookCollection.ChangeLayoutName(TemplateKey, Name)
    End Sub
    Public Sub RenameSection(ByVal SectionKey As String, ByRef Name As String)
        If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) = False Then Exit Sub
        BookCollection.ChangeSectionName(SectionKey, Name)
    End Sub
    Public Sub RenameBook(ByVal BookKey As String, ByRef Name As String)
        If ExistsInCollection(BookCollection.GetBookKeys, BookKey) = False Then Exit Sub
        BookCollection.ChangeBookName(BookKey, Name)
    End Sub
    ''' <summary>
    ''' The move methods ignore unknown keys and pass the FENDEVEX_Move value straight to
    ''' BookCollection, which decides how positions change.
    ''' </summary>
    Public Sub MoveBook(ByVal BookKey As String, ByRef Movement As FENDEVEX_Move)
        If ExistsInCollection(BookCollection.GetBookKeys, BookKey) = False Then Exit Sub
        BookCollection.ChangeBookPosition(BookKey, Movement)
    End Sub
    Public Sub MoveSection(ByVal SectionKey As String, ByRef Movement As FENDEVEX_Move)
        If ExistsInCollection(BookCollection.GetAllSectionKeys, SectionKey) = False Then Exit Sub
        BookCollection.ChangeSectionPosition(SectionKey, Movement)
    End Sub
    Public Sub MoveTemplate(ByVal TemplateKey As String, ByRef Movement As FENDEVEX_Move)
        If ExistsInCollection(BookCollection.GetAllLayoutKeys, TemplateKey) = False Then Exit Sub
        BookCollection.ChangeLayoutPosition(TemplateKey, Movement)
    End Sub

End Class
