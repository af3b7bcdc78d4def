' Stand-in for the Office core types (Microsoft.Office.Core) that the module names.
Namespace Microsoft.Office.Core
    Public Enum MsoAppLanguageID
        msoLanguageIDExeMode = 4
    End Enum
End Namespace
