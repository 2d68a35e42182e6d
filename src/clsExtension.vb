' Hooks a book collection into ArcMap as an extension. ArcMap passes the application to Startup,
' which attaches document event handlers and initializes the shared BookCollection. Closing a
' document reinitializes the collection, and Shutdown clears it. The collection is stored with the
' document through IPersistVariant: Save writes a version number and then the collection, and Load
' reads that number first. COM registration places the class in the ArcMap extension category.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Enum FENDEVEXLicense
    FENDEVEXViewer = 0
    FENDEVEXBasic = 1
    FENDEVEXAdvanced = 2
    FENDEVEXPro = 3
End Enum

<ComClass("34A48418-7B1F-4C1D-B989-6FDC0338B0BC", "80CCEF62-13BD-420B-977E-8FCE4238DBCA", "63B9A05D-D89C-4750-AE78-C130B2539CE7"), ProgId("WelreZa.Extension")> _
Partial Public Class clsExtension
    Implements IExtension, IPersistVariant

    Private m_application As IApplication
    Private m_docEvents As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event

#Region "Component Category Registration"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces, so a class GUID g gives the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}, the same key built for unregistration.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxExtension.Register(sKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxExtension.Unregister(sKey)
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property Name() As String Implements IExtension.Name
        Get
            Return "FENDEVEXBooks"
        End Get
    End Property

    Public Sub Shutdown() Implements IExtension.Shutdown
        ' The shared collection is cleared before the application and event references are
        ' released.
        BookCollection.ClearBookCollection()
        m_docEvents = Nothing
        m_application = Nothing
    End Sub

    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        m_application = CType(initializationData, IApplication)
        ' If the cast yields Nothing, startup ends before any handlers are attached or the
        ' collection is initialized.
        If m_application Is Nothing Then Exit Sub
        ' Set up document event
        SetUpDocumentEvent(m_application.Document)
        BookCollection.InitializeBookCollection()
    End Sub

    Private Sub SetUpDocumentEvent(ByVal myDocument As IDocument)
        ' Casting the document to its events interface lets handlers be attached, and m_docEvents
        ' keeps that reference until Shutdown.
        m_docEvents = CType(myDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event)
        AddHandler m_docEvents.NewDocument, AddressOf OnNewDocument
        AddHandler m_docEvents.OpenDocument, AddressOf OnOpenDocument
        AddHandler m_docEvents.CloseDocument, AddressOf OnCloseDocument
    End Sub

    Private Sub OnNewDocument()
    End Sub

    Private Sub OnOpenDocument()
    End Sub


    Private Sub OnCloseDocument()
        ' Initialize book data when closing a map document
        BookCollection.InitializeBookCollection()
    End Sub

    Public ReadOnly Property ID() As UID Implements IExtension.ID
        Get
            Return Nothing
        End Get
    End Property

    Private Sub Load(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Load
        ' The first value must be the version integer that Save wrote, and the collection data
        ' follows it in the order SaveBookCollection wrote it.
        Dim version As Integer = Stream.Read

        If version >= 1 Then
            BookCollection.LoadBookCollection(Stream)
        End If
    End Sub

    Private Sub Save(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Save
        'only save data if doc is MXD. Allows template creation
        Dim pDoc As IDocument = m_application.Document
        ' For any document type other than a map document, neither the version nor the collection
        ' is written.
        If pDoc.Type <> esriDocumentType.esriMapDocument Then Exit Sub
        ' The Short value 1 is the version marker that Load compares against.
        Stream.Write(1S)
        'Save the book collection
        BookCollection.SaveBookCollection(Stream)
    End Sub
End Class
