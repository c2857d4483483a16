' Holds a data-design blueprint in three containers: the raw serialized bytes (A), the enum type
' images, element type images and element views built from them (B), and an optional root element
' image (C). The reader constructor only runs Load, which keeps the header's buffer type and the
' raw bytes. EnsurePopulated must run afterwards to parse the buffer into container B. Init_val
' builds the containers from the live store instead, and WriteToBw_io writes them back in the
' Extended layout.
Imports IXTETO.Store.CStore
Imports IXTETO.Element.CElementType
Imports IXTETO.Element.CElementImg
Imports IXTETO.Element.CFieldDef
Imports IXTETO.Reports.CViewCarrier
Imports IXTETO.Reports.CDisplayManager
Imports IXTETO.general.modGeneral
Imports IXTETO.general.modSession

Namespace UI_DataDesign
'==============================================================================================> CREATE NEW Project
    Friend Class CBluePrint

#Region "    ========================================================================================================> Container A - Buffer"

        '--- declare class wide
        Friend m_buffer() As Byte
        ''' <summary>
        ''' Stays None until Load sets it; EnsurePopulated reads the root image only when this is
        ''' Extended.
        ''' </summary>
        Friend m_BufferType As EBufferType = EBufferType.None

        ''' <summary>
        ''' Load picks JustTypesEnumsAndViews when the header is a non-negative length, and Extended
        ''' when it is -1, the marker WriteToBw_io writes.
        ''' </summary>
        Public Enum EBufferType
            None
            JustTypesEnumsAndViews
            Extended 'also data def
        End Enum

#End Region

#Region "    ========================================================================================================> Container B - Defined components"
        ''' <summary>
        ''' Untyped collections; Init_val and EnsurePopulated replace both before filling them.
        ''' </summary>
        Friend m_zElementTypeImgs As New Collection '(Of CElemenTypeId_Img)
        Friend m_zEnumTypeImgs As New Collection '(Of CEnumTypeId_Img)
        ''' <summary>
        ''' Init_val appends to this list without clearing it first.
        ''' </summary>
        Friend m_zElementViews As New List(Of CElementView)

#End Region

#Region "    ========================================================================================================> Container C - manager objects input"
        ''' <summary>
        ''' Stays Nothing when Init_val gets no field definitions or an extended buffer flags no
        ''' root image.
        ''' </summary>
        Friend m_eimgRoot As Element.CElementImg

#End Region

#Region "    ========================================================================================================> Container C - manager Nodes"

#End Region

#Region "    ========================================================================================================> c'tors"
        ''' <summary>
        ''' Leaves container B empty; call EnsurePopulated before using it.
        ''' </summary>
        Public Sub New(ByVal br As System.IO.BinaryReader)
            Load(br)
        End Sub

        Public Sub New()
        End Sub
#End Region

    End Class

End Namespace
