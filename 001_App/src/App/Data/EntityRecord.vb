' Moves values between an entity record and a named script variable, and tracks the peds of one
' crowd. EntityRecord picks a helper call from its TVarType Kind, using Value for scalar kinds and
' Position for the two vector kinds. CrowdState mirrors its two ignore-player flags to storage
' through property setters that write on every assignment. Its three member functions each record
' a ped's id in one model list and two id lists, then ensure the ped has exactly one CrowdAgent in
' _members. All three also set _isCancelled and _checkpointTime.
Imports GTA
Imports GTA.Math

Namespace App.Data
Partial Public Class ScriptHost

    Partial Public Class EntityRegistry

        Partial Public Class EntityRecord

            ''' <summary>
            ''' Boxed as Object and converted per Kind with CInt, CDbl, CStr, CType to Keys or
            ''' CBool, so it must hold something convertible to the type that Kind names or the cast
            ''' throws.
            ''' </summary>
            Public Value As Object
            ''' <summary>
            ''' Holds the value for vector3Var and vector2Var instead of Value; both kinds use the
            ''' same Vector3 helpers, so a 2-D variable still travels as a full Vector3.
            ''' </summary>
            Public Position As Vector3

            ''' <summary>
            ''' Each branch passes handle, variable name, script name, current value and True to a
            ''' helper and stores the returned result back. Afterwards Value or Position holds what
            ''' the helper returned, not what was passed in. A toggle record matches no branch and
            ''' is left unchanged.
            ''' </summary>
            Public Sub WriteToScript()
                If Kind = TVarType.integerVar Then
                    Value = StringWriter.Write(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CInt(Value), True, StringWriter.Target)
                ElseIf Kind = TVarType.keyVar Then
                    Value = KeyBinder.Bind(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CType(Value, Keys), True, KeyBinder.Target)
                ElseIf Kind = TVarType.doubleVar Then
                    Value = IntegerWriter.Write(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CDbl(Value), True, IntegerWriter.Target)
                ElseIf Kind = TVarType.stringVar OrElse Kind = TVarType.stringVarNoEmpty Then
                    Value = ArgumentBuilder.Build(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CStr(Value), True, ArgumentBuilder.Target)
                ElseIf Kind = TVarType.vector3Var Then
                    Position = Vector3Writer.Write(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), Position, True, Vector3Writer.Target)
                ElseIf Kind = TVarType.vector2Var Then
                    Position = Vector3Writer.Write(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), Position, True, Vector3Writer.Target)
                ElseIf Kind = TVarType.booleanVar Then
                    Value = EntityChecker.Check(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CBool(Value), True, EntityChecker.Target)
                End If
            End Sub

            ''' <summary>
            ''' Sends the record outward without storing any result, so the record itself never
            ''' changes here. Scalar kinds go to Logger.Log as text, vectors go to Vector3Setter,
            ''' and booleans go to FileWriter.
            ''' </summary>
            Public Sub ReadFromScript()
                If Kind = TVarType.integerVar OrElse Kind = TVarType.doubleVar OrElse Kind = TVarType.stringVar OrElse Kind = TVarType.stringVarNoEmpty OrElse Kind = TVarType.keyVar Then
                    ' For Keys.None, localized entry 25880 is sent in place of CStr(Value); any
                    ' other key is sent as CStr of the enum, which gives its number rather than
                    ' its name.
                    If Kind = TVarType.keyVar AndAlso DirectCast(Value, Keys) = Keys.None Then
                        Logger.Log(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), Localizer.GetText(25880, Localizer.TextTableKey), Logger.Target)
                    Else
                        Logger.Log(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CStr(Value), Logger.Target)
                    End If
                ElseIf Kind = TVarType.vector3Var Then
                    Vector3Setter.Assign(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), Position, Vector3Setter.Target)
                ElseIf Kind = TVarType.vector2Var Then
                    Vector3Setter.Assign(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), Position, Vector3Setter.Target)
                ElseIf Kind = TVarType.booleanVar Then
                    FileWriter.Write(Global.ScriptHost.GetHandle(Me, Global.ScriptHost.Target), DirectCast(VariableName, String), DirectCast(ScriptName, String), CBool(Value), FileWriter.Target)
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Decides the branch in both EntityRecord methods. After toggle = 0 the members count up
        ''' in declaration order, so keyVar = 7 and stringVarNoEmpty = 8; inserting a member would
        ''' shift every later value.
        ''' </summary>
        Public Enum TVarType
            toggle = 0
            integerVar
            doubleVar
            stringVar
            vector3Var
            vector2Var
            booleanVar
            keyVar
            stringVarNoEmpty
        End Enum

    End Class

    Partial Public Class CrowdState

        Private Team As TTeamType
        Private ModelIds As List(Of Integer)
        Private Relationship As Object
        Private GroupName As Object
        Private LastUpdate As DateTime
        Private _hasPending As Boolean
        Private _enemyIgnoresPlayer As Boolean
        Private _killerIgnoresPlayer As Boolean
        Private _blipDirty As Boolean
        ''' <summary>
        ''' One CrowdAgent per ped. The member functions add an agent only when FindMember finds
        ''' none for that ped.
        ''' </summary>
        Private _members As List(Of CrowdAgent)
        ''' <summary>
        ''' Each of these three lists gets the id whenever its paired public model list gets it:
        ''' added with FriendlyModels, removed with HostileModels, pending with NeutralModels.
        ''' </summary>
        Private _addedIds As List(Of Integer)
        Private _removedIds As List(Of Integer)
        Private _pendingIds As List(Of Integer)
        ''' <summary>
        ''' Each of these three lists gets an id only when it is absent, so it holds each id at most
        ''' once.
        ''' </summary>
        Private _excludedIds As List(Of Integer)
        Private _failedIds As List(Of Integer)
        Private _archivedIds As List(Of Integer)
        Public FriendlyModels As List(Of Integer)
        Public HostileModels As List(Of Integer)
        Public NeutralModels As List(Of Integer)
        ''' <summary>
        ''' Set to True together with a fresh GameClock time by every member function that changes
        ''' state.
        ''' </summary>
        Private _isCancelled As Boolean
        Private _checkpointTime As DateTime
        Private _lastLoadTime As DateTime
        Private _isLoaded As Boolean
        Private _blip As Object
        Public _handle As Long

        ''' <summary>
        ''' Typed Object; the setter converts with CBool and writes immediately through FileWriter
        ''' under text 108120 and section 142. The handle is built from GroupName with an empty
        ''' second argument, so every assignment persists.
        ''' </summary>
        Public Property bEnemyIgnoresPlayer As Object
            Get
                Return _enemyIgnoresPlayer
            End Get
            Set(value As Object)
                _enemyIgnoresPlayer = CBool(value)
                Dim handle As New ScriptNamespace.ScriptHandle(DirectCast(GroupName, String), "")
                FileWriter.Write(handle, Localizer.GetText(108120, Localizer.TextTableKey), Localizer.GetText(142, Localizer.TextTableKey), _enemyIgnoresPlayer, FileWriter.Target)
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as bEnemyIgnoresPlayer, but stored under text 108162.
        ''' </summary>
        Public Property bKillerIgnoresPlayer As Object
            Get
                Return _killerIgnoresPlayer
            End Get
            Set(value As Object)
                _killerIgnoresPlayer = CBool(value)
                Dim handle As New ScriptNamespace.ScriptHandle(DirectCast(GroupName, String), "")
                FileWriter.Write(handle, Localizer.GetText(108162, Localizer.TextTableKey), Localizer.GetText(142, Localizer.TextTableKey), _killerIgnoresPlayer, FileWriter.Target)
            End Set
        End Property

        ''' <summary>
        ''' The flag is cleared before the blip check, so a dirty flag is consumed even when _blip
        ''' is Nothing. The two dialogs reuse the setters' text keys and section 142, so they
        ''' address the same entries the properties write.
        ''' </summary>
        Private Sub ApplyRelationship()
            If _blipDirty Then
                _blipDirty = False
                If _blip IsNot Nothing Then
                    EntityColorer.SetColor(_blip, Localizer.GetText(108324, Localizer.TextTableKey), Nothing, EntityColorer.Target)
                    ValueDialog.Show(_blip, Localizer.GetText(108120, Localizer.TextTableKey), Localizer.GetText(108358, Localizer.TextTableKey), bEnemyIgnoresPlayer, EntityRegistry.TVarType.booleanVar, Localizer.GetText(142, Localizer.TextTableKey), False, DirectCast(GroupName, String), True, ValueDialog.Target)
                    ValueDialog.Show(_blip, Localizer.GetText(108162, Localizer.TextTableKey), Localizer.GetText(108404, Localizer.TextTableKey), bKillerIgnoresPlayer, EntityRegistry.TVarType.booleanVar, Localizer.GetText(142, Localizer.TextTableKey), False, DirectCast(GroupName, String), True, ValueDialog.Target)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Assigns through the properties rather than the fields, so each checked result is written
        ''' straight back by its setter. The enemy flag is handled first, then the killer flag.
        ''' </summary>
        Private Sub ApplyIgnoreFlags()
            Dim handle As New ScriptNamespace.ScriptHandle(DirectCast(GroupName, String), "")
            bEnemyIgnoresPlayer = EntityChecker.Check(handle, Localizer.GetText(108120, Localizer.TextTableKey), Localizer.GetText(142, Localizer.TextTableKey), _enemyIgnoresPlayer, True, EntityChecker.Target)
            bKillerIgnoresPlayer = EntityChecker.Check(handle, Localizer.GetText(108162, Localizer.TextTableKey), Localizer.GetText(142, Localizer.TextTableKey), _killerIgnoresPlayer, True, EntityChecker.Target)
        End Sub

        ''' <summary>
        ''' Linear scan that returns the first agent whose Anchor matches the ped, or Nothing when
        ''' none match or _members is empty. Anchor is cast to Entity, so an anchor of any other
        ''' type throws.
        ''' </summary>
        Private Function FindMember(actor As Ped) As CrowdAgent
            For Each agent As CrowdAgent In _members
                If EntityMatcher.Matches(DirectCast(agent.Anchor, Entity), actor, EntityMatcher.Target) Then
                    Return agent
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Proceeds when the id is missing or the ped has no agent. Example: id 5 already in
        ''' FriendlyModels but without an agent adds 5 again to FriendlyModels and _addedIds, so
        ''' both can hold duplicates. If the id is listed and an agent exists, nothing changes and
        ''' that agent is returned.
        ''' </summary>
        Public Function AddMember(actor As Ped) As CrowdAgent
            If Not FriendlyModels.Contains(ControlOps.GetId(actor, ControlOps.Target)) OrElse FindMember(actor) Is Nothing Then
                FriendlyModels.Add(ControlOps.GetId(actor, ControlOps.Target))
                _addedIds.Add(ControlOps.GetId(actor, ControlOps.Target))
                If Not _excludedIds.Contains(ControlOps.GetId(actor, ControlOps.Target)) Then
                    _excludedIds.Add(ControlOps.GetId(actor, ControlOps.Target))
                End If
                _isCancelled = True
                _checkpointTime = GameClock.GetTime(GameClock.Target)
                ' A ped keeps one agent: an agent added earlier for it takes the flag.
                If FindMember(actor) Is Nothing Then _members.Add(New CrowdAgent(Me, actor))
                FindMember(actor).IncludeCivilians = True
            End If
            Return FindMember(actor)
        End Function

        ''' <summary>
        ''' Gated on the id alone, so a ped whose id is already in HostileModels but which has no
        ''' agent gets none, and the call returns Nothing.
        ''' </summary>
        Public Function RemoveMember(actor As Ped) As CrowdAgent
            ' Only HostileModels is checked here. A ped that already has an agent from AddMember
            ' keeps that one agent, which takes the flag too.
            If Not HostileModels.Contains(ControlOps.GetId(actor, ControlOps.Target)) Then
                HostileModels.Add(ControlOps.GetId(actor, ControlOps.Target))
                _removedIds.Add(ControlOps.GetId(actor, ControlOps.Target))
                If Not _failedIds.Contains(ControlOps.GetId(actor, ControlOps.Target)) Then
                    _failedIds.Add(ControlOps.GetId(actor, ControlOps.Target))
                End If
                _isCancelled = True
                _checkpointTime = GameClock.GetTime(GameClock.Target)
                If FindMember(actor) Is Nothing Then _members.Add(New CrowdAgent(Me, actor))
                FindMember(actor).IncludeAllies = True
            End If
            Return FindMember(actor)
        End Function

        ''' <summary>
        ''' Same gate as RemoveMember, applied to NeutralModels: an already-listed id with no agent
        ''' yields Nothing.
        ''' </summary>
        Public Function UpdateMember(actor As Ped) As CrowdAgent
            If Not NeutralModels.Contains(ControlOps.GetId(actor, ControlOps.Target)) Then
                NeutralModels.Add(ControlOps.GetId(actor, ControlOps.Target))
                _pendingIds.Add(ControlOps.GetId(actor, ControlOps.Target))
                If Not _archivedIds.Contains(ControlOps.GetId(actor, ControlOps.Target)) Then
                    _archivedIds.Add(ControlOps.GetId(actor, ControlOps.Target))
                End If
                _isCancelled = True
                _checkpointTime = GameClock.GetTime(GameClock.Target)
                ' Unlike AddMember and RemoveMember, no Include flag is set on the agent.
                If FindMember(actor) Is Nothing Then _members.Add(New CrowdAgent(Me, actor))
            End If
            Return FindMember(actor)
        End Function

    End Class

End Class
End Namespace
