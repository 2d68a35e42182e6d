Imports System.Reflection
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports Xunit
Imports Move = WelreZa.FENDEVEXBookLayoutManager.FENDEVEX_Move

''' <summary>
''' The tests drive the manager late bound, as a COM client would. Keys nest by prefix: a book key
''' is MapBook and four digits, a section key is the book key with Section and four digits, and a
''' template key is the section key with Template and four digits.
''' </summary>
Public Class BookTests
    Private Const B As String = "MapBook0001"
    Private Const S As String = B & "Section0001"
    Private Const S2 As String = B & "Section0002"

    ''' <summary>
    ''' Runs one of the manager's own steps behind the licence check, which always refuses here.
    ''' </summary>
    Private Shared Function Behind(ByVal Manager As Object, ByVal Name As String, ByVal ParamArray Args() As Object) As String
        ' GetMethod finds a private instance method by name and Invoke calls it directly; a wrong
        ' name gives Nothing from GetMethod, so the call throws, and the result is converted to
        ' String on return.
        Return GetType(FENDEVEXBookLayoutManager).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Manager, Args)
    End Function

    ''' <summary>
    ''' A Visual Basic Collection of the names already taken, in the form MakeNewName and MakeName
    ''' take them.
    ''' </summary>
    Private Shared Function Names(ByVal ParamArray Values() As String) As Collection
        Names = New Collection
        For Each Value As String In Values
            Names.Add(Value)
        Next
    End Function

    <Fact>
    Public Sub AddsStopAtTheLicenceCheck()
        Dim Manager As Object = Start()
        Open(B, S, S & "Template0001")
        ' Each add below returns without adding, so the lists still hold just the keys Open gave.
        Manager.AddNewBook()
        Manager.AddNewSection(B)
        Manager.AddNewTemplate(S)
        Manager.AddTemplate(S, New PageLayoutClass, "Plan")
        Assert.Equal({B}, Items(Manager.BookKeys))
        Assert.Equal({S}, Items(Manager.SectionKeys(B)))
        Assert.Equal({S & "Template0001"}, Items(Manager.TemplateKeys(S)))
    End Sub

    <Fact>
    Public Sub MakesTheNextFreeKeysBehindTheCheck()
        Dim Manager As Object = Start()
        Open(B, S, S & "Template0001", S2, S2 & "Template0001")
        ' With MapBook0001, Section0001 and Section0002, and Template0001 open, the next free keys
        ' are MapBook0002, Section0003 and Template0002.
        Assert.Equal("MapBook0002", Behind(Manager, "MakeBookKey"))
        Assert.Equal(B & "Section0003", Behind(Manager, "MakeSectionKey", B))
        Assert.Equal(S & "Template0002", Behind(Manager, "MakeLayoutKey", S))
        ' Nine templates, 0001 to 0009, are given before their book and section; the next is
        ' Template0010, still four digits wide.
        Open(Enumerable.Range(1, 9).Select(Function(i) S & "Template000" & i).Concat({B, S}).ToArray)
        Assert.Equal(S & "Template0010", Behind(Manager, "MakeLayoutKey", S))
    End Sub

    <Fact>
    Public Sub MakesTheNextFreeNamesBehindTheCheck()
        Dim Manager As Object = Start()
        ' Names match without case.
        Assert.Equal("Map Book 3", Behind(Manager, "MakeNewName", "Map Book", Names("map book 1", "Map Book 2")))
        ' A taken name gets the prefix Copy of; when that is taken too, the count goes in, giving
        ' Copy (2) of Plan.
        Assert.Equal("Copy of Plan", Behind(Manager, "MakeName", "Plan", Names("Plan")))
        Assert.Equal("Copy (2) of Plan", Behind(Manager, "MakeName", "Plan", Names("Plan", "Copy of Plan")))
    End Sub

    <Fact>
    Public Sub RenamesBooksSectionsAndTemplates()
        Dim Manager As Object = Start()
        Open(B, S, S & "Template0001")
        Manager.RenameBook(B, "Atlas")
        Manager.RenameSection(S, "Roads")
        Manager.RenameTemplate(S & "Template0001", "Plan")
        ' A key that isn't open is ignored: nothing is renamed and nothing throws.
        Manager.RenameBook("MapBook0009", "Lost")
        Assert.Equal({"Atlas"}, Items(Manager.BookNames))
        Assert.Equal("Roads", Manager.SectionName(S))
        Assert.Equal("Plan", Manager.TemplateName(S & "Template0001"))
    End Sub

    <Fact>
    Public Sub MovesBooksUpDownToTheTopAndToTheBottom()
        Dim Manager As Object = Start()
        Open("MapBook0001", "MapBook0002", "MapBook0003")
        ' From 1, 2, 3: 3 up gives 1, 3, 2; 1 down gives 3, 1, 2; 2 to the top gives 2, 3, 1; 2 to
        ' the bottom gives 3, 1, 2.
        Manager.MoveBook("MapBook0003", Move.MoveUp)
        Assert.Equal({"MapBook0001", "MapBook0003", "MapBook0002"}, Items(Manager.BookKeys))
        Manager.MoveBook("MapBook0001", Move.MoveDown)
        Assert.Equal({"MapBook0003", "MapBook0001", "MapBook0002"}, Items(Manager.BookKeys))
        Manager.MoveBook("MapBook0002", Move.MoveTop)
        Assert.Equal({"MapBook0002", "MapBook0003", "MapBook0001"}, Items(Manager.BookKeys))
        Manager.MoveBook("MapBook0002", Move.MoveBottom)
        Assert.Equal({"MapBook0003", "MapBook0001", "MapBook0002"}, Items(Manager.BookKeys))
        ' The first book up and the last book down stay where they are.
        Manager.MoveBook("MapBook0003", Move.MoveUp)
        Manager.MoveBook("MapBook0002", Move.MoveDown)
        Assert.Equal({"MapBook0003", "MapBook0001", "MapBook0002"}, Items(Manager.BookKeys))
    End Sub

    <Fact>
    Public Sub MovesSectionsAndTemplatesWithinTheirParent()
        Dim Manager As Object = Start()
        Dim T As String = S & "Template000"
        ' Book 1 holds sections 1, 2 and 3, section 1 holds templates 1 to 3, and book 2 holds one
        ' section, whose order must not change.
        Open(B, S, S2, B & "Section0003", "MapBook0002", "MapBook0002Section0001", T & "1", T & "2", T & "3", S2 & "Template0001")
        Manager.MoveSection(B & "Section0003", Move.MoveTop)
        Manager.MoveSection(S, Move.MoveBottom)
        Assert.Equal({B & "Section0003", S2, S}, Items(Manager.SectionKeys(B)))
        Assert.Equal({"MapBook0002Section0001"}, Items(Manager.SectionKeys("MapBook0002")))
        ' From 1, 2, 3: 3 up gives 1, 3, 2, then 1 down gives 3, 1, 2.
        Manager.MoveTemplate(T & "3", Move.MoveUp)
        Manager.MoveTemplate(T & "1", Move.MoveDown)
        Assert.Equal({T & "3", T & "1", T & "2"}, Items(Manager.TemplateKeys(S)))
        ' Each of these is already first or last within its parent, so none of the orders changes.
        Manager.MoveSection(B & "Section0003", Move.MoveUp)
        Manager.MoveSection(S, Move.MoveDown)
        Manager.MoveTemplate(T & "3", Move.MoveUp)
        Manager.MoveTemplate(T & "2", Move.MoveDown)
        Assert.Equal({B & "Section0003", S2, S}, Items(Manager.SectionKeys(B)))
        Assert.Equal({T & "3", T & "1", T & "2"}, Items(Manager.TemplateKeys(S)))
        Assert.Equal({S2 & "Template0001"}, Items(Manager.TemplateKeys(S2)))
    End Sub

    <Fact>
    Public Sub RemovesWhatBelongsToTheRemovedItem()
        Dim Manager As Object = Start()
        Dim T As String = S & "Template000"
        Open(B, S, T & "1", T & "2", S2, S2 & "Template0001", "MapBook0002", "MapBook0002Section0001", "MapBook0002Section0001Template0001")
        ' The next template becomes the section's MasterTemplate, and none is left after the last.
        Manager.RemoveTemplate(T & "1")
        Assert.Equal(T & "2", Manager.SectionProperties(S).GetProperty("MasterTemplate"))
        Manager.RemoveTemplate(T & "2")
        ' After the last template is removed, the section's MasterTemplate is an empty string, not
        ' Nothing.
        Assert.Equal("", Manager.SectionProperties(S).GetProperty("MasterTemplate"))
        ' Removing a section or a book removes what it holds: of the four templates, two are
        ' removed singly, one goes with section 2 and one with book 2 and its section, leaving an
        ' AllTemplateCount of 0.
        Manager.RemoveSection(S2)
        Assert.Equal({S}, Items(Manager.SectionKeys(B)))
        Manager.RemoveBook("MapBook0002")
        Assert.Equal({B}, Items(Manager.BookKeys))
        Assert.Equal(0, Manager.AllTemplateCount)
    End Sub

    <Fact>
    Public Sub KeepsApartItemsWhoseKeysStartWithAnothersKey()
        ' The thousandth and the ten thousandth book and section.
        Const B1 As String = "MapBook1000", S1 As String = B1 & "Section1000", S10 As String = B1 & "Section10000"
        Dim Manager As Object = Start()
        ' S1 is a prefix of S10's key and B1 of MapBook10000's, so matching by prefix alone would
        ' pull in the other's templates and sections.
        Open(B1, S1, S1 & "Template0001", S10, S10 & "Template0001", "MapBook10000", "MapBook10000Section0001")
        Assert.Equal({S1 & "Template0001"}, Items(Manager.TemplateKeys(S1)))
        Assert.Equal(1, Manager.SectionPageCount(S1))
        ' Two sections, not three: MapBook10000Section0001 starts with B1 but belongs to another
        ' book.
        Assert.Equal(2, Manager.SectionCount(B1))
        Manager.MoveSection(S1, Move.MoveBottom)
        Assert.Equal({S10, S1}, Items(Manager.SectionKeys(B1)))
        ' Removing S1 leaves S10 and its template, and removing B1 then leaves the section of
        ' MapBook10000.
        Manager.RemoveSection(S1)
        Assert.Equal({S10 & "Template0001"}, Items(Manager.AllTemplateKeys))
        Manager.RemoveBook(B1)
        Assert.Equal({"MapBook10000Section0001"}, Items(Manager.SectionKeys("MapBook10000")))
    End Sub

    <Fact>
    Public Sub ListsAndLooksUpBooksSectionsAndTemplates()
        Dim Manager As Object = Start()
        Open(B, S, S & "Template0001", S & "Template0002", S2, "MapBook0002")
        Assert.Equal(2, Manager.BookCount)
        Assert.Equal(2, Manager.SectionCount(B))
        Assert.Equal(2, Manager.TemplateCount(S))
        Assert.Equal({S & "Template0001", S & "Template0002"}, Items(Manager.AllTemplateKeys))
        ' For items never renamed, the names read back equal their keys.
        Assert.Equal({S, S2}, Items(Manager.SectionNames(B)))
        Assert.Equal(B, Manager.BookName(B))
        Assert.Equal(S, Manager.ParentSectionKey(S & "Template0002"))
        Assert.Equal(B, Manager.ParentBookKey(S2))
        Assert.Equal(True, Manager.SectionProperties(S2).GetProperty("ContinuePageNumbers"))
        Assert.IsType(Of PageLayoutClass)(Manager.Template(S & "Template0001"))
        ' What an unknown key answers.
        Const Unknown As String = "MapBook0009Section0001Template0001"
        Assert.Equal("", Manager.BookName("MapBook0009"))
        Assert.Equal("", Manager.SectionName("MapBook0009Section0001"))
        Assert.Equal("", Manager.TemplateName(Unknown))
        Assert.Null(Manager.SectionProperties("MapBook0009Section0001"))
        Assert.Null(Manager.Template(Unknown))
        Assert.Null(Manager.PartialTemplatePageNames(Unknown, 0))
        Assert.Equal(0, Manager.TemplatePageCount(Unknown))
        Assert.Equal(0, Manager.TemplateDefaultPage(Unknown))
        Assert.Equal(0, Manager.SectionPageCount("MapBook0009Section0001"))
        Assert.Equal(0, Manager.BookPageCount("MapBook0009"))
        Assert.Equal(0, Manager.SectionStartingPageNumber("MapBook0009Section0001"))
        ' A section with no templates gives an empty set of page template keys.
        Assert.Equal(0, Manager.SectionPageTemplateKeys(S2).Count)
    End Sub

    <Fact>
    Public Sub UpdatesSectionAndBookProperties()
        Dim Manager As Object = Start()
        Open(B, S)
        Dim SectionProperties As IPropertySet = Settings("ContinuePageNumbers", False, "NewPageNumber", 5, "MasterTemplate", "")
        Manager.UpdateSectionProperties(S, SectionProperties)
        ' Assert.Same shows the manager keeps the property set it was given, not a copy.
        Assert.Same(SectionProperties, Manager.SectionProperties(S))
        Manager.UpdateBookProperties(B, Settings("Title", "Atlas"))
        ' The book's properties are read back from the saved document.
        Dim Stream As New VariantStreamClass
        ' Save writes six values before the book's properties, which the loop skips; the stream
        ' hands back copies, so the Title is compared, not the object.
        CType(Extension, IPersistVariant).Save(Stream)
        For i As Integer = 1 To 6
            Stream.Read()
        Next
        Assert.Equal("Atlas", CType(Stream.Read(), IPropertySet).GetProperty("Title"))
    End Sub
End Class
