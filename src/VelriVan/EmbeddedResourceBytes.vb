Namespace VelriVan
Friend Class EmbeddedResourceBytes
   Friend Shared ReadOnly ResourceBytes() As Byte

   Shared Sub New()
      If ResourceBytes Is Nothing Then
         Dim CurrentAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
         Dim StreamObject As System.IO.Stream = CurrentAssembly.GetManifestResourceStream(CurrentAssembly.GetName().Name + CurrentAssembly.GetName().Name)
         ResourceBytes = ResourceLoader.StreamToBytes(StreamObject)
      End If
   End Sub
End Class
End Namespace
