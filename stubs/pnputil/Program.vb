' Stand-in for Windows' pnputil.exe where Windows is absent. The driver store is the folder named by
' the environment variable PNPUTIL_DRIVER_STORE; each folder under it that holds an .inf file is a
' driver package. Only /enum-drivers and /export-driver * <folder> are understood.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 1 AndAlso args(0).Equals("/enum-drivers", StringComparison.OrdinalIgnoreCase) Then
            For Each inf In Infs()
                Console.WriteLine("Nombre publicado:  " & Path.GetFileName(inf))
                Console.WriteLine("Paquete:           " & Path.GetDirectoryName(inf))
                Console.WriteLine()
            Next
            Return 0
        End If
        If args.Length = 3 AndAlso args(0).Equals("/export-driver", StringComparison.OrdinalIgnoreCase) AndAlso args(1) = "*" Then
            Dim packages = Infs().Select(Function(inf) Path.GetDirectoryName(inf)).Distinct().ToList()
            For Each package In packages
                Dim target As String = Path.Combine(args(2), Path.GetFileName(package))
                CopyFolder(package, target)
                Console.WriteLine("Exportando paquete de controlador: " & Path.GetFileName(package) & " -> " & target)
            Next
            Console.WriteLine("Paquetes de controladores exportados: " & packages.Count)
            Return 0
        End If
        Console.WriteLine("El comando '" & String.Join(" ", args) & "' no es reconocido.")
        Return 1
    End Function

    ''' <summary>The .inf files under the store, in name order; none, said on the console, when no store is set.</summary>
    Private Function Infs() As List(Of String)
        Dim store As String = Environment.GetEnvironmentVariable("PNPUTIL_DRIVER_STORE")
        If String.IsNullOrEmpty(store) OrElse Not Directory.Exists(store) Then
            Console.WriteLine("No hay almacén de controladores: PNPUTIL_DRIVER_STORE no apunta a una carpeta.")
            Return New List(Of String)
        End If
        Dim result = Directory.GetFiles(store, "*.inf", SearchOption.AllDirectories).ToList()
        result.Sort(StringComparer.Ordinal)
        Return result
    End Function

    Private Sub CopyFolder(source As String, dest As String)
        Directory.CreateDirectory(dest)
        For Each f In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(dest, Path.GetFileName(f)), True)
        Next
        For Each d In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(dest, Path.GetFileName(d)))
        Next
    End Sub

End Module
