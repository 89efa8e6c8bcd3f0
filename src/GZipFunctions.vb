Imports System.IO.Compression

Module GZipFunctions
    ''' <summary>
    ''' Reads the decompressed data in 8192-byte chunks into a MemoryStream until Read returns 0,
    ''' and decodes it as UTF-8 only at the end, so a multi-byte character split across two chunks
    ''' still decodes correctly. Closing the GZipStream also closes StreamGZ, since it is not opened
    ''' with leaveOpen.
    ''' </summary>
    Public Function DecompressGZStream2String(ByRef StreamGZ As IO.Stream) As String
        Dim DecompStream As New GZipStream(StreamGZ, CompressionMode.Decompress)
        Dim ReadLength As Integer
        ' VB array bounds are inclusive, so this holds 8193 bytes, of which reads use 8192.
        Dim Buffer(8192) As Byte
        Dim Result As New IO.MemoryStream
        ReadLength = DecompStream.Read(Buffer, 0, 8192)
        Do While ReadLength > 0
            Result.Write(Buffer, 0, ReadLength)
            ReadLength = DecompStream.Read(Buffer, 0, 8192)
        Loop
        DecompStream.Close()
        Return System.Text.Encoding.UTF8.GetString(Result.ToArray())
    End Function

    ''' <summary>
    ''' Unlike the GZip reader, each chunk is decoded as ASCII on its own, so any byte above 127
    ''' becomes "?"; the stream is left open for the caller.
    ''' </summary>
    Public Function Stream2String(ByVal AnyStream As IO.Stream) As String
        Dim ReadLength As Integer
        Dim Buffer(8192) As Byte
        Dim Result As String = ""
        ReadLength = AnyStream.Read(Buffer, 0, 8192)
        Do While ReadLength > 0
            Result += System.Text.Encoding.ASCII.GetString(Buffer, 0, ReadLength)
            ReadLength = AnyStream.Read(Buffer, 0, 8192)
        Loop
        Return Result
    End Function
End Module
