/*
 * Runs a chat bot on a WebQQ client. Init opens the SQLite store and subscribes to message,
 * command and poll events. Commands add or remove keyword answers in two tables: Library keeps one
 * answer per keyword and Reply keeps several. Each incoming message goes through Common_Msg, which
 * answers definition questions from Library, then exact matches from Reply chosen at random, then
 * fixed trigger phrases. Init must run before any handler, because every Database method uses the
 * static connection that Init opens.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using WebQQ_Interface;
using Newtonsoft.Json.Linq;
using System.Data.SQLite;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Rin
{
    public class AI 
    {
        /// <summary>
        /// Set by Init; the handlers below use it to send replies and look up names.
        /// </summary>
        private WebQQ_Client Client;
        public string Init(WebQQ_Client _Interface)
        {
            // Comes first so both tables exist before any subscribed event can query them.
            Database.Initiallize_DataBase();
            Client = _Interface;
            _Interface.On_QQ_Message_Arrive += new WebQQ_Client.On_QQ_Message_ArriveEventHandler(On_QQ_Message_Arrive);
            _Interface.On_Command_Arrive += new WebQQ_Client.On_Command_ArriveEventHandler(On_Command_Arrive);
            _Interface.Ext_Poll_Proc += new WebQQ_Client.Ext_Poll_ProcEventHandler(ExtPollCallback);
            return "成功加载镜音リン\r\n系统命令介绍可从任意客户端取得（请输入rin命令，做为qq消息）";
        }

        /// <summary>
        /// A group value of "0" marks a private command: the reply goes to the sender, and
        /// Conversions.ToBoolean turns any nonzero numeric group into true, so replies go out as
        /// group messages.
        /// </summary>
        public void On_Command_Arrive(string sender,string group, string cmd, string Param)
        {
            String msg_target = (Conversions.ToDouble(group)==0) ? sender : group;
            if (cmd == "rin")Client.Send_Text_Message(msg_target, "我是镜音リン，2012年11月27日由金坷居士创造\r我的可用命令有:学习、撤销学习、调教、撤销调教", Conversions.ToBoolean(group), 3180000);
            else if (cmd == "学习")
            {
                // A space is required because the keyword is the text before the first space and
                // the answer is the rest.
                if (Param.Contains(" "))
                {
                    Database.Add_Library_Item(Param);
                    // InStr is 1-based, so InStr - 1 is the zero-based index of the first space.
                    // For "apple fruit", InStr gives 6 and Substring(0, 5) gives "apple".
                    Client.Send_Text_Message(msg_target, "学习成功！铃现在已经知道" + Param.Substring(0, Strings.InStr(Param, " ", CompareMethod.Binary) - 1) + "是什么了，来考考我吧~", Conversions.ToBoolean(group), 3180000);
                }
                else Client.Send_Text_Message(msg_target, "嗯？您的格式好像不正确，铃没法学习，正确的格式是：\rcmd.学习 关键字 答案", Conversions.ToBoolean(group), 3180000);
            }
            else if(cmd=="调教")
            {
                if (Param.Contains(" "))
                {
                    // Unlike 学习, this appends another answer and does not replace the ones already
                    // stored for the keyword.
                    Database.Add_Reply_Item(Param);
                    Client.Send_Text_Message(msg_target, "调教成功！铃现在已经知道如何回答" + Param.Substring(0, Strings.InStr(Param, " ", CompareMethod.Binary) - 1) + "了，来试试吧~", Conversions.ToBoolean(group), 3180000);
                }
                else Client.Send_Text_Message(msg_target, "嗯？您的格式好像不正确，不可以这样调教铃QAQ\r正确的格式是：cmd.调教 关键字 答案", Conversions.ToBoolean(group), 3180000);

            }
            else if (cmd == "撤销学习")
            {
                // Removes every Library row for the whole parameter text, whether or not one
                // existed.
                Database.Del_Library_Item(Param);
                Client.Send_Text_Message(msg_target, "铃现在应该已经不知道" + Param + "是什么了QAQ", Conversions.ToBoolean(group), 3180000);
            }
            else if(cmd=="撤销调教")
            {
                // With a space, the parameter is "keyword n", where n is the 1-based position of
                // the answer in the list shown when the keyword alone was given.
                if (Param.Contains(" "))
                {
                    string Keyword = Param.Substring(0, Strings.InStr(Param, " ", CompareMethod.Binary) - 1);
                    string[] Answers = Database.Find_Reply_Items(Keyword);
                    // RemoveEmptyEntries lets repeated spaces still yield the number as the second
                    // token. It is null when no token follows.
                    string Number = Param.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).ElementAtOrDefault(1);
                    // "hi 2" gives Index 1. A non-numeric or missing number gives -1, which fails
                    // the range check, and the reply then says answer number 0.
                    int Index = Information.IsNumeric(Number) ? (int)Math.Round(Conversions.ToDouble(Number) - 1.0) : -1;
                    if (Index >= 0 && Index < Answers.Length)
                    {
                        // Deletes by keyword and answer text, so duplicate rows holding the same
                        // answer are all removed.
                        Database.Del_Reply_Item(Keyword, Answers[Index]);
                        Client.Send_Text_Message(msg_target, "铃现在应该已经不知道如何回答" + Keyword + "了QAQ", Conversions.ToBoolean(group), 3180000);
                    }
                    else Client.Send_Text_Message(msg_target, "铃记得" + Keyword + "貌似没有第" + (Index + 1) + "种回答啊QAQ", Conversions.ToBoolean(group), 3180000);
                }
                else
                {
                    string[] Answers = Database.Find_Reply_Items(Param);
                    if (Answers.Length == 0) Client.Send_Text_Message(msg_target, "铃压根就不知道如何回答" + Param + "QAQ", Conversions.ToBoolean(group), 3180000);
                    else
                        if (Answers.Length == 1)
                    {
                        // With exactly one answer, the whole keyword is cleared without asking
                        // which answer to forget.
                        Database.Del_Reply_Item(Param);
                        Client.Send_Text_Message(msg_target, "铃现在应该已经不知道如何回答" + Param + "了QAQ", Conversions.ToBoolean(group), 3180000);
                    }
                    else
                        {
                            // Lists the answers numbered from 1, joined with \r, so the user can
                            // repeat the command with "keyword n".
                            String ans = Param + "有多种回复方式哦，您要让铃忘掉那一种呢？\r1. " + Answers[0];
                            for (int i = 1; i < Answers.Length; i++)
                                ans += "\r" + (i + 1) + ". " + Answers[i];
                        Client.Send_Text_Message(msg_target,ans , Conversions.ToBoolean(group), 3180000);
                    }
                }
            }
        }

        public void On_QQ_Message_Arrive(QQ_Message Message)
        {
            // Group_Msg, Buddy_Msg and the console log run only when Common_Msg returns true, so
            // greeting-triggered replies are not logged.
            if (Common_Msg(Message))
            {
                if (Message.From_Group)
                {
                    Group_Msg(Message);
                    Console.WriteLine(Client.Groups[Message.from_uin].Name + "->" + Client.Friend_List.Get_Name_From_Id(Message.send_uin) + "(" + Message.msg_id + "):" + Message.GetString());
                }
                else
                {
                    Buddy_Msg(Message);
                    Console.WriteLine(Client.Friend_List.Get_Name_From_Id(Message.from_uin) + "(" + Message.msg_id + "):" + Message.GetString());
                }
            }
        }

        public static void Group_Msg(QQ_Message Message)
        {

        }

        public static void Buddy_Msg(QQ_Message Message)
        {
        }

        /// <summary>
        /// Checks run in a fixed order, and the first match wins: a Library definition question,
        /// then an exact Reply keyword, then the trigger words below.
        /// </summary>
        public Boolean Common_Msg(QQ_Message Message)
        {
            // Seeds VB's Rnd from the system timer before any random choice in this call.
            VBMath.Randomize();
            String MessageStr = Message.GetString();
            // Drops the last character of the message text before matching, so GetString must
            // return at least one character.
            MessageStr = MessageStr.Substring(0, MessageStr.Length - 1);
            QQ_Message_Sender Sender = new QQ_Message_Sender(Client, Message.from_uin, Message.From_Group);
            if (Database.Is_Lib_Required(MessageStr))
            {
                // Find_Library_Item returns null when no row exists, and that case gets the same
                // invitation to teach as an empty answer.
                string Answer=Database.Find_Library_Item(Database.Get_Keyword(MessageStr));
                if(Answer==""||Answer==null)
                    Sender.Send("啊，铃还不知道" + Database.Get_Keyword(MessageStr) + "是什么呢。。。能告诉铃吗？铃会很开心的说~\r\n格式:\r\ncmd.学习 关键字 回答");
                else Sender.Send(Answer);
                return true;
            }
            // Matches the whole trimmed message exactly against Reply keywords. A partial match
            // returns no rows.
            string[] ReplyAnsers = Database.Find_Reply_Items(MessageStr);
            if (ReplyAnsers.Length > 0)
            {
                // Rnd is in [0, 1), so Int(Rnd * n) ranges from 0 to n - 1. With 3 answers and Rnd
                // 0.7, it picks index 2.
                Sender.Send(ReplyAnsers[(int)Conversion.Int(VBMath.Rnd()*ReplyAnsers.Length)]);
                return true;
            }
            if (MessageStr.Contains("铃") || MessageStr.Contains("镜音") || (MessageStr.Contains("你好") && !Message.From_Group))
            {
                // Int(Rnd * 8) yields 0 to 7, so each of the first two replies has a 3 in 8 chance
                // and the third has 2 in 8.
                switch ((int)Conversion.Int(VBMath.Rnd() * 8))
                {
                    case 0:
                    case 1:
                    case 2:
                        Sender.Send("^_^，铃在这呢");
                        break;
                    case 3:
                    case 4:
                    case 5:
                        Sender.Send("Hello，铃在这呢");
                        break;
                    case 6:
                    case 7:
                    case 8:
                        Sender.Send("早，铃在这呢");
                        break;
                }
                // Returning false here keeps greetings out of the Group_Msg/Buddy_Msg dispatch and
                // the console log.
                return false;
            }
            else if (MessageStr.Trim().EndsWith("再见") || MessageStr.Trim().EndsWith("88"))
            {
                switch ((int)Conversion.Int(VBMath.Rnd() * 8))
                {
                    case 0:
                    case 1:
                    case 2:
                        Sender.Send("88");
                        break;
                    case 3:
                    case 4:
                    case 5:
                        // In a group this names the member who sent the message (send_uin).
                        // Otherwise it names Sender.Target.
                        Sender.Send("欢送" + Client.Friend_List.Get_Name_From_Id(Message.From_Group ? Message.send_uin : Sender.Target));
                        break;
                    case 6:
                    case 7:
                    case 8:
                        Sender.Send("晚安");
                        break;
                }
            }
            else if (Message.GetString().ToLower().Contains("goodbye"))Client.Send_Text_Message(Message.from_uin, "All your wifi is belong to us", Message.From_Group, 3180000);
            else if (MessageStr.Contains("卖个萌"))
            {
                List<JToken> Complex_Content = new List<JToken>();
                // Round(Rnd * 100 + 1) gives a face index from 1 to 101.
                Complex_Content.Add(WebQQ_Client.Get_Face((int)Math.Round((VBMath.Rnd() * 100 + 1))));
                Complex_Content.Add(new JValue("测试成功啦!!!目前铃只会说几句话。。。数字和表情都是随机的"));
                Complex_Content.Add(new JValue(VBMath.Rnd().ToString()));
                Client.Send_Complex_Message(Message.from_uin, Complex_Content.ToArray(), Message.From_Group,3180000);
            }
            else if (MessageStr.Contains("抱"))Sender.Send("扑上去抱一下");
            return true;
        }

        /// <summary>
        /// Writes each extra poll payload to the console as JSON text.
        /// </summary>
        private static void ExtPollCallback(JToken Message)
        {
            Console.WriteLine(Message.ToString());
        }
    }


    /// <summary>
    /// Static access to the store shared by all handlers, with a single connection opened by
    /// Initiallize_DataBase.
    /// </summary>
    internal sealed class Database
    {
        static String Data_Source;
        /// <summary>
        /// Created unopened at type load. It stays unusable until Initiallize_DataBase sets the
        /// connection string and opens it.
        /// </summary>
        static SQLiteConnection Data_Connection = new SQLiteConnection();
        public static void Initiallize_DataBase()
        {
            // The file is Rin.sqlite in the application's directory. SQLite creates it there if it
            // does not exist.
            Data_Source = System.IO.Path.Combine(Rin.My.MyProject.Application.Info.DirectoryPath, "Rin.sqlite");
            SQLiteConnectionStringBuilder Conn_Str = new SQLiteConnectionStringBuilder();
            Conn_Str.DataSource = Data_Source;
            Data_Connection.ConnectionString = Conn_Str.ToString();
            Data_Connection.Open();
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            // Neither table has a key or unique constraint. One answer per keyword in Library is
            // kept only by the delete-then-insert in Add_Library_Item.
            StaticCmd.CommandText = "CREATE TABLE IF NOT EXISTS Library(Keyword TEXT, Answer TEXT); CREATE TABLE IF NOT EXISTS Reply(Keyword TEXT, Answer TEXT)";
            StaticCmd.ExecuteNonQuery();
        }
        public static void Del_Library_Item(String Keyword)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            StaticCmd.CommandText = "DELETE FROM Library WHERE Keyword=@Keyword";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            StaticCmd.ExecuteNonQuery();
        }
        public static void Add_Library_Item(String Param)
        {
            // Same split as in the command handler: text before the first space is the keyword.
            // Callers must pass a string containing a space, or the Substring length becomes -1.
            String Keyword = Param.Substring(0, Strings.InStr(Param, " ", CompareMethod.Binary) - 1);
            // For "apple fruit", this takes " fruit" and trims it to "fruit", so extra spaces
            // between keyword and answer are dropped.
            String Answer = Param.Substring(Keyword.Length).Trim();
            Database.Add_Library_Item(Keyword, Answer);
        }
        public static void Add_Library_Item(String Keyword, String Answer)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            //删除指定条目
            StaticCmd.CommandText = "DELETE FROM Library WHERE Keyword=@Keyword";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            StaticCmd.ExecuteNonQuery();
            StaticCmd = new SQLiteCommand(Data_Connection);
            StaticCmd.CommandText = "INSERT INTO Library VALUES(@Keyword,@Answer)";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            StaticCmd.Parameters.AddWithValue("@Answer", Answer);
            StaticCmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Returns the Answer of the first matching row, or null when none match.
        /// </summary>
        public static String Find_Library_Item(String Keyword)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            StaticCmd.CommandText = "SELECT * FROM Library WHERE (Keyword=@Keyword)";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            SQLiteDataReader reader = StaticCmd.ExecuteReader();
            // The using block disposes the reader even when the loop returns on its first row.
            using (reader)
            while (reader.Read())return Conversions.ToString(reader["Answer"]);
            return null;
        }

        /// <summary>
        /// Decides whether a message asks what or who something is: "…是?", "什么是…", "啥是…", or "…是啥",
        /// "…是什么", "…是谁" with particles trimmed from the end.
        /// </summary>
        public static Boolean Is_Lib_Required(String Message_Str)
        {
            if (Message_Str.EndsWith("是?") || Message_Str.EndsWith("是？")) return true;
            // Removes half-width question marks only, so "什么是猫?" becomes "什么是猫" and matches the
            // prefix test.
            Message_Str = Message_Str.Trim().Replace("?", "");
            if (Message_Str.StartsWith("什么是"))return true;
            if (Message_Str.StartsWith("啥是"))return true;
            // Example: "猫是什么呀" loses its final "呀" and becomes "猫是什么", which then ends with "是什么".
            Message_Str = Message_Str.TrimEnd(new char[] { 'w', '呢', '呀', '啊', '?', '？' });
            if (Message_Str.EndsWith("是啥"))return true;
            if (Message_Str.EndsWith("是什么"))return true;
            if (Message_Str.EndsWith("是谁"))return true;
            return false;
        }

        /// <summary>
        /// Strips question words to leave the term being asked about: "猫是什么呀" becomes "猫呀", then
        /// "猫".
        /// </summary>
        public static String Get_Keyword(String MessageStr)
        {
            String Keyword = MessageStr.Replace("是?", "").Replace("是？", "");
            Keyword = Keyword.Trim(new char[] { '?', '？',' ' });
            // Replace removes these phrases anywhere in the text, not only at the start or end.
            Keyword = Keyword.Replace("什么是", "");
            Keyword = Keyword.Replace("啥是", "");
            Keyword = Keyword.Replace("是啥", "");
            Keyword = Keyword.Replace("是什么", "");
            Keyword = Keyword.Replace("是谁", "");
            Keyword = Keyword.TrimEnd(new char[] { 'w', '呢', '呀', '啊', '?', '？' }).Trim();
            return Keyword;
        }

        /// <summary>
        /// Returns all answers stored for an exact keyword, or an empty array when there are none.
        /// </summary>
        public static String[] Find_Reply_Items(String Keyword)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            List<String> Results = new List<string>();
            StaticCmd.CommandText = "SELECT * FROM Reply WHERE (Keyword=@Keyword)";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            SQLiteDataReader reader = StaticCmd.ExecuteReader();
            using (reader)
            while (reader.Read())Results.Add(Conversions.ToString(reader["Answer"]));
            return Results.ToArray();
        }

        public static void Add_Reply_Item(String Param)
        {
            String Keyword = Param.Substring(0, Strings.InStr(Param, " ", CompareMethod.Binary) - 1);
            String Answer = Param.Substring(Keyword.Length).Trim();
            Database.Add_Reply_Item(Keyword, Answer);
        }

        /// <summary>
        /// Always inserts, so the same keyword can gather many answers, and repeated answers are
        /// stored again.
        /// </summary>
        public static void Add_Reply_Item(String Keyword, String Answer)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            StaticCmd.CommandText = "INSERT INTO Reply VALUES(@Keyword,@Answer)";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            StaticCmd.Parameters.AddWithValue("@Answer", Answer);
            StaticCmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Removes every answer for the keyword at once.
        /// </summary>
        public static void Del_Reply_Item(String Keyword)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            StaticCmd.CommandText = "DELETE FROM Reply WHERE Keyword=@Keyword";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            StaticCmd.ExecuteNonQuery();
        }
        public static void Del_Reply_Item(String Keyword, String Answer)
        {
            SQLiteCommand StaticCmd = new SQLiteCommand(Data_Connection);
            StaticCmd.CommandText = "DELETE FROM Reply WHERE (Keyword=@Keyword AND Answer=@Answer)";
            StaticCmd.Parameters.AddWithValue("@Keyword", Keyword);
            StaticCmd.Parameters.AddWithValue("@Answer", Answer);
            StaticCmd.ExecuteNonQuery();
        }
    }

}
