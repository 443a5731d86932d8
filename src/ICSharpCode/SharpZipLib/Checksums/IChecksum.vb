' Contract for a running checksum: bytes are fed in through the Update overloads, Value reads the
' current result, and Reset starts over.
Namespace ICSharpCode.SharpZipLib.Checksums
    Public Interface IChecksum
        ReadOnly Property Value() As Long
        Sub Reset()
        Sub Update(ByVal bval As Integer)
        Sub Update(ByVal buffer As Byte())
        Sub Update(ByVal buf As Byte(), ByVal off As Integer, ByVal len As Integer)
    End Interface
End Namespace
