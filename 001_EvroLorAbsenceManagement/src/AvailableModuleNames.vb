''' <summary>
''' Public string constants whose values equal their own names, so every caller shares one spelling
''' for each module key instead of repeating literals.
''' </summary>
Public Module AvailableModuleNames
 #Region "AvailableModule-Declarations"
    Public Const QUALIFICATION As String = "QUALIFICATION"
    Public Const PERSONAL As String = "PERSONAL"
    Public Const REMINDER As String = "REMINDER"
    Public Const WEBMODULE As String = "WEBMODULE"
    Public Const ZEITERFASSUNG As String = "ZEITERFASSUNG"
    Public Const ZEITERFASSUNGPROJECTS As String = "ZEITERFASSUNGPROJECTS"
    Public Const ZEITERFASSUNGTYPES As String = "ZEITERFASSUNGTYPES"

#End Region


End Module
