Imports System.Runtime.CompilerServices
Imports GTA.Math
Imports Scripts

Namespace App.Data
    Partial Public Class ScriptHost

        Partial Public Class EntityRegistry

            ''' <summary>
            ''' Adds a new record to the list, unless one already exists for the ID, section and sub key
            ''' </summary>
            ''' <param name="id">The ID of the setting</param>
            ''' <param name="name">The name of the setting</param>
            ''' <param name="defaultValue">The default value; receives the value the record holds</param>
            ''' <param name="type">The setting type.</param>
            ''' <param name="sect">The associated section in the menu</param>
            ''' <param name="priv">Toggles whether or not this setting is locked</param>
            ''' <param name="invert">The sub key of the setting</param>
            ''' <param name="save">Toggles whether or not this setting is shown in the menu</param>
            ''' <returns>The new record, or Nothing if it already exists</returns>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Function ResolveRecord(ByVal id As String, ByVal name As String, ByRef defaultValue As Object, ByVal type As TVarType, Optional ByVal sect As String = "general", Optional ByVal priv As Boolean = False, Optional ByVal invert As String = "", Optional ByVal save As Boolean = True) As EntityRecord
                ' An empty section or one equal to the localized text 142 falls back to the
                ' default category, so both spellings map to the same section.
                If sect = "" OrElse sect = Localizer.GetText(142, Localizer.TextTableKey) Then
                    sect = DirectCast(_defaultCategory, String)
                End If
                ' A record is a duplicate when its ID, section and sub key all match. Then no
                ' record is added and defaultValue is left as passed in.
                If RecordLookup.Find(Me, id, sect, invert) IsNot Nothing Then
                    Return Nothing
                End If
                Dim newIObj As New EntityRecord(Me)
                ' Only vector types get a zero default. For any other type a missing default stays
                ' Nothing.
                If defaultValue Is Nothing Then
                    If type = TVarType.vector2Var Then
                        defaultValue = New Vector2(0, 0)
                    ElseIf type = TVarType.vector3Var Then
                        defaultValue = New Vector3(0, 0, 0)
                    End If
                End If
                newIObj._tag = LCase(name)
                newIObj._subKey = invert
                newIObj.VariableName = id
                newIObj.ScriptName = sect
                newIObj.Kind = type
                ' Both vector kinds keep their value in Position as a Vector3. A Vector2 (3, 4) is
                ' stored as (3, 4, 0).
                If newIObj.Kind = TVarType.vector3Var OrElse newIObj.Kind = TVarType.vector2Var Then
                    If TypeOf defaultValue Is Vector2 Then
                        Dim flat As Vector2 = DirectCast(defaultValue, Vector2)
                        newIObj.Position = New Vector3(flat.X, flat.Y, 0)
                    Else
                        newIObj.Position = CType(defaultValue, Vector3)
                    End If
                Else
                    newIObj.Value = defaultValue
                End If
                newIObj._isLocked = priv
                newIObj._isVisible = save
                newIObj._label = _defaultLabel
                ' The record is listed and made Target before Dispatcher.Restore runs, and the
                ' caller's value is read back only after it.
                Commands.Add(newIObj)
                Target = newIObj
                Dispatcher.Restore(newIObj)
                ' The caller receives what the record holds after Restore, not what it passed in.
                ' For a 2D record this comes back as a Vector3.
                If newIObj.Kind = TVarType.vector3Var OrElse newIObj.Kind = TVarType.vector2Var Then
                    defaultValue = newIObj.Position
                Else
                    defaultValue = newIObj.Value
                End If
                ' Hidden records stay in Commands and still write their value back. They just get
                ' no menu entry.
                If newIObj._isVisible Then
                    ' The entry key joins the ID, the localized text 19048 and the section. The
                    ' entry's label is the lowercased name. CStr cannot convert a vector, so a
                    ' vector's own text is shown.
                    newIObj._binding = ElementSearcher.AddElement(_owner, id & Localizer.GetText(19048, Localizer.TextTableKey) & sect, LCase(name), If(TypeOf defaultValue Is Vector3, defaultValue.ToString(), CStr(defaultValue)), -1, True, Nothing, False)
                    CType(newIObj._binding, Document.DescriptionElement).IsHovered = True
                    CType(newIObj._binding, Document.DescriptionElement).Icon = newIObj
                End If
                Return newIObj
            End Function

            ''' <summary>
            ''' Adds a new 2D position variable to the list, unless it already exists
            ''' </summary>
            ''' <param name="id">The ID of the setting</param>
            ''' <param name="name">The name of the setting</param>
            ''' <param name="Value">The default position; receives the position the record holds</param>
            ''' <param name="sect">The sub key of the setting</param>
            ''' <param name="vSect">The associated section in the menu</param>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Sub SetVector2Value(ByVal id As String, ByVal name As String, ByRef Value As Vector2, Optional ByVal isPerm As Boolean = True, Optional ByVal sect As String = "", Optional ByVal vSect As String = "general")
                If vSect = "" OrElse vSect = Localizer.GetText(142, Localizer.TextTableKey) Then
                    vSect = DirectCast(_defaultCategory, String)
                End If
                If RecordLookup.Find(Me, id, vSect, sect) IsNot Nothing Then
                    Return
                End If
                Dim newIObj As New EntityRecord(Me)
                If Value = Nothing Then
                    Value = New Vector2(0, 0)
                End If
                newIObj._tag = LCase(name)
                newIObj.VariableName = id
                newIObj.Position = New Vector3(Value.X, Value.Y, 0)
                newIObj.Kind = TVarType.vector2Var
                Commands.Add(newIObj)
                Target = newIObj
                Dispatcher.Restore(newIObj)
                ' Only X and Y are returned, so any Z held in Position is dropped.
                Value = New Vector2(newIObj.Position.X, newIObj.Position.Y)
                ' This entry key is the ID alone, without the section that ResolveRecord adds.
                newIObj._binding = ElementSearcher.AddElement(_owner, id, LCase(name), Value.ToString(), -1, True, Nothing, False)
                CType(newIObj._binding, Document.DescriptionElement).IsHovered = True
                CType(newIObj._binding, Document.DescriptionElement).Icon = newIObj
            End Sub

            ''' <summary>
            ''' Adds a new 3D position variable to the list, unless it already exists
            ''' </summary>
            ''' <param name="id">The ID of the setting</param>
            ''' <param name="name">The name of the setting</param>
            ''' <param name="Value">The default position; receives the position the record holds</param>
            ''' <param name="isPerm">Toggles whether or not this setting is shown in the menu</param>
            ''' <param name="sect">The sub key of the setting</param>
            ''' <param name="vSect">The associated section in the menu</param>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Sub SetVector3Value(ByVal id As String, ByVal name As String, ByRef Value As Vector3, Optional ByVal isPerm As Boolean = True, Optional ByVal sect As String = "", Optional ByVal vSect As String = "general")
                If vSect = "" OrElse vSect = Localizer.GetText(142, Localizer.TextTableKey) Then
                    vSect = DirectCast(_defaultCategory, String)
                End If
                If RecordLookup.Find(Me, id, vSect, sect) IsNot Nothing Then
                    Return
                End If
                Dim newIObj As New EntityRecord(Me)
                If Value = Nothing Then
                    Value = New Vector3(0, 0, 0)
                End If
                newIObj._tag = LCase(name)
                newIObj._subKey = sect
                newIObj.VariableName = id
                ' The sub key takes part in the duplicate check above, so the same ID can exist
                ' once per sub key.
                newIObj.Position = Value
                newIObj.Kind = TVarType.vector3Var
                newIObj._isVisible = isPerm
                Commands.Add(newIObj)
                Target = newIObj
                Dispatcher.Restore(newIObj)
                Value = newIObj.Position
                If isPerm Then
                    newIObj._binding = ElementSearcher.AddElement(_owner, id, LCase(name), Value.ToString(), -1, True, Nothing, False)
                    CType(newIObj._binding, Document.DescriptionElement).IsHovered = True
                    CType(newIObj._binding, Document.DescriptionElement).Icon = newIObj
                End If
            End Sub

            ''' <summary>
            ''' Adds new toggle variable to the list
            ''' </summary>
            ''' <param name="id">The menu id for this toggle</param>
            ''' <param name="name">The menu name for this toggle</param>
            ''' <param name="isPerm">The value of this toggle</param>
            ''' <returns>The new record</returns>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Function AddToggleRecord(ByVal id As String, ByVal name As String, Optional ByVal isPerm As Object = "") As EntityRecord
                Dim newIObj As New EntityRecord(Me)
                newIObj._tag = LCase(name)
                newIObj.VariableName = id
                newIObj.Value = isPerm
                newIObj.Kind = TVarType.toggle
                Commands.Add(newIObj)
                Target = newIObj
                newIObj._binding = ElementSearcher.AddElement(_owner, id, LCase(name), CStr(isPerm), -1, True, Nothing, False)
                ' If the menu refuses the entry, a notice is shown, but the record stays in
                ' Commands and is still returned.
                If newIObj._binding IsNot Nothing Then
                    CType(newIObj._binding, Document.DescriptionElement).IsHovered = True
                    CType(newIObj._binding, Document.DescriptionElement).Icon = newIObj
                Else
                    Notifier.Show(Localizer.GetText(107720, Localizer.TextTableKey) & id, True, True, True, "", 0)
                End If
                Return newIObj
            End Function

            ''' <summary>
            ''' Adds a section header to the menu and makes it the current section
            ''' </summary>
            ''' <param name="id">The name of the section</param>
            ''' <param name="color">The text color of the header</param>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Sub AddBlip(ByVal id As String, Optional ByVal color As Color = Nothing)
                Dim newUIComponent As Document.DescriptionElement = ElementLookup.AddHeader(_owner, LCase(id))
                ' A missing colour becomes opaque RGB (255, 200, 50).
                If color = Nothing Then
                    color = Color.FromArgb(255, 255, 200, 50)
                End If
                newUIComponent.TextColor = color
                _blips.Add(newUIComponent)
                ' Records added later take this header name as their label, with its case
                ' unchanged. Only the header text is lowercased.
                _defaultLabel = id
            End Sub

            ''' <summary>
            ''' Finds a section header by its name
            ''' </summary>
            ''' <param name="Name">The name of the section</param>
            ''' <returns>The header, or Nothing if it's not found</returns>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Function FindBlip(ByVal Name As String) As Document.DescriptionElement
                ' Returns the first header whose Name matches exactly.
                For Each uiElement As Document.DescriptionElement In _blips
                    If uiElement.Name = Name Then
                        Return uiElement
                    End If
                Next
                Return Nothing
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Function IsBound() As Boolean
                ' The Nothing check short-circuits, so CBool never sees Nothing.
                Return GetBinding() IsNot Nothing AndAlso CBool(GetBinding())
            End Function

            ''' <summary>
            ''' Reads the value of the first variable with the given ID that isn't a toggle
            ''' </summary>
            ''' <param name="Value">Receives the value of the variable</param>
            ''' <param name="id">The ID of the variable</param>
            ''' <param name="updated">If False, only the variable of the selected menu item is read</param>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Sub ReadRecordValues(ByRef Value As Object, id As String, Optional updated As Boolean = True)
                ' Only the first matching record is read. If none matches, Value keeps what the
                ' caller passed in.
                For Each var As EntityRecord In Commands
                    Try
                        If var.Kind = TVarType.toggle Then Continue For
                        ' With updated False, a record matches only when it is the Icon of the
                        ' selected menu item.
                        If DirectCast(var.VariableName, String) = id AndAlso (updated OrElse SelectionLookup.GetSelected(_owner).Icon Is var) Then
                            Try
                                Value = var.Value
                            Catch ex As Exception
                                ' If reading the value fails, a notice is shown and the search
                                ' still stops at this record.
                                Notifier.Show(Localizer.GetText(107766, Localizer.TextTableKey) & id & Localizer.GetText(73528, Localizer.TextTableKey) & DirectCast(var.VariableName, String), True, True, True, "", 0)
                            End Try
                            Exit For
                        End If
                    Catch ex As Exception
                        Notifier.Show(Localizer.GetText(107828, Localizer.TextTableKey) & id & Localizer.GetText(73528, Localizer.TextTableKey) & DirectCast(var.VariableName, String), True, True, True, "", 0)
                    End Try
                Next
            End Sub

        End Class

    End Class
End Namespace
