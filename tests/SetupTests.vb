Imports System.Text.RegularExpressions

''' <summary>
''' Each test starts the program as the README does, through stubs/policy/start with a policy folder
''' of its own, and reads the Machine level that it wrote.
''' </summary>
Public Class SetupTests
    Implements IDisposable

    ''' <summary>
    ''' RepoDir climbs four levels from the test binaries' folder, so the scripts and sources below
    ''' are found only while the build output stays that deep in the repository.
    ''' </summary>
    Private Shared ReadOnly RepoDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Private Shared ReadOnly StartScript As String = Path.Combine(RepoDir, "stubs/policy/start")
    ''' <summary>
    ''' Each test object gets its own GUID folder, which reaches the started program as POLICY_DIR,
    ''' so no test can see the security.config written by another.
    ''' </summary>
    Private ReadOnly PolicyDir As String = Path.Combine(Path.GetTempPath(), "SetupNETPolicy.Tests", Guid.NewGuid().ToString())

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the folder together with the mono/4.5/security.config that
        ' the run wrote into it.
        Directory.Delete(PolicyDir, True)
    End Sub

    Private Function Start(ByVal fileName As String, ByVal arguments As String) As Process
        ' UseShellExecute must be False both to set EnvironmentVariables and to redirect standard
        ' output, which the xdotool search reads.
        Dim info As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("POLICY_DIR") = PolicyDir
        Return Process.Start(info)
    End Function

    Private Sub RunToEnd(ByVal program As Process)
        ' WaitForExit returns False when the program is still running after 60 s, so a program
        ' stuck on an open window fails here rather than hanging the test run.
        Assert.True(program.WaitForExit(60000), "the program did not end by itself")
        Assert.Equal(0, program.ExitCode)
    End Sub

    ''' <summary>The code groups directly under the Machine level's root.</summary>
    Private Function MachineGroups() As XElement()
        Dim level As XElement = XDocument.Load(Path.Combine(PolicyDir, "mono/4.5/security.config")).Root
        ' Only direct children of the root code group are returned, so a matching group nested
        ' deeper would not count.
        Return level.Element("CodeGroup").Elements("CodeGroup").ToArray()
    End Function

    Private Shared Sub AssertFullTrust(ByVal group As XElement)
        Dim permissions As XElement = group.Element("PermissionSet")
        Assert.Equal("FullTrust", permissions.@Name)
        Assert.Equal("true", permissions.@Unrestricted)
    End Sub

    Private Function UrlGroups() As String()
        ' URL groups are recognised by the name AutoPlanWSClient; their Url values come back in
        ' document order, which the tests compare against argument order.
        Dim groups = MachineGroups().Where(Function(g) g.@Name = "AutoPlanWSClient").ToArray()
        For Each group As XElement In groups
            AssertFullTrust(group)
        Next
        Return groups.Select(Function(g) g.Element("IMembershipCondition").@Url).ToArray()
    End Function

    <Fact>
    Public Sub WithNoArgumentsGrantsBothPublisherKeys()
        RunToEnd(Start(StartScript, ""))

        Dim source As String = File.ReadAllText(Path.Combine(RepoDir, "src/Setup.vb"))
        ' Each match captures the three string literals of one SetStrongNamePolicy call: group 1
        ' the key blob, group 2 the group name, group 3 the description; the test expects exactly
        ' two calls.
        Dim calls As MatchCollection = Regex.Matches(source, "SetStrongNamePolicy\(""(\w+)"", ""(\w+)"", ""([^""]+)""\)")
        Assert.Equal(2, calls.Count)
        For Each keyCall As Match In calls
            ' Assert.Single also fails when the run added a second group of the same name.
            Dim group As XElement = Assert.Single(MachineGroups(), Function(g) g.@Name = keyCall.Groups(2).Value)
            AssertFullTrust(group)
            Assert.Equal(keyCall.Groups(3).Value, group.@Description)
            Assert.Equal(keyCall.Groups(1).Value, group.Element("IMembershipCondition").@PublicKeyBlob)
        Next
    End Sub

    <Fact>
    Public Sub AKeyGroupAlreadyAtTheRootIsNotAddedAgain()
        Directory.CreateDirectory(Path.Combine(PolicyDir, "mono/4.5"))
        Dim machine As XDocument = XDocument.Load(Path.Combine(RepoDir, "stubs/policy/security.config"))
        ' The seeded AutoPlan group goes under the first CodeGroup, the level's root, and has no
        ' Description attribute.
        machine.Descendants("CodeGroup").First().Add(
            <CodeGroup class="System.Security.Policy.UnionCodeGroup" version="1" PermissionSetName="Nothing" Name="AutoPlan">
                <IMembershipCondition class="System.Security.Policy.AllMembershipCondition" version="1"/>
            </CodeGroup>)
        machine.Save(Path.Combine(PolicyDir, "mono/4.5/security.config"))

        RunToEnd(Start(StartScript, ""))

        Dim existing As XElement = Assert.Single(MachineGroups(), Function(g) g.@Name = "AutoPlan")
        ' A still missing Description shows that the seeded group was kept rather than replaced by
        ' the program's own AutoPlan group.
        Assert.Null(existing.@Description)
        Assert.Single(MachineGroups(), Function(g) g.@Name = "AutoPlan_XCEED")
    End Sub

    <Fact>
    Public Sub EachPathArgumentGetsAFullTrustUrlGroup()
        RunToEnd(Start(StartScript, "'""/opt/AutoPlan client""' '/opt/AutoPlan/*'"))

        Assert.Equal({"/opt/AutoPlan client", "/opt/AutoPlan/*"}, UrlGroups())
    End Sub

    <Fact>
    Public Sub APathOnAShareIsGrantedUnderItsUncName()
        Dim mountPoint As String = Path.Combine(PolicyDir, "apps")
        Directory.CreateDirectory(mountPoint)

        RunToEnd(Start("unshare", "-m sh -c 'mount -t tmpfs //fileserver/apps ""$0"" && exec ""$1"" ""$0/AutoPlan/*""' " & mountPoint & " " & StartScript))

        Assert.Equal({"//fileserver/apps/AutoPlan/*"}, UrlGroups())
    End Sub

    <Fact>
    Public Sub AFailedGrantShowsAWarningAndTheNextPathIsStillGranted()
        ' The empty first argument is the path whose grant fails.
        Dim program As Process = Start(StartScript, "'' /opt/AutoPlan/")

        ' The warning is a second visible window with the form's caption; Return dismisses it.
        Dim windows As Integer = 0
        ' Up to 120 tries, 500 ms apart, gives the warning about 60 s to appear.
        For tries As Integer = 1 To 120
            Dim search As Process = Start("xdotool", "search --onlyvisible --name ^Nastaven")
            ' xdotool prints one window id per line, so the line count is the number of visible
            ' windows whose name starts with Nastaven.
            windows = search.StandardOutput.ReadToEnd().Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Length
            If windows = 2 Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.Equal(2, windows)
        ' Waiting for xdotool makes sure Return was sent before the test waits for the program.
        Start("xdotool", "key Return").WaitForExit()

        RunToEnd(program)
        ' Only the second path remains, showing that the failed first path added no group.
        Assert.Equal({"/opt/AutoPlan/"}, UrlGroups())
    End Sub

End Class
