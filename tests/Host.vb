Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports Xunit

' The extension and the manager keep their books in one module, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does ArcMap's part in the tests: starts the extension with an application, and opens documents
''' whose books the extension loads.
''' </summary>
Module Host
    Public Document As MxDocument
    Public Extension As Object

    ''' <summary>
    ''' Starts the extension with a new application and returns a manager made as COM clients make it.
    ''' </summary>
    Function Start(Optional ByVal DocumentType As esriDocumentType = esriDocumentType.esriMapDocument) As Object
        Document = New MxDocument(DocumentType, New PageLayoutClass)
        Dim Application As New MxApplication(Document, "Normal.mxt", "Book.mxt", "Book.mxd")
        Extension = CreateObject("WelreZa.Extension")
        Extension.Startup(Application)
        Dim Layouts As New MLCTOCLayouts.MLCTOCLayoutsManager
        Layouts.ActiveKey = ""
        Return CreateObject("WelreZa.FENDEVEXBookLayoutManager")
    End Function

    ''' <summary>
    ''' Closes the document and opens one that holds the given book, section and template keys,
    ''' each named after its key. A section's first template is its MasterTemplate, its templates
    ''' are added to the end, and its numbering continues; each template has an empty layout.
    ''' </summary>
    Sub Open(ByVal ParamArray Keys() As String)
        Dim Templates() As String = Keys.Where(Function(k) k.Contains("Template")).ToArray
        Dim Sections() As String = Keys.Where(Function(k) k.Contains("Section") And Not k.Contains("Template")).ToArray
        Dim Books() As String = Keys.Where(Function(k) Not k.Contains("Section")).ToArray
        Dim Stream As New VariantStreamClass
        Stream.Write(1S)
        Stream.Write(1S)
        Stream.Write(Templates.Length)
        For Each Key As String In Templates
            Stream.Write(Key) : Stream.Write(Key) : Stream.Write(New PageLayoutClass) : Stream.Write("Book.mxt")
        Next
        Stream.Write(Books.Length)
        For Each Key As String In Books
            Stream.Write(Key) : Stream.Write(Key) : Stream.Write(New PropertySetClass)
        Next
        Stream.Write(Sections.Length)
        For Each Key As String In Sections
            Dim Properties As IPropertySet = Settings("ContinuePageNumbers", True, "NewPageNumber", 1, "MasterTemplate", "")
            For Each Template As String In Templates.Where(Function(k) k.StartsWith(Key))
                If Properties.GetProperty("MasterTemplate") = "" Then Properties.SetProperty("MasterTemplate", Template)
                Properties.SetProperty(Template, Settings("Method", "Add", "AddMethod", "AddToEnd", "AddPageNumber", 1))
            Next
            Stream.Write(Key) : Stream.Write(Key) : Stream.Write(Properties)
        Next
        Document.Close()
        CType(Extension, IPersistVariant).Load(Stream)
        Document.Open()
    End Sub

    Function Settings(ByVal ParamArray NamesAndValues() As Object) As PropertySetClass
        Settings = New PropertySetClass
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Settings.SetProperty(NamesAndValues(i), NamesAndValues(i + 1))
        Next
    End Function

    ''' <summary>
    ''' An element carrying a sibling component's settings, such as "MapSeries", under its name.
    ''' </summary>
    Function Carrying(Of T As {ElementClass, New})(ByVal Name As String, ByVal ParamArray NamesAndValues() As Object) As T
        Carrying = New T
        Carrying.CustomProperty = Settings(Name, Settings(NamesAndValues))
    End Function

    Function Series(ByVal StartingPage As Integer, ByVal PageCount As Integer, Optional ByVal DefaultPage As Integer = 1, Optional ByVal PageNames() As String = Nothing) As MapFrameClass
        Return Carrying(Of MapFrameClass)("MapSeries", "StartingPage", StartingPage, "PageCount", PageCount, "DefaultPage", DefaultPage, "PageNames", PageNames)
    End Function

    Function Themes(ByVal ActiveTheme As String, ByVal ParamArray Names() As String) As MapFrameClass
        Dim IDs() As String = Names.Select(Function(n, i) "T" & (i + 1)).ToArray
        Return Carrying(Of MapFrameClass)("Themes", "ThemeIDs", IDs, "ThemeNames", Names, "ActiveTheme", ActiveTheme)
    End Function

    Function Index(ByVal DefaultPage As Integer, ByVal ParamArray PageNames() As String) As GroupElementClass
        Return Carrying(Of GroupElementClass)("SeriesIndex", "PageNames", PageNames, "DefaultPage", DefaultPage)
    End Function

    ''' <summary>
    ''' Adds elements to the layout that the books hold under the template key.
    ''' </summary>
    Sub Place(ByVal Manager As Object, ByVal TemplateKey As String, ByVal ParamArray Elements() As IElement)
        Dim Layout As IGraphicsContainer = Manager.Template(TemplateKey)
        For Each Element As IElement In Elements
            Layout.AddElement(Element)
        Next
    End Sub

    Function Items(ByVal Values As Collection) As String()
        Return Values.Cast(Of Object).Select(Function(v) CStr(v)).ToArray
    End Function
End Module
