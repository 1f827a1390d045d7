''' <summary>
''' Checks the oath_enc helpers and the oath_user account rules against a throwaway site folder. The
''' constructor writes config/user.xml with one user, bob, and two registration codes, C1 and C2. It
''' then points the application path at that folder and installs a fresh HttpContext. Dispose
''' deletes the folder. xUnit builds a new instance for each test, so every test starts from the
''' same file and users added by addUser never carry over.
''' </summary>
Public Class OathTests
    Implements IDisposable

    ''' <summary>
    ''' A random folder name keeps separate test instances from sharing one user file.
    ''' </summary>
    Private ReadOnly site As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(site, "config"))
        File.WriteAllText(Path.Combine(site, "config", "user.xml"),
            "<UserList><user name=""bob"" password=""secret"" /><reg code=""C1"" /><reg code=""C2"" /></UserList>")
        AppDomain.CurrentDomain.SetData(".appPath", site)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("", "", TextWriter.Null))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(site, True)
    End Sub

    <Fact>
    Public Sub MD5EncryptGivesUpperCaseHex()
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", oath_enc.MD5Encrypt("abc"))
    End Sub

    <Fact>
    Public Sub strEncryptGivesBase64()
        Assert.Equal("aGVsbG8=", oath_enc.strEncrypt("hello"))
    End Sub

    <Fact>
    Public Sub strDecryptReadsBase64()
        Assert.Equal("hello", oath_enc.strDecrypt("aGVsbG8="))
    End Sub

    <Fact>
    Public Sub checkUserIgnoresNameCaseButNotPasswordCase()
        Assert.True(oath_user.checkUser("BOB", "secret"))
        ' Name lookup ignores case but the password must match exactly, so "Secret" fails.
        Assert.False(oath_user.checkUser("bob", "Secret"))
        Assert.False(oath_user.checkUser("amy", "secret"))
    End Sub

    <Fact>
    Public Sub checkerUserNameFindsTakenNames()
        Assert.True(oath_user.checkerUserName("Bob"))
        Assert.False(oath_user.checkerUserName("amy"))
    End Sub

    <Fact>
    Public Sub checkCodeFindsValidCodes()
        Assert.True(oath_user.checkCode("C2"))
        Assert.False(oath_user.checkCode("c2"))
    End Sub

    <Fact>
    Public Sub addUserWithCodeUsesUpThatCode()
        oath_user.addUser("amy", "pw", "C1")
        Assert.True(oath_user.checkUser("amy", "pw"))
        ' Only the code passed to addUser is used up, and C2 stays valid.
        Assert.False(oath_user.checkCode("C1"))
        Assert.True(oath_user.checkCode("C2"))
    End Sub

    <Fact>
    Public Sub addUserWithoutCodeKeepsEveryCode()
        oath_user.addUser("amy", "pw")
        Assert.True(oath_user.checkerUserName("amy"))
        Assert.True(oath_user.checkCode("C1"))
    End Sub
End Class
