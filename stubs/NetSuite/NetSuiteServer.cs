// Stand-in for the NetSuite server, which cannot be had here. It answers, on a 127.0.0.1 port,
// the SuiteTalk SOAP operations (schema 2023_1) that Insight.NetSuite's NetSuiteService sends:
// add, addList, update, updateList, deleteList, get, getList, getAll, search, searchMoreWithId,
// getCustomizationId and getDataCenterUrls; and the REST calls /rest/tokeninfo and
// /rest/issuetoken. It keeps the records it is seeded with and given, answers searches from them,
// and checks the token passport (fields present, token known, HMAC-SHA256 signature right).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace NetSuiteStandIn
{
    public sealed class NetSuiteServer : IDisposable
    {
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace Xsi = "http://www.w3.org/2001/XMLSchema-instance";
        static readonly XNamespace Msgs = "urn:messages_2023_1.platform.webservices.netsuite.com";
        static readonly XNamespace Core = "urn:core_2023_1.platform.webservices.netsuite.com";
        static readonly XNamespace Faults = "urn:faults_2023_1.platform.webservices.netsuite.com";

        // The kinds getCustomizationId lists and a CustomizationRef may name.
        static readonly string[] CustomizationKinds = { "CustomRecordType", "OtherCustomField", "TransactionBodyCustomField", "TransactionColumnCustomField" };
        static readonly string[] BooleanFields = { "isInactive", "isYear", "isQuarter", "isAdjust" };

        readonly object _lock = new object();
        readonly Dictionary<string, List<XElement>> _records = new Dictionary<string, List<XElement>>();
        readonly Dictionary<string, List<XElement>> _searches = new Dictionary<string, List<XElement>>();
        readonly List<XElement> _logins, _consumers, _tokens;
        readonly string _account, _companyName;
        readonly int _pageSize;
        HttpListener _listener;
        Thread _thread;

        public string BaseUrl { get; private set; }

        /// <summary>Loads the account, logins, consumers, tokens and records of a seed file.</summary>
        public NetSuiteServer(string seedFile)
        {
            var seed = XDocument.Load(seedFile).Root;
            _account = (string)seed.Attribute("account");
            _companyName = (string)seed.Attribute("companyName") ?? _account;
            _pageSize = (int?)seed.Attribute("pageSize") ?? 1000;
            _logins = seed.Elements("login").ToList();
            _consumers = seed.Elements("consumer").ToList();
            _tokens = seed.Elements("token").ToList();
            foreach (var record in seed.Elements("records").Elements().ToList())
            {
                NormalizeTypes(record);
                Store(Kind(record)).Add(new XElement(record));
            }
        }

        /// <summary>Listens on 127.0.0.1 (a free port when none is given).</summary>
        public void Start(int port = 0)
        {
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            BaseUrl = "http://127.0.0.1:" + port;
            _listener = new HttpListener();
            _listener.Prefixes.Add(BaseUrl + "/");
            _listener.Start();
            _thread = new Thread(Listen) { IsBackground = true, Name = "NetSuite stand-in" };
            _thread.Start();
        }

        public void Stop()
        {
            if (_listener == null) return;
            _listener.Close();
            _listener = null;
        }

        public void Dispose() => Stop();

        /// <summary>Copies of the records of one kind (e.g. "Budget") as they are stored now.</summary>
        public IList<XElement> Records(string kind)
        {
            lock (_lock) return Store(kind).Select(r => new XElement(r)).ToList();
        }

        void Listen()
        {
            while (true)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                try { Handle(context); }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex);
                    try { WriteFault(context, "unexpectedErrorFault", "UNEXPECTED_ERROR", ex.Message); } catch (Exception) { }
                }
                finally { context.Response.Close(); }
            }
        }

        void Handle(HttpListenerContext context)
        {
            string path = context.Request.Url.AbsolutePath;
            lock (_lock)
            {
                if (path.EndsWith("/rest/tokeninfo", StringComparison.OrdinalIgnoreCase)) TokenInfo(context);
                else if (path.EndsWith("/rest/issuetoken", StringComparison.OrdinalIgnoreCase)) IssueToken(context);
                else if (context.Request.HttpMethod == "POST" && path.StartsWith("/services/", StringComparison.OrdinalIgnoreCase)) SoapCall(context);
                else context.Response.StatusCode = 404;
            }
        }

        #region SOAP

        void SoapCall(HttpListenerContext context)
        {
            var envelope = XDocument.Load(context.Request.InputStream).Root;
            var operation = envelope.Element(Soap + "Body").Elements().First();
            string name = operation.Name.LocalName;
            NormalizeTypes(operation);

            // getDataCenterUrls is answered without a sign-in, as it comes before one.
            if (name != "getDataCenterUrls")
            {
                var passport = envelope.Element(Soap + "Header")?.Elements().FirstOrDefault(e => e.Name.LocalName == "tokenPassport");
                string refusal = CheckPassport(passport);
                if (refusal != null)
                {
                    WriteFault(context, "invalidCredentialsFault", "INVALID_LOGIN_CREDENTIALS", refusal);
                    return;
                }
            }

            XElement result;
            try
            {
                result = Operate(name, operation);
            }
            catch (Exception ex)
            {
                WriteFault(context, "unexpectedErrorFault", "UNEXPECTED_ERROR", ex.Message);
                return;
            }
            if (result == null)
            {
                WriteFault(context, "unexpectedErrorFault", "UNEXPECTED_ERROR", "Operation not supported: " + name);
                return;
            }

            var response = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soapenv", Soap), new XAttribute(XNamespace.Xmlns + "xsi", Xsi),
                new XElement(Soap + "Body", new XElement(Msgs + (name + "Response"), result)));
            WriteXml(context, 200, response);
        }

        XElement Operate(string name, XElement op)
        {
            switch (name)
            {
                case "add": return WriteResponse(Add(Child(op, "record")));
                case "update": return WriteResponse(Update(Child(op, "record")));
                case "addList": return WriteResponseList(op.Elements().Where(e => e.Name.LocalName == "record").Select(Add));
                case "updateList": return WriteResponseList(op.Elements().Where(e => e.Name.LocalName == "record").Select(Update));
                case "deleteList": return WriteResponseList(op.Elements().Where(e => e.Name.LocalName == "baseRef").Select(Delete));
                case "get": return ReadResponse(Child(op, "baseRef"));
                case "getList":
                    return new XElement(Msgs + "readResponseList", Status(null),
                        op.Elements().Where(e => e.Name.LocalName == "baseRef").Select(ReadResponse));
                case "getAll":
                    {
                        var records = Store(Upper(Val(Child(op, "record"), "recordType")));
                        return new XElement(Core + "getAllResult", Status(null), RecordList(records));
                    }
                case "search": return Search(Child(op, "searchRecord"));
                case "searchMoreWithId": return Page(Val(op, "searchId"), int.Parse(Val(op, "pageIndex"), CultureInfo.InvariantCulture));
                case "getCustomizationId": return CustomizationIds(Child(op, "customizationType"), Val(op, "includeInactives") == "true");
                case "getDataCenterUrls":
                    {
                        if (!string.Equals(Val(op, "account"), _account, StringComparison.OrdinalIgnoreCase))
                            return new XElement(Core + "getDataCenterUrlsResult", Status(Error("INVALID_KEY_OR_REF", "Unknown account: " + Val(op, "account"))));
                        return new XElement(Core + "getDataCenterUrlsResult", Status(null),
                            new XElement(Core + "dataCenterUrls",
                                new XElement(Core + "restDomain", BaseUrl),
                                new XElement(Core + "webservicesDomain", BaseUrl),
                                new XElement(Core + "systemDomain", BaseUrl)));
                    }
                default: return null;
            }
        }

        /// <summary>
        /// Besides the account, token and consumer lookups, this stub only checks that the nonce
        /// and timestamp are present and always signs with HMAC-SHA256 without reading the
        /// signature's algorithm attribute, whereas NetSuite also refuses timestamps too far from
        /// its clock.
        /// </summary>
        string CheckPassport(XElement passport)
        {
            if (passport == null) return "No token passport was sent.";
            foreach (var field in new[] { "account", "consumerKey", "token", "nonce", "timestamp", "signature" })
                if (string.IsNullOrWhiteSpace(Val(passport, field))) return "Token passport lacks " + field + ".";
            if (!string.Equals(Val(passport, "account"), _account, StringComparison.OrdinalIgnoreCase)) return "Unknown account.";
            var token = _tokens.FirstOrDefault(t => (string)t.Attribute("id") == Val(passport, "token") && (string)t.Attribute("consumerKey") == Val(passport, "consumerKey"));
            var consumer = _consumers.FirstOrDefault(c => (string)c.Attribute("key") == Val(passport, "consumerKey"));
            if (token == null || consumer == null) return "Unknown consumer or token.";
            string key = (string)consumer.Attribute("secret") + "&" + (string)token.Attribute("secret");
            string text = string.Join("&", Val(passport, "account"), Val(passport, "consumerKey"), Val(passport, "token"), Val(passport, "nonce"), Val(passport, "timestamp"));
            return Sign(key, text) == Val(passport, "signature") ? null : "Token passport signature is wrong.";
        }

        // Outcome of one write: the stored record, or an error.
        sealed class Outcome
        {
            public XElement Record;
            public XElement Error;
        }

        Outcome Add(XElement record)
        {
            string kind = Kind(record);
            var list = Store(kind);
            var stored = new XElement(record) { Name = "record" };
            int next = list.Select(r => int.TryParse(Val(r, "internalId"), out int id) ? id : 0).DefaultIfEmpty(0).Max() + 1;
            stored.SetAttributeValue("internalId", next.ToString(CultureInfo.InvariantCulture));
            // A budget not given an accounting book is kept in the primary one.
            if (kind == "Budget" && Child(stored, "accountingBook") == null)
                stored.Add(new XElement(TypeNamespace(stored) + "accountingBook", new XAttribute("internalId", "1")));
            RemoveNullFields(stored, record);
            list.Add(stored);
            return new Outcome { Record = stored };
        }

        Outcome Update(XElement record)
        {
            var stored = Find(Kind(record), Val(record, "internalId"), Val(record, "externalId"));
            if (stored == null) return new Outcome { Error = Error("RCRD_DSNT_EXIST", "That record does not exist.") };
            foreach (var field in record.Elements())
            {
                string name = field.Name.LocalName;
                if (name == "nullFieldList") continue;
                if (name == "customFieldList")
                {
                    var list = Child(stored, "customFieldList");
                    if (list == null) stored.Add(list = new XElement(field.Name));
                    foreach (var custom in field.Elements())
                    {
                        list.Elements().Where(c => FieldKey(c) == FieldKey(custom)).Remove();
                        list.Add(new XElement(custom));
                    }
                    continue;
                }
                stored.Elements().Where(e => e.Name.LocalName == name).Remove();
                stored.Add(new XElement(field));
            }
            if (Val(record, "externalId") != null) stored.SetAttributeValue("externalId", Val(record, "externalId"));
            RemoveNullFields(stored, record);
            return new Outcome { Record = stored };
        }

        Outcome Delete(XElement baseRef)
        {
            var stored = FindByRef(baseRef);
            if (stored == null) return new Outcome { Error = Error("RCRD_DSNT_EXIST", "That record does not exist.") };
            foreach (var list in _records.Values) list.Remove(stored);
            return new Outcome { Record = stored };
        }

        static void RemoveNullFields(XElement stored, XElement record)
        {
            foreach (var name in Child(record, "nullFieldList")?.Elements().Select(e => e.Value).ToList() ?? new List<string>())
            {
                stored.Elements().Where(e => e.Name.LocalName == name).Remove();
                Child(stored, "customFieldList")?.Elements().Where(c => (string)c.Attribute("scriptId") == name || (string)c.Attribute("internalId") == name).Remove();
            }
            Child(stored, "nullFieldList")?.Remove();
        }

        static string FieldKey(XElement customField) => (string)customField.Attribute("scriptId") ?? (string)customField.Attribute("internalId");

        XElement WriteResponse(Outcome outcome) => new XElement(Msgs + "writeResponse", Status(outcome.Error),
            outcome.Record == null ? null : new XElement(Msgs + "baseRef", new XAttribute(XNamespace.Xmlns + "nsc", Core), new XAttribute(Xsi + "type", "nsc:RecordRef"),
                new XAttribute("internalId", Val(outcome.Record, "internalId"))));

        XElement WriteResponseList(IEnumerable<Outcome> outcomes) =>
            new XElement(Msgs + "writeResponseList", Status(null), outcomes.ToList().Select(WriteResponse));

        XElement ReadResponse(XElement baseRef)
        {
            var stored = FindByRef(baseRef);
            if (stored == null) return new XElement(Msgs + "readResponse", Status(Error("RCRD_DSNT_EXIST", "That record does not exist.")));
            return new XElement(Msgs + "readResponse", Status(null), Renamed(stored, Msgs + "record"));
        }

        XElement FindByRef(XElement baseRef)
        {
            string refType = TypeName(baseRef);
            string id = Val(baseRef, "internalId"), externalId = Val(baseRef, "externalId");
            if (refType == "CustomRecordRef")
                return Store("CustomRecord").FirstOrDefault(r => Val(Child(r, "recType"), "internalId") == Val(baseRef, "typeId") && IdMatches(r, id, externalId));
            if (refType == "CustomizationRef")
                return CustomizationKinds.SelectMany(Store).FirstOrDefault(r => Val(r, "internalId") == id && (Val(baseRef, "scriptId") == null || Val(r, "scriptId") == Val(baseRef, "scriptId")));
            return Find(Upper(Val(baseRef, "type")), id, externalId);
        }

        XElement Find(string kind, string internalId, string externalId) => Store(kind).FirstOrDefault(r => IdMatches(r, internalId, externalId));

        static bool IdMatches(XElement record, string internalId, string externalId) =>
            internalId != null ? Val(record, "internalId") == internalId : externalId != null && Val(record, "externalId") == externalId;

        XElement CustomizationIds(XElement customizationType, bool includeInactives)
        {
            string kind = Upper(Val(customizationType, "getCustomizationType"));
            var refs = Store(kind).Where(r => includeInactives || Val(r, "isInactive") != "true")
                .Select(r => new XElement(Core + "customizationRef",
                    new XAttribute("internalId", Val(r, "internalId")),
                    Val(r, "scriptId") == null ? null : new XAttribute("scriptId", Val(r, "scriptId")),
                    new XElement(Core + "name", Val(r, "label") ?? Val(r, "recordName") ?? Val(r, "name"))));
            return new XElement(Core + "getCustomizationIdResult", Status(null), new XElement(Core + "customizationRefList", refs));
        }

        #endregion

        #region Search

        XElement Search(XElement searchRecord)
        {
            string type = TypeName(searchRecord);
            var basic = type.EndsWith("SearchBasic") ? searchRecord : Child(searchRecord, "basic");
            string kind = type.EndsWith("SearchBasic") ? type.Substring(0, type.Length - "SearchBasic".Length) : type.Substring(0, type.Length - "Search".Length);

            IEnumerable<XElement> candidates;
            // Item searches cover every stored kind whose name ends in "Item", and transaction
            // searches look only at stored journal entries; NetSuite's transaction search spans
            // all transaction types.
            if (kind == "Item") candidates = _records.Where(p => p.Key.EndsWith("Item")).SelectMany(p => p.Value);
            else if (kind == "Transaction") candidates = Store("JournalEntry");
            else candidates = Store(kind);

            var criteria = basic?.Elements().ToList() ?? new List<XElement>();
            var found = candidates.Where(r => criteria.All(c => Matches(r, c))).ToList();
            string searchId = Guid.NewGuid().ToString("N");
            _searches[searchId] = found;
            return Page(searchId, 1);
        }

        XElement Page(string searchId, int pageIndex)
        {
            if (searchId == null || !_searches.TryGetValue(searchId, out var found))
                return new XElement(Core + "searchResult", Status(Error("INVALID_SEARCH", "Unknown search id.")));
            int pages = (found.Count + _pageSize - 1) / _pageSize;
            return new XElement(Core + "searchResult", Status(null),
                new XElement(Core + "totalRecords", found.Count),
                new XElement(Core + "totalPages", pages),
                new XElement(Core + "pageIndex", pageIndex),
                new XElement(Core + "searchId", searchId),
                RecordList(found.Skip((pageIndex - 1) * _pageSize).Take(_pageSize)));
        }

        static bool Matches(XElement record, XElement criterion)
        {
            string name = criterion.Name.LocalName;
            var values = criterion.Elements().Where(e => e.Name.LocalName == "searchValue").ToList();
            switch (name)
            {
                case "customFieldList": return criterion.Elements().All(c => CustomFieldMatches(record, c));
                case "recType": return Val(Child(record, "recType"), "internalId") == Val(criterion, "internalId");
                // Only the "_journal" type value can match here, so a transaction search for any
                // other type finds nothing in this stub.
                case "type": return values.Any(v => v.Value == "_journal") && Kind(record) == "JournalEntry";
                // The operator is ignored and only equality with the first search value is tested,
                // unlike NetSuite's long-field search, which also offers operators such as
                // greaterThan and between.
                case "internalIdNumber": return Val(record, "internalId") == values.FirstOrDefault()?.Value;
            }
            if (BooleanFields.Contains(name))
                return (Val(record, name) == "true") == (values.FirstOrDefault()?.Value == "true");
            // A criterion whose values carry internal ids is always treated as anyOf; the operator
            // is not read, so noneOf, which NetSuite supports for select fields, behaves here like
            // anyOf.
            if (values.Any(v => v.Attribute("internalId") != null))
            {
                string id = Val(Child(record, name), "internalId");
                return id != null && values.Any(v => (string)v.Attribute("internalId") == id);
            }
            return StringMatches(RecordText(record, name), (string)criterion.Attribute("operator"), values.FirstOrDefault()?.Value);
        }

        static bool CustomFieldMatches(XElement record, XElement criterion)
        {
            var field = Child(record, "customFieldList")?.Elements().FirstOrDefault(c =>
                (criterion.Attribute("scriptId") != null && (string)c.Attribute("scriptId") == (string)criterion.Attribute("scriptId")) ||
                (criterion.Attribute("internalId") != null && (string)c.Attribute("internalId") == (string)criterion.Attribute("internalId")));
            var values = criterion.Elements().Where(e => e.Name.LocalName == "searchValue").ToList();
            var value = field == null ? null : Child(field, "value");
            // Multi-select custom-field criteria are likewise always treated as anyOf against the
            // field's single stored value, ignoring the operator.
            if (TypeName(criterion) == "SearchMultiSelectCustomField")
                return value != null && values.Any(v => (string)v.Attribute("internalId") == Val(value, "internalId"));
            return StringMatches(value?.Value, (string)criterion.Attribute("operator"), values.FirstOrDefault()?.Value);
        }

        static bool StringMatches(string actual, string op, string wanted)
        {
            // A missing operator counts as "is". Only is, empty and notEmpty are handled; any
            // other operator, such as contains or startsWith, which NetSuite's string search
            // supports, matches nothing here.
            switch (op ?? "is")
            {
                case "notEmpty": return !string.IsNullOrEmpty(actual);
                case "empty": return string.IsNullOrEmpty(actual);
                case "is": return actual != null && string.Equals(actual, wanted, StringComparison.OrdinalIgnoreCase);
                default: return false;
            }
        }

        // The record field a basic search field reads.
        static string RecordText(XElement record, string searchField)
        {
            switch (searchField)
            {
                case "number": return Val(record, "acctNumber");
                case "externalIdString": return Val(record, "externalId");
                case "name": return Val(record, "name") ?? Val(record, "acctName") ?? Val(record, "recordName");
                case "itemId": return Val(record, "itemId") ?? Val(record, "name");
                default: return Val(record, searchField);
            }
        }

        #endregion

        #region REST

        void TokenInfo(HttpListenerContext context)
        {
            var auth = AuthorizationFields(context, "OAuth");
            foreach (var field in new[] { "realm", "oauth_consumer_key", "oauth_token", "oauth_signature_method", "oauth_timestamp", "oauth_nonce", "oauth_version", "oauth_signature" })
                if (!auth.ContainsKey(field)) { WriteJsonError(context, "INVALID_LOGIN_ATTEMPT", "Authorization lacks " + field + "."); return; }
            var token = _tokens.FirstOrDefault(t => (string)t.Attribute("id") == auth["oauth_token"] && (string)t.Attribute("consumerKey") == auth["oauth_consumer_key"]);
            var consumer = _consumers.FirstOrDefault(c => (string)c.Attribute("key") == auth["oauth_consumer_key"]);
            if (token == null || consumer == null || !string.Equals(auth["realm"], _account, StringComparison.OrdinalIgnoreCase))
            {
                WriteJsonError(context, "INVALID_LOGIN_ATTEMPT", "Invalid login attempt.");
                return;
            }
            // Only the oauth_ fields go into the signature base string, and any query parameters
            // of the request are left out, whereas OAuth 1.0 signing includes them.
            string parameters = $"oauth_consumer_key={Uri.EscapeDataString(auth["oauth_consumer_key"])}&oauth_nonce={Uri.EscapeDataString(auth["oauth_nonce"])}&oauth_signature_method={auth["oauth_signature_method"]}&oauth_timestamp={auth["oauth_timestamp"]}&oauth_token={Uri.EscapeDataString(auth["oauth_token"])}&oauth_version={auth["oauth_version"]}";
            string text = $"{context.Request.HttpMethod}&{Uri.EscapeDataString(context.Request.Url.GetLeftPart(UriPartial.Path))}&{Uri.EscapeDataString(parameters)}";
            if (Sign((string)consumer.Attribute("secret") + "&" + (string)token.Attribute("secret"), text) != auth["oauth_signature"])
            {
                WriteJsonError(context, "INVALID_LOGIN_ATTEMPT", "Invalid signature.");
                return;
            }
            var login = _logins.FirstOrDefault(l => string.Equals((string)l.Attribute("email"), (string)token.Attribute("email"), StringComparison.OrdinalIgnoreCase));
            WriteJson(context, 200, "{" + string.Join(",",
                Json("companyId", _account), Json("companyName", _companyName),
                "\"entityId\":" + ((string)login?.Attribute("entityId") ?? "0"),
                "\"roleId\":" + ((string)token.Attribute("role") ?? "0"),
                Json("roleName", (string)login?.Attribute("roleName"))) + "}");
        }

        void IssueToken(HttpListenerContext context)
        {
            var auth = AuthorizationFields(context, "NLAuth");
            string consumerKey = context.Request.QueryString["consumerKey"];
            var consumer = _consumers.FirstOrDefault(c => (string)c.Attribute("key") == consumerKey);
            auth.TryGetValue("nlauth_email", out string email);
            auth.TryGetValue("nlauth_signature", out string password);
            auth.TryGetValue("nlauth_role", out string role);
            auth.TryGetValue("nlauth_account", out string account);
            var login = _logins.FirstOrDefault(l => string.Equals((string)l.Attribute("email"), email, StringComparison.OrdinalIgnoreCase)
                && (string)l.Attribute("password") == password && (string)l.Attribute("role") == role);
            if (consumer == null)
            {
                WriteJsonError(context, "INVALID_LOGIN_ATTEMPT", "Unknown consumer key.");
                return;
            }
            if (login == null || !string.Equals(account, _account, StringComparison.OrdinalIgnoreCase))
            {
                WriteJsonError(context, "INVALID_LOGIN_ATTEMPT", "Invalid login attempt.");
                return;
            }
            var token = new XElement("token", new XAttribute("consumerKey", consumerKey), new XAttribute("id", Guid.NewGuid().ToString("N")),
                new XAttribute("secret", Guid.NewGuid().ToString("N")), new XAttribute("email", email), new XAttribute("role", role));
            _tokens.Add(token);
            WriteJson(context, 200, "{" + string.Join(",",
                Json("appName", (string)consumer.Attribute("appName")), "\"roleId\":" + role,
                Json("tokenId", (string)token.Attribute("id")), Json("tokenSecret", (string)token.Attribute("secret"))) + "}");
        }

        // The name=value pairs of an Authorization header of the given scheme, unescaped.
        static Dictionary<string, string> AuthorizationFields(HttpListenerContext context, string scheme)
        {
            var fields = new Dictionary<string, string>();
            string header = context.Request.Headers["Authorization"] ?? "";
            if (!header.StartsWith(scheme + " ", StringComparison.OrdinalIgnoreCase)) return fields;
            foreach (var part in header.Substring(scheme.Length + 1).Split(','))
            {
                int equals = part.IndexOf('=');
                if (equals < 0) continue;
                fields[part.Substring(0, equals).Trim()] = Uri.UnescapeDataString(part.Substring(equals + 1).Trim().Trim('"'));
            }
            return fields;
        }

        #endregion

        #region Helpers

        List<XElement> Store(string kind)
        {
            if (!_records.TryGetValue(kind, out var list)) _records[kind] = list = new List<XElement>();
            return list;
        }

        static XElement Status(XElement error) => new XElement(Core + "status", new XAttribute("isSuccess", error == null ? "true" : "false"), error);

        static XElement Error(string code, string message) => new XElement(Core + "statusDetail", new XAttribute("type", "ERROR"),
            new XElement(Core + "code", code), new XElement(Core + "message", message));

        static XElement RecordList(IEnumerable<XElement> records) => new XElement(Core + "recordList", records.Select(r => Renamed(r, Core + "record")));

        static XElement Renamed(XElement record, XName name) => new XElement(name, record.Attributes(), record.Nodes());

        static XElement Child(XElement element, string localName) => element?.Elements().FirstOrDefault(e => e.Name.LocalName == localName);

        // An attribute without namespace, or else a child element, by local name.
        static string Val(XElement element, string name)
        {
            if (element == null) return null;
            return (string)element.Attribute(name) ?? Child(element, name)?.Value;
        }

        static string Upper(string name) => string.IsNullOrEmpty(name) ? name : char.ToUpperInvariant(name[0]) + name.Substring(1);

        static string TypeName(XElement element)
        {
            string type = (string)element?.Attribute(Xsi + "type");
            return type?.Substring(type.IndexOf(':') + 1);
        }

        static XNamespace TypeNamespace(XElement element)
        {
            string type = (string)element.Attribute(Xsi + "type");
            int colon = type.IndexOf(':');
            return colon < 0 ? element.GetDefaultNamespace() : element.GetNamespaceOfPrefix(type.Substring(0, colon));
        }

        static string Kind(XElement record) => TypeName(record) ?? record.Name.LocalName;

        // Each xsi:type gets its own namespace declaration, so a record still reads right once it
        // is taken out of the message or seed file that declared the prefix.
        static void NormalizeTypes(XElement root)
        {
            foreach (var element in root.DescendantsAndSelf().Where(e => e.Attribute(Xsi + "type") != null).ToList())
            {
                string local = TypeName(element);
                XNamespace ns = TypeNamespace(element);
                element.SetAttributeValue(XNamespace.Xmlns + "nst", ns.NamespaceName);
                element.SetAttributeValue(Xsi + "type", "nst:" + local);
            }
        }

        static string Sign(string key, string text)
        {
            using (var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(key)))
                return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(text)));
        }

        static string Json(string name, string value) =>
            "\"" + name + "\":" + (value == null ? "null" : "\"" + value.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"");

        static void WriteJsonError(HttpListenerContext context, string code, string message) =>
            WriteJson(context, 400, "{\"error\":{" + Json("code", code) + "," + Json("message", message) + "}}");

        static void WriteJson(HttpListenerContext context, int status, string json)
        {
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            var bytes = Encoding.UTF8.GetBytes(json);
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
        }

        static void WriteFault(HttpListenerContext context, string faultName, string code, string message)
        {
            var envelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soapenv", Soap),
                new XElement(Soap + "Body",
                    new XElement(Soap + "Fault",
                        new XElement("faultcode", "soapenv:Server.userException"),
                        new XElement("faultstring", message),
                        new XElement("detail",
                            new XElement(Faults + faultName, new XElement(Faults + "code", code), new XElement(Faults + "message", message))))));
            WriteXml(context, 500, envelope);
        }

        static void WriteXml(HttpListenerContext context, int status, XElement root)
        {
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            var bytes = Encoding.UTF8.GetBytes(new XDeclaration("1.0", "utf-8", null) + root.ToString(SaveOptions.DisableFormatting));
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
        }

        #endregion
    }
}
