' Zip compression method codes: 0 stores data uncompressed, 8 marks deflate.
Namespace ICSharpCode.SharpZipLib.Zip
    Public Enum CompressionMethod As Integer
        Stored = 0
        Deflated = 8
    End Enum
End Namespace
