Imports System.Security.Cryptography
Imports System.Text

Namespace Global.QQ

    Public Class QQMd5

        ''' <summary>
        ''' WebQQ's login hash: MD5 of (MD5 of (MD5(password) and the QQ number as 8 big-endian bytes), as
        ''' upper-case hex, and the upper-cased verify code), as upper-case hex.
        ''' </summary>
        Public Shared Function Encrypt(ByVal QQ_Number As String, ByVal Password As String, ByVal Verify_Code As String) As String
            Dim Hasher As MD5 = MD5.Create
            Dim Uin As Byte() = BitConverter.GetBytes(CLng(QQ_Number))
            If BitConverter.IsLittleEndian Then Array.Reverse(Uin)
            Dim Hash As String = Hex_String(Hasher.ComputeHash(Hasher.ComputeHash(Encoding.UTF8.GetBytes(Password)).Concat(Uin).ToArray))
            Return Hex_String(Hasher.ComputeHash(Encoding.UTF8.GetBytes(Hash & Verify_Code.ToUpper)))
        End Function

        Private Shared Function Hex_String(ByVal Bytes As Byte()) As String
            Return BitConverter.ToString(Bytes).Replace("-", "")
        End Function

    End Class

End Namespace
