' Runs a console bot. It reads settings from Robot_Config.xml beside the executable into the
' module's public fields, optionally loads a plug-in assembly by reflection, then builds a
' WebQQ_Client from those fields, logs it in and polls it in an endless loop. Load_Configuration
' must run first, because the client constructor and the plug-in call read what it fills.
Imports WebQQ_Interface
Imports Newtonsoft.Json.Linq
Imports System.Xml
Module Module_Main
    ''' <summary>
    ''' Typed as Object so members are called late-bound; stays Nothing when loading fails or no
    ''' type named AI exists, which Main checks before calling Init.
    ''' </summary>
    Public AI_MainClass As Object = Nothing
    Public QQ_Number As String
    Public QQ_Password As String
    Public AI As String
    Public CMD_Password As String
    Public CMD_Head As String
    Public clientId As String
    Public Client As WebQQ_Interface.WebQQ_Client
    Sub Main()
        Load_Configuration()
        If Not Check_Network() Then
            Show_Log("网络不可用")
            Return
        End If
        Client = New WebQQ_Client(QQ_Number, QQ_Password, clientId, CMD_Head)
        If Not Client.Login() Then
            Show_Log("登录失败：" & Client.Login_Message)
            Return
        End If
        Show_Log(Client.Login_Message)
        If AI_MainClass IsNot Nothing Then Show_Text(AI_MainClass.Init(Client))
        ' This loop never exits; the program runs until it is stopped from outside.
        Do
            Client.Poll()
        Loop
    End Sub
    Public Sub Load_Configuration()
        ' Seeds Rnd from the timer so the fallback client id differs between runs.
        Randomize()
        Dim Config As New System.Xml.XmlDocument
        Config.Load(My.Application.Info.DirectoryPath & "\" & "Robot_Config.xml")
        ' Each lookup below throws if its child element is missing, because InnerText is read from
        ' Nothing.
        Dim Config_Lastnode As System.Xml.XmlNode = Config.LastChild
        QQ_Number = Config_Lastnode.SelectSingleNode("QQ").InnerText
        QQ_Password = Config_Lastnode.SelectSingleNode("Password").InnerText
        clientId = Config_Lastnode.SelectSingleNode("ClientID").InnerText
        AI = Config_Lastnode.SelectSingleNode("AI").InnerText
        CMD_Password = Config_Lastnode.SelectSingleNode("CMD_Password").InnerText
        CMD_Head = Config_Lastnode.SelectSingleNode("CMD_Head").InnerText
        ' Rnd is in [0, 1), so the generated id is a whole number in [800000, 900000).
        If clientId = "" Then clientId = CStr(800000 + Int(Rnd() * 100000))
        Try
            Dim AI_Main As System.Reflection.Assembly
            AI_Main = Reflection.Assembly.LoadFile(My.Application.Info.DirectoryPath & "\" & AI)

            For Each AI_Type As Type In AI_Main.GetTypes
                ' Matches the simple name, so the first type called AI in any namespace is created
                ' with its parameterless constructor.
                If AI_Type.Name = "AI" Then
                    AI_MainClass = AI_Main.CreateInstance(AI_Type.FullName)
                    Exit For
                End If
            Next
        Catch ew As Exception
            ' Any load or reflection error only disables the plug-in, and the bot still runs.
            AI_MainClass = Nothing
        End Try

    End Sub
    Public Function Check_Network() As Boolean
        Return My.Computer.Network.IsAvailable
    End Function
    Private Sub Show_Text(ByVal txt As String)
        System.Console.WriteLine(txt)
    End Sub
    Private Sub Show_Log(ByVal txt As String)
        System.Console.WriteLine(txt)
    End Sub
    Private Sub Show_Message(ByVal Message As JToken)
        System.Console.WriteLine(Message.ToString())
    End Sub
End Module
