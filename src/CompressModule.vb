''' <summary>
''' GZip-compresses and decompresses whole byte arrays in memory. An empty array is passed through
''' unchanged in both directions rather than wrapped in a GZip header, so the pair round-trips empty
''' input.
''' </summary>
Public Module CompressModule

    Public Function CompressByte(ByVal Data As Byte()) As Byte()
        If Data.Length = 0 Then Return Data
        Using ms As New IO.MemoryStream
            Using gz As New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Compress)
                gz.Write(Data, 0, Data.Length)
            End Using
            ' The array is read only after the inner Using, because the GZip stream writes its
            ' last block and footer when it is disposed.
            Return ms.ToArray()
        End Using
    End Function

    Public Function DECompressByte(ByVal Data As Byte()) As Byte()
        If Data.Length = 0 Then Return Data
        Using gz As New IO.Compression.GZipStream(New IO.MemoryStream(Data), IO.Compression.CompressionMode.Decompress), ms As New IO.MemoryStream
            gz.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function
End Module
