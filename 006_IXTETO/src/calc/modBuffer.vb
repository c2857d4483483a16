Namespace calc
    ''' <summary>
    ''' Byte buffers as text, so serialized terms can be kept in string fields.
    ''' </summary>
    Friend Module modBuffer
        Friend Function gBufferToString(ByVal buf() As Byte) As String
            If buf Is Nothing Then Return ""
            Return System.Convert.ToBase64String(buf)
        End Function

        ''' <summary>
        ''' Nothing, "" or text that is not a buffer string gives Nothing.
        ''' </summary>
        Friend Function gStringToBuffer(ByVal s As String) As Byte()
            If s Is Nothing OrElse s = "" Then Return Nothing
            Try
                Return System.Convert.FromBase64String(s)
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function
    End Module
End Namespace
