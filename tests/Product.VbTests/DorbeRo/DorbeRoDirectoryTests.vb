Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports DevComponents.AdvTree
Imports Xunit

Namespace DorbeRo

    ''' <summary>
    ''' Debian's slapd on 127.0.0.1 stands in for the domain controller: a school with a Staff
    ''' unit holding the group Teachers, the user running the tests (a member of Teachers) and this
    ''' computer (a member of Lab PCs), with Active Directory's classes and attributes for them.
    ''' </summary>
    Public NotInheritable Class DorbeRoSlapd
        Implements IDisposable

        Private ReadOnly m_Dir As String = NewTempDir()
        Private ReadOnly m_Slapd As Process
        Public ReadOnly Port As Integer = DorbeRoTests.FreePort()

        Public Sub New()
            Directory.CreateDirectory(Path.Combine(m_Dir, "db"))
            File.WriteAllText(Path.Combine(m_Dir, "ad.schema"), String.Join(vbLf,
                "attributetype ( 1.2.840.113556.1.4.221 NAME 'sAMAccountName' EQUALITY caseIgnoreMatch SYNTAX 1.3.6.1.4.1.1466.115.121.1.15 SINGLE-VALUE )",
                "attributetype ( 1.2.840.113556.1.2.102 NAME 'memberOf' EQUALITY distinguishedNameMatch SYNTAX 1.3.6.1.4.1.1466.115.121.1.12 )",
                "objectclass ( 1.2.840.113556.1.5.8 NAME 'group' SUP top STRUCTURAL MUST cn MAY member )",
                "objectclass ( 1.2.840.113556.1.5.9 NAME 'user' SUP top STRUCTURAL MUST cn MAY ( sAMAccountName $ memberOf ) )",
                "objectclass ( 1.2.840.113556.1.3.30 NAME 'computer' SUP user STRUCTURAL )", ""))
            Dim conf As String = Path.Combine(m_Dir, "slapd.conf")
            File.WriteAllText(conf, String.Join(vbLf, "include /etc/ldap/schema/core.schema", "include " & m_Dir & "/ad.schema",
                "modulepath /usr/lib/ldap", "moduleload back_mdb", "defaultsearchbase ""dc=school,dc=test""", "pidfile " & m_Dir & "/slapd.pid", "database mdb",
                "suffix ""dc=school,dc=test""", "rootdn ""cn=admin,dc=school,dc=test""", "rootpw secret", "directory " & m_Dir & "/db", ""))
            File.WriteAllText(Path.Combine(m_Dir, "data.ldif"), String.Join(vbLf,
                "dn: dc=school,dc=test", "objectClass: dcObject", "objectClass: organization", "dc: school", "o: School", "",
                "dn: ou=Staff,dc=school,dc=test", "objectClass: organizationalUnit", "ou: Staff", "",
                "dn: cn=Teachers,ou=Staff,dc=school,dc=test", "objectClass: group", "cn: Teachers", "",
                "dn: cn=" & Environment.UserName & ",ou=Staff,dc=school,dc=test", "objectClass: user", "cn: " & Environment.UserName, "sAMAccountName: " & Environment.UserName, "memberOf: cn=Teachers,ou=Staff,dc=school,dc=test", "",
                "dn: cn=" & Environment.MachineName & ",dc=school,dc=test", "objectClass: computer", "cn: " & Environment.MachineName, "memberOf: cn=Lab PCs,dc=school,dc=test", ""))
            Run("/usr/sbin/slapadd", "-f " & conf & " -l " & m_Dir & "/data.ldif").WaitForExit()
            m_Slapd = Run("/usr/sbin/slapd", "-f " & conf & " -h ldap://127.0.0.1:" & Port & "/ -d 0")
            For i As Integer = 0 To 99
                Try
                    Using New TcpClient("127.0.0.1", Port)
                        Return
                    End Using
                Catch ex As SocketException
                    Thread.Sleep(50)
                End Try
            Next
        End Sub

        Private Shared Function Run(file As String, args As String) As Process
            Return Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            StopDaemon(m_Slapd, m_Dir)
        End Sub

    End Class

    <Collection("DorbeRoPipes")>
    Public Class DorbeRoDirectoryTests

        <Fact>
        Public Sub BrowseAdGroupsSendsThePickedGroupToTheClient()
            Using ldap As New DorbeRoSlapd(), client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Dim main As Type = GetType(Global.DorbeRo.clsNamedPipes).Assembly.GetType("DorbeRo.modMain")
                main.GetField("LanguageResources").SetValue(Nothing, New LanguageResources.clsLanguageResources("english"))
                Dim request As New TaltetraCommon.clsAdBrowserParams With {.m_TitleText = "Pick a group", .m_Multiselect = False, .m_OnlyShowGroups = True,
                    .AdvancedSettings = New GarneRo.Core.AdvancedActiveDirectorySettings With {.ConnectionString = "LDAP://127.0.0.1:" & ldap.Port & "/dc=school,dc=test"}}
                ' The user opens Staff, picks Teachers and presses OK.
                Dim user As New System.Windows.Forms.Timer With {.Interval = 300}
                AddHandler user.Tick,
                    Sub()
                        Dim dialog As Form = Application.OpenForms.OfType(Of Global.DorbeRo.frmBrowseADGroups)().FirstOrDefault()
                        If dialog Is Nothing OrElse Not dialog.Visible Then Return
                        Dim tree As AdvTree = CType(dialog.Controls.Find("AdBrowser1", True)(0).Controls(0), AdvTree)
                        If tree.Nodes.Count = 0 Then Return
                        user.Stop()
                        Dim staff As Node = tree.Nodes(0).Nodes.Cast(Of Node)().First(Function(n) n.Text = "Staff")
                        staff.Expand()
                        tree.SelectedNode = staff.Nodes.Cast(Of Node)().First(Function(n) n.Text = "Teachers")
                        CType(dialog.Controls.Find("btnOk", True)(0), Button).PerformClick()
                    End Sub
                user.Start()
                Try
                    main.GetMethod("BrowseAdGroups").Invoke(Nothing, {New String() {"BROWSE_AD_GROUPS", "english", "5", TaltetraCommon.clsXMLSerialise.Serialise(request, Nothing)}})
                Finally
                    user.Dispose()
                End Try
                Dim reply As String = client.First("BROWSE_AD_GROUPS" & Chr(1) & "5" & Chr(2))
                Assert.NotNull(reply)
                Dim picked = TaltetraCommon.clsXMLSerialise.DeSerialise(Of List(Of TaltetraCommon.clsAdEntry))(reply.Substring(reply.IndexOf(Chr(2)) + 1))
                ' Mono writes the scheme of child paths in lower case.
                Assert.Equal("LDAP://127.0.0.1:" & ldap.Port & "/cn=Teachers,ou=Staff,dc=school,dc=test", picked.Single().LDAPpathname, StringComparer.OrdinalIgnoreCase)
            End Using
        End Sub

        <Fact>
        Public Sub GetMyGroupsNamesTheDirectoryGroupsOfUserAndComputer()
            Using ldap As New DorbeRoSlapd()
                ' Mono's setting for the directory of the current domain: this machine's slapd.
                AppDomain.CurrentDomain.SetData("System.DirectoryServices.DefaultLdapHost", "127.0.0.1")
                AppDomain.CurrentDomain.SetData("System.DirectoryServices.DefaultLdapPort", ldap.Port.ToString())
                Try
                    Dim groups As List(Of String) = Global.DorbeRo.clsGetGroups.GetMyGroups("Computer:", "User:", "Local:")
                    Assert.Equal({"Computer:Lab PCs", "User:Teachers"}, groups.Where(Function(g) Not g.StartsWith("Local:")).ToArray())
                Finally
                    AppDomain.CurrentDomain.SetData("System.DirectoryServices.DefaultLdapHost", Nothing)
                    AppDomain.CurrentDomain.SetData("System.DirectoryServices.DefaultLdapPort", Nothing)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub TestGetAdGroupsShowsTheGroupsAndTheTimeTaken()
            Using ldap As New DorbeRoSlapd()
                ' The program from a folder of its own whose config names the directory (Mono's setting
                ' for the current domain): this machine's slapd.
                Dim dir As String = NewTempDir()
                For Each f As String In Directory.GetFiles(BinDir).Where(Function(n) Not n.EndsWith("DorbeRo.exe") AndAlso Not n.EndsWith("DorbeRo.exe.config"))
                    Process.Start("/bin/ln", "-s """ & f & """ """ & dir & """").WaitForExit()
                Next
                File.Copy(Path.Combine(BinDir, "DorbeRo.exe"), Path.Combine(dir, "DorbeRo.exe"))
                File.WriteAllText(Path.Combine(dir, "DorbeRo.exe.config"), File.ReadAllText(Path.Combine(BinDir, "DorbeRo.exe.config")).Replace("</configSections>",
                    "</configSections><mainsoft.directoryservices><settings><add key=""servername"" value=""127.0.0.1"" /><add key=""port"" value=""" & ldap.Port & """ /></settings></mainsoft.directoryservices>"))
                Dim info As New ProcessStartInfo("mono", """" & Path.Combine(dir, "DorbeRo.exe") & """ " & Encode("TEST_GET_AD_GROUPS")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
                info.EnvironmentVariables("XDG_DATA_HOME") = NewTempDir()
                Dim p As Process = Process.Start(info)
                Dim output = p.StandardOutput.ReadToEndAsync()
                Try
                    ' The user closes the message box that shows the result.
                    Assert.True(WaitFor(Function() X11.CloseWindow("DorbeRo"), 30000))
                    Assert.True(Ended(p, 10000))
                    Dim lines As String() = output.Result.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Assert.Matches("^Get AD Groups took \d+ms$", lines(0))
                    Assert.Equal({"Running in session: " & Session, "Computer:Lab PCs", "User:Teachers"}, lines.Skip(1).Where(Function(l) Not l.StartsWith("Local:")).ToArray())
                Finally
                    If Not p.HasExited Then p.Kill()
                End Try
            End Using
        End Sub

    End Class

End Namespace
