Imports ESRI.ArcGIS.Carto
Imports Xunit

''' <summary>
''' Each test opens a fresh book, places frames that carry series, theme or index settings in a
''' template's layout, and reads the template's page count, page names or default page back through
''' the manager.
''' </summary>
Public Class PageTests
    Private Const B As String = "MapBook0001"
    Private Const S As String = B & "Section0001"
    Private Const T As String = S & "Template0001"
    Private Const T2 As String = S & "Template0002"

    ''' <summary>
    ''' Start must run before Open, because Open uses the Document and Extension that Start sets;
    ''' Place comes last because it writes into the layout the loaded books hold under T.
    ''' </summary>
    Private Shared Function Opened(ByVal ParamArray Elements() As IElement) As Object
        Opened = Start()
        Open(B, S, T)
        Place(Opened, T, Elements)
    End Function

    ''' <summary>
    ''' AddElement is called by name, so one helper can build either a group element or an
    ''' enumeration element around a frame.
    ''' </summary>
    Private Shared Function Group(Of E As {ElementClass, New})(ByVal Element As IElement) As E
        Group = New E
        CallByName(Group, "AddElement", CallType.Method, Element)
    End Function

    <Fact>
    Public Sub CountsTheLargestPageFromSeriesThemesAndIndexFrames()
        ' A layout with no frames counts as one page.
        Assert.Equal(1, Opened().TemplatePageCount(T))
        ' Series(2, 3) covers pages 2 to 4, Series(1, 2) covers pages 1 to 2, and Series(1, 0)
        ' adds none, so the largest page is 4.
        Assert.Equal(4, Opened(Series(2, 3), Series(1, 2), Series(1, 0)).TemplatePageCount(T))
        ' Each theme repeats the map pages; an index only raises the count.
        Assert.Equal(6, Opened(Series(1, 3), Themes("T1", "North", "South")).TemplatePageCount(T))
        ' Two index names under three map pages leave the count at 3; eight names raise it to 8.
        Assert.Equal(3, Opened(Series(1, 3), Index(1, "A", "B")).TemplatePageCount(T))
        Assert.Equal(8, Opened(Series(1, 3), Index(1, "A", "B", "C", "D", "E", "F", "G", "H")).TemplatePageCount(T))
    End Sub

    <Fact>
    Public Sub FindsFramesInsideGroupsAndEnumerations()
        Dim Manager As Object = Opened(Group(Of GroupElementClass)(Series(1, 5)), Group(Of EnumElementClass)(Themes("T1", "North", "South")))
        ' A five-page series inside a group and two themes inside an enumeration give 5 × 2 = 10
        ' pages.
        Assert.Equal(10, Manager.TemplatePageCount(T))
    End Sub

    <Fact>
    Public Sub CountsTheOpenLayoutOfTheActiveTemplate()
        Dim Manager As Object = Opened(Series(1, 5))
        ' The template held under T has five pages, but once T is the active key the count comes
        ' from the document's own layout, which holds Series(1, 2), so the result is 2.
        CType(Document.PageLayout, IGraphicsContainer).AddElement(Series(1, 2))
        Dim Layouts As New MLCTOCLayouts.MLCTOCLayoutsManager
        Layouts.ActiveKey = T
        Assert.Equal(2, Manager.TemplatePageCount(T))
    End Sub

    <Fact>
    Public Sub NamesPagesFromTheirFrames()
        Assert.Equal({"1"}, Items(Opened().PartialTemplatePageNames(T, 0)))
        Assert.Equal({"1", "2", "3"}, Items(Opened(Series(1, 3)).PartialTemplatePageNames(T, 0)))
        ' A named page shows its name followed by its number in brackets, as in "A (1)".
        Assert.Equal({"A (1)", "B (2)"}, Items(Opened(Series(1, 2, , {"A", "B"})).PartialTemplatePageNames(T, 0)))
        Assert.Equal({"North (1)", "South (2)"}, Items(Opened(Themes("T1", "North", "South")).PartialTemplatePageNames(T, 0)))
        ' Theme names lead and page names follow, so each theme runs through all the map pages
        ' before the next theme starts.
        Assert.Equal({"North - A (1)", "North - B (2)", "South - A (3)", "South - B (4)"},
                     Items(Opened(Series(1, 2, , {"A", "B"}), Themes("T1", "North", "South")).PartialTemplatePageNames(T, 0)))
        Assert.Equal({"North - Sheet: 1 (1)", "South - Sheet: 1 (2)"},
                     Items(Opened(Series(1, 1), Themes("T1", "North", "South")).PartialTemplatePageNames(T, 0)))
        ' The index names only the pages beyond the two map pages, so page 3 takes the third index
        ' name, "C".
        Assert.Equal({"1", "2", "C (3)"}, Items(Opened(Series(1, 2), Index(1, "A", "B", "C")).PartialTemplatePageNames(T, 0)))
        ' A second named frame adds its name to the first's.
        Assert.Equal({"Alpha Up (1)", "Beta Down (2)"}, Items(Opened(Series(1, 2, , {"Alpha", "Beta"}), Series(1, 2, , {"Up", "Down"})).PartialTemplatePageNames(T, 0)))
    End Sub

    <Fact>
    Public Sub CapsPageNamesAtMaxPageNumber()
        ' A cap of 2 stops after two of the three pages; a cap of 0, as in the tests above, lists
        ' every page.
        Assert.Equal({"1", "2"}, Items(Opened(Series(1, 3)).PartialTemplatePageNames(T, 2)))
        Assert.Equal({"North - A (1)", "North - B (2)", "South - A (3)"},
                     Items(Opened(Series(1, 2, , {"A", "B"}), Themes("T1", "North", "South")).PartialTemplatePageNames(T, 3)))
    End Sub

    <Fact>
    Public Sub ReadsTheDefaultPage()
        Assert.Equal(1, Opened().TemplateDefaultPage(T))
        ' Default page 2 of a series that starts at page 3 is page 3 + 2 - 1 = 4.
        Assert.Equal(4, Opened(Series(3, 5, 2)).TemplateDefaultPage(T))
        Assert.Equal(2, Opened(Themes("T2", "North", "South")).TemplateDefaultPage(T))
        ' Theme 2 of map pages 1 to 3, map page 2.
        Assert.Equal(5, Opened(Series(1, 3, 2), Themes("T2", "North", "South")).TemplateDefaultPage(T))
        ' With three map pages, index default page 3 gives page 3.
        Assert.Equal(3, Opened(Series(1, 3, 2), Index(3, "A", "B", "C")).TemplateDefaultPage(T))
    End Sub

    ''' <summary>
    ''' The frames are the same objects that were placed, so this reads whatever the manager wrote
    ''' into their custom settings: the active theme for Themes, otherwise the default page.
    ''' </summary>
    Private Shared Function Setting(ByVal Element As ElementClass, ByVal Name As String) As Object
        Dim Settings As ESRI.ArcGIS.esriSystem.IPropertySet = Element.CustomProperty
        Return Settings.GetProperty(Name).GetProperty(If(Name = "Themes", "ActiveTheme", "DefaultPage"))
    End Function

    <Fact>
    Public Sub SetsTheDefaultPageOnEveryFrame()
        Dim Map As MapFrameClass = Series(1, 3), Theme As MapFrameClass = Themes("T1", "North", "South")
        Dim Manager As Object = Opened(Map, Theme)
        ' Page 5 lies in theme 2, whose map pages are 4 to 6, and is its second map page, so the
        ' series gets 2 and the theme frame gets "T2".
        Manager.SetTemplateDefaultPage(T, 5)
        Assert.Equal({2, "T2"}, {Setting(Map, "MapSeries"), Setting(Theme, "Themes")})
        Assert.Equal(5, Manager.TemplateDefaultPage(T))
        ' Page 3 is map page 3 of theme 1.
        Manager.SetTemplateDefaultPage(T, 3)
        Assert.Equal({3, "T1"}, {Setting(Map, "MapSeries"), Setting(Theme, "Themes")})
        ' A page past a frame's last page is its last page.
        Map = Series(2, 3)
        Manager = Opened(Map)
        ' Series(2, 3) covers pages 2 to 4, so page 3 is the frame's second page.
        Manager.SetTemplateDefaultPage(T, 3)
        Assert.Equal(2, Setting(Map, "MapSeries"))
        Manager.SetTemplateDefaultPage(T, 9)
        Assert.Equal(3, Setting(Map, "MapSeries"))
        Theme = Themes("T1", "North", "South")
        ' Page 9 is past the second theme's page, so the last theme, "T2", becomes active.
        Opened(Theme).SetTemplateDefaultPage(T, 9)
        Assert.Equal("T2", Setting(Theme, "Themes"))
        Dim IndexElement As GroupElementClass = Index(1, "A", "B")
        ' Page 9 is past the index's two pages, so its default page becomes its last page, 2.
        Opened(IndexElement).SetTemplateDefaultPage(T, 9)
        Assert.Equal(2, Setting(IndexElement, "SeriesIndex"))
    End Sub

    ''' <summary>
    ''' The page list of a section whose master template has three pages and whose second template,
    ''' with the given settings, has two: "1$2" is the master's second page.
    ''' </summary>
    Private Shared Function PageList(ByVal ParamArray NamesAndValues() As Object) As String()
        ' Open makes T the master template and adds T2 with the AddToEnd method; the settings
        ' passed in are applied after those defaults, so a repeated name such as "AddMethod" takes
        ' the later value.
        Dim Manager As Object = Start()
        Open(B, S, T, T2)
        Place(Manager, T, Series(1, 3))
        Place(Manager, T2, Series(1, 2))
        Manager.SectionProperties(S).SetProperty(T2, Settings(New Object() {"Method", "Add", "AddMethod", "AddToEnd"}.Concat(NamesAndValues).ToArray))
        ' The page count must match the number of page keys listed.
        Assert.Equal(Manager.SectionPageTemplateKeys(S).Count, Manager.SectionPageCount(S))
        ' Page keys are written as the template key, "$", and the page number; removing the shared
        ' prefix turns T2's first page into "2$1".
        Return Items(Manager.SectionPageTemplateKeys(S)).Select(Function(k) k.Replace(S & "Template000", "")).ToArray
    End Function

    <Fact>
    Public Sub ListsASectionsPagesByTheSettingsOfItsTemplates()
        ' With AddToEnd, the master's three pages come first and T2's two pages follow them.
        Assert.Equal({"1$1", "1$2", "1$3", "2$1", "2$2"}, PageList())
        ' With AddAlternating, T2's pages alternate with the master's pages, and the master's
        ' third page comes last.
        Assert.Equal({"1$1", "2$1", "1$2", "2$2", "1$3"}, PageList("AddMethod", "AddAlternating"))
        ' With AddAtPage 2, T2's pages are inserted after the master's first page.
        Assert.Equal({"1$1", "2$1", "2$2", "1$2", "1$3"}, PageList("AddMethod", "AddAtPage", "AddPageNumber", 2))
        Assert.Equal({"1$1", "1$2", "2$1", "2$2", "1$3"}, PageList("AddMethod", "AddAtPage", "AddPageNumber", 9))
        ' With SubstituteAlternating, T2's second page replaces the master's second page.
        Assert.Equal({"1$1", "2$2", "1$3"}, PageList("Method", "Substitute", "SubstituteMethod", "SubstituteAlternating"))
        Assert.Equal({"1$1", "2$1", "2$2"}, PageList("Method", "Substitute", "SubstituteMethod", "SubstitutePages", "SubstitutePageList", "2"))
        ' Alternating pages past the master's last page go to the end.
        Dim Manager As Object = Start()
        Open(B, S, T, T2)
        ' T has no frames, so it has a single page, while T2 has two.
        Place(Manager, T2, Series(1, 2))
        Manager.SectionProperties(S).SetProperty(T2, Settings("Method", "Add", "AddMethod", "AddAlternating"))
        ' T2's first page follows T's only page; T2's second page has no master page to alternate
        ' with, so it goes at the end.
        Assert.Equal({T & "$1", T2 & "$1", T2 & "$2"}, Items(Manager.SectionPageTemplateKeys(S)))
    End Sub

    <Fact>
    Public Sub NumbersSectionsOnOrFromTheirRestart()
        Dim Manager As Object = Start()
        Dim S2 As String = B & "Section0002", S3 As String = B & "Section0003"
        ' S holds a three-page T and a one-page T2, for 4 pages; S2 restarts at 10 and has two
        ' pages, 10 and 11; S3 continues at 12 with one page; the book's total is 4 + 2 + 1 = 7.
        Open(B, S, T, T2, S2, S2 & "Template0001", S3, S3 & "Template0001", "MapBook0002")
        Place(Manager, T, Series(1, 3))
        Place(Manager, S2 & "Template0001", Series(1, 2))
        Manager.SectionProperties(S2).SetProperty("ContinuePageNumbers", False)
        Manager.SectionProperties(S2).SetProperty("NewPageNumber", 10)
        Assert.Equal({1, 10, 12}, {S, S2, S3}.Select(Function(k) CInt(Manager.SectionStartingPageNumber(k))).ToArray)
        Assert.Equal({"10", "11"}, Items(Manager.PartialTemplatePageNames(S2 & "Template0001", 0)))
        Assert.Equal({"12"}, Items(Manager.PartialTemplatePageNames(S3 & "Template0001", 0)))
        Assert.Equal(7, Manager.BookPageCount(B))
        Assert.Equal(4, Manager.SectionPageCount(S))
    End Sub
End Class
