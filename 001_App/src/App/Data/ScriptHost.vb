' Drives playback of a media file through a DirectShow filter graph's control, seeking, position
' and audio interfaces, with calls to run, pause, stop, seek and set rate, volume and balance.
' Start resets the repeat counter and stopped flag, rewinds to 0 when forced or when
' TryUpdatePosition reports ready, then runs the graph. Most calls swallow COM failures and return
' defaults. Start and GetRate instead pass failures to the ErrorOccurred handlers through
' InvokeCallback, and SetRateAndNotify raises the event directly. The constructor leaves every
' interface field Nothing, so these must be assigned before playback calls can succeed.
Imports DirectShowLib

Namespace App.Data
Partial Public Class ScriptHost
    Public _filePath As Object
    Public _isStopped As Boolean
    ''' <summary>
    ''' Scale between fractional volume or balance and IBasicAudio's integer units; the constructor
    ''' sets it to 2000.
    ''' </summary>
    Private _basicAudioConstant As Integer
    ''' <summary>
    ''' Duration in seconds read by the previous TryUpdatePosition call, starting at -1.
    ''' </summary>
    Private _lastDuration As Double
    ''' <summary>
    ''' Counts TryUpdatePosition calls where the position passed an unchanged duration; Start and
    ''' Seek reset it.
    ''' </summary>
    Private _repeatCount As Short
    ''' <summary>
    ''' Stamped by Start and compared against by TryUpdatePosition when minSeconds is positive.
    ''' </summary>
    Private _lastUpdateTime As DateTime

    Private Event ErrorOccurred As Callback

    Public Sub SetRate(Optional rate As Double = 1.0)
        ' Has no Try, so the returned HRESULT is ignored and an unset _mediaSeeking throws to the
        ' caller.
        DirectCast(_mediaSeeking, IMediaSeeking).SetRate(rate)
    End Sub

    Public Sub Start(force As Boolean, Optional limit As Double = 0.0, Optional minSeconds As Double = 0.0)
        Dim hr As Integer
        _repeatCount = 0
        _isStopped = False
        hr = 0
        ' VB treats an empty string as equal to Nothing, so a fresh instance, whose path is
        ' String.Empty, returns here without running.
        If DirectCast(_filePath, String) = Nothing Then
            Return
        End If
        _lastUpdateTime = DateTime.Now
        Try
            Dim ready As Boolean
            ' force skips the readiness check and always rewinds to 0.
            If force Then
                ready = True
            Else
                ready = TryUpdatePosition(limit, minSeconds)
            End If
            If ready Then
                Seek(0.0)
            End If
            hr = DirectCast(MediaControl, IMediaControl).Run()
            ' Turns a failing HRESULT into an exception so it reaches the error handlers below.
            DsError.ThrowExceptionForHR(hr)
        Catch ex As Exception
            ' Copying the event's delegate to a local and checking it for Nothing means no call is
            ' made when no handler is attached.
            Dim cb As Callback = ErrorOccurredEvent
            If cb IsNot Nothing Then
                InvokeCallback(cb)
            End If
        End Try
    End Sub

    Public Sub Seek(position As Double)
        Try
            _repeatCount = 0
            DirectCast(_mediaSeeking, IMediaSeeking).SetPositions(CLng(position), AMSeekingSeekingFlags.AbsolutePositioning, CLng(position), AMSeekingSeekingFlags.NoFlush)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Pause()
        ' Pause sets the same flag as Stop, so _isStopped cannot tell the two apart.
        _isStopped = True
        Try
            If MediaControl IsNot Nothing Then
                DirectCast(MediaControl, IMediaControl).Pause()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub [Stop]()
        _isStopped = True
        Try
            If MediaControl IsNot Nothing Then
                DirectCast(MediaControl, IMediaControl).Stop()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetPosition() As Double
        Dim result As Double = 0.0
        Try
            ' On failure, result keeps 0.0, and GetDuration behaves the same way.
            DirectCast(MediaPosition, IMediaPosition).get_CurrentPosition(result)
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Function GetDuration() As Double
        Dim result As Double = 0.0
        Try
            DirectCast(MediaPosition, IMediaPosition).get_Duration(result)
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Sub SetBalance(value As Double)
        Try
            ' With the constant at 2000, a value of 0.5 sends 1000 and -1.0 sends -2000.
            DirectCast(BasicAudio, IBasicAudio).put_Balance(CInt(value * _basicAudioConstant))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetVolume(value As Double)
        Try
            ' The write is skipped when the level is within 0.0001 of the current one. Otherwise
            ' 0.75 maps to 1500 - 2000 = -500, the inverse of GetVolume.
            If Math.Abs(GetVolume() - value) > 0.0001 Then
                DirectCast(BasicAudio, IBasicAudio).put_Volume(CInt(value * _basicAudioConstant - _basicAudioConstant))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetVolume() As Double
        Dim volume As Integer = 0
        Try
            DirectCast(BasicAudio, IBasicAudio).get_Volume(volume)
        Catch ex As Exception
        End Try
        ' With _basicAudioConstant = 2000, a raw value of 0 gives 1.0 and -2000 gives 0.0. If the
        ' read fails, volume stays 0 and 1.0 is returned.
        Return 1.0 + volume / _basicAudioConstant
    End Function

    Public Sub New()
        _filterGraph = Nothing
        MediaControl = Nothing
        BasicAudio = Nothing
        _mediaSeeking = Nothing
        MediaPosition = Nothing
        _filePath = String.Empty
        _isStopped = False
        _basicAudioConstant = 2000
        _lastDuration = -1.0
        _repeatCount = 0
    End Sub

    Public Function TryUpdatePosition(limit As Double, Optional minSeconds As Double = 0.0) As Boolean
        Dim result As Boolean
        Try
            ' When minSeconds is positive, only the time since Start decides: with minSeconds 3, 4
            ' s elapsed gives True.
            If minSeconds > 0.0 Then
                Dim current As DateTime = DateTime.Now
                Dim elapsed As TimeSpan = current.Subtract(_lastUpdateTime)
                result = elapsed.TotalSeconds > minSeconds
            ElseIf MediaPosition Is Nothing Then
                result = True
            Else
                Dim position As Double = 0.0
                Dim duration As Double = 0.0
                DirectCast(MediaPosition, IMediaPosition).get_CurrentPosition(position)
                DirectCast(MediaPosition, IMediaPosition).get_Duration(duration)
                ' A position within the duration is ready. A position past it is ready only on the
                ' tenth such call with an unchanged duration since the counter was last reset, and
                ' that call zeroes the counter.
                Dim isValid As Boolean = duration >= position
                If Not isValid Then
                    isValid = _lastDuration = duration
                    If isValid Then
                        _repeatCount += 1S
                        If _repeatCount < 10 Then
                            isValid = False
                        Else
                            _repeatCount = 0
                        End If
                    End If
                End If
                If isValid Then
                    ' _lastDuration holds the previous call's duration in seconds and limit is in
                    ' milliseconds. With limit 5000, the previous duration must be at least 5 s.
                    ' The first call always fails this, since _lastDuration starts at -1.
                    If Not (limit <= 0.0) AndAlso _lastDuration * 1000.0 < limit Then
                        isValid = False
                    End If
                End If
                ' Stored whatever the outcome, so the next call's limit check uses this duration.
                _lastDuration = duration
                result = isValid
            End If
        Catch ex As Exception
            ' Any COM failure counts as ready, so Start will rewind.
            result = True
        End Try
        Return result
    End Function

    Public Function GetRate() As Double
        Dim result As Double
        Try
            Dim hr As Integer = 0
            Dim rate As Double = 1.0
            hr = DirectCast(MediaPosition, IMediaPosition).get_Rate(rate)
            DsError.ThrowExceptionForHR(hr)
            result = rate
        Catch ex As Exception
            Dim cb As Callback = ErrorOccurredEvent
            If cb IsNot Nothing Then
                InvokeCallback(cb)
            End If
            ' Falls back to the normal rate after reporting the error.
            result = 1.0
        End Try
        Return result
    End Function

    Public Sub SetRateAndNotify(rate As Double)
        Try
            Dim hr As Integer = 0
            hr = DirectCast(MediaPosition, IMediaPosition).put_Rate(rate)
            DsError.ThrowExceptionForHR(hr)
        Catch ex As Exception
            ' Unlike Start and GetRate, this raises the event directly rather than through
            ' InvokeCallback.
            RaiseEvent ErrorOccurred()
        End Try
    End Sub

End Class
End Namespace
