// Stand-in for the desktop program's local calculation engine: keeps calc sessions over the matter data it is
// given (matter JSON in the context, or a matter it holds by id) and evaluates JavaScript paths and document
// calculations over that data with Jint. Only the engine calls the parts make are served.
using Jint;
using Jint.Native;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Text;

namespace LocalCalcEngine
{
    public class EngineReply
    {
        public int StatusCode { get; set; } = 200;
        /// <summary>JSON text of the result, or the raw text of a string result.</summary>
        public string Text { get; set; }
    }

    public class EngineError : Exception
    {
        public int Status { get; }
        public string Code { get; }
        public EngineError(int status, string code, string message) : base(message) { Status = status; Code = code; }
    }

    public class CalcEngine
    {
        private readonly ConcurrentDictionary<string, JObject> _sessions = new ConcurrentDictionary<string, JObject>();

        /// <summary>Matters the engine holds by id, as the desktop program does; a folder of &lt;id&gt;.json may back it.</summary>
        public ConcurrentDictionary<string, JObject> Matters { get; } = new ConcurrentDictionary<string, JObject>();
        public string MattersFolder { get; set; }
        /// <summary>The headers of the last request, as the engine received them.</summary>
        public JObject LastHeaders { get; private set; }

        public EngineReply Handle(string requestJson)
        {
            var request = JObject.Parse(requestJson);
            LastHeaders = request["Headers"] as JObject;
            var url = (string)request["Url"];
            var route = url.Split('?')[0].ToLowerInvariant();
            var query = url.Contains("?") ? url.Substring(url.IndexOf('?') + 1).Split('&').Select(p => p.Split('='))
                .Where(p => p.Length == 2).ToDictionary(p => p[0], p => Uri.UnescapeDataString(p[1])) : new System.Collections.Generic.Dictionary<string, string>();
            var body = request["Body"] as JObject;
            try
            {
                switch (route)
                {
                    case "/api/session/create":
                        var sessionId = Guid.NewGuid().ToString();
                        _sessions[sessionId] = Root(body["executionContext"]);
                        return Raw(sessionId);
                    case "/api/session/destroy":
                        JObject removed;
                        if (!_sessions.TryRemove(query["sessionId"], out removed)) throw NoSession(query["sessionId"]);
                        return Raw("");
                    case "/api/evaluate/path":
                        return Json(EvaluatePath(Root(body["executionContext"]), (string)body["path"], (string)body["objectId"], body["params"]));
                    case "/api/evaluate/paths":
                        var root = Root(body["executionContext"]);
                        return Json(new JArray(body["paths"].Select(p => EvaluatePath(root, (string)p, (string)body["objectId"], body["params"]))));
                    case "/api/evaluate/objectbyid":
                        var found = FindObject(Root(body["executionContext"]), (string)body["objectId"]);
                        return Json(new JObject { ["objectId"] = body["objectId"], ["status"] = found != null ? "ok" : "error", ["result"] = found?.DeepClone(),
                            ["error"] = found != null ? null : Error("object_not_found", "No object " + body["objectId"]) });
                    case "/api/evaluate/documentcalculation":
                        return Json(EvaluateFunction(Root(body["executionContext"]), Decode((string)body["fnText"]), Decode((string)body["encodedParams"])));
                    case "/api/session/getexecutioncontextobject":
                        var target = (JObject)(Root(body["executionContext"])[(string)body["objectType"]] ?? new JObject()).DeepClone();
                        target[(string)body["objectType"]] = target.DeepClone();
                        return Json(target);
                    case "/api/session/addmainobject":
                        Root(body["executionContext"])[(string)body["objectType"]] = body["object"];
                        return Raw("");
                    case "/api/session/newobject":
                        return Json(NewObject(Root(body["executionContext"]), (string)body["objectType"], body["options"] as JObject ?? new JObject()));
                    case "/api/session/updateobject":
                        UpdateObject(Root(body["executionContext"]), (JObject)body["object"]);
                        return Raw("");
                    case "/api/session/updateobjects":
                        var sessionRoot = Root(body["executionContext"]);
                        foreach (JObject o in body["objects"]) UpdateObject(sessionRoot, o);
                        return Raw("");
                    case "/api/session/removeobject":
                        var obj = FindObject(Root(body["executionContext"]), (string)body["objectId"]);
                        if (obj == null) throw new EngineError(404, "object_not_found", "No object " + body["objectId"]);
                        obj.Remove();
                        return Raw("");
                    case "/api/session/setvaluebyfieldref":
                        SetValue(Root(body["executionContext"]), body["fieldRef"], body["value"]);
                        return Raw("");
                    default:
                        throw new EngineError(404, "not_found", "No route " + route);
                }
            }
            catch (EngineError e)
            {
                return new EngineReply { StatusCode = e.Status, Text = Error(e.Code, e.Message).ToString(Formatting.None) };
            }
            catch (Exception e)
            {
                return new EngineReply { StatusCode = 500, Text = Error("error", e.Message).ToString(Formatting.None) };
            }
        }

        private static EngineReply Raw(string text) => new EngineReply { Text = text };
        private static EngineReply Json(JToken token) => new EngineReply { Text = token.ToString(Formatting.None) };
        private static JObject Error(string code, string message) => new JObject { ["code"] = code, ["message"] = message };
        private static EngineError NoSession(string id) => new EngineError(404, "session_not_found", "No session " + id);
        private static string Decode(string base64) => string.IsNullOrEmpty(base64) ? "" : Encoding.UTF8.GetString(Convert.FromBase64String(base64));

        /// <summary>The data a context names: the session's, or a new one built from the matter, firm and card it carries.</summary>
        private JObject Root(JToken context)
        {
            var sessionId = (string)context?["sessionId"];
            if (!string.IsNullOrEmpty(sessionId))
            {
                JObject session;
                if (!_sessions.TryGetValue(sessionId, out session)) throw NoSession(sessionId);
                return session;
            }
            var root = new JObject { ["matter"] = Load(context, "matter"), ["firm"] = Load(context, "firm"), ["card"] = Load(context, "card") };
            if (root["matter"].Type == JTokenType.Null && !string.IsNullOrEmpty((string)context?["matterGUID"]))
                throw new EngineError(404, "matter_not_found", "No matter " + context["matterGUID"]);
            return root;
        }

        private JToken Load(JToken context, string name)
        {
            var json = (string)context?[name + "JSON"];
            if (!string.IsNullOrWhiteSpace(json)) return JObject.Parse(json);
            var id = (string)context?[name + "GUID"];
            JObject matter;
            if (name == "matter" && !string.IsNullOrEmpty(id))
            {
                if (Matters.TryGetValue(id, out matter)) return matter.DeepClone();
                var file = MattersFolder == null ? null : Path.Combine(MattersFolder, id + ".json");
                if (file != null && File.Exists(file)) return JObject.Parse(File.ReadAllText(file));
            }
            return JValue.CreateNull();
        }

        /// <summary>The data as the scripts see it: each class of definable table also as matter.&lt;class&gt;List.</summary>
        private static JObject ScriptView(JObject root)
        {
            var view = (JObject)root.DeepClone();
            if (view["matter"] is JObject matter && matter["definableTables"] is JArray tables)
            {
                matter["definableTableList"] = tables.DeepClone();
                foreach (var group in tables.GroupBy(t => (string)t["__className"] ?? ""))
                    if (group.Key.Length > 0) matter[char.ToLowerInvariant(group.Key[0]) + group.Key.Substring(1) + "List"] = new JArray(group.Select(t => t.DeepClone()));
            }
            return view;
        }

        private static Engine Script(JObject root, JToken parameters)
        {
            var engine = new Engine(o => o.TimeoutInterval(TimeSpan.FromSeconds(5)));
            foreach (var property in ScriptView(root).Properties())
                engine.SetValue(property.Name, engine.Evaluate("(" + property.Value.ToString(Formatting.None) + ")"));
            engine.SetValue("params", engine.Evaluate("(" + (parameters ?? new JObject()).ToString(Formatting.None) + ")"));
            return engine;
        }

        private static JToken ToToken(Engine engine, JsValue value)
        {
            engine.SetValue("__value", value);
            var json = engine.Evaluate("JSON.stringify(__value)");
            return json.IsUndefined() ? JValue.CreateNull() : JToken.Parse(json.AsString());
        }

        private JObject EvaluatePath(JObject root, string path, string rootObjectId, JToken parameters)
        {
            var result = new JObject { ["path"] = path };
            try
            {
                var engine = Script(root, parameters);
                JsValue value;
                if (!string.IsNullOrEmpty(rootObjectId))
                {
                    var obj = FindObject(root, rootObjectId) ?? throw new EngineError(404, "object_not_found", "No object " + rootObjectId);
                    engine.SetValue("__root", engine.Evaluate("(" + obj.ToString(Formatting.None) + ")"));
                    value = engine.Evaluate("with (__root) { " + path + " }");
                }
                else
                {
                    value = engine.Evaluate(path);
                }
                if (value.IsUndefined()) throw new EngineError(404, "path_not_found", "Path " + path + " has no value");
                result["status"] = "ok";
                result["result"] = ToToken(engine, value);
            }
            catch (Exception e) when (e is EngineError || e is Jint.Runtime.JavaScriptException)
            {
                result["status"] = "error";
                result["result"] = null;
                result["error"] = Error((e as EngineError)?.Code ?? "path_error", e.Message);
            }
            return result;
        }

        /// <summary>Runs a document calculation: the function text is called with the given parameters.</summary>
        private JObject EvaluateFunction(JObject root, string fnText, string parametersJson)
        {
            try
            {
                var engine = Script(root, null);
                var fn = engine.Evaluate("(" + fnText + ")");
                var args = string.IsNullOrEmpty(parametersJson) ? new JsValue[0] :
                    JArray.Parse(parametersJson).Select(p => engine.Evaluate("(" + p.ToString(Formatting.None) + ")")).ToArray();
                var value = fn is Jint.Native.Function.Function ? engine.Invoke(fn, args) : fn;
                return new JObject { ["status"] = "ok", ["result"] = ToToken(engine, value) };
            }
            catch (Jint.Runtime.JavaScriptException e)
            {
                return new JObject { ["status"] = "error", ["result"] = null, ["error"] = Error("calculation_error", e.Message) };
            }
        }

        private static JObject FindObject(JObject root, string id)
        {
            return root.Descendants().OfType<JObject>().FirstOrDefault(o => (string)o["__id"] == id);
        }

        private static JObject NewObject(JObject root, string objectType, JObject options)
        {
            var matter = root["matter"] as JObject ?? (JObject)(root["matter"] = new JObject());
            var list = objectType == "matterCard" ? "matterCards" : "definableTables";
            var items = matter[list] as JArray ?? (JArray)(matter[list] = new JArray());
            var className = (string)options["class"];
            var obj = new JObject
            {
                ["__id"] = (string)options["id"] ?? Guid.NewGuid().ToString(),
                ["__className"] = className,
                ["__tableId"] = (string)options["tableId"] ?? className,
                ["__fileOrder"] = items.Count(i => (string)i["__className"] == className) + 1,
                ["__displayOrder"] = options["displayOrder"] ?? 0
            };
            if (options["cardId"] != null) obj["__inherited"] = options["cardId"];
            items.Add(obj);
            return (JObject)obj.DeepClone();
        }

        private static void UpdateObject(JObject root, JObject update)
        {
            var obj = FindObject(root, (string)update["__id"]) ?? throw new EngineError(404, "object_not_found", "No object " + update["__id"]);
            obj.Merge(update, new JsonMergeSettings { MergeArrayHandling = MergeArrayHandling.Replace });
        }

        /// <summary>Writes a value at a path (from the object rootObjectId names, or from the top), making the objects on the way.</summary>
        private static void SetValue(JObject root, JToken fieldRef, JToken value)
        {
            var path = (string)fieldRef?["path"];
            if (string.IsNullOrEmpty(path)) throw new EngineError(400, "invalid_field_ref", "Only path field references are served");
            var rootObjectId = (string)fieldRef["rootObjectId"];
            JObject current = string.IsNullOrEmpty(rootObjectId) ? root
                : FindObject(root, rootObjectId) ?? throw new EngineError(404, "object_not_found", "No object " + rootObjectId);
            var parts = path.Split('.');
            foreach (var part in parts.Take(parts.Length - 1))
                current = current[part] as JObject ?? (JObject)(current[part] = new JObject());
            current[parts.Last()] = value?.DeepClone() ?? JValue.CreateNull();
        }
    }
}
