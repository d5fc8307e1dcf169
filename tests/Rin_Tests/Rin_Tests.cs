using System;
using System.IO;
using Newtonsoft.Json.Linq;
using WebQQ_Interface;
using Xunit;

public class Rin_Tests
{
    static readonly WebQQ_Server.Server Server = new WebQQ_Server.Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "account.json"));
    static readonly WebQQ_Client Client = new WebQQ_Client("123456789", "abc123", "853421", "cmd.");

    /// <summary>
    /// This runs once, before any test. The login is asserted before Init, and a failed login
    /// reports Login_Message.
    /// </summary>
    static Rin_Tests()
    {
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Rin.sqlite"));
        Server.Start();
        Assert.True(Client.Login(), Client.Login_Message);
        new Rin.AI().Init(Client);
    }

    /// <summary>Sends a line to the robot through the stand-in server, and gives back what the robot sent.</summary>
    static JObject Reply(string Line)
    {
        // The line is queued before Poll so that it is already waiting when the client polls.
        // Server.Sent then gets up to 5000 ms to receive the robot's send request.
        Server.Queue(Line);
        Client.Poll();
        JObject Sent;
        Assert.True(Server.Sent.TryTake(out Sent, 5000), "no reply to " + Line);
        return Sent;
    }

    static string Text(string Line)
    {
        // Only element 0 of the content array is read. In the face reply that element is an array,
        // so that test parses the content itself.
        return (string)JArray.Parse((string)Reply(Line)["content"])[0];
    }

    [Fact]
    public void Commands_Are_Answered()
    {
        Assert.StartsWith("我是镜音リン", Text("buddy 10001 cmd.rin"));
        Assert.StartsWith("学习成功！铃现在已经知道橘子是什么了", Text("buddy 10001 cmd.学习 橘子 一种水果"));
        Assert.StartsWith("嗯？您的格式好像不正确，铃没法学习", Text("buddy 10001 cmd.学习 橘子"));
        Assert.Equal("铃现在应该已经不知道橘子是什么了QAQ", Text("buddy 10001 cmd.撤销学习 橘子"));
        Assert.StartsWith("啊，铃还不知道橘子是什么呢", Text("buddy 10001 橘子是什么"));
        Assert.StartsWith("嗯？您的格式好像不正确，不可以这样调教铃", Text("buddy 10001 cmd.调教 晚安"));
        Assert.StartsWith("调教成功！铃现在已经知道如何回答晚安了", Text("buddy 10001 cmd.调教 晚安 好梦"));
        Text("buddy 10001 cmd.调教 晚安 明天见");
        // The choices are numbered from 1 and separated by \r.
        Assert.Equal("晚安有多种回复方式哦，您要让铃忘掉那一种呢？\r1. 好梦\r2. 明天见", Text("buddy 10001 cmd.撤销调教 晚安"));
        Assert.Equal("铃记得晚安貌似没有第3种回答啊QAQ", Text("buddy 10001 cmd.撤销调教 晚安 3"));
        // The test expects a number that is not written in digits to be taken as choice 0.
        Assert.Equal("铃记得晚安貌似没有第0种回答啊QAQ", Text("buddy 10001 cmd.撤销调教 晚安 三"));
        Assert.Equal("铃现在应该已经不知道如何回答晚安了QAQ", Text("buddy 10001 cmd.撤销调教 晚安 1"));
        // Removing choice 1 (好梦) leaves 明天见 as the only reply.
        Assert.Equal("明天见", Text("buddy 10001 晚安"));
        // With a single reply left, removal needs no number. Removing again then finds nothing.
        Assert.Equal("铃现在应该已经不知道如何回答晚安了QAQ", Text("buddy 10001 cmd.撤销调教 晚安"));
        Assert.Equal("铃压根就不知道如何回答晚安QAQ", Text("buddy 10001 cmd.撤销调教 晚安"));
    }

    [Fact]
    public void Questions_Are_Answered_From_What_Was_Learned()
    {
        Assert.StartsWith("啊，铃还不知道苹果是什么呢", Text("buddy 10001 什么是苹果？"));
        Text("group 20001 10001 cmd.学习 苹果 一种水果");
        Assert.Equal("一种水果", Text("buddy 10001 苹果是什么呀"));
        JObject Sent = Reply("group 20001 10002 什么是苹果");
        // A group reply carries group_uin equal to the GID that was queued.
        Assert.Equal("20001", (string)Sent["group_uin"]);
        Assert.Equal("一种水果", (string)JArray.Parse((string)Sent["content"])[0]);
    }

    [Fact]
    public void Trained_Keywords_And_Other_Words_Are_Replied_To()
    {
        Text("buddy 10001 cmd.调教 早上好 早安");
        Assert.Equal("早安", Text("buddy 10001 早上好"));
        Assert.Equal("扑上去抱一下", Text("buddy 10001 抱抱"));
        JObject Sent = Reply("group 20001 10002 卖个萌");
        Assert.Equal("20001", (string)Sent["group_uin"]);
        JArray Content = JArray.Parse((string)Sent["content"]);
        Assert.Equal("face", (string)Content[0][0]);
        Assert.InRange((int)Content[0][1], 1, 101);
        Assert.StartsWith("测试成功啦", (string)Content[1]);
    }
}
