Imports System.IO
Imports Newtonsoft.Json.Linq
Imports WebQQ_Interface
Imports Xunit

Public Class WebQQ_Tests

    ''' <summary>
    ''' Created once when the class is first used, so every test talks to the same running stub and
    ''' shares its queue of sent messages.
    ''' </summary>
    Private Shared ReadOnly Server As WebQQ_Server.Server = Start_Server()

    Private Shared Function Start_Server() As WebQQ_Server.Server
        ' The stub reads its accounts, friends and groups from account.json next to the test
        ' binaries.
        Dim Stub As New WebQQ_Server.Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "account.json"))
        Stub.Start()
        Return Stub
    End Function

    Private Shared Function Logged_In() As WebQQ_Client
        Dim Client As New WebQQ_Client("123456789", "abc123", "853421", "cmd.")
        ' Login_Message is the failure text, so a failed login shows the server's reason.
        Assert.True(Client.Login(), Client.Login_Message)
        Return Client
    End Function

    Private Shared Function Take_Sent() As JObject
        Dim Sent As JObject = Nothing
        ' Waits up to 5000 ms for the next message the stub received; failing the assert stops a
        ' test from reading Nothing when nothing arrived.
        Assert.True(Server.Sent.TryTake(Sent, 5000))
        Return Sent
    End Function

    <Fact>
    Public Sub Encypt_Test_Prints_The_Login_Hash()
        Dim Console_Out As TextWriter = Console.Out
        Dim Output As New StringWriter
        ' Three input lines feed the program: number, password, then verify code.
        Console.SetIn(New StringReader("123456789" & vbLf & "abc123" & vbLf & "!ABC" & vbLf))
        Console.SetOut(Output)
        Try
            Global.QQ_Encypt_Test.QQ_Encypt_Test.Main()
        Finally
            Console.SetOut(Console_Out)
        End Try
        ' Only the end of the output is checked, so any prompts printed earlier do not matter.
        Assert.EndsWith(vbLf & "15B09E2BF2495610AC209DE6C1E73A60" & Environment.NewLine, Output.ToString)
    End Sub

    <Fact>
    Public Sub Load_Configuration_Reads_The_Config_And_Finds_The_AI()
        Global.Platform_Test.Module_Main.Load_Configuration()
        Assert.Equal("123456789", Global.Platform_Test.Module_Main.QQ_Number)
        Assert.Equal("cmd.", Global.Platform_Test.Module_Main.CMD_Head)
        ' clientId must read as a number inside this range.
        Assert.InRange(CDbl(Global.Platform_Test.Module_Main.clientId), 800000, 900000)
        Assert.Equal("Rin.AI", Global.Platform_Test.Module_Main.AI_MainClass.GetType.FullName)
    End Sub

    <Fact>
    Public Sub Login_Reports_A_Wrong_Password()
        ' The password differs from the one the stub holds by one character, so login must fail
        ' and carry the server's message.
        Dim Client As New WebQQ_Client("123456789", "abc124", "853421", "cmd.")
        Assert.False(Client.Login())
        Assert.Equal("您输入的帐号或密码不正确，请重新输入。", Client.Login_Message)
    End Sub

    <Fact>
    Public Sub Login_Fills_The_Lists()
        Dim Client As WebQQ_Client = Logged_In()
        Assert.Equal({"我的好友", "同学"}, Client.Friend_List.Catagories.Select(Function(C) C.Name))
        ' Category 1 is the second one, so this checks the buddy was filed by its categories
        ' index.
        Assert.Equal("小明", Client.Friend_List.Catagories(1).Friends("10002"))
        Assert.Equal("金坷居士", Client.Friend_List.Get_Name_From_Id("10001"))
        Assert.Equal("测试群", Client.Groups("20001").Name)
        ' Lists are keyed by gid, while GCode holds the group's code.
        Assert.Equal("30001", Client.Groups.Items.Single.GCode)
    End Sub

    <Fact>
    Public Sub Messages_Reach_On_QQ_Message_Arrive()
        Dim Client As WebQQ_Client = Logged_In()
        Dim Messages As New List(Of QQ_Message)
        AddHandler Client.On_QQ_Message_Arrive, AddressOf Messages.Add
        ' The stub takes a short form "buddy uin text" or "group gid sender text", or a raw poll
        ' item in JSON as below.
        Server.Queue("buddy 10001 你好")
        Client.Poll()
        Server.Queue("group 20001 10002 大家好")
        Client.Poll()
        ' This item mixes font, face, cface, an unknown element and text, so every branch of the
        ' content parser runs once.
        Server.Queue("{""poll_type"":""message"",""value"":{""from_uin"":10001,""content"":[[""font"",{""name"":""黑体"",""size"":12,""color"":""ff0000"",""style"":[1,0,0]}],[""face"",14],[""cface"",""a.jpg""],[""shake""],""看""]}}")
        Client.Poll()

        Assert.Equal(3, Messages.Count)
        Assert.False(Messages(0).From_Group)
        Assert.Equal("10001", Messages(0).Sender)
        Assert.Equal("你好 ", Messages(0).GetString)
        Assert.Equal("宋体", Messages(0).Font.Name)
        Assert.True(Messages(1).From_Group)
        Assert.Equal({"20001", "10002", "30001"}, {Messages(1).from_uin, Messages(1).send_uin, Messages(1).group_code})
        ' The font element is absent from Contents, so four parts remain out of five elements.
        Assert.Equal({"Face", "Picture", "Unknown", "Text"}, Messages(2).Contents.Select(Function(C) C.Type.ToString))
        Assert.Equal({"14", "[""cface"",""a.jpg""]", "[""shake""]", "看"}, Messages(2).Contents.Select(Function(C) C.Value))
        ' GetString here is only the text part, without face, picture or unknown parts.
        Assert.Equal("看", Messages(2).GetString)
        Assert.Equal({"黑体", "12", "ff0000", "1"}, {Messages(2).Font.Name, Messages(2).Font.Size, Messages(2).Font.Color, CStr(Messages(2).Font.Style(0))})
        ' Replying to a group message must address the group's gid, not the member who sent it.
        Call New QQ_Message_Sender(Messages(1)).Send("好")
        Assert.Equal("20001", CStr(Take_Sent()("group_uin")))
    End Sub

    <Fact>
    Public Sub Commands_And_Other_Poll_Items_Reach_Their_Events()
        Dim Client As WebQQ_Client = Logged_In()
        Dim Commands As New List(Of String)
        Dim Items As New List(Of JToken)
        AddHandler Client.On_QQ_Message_Arrive, Sub(Message) Commands.Add("message " & Message.GetString)
        AddHandler Client.On_Command_Arrive, Sub(sender, group, cmd, Param) Commands.Add(String.Join("|", sender, group, cmd, Param))
        AddHandler Client.Ext_Poll_Proc, AddressOf Items.Add
        ' Two spaces inside the parameter must survive the split that parts command and parameter.
        Server.Queue("buddy 10001 cmd.学习 苹果  一种水果")
        Client.Poll()
        Server.Queue("group 20001 10002 cmd.rin")
        Client.Poll()
        Server.Queue("{""poll_type"":""buddies_status_change"",""value"":{""uin"":10002,""status"":""online""}}")
        Client.Poll()

        ' A buddy command reports group "0", and a command with no parameter gives an empty
        ' parameter.
        Assert.Equal({"10001|0|学习|苹果  一种水果", "10002|20001|rin|"}, Commands)
        ' An item that is neither message nor group_message reaches Ext_Poll_Proc unchanged.
        Assert.Equal("buddies_status_change", CStr(Items.Single()("poll_type")))
    End Sub

    <Fact>
    Public Sub Messages_Reach_The_Server_As_Sent()
        Dim Client As WebQQ_Client = Logged_In()
        Client.Send_Text_Message("10001", "你好", False, 3180000)
        Client.Send_Complex_Message("20001", {WebQQ_Client.Get_Face(14), "看"}, True, 3180000)
        Call New QQ_Message_Sender(Client, "10002", False).Send("再见")

        Dim Sent As JObject = Take_Sent()
        Assert.Equal({"10001", "3180000"}, {CStr(Sent("to")), CStr(Sent("msg_id"))})
        Dim Content As JArray = JArray.Parse(Sent("content"))
        Assert.Equal("你好", CStr(Content(0)))
        Assert.Equal("font", CStr(Content(1)(0)))
        Sent = Take_Sent()
        Assert.Equal("20001", CStr(Sent("group_uin")))
        ' Only the first two parts are compared because the client appends its own font element
        ' after them.
        Assert.Equal("[[""face"",14],""看""]", New JArray(JArray.Parse(Sent("content")).Take(2)).ToString(Newtonsoft.Json.Formatting.None))
        Sent = Take_Sent()
        Assert.Equal({"10002", "再见"}, {CStr(Sent("to")), CStr(JArray.Parse(Sent("content"))(0))})
        Assert.InRange(CInt(Sent("msg_id")), 300000, 800000)
    End Sub

    <Fact>
    Public Sub Friend_And_Group_Lists_Keep_Their_Rules()
        Dim List As New QQ_Friend_List
        ' An unknown uid in an empty list gives "" rather than throwing.
        Assert.Equal("", List.Get_Name_From_Id("1"))
        For Each Name As String In {"A", "B"}
            Dim Categorie As New QQ_Friend_Categorie With {.Name = Name}
            Categorie.Friends("1") = "Rin " & Name
            List.Catagories.Add(Categorie)
        Next
        List.Catagories(1).Friends("2") = "Len"
        Assert.Equal("Rin A", List.Get_Name_From_Id("1"))
        ' Get_Uid_List keeps duplicates: uid 1 is listed once per category that holds it.
        Assert.Equal({"1", "1", "2"}, List.Get_Uid_List)
        ' The same uid in two categories makes Get_All_Friends throw, so its keys must be unique
        ' across categories.
        Assert.Throws(Of ArgumentException)(Function() List.Get_All_Friends())
        List.Catagories(0).Friends.Clear()
        ' With the duplicate removed, keys follow category order.
        Assert.Equal({"1", "2"}, List.Get_All_Friends.Keys)
        Dim Groups As New QQ_Group_List({New QQ_Group("G", "1", "2")})
        ' The indexer looks up the gid, so the group's code "2" finds nothing and gives Nothing.
        Assert.Null(Groups("2"))
    End Sub

End Class
