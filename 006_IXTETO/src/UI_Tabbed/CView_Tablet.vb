Imports IXTETO.calc
Imports System.IO
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Table
Imports IXTETO.Reports
Imports IXTETO.Store
Imports IXTETO.Element

Namespace UI_Tabbed
    ''' <summary>
    ''' Saved layout of a tablet: the view of its list grid, the split and whether the right side
    ''' is closed.
    ''' </summary>
    Friend Class CView_Tablet
        Inherits GenericUI.CView
        Friend m_viewGrid As CViewCarrier
        ''' <summary>
        ''' These are the values a view keeps until ReadFromBr replaces them: the split is halfway
        ''' and the right side is minimized.
        ''' </summary>
        Friend m_nSplit As Double = 0.5
        Friend m_bRightSideMinimized As Boolean = True

        ''' <summary>
        ''' It writes the base view first, then a grid-present flag and the grid view, then the
        ''' split and the minimized flag; ReadFromBr must read them back in exactly this order.
        ''' </summary>
        Public Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            ' This one-byte flag tells the reader whether grid bytes follow, so a view with no
            ' grid writes nothing more here.
            bw.Write(m_viewGrid IsNot Nothing)
            If m_viewGrid IsNot Nothing Then m_viewGrid.WriteToBw(bw)
            bw.Write(m_nSplit)
            bw.Write(m_bRightSideMinimized)
        End Sub

        Public Overrides Sub ReadFromBr(ByVal envLoadContext As IEnv, ByVal br As BinaryReader)
            MyBase.ReadFromBr(envLoadContext, br)
            ' When the flag is False, m_viewGrid is left unchanged. Otherwise the carrier reads
            ' its bytes from br before the split is read.
            If br.ReadBoolean Then m_viewGrid = New CViewCarrier(m_store, m_etContext, br)
            m_nSplit = br.ReadDouble
            m_bRightSideMinimized = br.ReadBoolean
        End Sub

        ''' <summary>
        ''' A tablet view makes no default items, so this gives Nothing for every property.
        ''' </summary>
        Protected Overrides Function MakeDefualtViewItem(ByVal pd As IPropDef, ByVal idViewItem As Integer) As CViewItem
            Return Nothing
        End Function

        Public Overrides ReadOnly Property p_ViewType() As EViewType
            Get
                Return EViewType.Tablet
            End Get
        End Property

        Public Sub New(ByVal store As CStore, ByVal etContext As CElementType)
            MyBase.New(store, etContext)
        End Sub

        ''' <summary>
        ''' It rebuilds a saved tablet view from view.m_buffer, which must hold bytes laid out by
        ''' WriteToBw, base part included.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal view As CViewCarrier)
            MyBase.New(store, etContext)
            Me.ReadFromBr(envLoadContext, New BinaryReader(New MemoryStream(view.m_buffer)))
        End Sub
    End Class

    ''' <summary>
    ''' Saved layout of a tab area.
    ''' </summary>
    Friend Class CView_Tabs
        Inherits GenericUI.CView

        Protected Overrides Function MakeDefualtViewItem(ByVal pd As IPropDef, ByVal idViewItem As Integer) As CViewItem
            Return Nothing
        End Function

        Public Overrides ReadOnly Property p_ViewType() As EViewType
            Get
                Return EViewType.Tabs
            End Get
        End Property

        Public Sub New(ByVal store As CStore, ByVal etContext As CElementType)
            MyBase.New(store, etContext)
        End Sub
    End Class
End Namespace
