' Stand-in for Media Center's registration tool, RegisterMCEApp.exe [/u] [/allusers] "file": loads
' the registration file as XML and reports on standard error what it registers or unregisters.
' A missing or malformed file is reported with exit code 1; otherwise the exit code is 0.
Module RegisterMCEApp

    Function Main(ByVal args As String()) As Integer
        Dim bolUnregister As Boolean = False
        Dim bolAllUsers As Boolean = False
        Dim strFile As String = ""
        For Each strArg As String In args
            Select Case strArg.ToLower
                Case "/u"
                    bolUnregister = True
                Case "/allusers"
                    bolAllUsers = True
                Case Else
                    strFile = strArg
            End Select
        Next
        Dim doc As New XmlDocument()
        Try
            doc.LoadXml(File.ReadAllText(strFile))
        Catch ex As Exception
            Console.Error.WriteLine("RegisterMCEApp: cannot load '" & strFile & "': " & ex.Message)
            Return 1
        End Try
        Console.Error.WriteLine("RegisterMCEApp: " & IIf(bolUnregister, "unregistered", "registered") & _
                                " '" & doc.DocumentElement.GetAttribute("title") & "' from '" & strFile & _
                                "' for " & IIf(bolAllUsers, "all users", "the current user"))
        Return 0
    End Function

End Module
