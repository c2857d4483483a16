Namespace Element
    ''' <summary>
    ''' CManDesc describes a managed field's X and Y feeders and its X and Y reference fields as
    ''' marker strings, along with the sparse, managed and absolute-feeder flags. MakeManDescFromFd
    ''' builds one from a CFieldDef and IsSameAs compares two of them.
    ''' </summary>
    Friend Class CManDesc
        Friend m_bFeederXAbs As Boolean = False
        Friend m_bFeederYAbs As Boolean = False
        Friend m_bManaged As Boolean = False
        Friend m_sTableX As String = ""
        Friend m_sTableY As String = ""
        Friend m_sRefX As String = ""
        Friend m_sRefY As String = ""
        ''' <summary>
        ''' Unlike the other fields, m_bSparse has no initializer, but it still starts as False, the
        ''' Boolean default.
        ''' </summary>
        Friend m_bSparse As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new instance in which each of the four markers has been passed through
        ''' modElement.MarkerToName, with the flags copied unchanged; the current instance is left
        ''' as it is. Note that the arguments go to Init in the order table X, ref X, table Y, ref
        ''' Y.
        ''' </summary>
        Public Function MakeNamedVersion() As CManDesc
            Dim md As New CManDesc()
            md.Init(m_bManaged, modElement.MarkerToName(m_sTableX), modElement.MarkerToName(m_sRefX), modElement.MarkerToName(m_sTableY), modElement.MarkerToName(m_sRefY), m_bSparse, m_bFeederXAbs, m_bFeederYAbs)
            Return md
        End Function

        ''' <summary>
        ''' Overwrites every field. The parameter order (TableX, RefX, TableY, RefY) differs from
        ''' the order in which the fields are declared, so each reference argument must follow its
        ''' own table argument.
        ''' </summary>
        Public Sub Init(ByVal bManaged As Boolean, ByVal sTableX As String, ByVal sRefX As String, ByVal sTableY As String, ByVal sRefy As String, ByVal bSparse As Boolean, ByVal bFeederXAbs As Boolean, ByVal bFeederYAbs As Boolean)
            m_bManaged = bManaged
            m_sTableX = sTableX
            m_sTableY = sTableY
            m_sRefX = sRefX
            m_sRefY = sRefy
            m_bSparse = bSparse
            m_bFeederXAbs = bFeederXAbs
            m_bFeederYAbs = bFeederYAbs
        End Sub

        Public Sub New(ByVal bManaged As Boolean, ByVal sTableX As String, ByVal sRefX As String, ByVal sTableY As String, ByVal sRefy As String, ByVal bSparse As Boolean, ByVal bFeederXAbs As Boolean, ByVal bFeederYAbs As Boolean)
            Init(bManaged, sTableX, sRefX, sTableY, sRefy, bSparse, bFeederXAbs, bFeederYAbs)
        End Sub

        ''' <summary>
        ''' Looks up the field definition with id fid on the given element type and returns its
        ''' marker, or an empty string when that type has no such field.
        ''' </summary>
        Public Shared Function GetMarker(ByVal et As CElementType, ByVal fid As Integer) As String
            Dim fd As CFieldDef = et.p_FieldDef(fid)
            If fd IsNot Nothing Then
                Return fd.p_sMarker
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Returns Nothing unless fd, its database and the user-object-root type all exist, fd has
        ''' both a parent type and a reference type, and fd.p_bIsManaged is true. For each axis with
        ''' a nonzero feeder id, the table marker comes from the root type when that axis is
        ''' absolute and from the parent type otherwise, while the ref marker always comes from the
        ''' reference type. Example: m_fidFeederX=5, m_bFeederXAbs=False and m_fidRefX=7 give
        ''' m_sTableX = the marker of field 5 on the parent type and m_sRefX = the marker of field 7
        ''' on the reference type.
        ''' </summary>
        Public Shared Function MakeManDescFromFd(ByVal fd As CFieldDef) As CManDesc
            Dim etRoot As CElementType = Nothing
            If fd IsNot Nothing AndAlso fd.p_db IsNot Nothing Then
                etRoot = fd.p_db.m_DataDictionary.GetElementType(IXTETO.Store.modNodes.k_uidEt_UserObjectRoot)
            End If
            Dim md As CManDesc = Nothing
            If etRoot IsNot Nothing Then
                Dim etParent As CElementType = fd.p_etParent
                Dim etRef As CElementType = fd.p_etRefType
                If Not (etParent Is Nothing) And Not (etRef Is Nothing) And fd.p_bIsManaged Then
                    md = New CManDesc()
                    Dim mp As CManDef = fd.m_fielddesc.m_ManProp
                    If mp.m_fidFeederX <> 0 Then
                        If mp.m_bFeederXAbs Then
                            md.m_sTableX = GetMarker(etRoot, mp.m_fidFeederX)
                        Else
                            md.m_sTableX = GetMarker(etParent, mp.m_fidFeederX)
                        End If
                        md.m_sRefX = GetMarker(etRef, mp.m_fidRefX)
                    End If
                    ' When an axis has feeder id 0, both of its strings stay empty, even if its
                    ' ref id is set.
                    If mp.m_fidFeederY <> 0 Then
                        If mp.m_bFeederYAbs Then
                            md.m_sTableY = GetMarker(etRoot, mp.m_fidFeederY)
                        Else
                            md.m_sTableY = GetMarker(etParent, mp.m_fidFeederY)
                        End If
                        md.m_sRefY = GetMarker(etRef, mp.m_fidRefY)
                    End If
                    ' The flags are copied from the CManDef whichever axes are set, so m_bManaged
                    ' reflects the definition, not fd.p_bIsManaged.
                    md.m_bSparse = mp.m_bSparse
                    md.m_bManaged = mp.m_bManaged
                    md.m_bFeederXAbs = mp.m_bFeederXAbs
                    md.m_bFeederYAbs = mp.m_bFeederYAbs
                End If
            End If
            Return md
        End Function

        ''' <summary>
        ''' Returns False for Nothing. Otherwise every flag must be equal and all four markers must
        ''' match through modElement.CompareMarkersAsLowerCaseNames rather than through plain string
        ''' equality.
        ''' </summary>
        Public Function IsSameAs(ByVal md As CManDesc) As Boolean
            If md Is Nothing Then
                Return False
            End If
            If md.m_bSparse <> m_bSparse Then
                Return False
            End If
            If md.m_bManaged <> m_bManaged Then
                Return False
            End If
            If Not modElement.CompareMarkersAsLowerCaseNames(md.m_sRefX, m_sRefX) Then
                Return False
            End If
            If Not modElement.CompareMarkersAsLowerCaseNames(md.m_sRefY, m_sRefY) Then
                Return False
            End If
            If Not modElement.CompareMarkersAsLowerCaseNames(md.m_sTableX, m_sTableX) Then
                Return False
            End If
            If Not modElement.CompareMarkersAsLowerCaseNames(md.m_sTableY, m_sTableY) Then
                Return False
            End If
            If md.m_bFeederXAbs <> m_bFeederXAbs Then
                Return False
            End If
            If md.m_bFeederYAbs <> m_bFeederYAbs Then
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' CManDef holds the same settings as CManDesc but as field ids. It is the form kept in a field
    ''' description's m_ManProp and the form written to binary streams.
    ''' </summary>
    Friend Class CManDef
        Friend m_bFeederXAbs As Boolean = False
        Friend m_fidRefX As Integer = 0
        Friend m_fidFeederX As Integer = 0
        Friend m_bFeederYAbs As Boolean = False
        Friend m_fidRefY As Integer = 0
        Friend m_fidFeederY As Integer = 0
        Friend m_bSparse As Boolean = False
        Friend m_bManaged As Boolean = False

        ''' <summary>
        ''' Resets every field to the value its initializer gives.
        ''' </summary>
        Public Sub Clear()
            m_bFeederXAbs = False
            m_bFeederYAbs = False
            m_fidRefX = 0
            m_fidFeederX = 0
            m_fidRefY = 0
            m_fidFeederY = 0
            m_bSparse = False
            m_bManaged = False
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal mp As CManDef)
            Init(mp)
        End Sub

        ''' <summary>
        ''' Makes a field-by-field copy through Init; all eight fields are value types, so the copy
        ''' and the original change independently.
        ''' </summary>
        Public Function Clone() As CManDef
            Return New CManDef(Me)
        End Function

        Public Sub Init(ByVal mp As CManDef)
            m_fidRefX = mp.m_fidRefX
            m_fidFeederX = mp.m_fidFeederX
            m_fidRefY = mp.m_fidRefY
            m_fidFeederY = mp.m_fidFeederY
            m_bSparse = mp.m_bSparse
            m_bManaged = mp.m_bManaged
            m_bFeederXAbs = mp.m_bFeederXAbs
            m_bFeederYAbs = mp.m_bFeederYAbs
        End Sub

        ''' <summary>
        ''' Returns True as soon as any of the eight fields differs from mp, and False only when all
        ''' of them are equal; mp must not be Nothing.
        ''' </summary>
        Public Function IstDifferent(ByVal mp As CManDef) As Boolean
            If m_bManaged <> mp.m_bManaged Then
                Return True
            End If
            If m_fidRefX <> mp.m_fidRefX Then
                Return True
            End If
            If m_fidFeederX <> mp.m_fidFeederX Then
                Return True
            End If
            If m_fidRefY <> mp.m_fidRefY Then
                Return True
            End If
            If m_fidFeederY <> mp.m_fidFeederY Then
                Return True
            End If
            If m_bSparse <> mp.m_bSparse Then
                Return True
            End If
            If m_bFeederXAbs <> mp.m_bFeederXAbs Then
                Return True
            End If
            If m_bFeederYAbs <> mp.m_bFeederYAbs Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Writes the marker -3, a version integer, four Int32 ids and four Booleans. ReadFromBr_io
        ''' must read them back in exactly this order and must recognise exactly this version value.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
            bw.Write(-3)
            bw.Write(12880001)
            bw.Write(m_fidRefX)
            bw.Write(m_fidFeederX)
            bw.Write(m_fidRefY)
            bw.Write(m_fidFeederY)
            bw.Write(m_bSparse)
            bw.Write(m_bManaged)
            bw.Write(m_bFeederXAbs)
            bw.Write(m_bFeederYAbs)
        End Sub

        ''' <summary>
        ''' Accepts two layouts. If the first Int32 is -3, a version follows; only the value that
        ''' WriteToBw_io writes is accepted, and any other value raises IOException. Otherwise the
        ''' first Int32 is itself m_fidRefX in an older layout that has four ids but only two
        ''' Booleans, and both absolute-feeder flags keep their current values. Returns the version
        ''' read, or 0 for the older layout.
        ''' </summary>
        Public Function ReadFromBr_io(ByVal br As System.IO.BinaryReader) As Integer
            Dim iFirst As Integer = br.ReadInt32()
            Dim iVersion As Integer = 0
            If iFirst = -3 Then
                iVersion = br.ReadInt32()
                Select Case iVersion
                    Case 12880001
                        m_fidRefX = br.ReadInt32()
                        m_fidFeederX = br.ReadInt32()
                        m_fidRefY = br.ReadInt32()
                        m_fidFeederY = br.ReadInt32()
                        m_bSparse = br.ReadBoolean()
                        m_bManaged = br.ReadBoolean()
                        m_bFeederXAbs = br.ReadBoolean()
                        m_bFeederYAbs = br.ReadBoolean()
                    Case Else
                        Throw New System.IO.IOException("Corruption in stream at CManDef")
                End Select
            Else
                m_fidRefX = iFirst
                m_fidFeederX = br.ReadInt32()
                m_fidRefY = br.ReadInt32()
                m_fidFeederY = br.ReadInt32()
                m_bSparse = br.ReadBoolean()
                m_bManaged = br.ReadBoolean()
            End If
            Return iVersion
        End Function
    End Class
End Namespace
