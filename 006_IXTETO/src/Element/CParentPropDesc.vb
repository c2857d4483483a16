' Describes property definitions that are used through IXTETO.calc.IPropDef, and how they are
' persisted. CParentPropDesc is the abstract base for a property that points from a row to the row
' of its containing element type. It answers the interface with fixed object-reference values and
' leaves name, hint, flags and resolution of the referenced type to subclasses. CParentPropDefImg
' resolves that type through a data dictionary image, and CParentrPropDef through the data
' dictionary of the element type it belongs to. CCalculationPropertyDesc carries a calculated
' property's term, marker, hint, format and flags, with versioned binary reading and writing,
' change comparison and in-place reloading; every reader expects fields in exactly the order its
' writer emits them.
Imports IXTETO.general

Namespace Element
    Friend MustInherit Class CParentPropDesc
        Implements IXTETO.calc.IPropDef


        ''' <summary>
        ''' Unique id of the containing element type; it is used to resolve the referenced type and
        ''' as the object type in MakeDataType.
        ''' </summary>
        Friend m_uidEtContainer As Long = 0
        ''' <summary>
        ''' Value returned through p_id.
        ''' </summary>
        Friend m_idPropDef As Integer = 0

        ''' <summary>
        ''' Toggled by Activate and Deactivate and persisted with the other two fields.
        ''' </summary>
        Friend m_bActive As Boolean = False


        Public ReadOnly Property p_sTypedFormat() As String Implements IXTETO.calc.IPropDef.p_sTypedFormat
            Get
                Return ""
            End Get
        End Property

        Friend Overridable ReadOnly Property p_Flags() As IXTETO.calc.EPropDefFlags Implements IXTETO.calc.IPropDef.p_Flags
            Get
                ' CParentrPropDef replaces this value entirely instead of adding to it.
                Return IXTETO.calc.EPropDefFlags.ParentProp
            End Get
        End Property

        Public Function p_bIsVallid() As Boolean Implements calc.IPropDef.p_bIsVallid
            Return True ' we only store this one for a legal parent-child releation
        End Function

        Public Overridable ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
            Get
                Return iImagesIndexes.iRow
            End Get
        End Property
        Public Function MakeDataType() As calc.CDataType Implements calc.IPropDef.MakeDataType
            ' The data type is an object reference whose type is the containing element type,
            ' identified by m_uidEtContainer.
            Return New calc.CDataType(calc.EDataType.Obj, Me.m_uidEtContainer)
        End Function

        Public ReadOnly Property p_dt() As calc.EDataType Implements IXTETO.calc.IPropDef.p_dt
            Get
                Return calc.EDataType.Obj
            End Get
        End Property

        ''' <summary>
        ''' the ID of this FD. is unique escecaly that a reference to parenet can hanppuen even if there is a string reozrd chance ....
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
            Get
                Return m_idPropDef
            End Get
        End Property

        Public Overridable ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
            Get
                ' Empty here; CParentrPropDef derives the name from the containing element type.
                Return ""
            End Get
        End Property

        Public ReadOnly Property p_type() As calc.EPropType Implements IXTETO.calc.IPropDef.p_type
            Get
                Return calc.EPropType.ObjRef
            End Get
        End Property


        Public Overridable ReadOnly Property p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property p_term() As IXTETO.calc.CTerm Implements IXTETO.calc.IPropDef.p_term
            Get
                ' Parent references carry no calculation term.
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property p_sMarker() As String Implements IXTETO.calc.IPropDef.p_sMarker
            Get
                ' The marker equals p_sName, so a subclass that overrides the name also changes
                ' the marker.
                Return p_sName
            End Get
        End Property

        Public MustOverride ReadOnly Property p_RefObjDef() As calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef

        Friend Overridable Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
            ' Layout is Int64 container uid, Int32 id, Boolean active; the BinaryReader
            ' constructor reads the fields in the same order.
            bw.Write(m_uidEtContainer)
            bw.Write(m_idPropDef)
            bw.Write(m_bActive)
        End Sub
        Public Sub New(ByVal br As System.IO.BinaryReader)
            MyBase.New()

            m_uidEtContainer = br.ReadInt64
            m_idPropDef = br.ReadInt32
            m_bActive = br.ReadBoolean

        End Sub
        Friend Sub Activate()
            m_bActive = True
        End Sub
        Friend Sub Deactivate()
            m_bActive = False
        End Sub

        Public Sub New(ByVal ppdesc As CParentPropDesc)
            ' Copies the three persisted fields through the value constructor.
            Me.New(ppdesc.m_uidEtContainer, ppdesc.m_idPropDef, ppdesc.m_bActive)
        End Sub
        Public Sub New(ByVal uidContainer As Long, ByVal idPropDef As Integer, ByVal bActive As Boolean)
            MyBase.New()
            m_uidEtContainer = uidContainer
            m_idPropDef = idPropDef
            m_bActive = bActive
        End Sub
        Public Overridable Sub ioInitFromFile(ByVal File As CAccessor)

            ' Reads the same three fields in the order that ioWriteToFile writes them.
            File.Read_io(m_uidEtContainer)
            File.Read_io(m_idPropDef)
            File.Read_io(m_bActive)
        End Sub
        Friend Overridable Sub ioWriteToFile(ByVal File As CChangor)
            File.Write_io(m_uidEtContainer)
            File.Write_io(m_idPropDef)
            File.Write_io(m_bActive)
        End Sub

        ''' <summary>
        ''' Leaves every field at its initializer: uid 0, id 0, inactive.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class




    Friend Class CParentPropDefImg
        Inherits CParentPropDesc
        ''' <summary>
        ''' Data dictionary image used to resolve m_uidEtContainer.
        ''' </summary>
        Friend m_ddiParent As UI_DataDesign.CDataDictionaryImg

        Public Sub New(ByVal br As System.IO.BinaryReader, ByVal ddiParent As IXTETO.UI_DataDesign.CDataDictionaryImg)
            MyBase.New(br)
            m_ddiParent = ddiParent
        End Sub
        Public Sub New(ByVal ppdesc As CParentPropDesc, ByVal ddiParent As IXTETO.UI_DataDesign.CDataDictionaryImg)
            MyBase.New(ppdesc)
            m_ddiParent = ddiParent
        End Sub
        Public Sub New(ByVal uidContainer As Long, ByVal idPropDef As Integer, ByVal bActive As Boolean, ByVal ddiParent As IXTETO.UI_DataDesign.CDataDictionaryImg)
            MyBase.New(uidContainer, idPropDef, bActive)
            m_ddiParent = ddiParent
        End Sub
        Public Overrides ReadOnly Property p_RefObjDef() As calc.IObjDef
            Get
                If Not m_ddiParent Is Nothing Then
                    ' Looks up the element type definition image for the container uid; when no
                    ' image is set, gStop is called and Nothing is returned.
                    Return m_ddiParent.p_ElementTypeDefImg(m_uidEtContainer)
                Else : gStop()
                    Return Nothing
                End If
            End Get
        End Property
    End Class

    Friend Class CParentrPropDef
        Inherits CParentPropDesc
        ''' <summary>
        ''' Element type this property belongs to; its database and data dictionary are used to look
        ''' up the containing type.
        ''' </summary>
        Friend m_etRelatesTo As CElementType
        Public Overrides ReadOnly Property p_sHint() As String
            Get
                Dim et As CElementType
                Dim ssHint As String = ""
                ' The hint is built only when the containing type is found through the database,
                ' e.g. container 'Order' and this type 'Line' give "Reference to the 'Order' row
                ' which contains this 'Line' row"; otherwise it stays empty.
                et = m_etRelatesTo.p_db.GetElememtType(m_uidEtContainer)
                If et Is Nothing = False Then
                    ssHint = "Reference to the '" & et.p_sName & "' row which contains this '" & m_etRelatesTo.p_sName & "' row"
                End If
                p_sHint = ssHint
            End Get
        End Property
        Public Overrides ReadOnly Property p_sName() As String
            Get
                'get the parnet eemnt
                Dim et As CElementType = Me.m_etRelatesTo.m_tmParent.GetElementType(m_uidEtContainer)

                ' The name is "parent" followed by the containing type's name, e.g. parentOrder,
                ' and is Nothing when the container uid does not resolve.
                If et Is Nothing = False Then
                    Return "parent" & et.p_sName
                End If
                Return Nothing
            End Get
        End Property


        Public Overrides ReadOnly Property p_RefObjDef() As calc.IObjDef
            Get
                ' Uses the same data dictionary lookup as p_sName.
                Return Me.m_etRelatesTo.m_tmParent.GetElementType(m_uidEtContainer)
            End Get
        End Property

        Friend Overrides ReadOnly Property p_Flags() As calc.EPropDefFlags
            Get
                Dim et As CElementType
                ' Starts from the fixed value &H8002 instead of the base class's ParentProp value.
                Dim flags As calc.EPropDefFlags = CType(&H8002, calc.EPropDefFlags)
                et = Me.m_etRelatesTo.m_tmParent.GetElementType(m_uidEtContainer)
                ' Hidden is added only when the containing type is found, is itself hidden, and
                ' lacks OverrideHiddenForParent; when the containing type is not found, the
                ' starting value is kept.
                If et Is Nothing = False AndAlso ((Not (et.p_Flags And calc.EObjDefFlags.Hidden) = 0) And _
                                                 ((et.p_Flags And calc.EObjDefFlags.OverrideHiddenForParent) = 0)) Then
                    flags = flags Or calc.EPropDefFlags.Hidden
                End If
                p_Flags = flags
            End Get
        End Property
        Public Sub New(ByVal etRelatesTo As CElementType)
            ' Implicitly calls the parameterless base constructor, so uid, id and active flag stay
            ' at their defaults.
            m_etRelatesTo = etRelatesTo
        End Sub
        Public Sub New(ByVal etRelatesTo As CElementType, ByVal ppdesc As CParentPropDesc)
            MyBase.New(ppdesc)
            m_etRelatesTo = etRelatesTo
        End Sub
        Public Sub New(ByVal ppd As CParentrPropDef)
            ' Copies all four fields; the copy shares the same m_etRelatesTo reference.
            m_bActive = ppd.m_bActive
            m_etRelatesTo = ppd.m_etRelatesTo
            m_idPropDef = ppd.m_idPropDef
            m_uidEtContainer = ppd.m_uidEtContainer
        End Sub


    End Class

    Friend Class CCalculationPropertyDesc
        ''' <summary>
        ''' Key under which CElementTypeDef stores this definition in its calculation collection.
        ''' </summary>
        Friend m_idPropDef As Integer = 0
        ''' <summary>
        ''' Programmatic name; m_sName is derived from it through MarkerToName.
        ''' </summary>
        Friend m_sMarker As String = ""
        Friend m_sHint As String = ""
        ''' <summary>
        ''' The low two bits encode viewability (see p_eViewability), and Freezable is tested as a
        ''' separate flag.
        ''' </summary>
        Friend m_FieldDefFlags As FFieldDefFlags = FFieldDefFlags.None

        Protected m_sTypedFormat As String = ""
        ''' <summary>
        ''' Written only through SetTerm, except inside CopyFeatures' own call, so that a replaced
        ''' term gets flagged.
        ''' </summary>
        Private m_term_ As IXTETO.calc.CTerm = Nothing
        ''' <summary>
        ''' Derived from the typed format in the p_sTypedFormat setter and not written on its own.
        ''' </summary>
        Friend m_bDisplayAsTable As Boolean = False


        ''' <summary>
        ''' Persisted only in the &amp;H4D3 layout and compared by IsDifferentFrom.
        ''' </summary>
        Friend m_fdiCache As Integer
        Public Sub CopyFeatures(ByVal cpdiNew As UI_DataDesign.CCalculationPropdertDef_img)
            m_FieldDefFlags = cpdiNew.m_FieldDefFlags

            m_fdiCache = cpdiNew.m_fdiCache
            ' The term is replaced only when both sides have one: the incoming term is cloned and
            ' rebound to the environment of the current term before SetTerm, so the image's own
            ' term object is not shared.
            If cpdiNew.m_term IsNot Nothing And m_term_ IsNot Nothing Then
                Dim term As IXTETO.calc.CTerm = cpdiNew.m_term.Clone()
                term.SetNewEnv(m_term_.m_env)
                SetTerm(term)
            End If

            ' Assigns the field directly, bypassing the setter, so m_bDisplayAsTable is not
            ' recomputed here.
            m_sTypedFormat = cpdiNew.m_sTypedFormat
            m_sHint = cpdiNew.m_sHint
        End Sub
        Public Overridable Sub Event_TermSet()
            ' override to recalc
        End Sub
        Public Sub SetTerm(ByVal termNew As IXTETO.calc.CTerm)
            ' Before replacing, the old term's p_bExplicitlyInvallidated is set: True when the new
            ' term is Nothing or not IsSameAs the old one, False when it is the same.
            If Me.m_term IsNot Nothing Then
                Dim bExplicitlyInvallidated As Boolean = False

                If termNew Is Nothing = False Then
                    If Me.m_term.IsSameAs(termNew) = False Then
                        bExplicitlyInvallidated = True
                    End If
                Else
                    bExplicitlyInvallidated = True
                End If
                m_term.p_bExplicitlyInvallidated = bExplicitlyInvallidated

            End If
            m_term_ = termNew
            ' Called on every set, including from the constructors, after the new term has been
            ' stored.
            Event_TermSet()
        End Sub
        Public ReadOnly Property m_term() As IXTETO.calc.CTerm
            Get
                Return m_term_
            End Get
        End Property
        Friend Function ConvertReturnTypeToPropertyType(ByVal dt As IXTETO.calc.EDataType) As IXTETO.calc.EPropType
            ' Object-valued data types map to ObjRef, collection types to CompList, and all others
            ' to Simple.
            Select Case dt
                Case IXTETO.calc.EDataType.CompRefSolo, IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.Obj
                    Return IXTETO.calc.EPropType.ObjRef
                Case IXTETO.calc.EDataType.ValueCollection, IXTETO.calc.EDataType.ObjCollection
                    Return IXTETO.calc.EPropType.CompList
                Case Else
                    Return IXTETO.calc.EPropType.Simple
            End Select

        End Function

        Public ReadOnly Property m_sName() As String
            Get
                Return MarkerToName(m_sMarker)
            End Get
        End Property

        Public Property p_bFreezable() As Boolean
            Get
                Return IsFieldDefFlagsSet(FFieldDefFlags.Freezable)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    Me.m_FieldDefFlags = Me.m_FieldDefFlags Or FFieldDefFlags.Freezable
                Else
                    ' The mask &HFFFFFFFB clears only the bit with value 4 and keeps every other
                    ' flag.
                    Me.m_FieldDefFlags = Me.m_FieldDefFlags And CType(&HFFFFFFFB, FFieldDefFlags)
                End If
            End Set
        End Property

        Public Function IsFieldDefFlagsSet(ByVal FieldDefFlags As FFieldDefFlags) As Boolean
            Return (Not ((Me.m_FieldDefFlags And FieldDefFlags) = 0))
        End Function
        Friend ReadOnly Property p_eViewability() As EViewability
            Get
                ' Only the low two bits matter: 0 is All, 2 is HiddenInViews, 1 and 3 are
                ' HiddenInViewsAndCalcs; e.g. flags 6 give 6 And 3 = 2, which is HiddenInViews.
                Select Case CInt(m_FieldDefFlags) And 3
                    Case 0
                        Return EViewability.All
                    Case 2
                        Return EViewability.HiddenInViews
                    Case 1
                        Return EViewability.HiddenInViewsAndCalcs
                    Case 3
                        Return EViewability.HiddenInViewsAndCalcs
                End Select

            End Get
        End Property

        Friend Sub Reload(ByVal cpd As CCalculationPropertyDef)
            ' Copies every persisted field from a freshly read definition into this object, which
            ' CElementTypeDef uses when resynchronising; the term goes through SetTerm, so the old
            ' term is flagged when it changed.
            m_idPropDef = cpd.m_idPropDef
            m_sMarker = cpd.m_sMarker
            m_sHint = cpd.m_sHint
            SetTerm(cpd.m_term_)
            m_sTypedFormat = cpd.m_sTypedFormat
            m_FieldDefFlags = cpd.m_FieldDefFlags
            m_bDisplayAsTable = cpd.m_bDisplayAsTable
            m_fdiCache = cpd.m_fdiCache
        End Sub
        Friend Function IsDifferentFrom(ByVal cpd As CCalculationPropertyDef) As Boolean
            ' Fields are compared in the order marker, hint, format, flags, term presence, term
            ' syntax and cache; the first difference returns True, and when nothing differs the
            ' function falls through to False.
            If m_sMarker <> cpd.m_sMarker Then Return True
            If m_sHint <> cpd.m_sHint Then Return True
            If p_sTypedFormat <> DirectCast(cpd, CCalculationPropertyDesc).p_sTypedFormat Then Return True
            If m_FieldDefFlags <> cpd.m_FieldDefFlags Then Return True

            ' When both terms are Nothing, only m_fdiCache decides the result. m_idPropDef and
            ' m_bDisplayAsTable are never compared.
            If m_term_ Is Nothing And cpd.m_term_ Is Nothing Then Return m_fdiCache <> cpd.m_fdiCache
            If m_term_ Is Nothing Or cpd.m_term_ Is Nothing Then Return True

            If m_term_.p_syntax <> cpd.m_term_.p_syntax Then Return True

            If m_fdiCache <> cpd.m_fdiCache Then Return True

        End Function
        Public Property p_sTypedFormat() As String
            Get
                Return m_sTypedFormat
            End Get
            Set(ByVal Value As String)
                Dim sOtherOptions As String
                m_sTypedFormat = Value
                Dim eft As UI_Format.EFormatType
                sOtherOptions = ""
                ' Parses the format; only an ObjList format whose extra options contain "T" turns
                ' table display on, and any other format turns it off.
                eft = UI_Format.modFormat.FormatString_ToType(Value, sOtherOptions)
                If eft = UI_Format.EFormatType.ObjList Then
                    m_bDisplayAsTable = sOtherOptions.Contains("T")
                Else
                    m_bDisplayAsTable = False
                End If
            End Set
        End Property

        ''' <summary>
        ''' true if to be displayed as table. F otherise encoded in m_sTypedFormat and not calculatabe otherwise
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property p_bDisplayAsTable() As Boolean
            Get
                Return m_bDisplayAsTable
            End Get
        End Property
        Friend Overridable Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter) 'as bytes...
            ' Version tag &H4D3 marks the layout with m_fdiCache; the reader also accepts &H4D2,
            ' which lacks it.
            bw.Write(&H4D3)

            bw.Write(m_idPropDef)
            bw.Write(m_sMarker)
            bw.Write(m_sHint)
            bw.Write(m_sTypedFormat)
            bw.Write(CInt(m_FieldDefFlags))
            bw.Write(m_fdiCache)

            ' A Boolean presence flag comes before the term so that the reader knows whether to
            ' read one.
            If Not m_term_ Is Nothing Then
                bw.Write(True)
                m_term_.WriteToBw(bw)
            Else
                bw.Write(False)
            End If
        End Sub

        Public Sub New(ByVal env As IXTETO.calc.IEnv, ByVal br As System.IO.BinaryReader)

            ' Both layouts read the same fields, except that &H4D2 has no m_fdiCache, which then
            ' stays 0; any other tag throws IOException. The format goes through the setter, so
            ' m_bDisplayAsTable is derived on load.
            Select Case br.ReadInt32
                Case &H4D2
                    m_idPropDef = br.ReadInt32()
                    m_sMarker = br.ReadString()
                    m_sHint = br.ReadString()
                    p_sTypedFormat = br.ReadString()
                    m_FieldDefFlags = CType(br.ReadInt32(), FFieldDefFlags)
                    If br.ReadBoolean Then SetTerm(IXTETO.calc.modCalc.gBrGetTerm(env, br))
                Case &H4D3
                    m_idPropDef = br.ReadInt32()
                    m_sMarker = br.ReadString()
                    m_sHint = br.ReadString()
                    p_sTypedFormat = br.ReadString()
                    m_FieldDefFlags = CType(br.ReadInt32(), FFieldDefFlags)
                    m_fdiCache = br.ReadInt32
                    If br.ReadBoolean Then SetTerm(IXTETO.calc.modCalc.gBrGetTerm(env, br))

                Case Else : Throw New System.IO.IOException("Can not load calc property defention. Corruption")


            End Select

        End Sub

        Friend Sub WriteToBw_io(ByVal f As CChangor)
            ' Forwards to the BinaryWriter overload through DirectCast, so both paths write the
            ' same bytes.
            WriteToBw_io(DirectCast(f, System.IO.BinaryWriter))
        End Sub

        Friend Sub New(ByVal env As IXTETO.calc.IEnv, ByVal f As CAccessor)
            ' Reads from the accessor's underlying BinaryReader using the same layout.
            Me.New(env, f.m_BinaryReader)
        End Sub
        Public Sub New(ByVal cpdesc As CCalculationPropertyDesc)
            ' Goes through the full constructor, so the same term object reaches SetTerm and table
            ' display is recomputed from the format.
            Me.New(cpdesc.m_sMarker, cpdesc.m_sHint, cpdesc.m_idPropDef, cpdesc.m_term_, cpdesc.p_sTypedFormat, cpdesc.m_FieldDefFlags, cpdesc.m_fdiCache)
        End Sub

        ''' <summary>
        ''' a calcdef caring: a function and a name
        ''' </summary>
        ''' <param name="sMarker">the programatic name</param>
        ''' <param name="sHint">a string that we can store any info</param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal sMarker As String, ByVal sHint As String, ByVal idPropDef As Integer, ByVal term As IXTETO.calc.CTerm, ByVal sTypedFormat As String, ByVal FieldDefFlags As FFieldDefFlags, ByVal fdiCache As Integer)
            MyBase.New()
            Me.m_sMarker = sMarker
            Me.m_sHint = sHint
            m_idPropDef = idPropDef
            ' SetTerm runs while m_term_ is still Nothing, so no earlier term is flagged.
            SetTerm(term)
            m_FieldDefFlags = FieldDefFlags
            ' Set through the property so that m_bDisplayAsTable follows the format.
            p_sTypedFormat = sTypedFormat
            m_fdiCache = fdiCache
        End Sub
        Public Sub New()

        End Sub
    End Class
End Namespace
