' Example: does the web server's part for the library, as a page of the site would call it.
' The current folder is the site root; the first argument names the oath function, the rest are its arguments.
Module Example
    Sub Main(ByVal args() As String)
        AppDomain.CurrentDomain.SetData(".appPath", Directory.GetCurrentDirectory())
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("", "", Console.Out))
        Select Case args(0)
            Case "MD5Encrypt"
                Console.WriteLine(oath_enc.MD5Encrypt(args(1)))
            Case "strEncrypt"
                Console.WriteLine(oath_enc.strEncrypt(args(1)))
            Case "strDecrypt"
                Console.WriteLine(oath_enc.strDecrypt(args(1)))
            Case "checkUser"
                Console.WriteLine(oath_user.checkUser(args(1), args(2)))
            Case "checkerUserName"
                Console.WriteLine(oath_user.checkerUserName(args(1)))
            Case "checkCode"
                Console.WriteLine(oath_user.checkCode(args(1)))
            Case "addUser"
                If args.Length > 3 Then
                    oath_user.addUser(args(1), args(2), args(3))
                Else
                    oath_user.addUser(args(1), args(2))
                End If
        End Select
    End Sub
End Module
