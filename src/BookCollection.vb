' Keeps a module-wide registry of books, sections and page layouts in parallel collections, saves
' it to and loads it from a variant stream, and turns the layouts of a section into an ordered
' list of pages. InitializeBookCollection must run before any add, load or query, since every
' routine uses the collections directly and ClearBookCollection sets them back to Nothing. Adds,
' renames, reorders and cascading deletes keep each ordered key list in step with its keyed
' lookups. Page work starts from GetSectionPageTemplates, which merges the pages of a section's
' master layout with those of its other layouts. It takes each layout's page count from a scan of
' that layout's graphics for map series, thematic and series index frames. The page naming,
' default page and section start page routines repeat the same scan and reuse those counts, so
' they number pages the same way.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem


''' <summary>
''' Books, sections and layouts are linked only through their keys: a section key is its book key
''' followed by "Section", and a layout key its section key followed by "Template", so the parent key
''' is the part before the first of these words, not any text prefix. Order lives only
''' in the *Keys collections, and the name, property, layout and template collections are looked up
''' by key. Keys must be unique within a collection, because Collection.Add raises an error on a
''' duplicate key.
''' </summary>
Module BookCollection
    ''' <summary>
    ''' Holds every layout key in user order. Items are added without a key, so a duplicate is
    ''' caught only when the same key is added to the keyed lookups next to it.
    ''' </summary>
    Dim LayoutKeys As Collection
    ''' <summary>
    ''' LayoutNames, Layouts and LayoutTemplates each hold one entry per layout key, added in the
    ''' same step as LayoutKeys. Their own item order means nothing, so replacing an entry by Remove
    ''' and Add is harmless.
    ''' </summary>
    Dim LayoutNames As Collection
    Dim Layouts As Collection
    Dim LayoutTemplates As Collection
    ''' <summary>
    ''' The order of BookKeys is the book order. BookNames and BookProperties are looked up by the
    ''' same keys.
    ''' </summary>
    Dim BookKeys As Collection
    Dim BookNames As Collection
    Dim BookProperties As Collection
    ''' <summary>
    ''' Holds the sections of all books in one list. A book's section order is the order in which
    ''' its keys appear once filtered by GetParentBookKey.
    ''' </summary>
    Dim SectionKeys As Collection
    Dim SectionNames As Collection
    ''' <summary>
    ''' Each section property set is read here for "MasterTemplate", "ContinuePageNumbers" and
    ''' "NewPageNumber". It also holds one nested property set under each non-master layout key of
    ''' the section.
    ''' </summary>
    Dim SectionProperties As Collection
    ''' <summary>
    ''' SaveBookCollection writes this value first, and LoadBookCollection ignores any stream whose
    ''' version is greater.
    ''' </summary>
    Private Const c_PersistVersion As Short = 1
    ''' <summary>
    ''' Replaces all ten collections with empty ones and drops anything held before. It must run
    ''' before any Add, Load or lookup here.
    ''' </summary>
    Sub InitializeBookCollection()
        LayoutKeys = New Collection
        LayoutNames = New Collection
        Layouts = New Collection
        LayoutTemplates = New Collection
        BookKeys = New Collection
        BookNames = New Collection
        BookProperties = New Collection
        SectionKeys = New Collection
        SectionNames = New Collection
        SectionProperties = New Collection
    End Sub
    ''' <summary>
    ''' After this call, any routine in the module fails on member access until
    ''' InitializeBookCollection runs again.
    ''' </summary>
    Sub ClearBookCollection()
        LayoutKeys = Nothing
        LayoutNames = Nothing
        Layouts = Nothing
        LayoutTemplates = Nothing
        BookKeys = Nothing
        BookNames = Nothing
        BookProperties = Nothing
        SectionKeys = Nothing
        SectionNames = Nothing
        SectionProperties = Nothing
    End Sub
    ''' <summary>
    ''' These getters return the module's own collection objects rather than copies. A caller that
    ''' adds or removes items changes the registry itself and can break the pairing between key
    ''' lists and lookups.
    ''' </summary>
    Function GetAllLayoutKeys() As Collection
        GetAllLayoutKeys = LayoutKeys
    End Function
    Function GetAllLayoutNames() As Collection
        GetAllLayoutNames = LayoutNames
    End Function
    Function GetAllSectionKeys() As Collection
        GetAllSectionKeys = SectionKeys
    End Function
    Function GetAllSectionNames() As Collection
        GetAllSectionNames = SectionNames
    End Function
    Function GetAllSectionProperties() As Collection
        GetAllSectionProperties = SectionProperties
    End Function
    ''' <summary>
    ''' Returns a new, unkeyed collection, so callers can reorder it without touching LayoutKeys;
    ''' ChangeLayoutPosition relies on this. A section with no layouts gives an empty collection,
    ''' not Nothing.
    ''' </summary>
    Function GetLayoutKeys(ByRef SectionKey As String) As Collection
        Dim Col As New Collection
        Dim i
        Dim Key As String
        For i = 1 To LayoutKeys.Count
            Key = LayoutKeys.Item(i)
            ' Layouts belong to the section whose key comes before "Template" in theirs, compared
            ' without case under Option Compare Text. The result keeps the order of LayoutKeys.
            If GetParentSectionKey(Key) = SectionKey Then Col.Add(Key)
        Next i
        GetLayoutKeys = Col
    End Function
    ''' <summary>
    ''' Filters SectionKeys by parent book key, compared without case, into a new collection in book
    ''' order. An unknown book gives an empty collection.
    ''' </summary>
    Function GetSectionKeys(ByRef BookKey As String) As Collection
        Dim Col As New Collection
        Dim i
        Dim Key As String
        For i = 1 To SectionKeys.Count
            Key = SectionKeys.Item(i)
            If GetParentBookKey(Key) = BookKey Then Col.Add(Key)
        Next i
        GetSectionKeys = Col
    End Function
    Function GetBookKeys() As Collection
        GetBookKeys = BookKeys
    End Function
    ''' <summary>
    ''' Names come back keyed by layout key and in LayoutKeys order, so callers can read them by
    ''' position or by key. A layout key missing from LayoutNames raises at Item.
    ''' </summary>
    Function GetLayoutNames(ByRef SectionKey As String) As Collection
        Dim Col As New Collection
        Dim ColNames As New Collection
        Dim i
        Dim Key As String
        Dim Name As String
        'Collect layout keys belonging to this section
        For i = 1 To LayoutKeys.Count
            Key = LayoutKeys.Item(i)
            If GetParentSectionKey(Key) = SectionKey Then Col.Add(Key)
        Next i
        'Translate keys to names and add them to a new collection
        For i = 1 To Col.Count
            Key = Col.Item(i)
            Name = LayoutNames.Item(Key)
            ColNames.Add(Name, Key)
        Next i
        GetLayoutNames = ColNames
    End Function
    ''' <summary>
    ''' Builds its list in the same way as GetLayoutNames, but for the sections of one book, keyed
    ''' by section key.
    ''' </summary>
    Function GetSectionNames(ByRef BookKey As String) As Collection
        Dim Col As New Collection
        Dim ColNames As New Collection
        Dim i
        Dim Key As String
        Dim Name As String
        'Collect section keys belonging to this book
        For i = 1 To SectionKeys.Count
            Key = SectionKeys.Item(i)
            If GetParentBookKey(Key) = BookKey Then Col.Add(Key)
        Next i
        'Translate keys to names and add them to a new collection
        For i = 1 To Col.Count
            Key = Col.Item(i)
            Name = SectionNames.Item(Key)
            ColNames.Add(Name, Key)
        Next i
        GetSectionNames = ColNames
    End Function
    Function GetBookNames() As Collection
        GetBookNames = BookNames
    End Function
    Function GetLayouts() As Collection
        GetLayouts = Layouts
    End Function
    Function GetLayoutTemplates() As Collection
        GetLayoutTemplates = LayoutTemplates
    End Function
    ''' <summary>
    ''' Reads in exactly the order SaveBookCollection writes. For each layout it reads the key,
    ''' name, page layout and template; for each book and each section it reads the key, name and
    ''' property set. Entries are appended to whatever the collections already hold, so a key
    ''' already present raises at the keyed Add, and the items read before it stay loaded.
    ''' </summary>
    Sub LoadBookCollection(ByVal Stream As IVariantStream)
        Dim lg As Integer, li As Integer, lh As Integer
        Dim Key As String
        Dim Name As String
        Dim Layout As IPageLayout
        Dim Properties As IPropertySet
        Dim Template As String
        Dim lNumberOfLayouts As Integer
        Dim lNumberOfBooks As Integer
        Dim lNumberOfSections As Integer
        Dim Version As Integer
        ' Streams of version 1 or lower are read with the same layout. A newer stream returns
        ' before anything past the version is read, leaving the collections unchanged.
        Version = Stream.Read
        If Version > c_PersistVersion Then Exit Sub
        'Read layouts
        lNumberOfLayouts = Stream.Read
        For lh = 1 To lNumberOfLayouts
            Key = Stream.Read
            ' The key goes into the ordered list and, under the same key, into each lookup, so all
            ' four layout collections keep the same count.
            LayoutKeys.Add(Key)
            Name = Stream.Read
            LayoutNames.Add(Name, Key)
            Layout = Stream.Read
            Layouts.Add(Layout, Key)
            Template = Stream.Read
            LayoutTemplates.Add(Template, Key)
        Next lh
        'Read books
        lNumberOfBooks = Stream.Read
        For lg = 1 To lNumberOfBooks
            Key = Stream.Read
            BookKeys.Add(Key)
            Name = Stream.Read
            BookNames.Add(Name, Key)
            Properties = Stream.Read
            BookProperties.Add(Properties, Key)
        Next lg
        'Read sections
        lNumberOfSections = Stream.Read
        For li = 1 To lNumberOfSections
            Key = Stream.Read
            SectionKeys.Add(Key)
            Name = Stream.Read
            SectionNames.Add(Name, Key)
            Properties = Stream.Read
            SectionProperties.Add(Properties, Key)
        Next li
    End Sub
    ''' <summary>
    ''' Each record writes its key before its values, so LoadBookCollection can key the lookups as
    ''' it reads them.
    ''' </summary>
    Sub SaveBookCollection(ByVal Stream As IVariantStream)
        Dim li As Integer, lh As Integer, lg As Integer
        Dim Key As String
        Dim Count As Integer
        'Persistence Version
        Stream.Write(c_PersistVersion)
        'Layouts collection
        Count = Layouts.Count
        Stream.Write(Count)
        For lh = 1 To Count
            Key = LayoutKeys.Item(lh)
            Stream.Write(Key)
            Stream.Write(LayoutNames.Item(Key))
            Stream.Write(Layouts.Item(Key))
            Stream.Write(LayoutTemplates.Item(Key))
        Next lh
        'Books collection
        Count = BookProperties.Count
        Stream.Write(Count)
        For lg = 1 To Count
            Key = BookKeys.Item(lg)
            Stream.Write(Key)
            Stream.Write(BookNames.Item(Key))
            Stream.Write(BookProperties.Item(Key))
        Next lg
        'Sections collection
        Count = SectionProperties.Count
        Stream.Write(Count)
        For li = 1 To Count
            Key = SectionKeys.Item(li)
            Stream.Write(Key)
            Stream.Write(SectionNames.Item(Key))
            Stream.Write(SectionProperties.Item(Key))
        Next li
    End Sub

    ''' <summary>
    ''' Appends the layout at the end of the layout order. Parent lookups find its section only if
    ''' the key is the section key followed by "Template". A duplicate key raises at
    ''' LayoutNames.Add.
    ''' </summary>
    Sub AddLayout(ByRef Key As String, ByRef Name As String, ByRef Layout As IPageLayout, ByRef Template As String)
        LayoutKeys.Add(Key)
        LayoutNames.Add(Name, Key)
        Layouts.Add(Layout, Key)
        LayoutTemplates.Add(Template, Key)
    End Sub
    ''' <summary>
    ''' Appends the section at the end of SectionKeys. The key must be its book key followed by
    ''' "Section" for GetParentBookKey to place it in the right book.
    ''' </summary>
    Sub AddSection(ByRef Key As String, ByRef Name As String, ByRef Properties As IPropertySet)
        SectionKeys.Add(Key)
        SectionNames.Add(Name, Key)
        SectionProperties.Add(Properties, Key)
    End Sub
    ''' <summary>
    ''' Appends the book at the end of the book order. A key already used raises at BookNames.Add.
    ''' </summary>
    Sub AddBook(ByRef Key As String, ByRef Name As String, ByRef Properties As IPropertySet)
        BookKeys.Add(Key)
        BookNames.Add(Name, Key)
        BookProperties.Add(Properties, Key)
    End Sub
    ''' <summary>
    ''' Removes the layout from all four collections and then repairs its section's
    ''' "MasterTemplate". If that property named the deleted layout, the section's first remaining
    ''' layout takes over, or an empty string when none is left. An unknown key returns before
    ''' anything changes.
    ''' </summary>
    Sub DeleteLayout(ByRef Key As String)
        Dim i
        Dim LocalIndex
        Dim Found As Boolean
        Dim ParentKey As String
        Dim ParentProperties As IPropertySet
        Dim ParentDefaultTemplate As String
        Dim Col As Collection
        'Check existence
        For i = 1 To LayoutKeys.Count
            ' The comparison ignores case under Option Compare Text. Removal is by index because
            ' the items in LayoutKeys carry no keys.
            If Key = LayoutKeys.Item(i) Then
                Found = True
                LocalIndex = i
                Exit For
            End If
        Next i
        If Found Then
            LayoutKeys.Remove(LocalIndex)
        Else
            Exit Sub
        End If
        'Remove properties
        LayoutNames.Remove(Key)
        Layouts.Remove(Key)
        LayoutTemplates.Remove(Key)
        'Adjust parent section masterTemplate property
        ParentKey = GetParentSectionKey(Key)
        ParentProperties = SectionProperties.Item(ParentKey)
        ParentDefaultTemplate = ParentProperties.GetProperty("MasterTemplate")
        ' Example: a section with layouts A, B and C and master A; deleting A leaves B and C, so B
        ' becomes the master.
        If Key = ParentDefaultTemplate Then
            Col = GetLayoutKeys(ParentKey)
            If Col.Count = 0 Then
                ParentDefaultTemplate = ""
            Else
                ParentDefaultTemplate = Col.Item(1)
            End If
            ParentProperties.SetProperty("MasterTemplate", ParentDefaultTemplate)
            ' The property set was already changed in place through ParentProperties. Remove and
            ' Add store it again under the same key.
            SectionProperties.Remove(ParentKey)
            SectionProperties.Add(ParentProperties, ParentKey)
        End If
    End Sub
    ''' <summary>
    ''' Cascades the delete: every layout whose parent section key matches is removed through
    ''' DeleteLayout, and then the section's name and properties go. An unknown key changes nothing.
    ''' </summary>
    Sub DeleteSection(ByRef Key As String)
        Dim i
        Dim TempKey As String
        Dim LocalIndex
        Dim Found As Boolean
        Dim Col As Collection

        'Check existence
        For i = 1 To SectionKeys.Count
            If Key = SectionKeys.Item(i) Then
                Found = True
                LocalIndex = i
                Exit For
            End If
        Next i
        If Found Then
            SectionKeys.Remove(LocalIndex)
        Else
            Exit Sub
        End If

        'Remove associated layouts
        Col = New Collection
        For i = 1 To LayoutKeys.Count
            TempKey = LayoutKeys.Item(i)
            Col.Add(TempKey)
        Next i
        For i = 1 To Col.Count
            TempKey = Col.Item(i)
            ' Layouts are deleted before the section's properties so DeleteLayout can still read
            ' and rewrite the section's "MasterTemplate".
            If GetParentSectionKey(TempKey) = Key Then DeleteLayout(TempKey)
        Next i

        'Remove properties
        SectionNames.Remove(Key)
        SectionProperties.Remove(Key)
    End Sub
    ''' <summary>
    ''' Removes the book and then, through DeleteSection, every section of that book and every
    ''' layout of those sections. The book's name and properties can go first because DeleteSection
    ''' never reads them.
    ''' </summary>
    Sub DeleteBook(ByRef Key As String)
        Dim i
        Dim TempKey As String
        Dim LocalIndex
        Dim Found As Boolean
        Dim Col As Collection

        'Check existence
        For i = 1 To BookKeys.Count
            If Key = BookKeys.Item(i) Then
                Found = True
                LocalIndex = i
                Exit For
            End If
        Next i
        If Found Then
            BookKeys.Remove(LocalIndex)
        Else
            Exit Sub
        End If

        'Remove properties
        BookNames.Remove(Key)
        BookProperties.Remove(Key)


        'Remove associated sections
        Col = New Collection
        For i = 1 To SectionKeys.Count
            TempKey = SectionKeys.Item(i)
            Col.Add(TempKey)
        Next i
        For i = 1 To Col.Count
            TempKey = Col.Item(i)
            If GetParentBookKey(TempKey) = Key Then DeleteSection(TempKey)
        Next i
    End Sub
    ''' <summary>
    ''' Collection items cannot be replaced in place, so each Change and Update routine removes the
    ''' entry and adds the new value under the same key. A key not present raises at Remove before
    ''' anything is added. The entry moves to the end of its lookup, which does not matter because
    ''' order is kept only in the key lists.
    ''' </summary>
    Sub ChangeLayoutName(ByRef Key As String, ByRef Name As String)
        LayoutNames.Remove(Key)
        LayoutNames.Add(Name, Key)
    End Sub
    Sub ChangeSectionName(ByRef Key As String, ByRef Name As String)
        SectionNames.Remove(Key)
        SectionNames.Add(Name, Key)
    End Sub
    Sub ChangeSectionProperties(ByRef Key As String, ByRef Properties As IPropertySet)
        SectionProperties.Remove(Key)
        SectionProperties.Add(Properties, Key)
    End Sub
    Sub ChangeBookProperties(ByRef Key As String, ByRef Properties As IPropertySet)
        BookProperties.Remove(Key)
        BookProperties.Add(Properties, Key)
    End Sub
    Sub ChangeBookName(ByRef Key As String, ByRef Name As String)
        BookNames.Remove(Key)
        BookNames.Add(Name, Key)
    End Sub
    ''' <summary>
    ''' Swaps only the stored page layout object. The layout's name, template and position stay as
    ''' they were.
    ''' </summary>
    Sub UpdateLayout(ByRef Key As String, ByRef Layout As IPageLayout)
        'Remove old version of layout
        Layouts.Remove(Key)
        'Replace with new version
        Layouts.Add(Layout, Key)
    End Sub
    Sub UpdateSection(ByRef Key As String, ByRef Properties As IPropertySet)
        'Remove old version of section
        SectionProperties.Remove(Key)
        'Replace with new version
        SectionProperties.Add(Properties, Key)
    End Sub
    Sub UpdateBook(ByRef Key As String, ByRef Properties As IPropertySet)
        'Remove old version of book
        BookProperties.Remove(Key)
        'Replace with new version
        BookProperties.Add(Properties, Key)
    End Sub
    ''' <summary>
    ''' Move is compared with the values of the move enumeration, and any other value leaves the
    ''' order unchanged. Example: with books A, B, C, moving B down removes it (A, C) and adds it
    ''' after position 2, giving A, C, B. Moving B up adds it before position 1, giving B, A, C.
    ''' </summary>
    Sub ChangeBookPosition(ByRef BookKey As String, ByRef Move As Object)
        Dim i
        Dim TempKey As String
        Dim CurrentPosition As Object = 0
        For i = 1 To BookKeys.Count
            TempKey = BookKeys.Item(i)
            If TempKey = BookKey Then
                CurrentPosition = i
                Exit For
            End If
        Next i
        ' CurrentPosition starts at 0, so a key not in BookKeys exits here with no change.
        If CurrentPosition = 0 Then Exit Sub
        ' The first book does not move up, nor the last book down.
        If Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveUp And CurrentPosition > 1 Then
            BookKeys.Remove(CurrentPosition)
            BookKeys.Add(BookKey, , CurrentPosition - 1)
            Exit Sub
        End If
        If Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveDown And CurrentPosition < BookKeys.Count Then
            BookKeys.Remove(CurrentPosition)
            BookKeys.Add(BookKey, , , CurrentPosition)
            Exit Sub
        End If
        If Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveTop Then
            BookKeys.Remove(CurrentPosition)
            BookKeys.Add(BookKey, , 1)
            Exit Sub
        End If
        If Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveBottom Then
            BookKeys.Remove(CurrentPosition)
            BookKeys.Add(BookKey)
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Reorders a section only among the sections of its own book. It works on the filtered list
    ''' from GetSectionKeys and then rewrites SectionKeys: this book's sections are removed and
    ''' appended at the end in the new order. The other books keep their relative order, and every
    ''' per-book query filters by parent key, so the move to the end has no effect on them.
    ''' </summary>
    Sub ChangeSectionPosition(ByRef SectionKey As String, ByRef Move As Object)
        Dim i
        Dim j
        Dim Key As String
        Dim CurrentPosition As Object = 0
        Dim BookKey As String
        Dim Col As Collection
        'Find current position for the provided section key
        BookKey = GetParentBookKey(SectionKey)
        Col = GetSectionKeys(BookKey)
        For i = 1 To Col.Count
            Key = Col.Item(i)
            If Key = SectionKey Then
                CurrentPosition = i
                Exit For
            End If
        Next i
        If CurrentPosition = 0 Then Exit Sub
        'Change the current position
        If Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveUp And CurrentPosition > 1 Then
            Col.Remove(CurrentPosition)
            Col.Add(SectionKey, , CurrentPosition - 1)
        ElseIf Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveDown And CurrentPosition < Col.Count Then
            Col.Remove(CurrentPosition)
            Col.Add(SectionKey, , , CurrentPosition)
        ElseIf Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveTop Then
            Col.Remove(CurrentPosition)
            Col.Add(SectionKey, , 1)
        ElseIf Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveBottom Then
            Col.Remove(CurrentPosition)
            Col.Add(SectionKey)
        End If
        'Delete the sections in the master collection
        For i = 1 To Col.Count
            CurrentPosition = 0
            For j = 1 To SectionKeys.Count
                Key = SectionKeys.Item(j)
                If GetParentBookKey(Key) = BookKey Then
                    CurrentPosition = j
                    Exit For
                End If
            Next j
            If CurrentPosition > 0 Then
                SectionKeys.Remove(CurrentPosition)
            End If
        Next i
        'Add the sections for this book back in the correct order
        For i = 1 To Col.Count
            Key = Col.Item(i)
            SectionKeys.Add(Key)
        Next i
    End Sub
    ''' <summary>
    ''' Works like ChangeSectionPosition, but for the layouts of one section. The section's layouts
    ''' end up at the end of LayoutKeys in their new order.
    ''' </summary>
    Sub ChangeLayoutPosition(ByRef LayoutKey As String, ByRef Move As Object)
        Dim i
        Dim j
        Dim Key As String
        Dim CurrentPosition As Object = 0
        Dim SectionKey As String
        Dim Col As Collection
        'Find current position for the provided layout key
        SectionKey = GetParentSectionKey(LayoutKey)
        Col = GetLayoutKeys(SectionKey)
        For i = 1 To Col.Count
            Key = Col.Item(i)
            If Key = LayoutKey Then
                CurrentPosition = i
                Exit For
            End If
        Next i
        If CurrentPosition = 0 Then Exit Sub
        'Change the current position
        If Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveUp And CurrentPosition > 1 Then
            Col.Remove(CurrentPosition)
            Col.Add(LayoutKey, , CurrentPosition - 1)
        ElseIf Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveDown And CurrentPosition < Col.Count Then
            Col.Remove(CurrentPosition)
            Col.Add(LayoutKey, , , CurrentPosition)
        ElseIf Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveTop Then
            Col.Remove(CurrentPosition)
            Col.Add(LayoutKey, , 1)
        ElseIf Move = FENDEVEXBookLayoutManager.FENDEVEX_Move.MoveBottom Then
            Col.Remove(CurrentPosition)
            Col.Add(LayoutKey)
        End If
        'Delete the layout in the master collection
        For i = 1 To Col.Count
            CurrentPosition = 0
            For j = 1 To LayoutKeys.Count
                Key = LayoutKeys.Item(j)
                If GetParentSectionKey(Key) = SectionKey Then
                    CurrentPosition = j
                    Exit For
                End If
            Next j
            If CurrentPosition > 0 Then
                LayoutKeys.Remove(CurrentPosition)
            End If
        Next i
        'Add the layouts for this section back in the correct order
        For i = 1 To Col.Count
            Key = Col.Item(i)
            LayoutKeys.Add(Key)
        Next i
    End Sub
    Function CountBooks()
        CountBooks = BookKeys.Count
    End Function
    ''' <summary>
    ''' Scans every section key and counts those whose parent book key matches, compared without
    ''' case. An unknown book gives 0.
    ''' </summary>
    Function CountSections(ByRef BookKey As String)
        Dim i
        Dim LocalCount As Integer
        For i = 1 To SectionKeys.Count
            If GetParentBookKey(SectionKeys.Item(i)) = BookKey Then LocalCount = LocalCount + 1
        Next i
        CountSections = LocalCount
    End Function
    ''' <summary>
    ''' Counts the layouts whose parent section key matches in the same way. An unknown section
    ''' gives 0.
    ''' </summary>
    Function CountLayouts(ByRef SectionKey As String)
        Dim i
        Dim LocalCount As Integer
        For i = 1 To LayoutKeys.Count
            If GetParentSectionKey(LayoutKeys.Item(i)) = SectionKey Then LocalCount = LocalCount + 1
        Next i
        CountLayouts = LocalCount
    End Function
    Function CountAllLayouts()
        CountAllLayouts = LayoutKeys.Count
    End Function
    ''' <summary>
    ''' Keeps the text before the first "Template", found without case. Example:
    ''' "Book1Section2Template3" gives "Book1Section2". A key without "Template" makes InStr return
    ''' 0, so Left is called with length -1 and raises.
    ''' </summary>
    Function GetParentSectionKey(ByRef LayoutKey As String) As String
        GetParentSectionKey = Left(LayoutKey, InStr(LayoutKey, "Template", vbTextCompare) - 1)
    End Function
    ''' <summary>
    ''' Keeps the text before the first "Section". Example: "Book1Section2" gives "Book1". A layout
    ''' key such as "Book1Section2Template3" also gives "Book1", because it starts with its section
    ''' key.
    ''' </summary>
    Function GetParentBookKey(ByRef SectionKey As String) As String
        GetParentBookKey = Left(SectionKey, InStr(SectionKey, "Section", vbTextCompare) - 1)
    End Function
    ''' <summary>
    ''' The page count of one layout is built in three steps. First comes the highest last page over
    ''' its map series frames, StartingPage plus PageCount minus 1, and at least 1. That is
    ''' multiplied by the largest theme count, also at least 1. A series index frame with more pages
    ''' than the product then replaces it. Example: a map frame starting at 1 with 4 pages and a
    ''' theme frame of 3 themes give 12. An index frame of 10 pages leaves 12; one of 15 gives 15.
    ''' </summary>
    Function CountTemplatePages(ByVal TemplateKey As String)
        'Count total number of pages in the template
        Dim lh As Object, lh2 As Object
        Dim Cnt As Object, Cnt2 As Object, Cnt5 As Object
        Dim pElement As ESRI.ArcGIS.Carto.IElement, pElement2 As ESRI.ArcGIS.Carto.IElement
        Dim pEnumElement As ESRI.ArcGIS.Carto.IEnumElement, pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pGroupElement As ESRI.ArcGIS.Carto.IGroupElement, pGroupElement2 As ESRI.ArcGIS.Carto.IGroupElement
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame
        Dim pMapFrames As Collection
        Dim pMSM As FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        Dim pLTM As MLCTOCLayouts.MLCTOCLayoutsManager
        Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim ActiveLayout As String
        Dim pPageLayout As ESRI.ArcGIS.Carto.IPageLayout
        Dim pIndexFrames As Collection
        Dim pSIM As FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        Dim pThemFrames As Collection
        Dim pTSM As FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pLTM = New MLCTOCLayouts.MLCTOCLayoutsManager
        ActiveLayout = pLTM.ActiveKey
        Dim pAppRef As New ESRI.ArcGIS.Framework.AppRef
        Dim TheApp As ESRI.ArcGIS.Framework.IApplication = pAppRef
        ' If the layouts manager reports this key as active, the document's current page layout is
        ' scanned instead of the object held in Layouts. Any other key must exist in Layouts, or
        ' Item raises.
        If ActiveLayout = TemplateKey Then
            pMxDocument = TheApp.Document
            pPageLayout = pMxDocument.PageLayout
        Else
            pPageLayout = GetLayouts().Item(TemplateKey)
        End If

        'Get the number of pages defined on map frames
        pMapFrames = New Collection
        pIndexFrames = New Collection
        pThemFrames = New Collection
        pMSM = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        pSIM = New FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        pTSM = New FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pGraphicsContainer = pPageLayout
        ' Reset puts the container's enumeration at its first element before the Next loop.
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            ' Map frames are found at the top level, inside element enumerations and inside group
            ' elements one level deep. A frame kept only if its manager says it can draw. A frame
            ' that is both a map series and a thematic frame is added to both lists.
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IMapFrame Then
                pMapFrame = pElement
                If pMSM.IsMapSeriesFrame(pMapFrame) Then
                    If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                End If
                If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                    If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                End If
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IEnumElement Then
                'Check elements within this graphics enumeration
                pEnumElement = pElement
                pEnumElement.Reset()
                pElement2 = pEnumElement.Next
                Do Until pElement2 Is Nothing
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                    pElement2 = pEnumElement.Next
                Loop
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                'Check elements within this group element
                pGroupElement2 = pElement
                For lh2 = 0 To pGroupElement2.ElementCount - 1
                    pElement2 = pGroupElement2.Element(lh2)
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                Next lh2
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'Get the number of pages defined by series index frames
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                pGroupElement = pElement
                If pSIM.IsSeriesIndexElement(pGroupElement) Then
                    If pSIM.CanDrawIndex(pGroupElement) Then pIndexFrames.Add(pGroupElement)
                End If
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'Final page count needs to be the max page number defined by each frame
        Cnt = 1
        For lh = 1 To pMapFrames.Count
            pMapFrame = pMapFrames.Item(lh)
            ' Reset and SetMapFrame come before StartingPage and PageCount are read, so the
            ' manager reports values for this frame and not the previous one.
            pMSM.Reset()
            pMSM.SetMapFrame(pMapFrame)
            Cnt2 = pMSM.StartingPage + pMSM.PageCount - 1
            If Cnt2 > Cnt Then Cnt = Cnt2
        Next lh
        'Find the theme frame with the greatest number of pages using scale break through ranges
        Cnt5 = 1
        For lh = 1 To pThemFrames.Count
            pMapFrame = pThemFrames.Item(lh)
            pTSM.Reset()
            pTSM.SetMapFrame(pMapFrame)
            Cnt2 = pTSM.PageCount
            If Cnt2 > Cnt5 Then Cnt5 = Cnt2
        Next lh
        'Multiply the map page count by the theme page count
        Cnt = Cnt * Cnt5
        'Add in any multi-page series index frame pages
        For lh = 1 To pIndexFrames.Count
            pGroupElement = pIndexFrames.Item(lh)
            pSIM.Reset()
            pSIM.SetIndexElement(pGroupElement)
            Cnt2 = pSIM.PageCount
            If Cnt2 > Cnt Then Cnt = Cnt2
        Next lh
        'Set the return value
        CountTemplatePages = Cnt
    End Function
    ''' <summary>
    ''' Builds one display name per page of a layout, numbered from its section's starting page. Map
    ''' series pages go into pPageList and theme pages into pThemePageNames. Both are keyed by local
    ''' page number as text, first filled with absolute page numbers, then overwritten by frame page
    ''' names. With both kinds present, every theme is crossed with every map page. Otherwise only
    ''' one list is used, index pages add names past the count so far, and with no frames a single
    ''' number is returned. A MaxPageNumber above 0 caps each loop.
    ''' </summary>
    Function GetTemplatePageNames(ByVal TemplateKey As String, Optional ByRef MaxPageNumber As Integer = 0) As Collection
        Dim ForcedPageName, ThemeName As String
        Dim bHasForcedNames As Boolean
        Dim ActualPageNumber As Object
        Dim PageNumberOffset
        Dim lh As Object, lf As Object, lh2 As Object, x As Short, q As Object, lg As Object
        Dim Cnt As Object, Cnt2 As Object, Cnt5 As Object
        Dim pElement As ESRI.ArcGIS.Carto.IElement, pElement2 As ESRI.ArcGIS.Carto.IElement
        Dim pEnumElement As ESRI.ArcGIS.Carto.IEnumElement, pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pGroupElement As ESRI.ArcGIS.Carto.IGroupElement, pGroupElement2 As ESRI.ArcGIS.Carto.IGroupElement
        Dim ThemeTitle As String
        Dim pNewPageNames As Collection
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame
        Dim pMapFrames As Collection
        Dim pMSM As FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        Dim pPageList As ESRI.ArcGIS.esriSystem.IPropertySet
        Dim pThemePageNames As ESRI.ArcGIS.esriSystem.IPropertySet
        Dim pLTM As MLCTOCLayouts.MLCTOCLayoutsManager
        Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim ActiveLayout As String
        Dim pPageLayout As ESRI.ArcGIS.Carto.IPageLayout
        Dim pIndexFrames As Collection
        Dim pSIM As FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        Dim pThemFrames As Collection
        Dim pTSM As FENDEVEXThemes.FENDEVEXThematicSeriesManager
        Dim SectionKey As String
        pLTM = New MLCTOCLayouts.MLCTOCLayoutsManager
        ActiveLayout = pLTM.ActiveKey
        Dim pAppRef As New ESRI.ArcGIS.Framework.AppRef
        Dim TheApp As ESRI.ArcGIS.Framework.IApplication = pAppRef
        If ActiveLayout = TemplateKey Then
            pMxDocument = TheApp.Document
            pPageLayout = pMxDocument.PageLayout
        Else
            pPageLayout = GetLayouts().Item(TemplateKey)
        End If
        pMapFrames = New Collection
        pIndexFrames = New Collection
        pThemFrames = New Collection
        pMSM = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        pTSM = New FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pSIM = New FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        pGraphicsContainer = pPageLayout
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IMapFrame Then
                pMapFrame = pElement
                If pMSM.IsMapSeriesFrame(pMapFrame) Then
                    If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                End If
                If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                    If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                End If
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IEnumElement Then
                'Check elements within this graphics enumeration
                pEnumElement = pElement
                pEnumElement.Reset()
                pElement2 = pEnumElement.Next
                Do Until pElement2 Is Nothing
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                    pElement2 = pEnumElement.Next
                Loop
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                'Check elements within this group element
                pGroupElement2 = pElement
                For lh2 = 0 To pGroupElement2.ElementCount - 1
                    pElement2 = pGroupElement2.Element(lh2)
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                Next lh2
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'Get the number of pages defined by series index frames
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                pGroupElement = pElement
                If pSIM.IsSeriesIndexElement(pGroupElement) Then
                    If pSIM.CanDrawIndex(pGroupElement) Then pIndexFrames.Add(pGroupElement)
                End If
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'Get the starting page for this section
        SectionKey = GetParentSectionKey(TemplateKey)
        PageNumberOffset = GetStartingPageNumber(SectionKey)
        PageNumberOffset = PageNumberOffset - 1
        If PageNumberOffset < 0 Then PageNumberOffset = 0
        'Get the number of pages defined on map frames
        'Final page count needs to be the max page number defined by each frame
        Cnt = 1
        For lh = 1 To pMapFrames.Count
            pMapFrame = pMapFrames.Item(lh)
            pMSM.Reset()
            pMSM.SetMapFrame(pMapFrame)
            Cnt2 = pMSM.StartingPage + pMSM.PageCount - 1
            If Cnt2 > Cnt Then Cnt = Cnt2
        Next lh
        'Find the theme frame with the greatest number of pages
        Cnt5 = 1
        For lh = 1 To pThemFrames.Count
            pMapFrame = pThemFrames.Item(lh)
            pTSM.Reset()
            pTSM.SetMapFrame(pMapFrame)
            Cnt2 = pTSM.PageCount
            If Cnt2 > Cnt5 Then Cnt5 = Cnt2
        Next lh
        'MaxPageNumber has been set from a page list for this section/layout
        'Therefore, we want to store only the names associated with pages
        'within this page list and ignore theme interval page names
        'Add the page names to a property set
        pPageList = New ESRI.ArcGIS.esriSystem.PropertySet
        pThemePageNames = New ESRI.ArcGIS.esriSystem.PropertySet
        ' Example: offset 4 and Cnt 3 give "1" to "5", "2" to "6" and "3" to "7". These numbers
        ' stay as the names of any pages that no frame names.
        For lh = 1 To Cnt
            pPageList.SetProperty(CStr(lh), CStr(PageNumberOffset + lh))
            'Exit the loop when we have reached the next lowest value of maxpagenumber
            If MaxPageNumber > 0 And lh >= MaxPageNumber Then Exit For
        Next lh
        'Add map names to property set
        bHasForcedNames = False
        ' bHasForcedNames becomes True as soon as any map frame has page names, and later decides
        ' which name format is used.
        For lh = 1 To pMapFrames.Count
            pMapFrame = pMapFrames.Item(lh)
            If pMSM.HasPageNames(pMapFrame) Then
                bHasForcedNames = True
                pMSM.Reset()
                pMSM.SetMapFrame(pMapFrame)
                ActualPageNumber = pMSM.StartingPage
                For q = 1 To pMSM.PageCount
                    'Make a scale break name from this page
                    ForcedPageName = pPageList.GetProperty(CStr(q + ActualPageNumber - 1))
                    If Len(ForcedPageName) > Len(CStr((PageNumberOffset + q + ActualPageNumber - 1))) Then
                        ForcedPageName = ForcedPageName & " " & pMSM.PageName(q)
                    Else
                        ForcedPageName = pMSM.PageName(q)
                    End If
                    pPageList.SetProperty(CStr(q + ActualPageNumber - 1), ForcedPageName)
                    'Exit the loop when we have reached the next lowest value of maxpagenumber
                    If MaxPageNumber > 0 And q + ActualPageNumber - 1 >= MaxPageNumber Then Exit For
                Next q
            End If
        Next lh
        'Add theme names to property set
        For lh = 1 To Cnt5
            pThemePageNames.SetProperty(CStr(lh), CStr(PageNumberOffset + lh))
            'Exit the loop when we have reached the next lowest value of maxpagenumber
            If MaxPageNumber > 0 And lh >= MaxPageNumber Then Exit For
        Next lh
        For lh = 1 To pThemFrames.Count
            pMapFrame = pThemFrames.Item(lh)
            pTSM.Reset()
            pTSM.SetMapFrame(pMapFrame)
            For q = 1 To pTSM.PageCount
                'Make a theme name from this page
                ForcedPageName = pThemePageNames.GetProperty(CStr(q))
                ThemeName = pTSM.ThemeID(q)
                ' This is the same length test as for map pages, made against the theme's own page
                ' number.
                If Len(ForcedPageName) > Len(CStr(PageNumberOffset + q)) Then
                    ForcedPageName = ForcedPageName & " " & pTSM.ThemeName(ThemeName)
                Else
                    ForcedPageName = pTSM.ThemeName(ThemeName)
                End If
                pThemePageNames.SetProperty(CStr(q), ForcedPageName)
                'Exit the loop when we have reached the next lowest value of maxpagenumber
                If MaxPageNumber > 0 And q >= MaxPageNumber Then Exit For
            Next q
        Next lh
        'Now create the proper names collection
        pNewPageNames = New Collection
        ' When both kinds are present, theme q and map page lf map to absolute page offset +
        ' (q-1)*Cnt + lf, in step with the product in CountTemplatePages. Example: Cnt 3, offset
        ' 10, theme 2, page 1 gives x = 4, shown as "(14)". Without frame page names, the map part
        ' is its placeholder number, giving "Theme - Sheet: 11 (14)".
        If pThemFrames.Count > 0 And pMapFrames.Count > 0 Then
            For q = 1 To pThemePageNames.Count
                ThemeTitle = pThemePageNames.GetProperty(CStr(q))
                'Add the property set values from the map frame with the sub page number only
                For lf = 1 To pPageList.Count
                    ' For q = 1 the formula in the Else branch would give the same x. The first
                    ' branch only skips the multiply.
                    If q <= 1 Then
                        x = lf
                    Else
                        x = (q - 1) * Cnt + lf
                    End If
                    If bHasForcedNames Then
                        ForcedPageName = ThemeTitle & " - " & pPageList.GetProperty(CStr(lf)) & " (" & PageNumberOffset + x & ")"
                    Else
                        ForcedPageName = ThemeTitle & " - Sheet: " & pPageList.GetProperty(CStr(lf)) & " (" & PageNumberOffset + x & ")"
                    End If
                    pNewPageNames.Add(ForcedPageName)
                    If MaxPageNumber > 0 And pNewPageNames.Count >= MaxPageNumber Then Exit For
                Next lf
                'Exit from the loops if maxpagenumber is reached
                If MaxPageNumber > 0 And pNewPageNames.Count >= MaxPageNumber Then Exit For
            Next q
        Else
            ' With theme frames only, each theme name is followed by its absolute page number in
            ' parentheses.
            If pThemFrames.Count > 0 Then
                'Add the property set values from the theme frame
                For lh2 = 1 To Cnt5
                    pNewPageNames.Add(pThemePageNames.GetProperty(CStr(lh2)) & " (" & PageNumberOffset + lh2 & ")")
                    If MaxPageNumber > 0 And lh2 >= MaxPageNumber Then Exit For
                Next lh2
            Else
                ' With map frames only and no frame page names, the list values are already
                ' absolute page numbers, so no number in parentheses is added.
                If pMapFrames.Count > 0 Then
                    'add the property set values from the map frame
                    For lh2 = 1 To Cnt
                        If bHasForcedNames Then
                            pNewPageNames.Add(pPageList.GetProperty(CStr(lh2)) & " (" & PageNumberOffset + lh2 & ")")
                        Else
                            pNewPageNames.Add(pPageList.GetProperty(CStr(lh2)))
                        End If
                        If MaxPageNumber > 0 And lh2 >= MaxPageNumber Then Exit For
                    Next lh2
                End If
            End If
        End If
        'Collect all page names defined on series index frames
        If pIndexFrames.Count > 0 Then
            ' Index pages only extend the list: page lg is added only when the earlier sources
            ' gave fewer than lg names. Example: 3 names so far and an index frame of 5 pages adds
            ' index names for pages 4 and 5.
            For lh = 1 To pIndexFrames.Count
                pGroupElement = pIndexFrames.Item(lh)
                pSIM.Reset()
                pSIM.SetIndexElement(pGroupElement)
                For lg = 1 To pSIM.PageCount
                    If lg > pNewPageNames.Count Then
                        ForcedPageName = pSIM.PageName(lg) & " (" & PageNumberOffset + lg & ")"
                        pNewPageNames.Add(ForcedPageName)
                    End If
                    If MaxPageNumber > 0 And lg >= MaxPageNumber Then Exit For
                Next lg
            Next lh
        End If
        'If none of the three page types are present use the section/chapter page number
        'This can be true for a section that is not divided into pages.
        'The section page name would be the only page name
        If pIndexFrames.Count = 0 And pMapFrames.Count = 0 And pThemFrames.Count = 0 Then
            pNewPageNames.Add(CStr(PageNumberOffset + 1))
        End If
        GetTemplatePageNames = pNewPageNames
    End Function
    ''' <summary>
    ''' Gives the layout's default page in the same numbering CountTemplatePages uses. The map part
    ''' comes from StartingPage plus DefaultPage minus 1; the theme part is the page number of the
    ''' active theme. An index frame's DefaultPage, when present, replaces the result.
    ''' </summary>
    Function GetTemplateDefaultPage(ByVal TemplateKey As String)
        'Find the highest first page number
        Dim lh As Object, lh2 As Object
        Dim Cnt As Object, Cnt2 As Object, Cnt3 As Object, Cnt4 As Object
        Dim pElement As ESRI.ArcGIS.Carto.IElement, pElement2 As ESRI.ArcGIS.Carto.IElement
        Dim pEnumElement As ESRI.ArcGIS.Carto.IEnumElement, pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pGroupElement As ESRI.ArcGIS.Carto.IGroupElement, pGroupElement2 As ESRI.ArcGIS.Carto.IGroupElement
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame
        Dim pMapFrames As Collection
        Dim pMSM As FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        Dim pLTM As MLCTOCLayouts.MLCTOCLayoutsManager
        Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim ActiveLayout As String
        Dim pPageLayout As ESRI.ArcGIS.Carto.IPageLayout
        Dim pIndexFrames As Collection
        Dim pSIM As FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        Dim pThemFrames As Collection
        Dim DefaultTheme As String
        Dim pTSM As FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pLTM = New MLCTOCLayouts.MLCTOCLayoutsManager
        ActiveLayout = pLTM.ActiveKey
        Dim pAppRef As New ESRI.ArcGIS.Framework.AppRef
        Dim TheApp As ESRI.ArcGIS.Framework.IApplication = pAppRef
        If ActiveLayout = TemplateKey Then
            pMxDocument = TheApp.Document
            pPageLayout = pMxDocument.PageLayout
        Else
            pPageLayout = GetLayouts().Item(TemplateKey)
        End If

        'Get the number of pages defined on map frames
        pMapFrames = New Collection
        pIndexFrames = New Collection
        pThemFrames = New Collection
        pMSM = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        pSIM = New FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        pTSM = New FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pGraphicsContainer = pPageLayout
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IMapFrame Then
                pMapFrame = pElement
                If pMSM.IsMapSeriesFrame(pMapFrame) Then
                    If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                End If
                If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                    If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                End If
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IEnumElement Then
                'Check elements within this graphics enumeration
                pEnumElement = pElement
                pEnumElement.Reset()
                pElement2 = pEnumElement.Next
                Do Until pElement2 Is Nothing
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                    pElement2 = pEnumElement.Next
                Loop
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                'Check elements within this group element
                pGroupElement2 = pElement
                For lh2 = 0 To pGroupElement2.ElementCount - 1
                    pElement2 = pGroupElement2.Element(lh2)
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                Next lh2
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'Get the number of pages defined by series index frames
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                pGroupElement = pElement
                If pSIM.IsSeriesIndexElement(pGroupElement) Then
                    If pSIM.CanDrawIndex(pGroupElement) Then pIndexFrames.Add(pGroupElement)
                End If
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'get the maximum default page number for any map frame
        Cnt = 1
        Cnt3 = 1
        Cnt4 = 1
        For lh = 1 To pMapFrames.Count
            pMapFrame = pMapFrames.Item(lh)
            pMSM.Reset()
            pMSM.SetMapFrame(pMapFrame)
            Cnt2 = pMSM.StartingPage
            Cnt3 = pMSM.DefaultPage
            ' Each map frame overwrites Cnt, so with several map frames the last one in the list
            ' decides.
            Cnt = Cnt2 + Cnt3 - 1
        Next lh
        'find the page number of the active theme
        For lh = 1 To pThemFrames.Count
            pMapFrame = pThemFrames.Item(lh)
            pTSM.Reset()
            pTSM.SetMapFrame(pMapFrame)
            DefaultTheme = pTSM.ActiveTheme
            ' Each theme frame overwrites Cnt4 in the same way, so the last theme frame's active
            ' theme is used.
            Cnt4 = pTSM.ThemePageNumber(DefaultTheme)
        Next lh
        'determine if Cnt4 represents a page number greater than a map frame or less than
        'if it is less, we have to adjust it with the number of pages in each map frame
        If pThemFrames.Count >= 1 Then
            If Cnt4 > 1 Then
                If pMapFrames.Count > 0 Then
                    Cnt2 = 1
                    For lh = 1 To pMapFrames.Count
                        pMapFrame = pMapFrames.Item(lh)
                        pMSM.Reset()
                        pMSM.SetMapFrame(pMapFrame)
                        Cnt3 = pMSM.StartingPage + pMSM.PageCount - 1
                        If Cnt3 > Cnt2 Then Cnt2 = Cnt3
                    Next lh
                    Cnt = ((Cnt4 - 1) * Cnt2) + Cnt
                Else
                    Cnt = Cnt4
                End If
            Else
                If pMapFrames.Count > 0 Then
                    Cnt = Cnt
                Else
                    Cnt = 1
                End If
            End If
        Else
            If pMapFrames.Count > 0 Then
                Cnt = Cnt
            Else
                Cnt = 1
            End If
        End If
        'get the maximum default page number for any index frames
        For lh2 = 1 To pIndexFrames.Count
            pGroupElement = pIndexFrames.Item(lh2)
            pSIM.Reset()
            pSIM.SetIndexElement(pGroupElement)
            Cnt4 = pSIM.DefaultPage
            Cnt = Cnt4
        Next lh2
        'set the return value
        GetTemplateDefaultPage = Cnt
    End Function
    ''' <summary>
    ''' Takes an absolute page number in the numbering of GetTemplateDefaultPage and splits it into
    ''' an active theme and a map page. It then applies these to every qualifying frame of the
    ''' layout, found by the same scan as the page counters.
    ''' </summary>
    Sub ChangeTemplateDefaultPage(ByVal TemplateKey As String, ByRef PageNumber As Integer)
        Dim lh As Object, lh2 As Object
        Dim Cnt As Object, Cnt2 As Object
        Dim pElement As ESRI.ArcGIS.Carto.IElement, pElement2 As ESRI.ArcGIS.Carto.IElement
        Dim pEnumElement As ESRI.ArcGIS.Carto.IEnumElement, pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pGroupElement As ESRI.ArcGIS.Carto.IGroupElement, pGroupElement2 As ESRI.ArcGIS.Carto.IGroupElement
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame
        Dim pMapFrames As Collection
        Dim pMSM As FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        Dim pLTM As MLCTOCLayouts.MLCTOCLayoutsManager
        Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim ActiveLayout As String
        Dim pPageLayout As ESRI.ArcGIS.Carto.IPageLayout
        Dim pIndexFrames As Collection
        Dim pSIM As FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        Dim pThemFrames As Collection
        Dim DefaultTheme As String
        Dim pTSM As FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pLTM = New MLCTOCLayouts.MLCTOCLayoutsManager
        ActiveLayout = pLTM.ActiveKey
        Dim pAppRef As New ESRI.ArcGIS.Framework.AppRef
        Dim TheApp As ESRI.ArcGIS.Framework.IApplication = pAppRef
        If ActiveLayout = TemplateKey Then
            pMxDocument = TheApp.Document
            pPageLayout = pMxDocument.PageLayout
        Else
            pPageLayout = GetLayouts().Item(TemplateKey)
        End If

        'Get the number of pages defined on map frames
        pMapFrames = New Collection
        pIndexFrames = New Collection
        pThemFrames = New Collection
        pMSM = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        pSIM = New FENDEVEXSeriesIndex.FENDEVEXSeriesIndexManager
        pTSM = New FENDEVEXThemes.FENDEVEXThematicSeriesManager
        pGraphicsContainer = pPageLayout
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IMapFrame Then
                pMapFrame = pElement
                If pMSM.IsMapSeriesFrame(pMapFrame) Then
                    If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                End If
                If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                    If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                End If
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IEnumElement Then
                'Check elements within this graphics enumeration
                pEnumElement = pElement
                pEnumElement.Reset()
                pElement2 = pEnumElement.Next
                Do Until pElement2 Is Nothing
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                    pElement2 = pEnumElement.Next
                Loop
            ElseIf TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                'Check elements within this group element
                pGroupElement2 = pElement
                For lh2 = 0 To pGroupElement2.ElementCount - 1
                    pElement2 = pGroupElement2.Element(lh2)
                    If TypeOf pElement2 Is ESRI.ArcGIS.Carto.IMapFrame Then
                        pMapFrame = pElement2
                        If pMSM.IsMapSeriesFrame(pMapFrame) Then
                            If pMSM.CanDrawPages(pMapFrame) Then pMapFrames.Add(pMapFrame)
                        End If
                        If pTSM.IsThematicSeriesFrame(pMapFrame) Then
                            If pTSM.CanDrawThemes(pMapFrame) Then pThemFrames.Add(pMapFrame)
                        End If
                    End If
                Next lh2
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'Get the number of pages defined by series index frames
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then
                pGroupElement = pElement
                If pSIM.IsSeriesIndexElement(pGroupElement) Then
                    If pSIM.CanDrawIndex(pGroupElement) Then pIndexFrames.Add(pGroupElement)
                End If
            End If
            pElement = pGraphicsContainer.Next
        Loop
        'PageNumber has been provided
        'Create the key code used to set default page numbers
        Dim pFr As CDkey
        pFr = New CDkey
        pFr.Modulus = 609
        Dim pDte As Date
        pDte = DateAdd(DateInterval.Day, 1, Today)
        Dim pKey As String
        pKey = pFr.MakeKeyCode(Today, pDte, "MLCLML28H83F")

        If pMapFrames.Count > 0 And pThemFrames.Count > 0 Then
            'The map series and theme frames are present
            'Therefore, we have to treat the map series frames as the main objects
            'requiring pages and set multiple pages on each theme frame to represent
            'each theme frame
            Cnt = 1
            For lh = 1 To pMapFrames.Count
                pMapFrame = pMapFrames.Item(lh)
                pMSM.Reset()
                pMSM.SetMapFrame(pMapFrame)
                Cnt2 = pMSM.StartingPage + pMSM.PageCount - 1
                If Cnt2 > Cnt Then Cnt = Cnt2
            Next lh
            'Set the number of pages on each theme frame
            If PageNumber <= Cnt Then
                'The PageNumber provided falls within the limits of the map frames
                For lh = 1 To pThemFrames.Count
                    pMapFrame = pThemFrames.Item(lh)
                    pTSM.Reset()
                    pTSM.SetMapFrame(pMapFrame)
                    DefaultTheme = pTSM.ThemeID(1)
                    pTSM.SetActiveTheme(DefaultTheme)
                Next lh
                'Adjust the page number on the map frames
                For lh = 1 To pMapFrames.Count
                    pMapFrame = pMapFrames.Item(lh)
                    pMSM.Reset()
                    pMSM.SetMapFrame(pMapFrame)
                    ' Map series default pages are local to the frame, so PageNumber is shifted by
                    ' StartingPage. A page past the frame's last page is clamped to its last page, and
                    ' one before its first page to its first page.
                    If PageNumber > pMSM.StartingPage + pMSM.PageCount - 1 Then
                        pMSM.SetDefaultPageNumber(pMSM.PageCount, pKey)
                    ElseIf PageNumber < pMSM.StartingPage Then
                        pMSM.SetDefaultPageNumber(1, pKey)
                    Else
                        pMSM.SetDefaultPageNumber(PageNumber - pMSM.StartingPage + 1, pKey)
                    End If
                Next lh
            Else
                'The PageNumber provided falls outside the limits off the map frames
                'Set the theme frames to their default page number
                Dim iTp As Short
                ' iTp is the theme block that holds PageNumber, that is PageNumber / Cnt rounded
                ' up. The quotient is compared with its rounded value to detect exact multiples.
                ' Example: Cnt 4 and PageNumber 10 give 2.5, so iTp is 3; PageNumber 8 gives iTp
                ' 2.
                If PageNumber / Cnt = Math.Round(PageNumber / Cnt, 0) Then
                    iTp = Int(PageNumber / Cnt)
                Else
                    iTp = Int(PageNumber / Cnt) + 1
                End If
                For lh = 1 To pThemFrames.Count
                    pMapFrame = pThemFrames.Item(lh)
                    pTSM.Reset()
                    pTSM.SetMapFrame(pMapFrame)
                    ' A block past the frame's last theme selects the last theme.
                    If iTp > pTSM.PageCount Then
                        DefaultTheme = pTSM.ThemeID(pTSM.PageCount)
                        pTSM.SetActiveTheme(DefaultTheme)
                    Else
                        DefaultTheme = pTSM.ThemeID(iTp)
                        pTSM.SetActiveTheme(DefaultTheme)
                    End If
                Next lh
                'Adjust  the page number on the map frames
                Dim iPp As Short
                ' iPp is the position within the block. Example: 10 - (3-1)*4 = 2, and 8 - (2-1)*4
                ' = 4. It is then clamped against each map frame in the same way as PageNumber
                ' above.
                iPp = PageNumber - (iTp - 1) * Cnt
                For lh = 1 To pMapFrames.Count
                    pMapFrame = pMapFrames.Item(lh)
                    pMSM.Reset()
                    pMSM.SetMapFrame(pMapFrame)
                    If iPp > pMSM.StartingPage + pMSM.PageCount - 1 Then
                        pMSM.SetDefaultPageNumber(pMSM.PageCount, pKey)
                    ElseIf iPp < pMSM.StartingPage Then
                        pMSM.SetDefaultPageNumber(1, pKey)
                    Else
                        pMSM.SetDefaultPageNumber(iPp - pMSM.StartingPage + 1, pKey)
                    End If
                Next lh
            End If
        Else
            If pMapFrames.Count > 0 Then
                'Only map frames are present
                'Set the number of pages on each map frame
                For lh = 1 To pMapFrames.Count
                    pMapFrame = pMapFrames.Item(lh)
                    pMSM.Reset()
                    pMSM.SetMapFrame(pMapFrame)
                    If PageNumber > pMSM.StartingPage + pMSM.PageCount - 1 Then
                        pMSM.SetDefaultPageNumber(pMSM.PageCount, pKey)
                    ElseIf PageNumber < pMSM.StartingPage Then
                        pMSM.SetDefaultPageNumber(1, pKey)
                    Else
                        pMSM.SetDefaultPageNumber(PageNumber - pMSM.StartingPage + 1, pKey)
                    End If
                Next lh
            Else
                If pThemFrames.Count > 0 Then
                    'Only theme frames are present
                    'Set the number of pages on each theme frame
                    For lh = 1 To pThemFrames.Count
                        pMapFrame = pThemFrames.Item(lh)
                        pTSM.Reset()
                        pTSM.SetMapFrame(pMapFrame)
                        ' With theme frames only, PageNumber is taken as the theme number and
                        ' capped at the frame's last theme.
                        If PageNumber > pTSM.PageCount Then
                            DefaultTheme = pTSM.ThemeID(pTSM.PageCount)
                            pTSM.SetActiveTheme(DefaultTheme)
                        Else
                            DefaultTheme = pTSM.ThemeID(PageNumber)
                            pTSM.SetActiveTheme(DefaultTheme)
                        End If
                    Next lh
                End If
            End If
        End If
        'Set the default page number on any index frames
        For lh2 = 1 To pIndexFrames.Count
            pGroupElement = pIndexFrames.Item(lh2)
            pSIM.Reset()
            pSIM.SetIndexElement(pGroupElement)
            'Set the default page number to the provided page number
            If PageNumber > pSIM.PageCount Then
                pSIM.SetDefaultPageNumber(pSIM.PageCount, pKey)
            Else
                pSIM.SetDefaultPageNumber(PageNumber, pKey)
            End If
        Next lh2
    End Sub
    ''' <summary>
    ''' The section's page count is the length of its page list. A section with no layouts gets
    ''' Nothing from GetSectionPageTemplates and counts as 0.
    ''' </summary>
    Function CountSectionPages(ByVal SectionKey As String)
        Dim Col As Collection
        Col = GetSectionPageTemplates(SectionKey)
        If Col Is Nothing Then
            CountSectionPages = 0
        Else
            CountSectionPages = Col.Count
        End If
    End Function
    ''' <summary>
    ''' Adds up the page counts of the book's sections, taken in SectionKeys order. An unknown book
    ''' gives 0.
    ''' </summary>
    Function CountBookPages(ByVal BookKey As String)
        'Find the total number of pages in a book
        Dim ix As Object, Cnt As Object, SectionCol As Collection, SectionKey As String
        SectionCol = New Collection
        For ix = 1 To SectionKeys.Count
            SectionKey = SectionKeys.Item(ix)
            If GetParentBookKey(SectionKey) = BookKey Then
                SectionCol.Add(SectionKey)
            End If
        Next ix
        Cnt = 0
        For ix = 1 To SectionCol.Count
            SectionKey = SectionCol.Item(ix)
            Cnt = Cnt + CountSectionPages(SectionKey)
        Next ix
        CountBookPages = Cnt
    End Function
    ''' <summary>
    ''' Walks the book's sections in order up to the given one, adding each earlier section's page
    ''' count. A section whose "ContinuePageNumbers" is False restarts at its "NewPageNumber".
    ''' Example: S1 continues with 5 pages, S2 restarts at 100 with 3 pages, S3 continues. S1 starts
    ''' at 1, S2 at 100 and S3 at 103.
    ''' </summary>
    Function GetStartingPageNumber(ByRef SectionKey As String)
        Dim SectionNumberContinues As Boolean
        Dim NewSectionNumber As Integer
        Dim PartialStartNumber As Integer
        Dim Cnt2 As Integer, ix As Object
        Dim CurrentSectionKey As String
        Dim ColSections As Collection
        Dim pProps As ESRI.ArcGIS.esriSystem.IPropertySet
        Dim BookKey As String
        'Exit if invalid section key
        If Not ExistsInCollection(GetAllSectionKeys, SectionKey) Then
            GetStartingPageNumber = 0
            Exit Function
        End If
        BookKey = GetParentBookKey(SectionKey)
        ColSections = GetSectionKeys(BookKey)
        'Determine section start page number
        PartialStartNumber = 1
        For ix = 1 To ColSections.Count
            CurrentSectionKey = ColSections.Item(ix)
            pProps = SectionProperties.Item(CurrentSectionKey)
            SectionNumberContinues = pProps.GetProperty("ContinuePageNumbers")
            NewSectionNumber = pProps.GetProperty("NewPageNumber")
            ' The restart applies before the section's own pages are added, so a target section
            ' that restarts begins exactly at its NewPageNumber.
            If SectionNumberContinues = False Then PartialStartNumber = NewSectionNumber
            If CurrentSectionKey <> SectionKey Then
                Cnt2 = CountSectionPages(CurrentSectionKey)
                PartialStartNumber = PartialStartNumber + Cnt2
            Else
                Exit For
            End If
        Next ix
        GetStartingPageNumber = PartialStartNumber
    End Function
    ''' <summary>
    ''' Turns a page list such as "1, 3-5" into 1, 3, 4, 5. Spaces are removed first, then parts are
    ''' split at commas. A part with one dash is expanded by counting up from its first number until
    ''' one past the second. A single number is added as it is. Parts with more dashes, or that are
    ''' not numeric, are skipped. An empty string, or one with no usable part, returns Nothing.
    ''' </summary>
    Private Function ParseOutPages(ByRef sPageList As String) As Collection
        'returns a collection of page numbers
        Dim Pages() As String
        Dim wPage1, iPage1, iPage2 As Integer
        Dim iPage As Integer
        Dim wPages() As String
        Dim PageCol As Collection
        Dim sPageList2 As String
        Dim tPage() As String
        'check for 0 length string
        If Len(sPageList) = 0 Then Exit Function
        'Parse page list
        tPage = Split(sPageList, " ", , vbTextCompare)
        sPageList2 = Join(tPage, "")
        wPages = Split(sPageList2, ",", , vbTextCompare)
        PageCol = New Collection

        For iPage = 0 To UBound(wPages)
            Pages = Split(wPages(iPage), "-", , vbTextCompare)
            If UBound(Pages) = 1 Then
                If IsNumeric(Pages(0)) And IsNumeric(Pages(1)) Then
                    iPage1 = CShort(Pages(0))
                    iPage2 = CShort(Pages(1))
                    Do Until iPage1 = iPage2 + 1
                        PageCol.Add(iPage1)
                        iPage1 = iPage1 + 1
                    Loop
                End If
            Else
                If UBound(Pages) < 1 Then
                    If IsNumeric(Pages(0)) Then
                        wPage1 = CShort(Pages(0))
                        PageCol.Add(wPage1)
                    End If
                End If
            End If
        Next iPage
        If PageCol.Count = 0 Then Exit Function
        ParseOutPages = PageCol
    End Function
    ''' <summary>
    ''' Builds a section's ordered page list, where each entry is "layoutKey$n" for page n of that
    ''' layout. It starts with all pages of the master layout, then applies each other layout in
    ''' LayoutKeys order. Method "Add" uses the layout's AddMethod; any other Method uses its
    ''' SubstituteMethod. Each layout works on the list as the earlier ones left it. A section with
    ''' no layouts returns Nothing.
    ''' </summary>
    Function GetSectionPageTemplates(ByRef SectionKey As String) As Collection
        Dim Cnt As Object, Cnt2 As Object, Cnt3 As Object, Cnt4 As Object
        Dim AddMethod As String, SubstitutePageList As String, SubstituteMethod As String
        Dim SubPage As Integer, Cnt6 As Integer
        Dim SubPageKey As String
        Dim SubPageProps As ESRI.ArcGIS.esriSystem.IPropertySet
        Dim MethodFromProps As String
        Dim MasterTemplate As String
        Dim SectionProps As ESRI.ArcGIS.esriSystem.IPropertySet
        Dim SubPageCol As Collection
        Dim SectionSubTemplates As Collection
        SectionProps = SectionProperties.Item(SectionKey)
        SectionSubTemplates = GetLayoutKeys(SectionKey)
        If SectionSubTemplates.Count = 0 Then
            GetSectionPageTemplates = Nothing
            Exit Function
        End If
        'Read the master template from the section properties set
        MasterTemplate = SectionProps.GetProperty("MasterTemplate")
        'Confirm the master template exists
        If Len(MasterTemplate) = 0 Then MasterTemplate = SectionSubTemplates(1)
        If ExistsInCollection(LayoutKeys, MasterTemplate) = False Then
            MasterTemplate = SectionSubTemplates(1)
            SectionProps.SetProperty("MasterTemplate", MasterTemplate)
            SectionProperties.Remove(SectionKey)
            SectionProperties.Add(SectionProps, SectionKey)
        End If
        'Compose the section template collection for all pages in the section
        SubPageCol = New Collection
        'Write page info for master template
        For Cnt4 = 1 To CountTemplatePages(MasterTemplate)
            SubPageCol.Add(MasterTemplate & "$" & Cnt4)
        Next Cnt4
        'If one template only, exit
        If SectionSubTemplates.Count = 1 Then
            GetSectionPageTemplates = SubPageCol
            Exit Function
        End If
        'Add page info for other templates
        For Cnt = 1 To SectionSubTemplates.Count
            SubPageKey = SectionSubTemplates.Item(Cnt)
            If SubPageKey <> MasterTemplate Then
                ' A non-master layout's settings are read from a property set stored in the
                ' section properties under that layout's key.
                SubPageProps = SectionProps.GetProperty(SubPageKey)
                MethodFromProps = SubPageProps.GetProperty("Method")
                If MethodFromProps = "Add" Then
                    'Last section page and above
                    AddMethod = SubPageProps.GetProperty("AddMethod")
                    If AddMethod = "AddToEnd" Then
                        'Do nothing, but write properties
                        For Cnt3 = 1 To CountTemplatePages(SubPageKey)
                            SubPageCol.Add(SubPageKey & "$" & Cnt3)
                        Next Cnt3
                    ElseIf AddMethod = "AddAlternating" Then
                        'Do the alternating
                        For Cnt2 = 1 To CountTemplatePages(SubPageKey)
                            ' Each sub page n goes in after position 2n-1, so it lands between
                            ' master pages. Example: master M1,M2,M3 with sub pages S1,S2 gives
                            ' M1,S1,M2,M3 and then M1,S1,M2,S2,M3. Later inserts see the positions
                            ' already shifted by earlier ones. Sub pages past the master's last
                            ' page go to the end.
                            SubPageCol.Add(SubPageKey & "$" & Cnt2, , , Math.Min(Cnt2 * 2 - 1, SubPageCol.Count))
                        Next Cnt2
                    ElseIf AddMethod = "AddAtPage" Then
                        ' AddAtPage inserts the layout's pages before the given page. Example:
                        ' AddPageNumber 3, master pages M1 to M5 and a layout of 2 pages give M1,
                        ' M2, S1, S2, M3, M4, M5.
                        SubPage = SubPageProps.GetProperty("AddPageNumber")
                        If SubPage < 1 Then SubPage = 1
                        ' A page number past the end puts the pages before the current last entry.
                        ' Example: 5 entries and AddPageNumber 9 give SubPage 4, so the pages go
                        ' in before position 5.
                        If SubPage > SubPageCol.Count Then
                            SubPage = SubPageCol.Count - 1
                        Else
                            SubPage = SubPage - 1
                        End If
                        For Cnt2 = 1 To CountTemplatePages(SubPageKey)
                            SubPageCol.Add(SubPageKey & "$" & Cnt2, , SubPage + Cnt2)
                        Next Cnt2
                    End If
                Else
                    SubstituteMethod = SubPageProps.GetProperty("SubstituteMethod")
                    ' SubstituteAlternating replaces the even positions with the matching pages of
                    ' the layout, up to the shorter of the two lengths. Example: M1 to M4 and a
                    ' 4-page layout give M1, S2, M3, S4; the layout's odd pages are not used.
                    If SubstituteMethod = "SubstituteAlternating" Then
                        Cnt6 = CountTemplatePages(SubPageKey)
                        If Cnt6 > SubPageCol.Count Then Cnt6 = SubPageCol.Count
                        'Do the alternating
                        For Cnt2 = 1 To Cnt6
                            ' Adding after position Cnt2 and then removing position Cnt2 puts the
                            ' new page where the old one was without shifting the rest.
                            If Cnt2 / 2 = Math.Round(Cnt2 / 2) Then
                                SubPageCol.Add(SubPageKey & "$" & Cnt2, , , Cnt2)
                                SubPageCol.Remove(Cnt2)
                            End If
                        Next Cnt2
                    ElseIf SubstituteMethod = "SubstitutePages" Then
                        SubstitutePageList = SubPageProps.GetProperty("SubstitutePageList")
                        ' Only a single number is used as the first page to replace. A list such
                        ' as "2-4" is not numeric and falls back to 1.
                        If IsNumeric(SubstitutePageList) Then
                            SubPage = CInt(SubstitutePageList)
                        Else
                            'Next code may not be necessary, but leave as is
                            SubPage = 1
                        End If
                        If SubPage < 1 Then SubPage = 1
                        Cnt6 = CountTemplatePages(SubPageKey)
                        ' Replaces consecutive positions from SubPage onward, and skips layout
                        ' pages that would go past the end. Example: start 2, a 2-page layout and
                        ' M1 to M4 give M1, S1, S2, M4.
                        For Cnt2 = 1 To Cnt6
                            If Cnt2 + SubPage - 1 <= SubPageCol.Count Then
                                SubPageCol.Add(SubPageKey & "$" & Cnt2, , , Cnt2 + SubPage - 1)
                                'Remove the page that was replaced
                                SubPageCol.Remove(Cnt2 + SubPage - 1)
                            End If
                        Next Cnt2
                    End If
                End If
            End If
        Next Cnt
        If SubPageCol.Count = 0 Then Exit Function
        'return the page collection
        GetSectionPageTemplates = SubPageCol
    End Function
    ''' <summary>
    ''' Compares item values, not keys, without case under Option Compare Text, by scanning every
    ''' item. A Nothing collection raises at Count.
    ''' </summary>
    Private Function ExistsInCollection(ByRef pCollection As Collection, ByRef pItem As Object) As Boolean
        'This function accepts a collection and an item
        'It returns True if the item exists in the collection
        Dim i
        Dim sKey As Object
        Dim Found As Boolean = False

        With pCollection
            For i = 1 To .Count
                sKey = .Item(i)
                If sKey = pItem Then Found = True : Exit For
            Next i
        End With
        ExistsInCollection = Found

    End Function

End Module
