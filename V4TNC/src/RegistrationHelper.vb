' Derives a registration key from a callsign and checks a supplied key against it. GenerateKey
' uppercases the callsign, drops any suffix after the first hyphen and requires the result to fit
' one of four callsign patterns. It then applies MD5 twice to the seed text followed by the
' callsign. Rejected input yields a fixed error text instead of a key.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Public Class RegistrationHelper
    Const RegKeySeed As String = "VITERBI4FSK - "

    Public Function IsValidRegistrationKey(strCallsign As String, strKey As String) As Boolean
        ' Exact, case-sensitive comparison, so a key typed in lowercase hex does not match.
        Return (GenerateV4Key(strCallsign) = strKey)
    End Function

    Public Function GenerateV4Key(strCallsign As String) As String
        Return GenerateKey(strCallsign, RegKeySeed)
    End Function

    Private Shared Function GenerateKey(strCallsign As String, strSeedText As String) As String
        If String.IsNullOrEmpty(strCallsign) Then Return "MISSING CALLSIGN"
        strCallsign = strCallsign.ToUpper()
        ' For example, "w1xyz-7" becomes "W1XYZ", so all hyphenated variants of a callsign share
        ' one key.
        If strCallsign.Contains("-") Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf("-"))
        If Not (IsAmateurCallsign(strCallsign) Or IsMarsCallsign(strCallsign) Or IsUKCadetCallsign(strCallsign) Or IsCfarsCallsign(strCallsign)) Then Return "INVALID CALLSIGN"
        ' The inner hash yields 32 uppercase hex characters, which are themselves hashed to give
        ' the final 32-character key.
        Return GenerateHash(GenerateHash(strSeedText & strCallsign))
    End Function

    Private Shared Function GenerateHash(SourceText As String) As String
        Dim ByteSourceText As Byte() = Encoding.ASCII.GetBytes(SourceText)
        Dim objMD5 As New MD5CryptoServiceProvider
        Dim ByteHash As Byte() = objMD5.ComputeHash(ByteSourceText)
        ' BitConverter produces hyphen-separated uppercase byte pairs; removing the hyphens leaves
        ' a plain hex string.
        Return BitConverter.ToString(ByteHash).Replace("-", "")
    End Function

    Private Shared Function IsAmateurCallsign(strCallsign As String) As Boolean
        If String.IsNullOrEmpty(strCallsign) Then Return False
        ' One or two letters, one or two digits, then one to three letters, e.g. "AB12CDE".
        Return Regex.IsMatch(strCallsign.ToUpper(), "^[A-Z]{1,2}[0-9]{1,2}[A-Z]{1,3}$")
    End Function

    Private Shared Function IsMarsCallsign(strCallsign As String) As Boolean
        If String.IsNullOrEmpty(strCallsign) Then Return False
        ' First letter from A, C, K, N or W, two more letters, one digit, then up to three
        ' letters.
        Return Regex.IsMatch(strCallsign.ToUpper(), "^[ACKNW][A-Z][A-Z][0-9][A-Z]{0,3}$")
    End Function

    Private Shared Function IsUKCadetCallsign(strCallsign As String) As Boolean
        If String.IsNullOrEmpty(strCallsign) Then Return False
        Return Regex.IsMatch(strCallsign.ToUpper(), "^M[A-Z]{2}[0-9]$")
    End Function

    Private Shared Function IsCfarsCallsign(strCallsign As String) As Boolean
        If String.IsNullOrEmpty(strCallsign) Then Return False
        ' Exactly three letters followed by three digits.
        Return Regex.IsMatch(strCallsign.ToUpper(), "^[A-Z]{3}[0-9]{3}$")
    End Function
End Class
