Imports System.Xml
Imports System.Web.Security
Imports System.Web

Public Class oath_enc
    ''' <summary>
    ''' 生成MD5密码的函数
    ''' </summary>
    ''' <param name="PasswordString">加密前的初始密码</param>
    ''' <returns>生成的MD5密码字符串</returns>
    Public Shared Function MD5Encrypt(ByVal PasswordString As String) As String
        ' HashPasswordForStoringInConfigFile returns the MD5 digest as an uppercase hexadecimal
        ' string, 32 characters long, so stored values can be compared as plain strings.
        Dim encryptedPassword As String = FormsAuthentication.HashPasswordForStoringInConfigFile(PasswordString, "MD5")
        Return encryptedPassword
    End Function
    ''' <summary>
    ''' Base64-encodes the string's bytes in Encoding.Default, the system code page; for example
    ''' "ab" gives bytes 61 62 and the result "YWI=". strDecrypt reverses this exactly only for
    ''' characters that code page can represent.
    ''' </summary>
    Public Shared Function strEncrypt(ByVal PasswordString As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(PasswordString))
    End Function
    ''' <summary>
    ''' Convert.FromBase64String throws a FormatException when the input is not valid Base64.
    ''' </summary>
    Public Shared Function strDecrypt(ByVal PasswordString As String) As String
        Return System.Text.Encoding.Default.GetString(Convert.FromBase64String(PasswordString))
    End Function
End Class

''' <summary>
''' Each method reloads /config/user.xml, resolved through MapPath. The root UserList holds user
''' elements with name and password attributes and reg elements with a code attribute.
''' </summary>
Public Class oath_user
    Public Shared Function checkUser(ByVal user_name As String, ByVal user_password As String) As Boolean
        Dim user_xml As New Xml.XmlDocument
        user_xml.Load(HttpContext.Current.Server.MapPath("/config/user.xml"))
        ' The value is the last index, so an empty list gives -1 and the loop body never runs. If
        ' there is no UserList root, SelectSingleNode returns Nothing and the next call throws.
        Dim user_count As Integer = user_xml.SelectSingleNode("UserList").SelectNodes("user").Count - 1
        Dim xmlUserName As String
        Dim xmlUserPassword As String
        Dim i As Integer
     
        For i = 0 To user_count
            xmlUserName = user_xml.SelectSingleNode("UserList").SelectNodes("user")(i).Attributes("name").Value
            xmlUserPassword = user_xml.SelectSingleNode("UserList").SelectNodes("user")(i).Attributes("password").Value
            ' Names match ignoring case, so "Admin" matches "admin". Passwords must match exactly,
            ' in whatever form addUser stored them.
            If String.Compare(user_name, xmlUserName, True) = 0 AndAlso String.Compare(user_password, xmlUserPassword, False) = 0 Then
                Return True
            End If

        Next
        Return False
    End Function
    Public Shared Function checkerUserName(ByVal user_name As String) As Boolean
        Dim user_xml As New Xml.XmlDocument
        user_xml.Load(HttpContext.Current.Server.MapPath("/config/user.xml"))
        Dim user_count As Integer = user_xml.SelectSingleNode("UserList").SelectNodes("user").Count - 1
        Dim xmlUserName As String
        Dim i As Integer
        For i = 0 To user_count
            xmlUserName = user_xml.SelectSingleNode("UserList").SelectNodes("user")(i).Attributes("name").Value
            If String.Compare(user_name, xmlUserName, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Shared Function checkCode(ByVal code As String) As Boolean
        Dim user_xml As New Xml.XmlDocument
        user_xml.Load(HttpContext.Current.Server.MapPath("/config/user.xml"))
        Dim code_count As Integer = user_xml.SelectSingleNode("UserList").SelectNodes("reg").Count - 1
        Dim xmlCode As String
        Dim i As Integer
        For i = 0 To code_count
            xmlCode = user_xml.SelectSingleNode("UserList").SelectNodes("reg")(i).Attributes("code").Value
            ' Registration codes are compared case-sensitively.
            If String.Compare(code, xmlCode, False) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Serializes addUser calls within this process so two load-modify-save cycles cannot
    ''' interleave; the check methods read without taking it.
    ''' </summary>
    Private Shared ReadOnly userLock As New Object

    ''' <summary>
    ''' Appends the user without looking for an existing name; checkerUserName is the separate
    ''' existence check.
    ''' </summary>
    Public Shared Sub addUser(ByVal userName As String, ByVal userPasss As String, Optional ByVal regCode As String = "")
        SyncLock userLock
            Try
                Dim xmlCode As String
                Dim user_xml As New Xml.XmlDocument
                user_xml.Load(HttpContext.Current.Server.MapPath("/config/user.xml"))
                Dim UserList As Xml.XmlNode = user_xml.SelectSingleNode("UserList")
                Dim xmlChildNode_user As Xml.XmlElement
                xmlChildNode_user = user_xml.CreateElement("user")
                xmlChildNode_user.SetAttribute("name", userName)
                xmlChildNode_user.SetAttribute("password", userPasss)
                UserList.AppendChild(xmlChildNode_user)
                If regCode <> "" Then
                    ' Counting down keeps the indices of unvisited nodes valid while matches are
                    ' removed. For codes [A,B,A] and regCode A: i=2 removes the last one, i=1
                    ' keeps B, and i=0 removes the first.
                    For i As Integer = user_xml.SelectSingleNode("UserList").SelectNodes("reg").Count - 1 To 0 Step -1
                        xmlCode = user_xml.SelectSingleNode("UserList").SelectNodes("reg")(i).Attributes("code").Value
                        If xmlCode = regCode Then
                            user_xml.SelectSingleNode("UserList").RemoveChild(user_xml.SelectSingleNode("UserList").SelectNodes("reg")(i))
                        End If
                    Next
                End If
                ' Nothing reaches the file until this Save, so a failure earlier leaves user.xml
                ' unchanged.
                user_xml.Save(HttpContext.Current.Server.MapPath("/config/user.xml"))
            Catch ex As Exception
                ' Only the message is kept, so callers see a plain Exception without the original
                ' type or stack trace.
                Throw New Exception(ex.Message)
            End Try
        End SyncLock
    End Sub

End Class
