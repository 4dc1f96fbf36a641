' Reads a resource stream into bytes.
Namespace VelriVan
Partial Friend Class ResourceLoader
    Friend Shared Function StreamToBytes(ByVal pStream As IO.Stream) As Byte()
        If pStream Is Nothing Then Return Nothing
        Dim pMem As New IO.MemoryStream
        pStream.CopyTo(pMem)
        Return pMem.ToArray()
    End Function
End Class
End Namespace
