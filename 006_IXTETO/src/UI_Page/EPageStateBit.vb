' Bit values marking which parts of a page's state are involved; no member uses &H1.
Imports IXTETO.general
Namespace UI_Page
    Friend Enum EPageStateBit
        None = &H0
        HeadingName = &H2
        HeadingHint = &H4
        ParaNames = &H8
        ParaHints = &H10
        ParaValues = &H20
        ''' <summary>
        ''' &amp;H2 + &amp;H4 + &amp;H8 + &amp;H10 + &amp;H20 = &amp;H3E, so All spans only the
        ''' heading and paragraph bits, and Attributes (&amp;H40) and above stay outside it.
        ''' </summary>
        All = &H3E
        epsAll = All
        Attributes = &H40
        Content = &H80
        Dialogs = &H100
        Expanded = &H200
        HideBasicParagraphs = &H400
        HideReadOnlyParagraphs = &H800
    End Enum
End Namespace
