Imports System
Imports System.Reflection
Imports System.IO

Namespace VelriVan
Friend Class EmbeddedAssemblyLoader

    Private Shared ReadOnly LoadedAssembly As Reflection.Assembly

    Shared Sub New()
        '   load the embedded assembly from a memory stream

        Dim pAssembly As Reflection.Assembly = LoadedAssembly

        If pAssembly IsNot Nothing Then
            Return
        End If

        Dim ExecutingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim AppName As String = ExecutingAssembly.GetName().Name
        ' Only a resource named exactly like the executing assembly is loaded; with no match
        ' LoadedAssembly stays Nothing.
        For Each AssmbName As String In ExecutingAssembly.GetManifestResourceNames()
            If AppName = AssmbName Then
                Dim StreamObject As System.IO.Stream = ExecutingAssembly.GetManifestResourceStream(AppName)

                Dim ByteBuffer() As Byte = ResourceLoader.StreamToBytes(StreamObject)

                ' Loaded from a byte array, so no file on disk is opened for this assembly.
                LoadedAssembly = Assembly.Load(ByteBuffer)
                Return
            End If
        Next AssmbName
    End Sub

End Class
End Namespace
