' Two thin WPropertyDesign subclasses each pass a fixed EWeight (View or Storage) to the base
' constructor and keep their properties object in a typed field, so the Storage one needs no
' separate env or calc context.
Option Strict Off
Option Explicit On

Namespace UI_IntegralDd
	Friend Class WPropertyDesign_View
		Inherits WPropertyDesign
		
		Private m_vipv As CViewItemProperties_View = Nothing
		
		Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As IXTETO.calc.IEnv, ByVal ddi As IXTETO.UI_DataDesign.CDataDictionaryImg, ByVal etContext As IXTETO.Element.CElementType, ByVal odCalcContext As IXTETO.calc.IObjDef, ByVal vipv As CViewItemProperties_View, ByVal VisibleAs As IXTETO.UI_IntegralDd.EVisibleAs)
			MyBase.New(store, env, ddi, etContext, odCalcContext, vipv, IXTETO.UI_General.EWeight.View, VisibleAs)
			m_vipv = vipv
		End Sub
	End Class
	Friend Class WPropertyDesign_Storage
		Inherits WPropertyDesign
		
		Private m_vips As CViewItemProperties_Storage = Nothing
		
		Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal ddi As IXTETO.UI_DataDesign.CDataDictionaryImg, ByVal etContext As IXTETO.Element.CElementType, ByVal vips As CViewItemProperties_Storage, ByVal VisibleAs As IXTETO.UI_IntegralDd.EVisibleAs)
			' The store fills both the store and env slots, and etContext fills both the
			' element-type and calc-object slots of the base constructor.
			MyBase.New(store, store, ddi, etContext, etContext, vips, IXTETO.UI_General.EWeight.Storage, VisibleAs)
			m_vips = vips
		End Sub
	End Class
End Namespace
