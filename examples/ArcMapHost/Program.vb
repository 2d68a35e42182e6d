' Does ArcMap's part for WelreZa, with the stand-ins of stubs/: registers the extension, starts it
' with an application, and drives the manager and the document as ArcMap and a COM client would.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32

Module Program
    Sub Main()
        ' The key below HKEY_CLASSES_ROOT that registration fills with a subkey per component
        ' category; the next line reads back the first subkey's name, the category the extension
        ' was entered under.
        Dim ClassKey As String = "CLSID\{" & GetType(WelreZa.clsExtension).GUID.ToString() & "}\Implemented Categories"
        WelreZa.clsExtension.RegisterFunction(GetType(WelreZa.clsExtension))
        Console.WriteLine("1. Registered: HKEY_CLASSES_ROOT\" & ClassKey & "\" & Registry.ClassesRoot.OpenSubKey(ClassKey).GetSubKeyNames()(0))

        Dim Layout As New PageLayoutClass
        Layout.AddElement(New MapFrameClass With {.Name = "Main map"})
        Dim Document As New MxDocument(esriDocumentType.esriMapDocument, Layout)
        ' Creating the application makes it the one AppRef reaches; template paths count from 0,
        ' so Templates(1) is Book.mxt and Count is 3.
        Dim Application As New MxApplication(Document, "Normal.mxt", "Book.mxt", "Book.mxd")
        Console.WriteLine("2. Application: map document from template " & Application.Templates(1) & " (" & Application.Templates.Count & " templates), page layout holding a map frame")

        Dim Extension As Object = CreateObject("WelreZa.Extension")
        Extension.Startup(Application)
        Console.WriteLine("3. Extension " & Extension.Name & " started")

        Dim Manager As Object = CreateObject("WelreZa.FENDEVEXBookLayoutManager")
        Manager.AddNewBook()
        Console.WriteLine("4. AddNewBook: BookCount " & Manager.BookCount & If(Manager.BookCount = 0, ", the licence refused", ""))

        ' Save comes before Close and Load before Open; the stream copies each value as it is
        ' written and Read gives them back in that order, so Load sees what Save wrote.
        Dim Stream As New VariantStreamClass
        CType(Extension, IPersistVariant).Save(Stream)
        Document.Close()
        CType(Extension, IPersistVariant).Load(Stream)
        Document.Open()
        Console.WriteLine("5. Saved, closed and opened the document: BookCount " & Manager.BookCount)

        Extension.Shutdown()
        Console.WriteLine("6. Extension shut down")
    End Sub
End Module
