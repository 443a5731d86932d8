' Callback signature that receives a tar archive and a text progress message.
Namespace ICSharpCode.SharpZipLib.Tar
    Public Delegate Sub ProgressMessageHandler(ByVal archive As TarArchive, ByVal message As String)
End Namespace
