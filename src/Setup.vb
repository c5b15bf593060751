' Grants full trust in the machine-level code access security policy to assemblies signed with two
' fixed public keys and to each path given on the command line. Main shows the progress form,
' calls SetStrongNamePolicy twice and then SetPathPolicy once per argument. Each of these builds a
' UnionCodeGroup that pairs a membership condition with the FullTrust named permission set, adds
' it under the Machine level's root code group and saves the policy. The fv_Position markers
' record the last step reached, so a failure message can say where it stopped.
Imports System.Security.Permissions
Imports System.Security.Policy

Module Setup

    ''' <summary>
    ''' SetStrongNamePolicy and SetPathPolicy show their own errors and return, so one failed grant
    ''' does not stop the ones after it. This catch only sees failures outside them.
    ''' </summary>
    Public Sub Main()

        ' Declared outside the Try so that Finally can reach it; if the constructor throws, it
        ' stays Nothing and the Close in Finally fails inside its own Try.
        Dim fc_frmSetup As frmSetup = Nothing

        Try

            fc_frmSetup = New frmSetup
            fc_frmSetup.Show()
            ' Main never starts a message loop, so this explicit Refresh is what gets the form
            ' painted before the blocking policy work begins.
            fc_frmSetup.Refresh()

            'Standardni aplikace Autoplan.
            SetStrongNamePolicy("002400000480000094000000060200000024000052534131000400000100010075005C85C1C8E00DF0D81BAA40466112FE89AA6D831D82B6FD798B9E83242E9DE6120716639F21A61C74F11C98405B9B3E0E3624C7F8CE055DE8B41038D28815B99BA6723B8D47A148F7A5EF56B24B79102705F353278D398AB105FDBA9E46B9F04C0CC1A3B74A09BAADEE8CC5F492DD79B0BF0046FE52B14CADB64E59A627B4", "AutoPlan", "Plná práva pro aplikaci AUTOPLAN Kniha jízd a AUTOPLAN Cestovní příkazy.")

            'Přidání grafových komponend.
            'Knihovna Tee.NET (Xceed) není podepsaná!
            SetStrongNamePolicy("002400000480000094000000060200000024000052534131000400000100010071E9D3E8FB4B521B04EA8F76D94C5FE657793FF51E88DD9DD1AD6D056525454770A74B63478A1B63ED2AD979E65BEE25DE44BA686242CE430F0C7DF1475C18BEB5467555F740961A969E5E411CA4567C73B471F32815041356C9A106309D46EF9F232CB4BB0B0746475B5DB8CE1D4FCF17D99A80A0F7205DFD03D43B109583C2", "AutoPlan_XCEED", "Plná práva pro grafové komponenty aplikace AUTOPLAN Kniha jízd a AUTOPLAN Cestovní příkazy.")

            Dim fc_Argument As String
            ' CommandLineArgs leaves out the executable path, so each item is one path to grant;
            ' with no arguments only the two strong-name groups are written.
            For Each fc_Argument In My.Application.CommandLineArgs
                fc_frmSetup.Refresh()
                SetPathPolicy(fc_Argument)
            Next

        Catch exc As Exception

            ' frmSetup.Text reads the caption through Visual Basic's default form instance rather
            ' than through fc_frmSetup.
            MessageBox.Show("Při konfiguraci zabezpečení došlo k chybě " & Environment.NewLine & Environment.NewLine & exc.ToString, frmSetup.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Finally

            ' Wrapped on its own so that a failure here cannot escape Main after the real work has
            ' finished.
            Try
                fc_frmSetup.Close()
            Catch
            End Try

        End Try

    End Sub

    Private Sub SetStrongNamePolicy(ByVal fc_StrongName As String, ByVal fc_Name As String, ByVal fc_Description As String)

        ' The error message adds "/1" to this marker so it can be told apart from SetPathPolicy's
        ' "/2". The numbers only label steps and do not run in order, for example #16 comes before
        ' #13.
        Dim fv_Position As String = "#1"

        Try

            ''' <summary>Nastavení podepsané knihovny do TrustedZone</summary>
            fv_Position = "#2"
            Dim fv_PolicyLevel As PolicyLevel = Nothing
            ''' <summary>Získání Machine (Computer) policy.</summary>
            fv_Position = "#3"
            ' The hierarchy lists levels such as Enterprise, Machine and User. The label is
            ' compared in upper case, so the match does not depend on letter case.
            Dim fc_PolicyEnumerator As System.Collections.IEnumerator = System.Security.SecurityManager.PolicyHierarchy()
            fv_Position = "#4"
            Do While fc_PolicyEnumerator.MoveNext
                Dim fv_PolicyLevelTemp As PolicyLevel = DirectCast(fc_PolicyEnumerator.Current, PolicyLevel)
                If fv_PolicyLevelTemp.Label.ToUpper = "MACHINE" Then
                    fv_PolicyLevel = fv_PolicyLevelTemp
                    Exit Do
                End If
            Loop
            fv_Position = "#5"
            ''' <summary>Nastavení práv</summary>
            Dim fv_PermissionSet As New System.Security.NamedPermissionSet("FullTrust")
            ''' <summary>Nastavení práv pro zadaný strong name (v hexadecimálním tvaru) – vstupní podmínka.</summary>
            fv_Position = "#6"
            ' Integer division gives one byte per two hex digits. For example, "A1B2" gives two
            ' bytes, and an odd trailing digit would be ignored.
            Dim fv_ByteArray(fc_StrongName.Length \ 2 - 1) As Byte
            fv_Position = "#7"
            For index As Integer = 0 To fv_ByteArray.Length - 1
                ' A pair that is not valid hex throws a FormatException, which is reported with
                ' marker #7.
                fv_ByteArray(index) = Byte.Parse(fc_StrongName.Substring(index * 2, 2), Globalization.NumberStyles.HexNumber)
            Next
            fv_Position = "#8"
            ' Passing Nothing for both name and version lets any assembly signed with this key
            ' match, whatever its name or version.
            Dim fv_StrongNameMembershipCondition As New StrongNameMembershipCondition(New StrongNamePublicKeyBlob(fv_ByteArray), Nothing, Nothing)
            fv_Position = "#10"
            ''' <summary>Výchozí vstupní podmínka.</summary>
            Dim fv_PolicyStatement As New PolicyStatement(fv_PermissionSet)
            fv_Position = "#11"
            ''' <summary>Sloučení práv s vstupní podmínkou.</summary>
            Dim fv_CodeGroup As New UnionCodeGroup(fv_StrongNameMembershipCondition, fv_PolicyStatement)
            fv_Position = "#12"
            fv_CodeGroup.Name = fc_Name
            fv_CodeGroup.Description = fc_Description
            fv_Position = "#16"
            ''' <summary>Kontrola zadané CodeGroup.</summary>
            For Each fv_CodeGroupExisting As CodeGroup In fv_PolicyLevel.RootCodeGroup.Children
                ' Groups are matched by name only. If a group with the same name exists, the sub
                ' returns without adding or saving anything, so running setup again does not
                ' duplicate the group.
                If fv_CodeGroupExisting.Name = fc_Name Then
                    fv_Position = "#17"
                    Exit Sub
                End If
            Next
            ''' <summary>Aktualizace Machine (Computer) policy.</summary>
            fv_Position = "#13"
            fv_PolicyLevel.RootCodeGroup.AddChild(fv_CodeGroup)
            fv_Position = "#14"
            ' AddChild changes only the in-memory level; SavePolicy writes it out so that it lasts
            ' beyond this process.
            System.Security.SecurityManager.SavePolicy()
            fv_Position = "#15"

        Catch exc As Exception

            MessageBox.Show("Při konfiguraci zabezpečení (" & fc_Name & ") došlo k chybě " & fv_Position & "/1." & Environment.NewLine & Environment.NewLine & exc.ToString, frmSetup.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try

    End Sub

    Private Sub SetPathPolicy(ByVal fc_Path As String)

        Dim fv_Position As String = "#1"

        Try

            ''' <summary>Korekce vstupních dat odstranění uvozovek.</summary>
            fc_Path = fc_Path.Trim
            ' One surrounding quote is removed from each end after trimming. For example,
            ' "C:\App\*" in quotes becomes C:\App\* without them.
            If fc_Path.StartsWith("""") Then
                fc_Path = fc_Path.Substring(1)
            End If
            If fc_Path.EndsWith("""") Then
                fc_Path = fc_Path.Substring(0, fc_Path.Length - 1)
            End If
            ' The trailing star is removed before the UNC lookup, which needs a real path, and is
            ' put back at the end. For example, X:\App\* with X: mapped to \\srv\share becomes
            ' \\srv\share\App\*.
            Dim fv_AddStar As Boolean = fc_Path.EndsWith("*")
            If fv_AddStar Then
                fc_Path = fc_Path.Substring(0, fc_Path.Length - 1)
            End If
            ''' <summary>UNC cesta.</summary>
            Dim fv_UncPath As String = MUncPath.GetUncPath(fc_Path)
            ' GetUncPath returns Nothing for local drives or on any failure, and then the path is
            ' used unchanged.
            If fv_UncPath IsNot Nothing Then fc_Path = fv_UncPath
            If fv_AddStar Then fc_Path = fc_Path & "*"
            fv_Position = "#2"
            Dim fv_PolicyLevel As PolicyLevel = Nothing
            ''' <summary>Získání Machine (Computer) policy.</summary>
            fv_Position = "#3"
            Dim fc_PolicyEnumerator As System.Collections.IEnumerator = System.Security.SecurityManager.PolicyHierarchy()
            fv_Position = "#4"
            Do While fc_PolicyEnumerator.MoveNext
                Dim fv_PolicyLevelTemp As PolicyLevel = DirectCast(fc_PolicyEnumerator.Current, PolicyLevel)
                If fv_PolicyLevelTemp.Label.ToUpper = "MACHINE" Then
                    fv_PolicyLevel = fv_PolicyLevelTemp
                    Exit Do
                End If
            Loop
            fv_Position = "#5"
            ''' <summary>Nastavení práv</summary>
            Dim fv_PermissionSet As New System.Security.NamedPermissionSet("FullTrust")
            ''' <summary>Nastavení práv pro zadanou cestu (URL) – vstupní podmínka.</summary>
            fv_Position = "#6"
            Dim fv_UrlMembershipCondition As New UrlMembershipCondition(fc_Path)
            fv_Position = "#10"
            ''' <summary>Výchozí vstupní podmínka.</summary>
            Dim fv_PolicyStatement As New PolicyStatement(fv_PermissionSet)
            fv_Position = "#11"
            ''' <summary>Sloučení práv s vstupní podmínkou.</summary>
            Dim fv_CodeGroup As New UnionCodeGroup(fv_UrlMembershipCondition, fv_PolicyStatement)
            fv_Position = "#12"
            ' Every argument adds a new child group under this same fixed name; unlike
            ' SetStrongNamePolicy, no existing group is looked up.
            fv_CodeGroup.Name = "AutoPlanWSClient"
            fv_CodeGroup.Description = "Plná práva pro aplikaci AutoPlanWSClient."
            ''' <summary>Aktualizace Machine (Computer) policy.</summary>
            fv_Position = "#13"
            fv_PolicyLevel.RootCodeGroup.AddChild(fv_CodeGroup)
            fv_Position = "#14"
            System.Security.SecurityManager.SavePolicy()
            fv_Position = "#15"

        Catch exc As Exception

            ' The message shows fc_Path as it was last set, which is the UNC form once the
            ' conversion has succeeded.
            MessageBox.Show("Při konfiguraci zabezpečení došlo k chybě " & fv_Position & "/2." & Environment.NewLine & fc_Path & Environment.NewLine & Environment.NewLine & exc.ToString, frmSetup.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try

    End Sub

End Module
