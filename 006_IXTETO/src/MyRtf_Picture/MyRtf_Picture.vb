Imports IXTETO.modRtf

Namespace MyRtf_Picture

    ''' <summary>
    ''' Separate from the Storage EThreadCmd. These values run in sequence and are not bit flags.
    ''' </summary>
    Friend Enum EThreadCmd
        QueueClosing
        NewAvatar 'Knocks out the old, but leave the thread open for more requests.
        Cancel
    End Enum

    Friend Enum EPicStorage
        None
        Temp
        Full
    End Enum

    Friend Enum EPicHndlBit
        Outside
        Body
        Right
        Bottom
    End Enum

End Namespace
