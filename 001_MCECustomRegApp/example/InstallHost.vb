' Does an installer host's part for RegMCE: fills its Context from the /key=value arguments and
' the installer assembly's path, then installs, saving the state beside the assembly, or with /u
' uninstalls from that saved state.
Module InstallHost

    Function Main(ByVal args As String()) As Integer
        Dim installer As New MCECustomRegApp.RegMCE()
        Dim strAssembly As String = GetType(MCECustomRegApp.RegMCE).Assembly.Location
        ' The state file sits beside the assembly under the same name with an .InstallState
        ' extension, so an uninstall must run against the same assembly location as the install
        ' that wrote it.
        Dim strStateFile As String = Path.ChangeExtension(strAssembly, ".InstallState")
        Dim formatter As New BinaryFormatter()
        Dim bolUninstall As Boolean = False
        installer.Context = New InstallContext()
        For Each strArg As String In args
            ' ToLower lets "/U" count as the uninstall switch too.
            If strArg.ToLower = "/u" Then
                bolUninstall = True
            ElseIf strArg.StartsWith("/") AndAlso strArg.Contains("=") Then
                ' The key is the text between the leading "/" and the first "=", and the value is
                ' everything after it, so "/a=b=c" stores "b=c" under "a"; other arguments are
                ' ignored.
                installer.Context.Parameters(strArg.Substring(1, strArg.IndexOf("=") - 1)) = strArg.Substring(strArg.IndexOf("=") + 1)
            End If
        Next
        ' An /assemblypath argument wins; otherwise the module's own location is used with
        ' backslash separators.
        If installer.Context.Parameters("assemblypath") Is Nothing Then
            installer.Context.Parameters("assemblypath") = strAssembly.Replace("/", "\")
        End If
        Try
            If bolUninstall Then
                Using stream As FileStream = File.OpenRead(strStateFile)
                    installer.Uninstall(CType(formatter.Deserialize(stream), IDictionary))
                End Using
                ' The state file is deleted only after Uninstall returns without throwing.
                File.Delete(strStateFile)
                Console.WriteLine("Uninstalled")
            Else
                Dim state As New Hashtable()
                ' Install fills the Hashtable, which is written to disk only if Install returns
                ' normally, so a failed install writes no new state file.
                installer.Install(state)
                Using stream As FileStream = File.Create(strStateFile)
                    formatter.Serialize(stream, state)
                End Using
                Console.WriteLine("Installed, state saved in " & strStateFile)
            End If
        Catch ex As InstallException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
