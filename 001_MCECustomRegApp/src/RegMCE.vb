' Registers or unregisters a Media Center add-in while the add-in is installed or uninstalled. On
' install, ProcessInstall reads its settings from the installer context parameters and reads the
' installed Media Center version from the registry. It picks the best-matching registration XML
' file next to the assembly and, if the version is in range, runs RegisterMCEApp.exe on that file.
' The chosen path and the all-users and debug flags go into the saved state, and uninstall reads
' them back to unregister with the same file and scope. Context helpers fall back to defaults when
' a parameter is missing or unparsable.
Imports System.Diagnostics
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.IO
Imports System.Globalization
Imports Microsoft.Win32

<RunInstaller(True)> Public Class RegMCE
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Container created by InitializeComponent and released in Dispose when disposing is True.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Context parameter names; flg_AllUsers, flg_ShowDebug and flg_MCEFilePathBest are also the
    ''' keys written to and read from the saved-state dictionary, so install and uninstall must use
    ''' the same constants.
    ''' </summary>
    Private Const flg_AllUsers As String = "allusers"
    Private Const flg_MCEFilePath As String = "mcereg"
    Private Const flg_MCEFilePathBest As String = "mceregbest"
    Private Const flg_MinVersion As String = "minvers"
    Private Const flg_MaxVersion As String = "maxvers"
    Private Const flg_MCEOnly As String = "mceonly"
    Private Const flg_CheckAdmin As String = "checkadmin"
    Private Const flg_AssemblyPath As String = "assemblypath"
    Private Const flg_ShowDebug As String = "debug"

    ''' <summary>
    ''' Version numbers compared with the parsed registry Ident value; GetMCEVersion also returns 0
    ''' when no version can be read, so vers_MCE2002 matches that case too.
    ''' </summary>
    Private Const vers_MCE2002 As Single = 0.0!
    Private Const vers_MCE2004 As Single = 2.7!
    Private Const vers_MCE2004B As Single = 2.8!
    Private Const vers_MCE2005 As Single = 3.0!
    Private Const vers_MCE2005RU1 As Single = 3.1!
    Private Const vers_MCE2005RU2 As Single = 4.0!
    Private Const vers_MCEVista As Single = 5.0!

    ''' <summary>
    ''' HKLM key whose Ident string value holds the Media Center version, for example "5.0".
    ''' </summary>
    Private Const reg_MCEVersionKeyPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center"
    Private Const reg_IdentKey As String = "Ident"

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#Region " Install/Uninstall Methods "
    Sub New()
        Call InitializeComponent()
    End Sub

    ''' <summary>
    ''' Any exception from the file check, such as for a malformed path, is reported as a missing
    ''' file, so GetBestRegPath just moves on to its next candidate.
    ''' </summary>
    Public Function FileExists(ByVal FullPath As String) As Boolean
        Dim foundFile As Boolean
        Try
            foundFile = My.Computer.FileSystem.FileExists(FullPath)
        Catch ex As Exception
            foundFile = False
        End Try
        Return foundFile
    End Function

    ''' <summary>
    ''' Only paths ending in .XML (any case) are varied; anything else, or any exception, returns
    ''' BasePath unchanged.
    ''' </summary>
    Public Function GetBestRegPath(ByVal BasePath As String, ByVal iMCEVersion As Single, ByVal ShowDebug As Boolean) As String
        Dim strVersion As String
        Dim strBasePath As String
        Dim strLanguageCode As String
        Dim NewPath As String
        strBasePath = BasePath
        NewPath = strBasePath
        Try
            If strBasePath.EndsWith(".XML", StringComparison.InvariantCultureIgnoreCase) Then
                ' Drops the four-character ".xml" extension so the language and version suffixes
                ' can be inserted before it.
                strBasePath = strBasePath.Substring(0, strBasePath.Length - 4)
                strLanguageCode = CultureInfo.CurrentCulture.TwoLetterISOLanguageName
                ' Version code is the version times ten in two digits: 3.1 gives "31", 4.0 gives
                ' "40" and 0 gives "00".
                strVersion = (iMCEVersion * 10.0).ToString("00")
                If ShowDebug Then
                    MsgBox("Specs: BasePath='" & BasePath & "'" & vbCrLf & " Current Version : " & _
                            iMCEVersion.ToString("##0.0##") & " (" & GetMCEVersionName(iMCEVersion) & ")" & vbCrLf & _
                            "Language Code: '" & strLanguageCode & "'" & vbCrLf & " Version Code : '" & strVersion & "'")
                End If
                ' Candidates are tried from most to least specific. For base "C:\App\reg.xml",
                ' language "en" and version 3.1 the order is reg_en_31.xml, reg_31_en.xml,
                ' reg_31.xml, reg_en.xml; if none exists, the plain base path is kept.
                If FileExists(strBasePath & "_" & strLanguageCode & "_" & strVersion & ".xml") Then
                    NewPath = strBasePath & "_" & strLanguageCode & "_" & strVersion & ".xml"
                    If ShowDebug Then MsgBox("Found New File : '" & NewPath & "'")
                ElseIf FileExists(strBasePath & "_" & strVersion & "_" & strLanguageCode & ".xml") Then
                    NewPath = strBasePath & "_" & strVersion & "_" & strLanguageCode & ".xml"
                    If ShowDebug Then MsgBox("Found New File : '" & NewPath & "'")
                ElseIf FileExists(strBasePath & "_" & strVersion & ".xml") Then
                    NewPath = strBasePath & "_" & strVersion & ".xml"
                    If ShowDebug Then MsgBox("Found New File : '" & NewPath & "'")
                ElseIf FileExists(strBasePath & "_" & strLanguageCode & ".xml") Then
                    NewPath = strBasePath & "_" & strLanguageCode & ".xml"
                    If ShowDebug Then MsgBox("Found New File : '" & NewPath & "'")
                End If
            End If
        Catch ex As Exception
            If ShowDebug Then MsgBox("Error Getting BestRegPath :" & ex.Message)
            NewPath = BasePath
        End Try
        Return NewPath

    End Function

    ''' <summary>
    ''' Install and Uninstall share ProcessInstall, which calls the base method itself after filling
    ''' or reading the state dictionary.
    ''' </summary>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        Call ProcessInstall(True, stateSaver)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        Call ProcessInstall(False, savedState)
    End Sub

    ''' <summary>
    ''' With IsInstall True, settings come from context parameters and are stored in stateSaver.
    ''' With False, they come from the state saved at install, so this must run after a matching
    ''' install.
    ''' </summary>
    Public Sub ProcessInstall(ByVal IsInstall As Boolean, ByVal stateSaver As Collections.IDictionary)
        Dim bolInstallAllUsers As Boolean
        Dim bolForceMCE As Boolean
        Dim bolShowDebug As Boolean
        Dim sngMinVersion As Single
        Dim sngMaxVersion As Single
        Dim bolInstallMCE As Boolean
        Dim strFilePath As String
        Dim strAssemblyPath As String
        Dim iMCEVersion As Single
        Dim strMCEFilePathBest As String
        Dim bolCheckAdmin As Boolean
        Dim strParamInfo As String
        Dim strKey As String
        Try
            ' Defaults used on uninstall, where only the saved-state values below replace them.
            bolInstallAllUsers = True
            bolShowDebug = False
            strFilePath = ""
            strAssemblyPath = ""
            bolForceMCE = True
            sngMinVersion = vers_MCE2005
            sngMaxVersion = 6.0!
            bolCheckAdmin = False
            bolInstallMCE = False
            strAssemblyPath = GetContextString(flg_AssemblyPath, "")
            ' Keeps the folder part of the assembly path. A path with no backslash makes Substring
            ' throw, and the outer Catch turns that into an InstallException.
            strAssemblyPath = strAssemblyPath.Substring(0, strAssemblyPath.LastIndexOf("\"))
            strAssemblyPath += IIf(strAssemblyPath.EndsWith("\"), "", "\")
            strMCEFilePathBest = ""
            iMCEVersion = GetMCEVersion()
            If IsInstall Then
                ' Flags count as set only when the parameter equals "1", so by default the install
                ' is per-user, does not require Media Center, and shows no debug messages.
                bolInstallAllUsers = CheckContextValue(flg_AllUsers, "0", "1")
                strFilePath = GetContextString(flg_MCEFilePath, "")
                bolForceMCE = CheckContextValue(flg_MCEOnly, "0", "1")
                bolShowDebug = CheckContextValue(flg_ShowDebug, "0", "1")
                ' Supported range defaults to 3.0 through 6.0 inclusive.
                sngMinVersion = GetContextSingle(flg_MinVersion, vers_MCE2005)
                sngMaxVersion = GetContextSingle(flg_MaxVersion, 6.0!)
                bolCheckAdmin = CheckContextValue(flg_CheckAdmin, "0", "1")
                If bolShowDebug Then
                    MsgBox(" Current Version : " & iMCEVersion.ToString("0.0") & _
                            vbCrLf & "  Reg File : '" & strFilePath.ToString & _
                            "'" & vbCrLf & "  Assembly File : '" & strAssemblyPath.ToString & _
                            "'" & vbCrLf & "  Force MCE : " & bolForceMCE.ToString & _
                            vbCrLf & "  All Users : " & bolInstallAllUsers.ToString & _
                            vbCrLf & "  Force Admin : " & bolCheckAdmin.ToString & _
                            vbCrLf & "  Min Version : " & sngMinVersion.ToString("0.0") & _
                            vbCrLf & "  Max Version : " & sngMaxVersion.ToString("0.0"))
                End If
                ' Relative mcereg file name is resolved against the assembly's folder before the
                ' language/version variants are searched.
                strMCEFilePathBest = GetBestRegPath(strAssemblyPath & strFilePath, iMCEVersion, bolShowDebug)
            Else
                ' Uninstall reuses the all-users scope and exact file chosen at install, not a
                ' fresh search, so it unregisters what was registered.
                bolInstallAllUsers = CBool(stateSaver.Item(flg_AllUsers))
                bolShowDebug = CBool(stateSaver.Item(flg_ShowDebug))
                strMCEFilePathBest = CStr(stateSaver.Item(flg_MCEFilePathBest))
                If bolShowDebug Then
                    MsgBox(" Current Version : " & iMCEVersion.ToString("0.0") & _
                            vbCrLf & "  Path : '" & strMCEFilePathBest.ToString & _
                            "'" & vbCrLf & "  All Users : " & bolInstallAllUsers.ToString & _
                            vbCrLf & "  Force Admin : " & bolCheckAdmin.ToString)
                End If
            End If
            strParamInfo = "Param Keys : " & vbCrLf
            For Each strKey In Context.Parameters.Keys
                strParamInfo &= " " & strKey & " = '" & Context.Parameters(strKey) & "'" & vbCrLf
            Next
            If bolShowDebug Then MsgBox(strParamInfo)
            ' Version 0 means Media Center was not detected. In that case, or when the version is
            ' outside [min, max], install fails only if mceonly=1; otherwise registration is
            ' skipped and the install continues.
            If iMCEVersion > 0.0 Then
                If iMCEVersion >= sngMinVersion AndAlso iMCEVersion <= sngMaxVersion Then
                    If IsInstall Then
                        bolInstallMCE = True
                    End If
                Else
                    If IsInstall Then
                        If bolForceMCE Then
                            Throw New InstallException("This AddIn does not support your currently installed Version of Media Center. Please refer to the relevant Website/Documentation for More Information.")
                        End If
                    End If
                End If
            Else
                If IsInstall Then
                    If bolForceMCE Then
                        Throw New InstallException("This AddIn does not support your currently installed Version of Media Center. Please refer to the relevant Website/Documentation for More Information.")
                    End If
                End If
            End If


            If IsInstall Then
                ' An empty file path is saved when registration was skipped, so the Length > 4
                ' check below makes the later uninstall skip unregistering too.
                stateSaver.Add(flg_AllUsers, bolInstallAllUsers)
                stateSaver.Add(flg_ShowDebug, bolShowDebug)
                If bolInstallMCE Then
                    stateSaver.Add(flg_MCEFilePathBest, strMCEFilePathBest)
                Else
                    stateSaver.Add(flg_MCEFilePathBest, "")
                End If
                MyBase.Install(stateSaver)
            Else
                MyBase.Uninstall(stateSaver)
            End If

            ' On uninstall this condition always holds; whether anything runs then depends only on
            ' the saved path length.
            If (IsInstall AndAlso bolInstallMCE) Or _
                Not (IsInstall) Then
                If strMCEFilePathBest.Length > 4 Then
                    If bolShowDebug Then
                        MsgBox("Performing Action : " & IIf(IsInstall, "Installation", "Uninstall"))
                    End If
                    ' A nonzero exit code from RegisterMCEApp.exe aborts the install or uninstall
                    ' with an InstallException.
                    If CallRegisterMCEApp(IsInstall, bolInstallAllUsers, strMCEFilePathBest, bolShowDebug) <> 0 Then
                        Throw New InstallException("The Installer was unable to Register this Addin with Media Center")
                    Else
                        If bolShowDebug Then MsgBox("Installation Successfull")
                    End If
                End If
            Else
                If bolShowDebug Then
                    MsgBox("Skipping Media Center Installation")
                End If
            End If
        Catch ex As InstallException
            ' Installer errors raised above pass through; any other exception is wrapped with its
            ' message and stack trace.
            Throw ex
        Catch ex As Exception
            Throw New InstallException("Error at : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs %windir%\eHome\RegisterMCEApp.exe and blocks until it exits, returning its exit code.
    ''' For an all-users uninstall the arguments are: /u /allusers "path".
    ''' </summary>
    Private Function CallRegisterMCEApp(ByVal IsRegistration As Boolean, ByVal InstallAllUsers As Boolean, ByVal RegFileName As String, ByVal ShowDebug As Boolean) As Integer
        Dim p As ProcessStartInfo
        Dim pr As Process
        Dim strCommandLine As String
        Dim strPath As String = System.Environment.GetEnvironmentVariable("windir")
        strCommandLine = ""
        strPath += IIf(strPath.EndsWith("\"), "", "\") & "eHome\RegisterMCEApp.exe"
        If Not IsRegistration Then
            ' Each switch is prefixed with a space only when earlier text exists, so the arguments
            ' stay single-space separated.
            strCommandLine += IIf(strCommandLine <> "", " ", "") & "/u"
        End If
        If InstallAllUsers Then
            strCommandLine += IIf(strCommandLine <> "", " ", "") & "/allusers"
        End If
        ' File path is quoted so folders containing spaces are passed as one argument.
        strCommandLine += IIf(strCommandLine <> "", " ", "") & """" & RegFileName & """"

        If ShowDebug Then
            MsgBox("Doing Installation : " &
                   vbCrLf &
                   "strPath='" & strPath & "'" & vbCrLf &
                   "strCommandLine='" & strCommandLine & "'")
        End If

        p = New ProcessStartInfo(strPath, strCommandLine)
        p.RedirectStandardOutput = True
        ' UseShellExecute must be False for RedirectStandardOutput; CreateNoWindow hides the
        ' console.
        p.UseShellExecute = False
        p.CreateNoWindow = True
        pr = New Process()

        pr.StartInfo = p
        pr.Start()

        pr.WaitForExit()
        If ShowDebug Then
            MsgBox("Resulting Exit Code : " & _
                    pr.ExitCode.ToString)
        End If
        CallRegisterMCEApp = pr.ExitCode
        pr.Close()
    End Function

#End Region


    ''' <summary>
    ''' Ident is parsed with the invariant culture so "3.1" reads the same under any regional
    ''' settings; a missing key, empty value or parse error leaves 0.
    ''' </summary>
    Public Function GetMCEVersion() As Single
        Dim MCEVersion As Single = 0.0!
        Try
            Using objMCEInstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey(reg_MCEVersionKeyPath)
                If objMCEInstallKey IsNot Nothing Then
                    Dim vMCEInfo As String = TryCast(objMCEInstallKey.GetValue(reg_IdentKey), String)
                    If Not (vMCEInfo Is Nothing) AndAlso vMCEInfo.Length <> 0 Then
                        MCEVersion = Single.Parse(vMCEInfo, NumberFormatInfo.InvariantInfo)
                    End If
                End If
            End Using
        Catch ex As Exception
            'Do Nothing on Error
        End Try
        Return MCEVersion
    End Function

    ''' <summary>
    ''' Select Case uses the first matching branch. 2.7 and 2.8 map to 2004 before the range test,
    ''' values above 0 and below 2.7 map to 2002, and 0 keeps the default text.
    ''' </summary>
    Public Function GetMCEVersionName(ByVal iMCEVersion As Single) As String
        Dim VersionName As String = "Media Center Not Available"
        Select Case iMCEVersion
            Case vers_MCE2004, vers_MCE2004B
                VersionName = "Windows XP Media Center Edition 2004"
            Case vers_MCE2002 To vers_MCE2004
                If iMCEVersion > 0.0 Then
                    VersionName = "Windows XP Media Center Edition 2002"
                End If
            Case vers_MCE2005
                VersionName = "Windows XP Media Center Edition 2005 (No Rollups Installed)"
            Case vers_MCE2005RU1
                VersionName = "Windows XP Media Center Edition 2005 Rollup 1"
            Case vers_MCE2005RU2
                VersionName = "Windows XP Media Center Edition 2005 Rollup 2"
            ' Covers 4.01 through 4.9999. Values between the listed cases, such as 3.5 or 4.005,
            ' match no branch and return "Media Center Not Available".
            Case vers_MCE2005RU2 + 0.01! To vers_MCE2005RU2 + 0.9999!
                VersionName = "Windows XP Media Center Edition 2005 (Post Rollup 2)"
            Case vers_MCEVista
                VersionName = "Windows Vista Media Center"
            Case Is > vers_MCEVista
                VersionName = "Post Windows Vista Media Center"
        End Select
        Return VersionName
    End Function

#Region " Context Retrieval "
    ''' <summary>
    ''' Returns DefaultValue when the HKLM key or value is missing, is not a string, is empty, or
    ''' cannot be read.
    ''' </summary>
    Public Function GetRegKeyValue(ByVal Path As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim strResult As String = DefaultValue
        Try
            Using objMCEInstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey(Path)
                If objMCEInstallKey IsNot Nothing Then
                    Dim vMCEInfo As String = TryCast(objMCEInstallKey.GetValue(Key), String)
                    If Not (vMCEInfo Is Nothing) Then
                        If vMCEInfo.Length > 0 Then
                            strResult = vMCEInfo
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            strResult = DefaultValue
        End Try
        Return strResult
    End Function

    Public Function GetRegKeyValueSingle(ByVal Path As String, ByVal Key As String, ByVal DefaultValue As Single) As Single
        Dim sngResult As Single = DefaultValue
        Try
            ' Default is formatted to a string so a missing value flows through the same parse
            ' path; negative parsed values are ignored and the default kept.
            Dim s As String = GetRegKeyValue(Path, Key, sngResult.ToString("######0.0#####"))
            If IsNumeric(s) Then
                Dim theValue As Single = Single.Parse(s, NumberFormatInfo.InvariantInfo)
                If theValue >= 0 Then
                    sngResult = theValue
                End If
            End If
        Catch ex As Exception

        End Try
        Return sngResult
    End Function

    ''' <summary>
    ''' Missing parameters come back as Nothing from Context.Parameters, which maps to DefaultValue;
    ''' an empty string is returned as is.
    ''' </summary>
    Public Function GetContextString(ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim strResult As String = DefaultValue
        Try
            strResult = Context.Parameters(KeyName)
            If strResult Is Nothing Then
                strResult = DefaultValue
            End If
        Catch ex As Exception
            strResult = DefaultValue
        End Try
        Return strResult
    End Function

    Public Function GetContextInt(ByVal KeyName As String, ByVal DefaultValue As Integer) As Integer
        Dim intResult As Integer = DefaultValue
        Try
            ' Non-numeric text keeps the default; numeric text passes through CInt, which rounds
            ' fractions, and any conversion error also restores the default.
            Dim strValue As String = GetContextString(KeyName, DefaultValue.ToString())
            If strValue IsNot Nothing Then
                If IsNumeric(strValue) Then
                    intResult = CInt(strValue)
                End If
            End If
        Catch ex As Exception
            intResult = DefaultValue
        End Try
        Return intResult
    End Function

    Public Function GetContextSingle(ByVal KeyName As String, ByVal DefaultValue As Single) As Single
        Dim sngResult As Single = DefaultValue
        Try
            ' Parses with the current culture, unlike GetMCEVersion, so the decimal separator
            ' expected in minvers/maxvers follows the machine's regional settings.
            Dim s As String = GetContextString(KeyName, DefaultValue.ToString())
            If s IsNot Nothing Then
                If IsNumeric(s) Then
                    sngResult = Single.Parse(s)
                End If
            End If
        Catch ex As Exception
            sngResult = DefaultValue
        End Try
        Return sngResult
    End Function

    Public Function CheckContextValue(ByVal KeyName As String, ByVal DefaultValue As String, ByVal MatchValue As String) As Boolean
        Dim bolResult As Boolean = False
        Try
            Dim strValue As String = GetContextString(KeyName, DefaultValue)
            ' Comparison ignores surrounding spaces and case, so " 1 " matches "1" but "true" or
            ' "yes" does not; any error returns False.
            bolResult = (strValue.Trim.ToLower = MatchValue.Trim.ToLower)
        Catch ex As Exception
            bolResult = False
        End Try
        Return bolResult
    End Function
#End Region

End Class
