' Loads dependent DLLs that are shipped inside this executable as manifest resources. At startup a
' resolver is attached to the domain's AssemblyResolve event. When the runtime cannot find an
' assembly, the resolver looks for a resource named after it and loads that resource from raw
' bytes.
Imports System.IO
Imports System.Reflection

Namespace My

    Partial Friend Class MyApplication

        Private Function EmbeddedDLLResolver(sender As Object, args As ResolveEventArgs) As Assembly
            Dim dllName As String = New AssemblyName(args.Name).Name & ".dll"
            Dim result As Assembly
            Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
            ' The first resource whose name ends with that file name wins, so "App.Libs.Foo.dll"
            ' would match.
            Dim resourceName As String = executingAssembly.GetManifestResourceNames().FirstOrDefault(Function(name) name.EndsWith(dllName))
            If String.IsNullOrEmpty(resourceName) Then
                ' Returning Nothing lets the load fail as it would without this handler.
                result = Nothing
            Else
                Using resourceStream As Stream = executingAssembly.GetManifestResourceStream(resourceName)
                    Dim data(CInt(resourceStream.Length - 1)) As Byte
                    resourceStream.Read(data, 0, data.Length)
                    result = Assembly.Load(data)
                End Using
            End If
            Return result
        End Function

        Private Sub AppStartup(sender As Object, e As EventArgs) Handles Me.Startup
            ' An assembly is resolved through the embedded resources only if this handler is
            ' attached before that assembly is first requested.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf EmbeddedDLLResolver
        End Sub

    End Class

End Namespace
