' Stand-in for the .NET Framework's installutil.exe, the host that runs DriverInstaller. Mono's
' own installutil gives installers an empty context (and Mono's InstallContext keeps the '/' in
' keys and lower-cases values), so /KEY=VALUE arguments never reach them; this one passes them
' as the Framework's does: mono installutil.exe [/u] [/KEY=VALUE ..] ASSEMBLY. It runs each RunInstaller(True) class of the assembly: Install then Commit (Rollback
' when Install throws), or Uninstall with /u.
Imports System.Collections
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection

Module InstallUtil
    Function Main(ByVal args As String()) As Integer
        Dim uninstall As Boolean = args.Any(Function(a) a.ToLowerInvariant() = "/u" OrElse a.ToLowerInvariant() = "/uninstall")
        Dim assemblyPath As String = args.LastOrDefault(Function(a) Not ((a.StartsWith("/") OrElse a.StartsWith("-")) AndAlso a.Contains("=")) AndAlso a.ToLowerInvariant() <> "/u" AndAlso a.ToLowerInvariant() <> "/uninstall")
        If assemblyPath Is Nothing Then
            Console.Error.WriteLine("usage: installutil [/u] [/KEY=VALUE ...] ASSEMBLY")
            Return 2
        End If
        Dim context As New InstallContext()
        For Each arg As String In args.Where(Function(a) (a.StartsWith("/") OrElse a.StartsWith("-")) AndAlso a.Contains("="))
            Dim split As Integer = arg.IndexOf("="c)
            context.Parameters(arg.Substring(1, split - 1)) = arg.Substring(split + 1)
        Next
        For Each t As Type In Assembly.LoadFrom(assemblyPath).GetTypes()
            Dim run As RunInstallerAttribute = CType(Attribute.GetCustomAttribute(t, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If Not t.IsSubclassOf(GetType(Installer)) OrElse run Is Nothing OrElse Not run.RunInstaller Then Continue For
            Dim installer As Installer = CType(Activator.CreateInstance(t), Installer)
            installer.Context = context
            Dim state As New Hashtable
            Try
                If uninstall Then
                    installer.Uninstall(state)
                Else
                    Try
                        installer.Install(state)
                    Catch
                        installer.Rollback(state)
                        Throw
                    End Try
                    installer.Commit(state)
                End If
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Return 1
            End Try
        Next
        Return 0
    End Function
End Module
