Imports System.IO
Imports System.Text
Imports Xunit

Namespace DorbeRo

    Public Class WelnoDexTests

        <Fact>
        Public Sub UtilitiesLogCompressCopyAndReadVersionsAndSession()
            Dim dir As String = NewTempDir()
            Dim log As String = Path.Combine(dir, "log.txt")
            Global.WelnoDex.clsUtils.LogToFile("started", log)
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d" & vbTab & "started" & Environment.NewLine & "$", File.ReadAllText(log))

            Dim data As Byte() = Encoding.UTF8.GetBytes(New String("x"c, 10000) & "end")
            Dim packed As Byte() = Global.WelnoDex.clsUtils.CompressBytes(data)
            Assert.True(packed.Length < data.Length)
            Assert.Equal(data, Global.WelnoDex.clsUtils.DecompressBytes(packed))
            Dim base64 As String = Global.WelnoDex.clsUtils.CompressStringToBase64String("Grüße")
            Assert.Equal("Grüße", Global.WelnoDex.clsUtils.DecompressStringToUTF8String(base64))

            Directory.CreateDirectory(Path.Combine(dir, "src", "sub"))
            File.WriteAllText(Path.Combine(dir, "src", "sub", "a.txt"), "a")
            Global.WelnoDex.clsUtils.CopyDirectory(Path.Combine(dir, "src"), Path.Combine(dir, "copy"))
            Assert.Equal("a", File.ReadAllText(Path.Combine(dir, "copy", "sub", "a.txt")))

            ' Major, minor and private (fourth) parts of the file version run together: xunit.core 2.9.3.0 gives 290.
            Assert.Equal("290", Global.WelnoDex.clsUtils.GetFileVersion(GetType(FactAttribute).Assembly.Location))
            Assert.Equal("0", Global.WelnoDex.clsUtils.GetFileVersion(Path.Combine(dir, "missing.dll")))

            ' Outside a Terminal Services session the client is this machine, of no known type.
            Assert.Equal(Environment.MachineName, Global.WelnoDex.clsUtils.GetTSClientHostname)
            Assert.Equal(-1, Global.WelnoDex.clsUtils.GetTSClientType)
            ' ... and its session is the console's, the one Mono gives every process.
            Assert.Equal(Session, Global.WelnoDex.clsUtils.GetTSClientSessionID)

            Dim bootSeconds As Double = Double.Parse(File.ReadAllText("/proc/uptime").Split(" "c)(0), Globalization.CultureInfo.InvariantCulture)
            ' modMain is the library's Friend module.
            Dim upTime As Object = GetType(Global.WelnoDex.clsUtils).Assembly.GetType("WelnoDex.modMain").GetMethod("SystemUpTime").Invoke(Nothing, Nothing)
            Assert.InRange(CDbl(upTime), bootSeconds - 5, bootSeconds + 5)
        End Sub

        <Fact>
        Public Sub GetFileVersionReadsTheProductVersionOfAnInstallerPackage()
            Dim dir As String = NewTempDir()
            Dim package As Func(Of String, String, String) =
                Function(name, properties)
                    Dim msi As String = Path.Combine(dir, name)
                    Dim build As Process = Process.Start(New ProcessStartInfo("msibuild", """" & msi & """ -q ""CREATE TABLE `Property` (`Property` CHAR(72) NOT NULL, `Value` LONGCHAR NOT NULL PRIMARY KEY `Property`)"" " & properties) With {.UseShellExecute = False})
                    build.WaitForExit()
                    Return msi
                End Function
            Assert.Equal("314", Global.WelnoDex.clsUtils.GetFileVersion(package("setup.MSI", "-q ""INSERT INTO `Property` (`Property`, `Value`) VALUES ('ProductVersion', '3.1.4')""")))
            ' A package without a ProductVersion has version 0.
            Assert.Equal("0", Global.WelnoDex.clsUtils.GetFileVersion(package("empty.msi", "")))
        End Sub

        <Fact>
        Public Sub DecompressingWhatIsNotGzipGivesTheInputBack()
            Dim plain As Byte() = Encoding.UTF8.GetBytes("not compressed")
            Assert.Equal(plain, Global.WelnoDex.clsUtils.DecompressBytes(plain))
            Assert.Equal("not base64!", Global.WelnoDex.clsUtils.DecompressStringToUTF8String("not base64!"))
        End Sub

    End Class

End Namespace
