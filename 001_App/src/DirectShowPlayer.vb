' Wraps a DirectShow graph's control, seeking, position and audio interfaces behind simple
' playback calls. Play seeks to zero when asked or when IsAtEnd reports the end, runs the graph
' and sets IsRunning, or raises MedClose on failure. Pause, Stop and IsAtEnd clear IsRunning. Most
' calls swallow exceptions, so getters fall back to zero and setters do nothing.
Option Strict On

Imports DirectShowLib

Public Partial Class DirectShowPlayer

#Region "Members"

    Private _graphBuilder As DirectShowLib.IGraphBuilder

    Public MediaControl As DirectShowLib.IMediaControl
    Public BasicAudio As DirectShowLib.IBasicAudio
    Private _mediaSeeking As DirectShowLib.IMediaSeeking
    Public MediaPosition As DirectShowLib.IMediaPosition
    Public FilePath As String

    Private Event MedClose As PlaybackFailedHandler

    ' Флаг воспроизведения
    Public IsRunning As Boolean

    Private _volumeRange As Integer

#End Region

    Public Sub Play(bFromStart As Boolean)

        If FilePath = Nothing Then Return ' на случай неинициализированного плеера

        ' hr returns hresults, 0 means "No error"
        Dim hr As Integer = 0

        Try

            ' Запустим (или продолжим)
            If bFromStart OrElse IsAtEnd() Then Call Seek(0)

            hr = MediaControl.Run()

            ' A negative HRESULT becomes an exception, so IsRunning stays false and MedClose is
            ' raised.
            DsError.ThrowExceptionForHR(hr) ' Exception if hr < 0

            IsRunning = True

        Catch ex As Exception

            RaiseEvent MedClose()

        End Try

    End Sub

    Public Sub Seek(pPos As Double)

        Try

            ' Stop position equals start position, so CLng rounds both the same way.
            _mediaSeeking.SetPositions(CLng(pPos), AMSeekingSeekingFlags.AbsolutePositioning, _
                                           CLng(pPos), AMSeekingSeekingFlags.NoFlush)

        Catch
        End Try

    End Sub

    Public Sub Pause()

        IsRunning = False
        Try

            If MediaControl IsNot Nothing Then Call MediaControl.Pause()

        Catch
        End Try

    End Sub

    Public Sub [Stop]()

        IsRunning = False
        Try

            If MediaControl IsNot Nothing Then Call MediaControl.Stop()

        Catch ex As Exception
        End Try

    End Sub

    Public Function GetDuration() As Double

        Dim p As Double = 0
        Try

            MediaPosition.get_Duration(p)

        Catch
        End Try

        Return p

    End Function

    Public Function GetPosition() As Double

        Dim p As Double = 0
        Try

            MediaPosition.get_CurrentPosition(p)

        Catch
        End Try

        Return p

    End Function

    Public Sub SetBalance(pBalanceCoef As Double)

        Try

            ' The coefficient is multiplied by _volumeRange, so with a range of 10000, -0.5 gives
            ' -5000.
            BasicAudio.put_Balance(CInt(pBalanceCoef * _volumeRange))

        Catch
        End Try

    End Sub

    Public Sub SetVolume(pVolumeCoef As Double)

        ' диапазон отрицательный, от -10000 до 0
        Try

            ' Maps 0..1 onto -range..0: with a range of 10000, 0.75 gives 7500 - 10000 = -2500.
            BasicAudio.put_Volume(CInt(pVolumeCoef * _volumeRange - _volumeRange))

        Catch
        End Try

    End Sub

    Public Function GetVolumeFraction() As Double

        Dim v As Integer = 0
        Try
            BasicAudio.get_Volume(v)
        Catch
        End Try

        ' Inverse of SetVolume: -2500 gives 1 - 0.25 = 0.75, and if get_Volume fails, v stays 0
        ' and the result is 1.
        Return 1 + (CDbl(v) / CDbl(_volumeRange))

    End Function

    Public Function IsAtEnd() As Boolean
        Try

            If MediaPosition Is Nothing Then Return True

            Dim maxPos As Double = 0
            Dim curPos As Double = 0

            MediaPosition.get_Duration(maxPos)
            MediaPosition.get_CurrentPosition(curPos)

            ' If both reads fail silently, both stay 0 and the player counts as ended.
            If curPos >= maxPos Then IsRunning = False

            Return curPos >= maxPos
        Catch
            ' Any failure counts as the end, so the next Play seeks back to zero.
            IsRunning = False
            Return True
        End Try
    End Function

End Class
