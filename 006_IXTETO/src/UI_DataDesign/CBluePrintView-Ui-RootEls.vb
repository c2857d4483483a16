' CViewImg keeps one view in serialized form: its name, globality, view type and an opaque byte
' buffer. It is built either from a live CViewCarrier, copying that buffer, or from a binary
' reader. WriteToBw_io writes it back, and MakeViewCarrier turns it into a carrier for an element
' type when Apply_AW applies it. The reader constructor and WriteToBw_io must keep the same field
' order.
Imports IXTETO.Store.CStore

Namespace UI_DataDesign
Partial Friend Class CBluePrint

#Region "        ========================================================================================================> CEViewImg"

    Partial Public Class CViewImg

#Region "            ========================================================================================================> vc"
        ''' <summary>
        ''' Globality is set after construction because the carrier constructor does not take it.
        ''' </summary>
        Friend Function MakeViewCarrier(ByVal store As Store.CStore, ByVal etContext As Element.CElementType) _
                As Reports.CViewCarrier
            Dim vcRet As New Reports.CViewCarrier(store, etContext, m_ViewType, m_sName, m_buffer)
            vcRet.m_Globality = m_Globality
            Return vcRet
        End Function

#End Region


#Region "            ========================================================================================================> io"
        ''' <summary>
        ''' Reads the same order WriteToBw_io writes: a string, two Int32 values, then
        ''' length-prefixed bytes.
        ''' </summary>
        Public Sub New(ByVal br As System.IO.BinaryReader)

            m_sName = br.ReadString
            m_Globality = br.ReadInt32
            m_ViewType = br.ReadInt32
            Dim bufferLen As Int32 = br.ReadInt32
            ' A negative length is rejected here so it never reaches ReadBytes.
            If bufferLen < 0 Then
                Throw New System.IO.InvalidDataException("Invalid view buffer length.")
            End If
            ' On seekable streams the length is clamped to the bytes left, so a length of 100 with
            ' 40 bytes remaining reads 40.
            If br.BaseStream.CanSeek Then
                Dim remaining As Long = Math.Max(br.BaseStream.Length - br.BaseStream.Position, 0L)
                If bufferLen > remaining Then bufferLen = CInt(remaining)
            End If
            m_buffer = br.ReadBytes(bufferLen)
        End Sub

        Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)

            bw.Write(m_sName)
            bw.Write(m_Globality)
            bw.Write(m_ViewType)
            ' The Int32 length prefix lets the reader know how many bytes to take.
            bw.Write(m_buffer.Length)
            bw.Write(m_buffer, 0, m_buffer.Length)
        End Sub
#End Region


        ''' <summary>
        ''' Clone gives the image its own copy, so later changes to the carrier's buffer do not
        ''' reach it.
        ''' </summary>
        Public Sub New(ByVal vc As Reports.CViewCarrier)

            m_sName = vc.m_sName
            m_Globality = vc.m_Globality
            m_buffer = vc.m_buffer.Clone
            m_ViewType = vc.m_ViewType

        End Sub

    End Class

#End Region

End Class
End Namespace
