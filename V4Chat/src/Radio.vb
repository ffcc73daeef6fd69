''' <summary>
''' The Radio Setup dialog: OK or Cancel.
''' </summary>
Public Class Radio

End Class
