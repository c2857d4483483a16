' Keeps a collection of tag factories keyed by name, filled once with the null, string and int
' factories when the module is first used.
Namespace tags

Module tags


Friend Const k_sTagType_int As String = "int"
Friend Const k_sTagType_Null As String = "null"
Friend Const k_sTagType_string As String = "string"

Friend g_zTagFactories As New Collection

Friend Sub gRegisterTagFactory(ByVal tf As ITagFactory)
    ' Factories are keyed by p_sName, so registering a duplicate name throws.
    g_zTagFactories.Add(tf, tf.p_sName)
End Sub

Private g_bInitialized As Boolean = False
Sub New()
    If Not g_bInitialized Then
        g_bInitialized = True
        gRegisterTagFactory(New CTagFactory_Null)
        gRegisterTagFactory(New CTagFactory_String)
        gRegisterTagFactory(New CTagFactory_Int)
    End If
End Sub



End Module
End Namespace
