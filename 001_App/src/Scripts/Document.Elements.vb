' Manages description elements that a Document spreads across its Blocks, which act as pages.
' GetOrCreateElement adds straight into CurrentBlock and opens a new block when the size limit in
' Depth is reached. AddElement only collects document-wide ChildItems, and DistributeElements
' later copies any missing ones to the front of every block and syncs their names. The lookup
' methods search blocks by element text, while Render, Publish, SetTitle and the styling methods
' forward the document to logging, writing and notification helpers.
Namespace Scripts
Partial Public Class Document

    ''' <summary>
    ''' Adds up GetItemCount over each block's items, so a document with no blocks yields zero.
    ''' </summary>
    Public Function TotalWeight() As Integer
        Dim num As Integer = 0

        For Each item In Me.Blocks
            num = num + Me.GetItemCount(item.Items)
        Next

        Return num
    End Function

    ''' <summary>
    ''' Returns Nothing when an item in the current block already has this key's text, but only when
    ''' the key compares unequal to the empty string. The new element goes into ChildItems, not into
    ''' a block, and is tracked when either the argument or the document is tracked.
    ''' </summary>
    Public Function AddElement(key As String, label As String, Optional elementName As String = "", Optional tracked As Boolean = False) As DescriptionElement
        Dim res As DescriptionElement

        If TextComparer.gfa(key, "", False, TextComparer.gez) <> 0 Then
            For Each item In CType(Me.CurrentBlock, Block).Items
                If TextComparer.gfa(CStr(item.Text), key, False, TextComparer.gez) = 0 Then
                    res = Nothing
                    Return res
                End If
            Next
        End If

        res = New DescriptionElement(Me, key, label, tracked OrElse Me.IsTracked)
        res.Name = elementName
        res.IsHovered = False
        Me.ChildItems.Add(res)

        Return res
    End Function

    Private Sub DistributeElements()
        Dim index As Integer = 0

        ' The index restarts at zero for each block, so missing child items are inserted at the
        ' top in ChildItems order: if the first and third are missing, they land at positions 0
        ' and 1.
        For Each block In Me.Blocks
            For Each item In Me.ChildItems
                Dim flag = ElementLookup.gpl(block, CStr(item.Text), ElementLookup.gpj) Is Nothing
                If flag Then
                    Dim copy = CType(Cloner.gni(item, Cloner.gmq), DescriptionElement)
                    Try
                        block.Items.Insert(index, copy)
                    Catch ex As Exception
                        ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                        block.Items.Add(copy)
                        ErrorReporter.gdf(ErrorReporter.gcn)
                    End Try
                    index = index + 1
                End If
            Next
            index = 0
        Next

        ' A second pass copies each child's Name onto its match in every block, including matches
        ' that were already there before the first pass.
        For Each item In Me.ChildItems
            For Each block In Me.Blocks
                Dim flag = ElementLookup.gpl(block, CStr(item.Text), ElementLookup.gpj) IsNot Nothing
                If flag Then
                    ElementLookup.gpl(block, CStr(item.Text), ElementLookup.gpj).Name = item.Name
                End If
            Next
        Next
    End Sub

    Public Function LookupElement(key As String) As DescriptionElement
        Dim result As DescriptionElement

        ' The found element is enabled before it is returned.
        result = ElementSearcher.gqv(Me, "", key, "", -1, False, Nothing, False, ElementSearcher.gqu)
        result.IsEnabled = True

        Return result
    End Function

    Public Sub Render()
        Notifier2.ijl(Me, Notifier2.iis)
        Logger.gfj(Me.Caption, Localizer.gdo(26784, Localizer.TextTableKey), CStr(Me.CurrentTag), Identity.hfg(Me, Identity.heu), Logger.gfi)
    End Sub

    Public Sub Publish()
        ' Publish brackets the write with two notifications, one before it and one after.
        Notifier2.ijl(Me, Notifier2.iis)
        Writer.gjx(Me, ArgumentBuilder.gqx(Me.Caption, Localizer.gdo(26784, Localizer.TextTableKey), CStr(Me.CurrentTag), "", True, ArgumentBuilder.gqw), Writer.gjr)
        Notifier2.ijl(Me, Notifier2.iix)
    End Sub

    ''' <summary>
    ''' For each block, the elements found under the two localized keys are renamed to the
    ''' document's identity value.
    ''' </summary>
    Private Sub ApplyStyles()
        For Each item In Me.Blocks
            Dim flag = ElementLookup.gpl(item, Localizer.gdo(26784, Localizer.TextTableKey), ElementLookup.gpj) IsNot Nothing

            If flag Then
                ElementLookup.gpl(item, Localizer.gdo(26784, Localizer.TextTableKey), ElementLookup.gpj).Name = Identity.hfg(Me, Identity.heu)
            End If

            Dim flag2 = ElementLookup.gpl(item, Localizer.gdo(30562, Localizer.TextTableKey), ElementLookup.gpj) IsNot Nothing
            If flag2 Then
                ElementLookup.gpl(item, Localizer.gdo(30562, Localizer.TextTableKey), ElementLookup.gpj).Name = Identity.hfg(Me, Identity.heu)
            End If
        Next
    End Sub

    Public Sub ApplyHighlight()
        ' The highlight element is only created when the document-level lookup does not already
        ' find it.
        Dim flag = ElementLookup.gpl(Me, Localizer.gdo(30562, Localizer.TextTableKey), ElementLookup.gpk) Is Nothing
        If flag Then
            Dim element As DescriptionElement = StyleFactory.gpx(Me, Localizer.gdo(30562, Localizer.TextTableKey), Localizer.gdo(48920, Localizer.TextTableKey), Identity.hfg(Me, Identity.heu), False, StyleFactory.gpw)
            If element IsNot Nothing Then
                element.TextColor = Document.AccentColor
                Notifier2.ijl(Me, Notifier2.iiv)
                element.Name = Identity.hfg(Me, Identity.heu)
            End If
        End If
    End Sub

    Public Sub SetTitle(title As String)
        Writer.gjx(Me, title, Writer.gjr)
        Notifier2.ijl(Me, Notifier2.iit)
    End Sub

    Public Function GetOrCreateElement(key As String, label As String, Optional elementName As String = "", Optional index As Integer = -1, Optional hovered As Boolean = True, Optional existing As DescriptionElement = Nothing, Optional tracked As Boolean = False) As DescriptionElement
        Dim res As DescriptionElement

        ' This opens a new page when the current block's items plus one plus the child item count
        ' exactly equals Depth. With Depth 10, 3 child items and 6 items, 6+1+3=10, so a new block
        ' is opened.
        If CType(Me.CurrentBlock, Block).Items.Count + 1 + Me.GetItemCount(Me.ChildItems) = Me.Depth Then
            Me.CurrentBlock = New Block(CStr(Me.CurrentTag))
            Me.Blocks.Add(CType(Me.CurrentBlock, Block))

            ' The Description shows the page count only once there is more than one block.
            If Me.GetPageCount(Me.Blocks) > 1 Then
                Me.Description = Composer.gug(Localizer.gdo(78320, Localizer.TextTableKey), Localizer.gdo(Me.GetPageCount(Me.Blocks), Localizer.gdj), Localizer.gdo(23894, Localizer.TextTableKey), Composer.guf)
            Else
                Me.Description = ""
            End If

            Me.IsPageItemsPending = True
        End If

        ' These flags are set and Cache is cleared before the duplicate check, so a rejected
        ' duplicate still leaves them set and Cache Nothing.
        Me.IsIndexRestorePending = True
        CType(Me.CurrentBlock, Block).Cache = Nothing

        If TextComparer.gfa(key, "", False, TextComparer.gez) <> 0 Then
            For Each item In CType(Me.CurrentBlock, Block).Items
                If TextComparer.gfa(CStr(item.Text), key, False, TextComparer.gez) = 0 Then
                    res = Nothing
                    Return res
                End If
            Next
        End If

        ' A passed-in element is reused as is, and the tracked argument is ignored for it.
        res = existing
        If res Is Nothing Then
            res = New DescriptionElement(Me, key, label, tracked OrElse Me.IsTracked)
        End If
        res.IsHovered = hovered

        ' A SelectedIndex of 0 appends the element, while any other value inserts it at that
        ' position.
        If CType(Me.CurrentBlock, Block).SelectedIndex = 0 Then
            CType(Me.CurrentBlock, Block).Items.Add(res)
        Else
            CType(Me.CurrentBlock, Block).Items.Insert(CType(Me.CurrentBlock, Block).SelectedIndex, res)
        End If

        CType(Me.CurrentBlock, Block).Cache = res
        res.Name = elementName

        ' The result is read back from Cache, which holds the element just stored.
        Return CType(CType(Me.CurrentBlock, Block).Cache, DescriptionElement)
    End Function

    Public Function FindElementInBlocks(key As String) As DescriptionElement
        Dim result As DescriptionElement

        ' Returns the first match in block order, then item order, or Nothing when no item
        ' matches.
        For Each block In Me.Blocks
            For Each item In block.Items
                If TextComparer.gfa(CStr(item.Text), key, False, TextComparer.gez) = 0 Then
                    result = item
                    Return result
                End If
            Next
        Next

        result = Nothing
        Return result
    End Function
End Class
End Namespace
