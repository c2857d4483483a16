Imports System.IO

Namespace general

    ''' <summary>
    ''' A seekable writer over a FileStream that can be closed either ignoring every failure or
    ''' reporting disk errors as corruption.
    ''' </summary>
    Friend Class CChangor_Seekable_Closeable
        Inherits CChangor_Seekable

        Public Sub New(ByVal s As FileStream)
            MyBase.New(s)
        End Sub

        Friend Sub SafeClose()
            Try
                ' Every exception is swallowed, so this can run during cleanup without replacing
                ' an earlier failure.
                SafeCloseFileStream(BaseStream)
            Catch ex As Exception
            End Try
        End Sub

        Friend Sub close_io()
            Try
                ' Only IOException becomes corruption. Other exceptions, such as
                ' ObjectDisposedException, pass through unchanged.
                BaseStream.Close()
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A reader that can move to an absolute byte offset from the start of the stream.
    ''' </summary>
    Friend Class CAccessor_Seekable
        Inherits CAccessor

        Friend Overridable Function Position() As Long
            Return m_Stream.Position
        End Function
        Friend Overridable Sub SeekTo_io(ByVal iPos As Long)
            Try
                m_Stream.Seek(iPos, SeekOrigin.Begin)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Public Sub New(ByVal s As System.IO.Stream)
            MyBase.New(s)
        End Sub
    End Class

    'DO NOT SHAVE THIS PRECIOUS, PRECIOUS CLASS
    Friend Class CChangor_Seekable
        Inherits CChangor

        Friend Overridable Function Position() As Long
            ' Reading BaseStream flushes the writer first, so the position counts every byte
            ' written so far.
            Return BaseStream.Position
        End Function
        ''' <summary>
        ''' The position is an absolute byte offset from the start of the stream.
        ''' </summary>
        Friend Overridable Sub SeekTo_io(ByVal iPos As Long)
            Try
                BaseStream.Seek(iPos, SeekOrigin.Begin)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Public Sub New(ByVal s As System.IO.Stream)
            MyBase.New(s)
        End Sub
    End Class

    ''' <summary>
    ''' Class changor tracks your position during writes when compiled with debug.  When running otherwise it is little more than a BinaryWriter hacked to output proper c# formates.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class CChangor
        Inherits BinaryWriter
        Private m_zBasePosition As New Collection
        Friend Sub SetRelativePositionBase(ByVal sBase As String)
            If m_zBasePosition.Contains(sBase) Then
                m_zBasePosition.Remove(sBase)
            End If
            ' Collection keys must be unique, so an existing base is removed first. Setting a name
            ' again moves it to the current position. Keys match regardless of case.
            m_zBasePosition.Add(BaseStream.Position, sBase)
        End Sub
        Friend Function GetBaseRelativePosition(ByVal sBase As String) As Long
            If m_zBasePosition.Contains(sBase) Then
                ' Example: base set at 100, current position 140, returns 40.
                Return BaseStream.Position - CLng(m_zBasePosition(sBase))
            Else
                gStop()
                ' For an unknown name the absolute position is returned.
                Return BaseStream.Position
            End If
        End Function
        ''' <summary>
        ''' Positions are consistently off by 1 byte.  Origin of offset undetermined.
        ''' </summary>
        ''' <remarks>This is the base of the problem.  You track your position using a variable, but you are less than thorough with your setting and reseting...  Remember if you did FILE.POSITION or positon check, you may not get what you expect...  A readbyte is two ops, not one.  A c# read may not always increment the position by the amount you expect including 0 
        '''   NEVER NEVER use a stream for input AND output or you HAVE to assume the output portion is problem initialized at position 0....  So it can be used as either an input OR an output!
        '''     You have to keep your hands off the streams until you figure out what each and everyone of the problems is and you are 100% sure that all your stream access is 100% in their control, and 100% appropriately hidden.
        '''       Every stream position needs to have a big annoying difference function...
        '''        </remarks>
        Public Sub SetShouldBeAt()
        End Sub
        ''' <summary>
        ''' m_bWritten turns true as soon as any write starts, even if that write then fails.
        ''' </summary>
        Friend m_bWritten As Boolean = False
        Friend m_ShouldBeAt As Long = 0
        Public Sub GassertShouldBeAt()
        End Sub

        Public Sub New(ByVal s As System.IO.Stream)
            MyBase.New(s)
        End Sub
        'Sometimes Stream operations may throw undocumented Size bassed IOExceptions.  Capture those and rethrow as CorruptedFileException.  However, other IOExceptions should be allowed to bubble up as system alteratons have probably been made.
        Friend Overloads Sub Write_io(ByVal value As DateTime)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                ' A date is stored as the 8-byte Int64 from ToBinary. Read_io(Date) restores it
                ' with Date.FromBinary, keeping its Kind.
                MyBase.Write(value.ToBinary)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Friend Sub WriteBufferWithMeta_io(ByVal buffer() As Byte)
            m_bWritten = True
            ' The layout is a 4-byte length followed by the bytes, which ReadBufferWithMeta_io
            ' reads back. A Nothing buffer throws here before anything is written.
            Write_io(buffer.Length)
            Write_io(buffer)
        End Sub

        Friend Overloads Sub Write_io(ByVal value() As Byte, ByVal iStartOffset As Integer, ByVal iLen As Integer)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value, iStartOffset, iLen)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value() As Byte, ByVal iLen As Integer)
            m_bWritten = True
            GassertShouldBeAt()
            Write_io(value, 0, iLen)
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value() As Byte)
            m_bWritten = True
            GassertShouldBeAt()
            Write_io(value, value.Length)
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value As Double)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value As Long)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value As Integer)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value As Boolean)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Friend Overloads Sub Write_io(ByVal value As Short)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub

        Friend Overloads Sub Write_io(ByVal value As Byte)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub

        Friend Overloads Sub Write_io(ByVal value As Char)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub

        Friend Overloads Sub Write_io(ByVal value As String)
            m_bWritten = True
            GassertShouldBeAt()
            Try
                MyBase.Write(value)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
            SetShouldBeAt()
        End Sub
        Public Overrides Function Seek(ByVal offset As Integer, ByVal origin As System.IO.SeekOrigin) As Long
            ' BinaryWriter.Seek takes an Integer offset, so it only reaches about 2 GB either way
            ' from the origin. SeekTo_io takes a Long.
            Dim i As Long = MyBase.Seek(offset, origin)
            SetShouldBeAt()
            Return i
        End Function

        ''' <summary>
        ''' BinaryWriter has no DateTime overload, so this one is added rather than overridden and
        ''' is reachable only through CChangor.
        ''' </summary>
        Friend Overloads Sub Write(ByVal value As DateTime)
            Write_io(value)
        End Sub
        ''' <summary>
        ''' Every Write override routes through Write_io, so plain BinaryWriter calls get the same
        ''' corruption mapping.
        ''' </summary>
        Public Overloads Overrides Sub Write(ByVal value() As Byte, ByVal iStartOffset As Integer, ByVal iLen As Integer)
            Write_io(value, iStartOffset, iLen)
        End Sub
        ''' <summary>
        ''' Writes the first iLen bytes of value.
        ''' </summary>
        Public Overloads Sub Write(ByVal value() As Byte, ByVal iLen As Integer)
            Write_io(value, iLen)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value() As Byte)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Double)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Long)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Integer)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Boolean)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Short)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Byte)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As Char)
            Write_io(value)
        End Sub
        Public Overloads Overrides Sub Write(ByVal value As String)
            Write_io(value)
        End Sub
    End Class

    Friend Class CAccessor
        Protected m_Stream As System.IO.Stream
        Friend m_BinaryReader As System.IO.BinaryReader

        Friend Sub Read_io(ByRef floatRet As Double)
            Try
                ' EndOfStreamException derives from IOException, so reading past the end is
                ' reported as corruption like any other disk error.
                floatRet = m_BinaryReader.ReadDouble()
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef charRet As Char)
            Try
                charRet = m_BinaryReader.ReadChar
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef byteRet As Byte)
            Try
                byteRet = m_BinaryReader.ReadByte
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef i16Ret As Int16)
            Try
                i16Ret = m_BinaryReader.ReadInt16
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef i32Ret As Int32)
            Try
                i32Ret = m_BinaryReader.ReadInt32
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef bRet As Boolean)
            Try
                bRet = m_BinaryReader.ReadBoolean
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef i64Ret As Int64)
            Try
                i64Ret = m_BinaryReader.ReadInt64
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef sRet As String)
            Try
                sRet = m_BinaryReader.ReadString
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef ab() As Byte, ByVal iStart As Integer, ByVal iLen As Integer)
            Try
                Dim iDone As Integer = 0
                Do While iDone < iLen
                    Dim iRead As Integer = m_BinaryReader.Read(ab, iStart + iDone, iLen - iDone)
                    If iRead <= 0 Then Throw New EndOfStreamException()
                    iDone += iRead
                Loop
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub ReadBufferWithMeta_io(ByRef ab() As Byte)
            Try
                Dim iLen As Integer = m_BinaryReader.ReadInt32()
                ' A negative length leaves ab as the caller passed it, which may be
                ' Nothing. Fewer than iLen bytes, when the stream ends first, is reported as corruption.
                If iLen >= 0 Then
                    ab = m_BinaryReader.ReadBytes(iLen)
                    If ab.Length < iLen Then Throw New EndOfStreamException()
                End If
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub
        Friend Sub Read_io(ByRef d8 As Date)
            Try
                Dim i As Long = m_BinaryReader.ReadInt64
                d8 = Date.FromBinary(i)
            Catch ex As IOException
                RethrowExeptionAsCorruption_io(ex)
            End Try
        End Sub

        Private m_iResorePoint As Long = 0
        Public Sub SetRestorePoint()
            ' The offset is measured from the start of the stream. If it was never set,
            ' ResetToRestorePoint returns to offset 0.
            m_iResorePoint = m_Stream.Position
        End Sub
        Public Sub ResetToRestorePoint()
            ' The reader wraps m_Stream, so seeking its base stream moves the same position
            ' recorded above.
            m_BinaryReader.BaseStream.Seek(m_iResorePoint, SeekOrigin.Begin)
        End Sub


        Public Sub New(ByVal s As System.IO.Stream)
            MyBase.new()
            m_Stream = s
            ' Reader and stream share one position, so every read here advances m_Stream.Position.
            m_BinaryReader = New BinaryReader(s)
        End Sub
    End Class


End Namespace
