Public Class ExcelmailTests
    Inherits MailProgramTests
    Protected Overrides ReadOnly Property Exe As String = ExePath("001_excelmail", "excelmail.exe")
    Protected Overrides ReadOnly Property StatusKey As String = "Software\VB and VBA Program Settings\DHT\DHT09\STATUS"
    Protected Overrides ReadOnly Property RefusedTitle As String = "メイン送信エラー"
    Protected Overrides ReadOnly Property MaskedPassword As String = "pass:****"
End Class
