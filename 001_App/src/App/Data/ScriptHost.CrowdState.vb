' Fills three integer model-id lists (friendly, hostile, neutral) from text files: each file's
' first line is split on semicolons, and every part that parses as an integer and is not already
' in the list is added. The three passes run in a fixed order. Each pass has its own Try, so an
' error in one pass ends only that pass and never the later ones. An agent type holds per-ped
' targeting state, weights and timestamps. A shared helper removes one entry from an integer list
' handed over as Object.
Imports GTA

Namespace App.Data
Partial Public Class ScriptHost

    Partial Public Class CrowdState

        ''' <summary>
        ''' Lists only grow here. Ids already present are skipped, so running this again adds only
        ''' ids that are new.
        ''' </summary>
        Private Sub LoadPedFiles()
            Dim reader As IO.StreamReader = Nothing
            Dim line As String
            Dim parts As String()

            Try
                ' The folder is the directory part of Relationship cast to String. If Relationship
                ' is not a String, DirectCast throws, the outer Catch runs, and the friendly pass
                ' is skipped.
                Dim friendlyDir As New IO.DirectoryInfo(IO.Path.GetDirectoryName(DirectCast(Relationship, String)))
                For Each file As IO.FileInfo In friendlyDir.GetFiles("")
                    ' Per-file guard: if a file can't be opened, or its first line is Nothing so
                    ' Split throws, that file is skipped and the loop continues.
                    Try
                        reader = New IO.StreamReader(file.FullName)
                        ' Only the first line counts. The reader is closed before parsing, so the
                        ' file handle is released before the ids are processed.
                        line = reader.ReadLine()
                        reader.Close()
                        reader.Dispose()
                        parts = line.Split(";"c)
                        For Each part As String In parts
                            Dim modelId As Integer
                            ' Trim lets "12; 34 ;x" give 12 and 34. "x" and the empty parts from
                            ' ";;" fail TryParse and are dropped.
                            If Integer.TryParse(part.Trim(), modelId) Then
                                If Not FriendlyModels.Contains(modelId) Then
                                    FriendlyModels.Add(modelId)
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ' The reader may already be closed here. The inner Try swallows any error
                        ' from closing it again, so cleanup never throws out of the loop.
                        If reader IsNot Nothing Then
                            Try
                                reader.Close()
                                reader.Dispose()
                            Catch
                            End Try
                        End If
                    End Try
                Next
            Catch
                If reader IsNot Nothing Then
                    Try
                        reader.Close()
                        reader.Dispose()
                    Catch
                    End Try
                End If
            End Try

            ' Cleared so that the hostile pass's Catch blocks never act on the last reader left
            ' over from the friendly pass.
            reader = Nothing
            Try
                ' Same steps as the friendly pass, but ids go to HostileModels.
                Dim hostileDir As New IO.DirectoryInfo(IO.Path.GetDirectoryName(DirectCast(Relationship, String)))
                For Each file As IO.FileInfo In hostileDir.GetFiles("")
                    Try
                        reader = New IO.StreamReader(file.FullName)
                        line = reader.ReadLine()
                        reader.Close()
                        reader.Dispose()
                        parts = line.Split(";"c)
                        For Each part As String In parts
                            Dim modelId As Integer
                            If Integer.TryParse(part.Trim(), modelId) Then
                                If Not HostileModels.Contains(modelId) Then
                                    HostileModels.Add(modelId)
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        If reader IsNot Nothing Then
                            Try
                                reader.Close()
                                reader.Dispose()
                            Catch
                            End Try
                        End If
                    End Try
                Next
            Catch
                If reader IsNot Nothing Then
                    Try
                        reader.Close()
                        reader.Dispose()
                    Catch
                    End Try
                End If
            End Try

            ' The neutral pass reads one file whose path is built from Relationship, not a
            ' directory of files.
            reader = Nothing
            Try
                reader = New IO.StreamReader(DirectCast(Relationship, String) & "")
                line = reader.ReadLine()
                reader.Close()
                reader.Dispose()
                parts = line.Split(";"c)
                For Each part As String In parts
                    Dim modelId As Integer
                    If Integer.TryParse(part.Trim(), modelId) Then
                        If Not NeutralModels.Contains(modelId) Then
                            NeutralModels.Add(modelId)
                        End If
                    End If
                Next
            Catch
                If reader IsNot Nothing Then
                    Try
                        reader.Close()
                        reader.Dispose()
                    Catch
                    End Try
                End If
            End Try
        End Sub

        Partial Public Class CrowdAgent
            ''' <summary>
            ''' Set by the constructor to the owning CrowdState, typed as Object.
            ''' </summary>
            Private _owner As Object = Nothing

            Public Anchor As Object = Nothing

            Private _lastCheckTime As DateTime
            Private _lastUpdate As DateTime
            Public Target As Object
            Public PreviousTarget As Object
            Private _isBlocked As Boolean = False
            Private _lastSpawnTime As DateTime
            Public Leader As Object = Nothing
            Public Blacklist As List(Of Entity) = New List(Of Entity)
            Public IncludeCivilians As Boolean = False
            Public IncludeAllies As Boolean = False
            Private _lastCheck As DateTime
            Private _candidates As List(Of Entity) = New List(Of Entity)
            Public _isLocked As Boolean = False
            Public _nearbyPeds As List(Of Ped) = New List(Of Ped)
            Public DistanceWeight As Double = 1.0
            Public HeadingWeight As Double = 1.0
            Public RadiusScale As Double = 1.0
            Public AngleWeight As Double = 1.0
            Public _isDirty As Boolean = False
            Public _nextCheck As DateTime
            Private _cachedData As Object = Nothing
            Private _isCached As Boolean = False

            ''' <summary>
            ''' Returns a Boolean boxed as Object: True while less than 1000 ms have passed since
            ''' _lastSpawnTime. For example, 400 ms after that time it gives True, and 1500 ms after
            ''' it gives False.
            ''' </summary>
            Private Function IsRecentlyUpdated() As Object
                Return Now.Subtract(_lastSpawnTime).TotalMilliseconds < 1000
            End Function

            ''' <summary>
            ''' The timestamp moves only when civilians or allies are included. Otherwise
            ''' _lastUpdate keeps its earlier value.
            ''' </summary>
            Public Sub RefreshTimestamp()
                If IncludeCivilians OrElse IncludeAllies Then
                    _lastUpdate = Now
                End If
            End Sub

            ''' <summary>
            ''' The anchor ped is stored as Object in the public Anchor field.
            ''' </summary>
            Public Sub New(ByVal owner As CrowdState, ByVal anchorPed As Ped)
                _owner = owner
                Anchor = anchorPed
            End Sub

            ''' <summary>
            ''' With useCurrent False, PreviousTarget is returned while it still exists in the game
            ''' world; otherwise Target is returned. With useCurrent True, AndAlso short-circuits,
            ''' so PreviousTarget is never read.
            ''' </summary>
            Public Function ResolveEntity(ByVal useCurrent As Boolean) As Object
                If Not useCurrent AndAlso CType(PreviousTarget, Entity).Exists() Then
                    Return PreviousTarget
                End If
                Return Target
            End Function
        End Class

        ''' <summary>
        ''' The list must really be a List(Of Integer), or DirectCast throws. The index must be in 0
        ''' to Count-1, or RemoveAt throws. Later items shift down by one.
        ''' </summary>
        Friend Shared Sub RemoveIdAt(ByVal list As Object, ByVal index As Integer)
            DirectCast(list, List(Of Integer)).RemoveAt(index)
        End Sub
    End Class
End Class
End Namespace
