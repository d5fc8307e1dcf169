Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Drives one account's WebQQ session over HTTP and turns the server's answers into events. Login
''' must run first: it asks whether a verify code is needed (showing a dialog with the picture if
''' so), posts the hashed password, then uses the ptwebqq cookie to open a channel whose vfwebqq and
''' psessionid the later calls send, and finally loads the friend and group lists. Poll then asks
''' the channel once and routes each item to On_QQ_Message_Arrive, On_Command_Arrive or
''' Ext_Poll_Proc. The send methods post through the same session, and all requests share one
''' CookieContainer, so cookies set by one answer go out with the next.
''' </summary>
Public Class WebQQ_Client

    Public Event On_QQ_Message_Arrive(ByVal Message As QQ_Message)
    ''' <summary>
    ''' A message that starts with CMD_Head; group is "0" for a buddy's message.
    ''' </summary>
    Public Event On_Command_Arrive(ByVal sender As String, ByVal group As String, ByVal cmd As String, ByVal Param As String)
    Public Event Ext_Poll_Proc(ByVal Message As JToken)

    ''' <summary>
    ''' Login replaces both lists, so a handler that kept the old objects will not see the new ones.
    ''' </summary>
    Public Friend_List As New QQ_Friend_List
    Public Groups As New QQ_Group_List(New QQ_Group() {})
    ''' <summary>
    ''' The server's answer to the last login, e.g. why it failed.
    ''' </summary>
    Public Login_Message As String = ""

    ''' <summary>
    ''' Set by the constructor and read by Login, Poll and the send methods; Vfwebqq and PSessionId
    ''' stay Nothing until Login has passed channel/login2.
    ''' </summary>
    Private QQ_Number As String
    Private QQ_Password As String
    Private ClientId As String
    Private CMD_Head As String
    Private Vfwebqq As String
    Private PSessionId As String
    Private Cookies As New CookieContainer

    Public Sub New(ByVal _QQ_Number As String, ByVal _QQ_Password As String, ByVal _ClientId As String, ByVal _CMD_Head As String)
        QQ_Number = _QQ_Number
        QQ_Password = _QQ_Password
        ClientId = _ClientId
        CMD_Head = _CMD_Head
    End Sub

    Public Function Login() As Boolean
        ' Quoted_Fields turns the check answer into its quoted fields: field 0 is "1" when a
        ' picture code must be typed, and otherwise field 1 is the code to use as it stands.
        Dim Check As String() = Quoted_Fields(Request_Text("check?uin=" & QQ_Number))
        Dim Code As String = Check(1)
        If Check(0) = "1" Then
            Dim Form As New Form_Verifying
            ' The picture is fetched with the same cookies as the check, so the code typed refers
            ' to this session.
            Form.PictureBox_Valid.Image = Image.FromStream(Request("getimage?uin=" & QQ_Number))
            If Form.ShowDialog() <> DialogResult.OK Then
                Login_Message = "没有输入验证码"
                Return False
            End If
            Code = Form.TextBox_Code.Text
        End If

        Dim Result As String() = Quoted_Fields(Request_Text("login?u=" & QQ_Number & "&p=" & Global.QQ.QQMd5.Encrypt(QQ_Number, QQ_Password, Code) & "&verifycode=" & Uri.EscapeDataString(Code)))
        ' Field 4 is stored before the result code is tested, so Login_Message holds the server's
        ' text on success and on failure alike.
        Login_Message = Result(4)
        If Result(0) <> "0" Then Return False

        ' The ptwebqq cookie only exists if the login answer set it for the Server URI; the shared
        ' container is what makes it readable here.
        Dim Ptwebqq As String = Cookies.GetCookies(New Uri(My.Settings.Server))("ptwebqq").Value
        ' psessionid is sent as JSON null because no session exists yet; the answer's vfwebqq and
        ' psessionid are kept for every later call.
        Dim Session As JToken = Request_Json("channel/login2", New JObject From {{"status", "online"}, {"ptwebqq", Ptwebqq}, {"clientid", ClientId}, {"psessionid", JValue.CreateNull}})("result")
        Vfwebqq = Session("vfwebqq")
        PSessionId = Session("psessionid")

        Dim Friends As JToken = Request_Json("api/get_user_friends2", New JObject From {{"vfwebqq", Vfwebqq}})("result")
        Friend_List = New QQ_Friend_List
        For Each Categorie As JToken In Friends("categories")
            Friend_List.Catagories.Add(New QQ_Friend_Categorie With {.Index = Categorie("index"), .Sort = Categorie("sort"), .Name = Categorie("name")})
        Next
        For Each Buddy As JToken In Friends("friends")
            Dim Uin As String = Buddy("uin")
            ' Each buddy is filed under the category whose index equals its categories value, with
            ' its nick taken from the info entry of the same uin; Find yields Nothing for an
            ' unknown index and First throws when no info entry matches.
            Friend_List.Catagories.Find(Function(C) C.Index = CStr(Buddy("categories"))).Friends(Uin) =
                (From Info As JToken In Friends("info") Where CStr(Info("uin")) = Uin Select CStr(Info("nick"))).First
        Next

        ' Each group is built from name, gid and code in that order.
        Groups = New QQ_Group_List((From Group As JToken In Request_Json("api/get_group_name_list_mask2", New JObject From {{"vfwebqq", Vfwebqq}})("result")("gnamelist")
                                    Select New QQ_Group(Group("name"), Group("gid"), Group("code"))).ToArray)
        Return True
    End Function

    ''' <summary>
    ''' One poll: waits for what the server has, and raises an event for each item.
    ''' </summary>
    Public Sub Poll()
        Dim Response As JToken = Request_Json("channel/poll2", New JObject From {{"clientid", ClientId}, {"psessionid", PSessionId}, {"key", 0}, {"ids", New JArray}})
        ' A non-zero retcode drops the whole answer without raising any event.
        If CInt(Response("retcode")) <> 0 Then Return
        For Each Item As JToken In Response("result")
            If CStr(Item("poll_type")) = "message" OrElse CStr(Item("poll_type")) = "group_message" Then
                Dispatch(To_Message(Item))
            Else
                RaiseEvent Ext_Poll_Proc(Item)
            End If
        Next
    End Sub

    Private Sub Dispatch(ByVal Message As QQ_Message)
        Dim Text As String = Message.GetString
        If Not Text.StartsWith(CMD_Head) Then
            RaiseEvent On_QQ_Message_Arrive(Message)
            Return
        End If
        ' Only the first space splits, so "cmd.学习 苹果  一种水果" gives command "学习" and parameter "苹果
        ' 一种水果", whose inner spaces survive; only the ends are trimmed.
        Dim Parts As String() = Text.Substring(CMD_Head.Length).Split(New Char() {" "c}, 2)
        ' For a group message the sender is send_uin and the group is from_uin; for a buddy
        ' from_uin is the sender and the group is "0".
        RaiseEvent On_Command_Arrive(If(Message.From_Group, Message.send_uin, Message.from_uin), If(Message.From_Group, Message.from_uin, "0"), Parts(0), If(Parts.Length > 1, Parts(1).Trim, ""))
    End Sub

    Private Function To_Message(ByVal Item As JToken) As QQ_Message
        Dim Value As JToken = Item("value")
        Dim Message As New QQ_Message With {.msg_id = Value("msg_id"), .from_uin = Value("from_uin"), .to_uin = Value("to_uin"),
            .msg_id2 = Value("msg_id2"), .msg_type = Value("msg_type"), .reply_ip = Value("reply_ip"), .time = Value("time"),
            .group_code = Value("group_code"), .send_uin = Value("send_uin"), .seq = Value("seq"), .info_seq = Value("info_seq"),
            .From_Group = (CStr(Item("poll_type")) = "group_message"), .Client = Me}
        ' A plain string becomes a text part; an array is chosen by its first element.
        For Each Part As JToken In Value("content")
            If Part.Type = JTokenType.String Then
                Message.Contents.Add(New QQ_Message_Content(Part))
                Continue For
            End If
            Select Case CStr(Part(0))
                Case "font"
                    ' The font element sets Message.Font and adds no content, so a later font
                    ' element replaces an earlier one.
                    Message.Font = New QQ_Font With {.Name = Part(1)("name"), .Size = Part(1)("size"), .Color = Part(1)("color"), .Style = Part(1)("style")}
                Case "face"
                    Message.Contents.Add(New QQ_Message_Content(Part(1), Content_Type.Face))
                Case "cface", "offpic"
                    ' Pictures and unknown elements keep their whole element as compact JSON, e.g.
                    ' ["cface","a.jpg"], since only the face number has a simple value.
                    Message.Contents.Add(New QQ_Message_Content(Part.ToString(Formatting.None), Content_Type.Picture))
                Case Else
                    Message.Contents.Add(New QQ_Message_Content(Part.ToString(Formatting.None), Content_Type.Unknown))
            End Select
        Next
        Return Message
    End Function

    Public Shared Function Get_Face(ByVal Face As Integer) As JToken
        Return New JArray("face", Face)
    End Function

    Public Sub Send_Text_Message(ByVal Target As String, ByVal Text As String, ByVal IsGroup As Boolean, ByVal Msg_Id As Integer)
        Send_Complex_Message(Target, New JToken() {Text}, IsGroup, Msg_Id)
    End Sub

    Public Sub Send_Complex_Message(ByVal Target As String, ByVal Content As JToken(), ByVal IsGroup As Boolean, ByVal Msg_Id As Integer)
        Dim Parts As New JArray(Content)
        ' A fixed font element is always appended after the caller's parts, so the server receives
        ' content plus one font entry.
        Parts.Add(JArray.Parse("[""font"",{""name"":""宋体"",""size"":10,""style"":[0,0,0],""color"":""000000""}]"))
        ' Content goes as a JSON string inside the JSON body; groups are addressed by group_uin
        ' and buddies by to, and CLng throws if Target is not a number.
        Request_Text(If(IsGroup, "channel/send_qun_msg2", "channel/send_buddy_msg2"), New JObject From {
            {If(IsGroup, "group_uin", "to"), CLng(Target)}, {"face", 0}, {"content", Parts.ToString(Formatting.None)},
            {"msg_id", Msg_Id}, {"clientid", ClientId}, {"psessionid", PSessionId}})
    End Sub

    ''' <summary>
    ''' The fields in single quotes of an answer such as ptuiCB('0','0',...).
    ''' </summary>
    Private Shared Function Quoted_Fields(ByVal Text As String) As String()
        ' Example: ptuiCB('0','0','x') gives {"0","0","x"}; '' yields an empty field, and the
        ' callers index these fields by position.
        Return (From Field As Match In Regex.Matches(Text, "'([^']*)'") Select Field.Groups(1).Value).ToArray
    End Function

    ''' <summary>
    ''' GET, or POST Data as r=JSON, to a path under the Server setting.
    ''' </summary>
    Private Function Request(ByVal Path As String, Optional ByVal Data As JObject = Nothing) As MemoryStream
        ' Path is appended to the Server setting as it stands, so the setting must end where the
        ' path begins.
        Dim Req As HttpWebRequest = WebRequest.Create(My.Settings.Server & Path)
        Req.CookieContainer = Cookies
        If Data IsNot Nothing Then
            Req.Method = "POST"
            Req.ContentType = "application/x-www-form-urlencoded"
            Using Writer As New StreamWriter(Req.GetRequestStream)
                ' The JSON is sent compact and percent-escaped as the single form field r.
                Writer.Write("r=" & Uri.EscapeDataString(Data.ToString(Formatting.None)))
            End Using
        End If
        ' The answer is copied whole before the response is closed, and Position is reset so
        ' readers such as Image.FromStream start at the first byte.
        Dim Body As New MemoryStream
        Using Response As WebResponse = Req.GetResponse
            Response.GetResponseStream.CopyTo(Body)
        End Using
        Body.Position = 0
        Return Body
    End Function

    Private Function Request_Text(ByVal Path As String, Optional ByVal Data As JObject = Nothing) As String
        Return New StreamReader(Request(Path, Data)).ReadToEnd
    End Function

    Private Function Request_Json(ByVal Path As String, Optional ByVal Data As JObject = Nothing) As JToken
        Return JToken.Parse(Request_Text(Path, Data))
    End Function

End Class
