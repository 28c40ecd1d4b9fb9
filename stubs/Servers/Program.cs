// Stand-in for the outside servers the program and its scripts call, which cannot be had here:
//   the licence server (licence-server.example/InvVal.php): always refuses with "ER1,<reason>";
//   the scripts download site (downloads.example/Downloads/investment/): list.txt ("Tag, Version" per
//     script DLL of <scriptsDir>, read when this starts) and each <Name>.dll;
//   OpenFIGI's search (POST /v2/search) and Robinhood's instrument (/instruments/<id>/) and quote
//     (/quotes/<SYMBOL>/) look-ups, answered from securities.csv beside this exe.
// Usage: mono Servers.exe <port> <scriptsDir>. Listens on 127.0.0.1 only; reached as an http proxy
// (http_proxy=http://127.0.0.1:<port>, request lines carry the whole URL) or directly. A script's Tag
// is read from the button its GetButton makes, so like the program this needs a display.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

/// <summary>
/// Serves the program's outside look-ups from local data. Main reads securities.csv, then loads the
/// script DLLs of the given folder. For each DLL whose IDynamic type builds a button, it adds the
/// button's Tag and the assembly version to the list text and keeps the bytes; DLLs that throw are
/// skipped. Main then hands each accepted loopback connection to a pool thread. Serve reads the
/// request head and any Content-Length body, Answer picks the reply by host, method and path, and
/// Reply writes one response.
/// </summary>
static class Program
{
    static readonly Dictionary<string, byte[]> Dlls = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
    static readonly StringBuilder List = new StringBuilder();
    static List<Dictionary<string, string>> Securities;

    static void Main(string[] args)
    {
        Securities = ReadCsv(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "securities.csv"));
        foreach (var path in Directory.GetFiles(args[1], "*.dll").OrderBy(p => p))
        {
            var bytes = File.ReadAllBytes(path);
            try
            {
                var asm = Assembly.Load(bytes);
                var type = asm.GetTypes().First(t => t.IsClass && t.GetInterfaces().Any(i => i.Name == "IDynamic"));
                var button = type.GetMethod("GetButton").Invoke(Activator.CreateInstance(type), new object[] { asm.FullName });
                List.Append($"{button.GetType().GetProperty("Tag").GetValue(button, null)}, {asm.GetName().Version}\r\n");
                Dlls[Path.GetFileName(path)] = bytes;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine($"skipped {Path.GetFileName(path)}: {ex.GetBaseException().Message}");
            }
        }
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("listening");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            ThreadPool.QueueUserWorkItem(_ => Serve(client));
        }
    }

    static void Serve(TcpClient client)
    {
        using (client)
        using (var stream = client.GetStream())
        {
            try
            {
                var head = ReadHead(stream).Split(new[] { "\r\n" }, StringSplitOptions.None);
                var line = head[0].Split(' ');
                var headers = head.Skip(1).Where(h => h.Contains(":"))
                    .ToDictionary(h => h.Substring(0, h.IndexOf(':')).Trim().ToLowerInvariant(), h => h.Substring(h.IndexOf(':') + 1).Trim());
                var url = line[1].StartsWith("/") ? new Uri("http://" + headers["host"] + line[1]) : new Uri(line[1]);
                var body = "";
                if (headers.ContainsKey("content-length"))
                {
                    if (headers.TryGetValue("expect", out var expect) && expect.StartsWith("100"))
                        Write(stream, Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n"));
                    var data = new byte[int.Parse(headers["content-length"])];
                    for (int n = 0; n < data.Length;)
                        n += stream.Read(data, n, data.Length - n);
                    body = Encoding.UTF8.GetString(data);
                }
                Answer(stream, line[0], url, body);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
            }
        }
    }

    static void Answer(Stream stream, string method, Uri url, string body)
    {
        var path = url.AbsolutePath;
        Match m;
        if (url.Host == "licence-server.example" && path == "/InvVal.php")
            Reply(stream, 200, "text/plain", "ER1,This licence server stand-in activates no licence");
        else if (url.Host == "downloads.example" && path == "/Downloads/investment/list.txt")
            Reply(stream, 200, "text/plain", List.ToString());
        else if (url.Host == "downloads.example" && (m = Regex.Match(path, "^/Downloads/investment/([^/]+\\.dll)$")).Success && Dlls.ContainsKey(m.Groups[1].Value))
            Reply(stream, 200, "application/octet-stream", Dlls[m.Groups[1].Value]);
        else if (method == "POST" && path == "/v2/search")
        {
            var query = Regex.Match(body, "\"query\"\\s*:\\s*\"(.*)\"\\s*}", RegexOptions.Singleline).Groups[1].Value;
            var words = query.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            var found = Securities.Where(s => s["ticker"].Equals(query.Trim(), StringComparison.OrdinalIgnoreCase) ||
                words.Length > 0 && words.All(w => s["name"].Split(' ').Contains(w, StringComparer.OrdinalIgnoreCase)));
            Reply(stream, 200, "application/json", "{\"data\":[" + string.Join(",", found.Select(s => Json("figi", s["figi"], "name", s["name"],
                "ticker", s["ticker"], "exchCode", s["exchCode"], "uniqueID", s["uniqueID"], "securityType", s["securityType"]))) + "]}");
        }
        else if (method == "GET" && (m = Regex.Match(path, "^/instruments/([^/]+)/?$")).Success && Securities.Any(s => s["id"] == m.Groups[1].Value))
        {
            var s = Securities.First(x => x["id"] == m.Groups[1].Value);
            Reply(stream, 200, "application/json", Json("name", s["name"], "symbol", s["ticker"], "id", s["id"],
                "quote", $"http://{url.Authority}/quotes/{s["ticker"]}/", "bloomberg_unique", s["uniqueID"], "state", "active"));
        }
        else if (method == "GET" && (m = Regex.Match(path, "^/quotes/([^/]+)/?$")).Success && Securities.Any(s => s["ticker"] == m.Groups[1].Value))
        {
            var s = Securities.First(x => x["ticker"] == m.Groups[1].Value);
            // Robinhood's quote look-up returns many more fields, such as bid and ask prices; this
            // stub answers with only the symbol, last trade price and update time taken from
            // securities.csv.
            Reply(stream, 200, "application/json", Json("symbol", s["ticker"], "last_trade_price", s["price"], "updated_at", s["updated_at"]));
        }
        else
            Reply(stream, 404, "text/plain", "Not found: " + url);
    }

    // pairs: a JSON key, then its string value.
    static string Json(params string[] pairs)
    {
        var members = new List<string>();
        for (int i = 0; i < pairs.Length; i += 2)
            members.Add($"\"{pairs[i]}\":\"{pairs[i + 1].Replace("\\", "\\\\").Replace("\"", "\\\"")}\"");
        return "{" + string.Join(",", members) + "}";
    }

    static List<Dictionary<string, string>> ReadCsv(string path)
    {
        var lines = File.ReadAllLines(path).Where(l => l.Trim().Length > 0 && !l.StartsWith("#")).ToList();
        var columns = lines[0].Split(',');
        return lines.Skip(1).Select(l => l.Split(',').Select((v, i) => new { k = columns[i], v })
            .ToDictionary(x => x.k, x => x.v)).ToList();
    }

    static string ReadHead(Stream stream)
    {
        var head = new List<byte>();
        while (head.Count < 4 || !(head[head.Count - 4] == 13 && head[head.Count - 3] == 10 && head[head.Count - 2] == 13 && head[head.Count - 1] == 10))
        {
            int b = stream.ReadByte();
            if (b < 0) break;
            head.Add((byte)b);
        }
        return Encoding.ASCII.GetString(head.ToArray());
    }

    static void Reply(Stream stream, int status, string type, string body) => Reply(stream, status, type, Encoding.UTF8.GetBytes(body));

    static void Reply(Stream stream, int status, string type, byte[] body)
    {
        Write(stream, Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(status == 200 ? "OK" : "Not Found")}\r\nContent-Type: {type}\r\nContent-Length: {body.Length}\r\nConnection: close\r\n\r\n"));
        Write(stream, body);
    }

    static void Write(Stream stream, byte[] bytes)
    {
        stream.Write(bytes, 0, bytes.Length);
        stream.Flush();
    }
}
