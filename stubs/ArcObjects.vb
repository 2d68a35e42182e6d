' Stand-in for ArcMap and its ArcObjects, which can't be had here: the members that WelreZa
' calls, and what a host needs to create and drive them as ArcMap would. Drawing, zooming and
' printing belong to a renderer and do nothing here.
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IPropertySet
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Function GetProperty(ByVal Name As String) As Object
        ReadOnly Property Count As Integer
    End Interface

    ''' <summary>
    ''' A store of named values. GetProperty gives Nothing for a name that was never set.
    ''' </summary>
    <Serializable()> Public Class PropertySetClass
        Implements IPropertySet
        Private ReadOnly m_values As New Dictionary(Of String, Object)

        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IPropertySet.SetProperty
            m_values(Name) = Value
        End Sub
        Public Function GetProperty(ByVal Name As String) As Object Implements IPropertySet.GetProperty
            Dim Value As Object = Nothing
            m_values.TryGetValue(Name, Value)
            Return Value
        End Function
        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return m_values.Count
            End Get
        End Property
    End Class

    <Serializable()> Public Class PropertySet
        Inherits PropertySetClass
    End Class

    Public Interface IVariantStream
        Sub Write(ByVal Value As Object)
        Function Read() As Object
    End Interface

    ''' <summary>
    ''' The stream a document hands to IPersistVariant. Each value is copied as it is written, as a
    ''' saved document would hold it, and Read gives the values back in the order they were
    ''' written, then Nothing.
    ''' </summary>
    Public Class VariantStreamClass
        Implements IVariantStream
        Private ReadOnly m_values As New Sequence(Of Object)

        Public Sub Write(ByVal Value As Object) Implements IVariantStream.Write
            m_values.Add(New ObjectCopyClass().Copy(Value))
        End Sub
        Public Function Read() As Object Implements IVariantStream.Read
            Return m_values.NextValue()
        End Function
    End Class

    ''' <summary>
    ''' Values in order and a place among them: NextValue gives each in turn, then Nothing.
    ''' </summary>
    <Serializable()> Friend Class Sequence(Of T)
        Inherits List(Of T)
        Private m_position As Integer

        Public Sub Rewind()
            m_position = 0
        End Sub
        Public Function NextValue() As T
            If m_position >= Count Then Return Nothing
            m_position += 1
            Return Me(m_position - 1)
        End Function
    End Class

    Public Interface IPersistVariant
        Sub Load(ByVal Stream As IVariantStream)
        Sub Save(ByVal Stream As IVariantStream)
    End Interface

    Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
        ReadOnly Property ID As UID
    End Interface

    Public Class UID
    End Class

    Public Interface IObjectCopy
        Function Copy(ByVal pInObject As Object) As Object
    End Interface

    ''' <summary>
    ''' A deep copy: a page layout comes back with copies of its elements and of their custom
    ''' property sets.
    ''' </summary>
    Public Class ObjectCopyClass
        Implements IObjectCopy

        Public Function Copy(ByVal pInObject As Object) As Object Implements IObjectCopy.Copy
            If pInObject Is Nothing Then Return Nothing
            Dim Formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Using Buffer As New System.IO.MemoryStream
                Formatter.Serialize(Buffer, pInObject)
                Buffer.Position = 0
                Return Formatter.Deserialize(Buffer)
            End Using
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Enum esriDocumentType
        esriMapDocument
        esriMapTemplate
    End Enum

    Public Interface IDocument
        ReadOnly Property Type As esriDocumentType
    End Interface

    Public Interface ITemplates
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal Index As Integer) As String
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property Templates As ITemplates
    End Interface

    ''' <summary>
    ''' The template paths of the open document, from 0.
    ''' </summary>
    Friend Class TemplatesClass
        Implements ITemplates
        Private ReadOnly m_paths() As String

        Public Sub New(ByVal Paths() As String)
            m_paths = Paths
        End Sub
        Public ReadOnly Property Count As Integer Implements ITemplates.Count
            Get
                Return m_paths.Length
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As String Implements ITemplates.Item
            Get
                Return m_paths(Index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Hands every member on to the running application, the last one the host created.
    ''' </summary>
    <ProgId("esriFramework.AppRef")> Public Class AppRef
        Implements IApplication, ArcMapUI.IMxApplication
        Friend Shared Running As ArcMapUI.MxApplication

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return Running.Document
            End Get
        End Property
        Public ReadOnly Property Templates As ITemplates Implements IApplication.Templates
            Get
                Return Running.Templates
            End Get
        End Property
        Public ReadOnly Property Printer As Output.IPrinter Implements ArcMapUI.IMxApplication.Printer
            Get
                Return Running.Printer
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Interface IMxDocument
        Property PageLayout As Carto.IPageLayout
    End Interface

    Public Interface IMxApplication
        ReadOnly Property Printer As Output.IPrinter
    End Interface

    Public Interface IDocumentEvents_Event
        Event NewDocument()
        Event OpenDocument()
        Event CloseDocument()
    End Interface

    ''' <summary>
    ''' A map document or template. The host calls MakeNew, Open and Close where ArcMap makes a new
    ''' document, opens one or closes one, and each raises its event.
    ''' </summary>
    Public Class MxDocument
        Implements Framework.IDocument, IMxDocument, IDocumentEvents_Event
        Private ReadOnly m_type As Framework.esriDocumentType

        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument
        Public Event CloseDocument() Implements IDocumentEvents_Event.CloseDocument

        Public Sub New(ByVal DocumentType As Framework.esriDocumentType, ByVal Layout As Carto.IPageLayout)
            m_type = DocumentType
            PageLayout = Layout
        End Sub
        Public ReadOnly Property Type As Framework.esriDocumentType Implements Framework.IDocument.Type
            Get
                Return m_type
            End Get
        End Property
        Public Property PageLayout As Carto.IPageLayout Implements IMxDocument.PageLayout

        Public Sub MakeNew()
            RaiseEvent NewDocument()
        End Sub
        Public Sub Open()
            RaiseEvent OpenDocument()
        End Sub
        Public Sub Close()
            RaiseEvent CloseDocument()
        End Sub
    End Class

    ''' <summary>
    ''' The running application: creating one makes it the application that AppRef reaches.
    ''' </summary>
    Public Class MxApplication
        Implements Framework.IApplication, IMxApplication
        Private ReadOnly m_document As MxDocument
        Private ReadOnly m_templates As Framework.ITemplates
        Private ReadOnly m_printer As New Output.PrinterClass

        Public Sub New(ByVal Document As MxDocument, ByVal ParamArray TemplatePaths() As String)
            m_document = Document
            m_templates = New Framework.TemplatesClass(TemplatePaths)
            Framework.AppRef.Running = Me
        End Sub
        Public ReadOnly Property Document As Framework.IDocument Implements Framework.IApplication.Document
            Get
                Return m_document
            End Get
        End Property
        Public ReadOnly Property Templates As Framework.ITemplates Implements Framework.IApplication.Templates
            Get
                Return m_templates
            End Get
        End Property
        Public ReadOnly Property Printer As Output.IPrinter Implements IMxApplication.Printer
            Get
                Return m_printer
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Output
    Public Interface IPrinter
    End Interface

    <Serializable()> Public Class PrinterClass
        Implements IPrinter
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Interface IElement
    End Interface

    Public Interface IElementProperties
        Property Name As String
        Property CustomProperty As Object
    End Interface

    Public Interface IMapFrame
    End Interface

    Public Interface IGroupElement
        ReadOnly Property ElementCount As Integer
        ReadOnly Property Element(ByVal Index As Integer) As IElement
    End Interface

    Public Interface IEnumElement
        Sub Reset()
        Function [Next]() As IElement
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Sub DeleteAllElements()
        Sub AddElement(ByVal Element As IElement)
    End Interface

    Public Interface IPageLayout
        Sub ZoomToWhole()
    End Interface

    Public Interface IActiveView
        Sub PrinterChanged(ByVal Printer As Output.IPrinter)
    End Interface

    ''' <summary>
    ''' An element with the name and custom property that the sibling components keep their
    ''' settings in.
    ''' </summary>
    <Serializable()> Public MustInherit Class ElementClass
        Implements IElement, IElementProperties
        Public Property Name As String Implements IElementProperties.Name
        Public Property CustomProperty As Object Implements IElementProperties.CustomProperty
    End Class

    <Serializable()> Public Class MapFrameClass
        Inherits ElementClass
        Implements IMapFrame
    End Class

    <Serializable()> Public Class GroupElementClass
        Inherits ElementClass
        Implements IGroupElement
        Private ReadOnly m_elements As New List(Of IElement)

        Public Sub AddElement(ByVal Element As IElement)
            m_elements.Add(Element)
        End Sub
        Public ReadOnly Property ElementCount As Integer Implements IGroupElement.ElementCount
            Get
                Return m_elements.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal Index As Integer) As IElement Implements IGroupElement.Element
            Get
                Return m_elements(Index)
            End Get
        End Property
    End Class


    ''' <summary>
    ''' An element that enumerates the elements it holds: Next gives each in turn, then Nothing.
    ''' </summary>
    <Serializable()> Public Class EnumElementClass
        Inherits ElementClass
        Implements IEnumElement
        Private ReadOnly m_elements As New esriSystem.Sequence(Of IElement)

        Public Sub AddElement(ByVal Element As IElement)
            m_elements.Add(Element)
        End Sub
        Public Sub Reset() Implements IEnumElement.Reset
            m_elements.Rewind()
        End Sub
        Public Function [Next]() As IElement Implements IEnumElement.Next
            Return m_elements.NextValue()
        End Function
    End Class

    <Serializable()> Public Class PageLayoutClass
        Implements IPageLayout, IGraphicsContainer, IActiveView
        Private ReadOnly m_elements As New esriSystem.Sequence(Of IElement)

        Public Sub AddElement(ByVal Element As IElement) Implements IGraphicsContainer.AddElement
            m_elements.Add(Element)
        End Sub
        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_elements.Clear()
            m_elements.Rewind()
        End Sub
        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_elements.Rewind()
        End Sub
        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            Return m_elements.NextValue()
        End Function
        Public Sub ZoomToWhole() Implements IPageLayout.ZoomToWhole
        End Sub
        Public Sub PrinterChanged(ByVal Printer As Output.IPrinter) Implements IActiveView.PrinterChanged
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF
    Public Class CATIDs
        ''' <summary>
        ''' The component category of ArcMap's extensions. A class is entered under it with a key
        ''' Implemented Categories\{category} below its own key in HKEY_CLASSES_ROOT.
        ''' </summary>
        Public Class MxExtension
            ' This stand-in's own category ID.
            Private Const CATID As String = "{C64D792A-70DA-44DB-8271-8F45A6300517}"

            Public Shared Sub Register(ByVal regKey As String)
                Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(CategoryKey(regKey)).Close()
            End Sub
            Public Shared Sub Unregister(ByVal regKey As String)
                Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(CategoryKey(regKey), False)
            End Sub
            ' regKey starts with HKEY_CLASSES_ROOT\, as component registration gives it.
            Private Shared Function CategoryKey(ByVal regKey As String) As String
                Return regKey.Substring(regKey.IndexOf("\"c) + 1) & "\Implemented Categories\" & CATID
            End Function
        End Class
    End Class
End Namespace
