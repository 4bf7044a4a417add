// Stand-in for the life-cycle-assessment web service the add-on talks to (not the real service):
// sign-in, model upload and a results workbook computed from the uploaded sheet and factors.txt.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace SeltaDexWebService
{
    [DataContract] class Login { [DataMember] public string username, password; }

    [DataContract]
    class LoginResult
    {
        [DataMember] public string username, token_type, access_token, expires_in, refresh_token;
        [DataMember] public string[] roles;
    }

    public class Server
    {
        // Header names of the results sheet: the add-on looks its columns up by these literal
        // placeholders (its hidden strings 8324, 8346, 8532, 10728, 10758, 10792, 10860, 8602).
        static readonly string[] Headers = { "UNREADABLE_8324", "UNREADABLE_8346", "UNREADABLE_8532",
            "UNREADABLE_10728", "UNREADABLE_10758", "UNREADABLE_10792", "UNREADABLE_10860", "UNREADABLE_8602" };

        readonly HttpListener listener = new HttpListener();
        readonly Dictionary<string, string> users = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, string[]> factors = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
        readonly ConcurrentDictionary<string, bool> tokens = new ConcurrentDictionary<string, bool>();
        readonly ConcurrentDictionary<string, IWorkbook> models = new ConcurrentDictionary<string, IWorkbook>();
        /// <summary>The form fields of each upload, by file token: what the service received.</summary>
        public readonly ConcurrentDictionary<string, Dictionary<string, string>> Received = new ConcurrentDictionary<string, Dictionary<string, string>>();

        public static Server Start(int port)
        {
            var s = new Server();
            var dir = Path.GetDirectoryName(typeof(Server).Assembly.Location);
            foreach (var f in ReadLines(Path.Combine(dir, "users.txt"))) s.users[f[0]] = f[1];
            foreach (var f in ReadLines(Path.Combine(dir, "factors.txt"))) s.factors[f[0]] = f;
            s.listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            s.listener.Start();
            new Thread(s.Loop) { IsBackground = true }.Start();
            return s;
        }

        public void Stop() => listener.Close();

        static IEnumerable<string[]> ReadLines(string path) =>
            File.ReadAllLines(path).Where(l => l.Trim() != "" && !l.StartsWith("#"))
                .Select(l => l.Split(';').Select(p => p.Trim()).ToArray());

        void Loop()
        {
            while (true)
            {
                HttpListenerContext c;
                try { c = listener.GetContext(); } catch { return; }
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    try { Handle(c); }
                    catch (Exception e) { Send(c, 500, "text/plain", e.Message); }
                });
            }
        }

        void Handle(HttpListenerContext c)
        {
            var req = c.Request;
            var path = req.Url.AbsolutePath.Split('/');
            if (req.HttpMethod == "POST" && req.Url.AbsolutePath == "/api/login") DoLogin(c);
            else if (req.HttpMethod == "POST" && req.Url.AbsolutePath == "/api/models") AddModel(c);
            else if (req.HttpMethod == "GET" && path.Length == 5 && path[1] == "api" && path[2] == "results")
                GetResults(c, Uri.UnescapeDataString(path[3]));
            else Send(c, 404, "text/plain", "not found");
        }

        void DoLogin(HttpListenerContext c)
        {
            Login login;
            try { login = (Login)new DataContractJsonSerializer(typeof(Login)).ReadObject(c.Request.InputStream); }
            catch (SerializationException) { Send(c, 400, "application/json", "{\"error\":\"bad request\"}"); return; }
            if (login?.username == null || !users.TryGetValue(login.username, out var pw) || pw != login.password)
            {
                Send(c, 403, "application/json", "{\"error\":\"unknown user or wrong password\"}");
                return;
            }
            var result = new LoginResult
            {
                username = login.username, roles = new[] { "user" }, token_type = "Bearer",
                access_token = Guid.NewGuid().ToString(), expires_in = "3600", refresh_token = Guid.NewGuid().ToString()
            };
            tokens[result.access_token] = true;
            var ms = new MemoryStream();
            new DataContractJsonSerializer(typeof(LoginResult)).WriteObject(ms, result);
            Send(c, 200, "application/json", ms.ToArray());
        }

        // Null when the Authorization header is fine, else the status code to answer.
        int? CheckBearer(string header, bool required)
        {
            if (header == null) return required ? 400 : (int?)null;
            if (!header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) return 400;
            return tokens.ContainsKey(header.Substring(7).Trim()) ? (int?)null : 401;
        }

        void AddModel(HttpListenerContext c)
        {
            var auth = CheckBearer(c.Request.Headers["Authorization"], false);
            if (auth != null) { Send(c, auth.Value, "text/plain", "bad bearer token"); return; }
            var m = Regex.Match(c.Request.ContentType ?? "", "boundary=\"?([^\";]+)");
            var body = new MemoryStream();
            c.Request.InputStream.CopyTo(body);
            var parts = m.Success ? ParseMultipart(body.ToArray(), m.Groups[1].Value) : new Dictionary<string, byte[]>();
            IWorkbook wb = null;
            if (parts.TryGetValue("file", out var file))
                try { wb = WorkbookFactory.Create(new MemoryStream(file)); wb.GetSheetAt(0); } catch { wb = null; }
            if (!parts.TryGetValue("FileToken", out var token) || wb == null)
            {
                Send(c, 400, "text/plain", "FileToken and a workbook file are required");
                return;
            }
            // Trimmed: the client ends each field value with a CRLF before the next delimiter's CRLF.
            var key = Encoding.UTF8.GetString(token).Trim();
            models[key] = wb;
            Received[key] = parts.Where(p => p.Key != "file").ToDictionary(p => p.Key, p => Encoding.UTF8.GetString(p.Value).Trim());
            Send(c, 200, "text/plain", Guid.NewGuid().ToString());
        }

        // Parts by form name, and each part's header lines under its name and " head"; the body is
        // bytes (the file part is binary). Each delimiter is
        // CRLF "--" boundary; a CRLF is put in front so a body starting with "--" boundary matches.
        static Dictionary<string, byte[]> ParseMultipart(byte[] body, string boundary)
        {
            var parts = new Dictionary<string, byte[]>();
            var data = new byte[] { 13, 10 }.Concat(body).ToArray();
            var delim = Encoding.ASCII.GetBytes("\r\n--" + boundary);
            var blank = Encoding.ASCII.GetBytes("\r\n\r\n");
            for (int pos = IndexOf(data, delim, 0); pos >= 0;)
            {
                int start = pos + delim.Length, next = IndexOf(data, delim, start);
                if (next < 0) break;
                int head = IndexOf(data, blank, start);
                if (head >= 0 && head < next)
                {
                    var name = Regex.Match(Encoding.UTF8.GetString(data, start, head - start), "\\bname=\"([^\"]*)\"");
                    if (name.Success) parts[name.Groups[1].Value] = data.Skip(head + 4).Take(next - head - 4).ToArray();
                    if (name.Success) parts[name.Groups[1].Value + " head"] = data.Skip(start).Take(head - start).ToArray();
                }
                pos = next;
            }
            return parts;
        }

        static int IndexOf(byte[] data, byte[] find, int from)
        {
            for (int i = from; i <= data.Length - find.Length; i++)
            {
                int j = 0;
                while (j < find.Length && data[i + j] == find[j]) j++;
                if (j == find.Length) return i;
            }
            return -1;
        }

        void GetResults(HttpListenerContext c, string fileToken)
        {
            var auth = CheckBearer(c.Request.Headers["Authorization"], true);
            if (auth != null) { Send(c, auth.Value, "text/plain", "bad bearer token"); return; }
            if (!models.TryGetValue(fileToken, out var wb)) { Send(c, 404, "text/plain", "unknown file token"); return; }
            var ms = new MemoryStream();
            Results(wb.GetSheetAt(0)).Write(ms, false);
            Send(c, 200, "application/vnd.ms-excel", ms.ToArray());
        }

        // Material rows start at row 12, below the export's metadata, and last while column 3
        // (quantity type) is filled:
        // class col 0, IFC material col 1, quantity col 2, thickness col 7, full name col 10.
        IWorkbook Results(ISheet src)
        {
            var book = new HSSFWorkbook();
            var sheet = book.CreateSheet("Results");
            var header = sheet.CreateRow(0);
            for (int i = 0; i < Headers.Length; i++) header.CreateCell(i).SetCellValue(Headers[i]);
            for (int r = 12; Text(src.GetRow(r), 3).Trim() != ""; r++)
            {
                var row = src.GetRow(r);
                var o = sheet.CreateRow(sheet.LastRowNum + 1);
                var material = Text(row, 1);
                o.CreateCell(0).SetCellValue(Text(row, 0));
                o.CreateCell(1).SetCellValue(material);
                var thickness = Number(row, 7);
                if (thickness != null) o.CreateCell(2).SetCellValue(thickness.Value);
                if (factors.TryGetValue(material.Trim(), out var f))
                {
                    var factor = double.Parse(f[1], CultureInfo.InvariantCulture);
                    o.CreateCell(3).SetCellValue("SUCCESS");
                    o.CreateCell(4).SetCellValue((Number(row, 2) ?? 0) * factor);
                    o.CreateCell(5).SetCellValue(factor);
                    o.CreateCell(6).SetCellValue(f[2]);
                }
                else o.CreateCell(3).SetCellValue("UNRECOGNIZED");
                o.CreateCell(7).SetCellValue(Text(row, 10));
            }
            return book;
        }

        static string Text(IRow row, int col)
        {
            var cell = row?.GetCell(col);
            return cell == null ? "" : new DataFormatter(CultureInfo.InvariantCulture).FormatCellValue(cell);
        }

        static double? Number(IRow row, int col)
        {
            var cell = row?.GetCell(col);
            if (cell != null && cell.CellType == CellType.Numeric) return cell.NumericCellValue;
            return double.TryParse(Text(row, col).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : (double?)null;
        }

        static void Send(HttpListenerContext c, int status, string type, string body) =>
            Send(c, status, type, Encoding.UTF8.GetBytes(body));

        // Sent chunked (no Content-Length): Mono's HttpWebRequest then frees the connection as soon
        // as the body is read.
        static void Send(HttpListenerContext c, int status, string type, byte[] body)
        {
            c.Response.StatusCode = status;
            c.Response.ContentType = type;
            c.Response.OutputStream.Write(body, 0, body.Length);
            c.Response.Close();
        }
    }
}
