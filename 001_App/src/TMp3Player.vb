' Wraps a DirectShow filter graph to play one audio file at a time, with start, pause, stop, seek,
' rate, volume and balance controls. openMedia must run first: it builds the graph and takes the
' interfaces that every other method uses. The interfaces are Nothing until then and again after
' CloseClip, and methods that reach them then fail quietly. Failures in opening, playing, rate
' changes and closing raise MedClose. Other failures are swallowed and return defaults.
Imports System.Runtime.InteropServices

Imports DirectShowLib

Public Class TMp3Player
    Private Event MedClose As EventHandler
    Private Delegate Sub EventHandler()

    Public Enum PlayState
        Stopped
        Paused
        Running
        Init
    End Enum

    Private m_FilterGraph As IGraphBuilder = Nothing
    Public mediaControl As IMediaControl = Nothing
    Public basicAudio As IBasicAudio = Nothing
    Private mediaSeeking As IMediaSeeking = Nothing
    Public mediaPosition As IMediaPosition = Nothing
    Public filename As String = [String].Empty
    Public bPlaying As Boolean = False

    ''' <summary>
    ''' Scale between the caller's coefficients and IBasicAudio units, used by both the balance and
    ''' volume conversions.
    ''' </summary>
    Private BasicAudioConstant As Integer = 2000

    ''' <summary>
    ''' Builds the graph that plays pFilename and takes its control, seeking, position and audio
    ''' interfaces. On failure filename stays empty, so playMedia does nothing.
    ''' </summary>
    Public Sub openMedia(pFilename As String)
        Dim hr As Integer = 0

        ' Releases any previous graph first, so only one graph is held at a time.
        CloseInterfaces()
        filename = [String].Empty
        Try
            m_FilterGraph = CType(New FilterGraph(), IGraphBuilder)
            hr = m_FilterGraph.RenderFile(pFilename, Nothing)
            DsError.ThrowExceptionForHR(hr)

            mediaControl = CType(m_FilterGraph, IMediaControl)
            mediaSeeking = CType(m_FilterGraph, IMediaSeeking)
            mediaPosition = CType(m_FilterGraph, IMediaPosition)
            basicAudio = CType(m_FilterGraph, IBasicAudio)
            filename = pFilename
        Catch ex As Exception
            RaiseEvent MedClose()
        End Try
    End Sub

    Public Sub playMedia(bFromStart As Boolean)
        Dim hr As Integer = 0

        ' In VB a String compared to Nothing is also true when it is empty, so this returns after
        ' a failed or absent open.
        If filename = Nothing Then
            Return
        End If

        Try
            ' Playback restarts at zero when asked to, or when the clip has reached its end, so
            ' Run does not resume at the end.
            If bFromStart OrElse hasEnded() Then
                setPosition(0)
            End If

            hr = mediaControl.Run()
            DsError.ThrowExceptionForHR(hr)
            bPlaying = True
        Catch ex As Exception
            RaiseEvent MedClose()
        End Try
    End Sub

    Public Sub setPosition(pPos As Double)
        Try
            ' CLng rounds the value to a whole number before it reaches the seeking interface, and
            ' any error is swallowed.
            mediaSeeking.SetPositions(CLng(pPos), AMSeekingSeekingFlags.AbsolutePositioning, CLng(pPos), AMSeekingSeekingFlags.NoFlush)
        Catch
        End Try
    End Sub


    Public Sub pauseMedia()
        bPlaying = False

        Try
            If mediaControl IsNot Nothing Then
                mediaControl.Pause()
            End If
        Catch
        End Try
    End Sub


    Public Sub stopMedia()
        bPlaying = False

        Try
            If mediaControl IsNot Nothing Then
                mediaControl.[Stop]()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function getDuration() As Double
        Dim duration As Double = 0

        Try
            ' Leaves 0 if no clip is open or the call fails.
            mediaPosition.get_Duration(duration)
        Catch
        End Try

        Return duration
    End Function

    Public Function getPosition() As Double
        Dim position As Double = 0

        Try
            mediaPosition.get_CurrentPosition(position)
        Catch
        End Try

        Return position
    End Function

    Public Sub setBalance(pBalanceCoef As Double)
        Try
            ' Example: a coefficient of 0.5 sends 1000, and -1 sends -2000.
            basicAudio.put_Balance(CInt(pBalanceCoef * BasicAudioConstant))
        Catch
        End Try
    End Sub

    Public Sub setVolume(pVolumeCoef As Double)
        Try
            ' Example: 1.0 sends 0 and 0.0 sends -2000, so volume runs from -2000 up to 0.
            basicAudio.put_Volume(CInt(pVolumeCoef * BasicAudioConstant - BasicAudioConstant))
        Catch
        End Try
    End Sub

    Public Function getVolume() As Double
        Dim volume As Integer = 0

        Try
            basicAudio.get_Volume(volume)
        Catch
        End Try

        ' Inverts setVolume: a volume of -2000 gives 0.0 and 0 gives 1.0; when the read fails,
        ' volume stays 0 and the result is 1.0.
        Return CDbl(1 + volume / CDbl(BasicAudioConstant))
    End Function

    Public Function hasEnded() As Boolean
        Try
            If mediaPosition Is Nothing Then
                Return True
            End If

            Dim duration As Double = 0
            Dim position As Double = 0

            mediaPosition.get_Duration(duration)
            mediaPosition.get_CurrentPosition(position)

            ' The clip counts as ended once position reaches or passes duration, and a reported
            ' duration of 0 also counts as ended.
            Dim bResult = (position >= duration)

            If bResult Then
                bPlaying = False
            End If

            Return bResult
        Catch
            ' Any failure reads as ended, so playMedia then rewinds before running.
            bPlaying = False
            Return True
        End Try
    End Function

    Public Sub SetPlayRate(NewRate As Double)
        Try
            Dim hr As Integer = 0

            hr = mediaPosition.put_Rate(NewRate)
            DsError.ThrowExceptionForHR(hr)
        Catch ex As Exception
            RaiseEvent MedClose()
        End Try
    End Sub

    Public Sub CloseClip()
        Try
            Dim hr As Integer = 0

            CloseInterfaces()
        Catch ex As Exception
            RaiseEvent MedClose()
        End Try
    End Sub

    Private Sub CloseInterfaces()
        Try
            Dim hr As Integer = 0

            mediaSeeking = Nothing
            mediaPosition = Nothing
            mediaControl = Nothing
            basicAudio = Nothing

            ' When no graph exists yet, as on the first openMedia, this call throws and the catch
            ' skips the rest, but the interface fields above are already cleared.
            Marshal.ReleaseComObject(m_FilterGraph)

            m_FilterGraph = Nothing
            GC.Collect()

        Catch ex As Exception
        End Try
    End Sub
End Class
