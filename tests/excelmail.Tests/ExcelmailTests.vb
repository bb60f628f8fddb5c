''' <summary>
''' Runs the shared mail tests against the excelmail build, with its password mask.
''' </summary>
Public Class ExcelmailTests
    Inherits MailProgramTests
    Protected Overrides ReadOnly Property Exe As String = ExePath("001_excelmail", "excelmail.exe")
    Protected Overrides ReadOnly Property MaskedPassword As String = "pass:****"
End Class
