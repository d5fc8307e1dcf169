// A stand-in for WebQQ's servers, which are gone: a small HTTP server on this machine that speaks
// the protocol subset the robot uses (check, getimage, login, login2, the friend and group lists,
// poll2, sending), so that the robot can be tried and tested. Its account, friends and groups are
// in account.json; messages to the robot are typed at its console.
using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace WebQQ_Server
{
    public class Server
    {
        public const string Default_Prefix = "http://127.0.0.1:8180/";
        const string Font = "[\"font\",{\"name\":\"宋体\",\"size\":10,\"color\":\"000000\",\"style\":[0,0,0]}]";

        /// <summary>What the robot sent, as the r=JSON of each send_buddy_msg2 or send_qun_msg2.</summary>
        public readonly BlockingCollection<JObject> Sent = new BlockingCollection<JObject>();
        readonly TimeSpan Poll_Wait = TimeSpan.FromSeconds(30);

        readonly JObject Account;
        readonly HttpListener Listener = new HttpListener();
        readonly BlockingCollection<JToken> Polls = new BlockingCollection<JToken>();
        readonly Random Random = new Random();
        string Code, Ptwebqq, Vfwebqq, PSessionId;
        int Seq;

        public Server(string Account_File, string Prefix = Default_Prefix)
        {
            Account = JObject.Parse(File.ReadAllText(Account_File));
            Listener.Prefixes.Add(Prefix);
        }

        public void Start()
        {
            Listener.Start();
            new Thread(() =>
            {
                while (Listener.IsListening)
                {
                    HttpListenerContext Context = Listener.GetContext();
                    ThreadPool.QueueUserWorkItem(_ => Answer(Context));
                }
            }) { IsBackground = true }.Start();
        }

        /// <summary>Queues a poll item: "buddy UIN TEXT", "group GID UIN TEXT" as WebQQ's web client sends them, or a JSON item.</summary>
        public void Queue(string Line)
        {
            if (Line.TrimStart().StartsWith("{"))
            {
                Polls.Add(JToken.Parse(Line));
                return;
            }
            bool Group = Line.StartsWith("group ");
            string[] Words = Line.Split(new[] { ' ' }, Group ? 4 : 3);
            if (!Group && Words[0] != "buddy") throw new FormatException(Line);
            JObject Value = new JObject
            {
                { "msg_id", ++Seq }, { "from_uin", long.Parse(Words[1]) }, { "to_uin", Account["qq"] }, { "msg_id2", Random.Next(100000, 999999) },
                { "msg_type", Group ? 43 : 9 }, { "reply_ip", 176498446 }, { "time", (long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds },
                { "content", new JArray(JArray.Parse(Font), Words.Last() + " ") }
            };
            if (Group)
            {
                Value["group_code"] = Account["gnamelist"].First(G => (string)G["gid"] == Words[1])["code"];
                Value["send_uin"] = long.Parse(Words[2]);
                Value["seq"] = Seq;
                Value["info_seq"] = Value["group_code"];
            }
            Polls.Add(new JObject { { "poll_type", Group ? "group_message" : "message" }, { "value", Value } });
        }

        void Answer(HttpListenerContext Context)
        {
            HttpListenerRequest Request = Context.Request;
            string Path = Request.Url.AbsolutePath.Trim('/');
            JObject R = null;
            if (Request.HttpMethod == "POST")
            {
                string Body = new StreamReader(Request.InputStream).ReadToEnd();
                R = JObject.Parse(WebUtility.UrlDecode(Body.Substring(Body.IndexOf('=') + 1)));
            }
            if (Path != "channel/poll2") Console.WriteLine("{0} {1} {2}", Request.HttpMethod, Path, Request.Url.Query);
            long QQ = (long)Account["qq"];
            switch (Path)
            {
                case "check":
                    bool Picture = (bool)Account["picture"];
                    Code = (Picture ? "" : "!") + Letters(Picture ? 4 : 3);
                    byte[] Uin = BitConverter.GetBytes(QQ).Reverse().ToArray();
                    Reply(Context, string.Format("ptui_checkVC('{0}','{1}','{2}');", Picture ? 1 : 0, Picture ? "" : Code, string.Concat(Uin.Select(B => "\\x" + B.ToString("x2")))));
                    break;
                case "getimage":
                    using (Bitmap Image = new Bitmap(130, 53))
                    using (Graphics Drawing = Graphics.FromImage(Image))
                    using (MemoryStream Png = new MemoryStream())
                    {
                        Drawing.Clear(Color.White);
                        Drawing.DrawString(Code, new System.Drawing.Font(FontFamily.GenericSansSerif, 24), Brushes.DarkBlue, 8, 6);
                        Image.Save(Png, ImageFormat.Png);
                        Reply(Context, Png.ToArray(), "image/png");
                    }
                    break;
                case "login":
                    string Verify_Code = Request.QueryString["verifycode"] ?? "";
                    if (!Verify_Code.Equals(Code, StringComparison.OrdinalIgnoreCase))
                        Reply(Context, "ptuiCB('4','0','','0','您输入的验证码不正确，请重新输入。', '');");
                    else if (Request.QueryString["u"] != QQ.ToString() || Request.QueryString["p"] != Hash(QQ, (string)Account["password"], Code))
                        Reply(Context, "ptuiCB('3','0','','0','您输入的帐号或密码不正确，请重新输入。', '');");
                    else
                    {
                        Ptwebqq = Token();
                        Context.Response.SetCookie(new Cookie("ptwebqq", Ptwebqq, "/"));
                        Reply(Context, string.Format("ptuiCB('0','0','','0','登录成功！', '{0}');", Account["nick"]));
                    }
                    break;
                case "channel/login2":
                    if ((string)R["ptwebqq"] != Ptwebqq) { Reply(Context, new JObject { { "retcode", 103 } }); break; }
                    Vfwebqq = Token();
                    PSessionId = Token();
                    Console.WriteLine("robot {0} online, clientid {1}", QQ, R["clientid"]);
                    Reply(Context, Result(new JObject { { "uin", QQ }, { "vfwebqq", Vfwebqq }, { "psessionid", PSessionId }, { "status", "online" } }));
                    break;
                case "api/get_user_friends2":
                case "api/get_group_name_list_mask2":
                    if ((string)R["vfwebqq"] != Vfwebqq) { Reply(Context, new JObject { { "retcode", 103 } }); break; }
                    Reply(Context, Result(Path == "api/get_user_friends2" ? Account["user_friends"] : new JObject { { "gnamelist", Account["gnamelist"] } }));
                    break;
                case "channel/poll2":
                    JToken Item;
                    if ((string)R["psessionid"] != PSessionId) Reply(Context, new JObject { { "retcode", 103 } });
                    else if (Polls.TryTake(out Item, Poll_Wait)) Reply(Context, Result(new JArray(Item)));
                    else Reply(Context, new JObject { { "retcode", 102 } });
                    break;
                case "channel/send_buddy_msg2":
                case "channel/send_qun_msg2":
                    if ((string)R["psessionid"] != PSessionId) { Reply(Context, new JObject { { "retcode", 103 } }); break; }
                    JArray Content = JArray.Parse((string)R["content"]);
                    Console.WriteLine("robot -> {0} {1}: {2}", R["to"] != null ? "buddy" : "group", R["to"] ?? R["group_uin"],
                        string.Concat(Content.Where(P => P.Type == JTokenType.String || (string)P[0] != "font").Select(P => P.Type == JTokenType.String ? (string)P : P.ToString(Formatting.None))));
                    Sent.Add(R);
                    Reply(Context, Result("ok"));
                    break;
                default:
                    Context.Response.StatusCode = 404;
                    Context.Response.Close();
                    break;
            }
        }

        /// <summary>The login hash the robot must send: see QQ.QQMd5.Encrypt.</summary>
        static string Hash(long QQ, string Password, string Verify_Code)
        {
            MD5 Md5 = MD5.Create();
            byte[] Uin = BitConverter.GetBytes(QQ).Reverse().ToArray();
            string H = BitConverter.ToString(Md5.ComputeHash(Md5.ComputeHash(Encoding.UTF8.GetBytes(Password)).Concat(Uin).ToArray())).Replace("-", "");
            return BitConverter.ToString(Md5.ComputeHash(Encoding.UTF8.GetBytes(H + Verify_Code.ToUpper()))).Replace("-", "");
        }

        string Letters(int Count)
        {
            return new string(Enumerable.Range(0, Count).Select(_ => "ABCDEFGHJKLMNPQRSTUVWXYZ"[Random.Next(24)]).ToArray());
        }

        string Token()
        {
            return Guid.NewGuid().ToString("N");
        }

        static JObject Result(JToken Value)
        {
            return new JObject { { "retcode", 0 }, { "result", Value } };
        }

        static void Reply(HttpListenerContext Context, object Answer, string Type = "text/plain; charset=utf-8")
        {
            byte[] Body = Answer as byte[] ?? Encoding.UTF8.GetBytes(Answer is JToken ? ((JToken)Answer).ToString(Formatting.None) : (string)Answer);
            Context.Response.ContentType = Type;
            Context.Response.OutputStream.Write(Body, 0, Body.Length);
            Context.Response.Close();
        }

        static void Main(string[] Args)
        {
            string Prefix = Args.Length > 1 ? Args[1] : Default_Prefix;
            Server Server = new Server(Args.Length > 0 ? Args[0] : System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "account.json"), Prefix);
            Server.Start();
            Console.WriteLine("WebQQ stand-in at {0}; type: buddy UIN TEXT | group GID UIN TEXT | a JSON poll item", Prefix);
            string Line;
            while ((Line = Console.ReadLine()) != null)
            {
                try { Server.Queue(Line); }
                catch (Exception) { Console.WriteLine("? buddy UIN TEXT | group GID UIN TEXT | a JSON poll item"); }
            }
        }
    }
}
