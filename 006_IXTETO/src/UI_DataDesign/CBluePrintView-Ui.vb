' CElementView ties an element type uid to the view images of that type's display manager. It is
' filled either from the live store, taking global views only, or from a binary reader.
' WriteToBw_io writes the uid and then each image prefixed by True, ending with False, which is
' the loop the reader constructor expects.
Imports IXTETO.Element.CEIID
Imports IXTETO.Element.CElement
Imports IXTETO.Store.CStore
Imports IXTETO.Reports.CViewCarrier
Imports IXTETO.Reports.CDisplayManager
Imports IXTETO.Element.CElementType
Imports IXTETO.Element.CFieldDef
Imports IXTETO.Element.CFieldDef.Ids

Namespace UI_DataDesign
Partial Friend Class CBluePrint
    Partial Public Class CElementView

#Region "        ========================================================================================================> c'tors"
        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal et As IXTETO.Element.CElementType)
            m_uidEt = et.m_uid
            ' Only global views are captured here.
            AddViews(store, et, Reports.EGlobality.Global)
        End Sub

        Private Sub AddViews(ByVal store As IXTETO.Store.CStore, ByVal et As IXTETO.Element.CElementType, ByVal Globality As Reports.EGlobality)

            Dim dm As Reports.CDisplayManager = store.GetDisplayManager(et, Globality)
            ' With no display manager the view list stays empty, but the uid and the closing False
            ' are still written.
            If dm IsNot Nothing Then
                '--- for each view
                Dim zv As New Collection
                ' GetViews fills an untyped collection, and each item is taken as a CViewCarrier
                ' in the loop.
                dm.GetViews(zv)
                Dim vc As Reports.CViewCarrier
                For Each vc In zv
                    m_zViewImgs.Add(New CViewImg(vc))
                Next
            End If

        End Sub

        ''' <summary>
        ''' Reads an Int64 uid, then a True flag before each view image, until a False flag.
        ''' </summary>
        Public Sub New(ByVal br As System.IO.BinaryReader)
            m_uidEt = br.ReadInt64

            While br.ReadBoolean
                m_zViewImgs.Add(New CViewImg(br))
            End While

        End Sub
#End Region

#Region "        ========================================================================================================> io"
        ''' <summary>
        ''' For two images the layout is: uid, True, image, True, image, False.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
            bw.Write(m_uidEt)
            For Each vi As CViewImg In m_zViewImgs
                bw.Write(True)
                vi.WriteToBw_io(bw)
            Next
            bw.Write(False)
        End Sub
#End Region

    End Class
End Class
End Namespace
