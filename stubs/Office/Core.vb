' Stand-in for the Office core types (Microsoft.Office.Core) that the module names.
Namespace Microsoft.Office.Core
    Public Enum MsoAppLanguageID
        msoLanguageIDExeMode = 4
    End Enum

    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityForceDisable = 3
    End Enum

    Public Enum MsoLineStyle
        msoLineSingle = 1
    End Enum
End Namespace
