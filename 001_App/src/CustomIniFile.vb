Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' A settings file in INI form ([section] then key=value lines), read from disk on every call so
''' that a person can edit it while the game runs. Note the argument order of every call: key first,
''' then section.
''' </summary>
Public Class CustomIniFile
    Private path As String

    Sub New(sPath As String)
        path = sPath
    End Sub

    ''' <summary>
    ''' Returns the value of the key, or sDefault when it is missing. The fourth argument, True at
    ''' every caller, writes the default into the file when the key is missing, so the file lists
    ''' every setting the script reads.
    ''' </summary>
    Public Function settingsGetString(sKey As String, sSection As String, sDefault As String, bWriteDefault As Boolean) As String
        Dim value As String = readValue(sKey, sSection)
        If value Is Nothing Then
            If bWriteDefault Then WriteINI(sKey, sSection, sDefault)
            Return sDefault
        End If
        Return value
    End Function
    Public Function settingsGetInt32(sKey As String, sSection As String, iDefault As Integer, bWriteDefault As Boolean) As Integer
        Dim i As Integer
        If Integer.TryParse(settingsGetString(sKey, sSection, CStr(iDefault), bWriteDefault), i) Then
            Return i
        End If
        Return iDefault
    End Function
    ''' <summary>
    ''' Reads "1"/"0", as WriteINIBool writes them, and "True"/"False", as WriteINI writes a Boolean.
    ''' </summary>
    Public Function settingsGetBoolean(sKey As String, sSection As String, bDefault As Boolean, bWriteDefault As Boolean) As Boolean
        Dim s As String = settingsGetString(sKey, sSection, If(bDefault, "1", "0"), bWriteDefault).Trim()
        Dim b As Boolean
        If s = "1" Then Return True
        If s = "0" Then Return False
        If Boolean.TryParse(s, b) Then Return b
        Return bDefault
    End Function
    ''' <summary>
    ''' Reads a key by its name (N, LControlKey) or number.
    ''' </summary>
    Public Function settingsGetKey(sKey As String, sSection As String, kDefault As Keys, bWriteDefault As Boolean) As Keys
        Dim s As String = settingsGetString(sKey, sSection, kDefault.ToString(), bWriteDefault).Trim()
        Dim k As Keys
        If [Enum].TryParse(s, True, k) Then Return k
        Return kDefault
    End Function
    Public Sub WriteINIBool(sKey As String, sSection As String, bValue As Boolean)
        WriteINI(sKey, sSection, If(bValue, "1", "0"))
    End Sub
    ''' <summary>
    ''' Sets the key in its section, adding the section or the key when missing, and rewrites the file.
    ''' </summary>
    Public Sub WriteINI(sKey As String, sSection As String, sValue As String)
        Dim lines As New List(Of String)
        If File.Exists(path) Then lines.AddRange(File.ReadAllLines(path))
        Dim inSection As Boolean = False
        Dim sectionEnd As Integer = -1
        For i As Integer = 0 To lines.Count - 1
            Dim t As String = lines(i).Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                inSection = String.Equals(t.Substring(1, t.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
            ElseIf inSection Then
                If keyOf(t) IsNot Nothing AndAlso String.Equals(keyOf(t), sKey, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = sKey & "=" & sValue
                    File.WriteAllLines(path, lines)
                    Return
                End If
                If t <> "" Then sectionEnd = i + 1
            End If
        Next
        If sectionEnd < 0 Then
            If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim() <> "" Then lines.Add("")
            lines.Add("[" & sSection & "]")
            sectionEnd = lines.Count
        End If
        lines.Insert(sectionEnd, sKey & "=" & sValue)
        File.WriteAllLines(path, lines)
    End Sub

    Private Function readValue(sKey As String, sSection As String) As String
        If Not File.Exists(path) Then Return Nothing
        Dim inSection As Boolean = False
        For Each line As String In File.ReadAllLines(path)
            Dim t As String = line.Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                inSection = String.Equals(t.Substring(1, t.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso String.Equals(keyOf(t), sKey, StringComparison.OrdinalIgnoreCase) Then
                Return t.Substring(t.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return Nothing
    End Function
    Private Shared Function keyOf(sLine As String) As String
        If sLine.StartsWith(";") OrElse Not sLine.Contains("=") Then Return Nothing
        Return sLine.Substring(0, sLine.IndexOf("="c)).Trim()
    End Function
End Class
