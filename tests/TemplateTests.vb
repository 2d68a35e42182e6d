Imports ESRI.ArcGIS.Carto
Imports Xunit

''' <summary>
''' Each test loads one book with template T and checks how the manager moves layouts between its
''' books and the document's page layout.
''' </summary>
Public Class TemplateTests
    Private Const S As String = "MapBook0001Section0001"
    Private Const T As String = S & "Template0001"

    <Fact>
    Public Sub ActivatesATemplateAsTheDocumentsPageLayout()
        Dim Manager As Object = Start()
        Open("MapBook0001", S, T)
        Dim Before As IPageLayout = Document.PageLayout
        ' An unknown key leaves the document's page layout unchanged.
        Manager.ActivateTemplate(S & "Template0009")
        Assert.Same(Before, Document.PageLayout)
        Manager.ActivateTemplate(T)
        ' Activation sets as the document's layout the same object the books hold under T.
        Assert.Same(Manager.Template(T), Document.PageLayout)
    End Sub

    <Fact>
    Public Sub UpdatesATemplateWithACopyOfTheDocumentsPageLayout()
        Dim Manager As Object = Start()
        Open("MapBook0001", S, T)
        Dim Layout As IGraphicsContainer = Document.PageLayout
        Layout.AddElement(Series(1, 4))
        Manager.UpdateTemplate(T)
        ' Clearing the document's layout after the update leaves T at four pages, so the template
        ' holds a separate copy of the layout.
        Layout.DeleteAllElements()
        Assert.Equal(4, Manager.TemplatePageCount(T))
    End Sub

    <Fact>
    Public Sub CopiesATemplateWithoutTouchingIt()
        Dim Manager As Object = Start()
        Open("MapBook0001", S, T)
        Place(Manager, T, Series(1, 4))
        Dim Copy As IGraphicsContainer = Manager.CopyTemplate(T)
        Assert.NotSame(Manager.Template(T), Copy)
        ' Changing the copy's series to two pages and then clearing the copy leaves T at four
        ' pages.
        Copy.Reset()
        Dim Frame As ElementClass = Copy.Next()
        CType(Frame.CustomProperty, ESRI.ArcGIS.esriSystem.IPropertySet).GetProperty("MapSeries").SetProperty("PageCount", 2)
        Copy.DeleteAllElements()
        Assert.Equal(4, Manager.TemplatePageCount(T))
        ' An unknown key raises an error that names the missing key in the layout collection.
        Dim Raised As Exception = Assert.ThrowsAny(Of Exception)(Function() Manager.CopyTemplate(S & "Template0009"))
        Assert.Contains("Key does not exist in Layout Collection", Raised.Message)
    End Sub
End Class
