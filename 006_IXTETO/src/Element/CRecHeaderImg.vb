' Holds fixed-size header data for a stored element: version counters, the containing element and
' field, back, left, right and order links. CHeaderData reads and writes these values through file
' accessors in one fixed order, ending with a constant that is checked on load, and can also be
' filled from a CElementHeader. A plain exception type marks a closed session.
Imports IXTETO.general

Namespace Element
    Friend Class CRecHeaderImg


        Friend m_iSidesVersion As Int32 = 0

        Friend m_iFieldsVersion As Int32 = 0

        Friend m_iUniqueID As Int32 = 0

        ''' <summary>
        ''' Container link plus m_fidContainerProp locate this element inside its containing
        ''' element.
        ''' </summary>
        Friend m_erContainer As New CERef() 'Stores the element containing this one (i.e. this element is stored in somewhere in ER-Tree)

        Friend m_fidContainerProp As Integer = 0

        Friend m_erBack As New CERef()
        Friend m_erLeft As New CERef()
        Friend m_erRight As New CERef()
        Friend m_erOrderUp As CERef
        Friend m_erOrderDown As CERef

        Friend m_iuserCheckedOutTo As Int32 = 0
        ''' <summary>
        ''' Checkout owner and a count of nested checkouts.
        ''' </summary>
        Friend m_iCheckoutRefCount As Int16 = 0

        ''' <summary>
        ''' Reading from a file is not supported here; calling it ends in gStop.
        ''' </summary>
        Friend Sub ReadFromFile(ByVal iFile As Int32, ByVal iSeek As Int32)

            gStop()
        End Sub

    End Class

    ''' <summary>
    ''' Write and load must use exactly the same order; Load__io reads back the layout produced by
    ''' WriteToFile_io.
    ''' </summary>
    Friend Class CHeaderData

        Friend m_iSidesVersion_left As Int16
        Friend m_iSidesVersion_right As Int16
        Friend m_iFieldsVersion As Int32
        Friend m_refContainer As New CERef() 'Stores the element containing this one (i.e. this element is stored in somewhere in ER-Tree)
        Friend m_fidContainerProp As Integer
        Friend m_refBack As New CERef()
        Friend m_refLeft As New CERef()
        Friend m_refRight As New CERef()
        Friend m_refOrderUp As New CERef()
        Friend m_refOrderDown As New CERef()

        Friend Sub Load__io(ByVal file As CAccessor)


            file.Read_io(m_iSidesVersion_left)
            file.Read_io(m_iSidesVersion_right)
            file.Read_io(m_iFieldsVersion)

            m_refContainer.io_LoadFromFile(file)
            file.Read_io(m_fidContainerProp)
            m_refBack.io_LoadFromFile(file)
            m_refLeft.io_LoadFromFile(file)
            m_refRight.io_LoadFromFile(file)
            m_refOrderUp.io_LoadFromFile(file)
            m_refOrderDown.io_LoadFromFile(file)

            Dim Sig As Int32
            file.Read_io(Sig)

            ' The trailing constant written by WriteToFile_io must be read back at the end,
            ' otherwise the header is treated as corrupted.
            gAssert(Sig = 23456, "Can not read element header because it is corrupted.")

        End Sub

        Public Sub WriteToFile_io(ByVal File As CChangor)


            File.Write_io(Me.m_iSidesVersion_left)
            File.Write_io(Me.m_iSidesVersion_right)
            File.Write_io(Me.m_iFieldsVersion)

            Me.m_refContainer.io_WriteToFile(File)
            File.Write_io(Me.m_fidContainerProp)
            Me.m_refBack.io_WriteToFile(File)
            Me.m_refLeft.io_WriteToFile(File)
            Me.m_refRight.io_WriteToFile(File)
            Me.m_refOrderUp.io_WriteToFile(File)
            Me.m_refOrderDown.io_WriteToFile(File)

            Dim Sig As Int32 = 23456
            File.Write_io(Sig)

        End Sub

        ''' <summary>
        ''' Copies versions, container field and every link from an element header, turning each
        ''' identifier into a reference through LoadFromEiid.
        ''' </summary>
        Public Sub LaodFromElementHeader(ByVal eh As CElementHeader)

            m_iSidesVersion_left = eh.m_iSideVersion_Left
            m_iSidesVersion_right = eh.m_iSideVersion_Right
            m_iFieldsVersion = eh.m_iFieldsVersion
            m_refContainer.LoadFromEiid(eh.m_eiidContainer)
            m_fidContainerProp = eh.m_fidContainerProp
            m_refBack.LoadFromEiid(eh.m_eiidBack)
            m_refLeft.LoadFromEiid(eh.m_eiidLeft)
            m_refRight.LoadFromEiid(eh.m_eiidRight)
            m_refOrderUp.LoadFromEiid(eh.m_eiidOrderUp)
            m_refOrderDown.LoadFromEiid(eh.m_eiidOrderDown)

        End Sub

    End Class

    ''' <summary>
    ''' Exception type for a closed session; it carries no message or extra data.
    ''' </summary>
    Friend Class Exception_SessionClosed
        Inherits Exception

        Sub New()
        End Sub

    End Class

End Namespace
