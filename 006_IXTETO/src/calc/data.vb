' Defines property descriptors and enumeration types for the calc layer. The three IPropDef
' implementations describe a property by id, name, hint, flags and a CDataType. CPropDef_ObjRef's
' own p_type returns ObjRef, CPropDef works out its kind and referenced object definition from the
' data type, and CPropDef_2 leaves the kind to subclasses. CEnumTypeDef owns a set of CEnumVal
' entries keyed by integer value, looked up by value or by case-insensitive name, and writes and
' reads them through BinaryWriter/BinaryReader in a fixed field order; CEnumTypeDefId appends a
' 64-bit uid to that stream. Each CEnumVal links back to its owning type through m_etdParent,
' which AddVal and the readers set, and uses that link for full names, duplicate-name checks and
' change notification.
Option Strict Off
Option Explicit On 

Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Math
Imports System.IO

Imports IXTETO.Main
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.Tests
Imports IXTETO.UI_App_Support
Imports IXTETO.UI_Objs
Imports IXTETO.UI_Trees
Imports IXTETO.UI_Win
Imports IXTETO.UI_Win_App1
Imports IXTETO.UI_Win_App2
Imports IXTETO.PersistenceLayer

Imports IXTETO.Processors
Imports IXTETO.Documentation
Imports IXTETO.calc
Imports IXTETO.UI_ObjRef
Imports IXTETO.UI_Help
Imports IXTETO.Objs
Imports IXTETO.MergableObjs
Imports IXTETO.Properties
Imports IXTETO.tags

Namespace calc

''' <summary>
''' Describes a property that references objects of one object definition; the data type is rebuilt
''' from that definition, and the icon falls back to a fixed index when none is given.
''' </summary>
Friend Class CPropDef_ObjRef
    'supports object references

    Implements IPropDef

    ''' <summary>
    ''' Starts as Any and is replaced by SetRefObjDef during construction, so after New it holds an
    ''' Obj type carrying the referenced definition's id.
    ''' </summary>
    Protected m_DataType As New CDataType(EDataType.Any)
    Protected m_idPropDef As Integer = 0

    Protected m_sPropDef As String = ""
    Protected m_objdefRef As IObjDef
    ''' <summary>
    ''' A negative value means no explicit icon was given, and p_imgindIcon then returns index 5.
    ''' </summary>
    Protected m_imgindIcon As Integer = -1
    Protected m_sHint As String = ""
    Protected m_FLags As EPropDefFlags = EPropDefFlags.None

    Public Overloads ReadOnly Property p_sTypedFormat() As String Implements IPropDef.p_sTypedFormat
        Get
            Return ""
        End Get
    End Property

    Public Overloads Function p_bIsVallid() As Boolean Implements IPropDef.p_bIsVallid
        Return True
    End Function


    ''' <summary>
    ''' Sets the reference and the data type together, so p_RefObjDef and MakeDataType stay in
    ''' agreement; od must not be Nothing because its p_id is read.
    ''' </summary>
    Public Sub SetRefObjDef(ByVal od As IObjDef)
        m_objdefRef = od
        m_DataType = New CDataType(EDataType.Obj, od.p_id)
    End Sub

    Public Sub New( _
                    ByVal idPropDef As Integer, _
                    ByVal sPropDef As String, _
                    ByVal objdefRef As IObjDef, _
                    ByVal imgindIcon As Integer, _
                    ByVal sHint As String, _
                    ByVal Flags As EPropDefFlags _
                        )

        m_idPropDef = idPropDef
        m_sPropDef = sPropDef

        ' Goes through SetRefObjDef rather than assigning m_objdefRef directly, so that the Obj
        ' data type is built at the same time.
        SetRefObjDef(objdefRef)
        m_imgindIcon = imgindIcon
        m_sHint = sHint
        m_FLags = Flags

    End Sub

    Public Overridable ReadOnly Property p_imgindIcon() As Integer Implements IPropDef.p_imgindIcon
        Get
            If m_imgindIcon >= 0 Then Return m_imgindIcon
            Return 5
        End Get
    End Property

    Public Overridable Function MakeDataType() As CDataType Implements IPropDef.MakeDataType
        Return m_DataType
    End Function

    Public Overridable ReadOnly Property p_dt() As EDataType Implements IPropDef.p_dt
        Get
            Return m_DataType.m_dt
        End Get
    End Property

    Public Overridable ReadOnly Property p_id() As Integer Implements IPropDef.p_id
        Get
            Return m_idPropDef
        End Get
    End Property


    Public Overridable ReadOnly Property p_RefObjDef() As IObjDef Implements IPropDef.p_RefObjDef
        Get
            Return m_objdefRef
        End Get
    End Property

    Public Overridable ReadOnly Property p_sName() As String Implements IPropDef.p_sName
        Get
            Return m_sPropDef
        End Get
    End Property

    Public Overridable ReadOnly Property p_type() As EPropType Implements IPropDef.p_type
        Get
            Return EPropType.ObjRef
        End Get
    End Property
    Public Overridable ReadOnly Property p_sHint() As String Implements IPropDef.p_sHint
        Get
            Return m_sHint
        End Get
    End Property


    ReadOnly Property p_term() As CTerm Implements IPropDef.p_term
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_Flags As EPropDefFlags Implements IPropDef.p_Flags
        Get
            Return m_FLags
        End Get
    End Property

    ReadOnly Property p_sMarker As String Implements IPropDef.p_sMarker
        Get
            Return m_sPropDef
        End Get
    End Property

End Class

Friend Class CPropDef_

End Class

''' <summary>
''' Describes a property of any data type; whether it is simple, a single reference or a list, and
''' which object definition it points at, is worked out from the CDataType on each call.
''' </summary>
Friend Class CPropDef

    'supports a bunch of data types that do not have properties

    Implements IPropDef

    Protected m_DataType As New CDataType(EDataType.Any)
    Protected m_idPropDef As Integer = 0
    Protected m_sPropDef As String = ""
    ''' <summary>
    ''' Used only to resolve referenced object definitions; when it is Nothing, p_RefObjDef returns
    ''' Nothing even for reference types.
    ''' </summary>
    Protected m_env As IEnv
    Protected m_sHint As String = ""

    ''' <summary>
    ''' Passed with the data type to GetIconImgIndexFromFieldType to choose the icon.
    ''' </summary>
    Protected m_PropertyHardness As modCalc.EPropertyHardness = modCalc.EPropertyHardness.Soft
    Protected m_flags As EPropDefFlags = EPropDefFlags.None

    Public ReadOnly Property p_sTypedFormat() As String Implements IPropDef.p_sTypedFormat
        Get
            Return ""
        End Get
    End Property

    Friend ReadOnly Property p_Flags As EPropDefFlags Implements IPropDef.p_Flags
        Get
            Return m_flags
        End Get
    End Property

    Public Function p_bIsVallid() As Boolean Implements IPropDef.p_bIsVallid
        Return True 'Should never do that!!!!
    End Function

    Public Sub New(ByVal env As IEnv, ByVal idPropDef As Integer, ByVal sPropDef As String, ByVal dt As CDataType, ByVal sHint As String, ByVal PropertyHardness As modCalc.EPropertyHardness, ByVal PropDefFlags As EPropDefFlags)

        m_env = env
        m_idPropDef = idPropDef
        m_sPropDef = sPropDef
        m_DataType = dt
        m_sHint = sHint
        m_PropertyHardness = PropertyHardness
        m_flags = PropDefFlags
    End Sub

    Public Overridable Function MakeDataType() As CDataType Implements IPropDef.MakeDataType
        Return m_DataType
    End Function

    Public Overridable ReadOnly Property p_dt() As EDataType Implements IPropDef.p_dt
        Get
            Return m_DataType.m_dt
        End Get
    End Property

    Public Overridable ReadOnly Property p_id() As Integer Implements IPropDef.p_id
        Get
            Return m_idPropDef
        End Get
    End Property


    ''' <summary>
    ''' Resolves the element type's uid through the environment for the five reference-like data
    ''' types; every other type, or a missing environment, gives Nothing. For example, an
    ''' ObjCollection whose element uid is 12 returns env.GetObjDef(12, EGhost.No).
    ''' </summary>
    Public Overridable ReadOnly Property p_RefObjDef() As IObjDef Implements IPropDef.p_RefObjDef
        Get
            'NOTE: This was added to make this interface flexible enough to handle Pointers, which changes the interpretation of what some datatypes are pointing to.
            With m_DataType
                Select Case .m_dt
                    Case EDataType.CompRefCol, EDataType.ObjCollection, EDataType.Obj, EDataType.AggReference, EDataType.CompRefSolo
                        If Not m_env Is Nothing Then _
                            Return m_env.GetObjDef(m_DataType.p_uidElementType, EGhost.No)
                End Select
            End With
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property p_sName() As String Implements IPropDef.p_sName
        Get
            Return m_sPropDef
        End Get
    End Property

    ''' <summary>
    ''' Obj, CompRefSolo and AggReference map to ObjRef, and ObjCollection and CompRefCol map to
    ''' CompList. These are the same five kinds that p_RefObjDef resolves, so a property with a
    ''' referenced definition is never reported as Simple.
    ''' </summary>
    Public Overridable ReadOnly Property p_type() As EPropType Implements IPropDef.p_type
        Get
            'NOTE: This is where the interpretation of types is started - it needs to support at least Objects, as well as resolved Pointers.
            With m_DataType
                Select Case .m_dt
                    Case EDataType.Obj, EDataType.CompRefSolo, EDataType.AggReference
                        Return EPropType.ObjRef
                    Case EDataType.ObjCollection, EDataType.CompRefCol
                        Return EPropType.CompList
                    Case Else
                        Return EPropType.Simple
                End Select
            End With
        End Get
    End Property


    ''' <summary>
    ''' The icon is computed on every call from the data type and the hardness; this class has no
    ''' field that overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property p_imgindIcon() As Integer Implements IPropDef.p_imgindIcon
        Get
            Return GetIconImgIndexFromFieldType(m_DataType.m_dt, m_PropertyHardness)
        End Get
    End Property

    Public ReadOnly Property p_sHint() As String Implements IPropDef.p_sHint
        Get
            Return m_sHint
        End Get
    End Property

    Friend Overridable ReadOnly Property p_term() As CTerm Implements IPropDef.p_term
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property p_sMarker As String Implements IPropDef.p_sMarker
        Get
            Return m_sPropDef
        End Get
    End Property

End Class


''' <summary>
''' Abstract base for read-only properties: p_Flags returns OnlyRead unless overridden, p_RefObjDef
''' returns Nothing, and subclasses must supply p_type and, to yield values, Try_GetValue.
''' </summary>
Friend MustInherit Class CPropDef_2 'supports a bunch of data types that do not have properties
    Implements IPropDef

    Protected m_DataType As New CDataType(EDataType.Any)
    Protected m_idPropDef As Integer = 0
    Protected m_sPropDef As String = ""
    ''' <summary>
    ''' A negative value makes p_imgindIcon derive the icon from the data type and the hardness;
    ''' nothing in this class assigns any other value.
    ''' </summary>
    Protected m_imgindIcon As Integer = -1
    Protected m_sHint As String = ""

    Protected m_PropertyHardness As modCalc.EPropertyHardness = modCalc.EPropertyHardness.Soft

    Public Overloads ReadOnly Property p_sTypedFormat() As String Implements IPropDef.p_sTypedFormat
        Get
            Return ""
        End Get
    End Property

    Friend Overridable ReadOnly Property p_Flags As EPropDefFlags Implements IPropDef.p_Flags
        Get
            Return EPropDefFlags.OnlyRead
        End Get
    End Property

    Public Overloads Function p_bIsVallid() As Boolean Implements IPropDef.p_bIsVallid
        Return True
    End Function


    ''' <summary>
    ''' The base version reports GeneralFailure after gStop, so a subclass that yields values has to
    ''' override it.
    ''' </summary>
    Public Overridable Overloads Function Try_GetValue(ByRef Value As Object, ByVal ua As CUpdateArgs) As ETryOpenResult
        gStop()
        Return ETryOpenResult.GeneralFailure
    End Function


    Public Sub New( _
                    ByVal idPropDef As Integer, _
                    ByVal sPropDef As String, _
                    ByVal dt As CDataType, _
                    ByVal sHint As String, _
                    ByVal PropertyHardness As modCalc.EPropertyHardness)

        m_idPropDef = idPropDef
        m_sPropDef = sPropDef
        m_DataType = dt
        m_sHint = sHint
        m_PropertyHardness = PropertyHardness
    End Sub


    ''' <summary>
    ''' An explicit index wins. Otherwise the hardness must be Hard or Soft (any other value reaches
    ''' gStop) before the icon is derived from the data type and the hardness.
    ''' </summary>
    Public Overridable ReadOnly Property p_imgindIcon() As Integer Implements IPropDef.p_imgindIcon
        Get
            If m_imgindIcon >= 0 Then Return m_imgindIcon
            Select Case m_PropertyHardness
                Case modCalc.EPropertyHardness.Hard
                Case modCalc.EPropertyHardness.Soft
                Case Else : gStop()
            End Select
            Return GetIconImgIndexFromFieldType(m_DataType.m_dt, m_PropertyHardness)
        End Get
    End Property

    Public Overridable Function MakeDataType() As CDataType Implements IPropDef.MakeDataType
        Return m_DataType
    End Function

    Public Overridable ReadOnly Property p_dt() As EDataType Implements IPropDef.p_dt
        Get
            Return m_DataType.m_dt
        End Get
    End Property

    Public Overridable Overloads ReadOnly Property p_id() As Integer Implements IPropDef.p_id
        Get
            Return m_idPropDef
        End Get
    End Property


    Public Overridable ReadOnly Property p_RefObjDef() As IObjDef Implements IPropDef.p_RefObjDef
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property p_sName() As String Implements IPropDef.p_sName
        Get
            Return m_sPropDef
        End Get
    End Property

    Public MustOverride ReadOnly Property p_type() As EPropType Implements IPropDef.p_type

    Public ReadOnly Property p_sHint() As String Implements IPropDef.p_sHint
        Get
            Return m_sHint
        End Get
    End Property

    Friend Overridable ReadOnly Property p_term() As CTerm Implements IPropDef.p_term
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property p_sMarker As String Implements IPropDef.p_sMarker
        Get
            Return m_sPropDef
        End Get
    End Property

End Class



''' <summary>
''' An enumeration type created from just a name and a 64-bit uid; it goes straight to the
''' CEnumTypeDefId(name, uid) constructor and starts with no values.
''' </summary>
Class CConstEnum
    Inherits CEnumTypeDefId

    Public Sub New(ByVal sName As String, ByVal uid As Int64) 'id is not needed
        MyBase.New(sName, uid)
    End Sub

End Class

''' <summary>
''' A Hashtable of objects keyed by p_sUniqueKey, so membership is decided by key rather than by
''' reference: two objects with the same key count as one entry.
''' </summary>
Class CHashtable_Obj
    Inherits Hashtable

    ''' <summary>
    ''' Hashtable.Add throws ArgumentException when an object with the same key is already present;
    ''' a Nothing obj fails as soon as its key is read.
    ''' </summary>
    Public Overloads Sub Add(ByVal obj As IObj)
        MyBase.Add(obj.p_sUniqueKey, obj)
    End Sub

    Public Overloads Function Contains(ByVal obj As IObj) As Boolean
        Return MyBase.ContainsKey(obj.p_sUniqueKey)
    End Function

    ''' <summary>
    ''' Removing an object whose key is absent leaves the table unchanged, because Hashtable.Remove
    ''' does not throw for a missing key.
    ''' </summary>
    Public Overloads Sub Remove(ByVal obj As IObj)
        MyBase.Remove(obj.p_sUniqueKey)
    End Sub

End Class


''' <summary>
''' One named value of an enumeration type: a name, an integer value, a hint, an optional m_nStandin
''' number, and a back link to its owning type.
''' </summary>
Class CEnumVal
    Implements IMergableSub
    Implements IRelational
    ''' <summary>
    ''' Set only by the CEnumTypeDef copy constructor, to the value this one was copied from.
    ''' </summary>
    Friend m_Original As CEnumVal

    Friend m_sName As String
    Friend m_sHint As String = ""
    ''' <summary>
    ''' This number, as a decimal string, is the value's key in the owner's collection; it is also
    ''' the identity used for merge matching.
    ''' </summary>
    Friend m_iVAl As Integer = 0
    ''' <summary>
    ''' NegativeInfinity marks the field as not set; p_bHasStanding and GetAparantStandinValue both
    ''' test for exactly that value.
    ''' </summary>
    Friend m_nStandin As Double = Double.NegativeInfinity
    ''' <summary>
    ''' Not written by WriteToBw; the owner's AddVal and ReadFromBr_io set it after construction.
    ''' </summary>
    Friend m_etdParent As CEnumTypeDef

#Region "Interfaces"

    ''' <summary>
    ''' For example, an owner named Color and a value named Red give "Color.Red"; without an owner,
    ''' only "Red" is returned, after gStop.
    ''' </summary>
    Public ReadOnly Property p_sFullName() As String
        Get
            Dim s As String = ""
            If Not m_etdParent Is Nothing Then
                s += m_etdParent.m_sName + "."
            Else
                gStop()
            End If
            Return s + m_sName
        End Get
    End Property

    Public ReadOnly Property p_bHasStanding() As Boolean
        Get
            Return m_nStandin <> Double.NegativeInfinity
        End Get
    End Property

    ''' <summary>
    ''' For example, m_iVAl 7 with m_nStandin unset returns 7.0; after p_nStandin is set to 2.5, it
    ''' returns 2.5.
    ''' </summary>
    Public Function GetAparantStandinValue() As Double
        If m_nStandin = Double.NegativeInfinity Then
            Return m_iVAl
        Else
            Return m_nStandin
        End If
    End Function

    Public Property p_nStandin() As Double
        Get
            Return m_nStandin
        End Get
        Set(ByVal nValue As Double)
            Dim oldValue As Double = m_nStandin
            m_nStandin = nValue
            ' Notifies the owner only on a real change and only when an owner is set; because NaN
            ' never equals itself, assigning NaN always notifies. The base Event_ValueChanged does
            ' nothing, so the effect depends on the owner's actual type.
            If Not oldValue = nValue Then
                If m_etdParent IsNot Nothing Then
                    m_etdParent.Event_ValueChanged()
                End If
            End If
        End Set
    End Property


    Public Overrides Function ToString() As String
        Return (Me.m_sName)
    End Function

    Public ReadOnly Property p_zGeneralHelps() As Collection Implements IPropTarget.p_zGeneralHelps
        Get
            Dim z As New Collection
            z.Add(IXTETO.UI_Help.modHelp.k_linkdescHelpLink_DataDesing_Enumerations_Intro)
            Return z
        End Get
    End Property

    Function GetListOfAddPropmpts(ByRef sDeletePrompt As String) As Collection Implements IRelational.GetListOfAddPropmpts
        Return Nothing
    End Function

    Public Function RelationalFlags() As ERelationalFlags Implements IRelational.RelationalFlags
        Return Nothing
    End Function

    Public ReadOnly Property p_Color(ByVal ColorType As EColorType) As System.Drawing.Color Implements IRelational.p_Color
        Get
            Select Case ColorType
                Case EColorType.BackGround
                    Return System.Drawing.Color.White
                Case EColorType.Text
                    Return System.Drawing.Color.Black
            End Select
        End Get
    End Property

    Public Function AddNewSub(ByVal sAddPrompt As String, ByVal parentForm As System.Windows.Forms.Form) As String Implements IRelational.AddNewSub
        Return ""
    End Function

    Public Sub DeleteSub(ByVal sName As String, ByVal parentForm As System.Windows.Forms.Form) Implements IRelational.DeleteSub
        'no subs
    End Sub

    Public Function IsPropertyListOk(ByVal env As IEnv, ByVal zProperties As Collection) As String Implements IPropTarget.IsPropertyListOk
        'return nothing for list is ok
        Return ""
    End Function

    ''' <summary>
    ''' Only the name is checked, and it needs an owner. The owner's lookup ignores case, so
    ''' renaming to "red" while another value is called "Red" is rejected, while keeping this
    ''' value's own name passes. An empty string means the value is acceptable.
    ''' </summary>
    Public Function IsPropertyValueOk(ByVal env As IEnv, ByVal idProperty As Integer, ByVal value As Object, ByVal zProps As Collection) As String Implements IPropTarget.IsPropertyValueOk
        'return nothin if value is ok;
        Dim s As String = ""
        Select Case idProperty
            Case EPropEnumVal.Name 'name
                Dim evDuplicate As CEnumVal = m_etdParent(CStr(value))
                If evDuplicate IsNot Nothing And evDuplicate IsNot Me Then
                    s = ("An enumeration value of that name already exists.")
                End If
        End Select
        Return s
    End Function

    ''' <summary>
    ''' Ids 1 and 2 must stay in step with the ids GetPropertyList assigns; any other id reaches
    ''' gStop.
    ''' </summary>
    Public Sub SetPropertyValue(ByVal idProperty As Integer, ByVal value As Object) Implements IPropTarget.SetPropertyValue
        Select Case idProperty
            Case 1 'name
                m_sName = value
            Case 2 'hint
                m_sHint = value
            Case Else
                gStop()
        End Select
    End Sub

    Public Function GetPropertyList(ByVal env As IEnv) As Collection Implements IPropTarget.GetPropertyList
        Dim z As New Collection

        Dim eps As EPropertyFlags = EPropertyFlags.None


        ' The name becomes read-only once the owner reports it as present in the data dictionary;
        ' a Nothing name skips that owner call, so a fresh unnamed value stays editable.
        If Not m_sName Is Nothing Then
            If Me.m_etdParent.DoesValueAlreadExistInTheDataDictionary(Me.m_sName) Then
                eps = EPropertyFlags.OnlyRead
            End If
        End If

        ' The number 64 is the length passed to both text formatters.
        z.Add(New CProperty(1, "Name", "The name of the enumeration value.", New CFormatter_str(ETextControlSize.SingleLine, "", 64), Me.m_sName, eps, 0, Nothing))
        z.Add(New CProperty(2, "Hint", "This text is shown to the user as a tool tip for the value.", New CFormatter_str(ETextControlSize.MultiLine, "", 64), Me.m_sHint, EPropertyFlags.None, 0, Nothing))
        Return z
    End Function
    ''' <summary>
    ''' The Full form reads the owner's name and therefore needs an owner; LastOnly does not.
    ''' </summary>
    Public Function GetName(Optional ByVal NameSize As ENameSize = ENameSize.LastOnly) As String Implements IPropTarget.GetName
        Select Case NameSize
            Case ENameSize.Full
                Return Me.m_etdParent.m_sName + "." + m_sName
            Case ENameSize.LastOnly
                Return Me.m_sName
            Case Else : gStop() : Return Me.m_sName
        End Select

    End Function

    Public Function GetRef() As IRelational Implements IRelational.GetRef
        Return Nothing
    End Function

    Public Function GetRefType() As ERefType Implements IRelational.GetRefType
        Return ERefType.None
    End Function

    Public Function GetSubList() As Collection Implements IRelational.GetSubList
        Return Nothing
    End Function

#End Region

#Region "Interface IMergableSub"
    Public Function DoWork_MergableSub(ByVal f As EMergableSub_f, _
      ByVal arg1 As Object, _
      ByVal arg2 As Object) As Object Implements IMergableSub.DoWork_MergableSub

        Select Case f
            Case EMergableSub_f.BringUpToDate
                Dim tSource As CEnumVal = arg1
            ' Matching uses the integer value alone, so values with different names but the same
            ' number match; for example, a source Red=3 matches a destination Crimson=3.
            Case EMergableSub_f.IsValidMatch
                'when we are selecting the member to merge with this one, this function is called for them both.  For instance, arg1 might come in with the value of a person (the source), and arg2 is the person (the dest).  In this case arg1 is the soruce.
                Dim v As CEnumVal = arg1
                If v.m_iVAl <> m_iVAl Then Return False
                'fall out:
                Return True
            Case EMergableSub_f.SetName
                m_sName = arg1
            Case EMergableSub_f.GetCreationContextOne
                Return Me
            Case EMergableSub_f.GetCreationContextTwo
                Return Nothing
            Case EMergableSub_f.GetListOfSubMergables
                Return Nothing
            ' The merge id is the integer value, the same field that IsValidMatch compares.
            Case EMergableSub_f.p_id
                Return m_iVAl
            Case EMergableSub_f.p_sName
                Return m_sName
            Case EMergableSub_f.p_sTypeName
                Return "EnumVal"
            Case Else
                gStop()
        End Select
        Return Nothing
    End Function

    Public ReadOnly Property p_sType() As String Implements IRelational.p_sType
        Get
            Return "EnumVal"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The field order must match New(BinaryReader): name, Int32 value, hint, then Double
    ''' m_nStandin; the owner is not written.
    ''' </summary>
    Friend Sub WriteToBw(ByVal bw As BinaryWriter)
        bw.Write(Me.m_sName)
        bw.Write(Me.m_iVAl)
        bw.Write(Me.m_sHint)
        bw.Write(m_nStandin)
    End Sub

    ''' <summary>
    ''' Reads in WriteToBw's order; m_etdParent stays Nothing until an owner adds this value.
    ''' </summary>
    Friend Sub New(ByVal br As BinaryReader)
        m_sName = br.ReadString
        Me.m_iVAl = br.ReadInt32
        Me.m_sHint = br.ReadString
        Me.m_nStandin = br.ReadDouble
    End Sub

    ''' <summary>
    ''' This does a leaf copy of the member variables.
    ''' </summary>
    ''' <param name="v"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal v As CEnumVal)
        ' Neither the owner nor m_Original is copied; AddVal sets the owner when the copy joins a
        ' type.
        m_sName = v.m_sName
        Me.m_iVAl = v.m_iVAl
        Me.m_sHint = v.m_sHint
        Me.m_nStandin = v.m_nStandin
    End Sub

    ''' <summary>
    ''' Leaves every field at its default; AddVal(sVal, iVal, sHint) fills them in afterwards.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' A named enumeration type that owns its values. They are stored in m_zValsByVal under the decimal
''' string of their integer value, so lookup by value uses the collection key, while lookup by name
''' scans every value ignoring case.
''' </summary>
Public Class CEnumTypeDef
    Inherits CTagContainer


    Friend m_sName As String
    ''' <summary>
    ''' Keys are m_iVAl.ToString, so value 42 is stored under "42"; AddVal keeps both numbers and
    ''' names unique within this collection.
    ''' </summary>
    Protected m_zValsByVal As Collection = New Collection

    ''' <summary>
    ''' Returns True only when the name was missing and a new value with a fresh random number was
    ''' added. A name that already exists, matched ignoring case, changes nothing and returns False.
    ''' </summary>
    Friend Function EnsureValue(ByVal sVal As String) As Boolean
        Dim b As Boolean = False
        If Me(sVal) Is Nothing Then
            b = True
            AddVal(sVal)
        End If
        Return b
    End Function

    ''' <summary>
    ''' Set by Invallidate and copied by Reload; p_bIsVallid reports its opposite.
    ''' </summary>
    Private m_bDeleted As Boolean = False
    Friend ReadOnly Property p_bIsVallid() As Boolean
        Get
            Return Not m_bDeleted
        End Get
    End Property

    Friend Sub Invallidate()
        m_bDeleted = True
    End Sub

    ''' <summary>
    ''' Replaces the name, the deleted flag and the values with copies of the other type's. The
    ''' copied values are new objects owned by this type, so later edits to values on either side do
    ''' not reach the other, and m_Original is not set here.
    ''' </summary>
    Friend Sub Reload(ByVal EnumTypeDef As CEnumTypeDef)
        m_sName = EnumTypeDef.m_sName
        m_bDeleted = EnumTypeDef.m_bDeleted

        ' A fresh collection comes first, so AddVal's uniqueness assertions check only against the
        ' copied set.
        m_zValsByVal = New Collection
        For Each Val As CEnumVal In EnumTypeDef.m_zValsByVal
            AddCopyVal(Val)
        Next
    End Sub

    Public ReadOnly Property p_iNumVals() As Integer
        Get
            Return m_zValsByVal.Count
        End Get
    End Property

    Public Overridable Overloads Sub Event_ValueChanged() 'no change implementation
    End Sub

    Friend Overridable Function DoesValueAlreadExistInTheDataDictionary(ByVal sVal As String) As Boolean
        gStop()
    End Function

    ''' <summary>
    ''' Enum.GetNames and Enum.GetValues return entries in the same value-sorted order, so index i
    ''' pairs each name with its value. The enum needs distinct names and values, since AddVal
    ''' asserts both.
    ''' </summary>
    Friend Sub SetValuesFromEnumType(ByVal tMembers As System.Type)

        Dim i As Integer
        Dim Values As Array = System.Enum.GetValues(tMembers)
        Dim Name As String
        i = 0
        For Each Name In System.Enum.GetNames(tMembers)
            Me.AddVal(Name, CInt(Values.GetValue(i)))
            i += 1
        Next

    End Sub



    ''' <summary>
    ''' With v = Red/3: value 3 present and a Red present gives Found; value 3 present but no Red
    ''' gives Found_DifferentNames; no value 3 but a Red gives NotFound_NameConflict; neither gives
    ''' NotFound. The name lookup ignores case.
    ''' </summary>
    Friend Function ReportOnValueCompatibility(ByVal v As CEnumVal) As ETypeCompatibility
        Dim vName As CEnumVal = Me(v.m_sName)
        Dim vVal As CEnumVal = Me(v.m_iVAl)
        If vName Is Nothing And vVal Is Nothing Then
            Return ETypeCompatibility.NotFound
        End If
        If Not vVal Is Nothing Then
            If vName Is Nothing Then
                Return ETypeCompatibility.Found_DifferentNames
            Else
                Return ETypeCompatibility.Found
            End If
        End If
        If vName Is Nothing Then
            Return ETypeCompatibility.NotFound
        Else
            Return ETypeCompatibility.NotFound_NameConflict
        End If
    End Function

    ''' <summary>
    ''' Drops all values by replacing the collection; the removed values keep their m_etdParent
    ''' link.
    ''' </summary>
    Public Sub ClearVals()
        'untested
        m_zValsByVal = New Collection
    End Sub

    ''' <summary>
    ''' After the base data come the 1111 marker, the name, the count, and then each value in
    ''' CEnumVal.WriteToBw layout. ReadFromBr_io reads in the same order and checks the same 1111
    ''' through CheckInt_io, so the two must change together; CEnumTypeDefId writes its uid after
    ''' all of this.
    ''' </summary>
    Friend Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(1111)
        bw.Write(m_sName)

        Dim i As Integer
        i = Me.m_zValsByVal.Count
        bw.Write(i)
        For Each Val As CEnumVal In m_zValsByVal
            Val.WriteToBw(bw)
        Next
    End Sub

    ''' <summary>
    ''' Values are cleared before reading so earlier ones cannot clash. Each value gets its owner
    ''' before AddVal, which asserts unique numbers and names.
    ''' </summary>
    Protected Overrides Sub ReadFromBr_io(ByVal br As BinaryReader)
        MyBase.ReadFromBr_io(br)
        CheckInt_io(br, 1111)
        m_sName = br.ReadString()
        Me.ClearVals()
        Dim iTotal As Integer = br.ReadInt32()
        Dim i As Integer
        For i = 1 To iTotal
            Dim Val As CEnumVal = New CEnumVal(br)
            Val.m_etdParent = Me
            AddVal(Val)
        Next

    End Sub

    ''' <summary>
    ''' This reads the enumtypedef in the version used for io.
    ''' </summary>
    ''' <param name="br"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal br As BinaryReader)
        ReadFromBr_io(br)
    End Sub


    ''' <summary>
    ''' A linear scan comparing lowercased names, so "RED" and "red" both find Red; the cost grows
    ''' with the number of values.
    ''' </summary>
    Friend Default ReadOnly Property p_Val(ByVal sVal As String) As CEnumVal
        Get
            'Get Val
            For Each Val As CEnumVal In m_zValsByVal
                If Val.m_sName.ToLower = sVal.ToLower Then
                    Return Val
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A direct key lookup; Contains is checked first, so a missing number returns Nothing instead
    ''' of making the Collection raise an error.
    ''' </summary>
    Friend Default ReadOnly Property p_Val(ByVal iVal As Integer) As CEnumVal
        Get
            If m_zValsByVal.Contains(iVal.ToString) Then
                Return m_zValsByVal(iVal.ToString)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub New(ByVal sName As String)
        Me.m_sName = sName
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the base data through the base copy constructor, then builds new values owned by this
    ''' type that keep their source in m_Original. The numbers are kept, so the keys match the
    ''' source's keys.
    ''' </summary>
    Public Sub New(ByVal EnumTypeDef As CEnumTypeDef)
        MyBase.new(EnumTypeDef)
        m_sName = EnumTypeDef.m_sName
        Dim Val, ValNew As CEnumVal
        For Each Val In EnumTypeDef.m_zValsByVal
            ValNew = New CEnumVal()
            ValNew.m_iVAl = Val.m_iVAl
            ValNew.m_sName = Val.m_sName
            ValNew.m_sHint = Val.m_sHint
            ValNew.m_nStandin = Val.m_nStandin
            ValNew.m_etdParent = Me
            ValNew.m_Original = Val
            AddVal(ValNew)
        Next
    End Sub

#Region "Vals"

    'list
    Friend ReadOnly Property p_zVals() As Collection
        Get
            ' Builds a new collection keyed by name on each call. The CEnumVal objects are shared
            ' with this type, so editing an item edits the type, but adding or removing items does
            ' not; Collection keys ignore case, which fits names that are unique ignoring case.
            Dim zList As New Collection
            For Each Val As CEnumVal In m_zValsByVal
                zList.Add(Val, Val.m_sName)
            Next

            Return zList
        End Get
    End Property


    Friend ReadOnly Property p_sEnum(ByVal i As Integer) As String

        Get
            ' An unknown number gives "---" rather than Nothing; for example, p_sEnum(5) returns
            ' "---" when there is no value 5.
            Dim s As String = i.ToString.Trim
            If m_zValsByVal.Contains(s) Then
                Return CType(m_zValsByVal(s), CEnumVal).m_sName
            Else
                Return "---"
            End If
        End Get
    End Property

    Friend Function IsValidValue(ByVal sVal As String) As Boolean
        'Get Val
        Return Not Me(sVal) Is Nothing
    End Function

    ''' <summary>
    ''' A missing key makes the Collection throw, and the catch turns that into Nothing.
    ''' </summary>
    Friend Function GetValue(ByVal iVal As Integer, Optional ByVal vvt As EValidValueType = EValidValueType.AliveOnly) As CEnumVal
        Try
            Return CType(m_zValsByVal(iVal.ToString), CEnumVal)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Friend Function IsValidValue(ByVal iVal As Integer, Optional ByVal vvt As EValidValueType = EValidValueType.AliveOnly) As Boolean
        Return GetValue(iVal, vvt) IsNot Nothing
    End Function

    ''' <summary>
    ''' An unknown name gives 0, the same result as a real value of 0; IsValidValue(name) tells the
    ''' two cases apart.
    ''' </summary>
    Public ReadOnly Property p_iVal(ByVal sVal As String) As Integer
        'get
        Get
            Dim Value As CEnumVal = Me(sVal)
            If Value Is Nothing Then
                Return 0
            Else
                Return Value.m_iVAl
            End If
        End Get

    End Property


    ''' <summary>
    ''' The insert that every add path uses. It asserts that the number and the name (ignoring case)
    ''' are new, claims ownership, and then keys the value by its number; Collection.Add would also
    ''' raise an error on a duplicate key.
    ''' </summary>
    Private Overloads Sub AddVal(ByVal v As CEnumVal)
        gAssert(Not IsValAlreadyUsed(v.m_iVAl), "")
        gAssert(Me(v.m_sName) Is Nothing, "")

        v.m_etdParent = Me
        m_zValsByVal.Add(v, v.m_iVAl.ToString)
    End Sub


    ''' <summary>
    ''' Only the name changes; the key is the number, so the collection needs no re-keying.
    ''' </summary>
    Friend Sub ChangeValueName(ByVal v As CEnumVal, ByVal sNameNew As String)
        v.m_sName = sNameNew
    End Sub


    Private Function IsValAlreadyUsed(ByVal iVal As Integer) As Boolean
        For Each Val As CEnumVal In m_zValsByVal
            If Val.m_iVAl = iVal Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keeps drawing from MakePositiveUid32 until it gets an unused number; each check scans every
    ''' value.
    ''' </summary>
    Private Function GetNewRandomEnumVal() As Integer
        While True
            Dim i As Integer
            i = MakePositiveUid32()
            If Not IsValAlreadyUsed(i) Then Return i
        End While
    End Function

    ''' <summary>
    ''' Adds made by name alone get a random unused number, so callers do not manage the numbers.
    ''' </summary>
    Friend Overridable Overloads Function AddVal(ByVal sVal As String, _
      Optional ByVal sHint As String = "") As CEnumVal

        Return AddVal(sVal, GetNewRandomEnumVal(), sHint)
    End Function
    ''' <summary>
    ''' Copying lets the source keep its owner while the copy joins this type.
    ''' </summary>
    Friend Overridable Overloads Function AddCopyVal(ByVal ev As CEnumVal) As CEnumVal
        Dim evNew As CEnumVal = New CEnumVal(ev)
        AddVal(evNew)
        Return evNew
    End Function

    Friend Overridable Overloads Function AddVal(ByVal sVal As String, _
      ByVal iVal As Integer, _
      Optional ByVal sHint As String = "") As CEnumVal
        Dim Val As CEnumVal = New CEnumVal()
        Val.m_sName = sVal
        Val.m_iVAl = iVal
        Val.m_sHint = sHint
        AddVal(Val)
        Return Val
    End Function

    ''' <summary>
    ''' Finds the value by name ignoring case and removes it by its number key; a missing name does
    ''' nothing, and the removed value keeps its m_etdParent.
    ''' </summary>
    Friend Overridable Sub RemoveVal(ByVal sVal As String)
        Dim v As CEnumVal = Me(sVal)
        If Not v Is Nothing Then
            Me.m_zValsByVal.Remove(v.m_iVAl.ToString)
        End If
    End Sub

    Friend Overrides Sub OnTagsDirty()

    End Sub

#End Region

End Class
''' <summary>
''' An enumeration type that also carries a 64-bit uid, which is stored after the base data in
''' binary form and carried over by the copy constructor and by Reload.
''' </summary>
Public Class CEnumTypeDefId

    Inherits CEnumTypeDef

    ''' <summary>
    ''' Stays 0 unless a constructor, Reload or a read sets it.
    ''' </summary>
    Friend m_uid As Int64 = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal sName As String)
        MyBase.New(sName)
    End Sub

    Public Sub New(ByVal EnumTypeDefId As CEnumTypeDefId)
        MyBase.new(EnumTypeDefId)
        Me.m_uid = EnumTypeDefId.m_uid
    End Sub

    ''' <summary>
    ''' Sets the uid first, then lets the base Reload copy the name, the deleted flag and the
    ''' values.
    ''' </summary>
    Friend Overloads Sub Reload(ByVal EnumTypeDefId As CEnumTypeDefId)
        m_uid = EnumTypeDefId.m_uid
        MyBase.Reload(EnumTypeDefId)
    End Sub

    ''' <summary>
    ''' The base reads everything first, so the uid is the last field in the stream, matching
    ''' WriteToBw_io.
    ''' </summary>
    Protected Overrides Sub ReadFromBr_io(ByVal br As BinaryReader)
        MyBase.ReadFromBr_io(br)
        m_uid = br.ReadInt64()
    End Sub


    Friend Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_uid)
    End Sub

    ''' <summary>
    ''' Does not chain to MyBase.New(sName); it sets m_sName directly after the implicit
    ''' parameterless base construction and starts with no values.
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal uid As Int64) 'id is not needed
        m_sName = sName
        m_uid = uid

    End Sub


End Class

End Namespace
