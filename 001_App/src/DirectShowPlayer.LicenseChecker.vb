Imports System.IO
Imports System.Management
Imports GTA

Partial Public Class DirectShowPlayer
    Partial Public Class LicenseChecker

        Private FileName As String
        Private IsSeekable As Boolean, IsCaptureOn As Boolean
        Private StartedAt As Date

        ''' <summary>
        ''' Each text getter returns an empty string instead of throwing if reading from Texts
        ''' fails.
        ''' </summary>
        Private Function GetTitleText() As String
            Try
                Return Texts.TitleText
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetLaunchPath() As String
            Try
                Return Texts.LaunchPath
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetFallbackText() As String
            Try
                Return Texts.FallbackText
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetInfoText() As String
            Try
                Return Texts.InfoText
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetStatusText() As String
            Try
                Return Texts.StatusText
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' If any part fails, the whole message becomes an empty string, not a partial one.
        ''' </summary>
        Private Function FormatMissingFileError(ByVal missingFile As String) As String
            Try
                Return Texts.MissingFilePrefix & GetLaunchPath() & Texts.MissingFileMiddle & missingFile
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetLaunchingSubtitle() As String
            Try
                Return Texts.LaunchingSubtitle
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetFallbackSubtitle() As String
            Try
                Return Texts.FallbackSubtitle
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function LaunchProcess(ByVal sProc As String) As Boolean
            Try
                Try
                    Dim settings As New ArgumentSink(GetConfigPath())
                    ' Defaults to an empty string when the key is absent, which sends the launch
                    ' down the direct-start branch below.
                    Dim FileIsHere As String = settings.ReadValue(GetLaunchPath(), GetConfigKey(), "", True)

                    ' A blank or whitespace-only path counts as unset, so sProc is started as the
                    ' program itself.
                    If FileIsHere.Trim() <> "" Then
                        If File.Exists(FileIsHere) Then
                            UI.ShowSubtitle(GetLaunchingSubtitle(), 10000)

                            Process.Start(FileIsHere, sProc)
                        Else
                            ' This is caught just below, prefixed with LaunchErrorPrefix, then
                            ' shown by the outer handler, so the caller only sees False.
                            Throw New Exception(FormatMissingFileError(FileIsHere))
                        End If
                    Else
                        UI.ShowSubtitle(GetFallbackSubtitle(), 10000)
                        Process.Start(sProc)
                    End If
                Catch e As Exception
                    ' Clears the 10000 ms (10 s) subtitle that may still be on screen after a
                    ' failed start.
                    UI.ShowSubtitle("")
                    Throw New Exception(Texts.LaunchErrorPrefix & e.Message)
                End Try
                ' True means only that Process.Start did not throw.
                Return True
            Catch ex As Exception
                THelper.showMessage(ex.Message, CStr(GetMessageTitle()), False, "Ok", True)
                Return False
            End Try
        End Function

        Private Function GetWmiQuery() As String
            Try
                Return Texts.WmiQuery
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Sub OnObjectReady(ByVal sender As Object, ByVal e As ObjectReadyEventArgs)
            ' IsSeekable is tested first, so when both flags are set only FileName is filled.
            If IsSeekable Then
                FileName = e.NewObject(GetWmiQuery()).ToString()
            ElseIf IsCaptureOn Then
                StartedAt = ManagementDateTimeConverter.ToDateTime(CStr(e.NewObject(Texts.TimeProperty)))
            End If
        End Sub

        Private Sub OnQueryCompleted(ByVal sender As Object, ByVal e As CompletedEventArgs)
            ' Completion clears both flags, which ends the waits in WaitForEvents early.
            IsSeekable = False
            IsCaptureOn = False
        End Sub

        Private Sub RunWmiQuery(ByVal query As String)
            Dim objSearcher As New ManagementObjectSearcher(query)

            Dim opm As New ManagementOperationObserver()
            AddHandler opm.ObjectReady, New ObjectReadyEventHandler(AddressOf OnObjectReady)

            AddHandler opm.Completed, New CompletedEventHandler(AddressOf OnQueryCompleted)

            ' This overload returns at once and delivers results through the observer's events.
            objSearcher.Get(opm)
        End Sub

        Private Sub WaitForEvents()
            Dim started As Date = Now
            ' Both loops measure from the same start, so together they wait at most 5000 ms, not
            ' 5000 ms each.
            While IsSeekable AndAlso Now.Subtract(started).TotalMilliseconds < 5000
                Script.Wait(5)
            End While

            While IsCaptureOn AndAlso Now.Subtract(started).TotalMilliseconds < 5000
                Script.Wait(5)
            End While
        End Sub

        Private Function GetCompletedText() As String
            Try
                Return Texts.CompletedText
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class
End Class
