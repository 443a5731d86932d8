' Named deflate strategies with their fixed integer codes.
Namespace ICSharpCode.SharpZipLib.Zip.Compression
    Public Enum DeflateStrategy As Integer
        [Default] = 0
        Filtered = 1
        HuffmanOnly = 2
    End Enum
End Namespace
