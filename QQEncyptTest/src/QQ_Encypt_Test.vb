''' <summary>
''' Reads a QQ number, password and verification code from the console, then prints what
''' QQMd5.Encrypt returns for them.
''' </summary>
Module QQ_Encypt_Test

    Sub Main()
        Console.Write("请输入QQ号：")
        Dim qq As String = Console.ReadLine

        Console.Write("请输入QQ密码：")
        Dim pwd As String = Console.ReadLine

        Console.Write("请返回的验证码：")
        Dim ckstr As String = Console.ReadLine

        Console.WriteLine()
        Console.WriteLine(Global.QQ.QQMd5.Encrypt(qq, pwd, ckstr))
        ' Waits for Enter so the printed result stays visible.
        Console.ReadLine()
    End Sub

End Module
