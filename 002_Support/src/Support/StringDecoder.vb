' Loads a table of length-prefixed UTF-16 strings once from a manifest resource, decoded through
' ResourceDecoder.DecodeResource, and serves strings from it by byte offset.
Namespace Support
Friend Class StringDecoder
    Friend Shared ReadOnly StringTable() As Byte

    Shared Sub New()
        If StringDecoder.StringTable Is Nothing Then
            Dim nameString As String = "TVQ0QnJpZGdlYnlaYWdUcmFkZXJPTVNNVDRCcmlkZ2VieVphZ1RyYWRlck9NUw=="
            Dim stringBytes As Byte() = System.Convert.FromBase64String(nameString)
            nameString = System.Text.Encoding.UTF8.GetString(stringBytes, 0, stringBytes.Length)
            Dim s As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(nameString)
            StringDecoder.StringTable = ResourceDecoder.DecodeResource(s)
        End If
    End Sub

    ''' <summary>
    ''' The length prefix takes 1 byte when the top bit is clear, 2 bytes when the top bits are 10
    ''' and 4 bytes when they are 11, with marker bits masked off; e.g. 0x81 0x02 gives (1 &lt;&lt;
    ''' 8) Or 2 = 258. The length counts bytes, so 258 bytes decode to 129 characters.
    ''' </summary>
    Friend Shared Function GetString(ByVal offset As Int32) As String
        Dim length As Int32 = 0
        If (StringTable(offset) And 128) = 0 Then
            length = StringDecoder.StringTable(offset)
            offset += 1
        Else
            If (StringTable(offset) And 64) = 0 Then
                length = (StringTable(offset) And Not 128) << 8
                length = length Or StringTable(offset + 1)
                offset += 2
            Else
                length = (StringTable(offset) And Not 192) << 24
                length = length Or CInt(StringTable(offset + 1)) << 16
                length = length Or CInt(StringTable(offset + 2)) << 8
                length = length Or StringTable(offset + 3)
                offset += 4
            End If
        End If
        If length < 1 Then
            Return String.Empty
        End If
        Dim s As String = System.Text.Encoding.Unicode.GetString(StringTable, offset, length)
        Return String.Intern(s)
    End Function

End Class
End Namespace
