' Runs RegMCE as an installer host does, against a registry folder of the tests' own and the
' stand-in registration tool, whose report on standard error is kept in a log.
Public Class RegMCETests

    Private Const MCEKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center"
    ''' <summary>
    ''' Shared, so it runs once before any test instance exists, and the environment variables are
    ''' set before the first registry access.
    ''' </summary>
    Private Shared ReadOnly Root As String = CreateRoot()
    ''' <summary>
    ''' Each test instance gets a fresh folder, so application files from different tests never mix.
    ''' </summary>
    Private ReadOnly AppDir As String = Path.Combine(Root, Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This must match the log path written into the script by CreateRoot.
    ''' </summary>
    Private ReadOnly ToolLog As String = Path.Combine(Root, "eHome", "RegisterMCEApp.log")

    ''' <summary>
    ''' Points the registry and windir at a new folder, whose eHome\RegisterMCEApp.exe runs the
    ''' stand-in tool and logs what it reports.
    ''' </summary>
    Private Shared Function CreateRoot() As String
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "RegMCETests-" & Guid.NewGuid().ToString("N"))
        Dim strTool As String = Path.Combine(strRoot, "eHome", "RegisterMCEApp.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(strTool))
        ' MONO_REGISTRY_PATH sends Registry.LocalMachine reads and writes into this folder, and
        ' windir makes root\eHome\RegisterMCEApp.exe the tool that gets run.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(strRoot, "registry"))
        Environment.SetEnvironmentVariable("windir", strRoot)
        File.WriteAllText(strTool, "#!/bin/sh" & vbLf & "exec mono '" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegisterMCEApp.exe") & _
                          "' ""$@"" 2>>'" & Path.Combine(strRoot, "eHome", "RegisterMCEApp.log") & "'" & vbLf)
        ' The script must be executable, and WaitForExit ensures chmod finishes before any test
        ' starts it.
        Process.Start("chmod", "+x '" & strTool & "'").WaitForExit()
        Return strRoot
    End Function

    Public Sub New()
        Directory.CreateDirectory(AppDir)
        ' Clears reports left by earlier tests, so ToolReport shows only this test's runs.
        File.Delete(ToolLog)
        ' Fixes the culture so culture-sensitive parsing of text such as "3.1" or "4.5" treats the
        ' dot as the decimal separator.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        SetVersion("3.1")
    End Sub

    Private Shared Sub SetVersion(ByVal Ident As String)
        ' Passing False means a missing key raises no error; passing Nothing as Ident leaves the
        ' key absent.
        Registry.LocalMachine.DeleteSubKeyTree(MCEKey, False)
        If Ident IsNot Nothing Then Registry.LocalMachine.CreateSubKey(MCEKey).SetValue("Ident", Ident)
    End Sub

    Private Function AppFile(ByVal Name As String) As String
        File.WriteAllText(Path.Combine(AppDir, Name), "<application title=""" & Name & """/>")
        Return Path.Combine(AppDir, Name).Replace("/", "\")
    End Function

    ''' <summary>A RegMCE whose context holds the pairs given and the path of an assembly in AppDir.</summary>
    Private Function NewInstaller(ByVal ParamArray Pairs As String()) As MCECustomRegApp.RegMCE
        Dim installer As New MCECustomRegApp.RegMCE()
        installer.Context = New InstallContext()
        ' Relative mcereg names are expected to resolve in AppDir, next to this assembly path.
        installer.Context.Parameters("assemblypath") = Path.Combine(AppDir, "MCECustomRegApp.dll").Replace("/", "\")
        ' Pairs alternate key then value, so an odd count would index past the end.
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            installer.Context.Parameters(Pairs(i)) = Pairs(i + 1)
        Next
        Return installer
    End Function

    Private Function ToolReport() As String
        Return If(File.Exists(ToolLog), File.ReadAllText(ToolLog), "")
    End Function

    <Fact>
    Public Sub Install_RegistersTheBestFileForAllUsersAndSavesTheState()
        AppFile("reg.xml")
        Dim strBest As String = AppFile("reg_31.xml")
        Dim state As New Hashtable()
        ' With Ident 3.1, reg_31.xml is expected to beat reg.xml, and allusers "1" yields both the
        ' all-users report and True in the state.
        NewInstaller("mcereg", "reg.xml", "allusers", "1").Install(state)
        Assert.Equal("RegisterMCEApp: registered 'reg_31.xml' from '" & strBest & "' for all users" & vbLf, ToolReport())
        Assert.Equal(True, state("allusers"))
        Assert.Equal(False, state("debug"))
        Assert.Equal(strBest, state("mceregbest"))
    End Sub

    <Theory>
    <InlineData(Nothing, "1", Nothing)>
    <InlineData("3.1", "1", "3.2")>
    <InlineData("6.1", "0", Nothing)>
    <InlineData(Nothing, "0", Nothing)>
    Public Sub Install_OutsideTheVersionRange_RefusesWithMCEOnlyElseSkipsTheTool(ByVal Ident As String, ByVal MCEOnly As String, ByVal MinVers As String)
        ' Nothing means no Media Center, 3.1 falls below minvers 3.2, and 6.1 lies outside the
        ' range, so each case either throws or installs with an empty mceregbest.
        SetVersion(Ident)
        AppFile("reg.xml")
        Dim installer As MCECustomRegApp.RegMCE = NewInstaller("mcereg", "reg.xml", "mceonly", MCEOnly)
        If MinVers IsNot Nothing Then installer.Context.Parameters("minvers") = MinVers
        Dim state As New Hashtable()
        If MCEOnly = "1" Then
            Dim ex As InstallException = Assert.Throws(Of InstallException)(Sub() installer.Install(state))
            Assert.StartsWith("This AddIn does not support your currently installed Version", ex.Message)
        Else
            installer.Install(state)
            Assert.Equal("", state("mceregbest"))
        End If
        ' In every case the tool must not have run.
        Assert.Equal("", ToolReport())
    End Sub

    <Fact>
    Public Sub Uninstall_UnregistersTheSavedFile_AndSkipsAnEmptyPath()
        Dim strFile As String = AppFile("reg.xml")
        ' An empty mceregbest must not run the tool, and allusers False yields "for the current
        ' user" on the second run.
        Dim state As New Hashtable() From {{"allusers", False}, {"debug", False}, {"mceregbest", ""}}
        NewInstaller().Uninstall(state)
        Assert.Equal("", ToolReport())
        state("mceregbest") = strFile
        NewInstaller().Uninstall(state)
        Assert.Equal("RegisterMCEApp: unregistered 'reg.xml' from '" & strFile & "' for the current user" & vbLf, ToolReport())
    End Sub

    <Fact>
    Public Sub Install_ToolExitingNonZero_Aborts()
        Dim ex As InstallException = Assert.Throws(Of InstallException)(Sub() NewInstaller("mcereg", "missing.xml").Install(New Hashtable()))
        Assert.Equal("The Installer was unable to Register this Addin with Media Center", ex.Message)
        Assert.StartsWith("RegisterMCEApp: cannot load", ToolReport())
    End Sub

    <Fact>
    Public Sub GetBestRegPath_TakesLanguageVersion_ThenVersionLanguage_ThenVersion_ThenLanguage_ThenTheBase()
        Dim installer As MCECustomRegApp.RegMCE = NewInstaller()
        Dim strBase As String = Path.Combine(AppDir, "reg.XML")
        Dim candidates As String() = {"reg_en_31.xml", "reg_31_en.xml", "reg_31.xml", "reg_en.xml"}
        For Each strName As String In candidates
            AppFile(strName)
        Next
        ' Candidates are listed from highest to lowest rank, so each pass checks that the best
        ' remaining file wins and then deletes it.
        For Each strName As String In candidates
            Assert.Equal(Path.Combine(AppDir, strName), installer.GetBestRegPath(strBase, 3.1!, False))
            File.Delete(Path.Combine(AppDir, strName))
        Next
        ' With every variant gone, the base path comes back even though reg.XML itself was never
        ' created.
        Assert.Equal(strBase, installer.GetBestRegPath(strBase, 3.1!, False))
        AppFile("reg_31.txt")
        ' Although reg_31.txt exists, a .txt base is expected to come back unchanged.
        Assert.Equal(Path.Combine(AppDir, "reg.txt"), installer.GetBestRegPath(Path.Combine(AppDir, "reg.txt"), 3.1!, False))
    End Sub

    <Theory>
    <InlineData(0.0!, "Media Center Not Available")>
    <InlineData(2.5!, "Windows XP Media Center Edition 2002")>
    <InlineData(2.7!, "Windows XP Media Center Edition 2004")>
    <InlineData(3.0!, "Windows XP Media Center Edition 2005 (No Rollups Installed)")>
    <InlineData(3.1!, "Windows XP Media Center Edition 2005 Rollup 1")>
    <InlineData(4.0!, "Windows XP Media Center Edition 2005 Rollup 2")>
    <InlineData(4.5!, "Windows XP Media Center Edition 2005 (Post Rollup 2)")>
    <InlineData(5.0!, "Windows Vista Media Center")>
    <InlineData(5.1!, "Post Windows Vista Media Center")>
    Public Sub GetMCEVersionName_NamesEachVersionRange(ByVal Version As Single, ByVal Name As String)
        Assert.Equal(Name, NewInstaller().GetMCEVersionName(Version))
    End Sub

    <Theory>
    <InlineData("4.5", 4.5!)>
    <InlineData("-2", 1.5!)>
    <InlineData("four", 1.5!)>
    Public Sub GetRegKeyValueSingle_KeepsTheDefaultForNegativeOrNonNumericValues(ByVal Value As String, ByVal Expected As Single)
        Registry.LocalMachine.CreateSubKey(MCEKey).SetValue("Number", Value)
        Assert.Equal(Expected, NewInstaller().GetRegKeyValueSingle(MCEKey, "Number", 1.5!))
    End Sub

    <Theory>
    <InlineData(" 1 ", "1", True)>
    <InlineData("YES", "yes", True)>
    <InlineData("0", "1", False)>
    <InlineData(Nothing, "0", True)>
    Public Sub CheckContextValue_TrimsIgnoresCaseAndTakesTheDefaultForAMissingValue(ByVal Value As String, ByVal Match As String, ByVal Expected As Boolean)
        Dim installer As MCECustomRegApp.RegMCE = NewInstaller()
        If Value IsNot Nothing Then installer.Context.Parameters("flag") = Value
        Assert.Equal(Expected, installer.CheckContextValue("flag", "0", Match))
    End Sub

End Class
