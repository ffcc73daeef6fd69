''' <summary>
''' V4 Chat's settings, read from the "V4Chat" section of V4 Chat.ini beside the program, which the
''' setup dialog's Update writes. Missing values take defaults inside the dialog's ranges.
''' </summary>
Public Module V4ChatGlobals

    Public objINIFile As New IniFile
    Public objRadio As Radio

    Public blnMorseId As Boolean = objINIFile.GetBoolean("V4Chat", "MorseID", False)
    Public strV4CaptureDevice As String = objINIFile.GetString("V4Chat", "CaptureDevice", "")
    Public strV4PlaybackDevice As String = objINIFile.GetString("V4Chat", "PlaybackDevice", "")
    Public strCharacterSet As String = objINIFile.GetString("V4Chat", "CharacterSet", "ASCII 7 bit")
    Public intV4CommandPort As Integer = objINIFile.GetInteger("V4Chat", "CommandPort", 8510)
    ''' <summary>
    ''' Always the command port plus one.
    ''' </summary>
    Public intV4Dataport As Integer = intV4CommandPort + 1
    Public intV4DriveLevel As Integer = objINIFile.GetInteger("V4Chat", "DriveLevel", 100)
    Public strV4TNCAddress As String = objINIFile.GetString("V4Chat", "TNCAddress", "127.0.0.1")
    Public strMyCallsign As String = objINIFile.GetString("V4Chat", "MyCallSign", "")
    Public strMyGridSquare As String = objINIFile.GetString("V4Chat", "MyGridSquare", "")
    Public intV4Tuning As Integer = objINIFile.GetInteger("V4Chat", "Tuning", 100)
    Public blnEnableDebugLogs As Boolean = objINIFile.GetBoolean("V4Chat", "EnableDebugLogs", False)

End Module
