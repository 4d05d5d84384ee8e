// Stand-in for Azure Table storage at the development-storage address that the connection
// string UseDevelopmentStorage=true names (http://127.0.0.1:10002/devstoreaccount1/). It keeps
// tables and rows in memory, checks no signatures, and answers the JSON (minimal metadata) that
// the WindowsAzure.Storage client and its data-services layer read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TableStorage
{
    public class TableStorageServer : IDisposable
    {
        public const string BaseAddress = "http://127.0.0.1:10002/devstoreaccount1/";

        private readonly HttpListener _listener = new HttpListener();
        private readonly Dictionary<string, SortedDictionary<string, JObject>> _tables =
            new Dictionary<string, SortedDictionary<string, JObject>>(StringComparer.OrdinalIgnoreCase);
        private DateTime _lastTimestamp = DateTime.MinValue;

        public static void Main()
        {
            using (var server = new TableStorageServer())
            {
                Console.WriteLine("Table storage stand-in listening at " + BaseAddress);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public TableStorageServer()
        {
            _listener.Prefixes.Add(BaseAddress);
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                try { Handle(context); }
                catch (Exception ex) { Reply(context.Response, 500, Error("InternalError", ex.Message)); }
                context.Response.Close();
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var response = context.Response;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath.Substring("/devstoreaccount1/".Length));
            string body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            var query = request.QueryString;

            Match tableName = Regex.Match(path, @"^Tables(?:\('(?<name>[^']*)'\)|\(\))?$");
            if (tableName.Success)
            {
                string name = tableName.Groups["name"].Success ? tableName.Groups["name"].Value : JObject.Parse(body)["TableName"].ToString();
                bool exists = _tables.ContainsKey(name);
                var entry = new JObject { ["odata.metadata"] = BaseAddress + "$metadata#Tables/@Element", ["TableName"] = name };
                switch (request.HttpMethod)
                {
                    case "GET":
                        Reply(response, exists ? 200 : 404, exists ? entry : Error("TableNotFound", "The table specified does not exist."));
                        return;
                    case "POST":
                        if (exists) { Reply(response, 409, Error("TableAlreadyExists", "The table specified already exists.")); return; }
                        _tables[name] = new SortedDictionary<string, JObject>(StringComparer.Ordinal);
                        response.AddHeader("Location", BaseAddress + "Tables('" + name + "')");
                        Reply(response, 201, entry);
                        return;
                    case "DELETE":
                        if (!_tables.Remove(name)) { Reply(response, 404, Error("TableNotFound", "The table specified does not exist.")); return; }
                        Reply(response, 204, null);
                        return;
                }
            }

            // An entity group transaction goes to "$batch", which fails this pattern and gets 404
            // TableNotFound here, unlike the real service, which runs the batch.
            Match target = Regex.Match(path, @"^(?<table>[A-Za-z][A-Za-z0-9]*)(?:\((?<keys>.*)\))?$");
            SortedDictionary<string, JObject> rows;
            if (!target.Success || !_tables.TryGetValue(target.Groups["table"].Value, out rows))
            {
                Reply(response, 404, Error("TableNotFound", "The table specified does not exist."));
                return;
            }
            string table = target.Groups["table"].Value;
            Dictionary<string, string> keys = Comparisons(target.Groups["keys"].Value, ",");

            if (request.HttpMethod == "POST")
            {
                JObject sent = JObject.Parse(body);
                string partitionKey = (string)sent["PartitionKey"], rowKey = (string)sent["RowKey"];
                string rowId = RowId(partitionKey, rowKey);
                if (rows.ContainsKey(rowId)) { Reply(response, 409, Error("EntityAlreadyExists", "The specified entity already exists.")); return; }

                DateTime timestamp = DateTime.UtcNow;
                // Timestamps here always rise by at least one tick across all tables; the real
                // service takes Timestamp from its own clock without that promise.
                if (timestamp <= _lastTimestamp) timestamp = _lastTimestamp.AddTicks(1);
                _lastTimestamp = timestamp;
                string stamp = timestamp.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ");
                string etag = "W/\"datetime'" + Uri.EscapeDataString(stamp) + "'\"";
                var stored = new JObject { ["odata.etag"] = etag, ["PartitionKey"] = partitionKey, ["RowKey"] = rowKey, ["Timestamp"] = stamp };
                // Annotations of the client and null values are not stored, as in the real service;
                // the server sets Timestamp.
                foreach (var property in sent.Properties().Where(p => !p.Name.StartsWith("odata.") && p.Value.Type != JTokenType.Null && !stored.ContainsKey(p.Name)))
                    stored.Add(property.Name, property.Value);
                rows[rowId] = stored;

                response.AddHeader("Location", BaseAddress + table + "(PartitionKey='" + partitionKey.Replace("'", "''") + "',RowKey='" + rowKey.Replace("'", "''") + "')");
                response.AddHeader("ETag", etag);
                var reply = new JObject { ["odata.metadata"] = BaseAddress + "$metadata#" + table + "/@Element" };
                reply.Merge(stored);
                Reply(response, 201, reply);
                return;
            }

            if (request.HttpMethod == "DELETE")
            {
                string partitionKey, rowKey;
                if (keys.TryGetValue("PartitionKey", out partitionKey) && keys.TryGetValue("RowKey", out rowKey) && rows.Remove(RowId(partitionKey, rowKey)))
                    Reply(response, 204, null);
                else
                    Reply(response, 404, Error("ResourceNotFound", "The specified resource does not exist."));
                return;
            }

            if (request.HttpMethod == "GET")
            {
                if (query["$orderby"] != null || query["$skip"] != null)
                {
                    Reply(response, 501, Error("NotImplemented", "The requested operation is not implemented on the specified resource."));
                    return;
                }
                // Only eq comparisons joined by " and " are read here; the real service also takes
                // ne, gt, ge, lt, le, or and not. Any other filter throws NotSupportedException,
                // which Serve turns into a 500.
                Dictionary<string, string> filter = Comparisons(query["$filter"] ?? "", " and ");
                IEnumerable<JObject> found = rows.Values.Where(row => filter.All(f => (string)row[f.Key] == f.Value));
                if (query["$top"] != null) found = found.Take(int.Parse(query["$top"]));
                // Every matching row comes back in one response with no continuation headers,
                // whereas the real service returns at most 1000 entities per page.
                Reply(response, 200, new JObject
                {
                    ["odata.metadata"] = BaseAddress + "$metadata#" + table,
                    ["value"] = new JArray(found)
                });
                return;
            }

            // Updates by PUT or MERGE get 501 here, while the real service replaces or merges the
            // entity.
            Reply(response, 501, Error("NotImplemented", "The requested operation is not implemented on the specified resource."));
        }

        // Reads "Name eq 'value'" comparisons (or "Name='value'" keys) joined by the separator.
        private static Dictionary<string, string> Comparisons(string text, string separator)
        {
            var found = new Dictionary<string, string>();
            foreach (string part in text.Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries))
            {
                Match comparison = Regex.Match(part, @"^\s*\(?\s*(?<name>\w+)\s*(?:eq|=)\s*'(?<value>(?:[^']|'')*)'\s*\)?\s*$");
                if (!comparison.Success) throw new NotSupportedException("Unsupported filter: " + part);
                found[comparison.Groups["name"].Value] = comparison.Groups["value"].Value.Replace("''", "'");
            }
            return found;
        }

        // Orders rows by PartitionKey, then RowKey.
        private static string RowId(string partitionKey, string rowKey)
        {
            return partitionKey + "\u0000" + rowKey;
        }

        private static JObject Error(string code, string message)
        {
            return new JObject
            {
                ["odata.error"] = new JObject
                {
                    ["code"] = code,
                    ["message"] = new JObject { ["lang"] = "en-US", ["value"] = message }
                }
            };
        }

        private static void Reply(HttpListenerResponse response, int status, JObject body)
        {
            response.StatusCode = status;
            response.AddHeader("DataServiceVersion", "3.0;");
            if (body == null) return;
            byte[] bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None));
            response.ContentType = "application/json;odata=minimalmetadata;streaming=true;charset=utf-8";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
        }
    }
}
