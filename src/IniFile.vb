Namespace Ini

    ' Reads and writes the values of an INI file as the Windows profile functions do, in managed code:
    ' section and key names are case-insensitive, values are trimmed and a missing key gives the default.
    ' UTF-16 (with BOM) and UTF-8 files are read, and a write keeps the rest of the file and its encoding.
    Public Class IniFile

        Private ReadOnly m_strPath As String

        Public Sub New(strPath As String)
            m_strPath = strPath
        End Sub

        Public Function IniReadValue(strSection As String, strKey As String, strDefault As String) As String

            Dim oEncoding As Encoding = Nothing
            Dim listLines As List(Of String) = ReadLines(oEncoding)
            Dim iLine As Integer = FindKey(listLines, FindSection(listLines, strSection), strKey)

            If (iLine < 0) Then
                Return strDefault
            End If

            Dim strLine As String = listLines(iLine)
            Return strLine.Substring(strLine.IndexOf("="c) + 1).Trim()

        End Function

        Public Function IniReadValueInt(strSection As String, strKey As String, iDefault As Integer) As Integer

            ' As GetPrivateProfileInt: the leading number of the value, 0 when it has none
            Return CInt(Val(IniReadValue(strSection, strKey, iDefault.ToString())))

        End Function

        Public Function IniReadValueBool(strSection As String, strKey As String, bDefault As Boolean) As Boolean

            Dim strValue As String = IniReadValue(strSection, strKey, bDefault.ToString())
            Dim bValue As Boolean

            If (Boolean.TryParse(strValue, bValue)) Then
                Return bValue
            End If

            Return Val(strValue) <> 0

        End Function

        Public Sub IniWriteValue(strSection As String, strKey As String, strValue As String)

            Dim oEncoding As Encoding = Nothing
            Dim listLines As List(Of String) = ReadLines(oEncoding)
            Dim strEntry As String = strKey & "=" & strValue
            Dim iSection As Integer = FindSection(listLines, strSection)
            Dim iLine As Integer = FindKey(listLines, iSection, strKey)

            If (iLine >= 0) Then
                listLines(iLine) = strEntry
            Else
                If (iSection < 0) Then
                    listLines.Add("[" & strSection & "]")
                    listLines.Add(strEntry)
                Else
                    ' Add the key after the last entry of the section
                    Dim iLast As Integer = iSection
                    For iNext As Integer = iSection + 1 To listLines.Count - 1
                        If (IsSection(listLines(iNext))) Then Exit For
                        If (listLines(iNext).Trim() <> "") Then iLast = iNext
                    Next
                    listLines.Insert(iLast + 1, strEntry)
                End If
            End If

            File.WriteAllLines(m_strPath, listLines, oEncoding)

        End Sub

        ' The lines of the file, and the encoding that its byte order mark gives (UTF-8 without one)
        Private Function ReadLines(ByRef oEncoding As Encoding) As List(Of String)

            Dim listLines As New List(Of String)
            oEncoding = New UTF8Encoding(False)

            If (File.Exists(m_strPath)) Then
                Using reader As New StreamReader(m_strPath, oEncoding, True)
                    Dim strLine As String = reader.ReadLine()
                    While (strLine IsNot Nothing)
                        listLines.Add(strLine)
                        strLine = reader.ReadLine()
                    End While
                    oEncoding = reader.CurrentEncoding
                End Using
            End If

            Return listLines

        End Function

        Private Shared Function IsSection(strLine As String) As Boolean
            strLine = strLine.Trim()
            Return strLine.StartsWith("[") AndAlso strLine.EndsWith("]")
        End Function

        Private Shared Function FindSection(listLines As List(Of String), strSection As String) As Integer

            For iLine As Integer = 0 To listLines.Count - 1
                If (IsSection(listLines(iLine)) AndAlso
                    String.Compare(listLines(iLine).Trim().Trim("["c, "]"c).Trim(), strSection, True) = 0) Then
                    Return iLine
                End If
            Next

            Return -1

        End Function

        ' The line of the key in the section that starts at line iSection (-1 for none), or -1
        Private Shared Function FindKey(listLines As List(Of String), iSection As Integer, strKey As String) As Integer

            If (iSection >= 0) Then
                For iLine As Integer = iSection + 1 To listLines.Count - 1
                    Dim strLine As String = listLines(iLine)
                    If (IsSection(strLine)) Then Exit For
                    Dim iEquals As Integer = strLine.IndexOf("="c)
                    If (iEquals > 0 AndAlso String.Compare(strLine.Substring(0, iEquals).Trim(), strKey, True) = 0) Then
                        Return iLine
                    End If
                Next
            End If

            Return -1

        End Function

    End Class

End Namespace
