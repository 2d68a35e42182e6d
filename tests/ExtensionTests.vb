Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each test gets its manager from Host.Start and fills the books through Host.Open, so the
''' extension's state is reached only through the manager and the IPersistVariant stream.
''' </summary>
Public Class ExtensionTests
    ''' <summary>
    ''' Section keys begin with the book key, and template keys with the section key; Host.Open
    ''' sorts keys into books, sections and templates by these parts and gives each section the
    ''' templates whose keys start with it.
    ''' </summary>
    Private Const B As String = "MapBook0001"
    Private Const S As String = B & "Section0001"

    <Fact>
    Public Sub StartsResetsOnCloseAndShutsDown()
        Dim Manager As Object = Start()
        Assert.Equal("FENDEVEXBooks", Extension.Name)
        Open(B, S, S & "Template0001")
        Assert.Equal(1, Manager.BookCount)
        ' Closing the document empties the books, so the count drops from 1 to 0.
        Document.Close()
        Assert.Equal(0, Manager.BookCount)
        ' After Shutdown the manager can no longer answer BookCount, so the assertion accepts any
        ' exception.
        Extension.Shutdown()
        Assert.ThrowsAny(Of Exception)(Function() Manager.BookCount)
        ' Without an application the books are not set up.
        Extension.Startup(Nothing)
        Assert.ThrowsAny(Of Exception)(Function() Manager.BookCount)
    End Sub

    <Fact>
    Public Sub SavesAndLoadsTheBooksWithTheDocument()
        Dim Manager As Object = Start()
        ' Template0001 comes first in the section, so Open makes it the MasterTemplate;
        ' Template0002 is added after it.
        Open(B, S, S & "Template0001", S & "Template0002", B & "Section0002", "MapBook0002")
        Manager.RenameTemplate(S & "Template0002", "Index")
        ' MoveTop puts MapBook0002 ahead of the first book, which the reload must keep.
        Manager.MoveBook("MapBook0002", FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveTop)
        Place(Manager, S & "Template0002", Series(1, 4))
        Manager.SectionProperties(S).SetProperty("NewPageNumber", 7)
        Dim Stream As New VariantStreamClass
        ' The books are saved, dropped by closing the document, and loaded back from the same
        ' stream, so every assertion below passes only if the stream carried that setting.
        CType(Extension, IPersistVariant).Save(Stream)
        Document.Close()
        CType(Extension, IPersistVariant).Load(Stream)
        Assert.Equal({"MapBook0002", B}, Items(Manager.BookKeys))
        Assert.Equal({S, B & "Section0002"}, Items(Manager.SectionKeys(B)))
        Assert.Equal({S & "Template0001", "Index"}, Items(Manager.TemplateNames(S)))
        Assert.Equal(7, Manager.SectionProperties(S).GetProperty("NewPageNumber"))
        Assert.Equal(S & "Template0001", Manager.SectionProperties(S).GetProperty("MasterTemplate"))
        Assert.Equal(4, Manager.TemplatePageCount(S & "Template0002"))
    End Sub

    <Fact>
    Public Sub LoadsOnlyWhatItCanRead()
        Dim Manager As Object = Start(esriDocumentType.esriMapTemplate)
        Open(B)
        Dim Stream As New VariantStreamClass
        CType(Extension, IPersistVariant).Save(Stream)
        ' For a map template document the save writes nothing, so the first read finds no value.
        Assert.Null(Stream.Read())
        ' A stream below version 1, or of a newer collection format, leaves the books as they are.
        For Each Versions As Short() In {New Short() {0, 1}, New Short() {1, 2}}
            Stream = New VariantStreamClass
            ' This writes the same layout as Host.Open: two version shorts, then zero templates,
            ' zero books and zero sections.
            Stream.Write(Versions(0)) : Stream.Write(Versions(1)) : Stream.Write(0) : Stream.Write(0) : Stream.Write(0)
            CType(Extension, IPersistVariant).Load(Stream)
            ' Book B is still present, so neither rejected stream replaced the loaded books with
            ' its empty collections.
            Assert.Equal({B}, Items(Manager.BookKeys))
        Next
    End Sub

    <Fact>
    Public Sub RegistersUnderTheMxExtensionCategory()
        Dim Key As String = "CLSID\{" & GetType(clsExtension).GUID.ToString() & "}\Implemented Categories"
        clsExtension.RegisterFunction(GetType(clsExtension))
        ' Registering adds exactly one implemented category, and unregistering removes it again.
        Assert.Equal(1, Registry.ClassesRoot.OpenSubKey(Key).SubKeyCount)
        clsExtension.UnregisterFunction(GetType(clsExtension))
        Assert.Equal(0, Registry.ClassesRoot.OpenSubKey(Key).SubKeyCount)
    End Sub
End Class
