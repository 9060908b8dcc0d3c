' Copies one stream into another in chunks until the source reports end of stream. Each chunk
' writes only the bytes actually read.
Imports System.IO

Namespace IO
Public Module StreamExtensions

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CopyTo(Source As Stream, Stream As Stream, BufferSize As Integer)
        ' BufferSize is the upper bound, so the buffer holds BufferSize + 1 bytes; the default
        ' 1024 gives 1025.
        Dim BUFFER(BufferSize) As Byte

        Dim BytesCount As Integer = Source.Read(BUFFER, 0, BUFFER.Length)
        Do While BytesCount > 0
            Stream.Write(BUFFER, 0, BytesCount)
            BytesCount = Source.Read(BUFFER, 0, BUFFER.Length)
        Loop
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CopyTo(Source As Stream, Stream As Stream)
        CopyTo(Source, Stream, 1024)
    End Sub

End Module
End Namespace
