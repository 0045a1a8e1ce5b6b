Imports System.IO

''' <summary>
''' Reads and writes keys of INI files made of [SECTION] headers and KEY=value lines. Section and
''' key names match without regard to case; spaces around names and values are trimmed. A failure
''' on the file is thrown as IniException, with the failure as InnerException.
''' </summary>
Public Class FileIni

    ''' <summary>
    ''' Returns the value of the key, or "" when the file, the section or the key is missing.
    ''' </summary>
    Public Shared Function Read(ByVal strSection As String, ByVal strKey As String, ByVal strFile As String) As String
        Dim lines() As String
        Dim intSection, intKey, intEnd As Integer
        Try
            If Not File.Exists(strFile) Then Return ""
            lines = File.ReadAllLines(strFile)
        Catch ex As Exception
            Throw New IniException("Errore lettura file ini: " & strFile, ex)
        End Try
        Find(lines, strSection, strKey, intSection, intKey, intEnd)
        If intKey < 0 Then Return ""
        Return Trim(Mid(lines(intKey), InStr(lines(intKey), "=") + 1))
    End Function

    ''' <summary>
    ''' Replaces the value of the key where it stands, or adds the key at the end of its section, or
    ''' the section at the end of the file; every other line stays as it was. A missing file is
    ''' created.
    ''' </summary>
    Public Shared Sub Write(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, ByVal strFile As String)
        Dim strText As String
        Dim strNewLine As String = Environment.NewLine
        Dim lines As New List(Of String)
        Dim intSection, intKey, intEnd As Integer
        Try
            If File.Exists(strFile) Then
                strText = File.ReadAllText(strFile)
                ' The file keeps its own line ends.
                If strText.Contains(vbLf) Then strNewLine = IIf(strText.Contains(vbCrLf), vbCrLf, vbLf)
                lines.AddRange(Split(strText.Replace(vbCrLf, vbLf), vbLf))
                ' The last line end closes the last line; it opens no empty line.
                If lines(lines.Count - 1) = "" Then lines.RemoveAt(lines.Count - 1)
            End If
            Find(lines, strSection, strKey, intSection, intKey, intEnd)
            If intKey >= 0 Then
                lines(intKey) = Left(lines(intKey), InStr(lines(intKey), "=")) & strValue
            ElseIf intSection >= 0 Then
                lines.Insert(intEnd, strKey & "=" & strValue)
            Else
                lines.Add("[" & strSection & "]")
                lines.Add(strKey & "=" & strValue)
            End If
            File.WriteAllText(strFile, String.Join(strNewLine, lines) & strNewLine)
        Catch ex As Exception
            Throw New IniException("Errore scrittura file ini: " & strFile, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first section of that name: intSection is its header line, intEnd the line after
    ''' its last non-blank line, intKey the line of the key; each is -1 when missing.
    ''' </summary>
    Private Shared Sub Find(ByVal lines As IList(Of String), ByVal strSection As String, ByVal strKey As String, ByRef intSection As Integer, ByRef intKey As Integer, ByRef intEnd As Integer)
        Dim blnIn As Boolean = False
        Dim strLine As String
        intSection = -1 : intKey = -1 : intEnd = -1
        For i As Integer = 0 To lines.Count - 1
            strLine = Trim(lines(i))
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                If blnIn Then Exit For
                blnIn = String.Compare(Trim(Mid(strLine, 2, Len(strLine) - 2)), Trim(strSection), True) = 0
                If blnIn Then intSection = i : intEnd = i + 1
            ElseIf blnIn And strLine <> "" Then
                intEnd = i + 1
                If intKey < 0 And InStr(strLine, "=") > 0 Then
                    If String.Compare(Trim(Left(strLine, InStr(strLine, "=") - 1)), Trim(strKey), True) = 0 Then intKey = i
                End If
            End If
        Next
    End Sub

End Class
