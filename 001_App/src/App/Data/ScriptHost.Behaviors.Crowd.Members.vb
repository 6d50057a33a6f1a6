' Keeps the ped bookkeeping of a Crowd in four collections: Slots of PedEntry, Members of
' BodyPartRagdollJob, PedHandles and Peds. TryJoin, RegisterPed and FindOrCreateSlot pass a ped
' through guard checks and then append a new PedEntry to Slots. The lookup functions scan Slots or
' Members in list order and compare entities with EntityMatcher.hht. The shared helpers take a
' list typed as Object and cast it to its concrete list type. BodyPartRagdollJob keeps a ped and
' its owning Crowd, and can set the owner's _isPending flag.
Imports GTA
Imports GTA.Native

Namespace App.Data

    Partial Public Class ScriptHost

        Partial Public Class Behaviors

            Partial Public Class Crowd

                ''' <summary>
                ''' Shared by every Crowd instance and typed as Object; GetActiveCrowd casts it back
                ''' to Crowd, and a Nothing value passes through as Nothing.
                ''' </summary>
                Private Shared _activeCrowd As Object

                'Adds A Ped To The Crowd Unless It Is Already Targeted
                Public Function TryJoin(ByVal target As Ped) As Boolean

                    ' A rejected ped returns False before any native call, so it keeps its props
                    ' and no slot is added.
                    If PedTargeting.hrn(Me, target, PedTargeting.hrl) Then

                        Return False

                    End If

                    ' The native strips all props from the ped before the slot exists; the entry
                    ' is created only after both calls return.
                    NativeCaller.gru(Hash.CLEAR_ALL_PED_PROPS, New InputArgument() {EntityRef.gvz(target, EntityRef.gvy)}, NativeCaller.grt)
                    acx.jiy(Me, ControlOps.gqs(target, ControlOps.gqa), 31086, 56604, acx.jit)

                    Dim entry As New PedEntry(target, Me)
                    ' Only TryJoin marks its entry as Interrupted; RegisterPed leaves the flag at
                    ' its default.
                    entry.Interrupted = True
                    Slots.Add(entry)
                    Return True

                End Function

                'Registers A Ped In A New Slot; Optionally Tracks It
                Public Function RegisterPed(ByVal target As Ped, ByVal track As Boolean) As Boolean

                    ' Uses the same guard as TryJoin, so a rejected ped is left untouched.
                    If PedTargeting.hrn(Me, target, PedTargeting.hrl) Then

                        Return False

                    End If

                    NativeCaller.gru(Hash.CLEAR_ALL_PED_PROPS, New InputArgument() {EntityRef.gvz(target, EntityRef.gvy)}, NativeCaller.grt)
                    acx.jiy(Me, ControlOps.gqs(target, ControlOps.gqa), 31086, 56604, acx.jit)

                    Dim entry As New PedEntry(target, Me)
                    Slots.Add(entry)

                    If track Then

                        ' There is no duplicate check here, so registering the same ped twice with
                        ' track set adds it to Peds twice.
                        Peds.Add(target)

                    End If

                    Return True

                End Function

                'Creates A Slot For A Ped Not Yet Known By Its Handle
                Public Function FindOrCreateSlot(ByVal target As Ped, ByVal track As Boolean) As PedEntry

                    ' Each of the three guards returns Nothing, so callers must null-check the
                    ' result.
                    If Not IsActive Then

                        Return Nothing

                    End If

                    If Not acu.jil(Me, acu.jij) Then

                        Return Nothing

                    End If

                    ' PedHandles prevents repeats by handle: a second call for the same ped
                    ' returns Nothing while the first slot stays in place. TryJoin and RegisterPed
                    ' never add to PedHandles.
                    If PedHandles.Contains(ControlOps.gqs(target, ControlOps.gqa)) Then

                        Return Nothing

                    End If

                    PedHandles.Add(ControlOps.gqs(target, ControlOps.gqa))

                    Dim entry As New PedEntry(target, Me)
                    Slots.Add(entry)

                    If track Then

                        Peds.Add(target)
                        ' When tracking, both the target and the entry's MainPed are appended, so
                        ' one call can add two items to Peds.
                        Peds.Add(DirectCast(entry.MainPed, Ped))

                    End If

                    Return entry

                End Function

                Public Function IsMemberPed(ByVal target As Entity) As Boolean

                    ' AndAlso short-circuits, so the cast to Ped and the scan of Members run only
                    ' when the PedQuery check passes.
                    Return PedQuery.gzb(target, PedQuery.gyt) AndAlso FindMember(DirectCast(target, Ped)) IsNot Nothing

                End Function

                Public Function HasMemberFor(ByVal target As Ped) As Boolean

                    ' Only the _ped link is searched here; a member matched only through its Ped
                    ' field does not count.
                    Dim job As BodyPartRagdollJob = FindLinkedMember(target)

                    If job Is Nothing Then

                        Return False

                    End If

                    ' This repeats the comparison that selected the job, so the result is True
                    ' whenever a linked member was found.
                    Return EntityMatcher.hht(DirectCast(job._ped, Entity), target, EntityMatcher.hhp)

                End Function

                Private Function FindMember(ByVal target As Ped) As BodyPartRagdollJob

                    ' Returns the first job, in list order, whose Ped or _ped matches; later
                    ' matching jobs are never reached.
                    For Each job As BodyPartRagdollJob In Members

                        If EntityMatcher.hht(DirectCast(job.Ped, Entity), target, EntityMatcher.hhp) OrElse EntityMatcher.hht(DirectCast(job._ped, Entity), target, EntityMatcher.hhp) Then

                            Return job

                        End If

                    Next

                    Return Nothing

                End Function

                Private Function FindLinkedMember(ByVal target As Ped) As BodyPartRagdollJob

                    For Each job As BodyPartRagdollJob In Members

                        If EntityMatcher.hht(DirectCast(job._ped, Entity), target, EntityMatcher.hhp) Then

                            Return job

                        End If

                    Next

                    Return Nothing

                End Function

                Public Function HasPedOwner(ByVal target As Entity) As Boolean

                    ' The cast to Ped happens only after the PedQuery check passes.
                    Return PedQuery.gzb(target, PedQuery.gyt) AndAlso acz.jjc(Me, DirectCast(target, Ped), acz.jjb) IsNot Nothing

                End Function

                Public Function IsNearPed(ByVal target As Entity) As Boolean

                    If Not PedQuery.gzb(target, PedQuery.gyt) Then

                        Return False

                    End If

                    Dim entry As PedEntry = acz.jjc(Me, DirectCast(target, Ped), acz.jjb)

                    ' An entry is found but the result is still False unless its Prop or its
                    ' MainPed is the target itself.
                    Return entry IsNot Nothing AndAlso (EntityMatcher.hht(DirectCast(entry.Prop, Entity), target, EntityMatcher.hhp) OrElse EntityMatcher.hht(DirectCast(entry.MainPed, Entity), target, EntityMatcher.hhp))

                End Function

                Private Function FindSlotFor(ByVal target As Ped) As PedEntry

                    ' Matches on Partner or MainPed, and the first matching slot in list order
                    ' wins.
                    For Each entry As PedEntry In Slots

                        If EntityMatcher.hht(DirectCast(entry.Partner, Entity), target, EntityMatcher.hhp) OrElse EntityMatcher.hht(DirectCast(entry.MainPed, Entity), target, EntityMatcher.hhp) Then

                            Return entry

                        End If

                    Next

                    Return Nothing

                End Function

                Friend Shared Function HasNoActiveCrowd() As Boolean

                    Return _activeCrowd Is Nothing

                End Function

                Friend Shared Function GetActiveCrowd() As Crowd

                    Return DirectCast(_activeCrowd, Crowd)

                End Function

                ''' <summary>
                ''' These helpers accept Object and cast directly; passing a Members list where a
                ''' Slots list is expected throws InvalidCastException.
                ''' </summary>
                Friend Shared Function CountSlots(ByVal list As Object) As Integer

                    Return DirectCast(list, List(Of PedEntry)).Count

                End Function

                Friend Shared Sub RemoveSlotAt(ByVal list As Object, ByVal index As Integer)

                    DirectCast(list, List(Of PedEntry)).RemoveAt(index)

                End Sub

                ''' <summary>
                ''' Same pattern as above, but for the BodyPartRagdollJob list.
                ''' </summary>
                Friend Shared Function CountMembers(ByVal list As Object) As Integer

                    Return DirectCast(list, List(Of BodyPartRagdollJob)).Count

                End Function

                Friend Shared Sub ClearMembers(ByVal list As Object)

                    DirectCast(list, List(Of BodyPartRagdollJob)).Clear()

                End Sub

                Friend Shared Sub ClearSlots(ByVal list As Object)

                    DirectCast(list, List(Of PedEntry)).Clear()

                End Sub

                Partial Friend Class BodyPartRagdollJob

                    ''' <summary>
                    ''' Ped holds the GTA.Ped passed to the constructor and is cast back to Entity
                    ''' wherever it is used.
                    ''' </summary>
                    Public Ped As Object
                    Public BodyPart As TBodyPart
                    Private _owner As Object
                    ''' <summary>
                    ''' Starts as Nothing and is never set in this class; FindLinkedMember and
                    ''' HasMemberFor match only on it.
                    ''' </summary>
                    Public _ped As Object
                    Public IsActive As Boolean
                    Private Shared _memberCache As Object

                    Public Sub New(ByVal target As GTA.Ped, ByVal owner As Crowd)

                        ErrorReporter.gdf(ErrorReporter.gcl)
                        ErrorReporter.gdf(ErrorReporter.gcm)

                        _ped = Nothing
                        IsActive = False
                        Ped = target
                        ' Every new job starts targeting the full body and inactive.
                        BodyPart = TBodyPart.fullBody
                        _owner = owner

                    End Sub

                    'Releases The Ped When It Is Not The Player's Character
                    Public Sub Update()

                        Try

                            Dim release As Boolean

                            ' release stays False unless the PedQuery check passes and Ped differs
                            ' from the entity built from ModelHashes.glg.
                            If PedQuery.gzb(DirectCast(Ped, Entity), PedQuery.gyu) Then

                                release = Not EntityMatcher.hht(DirectCast(Ped, Entity), ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), EntityMatcher.hhp)

                            Else

                                release = False

                            End If

                            If release Then

                                PlayerSetter.had(Ped, PlayerSetter.gzy)

                            End If

                        Catch ex As Exception

                        End Try

                    End Sub

                    Private Function TryStartTask(ByVal pedHandle As Integer, ByVal taskArg1 As Integer, ByVal taskArg2 As Integer) As Boolean

                        Try

                            act.jih(pedHandle, taskArg1, taskArg2, act.jig)

                            ' The pending flag is set only after act.jih returns without throwing,
                            ' and only for the handle built from ModelHashes.glg.
                            If pedHandle = ControlOps.gqs(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), ControlOps.gqa) Then

                                DirectCast(_owner, Crowd)._isPending = True

                            End If

                            Return True

                        Catch ex As Exception

                            ' A throwing task call yields False and leaves the owner's pending
                            ' flag as it was.
                            Return False

                        End Try

                    End Function

                End Class

            End Class

        End Class

    End Class

End Namespace
