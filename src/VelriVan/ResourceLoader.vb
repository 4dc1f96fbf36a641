Namespace VelriVan
Partial Friend Class ResourceLoader
End Class
End Namespace
