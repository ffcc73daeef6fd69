' Keeps an INI settings file, named after the product and stored in the application's startup
' folder, as an in-memory map of sections to key/value pairs, and rewrites the whole file after
' every change. The constructor builds the path and calls Load. Load reads the file line by line
' and stores each pair through WriteRecord. The typed Get and Write methods all pass through
' GetRecord and WriteRecord. FindSection and FindKey match section and key names without regard to
' case, while the stored spelling is kept. One shared lock serializes access, and because SyncLock
' is reentrant on the same thread, nested calls such as Load into WriteRecord do not block.
Imports Microsoft.VisualBasic               'Provides access to "Err" object
Imports System.IO                           'Needed for basic file handling
Imports System.Text
Imports System.Threading

Public Class IniFile

    Private strFilePath As String                       'File and path for ini file.
    ''' <summary>
    ''' The outer key is the section name as first stored and the inner map holds key to value;
    ''' lookups go through FindSection and FindKey rather than the dictionaries' own case-sensitive
    ''' comparison.
    ''' </summary>
    Private dicSections As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Shared, so every IniFile instance waits on the same lock even though each instance holds its
    ''' own dicSections.
    ''' </summary>
    Private Shared objIniFileLock As Object = New Object    'Apply a thread-safe lock when accessing the ini data so that threads will wait
    ' ------------------------------------------------------------------------------------------
    ' CLASS CONSTRUCTOR
    ' ------------------------------------------------------------------------------------------
    Sub New()
        strExecutionDirectory = Application.StartupPath & "\"
        ' For example, a product named X started from C:\App gives C:\App\X.ini.
        strFilePath = strExecutionDirectory & Application.ProductName & ".ini"
        dicSections = New Dictionary(Of String, Dictionary(Of String, String))
        ' Must come after the dictionary is created, since Load clears and fills it.
        Load()
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' DELETE A SECTION IN INI FILE
    ' ------------------------------------------------------------------------------------------
    Public Sub DeleteSection(ByVal strSection As String)
        SyncLock objIniFileLock
            ' Resolves the caller's spelling to the stored one; an unknown section is ignored and
            ' the file is not rewritten.
            strSection = FindSection(strSection)
            If strSection IsNot Nothing Then
                dicSections.Remove(strSection)
                Flush()
            End If
        End SyncLock
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' DELETE A KEY IN INI FILE
    ' ------------------------------------------------------------------------------------------
    Public Sub DeleteKey(ByVal strSection As String, ByVal strKey As String)
        SyncLock objIniFileLock
            strSection = FindSection(strSection)
            If strSection IsNot Nothing Then
                ' FindKey re-resolves the section itself, and a missing key likewise leaves the
                ' file untouched.
                strKey = FindKey(strSection, strKey)
                If strKey IsNot Nothing Then
                    dicSections(strSection).Remove(strKey)
                    Flush()
                End If
            End If
        End SyncLock
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' LOAD A .INI FILE
    ' ------------------------------------------------------------------------------------------
    Public Sub Load()
        SyncLock objIniFileLock
            ' Load discards all in-memory changes and starts with an empty Main section, so Main
            ' exists even when no file is present.
            dicSections.Clear()
            dicSections.Add("Main", New Dictionary(Of String, String))
            If File.Exists(strFilePath) Then
                ' strSection starts as the empty string, so pairs found before any header go into
                ' a section named by the empty string, not into Main.
                Dim arrLines() As String, strSection As String = "", strLine As String, intIndex As Integer
                Try
                    arrLines = File.ReadAllLines(strFilePath)
                    For intIndex = 0 To arrLines.Length - 1
                        strLine = arrLines(intIndex).Trim()
                        ' A header needs at least one character between the brackets, so "[]" is
                        ' treated as a plain line and, lacking "=", is skipped.
                        If strLine.StartsWith("[") And strLine.EndsWith("]") And strLine.Length > 2 Then
                            ' Every bracket is stripped and inner spaces are kept, so "[ Radio ]"
                            ' becomes " Radio "; a header that repeats an existing section in
                            ' other casing reuses that section, because WriteRecord maps the
                            ' spelling back through FindSection.
                            strLine = strLine.Replace("[", "").Replace("]", "")
                            If FindSection(strLine) Is Nothing Then dicSections.Add(strLine, New Dictionary(Of String, String))
                            strSection = strLine
                        Else
                            Dim sep() As String = New String() {"="}
                            ' Only the first "=" splits, so a value may itself contain "="; a line
                            ' without one is skipped.
                            Dim strArray() As String = strLine.Split(sep, 2, StringSplitOptions.None)
                            If strArray.Length = 2 Then
                                strArray(0) = strArray(0).Trim
                                strArray(1) = strArray(1).Trim
                                ' Keys with an empty name are dropped, but empty values are kept;
                                ' WriteRecord also calls Flush, so the file is rewritten as each
                                ' pair is loaded.
                                If strArray(0) <> "" Then WriteRecord(strSection, strArray(0), strArray(1))
                            End If
                        End If
                    Next intIndex
                Catch ex As Exception
                    ' On a read failure, the pairs parsed so far stay in memory along with Main.
                    Exception("[INIFile.Load] " & Err.Description)
                End Try
            End If
        End SyncLock
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' FLUSH A .INI FILE
    ' ------------------------------------------------------------------------------------------
    Public Sub Flush()
        ' Flush does not take the lock itself; the class's own callers hold it when they call
        ' Flush.
        Dim objFile As New StringBuilder
        For Each strSection As String In dicSections.Keys
            ' Each header is preceded by a blank line, so the output begins with an empty line;
            ' Load skips blank lines because they contain no "=".
            objFile.AppendLine(vbNewLine & "[" & strSection & "]")
            For Each strKey As String In dicSections(strSection).Keys
                Dim strValue As String = dicSections(strSection)(strKey)
                ' Values are written untrimmed, but Load trims them, so leading or trailing spaces
                ' do not survive a round trip.
                objFile.AppendLine(strKey & "=" & strValue)
            Next
        Next

        Try
            File.WriteAllText(strFilePath, objFile.ToString)
        Catch ex As Exception
            Exception("[INIFile.Flush] " & Err.Description)
        End Try
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' GET A BOOLEAN VALUE
    ' ------------------------------------------------------------------------------------------
    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Try
            ' The default is passed as text so that a missing or empty entry goes through CBool
            ' too; text CBool rejects, such as "yes", throws and the Catch returns the default.
            Return CBool(GetRecord(strSection, strKey, blnDefault.ToString))
        Catch
            Return blnDefault
        End Try
    End Function

    ' ------------------------------------------------------------------------------------------
    ' GET AN INTEGER VALUE
    ' ------------------------------------------------------------------------------------------
    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Try
            ' CInt rounds decimal text, so "12.7" gives 13; non-numeric or out-of-range text such
            ' as "99999999999" throws, and the default is returned.
            Return CInt(GetRecord(strSection, strKey, intDefault.ToString))
        Catch
            Return intDefault
        End Try
    End Function

    ' ------------------------------------------------------------------------------------------
    ' GET A STRING VALUE
    ' ------------------------------------------------------------------------------------------
    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        Return GetRecord(strSection, strKey, strDefault)
    End Function

    ' ------------------------------------------------------------------------------------------
    ' GET A VALUE
    ' ------------------------------------------------------------------------------------------
    Private Function GetRecord(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        ' The default is returned when the section or key is absent or when the stored value is
        ' empty, so a line "Key=" reads as unset.
        Dim strReturnValue As String = strDefault
        SyncLock objIniFileLock
            strSection = FindSection(strSection)
            If strSection IsNot Nothing Then
                strKey = FindKey(strSection, strKey)
                If strKey IsNot Nothing Then
                    If dicSections(strSection)(strKey).Length > 0 Then
                        strReturnValue = dicSections(strSection)(strKey)
                    End If
                End If
            End If
        End SyncLock
        Return strReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' WRITE A BOOLEAN VALUE
    ' ------------------------------------------------------------------------------------------
    Public Sub WriteBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnValue As Boolean)
        WriteRecord(strSection, strKey, blnValue.ToString)
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' WRITE AN INTEGER VALUE
    ' ------------------------------------------------------------------------------------------
    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteRecord(strSection, strKey, intValue.ToString)
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' WRITE A STRING VALUE
    ' ------------------------------------------------------------------------------------------
    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        WriteRecord(strSection, strKey, strValue)
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' WRITE A VALUE
    ' ------------------------------------------------------------------------------------------
    Private Sub WriteRecord(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        SyncLock objIniFileLock
            ' A new section or key keeps the caller's spelling; an existing one keeps its stored
            ' spelling.
            Dim dicSection As Dictionary(Of String, String), strFoundSection As String = FindSection(strSection)
            If strFoundSection Is Nothing Then
                strFoundSection = strSection
                dicSections.Add(strFoundSection, New Dictionary(Of String, String))
            End If
            Dim strFoundKey As String = FindKey(strFoundSection, strKey)
            If strFoundKey Is Nothing Then
                strFoundKey = strKey
                dicSections(strFoundSection).Add(strFoundKey, strValue)
            Else
                dicSection = dicSections(strFoundSection)
                ' Removing and re-adding under the found spelling replaces the value without
                ' changing how the key is spelled in the file.
                dicSection.Remove(strFoundKey)
                dicSection.Add(strFoundKey, strValue)
            End If
            ' Every single write rewrites the entire file.
            Flush()
        End SyncLock
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' FIND A SECTION IN THE INI FILE, CASE INSENSITIVE
    ' ------------------------------------------------------------------------------------------
    Private Function FindSection(ByVal strSection As String) As String
        Dim strReturnValue As String = Nothing
        ' ToLower uses the current culture, and a Nothing argument throws here; the scan is linear
        ' and returns the first match in dictionary order, or Nothing.
        strSection = strSection.ToLower
        For Each section In dicSections
            If section.Key.ToLower = strSection Then
                strReturnValue = section.Key
                Exit For
            End If
        Next
        Return strReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' FIND A KEY IN INI FILE, CASE INSENSITIVE
    ' ------------------------------------------------------------------------------------------
    Private Function FindKey(ByVal strSection As String, ByVal strKey As String) As String
        Dim strReturnValue As String = Nothing
        strKey = strKey.ToLower
        ' Resolving the section here lets callers pass any casing; Nothing is returned when either
        ' the section or the key is missing.
        strSection = FindSection(strSection)
        If strSection IsNot Nothing Then
            Dim dicKeyValues As Dictionary(Of String, String) = dicSections(strSection)
            For Each keyValue In dicKeyValues
                If keyValue.Key.ToLower = strKey Then
                    strReturnValue = keyValue.Key
                    Exit For
                End If
            Next
        End If
        Return strReturnValue
    End Function
End Class
