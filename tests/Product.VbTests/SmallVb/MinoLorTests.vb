Imports System.IO
Imports Xunit

Namespace SmallVb

    ''' <summary>
    ''' MinoLor runs from a copy in an Updates folder, against a Mono registry in a temp folder and the stand-in
    ''' net / MsiExec commands of stubs/WindowsCommands, which record their calls.
    ''' </summary>
    Friend Class MinoLorRun
        Implements IDisposable

        Friend ReadOnly Root As String = NewTempDir()
        Friend ReadOnly Updates As String = Path.Combine(Root, "app", "Updates")

        Friend Sub New()
            Directory.CreateDirectory(Updates)
            For Each name In {"MinoLor.exe", "MinoLor.exe.config", "log4net.dll", "WindowsApi.dll"}
                File.Copy(Path.Combine(BinDir, name), Path.Combine(Updates, name))
            Next
            For Each service In {"CaldeNex", "TaltetraClientSVC", "AlroRia"}
                AddFile("windows/services/" & service)
            Next
        End Sub

        Friend Sub AddFile(relativePath As String)
            Dim file As String = Path.Combine(Root, relativePath)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "")
        End Sub

        ''' <summary>An uninstall entry in HKLM, written in the Mono registry's own file layout.</summary>
        Friend Sub AddUninstallEntry(keyPath As String, subKey As String, displayName As String, uninstallString As String)
            Dim dir As String = Path.Combine(Root, "registry", "LocalMachine", keyPath.ToLowerInvariant().Replace("\", "/"), subKey.ToLowerInvariant())
            Directory.CreateDirectory(dir)
            File.WriteAllText(Path.Combine(dir, "values.xml"),
                New XElement("values",
                    New XElement("value", New XAttribute("name", "DisplayName"), New XAttribute("type", "string"), displayName),
                    New XElement("value", New XAttribute("name", "UninstallString"), New XAttribute("type", "string"), uninstallString)).ToString())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(Root, True)
        End Sub

        Friend Function Run(args As String) As String()
            Dim env As New Dictionary(Of String, String) From {
                {"MONO_REGISTRY_PATH", Path.Combine(Root, "registry")},
                {"WINDOWS_STANDIN_DIR", Path.Combine(Root, "windows")},
                {"PATH", Path.Combine(RepoDir(), "stubs", "WindowsCommands") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")}}
            Assert.Equal(0, RunProgram(Path.Combine(Updates, "MinoLor.exe"), args, env, 60000))
            Return File.ReadAllLines(Path.Combine(Root, "windows", "calls.log"))
        End Function

    End Class

    Public Class MinoLorClientTests

        Private Const Uninstall As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
        Private Const Uninstall32 As String = "Software\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"

        <Fact>
        Public Sub ClientUpdateStopsServicesUninstallsTheClientFoundIn32BitViewAndInstallsThePackage()
            Using run As New MinoLorRun()
                run.AddUninstallEntry(Uninstall, "{11111111-0000-0000-0000-000000000000}", "Other Product", "MsiExec.exe /X{11111111-0000-0000-0000-000000000000}")
                run.AddUninstallEntry(Uninstall, "{22222222-0000-0000-0000-000000000000}", "Taltetra Server", "MsiExec.exe /I{22222222-0000-0000-0000-000000000000}")
                run.AddUninstallEntry(Uninstall32, "{33333333-0000-0000-0000-000000000000}", "Other", "MsiExec.exe /X{33333333-0000-0000-0000-000000000000}")
                run.AddUninstallEntry(Uninstall32, "{44444444-0000-0000-0000-00000000abcd}", "Taltetra Client", "MsiExec.exe /X{44444444-0000-0000-0000-00000000abcd}")
                run.AddFile("windows/products/{44444444-0000-0000-0000-00000000ABCD}")
                File.WriteAllText(Path.Combine(run.Updates, "TaltetraClientSetup.msi"), "package")

                Dim calls As String() = run.Run("TaltetraClientSetup")

                Assert.Equal({"net stop gfi_evletro12_attservice", "net stop CaldeNex", "net stop TaltetraClientSVC",
                              "msiexec /X{44444444-0000-0000-0000-00000000ABCD} /norestart /qn", "net stop imperoinjdrv"}, calls.Take(5))
                ' One install: the package exists, so the stand-in answers 0 and there is no second attempt.
                Assert.Equal(6, calls.Length)
                Assert.StartsWith("msiexec /i " & Path.Combine(run.Updates, "TaltetraClientSetup.msi") & " APPDIR=", calls(5))
                Assert.EndsWith(" /norestart /qn", calls(5))
                Assert.False(File.Exists(Path.Combine(run.Root, "windows", "products", "{44444444-0000-0000-0000-00000000ABCD}")))
                Assert.True(File.Exists(Path.Combine(run.Root, "windows", "products", "TaltetraClientSetup.msi")))
            End Using
        End Sub

    End Class

    Public Class MinoLorServerTests

        <Fact>
        Public Sub ServerUninstallOnlyStopsTheServerServicesAndInstallsNothing()
            Using run As New MinoLorRun()
                File.WriteAllText(Path.Combine(run.Updates, "TaltetraServerSetup.msi"), "package")

                Assert.Equal({"net stop gfi_evletro12_attservice", "net stop CaldeNex", "net stop AlroRia"}, run.Run("TaltetraServerSetup UninstallOnly"))
                Assert.True(File.Exists(Path.Combine(run.Root, "windows", "services", "TaltetraClientSVC")))
            End Using
        End Sub

    End Class

End Namespace
