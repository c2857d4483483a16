' Two tag kinds with implicit values: null is 0 and str is 1.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Collections.specialized

Namespace tags
    Enum ESimpleTagType
        null
        str
    End Enum
End Namespace
