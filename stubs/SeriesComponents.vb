' Stand-ins for the suite's map series, themes, series index and layouts table of contents
' components, which can't be had here. Each keeps its settings on the element it serves, as an
' IPropertySet under a name in the element's CustomProperty, so that they travel with ObjectCopy
' and with the layouts saved in the document. SetDefaultPageNumber takes a key and doesn't check it.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Friend Module ElementSettings
    ''' <summary>
    ''' The settings stored under Name in the element's custom property set, or Nothing.
    ''' </summary>
    Function Read(ByVal Element As Object, ByVal Name As String) As IPropertySet
        Dim Custom As IPropertySet = TryCast(CType(Element, IElementProperties).CustomProperty, IPropertySet)
        If Custom Is Nothing Then Return Nothing
        Return TryCast(Custom.GetProperty(Name), IPropertySet)
    End Function
End Module

''' <summary>
''' What the map series and series index stand-ins share: the settings of the element last set.
''' </summary>
Public MustInherit Class PagedSettingsManager
    Protected m_settings As IPropertySet

    Public Sub Reset()
        m_settings = Nothing
    End Sub
    Public ReadOnly Property DefaultPage As Integer
        Get
            Return m_settings.GetProperty("DefaultPage")
        End Get
    End Property
    Public ReadOnly Property PageName(ByVal Page As Integer) As String
        Get
            Return m_settings.GetProperty("PageNames")(Page - 1)
        End Get
    End Property
    Public Sub SetDefaultPageNumber(ByVal Page As Integer, ByVal Key As String)
        m_settings.SetProperty("DefaultPage", Page)
    End Sub
End Class

Namespace FENDEVEXMapSeries
    ''' <summary>
    ''' A map series frame holds "MapSeries": StartingPage, PageCount, DefaultPage and, where its
    ''' pages have names, PageNames (one per page).
    ''' </summary>
    Public Class FENDEVEXMapSeriesManager
        Inherits PagedSettingsManager

        Public Function IsMapSeriesFrame(ByVal MapFrame As IMapFrame) As Boolean
            Return ElementSettings.Read(MapFrame, "MapSeries") IsNot Nothing
        End Function
        Public Function CanDrawPages(ByVal MapFrame As IMapFrame) As Boolean
            Return ElementSettings.Read(MapFrame, "MapSeries").GetProperty("PageCount") > 0
        End Function
        Public Function HasPageNames(ByVal MapFrame As IMapFrame) As Boolean
            Return ElementSettings.Read(MapFrame, "MapSeries").GetProperty("PageNames") IsNot Nothing
        End Function
        Public Sub SetMapFrame(ByVal MapFrame As IMapFrame)
            m_settings = ElementSettings.Read(MapFrame, "MapSeries")
        End Sub
        Public ReadOnly Property StartingPage As Integer
            Get
                Return m_settings.GetProperty("StartingPage")
            End Get
        End Property
        Public ReadOnly Property PageCount As Integer
            Get
                Return m_settings.GetProperty("PageCount")
            End Get
        End Property
    End Class
End Namespace

Namespace FENDEVEXThemes
    ''' <summary>
    ''' A thematic frame holds "Themes": ThemeIDs and ThemeNames in the same order, one page per
    ''' theme, and ActiveTheme, an ID.
    ''' </summary>
    Public Class FENDEVEXThematicSeriesManager
        Private m_settings As IPropertySet

        Public Function IsThematicSeriesFrame(ByVal MapFrame As IMapFrame) As Boolean
            Return ElementSettings.Read(MapFrame, "Themes") IsNot Nothing
        End Function
        Public Function CanDrawThemes(ByVal MapFrame As IMapFrame) As Boolean
            Return ElementSettings.Read(MapFrame, "Themes").GetProperty("ThemeIDs").Length > 0
        End Function
        Public Sub Reset()
            m_settings = Nothing
        End Sub
        Public Sub SetMapFrame(ByVal MapFrame As IMapFrame)
            m_settings = ElementSettings.Read(MapFrame, "Themes")
        End Sub
        Private ReadOnly Property ThemeIDs As String()
            Get
                Return m_settings.GetProperty("ThemeIDs")
            End Get
        End Property
        Public ReadOnly Property PageCount As Integer
            Get
                Return ThemeIDs.Length
            End Get
        End Property
        Public ReadOnly Property ThemeID(ByVal Page As Integer) As String
            Get
                Return ThemeIDs(Page - 1)
            End Get
        End Property
        Public ReadOnly Property ThemePageNumber(ByVal ID As String) As Integer
            Get
                Return Array.IndexOf(ThemeIDs, ID) + 1
            End Get
        End Property
        Public ReadOnly Property ThemeName(ByVal ID As String) As String
            Get
                Return m_settings.GetProperty("ThemeNames")(ThemePageNumber(ID) - 1)
            End Get
        End Property
        Public ReadOnly Property ActiveTheme As String
            Get
                Return m_settings.GetProperty("ActiveTheme")
            End Get
        End Property
        Public Sub SetActiveTheme(ByVal ID As String)
            m_settings.SetProperty("ActiveTheme", ID)
        End Sub
    End Class
End Namespace

Namespace FENDEVEXSeriesIndex
    ''' <summary>
    ''' A series index group element holds "SeriesIndex": PageNames, one per page, and DefaultPage.
    ''' </summary>
    Public Class FENDEVEXSeriesIndexManager
        Inherits PagedSettingsManager

        Public Function IsSeriesIndexElement(ByVal GroupElement As IGroupElement) As Boolean
            Return ElementSettings.Read(GroupElement, "SeriesIndex") IsNot Nothing
        End Function
        Public Function CanDrawIndex(ByVal GroupElement As IGroupElement) As Boolean
            Return ElementSettings.Read(GroupElement, "SeriesIndex").GetProperty("PageNames").Length > 0
        End Function
        Public Sub SetIndexElement(ByVal GroupElement As IGroupElement)
            m_settings = ElementSettings.Read(GroupElement, "SeriesIndex")
        End Sub
        Public ReadOnly Property PageCount As Integer
            Get
                Return m_settings.GetProperty("PageNames").Length
            End Get
        End Property
    End Class
End Namespace

Namespace MLCTOCLayouts
    ''' <summary>
    ''' ActiveKey is the key of the layout shown as open in the document, "" when none; the host
    ''' sets it, and every manager sees the same.
    ''' </summary>
    Public Class MLCTOCLayoutsManager
        Private Shared s_activeKey As String = ""

        Public Property ActiveKey As String
            Get
                Return s_activeKey
            End Get
            Set(ByVal value As String)
                s_activeKey = value
            End Set
        End Property
    End Class
End Namespace
