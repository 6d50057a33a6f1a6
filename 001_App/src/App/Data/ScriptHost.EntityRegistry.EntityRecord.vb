' Finds, updates and edits script variables that are stored as EntityRecord items in the
' registry's Commands collection. Script code finds a record through FindEntry by variable name,
' optionally narrowed by script name and sub-key. The Assign methods then write a value, a
' position or display text into that record. ApplyKey passes a key press to the owner's menu, and
' on a selection it edits the selected record with a prompt chosen by the record's Kind. It then
' refreshes the menu item's text and dispatches the record. Save dispatches every record in turn.
Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class EntityRegistry

            Partial Public Class EntityRecord
                ''' <summary>
                ''' Holds the owning registry given to the constructor; ResolveHandle falls back to
                ''' that registry's Label when the record has no handle of its own.
                ''' </summary>
                Dim _source As Object = Nothing
                Public _tag As Object
                ''' <summary>
                ''' Kind selects which prompt ApplyKey shows when the record is edited; a new record
                ''' starts as an integer.
                ''' </summary>
                Public Kind As TVarType = TVarType.integerVar
                Public ScriptName As Object = Localizer.GetText(142, Localizer.TextTableKey)
                Public VariableName As Object = ""
                Public _binding As Object = Nothing
                ''' <summary>
                ''' While True, selecting the record in ApplyKey changes nothing.
                ''' </summary>
                Public _isLocked As Boolean = False
                Public _isVisible As Boolean = True
                Public _label As Object = Localizer.GetText(1208, Localizer.TextTableKey)
                Public _subKey As Object = ""
                ''' <summary>
                ''' Filled lazily by ResolveHandle and cached from then on.
                ''' </summary>
                Dim _handle As Object = Nothing

                Public Sub New(owner As EntityRegistry)
                    _source = owner
                End Sub

                ''' <summary>
                ''' Builds a handle from _subKey on the first call when the sub-key is non-empty,
                ''' and reuses it on later calls. Changing _subKey after that first call does not
                ''' replace the cached handle. With an empty sub-key and no handle, the registry's
                ''' Label is returned instead.
                ''' </summary>
                Private Function ResolveHandle() As ScriptNamespace.ScriptHandle
                    If TextComparer.Compare(DirectCast(_subKey, String), "", False, TextComparer.Target) <> 0 AndAlso _handle Is Nothing Then
                        _handle = New ScriptNamespace.ScriptHandle(DirectCast(_subKey, String), "")
                    End If
                    If _handle Is Nothing Then
                        Return DirectCast(DirectCast(_source, EntityRegistry).Label, ScriptNamespace.ScriptHandle)
                    End If
                    Return DirectCast(_handle, ScriptNamespace.ScriptHandle)
                End Function
            End Class

            ''' <summary>
            ''' Returns the first record whose variable name matches after both names pass through
            ''' the same key filter. An empty scriptName or subKey acts as a wildcard. For example,
            ''' FindEntry("speed") matches "speed" in any script, while FindEntry("speed", "race")
            ''' also needs ScriptName to filter to "race". The order of Commands decides which
            ''' duplicate wins, and Nothing comes back when no record matches.
            ''' </summary>
            Public Function FindEntry(variableName As String, Optional scriptName As String = "", Optional subKey As String = "") As EntityRecord
                ' The arguments are filtered once here, so inside the loop only the record side is
                ' filtered again.
                variableName = ExceptionText.Format(variableName, ExceptionText.KeyFilter)
                scriptName = ExceptionText.Format(scriptName, ExceptionText.KeyFilter)
                subKey = ExceptionText.Format(subKey, ExceptionText.KeyFilter)
                For Each entry As EntityRecord In Commands
                    If TextComparer.Compare(ExceptionText.Format(entry.VariableName, ExceptionText.KeyFilter), variableName, False, TextComparer.Target) = 0 Then
                        ' The script name is checked only when one was given; the sub-key check
                        ' below follows the same rule.
                        If TextComparer.Compare(scriptName, "", False, TextComparer.Target) = 0 OrElse TextComparer.Compare(ExceptionText.Format(entry.ScriptName, ExceptionText.KeyFilter), scriptName, False, TextComparer.Target) = 0 Then
                            If TextComparer.Compare(subKey, "", False, TextComparer.Target) = 0 OrElse TextComparer.Compare(ExceptionText.Format(entry._subKey, ExceptionText.KeyFilter), subKey, False, TextComparer.Target) = 0 Then
                                Return entry
                            End If
                        End If
                    End If
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Stores the converted value and also writes the raw value's text to the bound
            ''' description element, so the displayed text follows the stored value. The result is a
            ''' boxed Boolean that is True when a record was found; a miss is silent here, unlike in
            ''' AssignVector3.
            ''' </summary>
            Public Function AssignValue(name As String, value As Object, Optional scriptName As String = "", Optional subKey As String = "") As Object
                Dim entry As EntityRecord = FindEntry(name, scriptName, subKey)
                If entry IsNot Nothing Then
                    entry.Value = EntityLookup.Convert(value, EntityLookup.Target)
                    DirectCast(entry._binding, Scripts.Document.DescriptionElement).Name = EntityLookup2.ToText(value, EntityLookup2.Target)
                End If
                Return entry IsNot Nothing
            End Function

            ''' <summary>
            ''' The value is cast straight to Vector3. When no record matches, a notification
            ''' containing the variable name is shown and False is returned.
            ''' </summary>
            Public Function AssignVector3(name As String, value As Object, Optional scriptName As String = "", Optional subKey As String = "") As Object
                Dim entry As EntityRecord = FindEntry(name, scriptName, subKey)
                If entry IsNot Nothing Then
                    entry.Position = CType(value, GTA.Math.Vector3)
                Else
                    Notifier.Show(Composer.Join(Localizer.GetText(107890, Localizer.TextTableKey), name, Localizer.GetText(107936, Localizer.TextTableKey), Composer.Target), True, True, True, "", 0, Notifier.Target)
                End If
                Return entry IsNot Nothing
            End Function

            ''' <summary>
            ''' Changes only the bound element's displayed text; the record's Value stays as it was.
            ''' </summary>
            Public Function AssignText(name As String, value As Object, Optional scriptName As String = "", Optional subKey As String = "") As Object
                Dim entry As EntityRecord = FindEntry(name, scriptName, subKey)
                If entry IsNot Nothing Then
                    DirectCast(entry._binding, Scripts.Document.DescriptionElement).Name = EntityLookup2.ToText(value, EntityLookup2.Target)
                End If
                Return entry IsNot Nothing
            End Function

            ''' <summary>
            ''' Matches the raw VariableName without the key filter that FindEntry uses. With
            ''' ignoreSelection False, only the record attached as the icon of the currently
            ''' selected menu item qualifies. If nothing matches, target keeps its previous value;
            ''' on a match only X and Y are copied and Z is dropped.
            ''' </summary>
            Public Sub ReadVector2(ByRef target As GTA.Math.Vector2, name As String, Optional ignoreSelection As Boolean = True)
                For Each entry As EntityRecord In Commands
                    If TextComparer.Compare(DirectCast(entry.VariableName, String), name, False, TextComparer.Target) = 0 AndAlso (ignoreSelection OrElse ItemAccessor.GetItem(_owner, ItemAccessor.Target).Icon Is entry) Then
                        target = New GTA.Math.Vector2(entry.Position.X, entry.Position.Y)
                        Exit For
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Works like ReadVector2 but copies the full position.
            ''' </summary>
            Public Sub ReadVector3(ByRef target As GTA.Math.Vector3, name As String, Optional ignoreSelection As Boolean = True)
                For Each entry As EntityRecord In Commands
                    If TextComparer.Compare(DirectCast(entry.VariableName, String), name, False, TextComparer.Target) = 0 AndAlso (ignoreSelection OrElse ItemAccessor.GetItem(_owner, ItemAccessor.Target).Icon Is entry) Then
                        target = entry.Position
                        Exit For
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Returns False only when the key does not produce a select-item result from the menu;
            ''' after any selection it returns True, whether or not a record changed.
            ''' </summary>
            Public Function ApplyKey(key As System.Windows.Forms.Keys) As Boolean
                If MenuInput.Process(_owner, key, MenuInput.Target) <> Scripts.Document.menuResult.selectItem Then
                    Return False
                End If
                ' An item whose text equals this localized entry opens a rename prompt of up to
                ' 100 characters for the owner. The item's name is then rebuilt from the owner's
                ' formatted text and the owner is dispatched.
                If TextComparer.Compare(DirectCast(ItemAccessor.GetItem(_owner, ItemAccessor.Target).Text, String), Localizer.GetText(26784, Localizer.TextTableKey), False, TextComparer.Target) = 0 Then
                    Writer.Write(_owner, TextPrompt.Ask(_owner, "", Localizer.GetText(77768, Localizer.TextTableKey), DirectCast(ItemAccessor.GetItem(_owner, ItemAccessor.Target).Name, String), 100, TextPrompt.Target), Writer.Target)
                    ItemAccessor.GetItem(_owner, ItemAccessor.Target).Name = ExceptionText.Format(_owner, ExceptionText.OwnerFormatter)
                    Dispatcher.Invoke(_owner, Dispatcher.OwnerTarget)
                ElseIf TextComparer.Compare(DirectCast(ItemAccessor.GetItem(_owner, ItemAccessor.Target).Text, String), Localizer.GetText(5096, Localizer.TextTableKey), False, TextComparer.Target) <> 0 Then
                    Dim record As EntityRecord = DirectCast(ItemAccessor.GetItem(_owner, ItemAccessor.Target).Icon, EntityRecord)
                    ' Items that carry no record leave record as Nothing and are skipped, as are
                    ' locked records.
                    If record IsNot Nothing AndAlso Not record._isLocked Then
                        If record.Kind = TVarType.booleanVar Then
                            ' Booleans flip in place without any prompt.
                            record.Value = Not DirectCast(record.Value, Boolean)
                        ElseIf record.Kind = TVarType.integerVar Then
                            record.Value = WholeNumberPrompt.Ask(_owner, KeyConverter.Convert(record.Value, KeyConverter.Target), Localizer.GetText(107972, Localizer.TextTableKey), EntityLookup2.ToText(record.Value, EntityLookup2.Target), 50, WholeNumberPrompt.Target)
                        ElseIf record.Kind = TVarType.keyVar Then
                            record.Value = KeyPrompt.Ask(CType(KeyConverter.Convert(record.Value, KeyConverter.Target), System.Windows.Forms.Keys), "", "", False, Nothing, KeyPrompt.Target)
                            ' After a key is captured, the owner's AnimationStartTime is stamped
                            ' with the current game clock.
                            DirectCast(_owner, Scripts.Document).AnimationStartTime = GameClock.GetTime(GameClock.Target)
                        ElseIf record.Kind = TVarType.doubleVar Then
                            record.Value = NumberPrompt.Ask(_owner, IntegerConverter.Convert(record.Value, IntegerConverter.Target), Localizer.GetText(107972, Localizer.TextTableKey), EntityLookup2.ToText(record.Value, EntityLookup2.Target), 50, NumberPrompt.Target)
                        ElseIf record.Kind = TVarType.stringVar OrElse record.Kind = TVarType.stringVarNoEmpty Then
                            ' Both string kinds allow up to 200 characters. Only stringVarNoEmpty
                            ' passes the current text as the prompt's first argument; stringVar
                            ' passes an empty string there.
                            If record.Kind = TVarType.stringVar Then
                                record.Value = TextPrompt.Ask(_owner, "", Localizer.GetText(107972, Localizer.TextTableKey), EntityLookup2.ToText(record.Value, EntityLookup2.Target), 200, TextPrompt.Target)
                            Else
                                record.Value = TextPrompt.Ask(_owner, EntityLookup2.ToText(record.Value, EntityLookup2.Target), Localizer.GetText(107972, Localizer.TextTableKey), EntityLookup2.ToText(record.Value, EntityLookup2.Target), 200, TextPrompt.Target)
                            End If
                        ElseIf record.Kind = TVarType.vector2Var Then
                            ' Vector components are asked one at a time, X then Y (then Z for
                            ' vector3Var). Each prompt allows 10 characters and the answer is
                            ' narrowed to Single.
                            record.Position.X = CSng(NumberPrompt.Ask(_owner, record.Position.X, Localizer.GetText(108006, Localizer.TextTableKey), FloatText.Format(record.Position.X, FloatText.Target), 10, NumberPrompt.Target))
                            record.Position.Y = CSng(NumberPrompt.Ask(_owner, record.Position.Y, Localizer.GetText(108044, Localizer.TextTableKey), FloatText.Format(record.Position.Y, FloatText.Target), 10, NumberPrompt.Target))
                        ElseIf record.Kind = TVarType.vector3Var Then
                            record.Position.X = CSng(NumberPrompt.Ask(_owner, record.Position.X, Localizer.GetText(108006, Localizer.TextTableKey), FloatText.Format(record.Position.X, FloatText.Target), 10, NumberPrompt.Target))
                            record.Position.Y = CSng(NumberPrompt.Ask(_owner, record.Position.Y, Localizer.GetText(108044, Localizer.TextTableKey), FloatText.Format(record.Position.Y, FloatText.Target), 10, NumberPrompt.Target))
                            record.Position.Z = CSng(NumberPrompt.Ask(_owner, record.Position.Z, Localizer.GetText(108082, Localizer.TextTableKey), FloatText.Format(record.Position.Z, FloatText.Target), 10, NumberPrompt.Target))
                        End If
                        ' The menu text is refreshed straight away: vector kinds show the vector's
                        ' ToString, and every other kind goes through the value formatter.
                        If record.Kind = TVarType.vector2Var Then
                            ItemAccessor.GetItem(_owner, ItemAccessor.Target).Name = New GTA.Math.Vector2(record.Position.X, record.Position.Y).ToString()
                        ElseIf record.Kind = TVarType.vector3Var Then
                            ItemAccessor.GetItem(_owner, ItemAccessor.Target).Name = record.Position.ToString()
                        Else
                            ItemAccessor.GetItem(_owner, ItemAccessor.Target).Name = ExceptionText.Format(record.Value, ExceptionText.ValueFormatter)
                        End If
                        ' The edited record is dispatched with the same call that Save makes for
                        ' each record.
                        Dispatcher.Invoke(record, Dispatcher.RecordTarget)
                    End If
                End If
                Return True
            End Function

            ''' <summary>
            ''' Exposes _owner cast to Document; the cast fails if the owner is some other type.
            ''' </summary>
            Public Function GetOwner() As Scripts.Document
                Return DirectCast(_owner, Scripts.Document)
            End Function

            ''' <summary>
            ''' Dispatches every record in Commands order, with no filtering on the locked or
            ''' visible flags.
            ''' </summary>
            Public Sub Save()
                For Each record As EntityRecord In Commands
                    Dispatcher.Invoke(record, Dispatcher.RecordTarget)
                Next
            End Sub
        End Class
    End Class
End Namespace
