' Stand-in for JRO (Jet and Replication Objects), a Windows COM library that is not to be had here.
' Only the interop type that the program names, so that it compiles; the program creates the real
' object from its CLSID, which fails off Windows.
Namespace JRO
    <System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("9F63D980-FF25-11D1-BB6F-00C04FAE22DA")>
    Public Interface JetEngine
        Sub CompactDatabase(SourceConnection As String, Destconnection As String)
    End Interface
End Namespace
