' Stand-in for the DirectShowLib library: the filter graph and the interfaces TMp3Player calls.
' There is no sound device here, so the graph "plays" on the clock: RenderFile takes the file's
' duration from its WAV header, and position, run/pause/stop, rate, volume and balance are kept as
' set. A missing or unreadable file gives a failing HRESULT. For the speaker, the first run of a
' rendered file writes "sound: FILE" to standard output (the host's output); a rewind and run does not.
Imports System.IO

Namespace DirectShowLib
    <Flags>
    Public Enum AMSeekingSeekingFlags
        NoPositioning = 0
        AbsolutePositioning = 1
        NoFlush = &H20
    End Enum

    Public Interface IGraphBuilder
        Function RenderFile(file As String, playList As String) As Integer
    End Interface
    Public Interface IMediaControl
        Function Run() As Integer
        Function Pause() As Integer
        Function [Stop]() As Integer
    End Interface
    Public Interface IMediaSeeking
        ''' <summary>Positions in 100-ns units.</summary>
        Function SetPositions(current As Long, currentFlags As AMSeekingSeekingFlags, [stop] As Long, stopFlags As AMSeekingSeekingFlags) As Integer
    End Interface
    Public Interface IMediaPosition
        Function get_Duration(ByRef duration As Double) As Integer
        Function get_CurrentPosition(ByRef position As Double) As Integer
        Function put_Rate(rate As Double) As Integer
    End Interface
    Public Interface IBasicAudio
        Function put_Volume(volume As Integer) As Integer
        Function get_Volume(ByRef volume As Integer) As Integer
        Function put_Balance(balance As Integer) As Integer
        Function get_Balance(ByRef balance As Integer) As Integer
    End Interface

    Public NotInheritable Class DsError
        Public Shared Sub ThrowExceptionForHR(hr As Integer)
            If hr < 0 Then Throw New Runtime.InteropServices.COMException("DirectShow error 0x" & hr.ToString("X8"), hr)
        End Sub
    End Class

    Public Class FilterGraph
        Implements IGraphBuilder, IMediaControl, IMediaSeeking, IMediaPosition, IBasicAudio
        Public Const E_FAIL As Integer = &H80004005
        Public Const VFW_E_UNKNOWN_FILE_TYPE As Integer = &H80040240

        Private duration As Double = 0
        Private fileName As String = ""
        Private heard As Boolean = False
        Private basePosition As Double = 0
        Private runningSince As DateTime = DateTime.MinValue
        Private rate As Double = 1
        Public Volume As Integer = 0
        Public Balance As Integer = 0
        Public ReadOnly Property IsRunning As Boolean
            Get
                Return runningSince <> DateTime.MinValue
            End Get
        End Property

        ''' <summary>Reads a RIFF/WAVE header: duration = data bytes / bytes per second.</summary>
        Public Function RenderFile(file As String, playList As String) As Integer Implements IGraphBuilder.RenderFile
            Try
                Using r As New BinaryReader(IO.File.OpenRead(file))
                    ' An MP3 or any other non-WAV file returns VFW_E_UNKNOWN_FILE_TYPE here,
                    ' whereas DirectShow builds a graph for any format it has filters for.
                    If New String(r.ReadChars(4)) <> "RIFF" Then Return VFW_E_UNKNOWN_FILE_TYPE
                    r.ReadInt32()
                    If New String(r.ReadChars(4)) <> "WAVE" Then Return VFW_E_UNKNOWN_FILE_TYPE
                    Dim bytesPerSecond As Integer = 0
                    While r.BaseStream.Position + 8 <= r.BaseStream.Length
                        Dim id As String = New String(r.ReadChars(4))
                        Dim size As Integer = r.ReadInt32()
                        If id = "fmt " Then
                            r.ReadBytes(8)
                            bytesPerSecond = r.ReadInt32()
                            r.ReadBytes(size - 12)
                        ElseIf id = "data" Then
                            If bytesPerSecond <= 0 Then Return VFW_E_UNKNOWN_FILE_TYPE
                            duration = size / bytesPerSecond
                            fileName = file.Split("\"c, "/"c).Last()
                            heard = False
                            Return 0
                        Else
                            r.ReadBytes(size)
                        End If
                    End While
                End Using
            Catch
                Return E_FAIL
            End Try
            Return VFW_E_UNKNOWN_FILE_TYPE
        End Function

        Private Function position() As Double
            Dim p As Double = basePosition
            If IsRunning Then p += DateTime.Now.Subtract(runningSince).TotalSeconds * rate
            Return System.Math.Min(p, duration)
        End Function
        Public Function Run() As Integer Implements IMediaControl.Run
            If Not IsRunning Then runningSince = DateTime.Now
            If Not heard Then Console.WriteLine("sound: " & fileName)
            heard = True
            Return 0
        End Function
        Public Function Pause() As Integer Implements IMediaControl.Pause
            basePosition = position()
            runningSince = DateTime.MinValue
            Return 0
        End Function
        Public Function [Stop]() As Integer Implements IMediaControl.Stop
            Return Pause()
        End Function
        ''' <summary>
        ''' The stop position and stopFlags are ignored here, so AbsolutePositioning in stopFlags
        ''' sets no end point; the DirectShow filter graph would end playback at that stop time.
        ''' </summary>
        Public Function SetPositions(current As Long, currentFlags As AMSeekingSeekingFlags, [stop] As Long, stopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
            If (currentFlags And AMSeekingSeekingFlags.AbsolutePositioning) <> 0 Then
                basePosition = current / 10000000.0
                If IsRunning Then runningSince = DateTime.Now
            End If
            Return 0
        End Function
        Public Function get_Duration(ByRef d As Double) As Integer Implements IMediaPosition.get_Duration
            d = duration
            Return 0
        End Function
        Public Function get_CurrentPosition(ByRef p As Double) As Integer Implements IMediaPosition.get_CurrentPosition
            p = position()
            Return 0
        End Function
        Public Function put_Rate(r As Double) As Integer Implements IMediaPosition.put_Rate
            If r <= 0 Then Return E_FAIL
            basePosition = position()
            If IsRunning Then runningSince = DateTime.Now
            rate = r
            Return 0
        End Function
        Public Function put_Volume(v As Integer) As Integer Implements IBasicAudio.put_Volume
            If v < -10000 OrElse v > 0 Then Return E_FAIL
            Volume = v
            Return 0
        End Function
        Public Function get_Volume(ByRef v As Integer) As Integer Implements IBasicAudio.get_Volume
            v = Volume
            Return 0
        End Function
        Public Function put_Balance(b As Integer) As Integer Implements IBasicAudio.put_Balance
            If b < -10000 OrElse b > 10000 Then Return E_FAIL
            Balance = b
            Return 0
        End Function
        Public Function get_Balance(ByRef b As Integer) As Integer Implements IBasicAudio.get_Balance
            b = Balance
            Return 0
        End Function
    End Class
End Namespace
