/*
 * Wraps the portal's REST API in async methods that each build a relative path from the fixed
 * segment strings plus ids or "s"-formatted timestamps, then hand it to one of five private
 * transport helpers: GET with decoding, GET without decoding, DELETE, POST with decoding and POST
 * without decoding. Every helper calls IsInitialized first and then sends through one RestClient
 * that GetClient creates lazily against the static base URI, with authentication headers taken
 * from whichever constructor was used. Non-success responses become
 * StatusCodeHttpResponseException through EnsureSuccessStatusCode and are logged and rethrown.
 * Decoded tasks, mappings and Britenex items get this instance attached so they can call back into
 * the portal.
 */
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Crm;
using DalnoFen.Interfaces.Designer;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Models;
using DalnoFen.Models.Result;
using DalnoFen.Portal.Exceptions;
using DalnoFen.Types;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Mime;
using System.Threading;
using System.Threading.Tasks;
using System.Web;

namespace DalnoFen.Portal
{
    /// <summary>
    /// Rest Service for DalnoFen Portal
    /// </summary>
    public class RestService : IDalnoFenPortalService, IDisposable
    {
        // DALNOFEN_PORTAL_BASE_URI points a run at another portal, e.g. http://127.0.0.1:5000/v2/v1/
        private static readonly Uri Api_2_0_BaseUri = new Uri(Environment.GetEnvironmentVariable("DALNOFEN_PORTAL_BASE_URI") ?? "https://api.appportal.example/v2/v1/");
        /// <summary>
        /// Stays null until GetClient first runs, then one client is shared by every request this
        /// instance makes; Dispose releases it.
        /// </summary>
        private RestClient _httpClient { get; set; }
        #region Properties

        /// <summary>
        /// Path segments joined with "/" into paths relative to the base URI, e.g. _groups + "/" +
        /// _get + "/" + id gives "groups/get/{id}". Renaming any of these changes the URL the
        /// server sees.
        /// </summary>
        private readonly string _add = "add";
        private readonly string _delete = "delete";
        private readonly string _get = "get";
        private readonly string _getbyreferenceid = "getbyreferenceid";
        private readonly string _getidsbyreferenceid = "getidsbyreferenceid";
        private readonly string _getall = "getall";
        private readonly string _listall = "listall";
        private readonly string _listbyapp = "listbyapp";
        private readonly string _update = "update";
        private readonly string _updateMeta = "updatemeta";
        private readonly string _auth = "auth/authenticate";
        private readonly string _me = "me";
        private readonly string _result = "result";
        private readonly string _count = "count";
        private readonly string _getbyapp = "getbyapp";
        private readonly string _recall = "recall";
        private readonly string _publish = "publish";
        private readonly string _history = "history";
        private readonly string _templates = "templates";
        private readonly string _timestamp = "timestamp";
        private readonly string _reports = "reports";
        private readonly string _register = "register";
        private readonly string _registerFull = "registerFull";
        private readonly string _users = "users";
        private readonly string _resources = "resources";
        private readonly string _groups = "groups";
        private readonly string _accounts = "accounts";
        private readonly string _accountIds = "accountids";
        private readonly string _datalists = "datalists";
        private readonly string _britenex = "britenex";
        private readonly string _mappings = "mappings";
        private readonly string _contracts = "contracts";
        private readonly string _tasks = "tasks";
        private readonly string _results = "results";
        private readonly string _colorschemes = "colorschemes";
        private readonly string _state = "state";
        /// <summary>
        /// These segments are typed object but are only used inside interpolated strings, where
        /// they format to the same text a string field would.
        /// </summary>
        private readonly object _adduser = "adduser";
        private readonly object _removeuser = "removeuser";
        private readonly object _removecapp = "removecapp";
        private readonly object _addcapp = "addcapp";
        private readonly object _roles = "roles";
        private readonly object _grant = "grant";
        private readonly object _updates = "updates";
        private readonly string _sync = "sync";
        private readonly string _invoices = "invoices";
        private readonly string _address = "addressdata";
        private readonly string _packages = "packages";
        private readonly string _contract = "contract";
        #endregion
        /// <summary>
        /// Logs each path at Info and each raw response at Debug, so enabling Debug also writes
        /// response objects to the log.
        /// </summary>
        private NLog.Logger Logger { get; } = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// DalnoFen portal Service
        /// </summary>
        /// <param name="userAccount">User Account for Portal</param>
        /// <param name="identifier">Client Identifier</param>
        public RestService(IDomainUser userAccount, string identifier)
        {
            // Password mode: AuthToken stays null, so CreateRequestHeader sends domain, user and
            // password headers instead of a token.
            CurrentUser = userAccount;
            PellaNiaClient = identifier;
            // Every constructor call overwrites Instance, so it refers to the most recently
            // created service, not necessarily the one a caller holds.
            Instance = this;
        }

        /// <summary>
        /// DalnoFen portal Service
        /// </summary>
        /// <param name="authToken">Valid Portal Auth Token</param>
        /// <param name="identifier">Client Identifier</param>
        public RestService(string authToken, string identifier)
        {
            // Token mode: CurrentUser stays null, and the token is sent as the pellania_token
            // header.
            AuthToken = authToken;
            PellaNiaClient = identifier;
            Instance = this;
        }

        /// <summary>
        /// Must be non-blank before any request, or IsInitialized throws; it is sent on every
        /// request as the pellania_client header.
        /// </summary>
        public string PellaNiaClient { get; set; }

        /// <summary>
        /// Read only when the client is first built; setting it afterwards does not change the
        /// headers already on the client.
        /// </summary>
        public IDomainUser CurrentUser { get; set; }

        public static RestService Instance { get; private set; }

        /// <summary>
        /// When both this and CurrentUser are set, the token wins and the user's credentials are
        /// not sent.
        /// </summary>
        public string AuthToken { get; set; }



        /// <summary>
        /// Returns only for a non-null 2xx response. Otherwise the exception message is the
        /// response body, or "Error: " plus the status name when the body is blank, e.g. a 404 with
        /// an empty body gives "Error: NotFound". A null response is reported as
        /// ServiceUnavailable.
        /// </summary>
        private static void EnsureSuccessStatusCode(RestResponse response, bool hasContent = true)
        {
            if (response != null && response.IsSuccessStatusCode) return;

            var errorMessage = response?.Content;

            if (string.IsNullOrWhiteSpace(errorMessage))
            {
                errorMessage = "Error: " + response?.StatusCode;
            }

            // Callers catch this, log it and rethrow it, so the status code reaches the public
            // method's caller unchanged.
            throw new StatusCodeHttpResponseException(response?.StatusCode ?? HttpStatusCode.ServiceUnavailable,
                                                    errorMessage);
        }

        /// <summary>
        /// Headers are added as client defaults, so they are set once and then travel with every
        /// later request on that client.
        /// </summary>
        private void CreateRequestHeader(RestClient client, IDomainUser sender, string token)
        {
            // With neither credential there are no headers at all, not even pellania_client; the
            // helpers call IsInitialized before GetClient, so they throw before reaching this
            // case.
            if (sender == null && string.IsNullOrWhiteSpace(token)) return;
            if (!string.IsNullOrWhiteSpace(token))
            {
                Logger.Info("using token authentication");
                // A non-blank token is checked first, so token authentication takes precedence
                // even when a user was also supplied.
                client.AddDefaultHeader("pellania_token", token);
            }
            else
            {
                Logger.Info("using password authentication");
                // sender is non-null here because the earlier return has already handled the case
                // where both sender and token are missing.
                client.AddDefaultHeader("pellania_domain", sender.Domain);
                client.AddDefaultHeader("pellania_user", sender.UserId);
                client.AddDefaultHeader("pellania_password", sender.Password);
            }
            // Added in both modes, after the credential headers.
            client.AddDefaultHeader("pellania_client", PellaNiaClient);
        }

        /// <summary>
        /// Either throws or returns true, so the "if (!IsInitialized()) return ..." guards in the
        /// helpers raise ArgumentNullException rather than returning a default value. The user
        /// check passes when either a user or a non-blank token is present.
        /// </summary>
        private bool IsInitialized()
        {
            if (this.CurrentUser == null && string.IsNullOrWhiteSpace(this.AuthToken))
                throw new ArgumentNullException("CurrentUser");
            if (string.IsNullOrWhiteSpace(PellaNiaClient))
                throw new ArgumentNullException("PellaNiaClient");
            return true;
        }

        /// <summary>
        /// Sends a GET and decodes the body by the requested type. IResultReport gets the raw bytes
        /// plus a file name, byte[] gets the raw bytes, State is parsed from an enum name, and any
        /// other type with a non-blank body is JSON-deserialized. A blank body gives true for bool
        /// and default(T) for everything else.
        /// </summary>
        private async Task<T> RequestFromPortal<T>(string query)
        {
            if (!IsInitialized()) return default(T);

            Logger.Info("RequestFromPortal: {apiPath}", query);

            // Uses the shared lazily built client, so the authentication headers come from the
            // first request's state.
            var response = await GetClient().GetAsync(new RestRequest(query));

            Logger.Debug("RequestFromPortal: {response}", response);

            // A failed status throws here, before any decoding, so the branches below only ever
            // see 2xx responses.
            EnsureSuccessStatusCode(response);

            // The comparison is on the exact type, so callers must ask for IResultReport itself; a
            // concrete report class would fall through to JSON decoding.
            if (typeof(T) == typeof(IResultReport))
            {
                try
                {
                    IResultReport report = new ResultReport();
                    // The file name comes from the Content-Disposition header when present and
                    // stays "report.pdf" when it is absent. ContentDisposition throws on a
                    // malformed value, which is logged and rethrown below.
                    var filenameHeader = response.ContentHeaders.FirstOrDefault(c => c.Name == "Content-Disposition");
                    var filename = "report.pdf";
                    if (filenameHeader != null)
                    {
                        filename = new ContentDisposition(filenameHeader.Value.ToString()).FileName;
                    }
                    report.Content = response.RawBytes;
                    // Percent-encoded names are decoded, e.g. "q1%20summary.pdf" becomes "q1
                    // summary.pdf".
                    report.Filename = HttpUtility.UrlDecode(filename);
                    return (T)report;
                }
                catch (Exception d)
                {
                    Logger.Error(d, "Report request failed.");
                    throw;
                }

            }

            if (typeof(T) == typeof(byte[]))
            {
                try
                {
                    // byte[] is not IConvertible, so Convert.ChangeType returns the raw byte array
                    // as it is, since its type already matches.
                    return (T)Convert.ChangeType(response?.RawBytes, typeof(T));
                }
                catch (Exception d)
                {
                    Logger.Error(d, "Byte Request failed.");
                    throw;
                }
            }


            var content = response?.Content;

            try
            {
                // State is read from the body text rather than parsed as JSON: quotes are
                // stripped, so a body of "\"X\"" is parsed as the enum name X. Enum.TryParse also
                // accepts a numeric string.
                if(typeof(T) == typeof(State))
                {
                    EnsureSuccessStatusCode(response);
                    var state = default(State);
                    // A blank body skips parsing and returns default(State); only non-blank text
                    // that fails to parse throws.
                    if (!string.IsNullOrWhiteSpace(content) && !Enum.TryParse(content.Replace("\"",""), out state))
                    {
                        throw new Exception("invalid task state received");
                    }
                    // The cast through object is required because a generic T cannot be cast
                    // directly from an enum value.
                    return (T)(object)state;
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(content))
                    {
                        // Newtonsoft decides the concrete type, so interface-typed T values need
                        // whatever converters or type handling the models provide; a decoding
                        // error is logged and rethrown.
                        var result = JsonConvert.DeserializeObject<T>(content);
                        Logger.Debug("RequestFromPortal: decoded instance of {type} {response}", typeof(T), result);
                        return result;
                    }
                    else if (typeof(T) == typeof(bool))
                    {
                        // Reached only for a blank body after a successful status check, so this
                        // always yields true; e.g. IsAuthenticated on an empty 200 returns true.
                        if (response.IsSuccessStatusCode) return (T)Convert.ChangeType(true, typeof(T));
                        return (T)Convert.ChangeType(false, typeof(T));
                    }
                }

            }
            catch (Exception e)
            {
                Logger.Error(e, "Request failed.");
                throw;
            }


            // Blank bodies for types other than bool, State, byte[] and IResultReport end here,
            // giving null for lists and reference types, 0 for int and Guid.Empty for Guid.
            return default(T);
        }
        /// <summary>
        /// A GET used for action calls such as publish, recall, grant and state updates; only the
        /// status is checked and any body is discarded.
        /// </summary>
        private async Task RequestToPortalWithoutResponse(string query)
        {
            if (!IsInitialized()) return;

            var response = await GetClient().GetAsync(new RestRequest(query));

            try
            {
                // Non-success statuses throw here and are logged before they are rethrown to the
                // caller.
                EnsureSuccessStatusCode(response, false);
            }
            catch (Exception e)
            {
                Logger.Error(e);
                throw;
            }
        }

        /// <summary>
        /// Returns true on any 2xx response; failures throw instead of returning false.
        /// </summary>
        private async Task<bool> DeleteFromPortal(string query)
        {
            // The path is logged before IsInitialized runs, so it is logged even when the service
            // has no credentials.
            Logger.Info("DeleteFromPortal: {apiPath}", query);

            if (!IsInitialized()) return false;

            var response = await GetClient().DeleteAsync(new RestRequest(query));

            Logger.Debug("DeleteFromPortal: {response}", response);

            try
            {
                EnsureSuccessStatusCode(response, false);
                return true;
            }
            catch (Exception e)
            {
                Logger.Error(e, "Request failed.");
                throw;
            }
        }

        /// <summary>
        /// Serializes content as a JSON body and POSTs it, then decodes the reply into T. A 201
        /// Created response returns default(T). A blank body returns default(T), or a new random
        /// Guid when isUpdate is set. Any other body is JSON-deserialized.
        /// </summary>
        private async Task<T> PostToPortal<T>(string query, object content, bool asStream = false, bool isChunk = false, CancellationTokenSource cts = null, bool isUpdate = false)
        {
            if (!IsInitialized()) return default(T);

            var request = new RestRequest(query);

            // A null content sends the request with no body, as in the group membership calls
            // where the ids travel in the path.
            if (content != null)
            {
                var json = JsonConvert.SerializeObject(content);
                request.AddStringBody(json, DataFormat.Json);
            }

            var selfCts = false;
            // Without a caller-supplied source a private one is created so the call always has a
            // token; only that private source is disposed afterwards.
            if (cts == null)
            {
                cts = new CancellationTokenSource();
                selfCts = true;
            }

            // A source that is already cancelled, e.g. shared across chunk uploads and cancelled
            // by the caller, stops the next call before anything is sent.
            if (cts.IsCancellationRequested) throw new Exception("Post cancelled by user");

            var response = await GetClient().PostAsync(request, cts.Token);

            // The caller's source is left undisposed, because it may still be needed for the next
            // chunk.
            if (selfCts)
            {
                cts.Dispose();
                cts = null;
            }

            Logger.Debug("PostToPortal: {response}", response);

            var responseContent = response?.Content;

            try
            {
                EnsureSuccessStatusCode(response);

                // The 201 check comes after the success check, so a Created reply yields
                // Guid.Empty for the Add methods even when it carries a body.
                if (response.StatusCode == HttpStatusCode.Created)
                {
                    return default(T);
                }

                if (string.IsNullOrWhiteSpace(responseContent))
                {
                    if (isUpdate)
                    {
                        // Lets UpdateTaskChunk return a non-empty Guid for a blank 2xx reply.
                        // Convert.ChangeType passes the Guid through unchanged only when T is
                        // Guid.
                        return (T)Convert.ChangeType(Guid.NewGuid(), typeof(T));
                    }
                    return default(T);
                }

                // Add methods expect a JSON string holding the new id, which Newtonsoft converts
                // to Guid; a non-JSON body throws and is logged.
                var result = JsonConvert.DeserializeObject<T>(responseContent);
                Logger.Debug("PostToPortal: decoded instance of received {type} {response}", typeof(T), result);
                return result;
            }
            catch (Exception e)
            {
                Logger.Error(e, "Post failed");
                throw;
            }
        }

        /// <summary>
        /// Same body handling as PostToPortal, but without a cancellation token and without reading
        /// the reply; only the status is checked.
        /// </summary>
        private async Task PostToPortalWithOutResponse(string query, object content)
        {
            if (!IsInitialized()) return;

            var request = new RestRequest(query);

            if (content != null)
            {
                var json = JsonConvert.SerializeObject(content);
                request.AddStringBody(json, DataFormat.Json);
            }

            var response = await GetClient().PostAsync(request);

            try
            {
                EnsureSuccessStatusCode(response, false);
            }
            catch (Exception e)
            {
                Logger.Error(e, "Post failed");
                throw;
            }
        }

        #region User Groups
        /// <summary>
        /// "s" formatting gives year-month-day "T" hour:minute:second with no offset and no
        /// fractional seconds, so the clock time is sent as it stands in since's own offset.
        /// </summary>
        public async Task<IList<T>> GetAllGroups<T>(DateTimeOffset since) where T : IUserGroup
        {
            var list = await RequestFromPortal<IList<T>>(_groups + "/" + _getall + "/" + since.ToString("s"));

            // The copy requires a non-null list; a blank body leads to an ArgumentNullException
            // from the List constructor.
            return new List<T>(list);
        }
        public async Task<T> GetGroup<T>(Guid id) where T : IUserGroup
        {
            return await RequestFromPortal<T>($"{_groups}/{_get}/{id}");
        }

        /// <summary>
        /// Returns the id the server sends back, or Guid.Empty when it replies 201 or with an empty
        /// body.
        /// </summary>
        public async Task<Guid> AddGroup(IUserGroup group)
        {
            return await PostToPortal<Guid>(_groups + "/" + _add, group);
        }

        public async Task UpdateGroup(IUserGroup group)
        {
            await PostToPortalWithOutResponse(_groups + "/" + _update, group);
        }

        public async Task<bool> RemoveGroup(Guid id)
        {
            return await DeleteFromPortal($"{_groups}/{_delete}/{id}");
        }
        /// <summary>
        /// Both ids travel in the path and the POST has no body.
        /// </summary>
        public async Task AddUserToGroup(Guid groupId, Guid userId)
        {
            await PostToPortalWithOutResponse($"{_groups}/{_adduser}/{groupId}/{userId}", null);
        }

        public async Task RemoveUserFromGroup(Guid groupId, Guid userId)
        {
            await PostToPortalWithOutResponse($"{_groups}/{_removeuser}/{groupId}/{userId}", null);
        }

        /// <summary>
        /// Uses the addcapp segment; RemoveIxtatoFromGroup mirrors it with removecapp.
        /// </summary>
        public async Task AddIxtatoToGroup(Guid groupId, Guid appId)
        {
            await PostToPortalWithOutResponse($"{_groups}/{_addcapp}/{groupId}/{appId}", null);
        }

        public async Task RemoveIxtatoFromGroup(Guid groupId, Guid appId)
        {
            await PostToPortalWithOutResponse($"{_groups}/{_removecapp}/{groupId}/{appId}", null);
        }

        #endregion

        #region Color Schemes

        public async Task<IList<T>> GetAllColorScheme<T>(DateTimeOffset since) where T : IColorSchema
        {
            var list = await RequestFromPortal<IList<T>>(_colorschemes + "/" + _getall + "/" + since.ToString("s"));

            return new List<T>(list);
        }

        public async Task<T> GetColorSchema<T>(Guid id) where T : IColorSchema
        {
            return await RequestFromPortal<T>($"{_colorschemes}/{_get}/{id}");
        }

        public async Task<Guid> AddColorSchema(IColorSchema schema)
        {
            return await PostToPortal<Guid>(_colorschemes + "/" + _add, schema);
        }

        public async Task UpdateColorSchema(IColorSchema schema)
        {
            await PostToPortalWithOutResponse(_colorschemes + "/" + _update, schema);
        }

        public async Task<bool> DeleteColorSchema(Guid id)
        {
            // string.Format builds the same "colorschemes/delete/{id}" path that the interpolated
            // form elsewhere produces.
            return await DeleteFromPortal(_colorschemes + "/" + _delete + string.Format("/{0}", id));
        }

        #endregion

        #region users

        public async Task<bool> IsAuthenticated()
        {
            // Returns true for a 2xx response with an empty body and the decoded bool otherwise. A
            // rejected login throws StatusCodeHttpResponseException rather than returning false.
            return await RequestFromPortal<bool>(_auth ?? "");
        }
        public async Task<string> AddUser(IDomainUser user)
        {
            // The new user's id comes back as a string deserialized from JSON, unlike the Guid ids
            // returned by the other Add methods.
            return await PostToPortal<string>(_users + "/" + _add, user);
        }


        public async Task UpdateUser(IDomainUser user)
        {
            await PostToPortalWithOutResponse(_users + "/" + _update, user);
        }

        public async Task<bool> DeleteUser(string id)
        {
            // The id is inserted into the path as given, without URL encoding.
            return await DeleteFromPortal(_users + "/" + _delete + "/" + id);
        }

        public async Task<T> GetMe<T>() where T : IDomainUser
        {
            // "users/me" resolves to whichever identity the default headers carry.
            var user = await RequestFromPortal<T>(_users + "/" + _me);

            return user;
        }

        public async Task<T> GetUser<T>(string id) where T : IDomainUser
        {
            var user = await RequestFromPortal<T>(_users + "/" + _get + "/" + id);

            return user;
        }

        public async Task<IList<T>> GetAllUsers<T>() where T : IDomainUser
        {
            var users = await RequestFromPortal<IList<T>>(_users + "/" + _getall);

            return new List<T>(users);
        }

        public async Task<T> GetUserOfResult<T>(Guid id) where T : IDomainUser
        {
            var user = await RequestFromPortal<T>($"{_users}/{_result}/{id}");

            return user;
        }

        /// <summary>
        /// Role types are not constrained, so T is whatever shape the caller deserializes roles
        /// into.
        /// </summary>
        public async Task<IList<T>> GetAllUserRoles<T>()
        {
            var roles = await RequestFromPortal<IList<T>>($"{_users}/{_roles}/{_getall}");

            return new List<T>(roles);
        }

        public async Task<IList<T>> GetAllUsersOfRole<T>(Guid roleId) where T : IDomainUser
        {
            // The "users" segment appears twice, e.g. "users/roles/{roleId}/users".
            var users = await RequestFromPortal<IList<T>>($"{_users}/{_roles}/{roleId}/{_users}");

            return new List<T>(users);
        }

        public async Task AddUserToRole(Guid roleId, Guid userId)
        {
            // Granting a role is sent as a GET, and only the status is checked.
            await RequestToPortalWithoutResponse($"{_users}/{_roles}/{roleId}/{_grant}/{userId}");
        }

        public async Task<IList<T>> GetUpdateHistory<T>(DateTimeOffset since) where T : IChangeTransaction
        {
            var changes = await RequestFromPortal<IList<T>>($"{_users}/{_updates}/{since.ToString("s")}");

            return new List<T>(changes);
        }

        #endregion

        #region results

        public async Task<int> GetResultsCount(DateTimeOffset from, DateTimeOffset to)
        {
            // The two bounds are sent as path segments in "s" format; a blank body yields 0.
            var count = await RequestFromPortal<int>(_results + "/" + _count + "/" + from.ToString("s") + "/" + to.ToString("s"));

            return count;
        }

        public async Task<IList<T>> ListAllResults<T>(DateTimeOffset since) where T : IResult
        {
            // Differs from GetAllResults only in using the listall segment; both send a trailing
            // "true" segment.
            var list = await RequestFromPortal<IList<T>>(_results + "/" + _listall + "/" + since.ToString("s") + "/" + "true");

            return new List<T>(list);
        }

        public async Task<IList<T>> GetAllResults<T>(DateTimeOffset since) where T : IResult
        {
            var list = await RequestFromPortal<IList<T>>(_results + "/" + _getall + "/" + since.ToString("s") + "/true");

            return new List<T>(list);
        }

        public async Task<IList<T>> GetAllSendResults<T>(DateTimeOffset since) where T : IResult
        {
            // The same request as GetAllResults but without the trailing "true" segment.
            var list = await RequestFromPortal<IList<T>>(_results + "/" + _getall + "/" + since.ToString("s"));

            return new List<T>(list);
        }

        public async Task<IList<T>> ListAllResults<T>(Guid appId, DateTimeOffset since)
        {
            // These per-app overloads return the decoded list directly, without copying, so they
            // can return null on a blank body.
            var list = await RequestFromPortal<IList<T>>($"{_results}/{_listbyapp}/{appId}/{since.ToString("s")}/true");

            return list;
        }

        public async Task<IList<T>> GetAllResults<T>(Guid appId, DateTimeOffset since)
        {
            var list = await RequestFromPortal<IList<T>>($"{_results}/{_getbyapp}/{appId}/{since.ToString("s")}/true");

            return list;
        }

        public async Task<IList<T>> GetAllSendResults<T>(Guid appId, DateTimeOffset since)
        {
            var list = await RequestFromPortal<IList<T>>($"{_results}/{_getbyapp}/{appId}/{since.ToString("s")}");

            return list;
        }

        public async Task<T> GetResult<T>(Guid id, ResultFormat format = default(ResultFormat))
        {
            // The format is written into the path as the enum member's name, using the member with
            // value 0 when omitted.
            var result = await RequestFromPortal<T>($"{_results}/{_get}/{id}/{format}");

            return result;
        }

        public async Task<Guid> AddResult(IResult result)
        {
            // Results go through PostToPortal, so they are sent as one JSON body.
            return await PostToPortal<Guid>(_results + "/" + _add, result, asStream: true);
        }

        public async Task<bool> DeleteResult(Guid id)
        {
            return await DeleteFromPortal($"{_results}/{_delete}/{id}");
        }

        /// <summary>
        /// Any failure, including a non-success status or decoding error, is turned into false, so
        /// "no resume point" and "request failed" look the same to the caller.
        /// </summary>
        public async Task<bool> CheckResultResume(Guid id, long position)
        {
            try
            {
                var exists = await RequestFromPortal<bool>($"{_results}/check/{id}/{position}");
                return exists;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public async Task<Guid> AddResultChunk(ChunkPart chunk, CancellationTokenSource cts = null)
        {
            // Each chunk is a separate POST; passing the same cts for every chunk lets one
            // cancellation stop the remaining uploads before they are sent.
            return await PostToPortal<Guid>(_results + "/" + "addchunked", chunk, isChunk: true, cts: cts);
        }


        #endregion
        #region Tasks

        public async Task<IList<T>> ListAllTasks<T>() where T : ITask
        {
            // Each task gets this service attached so it can make its own portal calls; a blank
            // body makes the List constructor throw before that happens.
            var tasks = new List<T>(await RequestFromPortal<IList<T>>(_tasks + "/" + _listall));
            tasks?.ForEach(t =>
            {
                t.PellaNiaPortalService = this;
            });
            return tasks;
        }
        public async Task<IList<T>> GetAllTasks<T>(DateTimeOffset since) where T : ITask
        {
            var tasks = new List<T>(await RequestFromPortal<IList<T>>($"{_tasks}/{_getall}/{since.ToString("s")}"));
            tasks?.ForEach(t => t.PellaNiaPortalService = this);
            return tasks;
        }
        public async Task<IList<T>> GetAllTasks<T>(Guid taskId, ResultFormat format, DateTimeOffset from, DateTimeOffset to) where T : ITask
        {
            // The path carries only the from and to bounds.
            var tasks = new List<T>(await RequestFromPortal<IList<T>>($"{_tasks}/{_get}/{from.ToString("s")}/{to.ToString("s")}"));
            tasks?.ForEach(t => t.PellaNiaPortalService = this);
            return tasks;
        }

        public async Task<IList<T>> GetTasksByReferenceId<T>(string id) where T : ITask
        {
            var tasks = new List<T>(await RequestFromPortal<IList<T>>($"{_tasks}/{_getbyreferenceid}/{id}"));
            tasks?.ForEach(t => t.PellaNiaPortalService = this);
            return tasks;
        }

        public async Task<IList<string>> GetTaskIdsByReferenceId(string id)
        {
            // Returns plain id strings copied into a new list, with no service attached.
            return new List<string>(await RequestFromPortal<IList<string>>(_tasks + "/" + _getidsbyreferenceid + "/" + id));
        }

        public async Task<Guid> AddTask(ITask task)
        {
            return await PostToPortal<Guid>(_tasks + "/" + _add, task);
        }

        public async Task<Guid> AddTaskChunk(ChunkPart chunk, CancellationTokenSource cts = null)
        {
            return await PostToPortal<Guid>(_tasks + "/" + "addchunked", chunk, isChunk: true, cts: cts);
        }

        public async Task<T> GetTask<T>(Guid id) where T : ITask
        {
            // A blank body gives null, which is returned as is rather than being dereferenced.
            var task = await RequestFromPortal<T>(_tasks + "/" + _get + $"/{id}");

            if (task == null) return default(T);

            task.PellaNiaPortalService = this;

            return task;
        }

        public async Task<IList<T>> GetDispatchedUsers<T>(Guid taskId) where T : IDomainUser
        {
            var list = await RequestFromPortal<IList<T>>($"{_tasks}/{_users}/{taskId}");

            return new List<T>(list);
        }

        public async Task UpdateTask(ITask task)
        {
            await PostToPortalWithOutResponse(_tasks + "/" + _update, task);
        }

        public async Task<Guid> UpdateTaskChunk(ChunkPart chunk, CancellationTokenSource cts = null)
        {
            // isUpdate makes a blank 2xx reply return a fresh random Guid instead of Guid.Empty.
            return await PostToPortal<Guid>(_tasks + "/" + "updatechunked", chunk, isChunk: true, cts: cts, isUpdate: true);
        }

        public async Task UpdateTaskMeta(ITask task)
        {
            // Posts to a separate updatemeta path with the same task object as UpdateTask.
            await PostToPortalWithOutResponse(_tasks + "/" + _updateMeta, task);
        }

        public async Task<bool> DeleteTask(Guid id)
        {
            return await DeleteFromPortal($"{_tasks}/{_delete}/{id}");
        }

        public async Task RecallTask(Guid id, IList<IDomainUser> users)
        {
            // users must be non-null; Select is enumerated once by the loop below.
            var userIds = users.Select(x => x.UserId);

            var strUserIds = "";
            foreach (var userId in userIds)
            {
                // Each id is followed by a comma, so users with ids a and b give "a,b,". An empty
                // list leaves the last path segment empty.
                strUserIds += userId + ",";
            }

            // Recall is a GET action, and user ids are inserted without URL encoding.
            await RequestToPortalWithoutResponse($"{_tasks}/{_recall}/{id}/{strUserIds}");
        }

        public async Task PublishTask(Guid id, IList<IDomainUser> users)
        {

            var userIds = users.Select(x => x.UserId);

            var strUserIds = "";
            foreach (var userId in userIds)
            {
                strUserIds += userId + ",";
            }

            // Publish builds the same comma-terminated list as recall, e.g.
            // "tasks/publish/{id}/a,b,".
            await RequestToPortalWithoutResponse($"{_tasks}/{_publish}/{id}/{strUserIds}");
        }


        public async Task UpdateTaskState(Guid taskId, State state)
        {
            // The state is written as its enum name in the path, the same form RequestFromPortal
            // parses back for GetTaskState.
            await RequestToPortalWithoutResponse($"{_tasks}/{_state}/{_update}/{taskId}/{state}");
        }

        public async Task<IList<T>> GetTaskHistory<T>(Guid taskId)
        {
            var history = await RequestFromPortal<IList<T>>($"{_tasks}/{_history}/{taskId}");

            return history;
        }

        public async Task<State> GetTaskState(Guid taskId)
        {
            // Goes through the State branch, so a blank body returns default(State) and
            // unparseable text throws.
            var state = await RequestFromPortal<State>($"{_tasks}/{_state}/{_get}/{taskId}");

            return state;
        }
        #endregion
        #region contract

        public async Task<T> GetContract<T>() where T : IContract
        {
            // Requires no id; the contract is selected by the identity in the request headers.
            var contract = await RequestFromPortal<T>(_contracts + "/" + _get);

            return contract;
        }
        #endregion
        #region data mappings

        public async Task<IList<T>> ListAllMappings<T>() where T : IMapping
        {
            var mappings = new List<T>(await RequestFromPortal<IList<T>>(_mappings + "/" + _listall));
            // Mappings get the service through PellaNiaPortalService, the same property that tasks
            // use.
            mappings?.ForEach(m => m.PellaNiaPortalService = this);
            return mappings;
        }
        public async Task<IList<T>> GetAllMappings<T>(DateTimeOffset since) where T : IMapping
        {
            var mappings = new List<T>(await RequestFromPortal<IList<T>>(_mappings + "/" + _getall + "/" + since.ToString("s")));
            mappings?.ForEach(t => t.PellaNiaPortalService = this);
            return mappings;
        }

        public async Task<DateTimeOffset> GetMappingModifiedAt(Guid id)
        {
            // Decoded from a JSON date; a blank body gives default(DateTimeOffset).
            var timestamp = await RequestFromPortal<DateTimeOffset>($"{_mappings}/{_timestamp}/{id}");

            return timestamp;
        }

        public async Task<T> GetMapping<T>(Guid id) where T : IMapping
        {
            var task = await RequestFromPortal<T>(_mappings + "/" + _get + $"/{id}");

            // A blank body returns null before any service is attached.
            if (task == null) return default(T);

            task.PellaNiaPortalService = this;

            return task;
        }

        public async Task<Guid> AddMapping(IMapping mapping)
        {
            return await PostToPortal<Guid>(_mappings + "/" + _add, mapping);
        }

        public async Task UpdateMapping(IMapping mapping)
        {
            await PostToPortalWithOutResponse(_mappings + "/" + _update, mapping);
        }

        public async Task<bool> DeleteMapping(Guid id)
        {
            return await DeleteFromPortal($"{_mappings}/{_delete}/{id}");
        }


        #endregion

        #region britenex

        public async Task<IList<T>> ListAllBritenex<T>() where T : ICApp
        {
            var Britenex = new List<T>(await RequestFromPortal<IList<T>>(_britenex + "/" + _listall));
            // Britenex items receive this service through their Service property rather than
            // PellaNiaPortalService.
            Britenex?.ForEach(c => c.Service = this);
            return Britenex;
        }

        public async Task<IList<T>> GetAllTemplateBritenex<T>() where T : ICApp
        {
            var Britenex = new List<T>(await RequestFromPortal<IList<T>>(_britenex + "/" + _templates));
            Britenex?.ForEach(c => c.Service = this);
            return Britenex;
        }
        public async Task<IList<T>> GetAllBritenex<T>(DateTimeOffset since) where T : ICApp
        {
            var Britenex = new List<T>(await RequestFromPortal<IList<T>>(_britenex + "/" + _getall + "/" + since.ToString("s")));
            Britenex?.ForEach(c => c.Service = this);
            return Britenex;
        }

        public async Task<Guid> AddIxtaTo(ICApp ixtato)
        {
            // Returns the new id, or Guid.Empty on a 201 or blank reply.
            return await PostToPortal<Guid>(_britenex + "/" + _add, ixtato);
        }

        public async Task<T> GetIxtaTo<T>(Guid id) where T : ICApp
        {
            var ixtato = await RequestFromPortal<T>(_britenex + "/" + _get + "/" + id);

            // The service is attached so the returned item can make further portal calls.
            ixtato.Service = this;

            return ixtato;
        }

        public async Task UpdateIxtaTo(ICApp ixtato)
        {
            await PostToPortalWithOutResponse(_britenex + "/" + _update, ixtato);
        }

        public async Task<bool> DeleteIxtaTo(Guid id)
        {
            return await DeleteFromPortal($"{_britenex}/{_delete}/{id}");
        }



        public async Task<DateTimeOffset> GetIxtatoModifiedAt(Guid id)
        {
            var timestamp = await RequestFromPortal<DateTimeOffset>($"{_britenex}/{_timestamp}/{id}");

            return timestamp;
        }

        public async Task RecallIxtaTo(Guid appId, IList<IDomainUser> users)
        {
            var userIds = users.Select(x => x.UserId);

            // string.Join leaves no trailing comma, e.g. "a,b", unlike the task recall and publish
            // paths.
            var strUserIds = string.Join(",", userIds);

            await RequestToPortalWithoutResponse($"{_britenex}/{_recall}/{appId}/{strUserIds}");
        }

        public async Task PublishIxtaTo(Guid appId, IList<IDomainUser> users)
        {

            var userIds = users.Select(x => x.UserId);

            var strUserIds = string.Join(",", userIds);

            // An empty user list still sends the request, with an empty last segment.
            await RequestToPortalWithoutResponse($"{_britenex}/{_publish}/{appId}/{strUserIds}");
        }

        public async Task<IList<T>> GetIxtaToHistory<T>(Guid appId)
        {
            var history = await RequestFromPortal<IList<T>>($"{_britenex}/{_history}/{appId}");

            return history;
        }

        public async Task<IList<T>> GetIxtatoPublishedUsers<T>(Guid appId) where T : IDomainUser
        {
            var list = await RequestFromPortal<IList<T>>($"{_britenex}/{_users}/{appId}");

            // Returned without copying, so a blank body yields null.
            return list;
        }

        public async Task<IList<T>> GetIxtatoReportDefinitions<T>(Guid appId)
        {
            // Definitions are per app; the single-definition call below also decodes a list.
            var definitions = await RequestFromPortal<IList<T>>($"{_britenex}/{_reports}/{_getall}/{appId}");

            return new List<T>(definitions);
        }

        public async Task<IList<T>> GetIxtatoReportDefinition<T>(Guid definitionId)
        {
            var definitions = await RequestFromPortal<IList<T>>($"{_britenex}/{_reports}/{_get}/{definitionId}");

            return new List<T>(definitions);
        }

        /// <summary>
        /// The definition is serialized as given, with no type constraint.
        /// </summary>
        public async Task<Guid> AddReportDefinition(object definition)
        {
            return await PostToPortal<Guid>(_britenex + "/" + _reports + "/" + _add, definition);
        }

        public async Task UpdateReportDefinition(object definition)
        {
            await PostToPortalWithOutResponse(_britenex + "/" + _reports + "/" + _update, definition);
        }

        public async Task<bool> DeleteReportDefinition(Guid id)
        {
            return await DeleteFromPortal($"{_britenex}/{_reports}/{_delete}/{id}");
        }

        #endregion

        #region datalists

        public async Task<IList<T>> GetAllTemplatedDataLists<T>() where T : IDataList
        {
            // Template lists use the templates segment with no timestamp.
            var list = await RequestFromPortal<IList<T>>($"{_datalists}/{_templates}");

            return new List<T>(list);
        }
        public async Task<IList<T>> GetAllDataLists<T>(DateTimeOffset since) where T : IDataList
        {
            var list = await RequestFromPortal<IList<T>>(_datalists + "/" + _getall + "/" + since.ToString("s"));

            return new List<T>(list);
        }

        public async Task<DateTimeOffset> GetDataListModifiedAt(Guid id)
        {
            var timestamp = await RequestFromPortal<DateTimeOffset>($"{_datalists}/{_timestamp}/{id}");

            return timestamp;
        }

        public async Task<T> GetDataList<T>(Guid id) where T : IDataList
        {
            // No service is attached to data lists, unlike tasks and mappings.
            var list = await RequestFromPortal<T>(_datalists + "/" + _get + $"/{id}");

            return list;
        }

        public async Task<Guid> AddDataList(IDataList list)
        {
            return await PostToPortal<Guid>(_datalists + "/" + _add, list);
        }

        public async Task UpdateDataList(IDataList list)
        {
            await PostToPortalWithOutResponse(_datalists + "/" + _update, list);
        }

        public async Task<bool> RemoveDataList(Guid id)
        {
            return await DeleteFromPortal($"{_datalists}/{_delete}/{id}");
        }
        #endregion

        #region crm

        public async Task<T> GetAccount<T>(Guid id) where T : IDomainUser
        {
            var account = await RequestFromPortal<T>($"{_accounts}/{_get}/{id}");

            return account;
        }

        public async Task AddAccount(IDomainUser account)
        {
            // Registration posts to "accounts/register"; AddAccountFull uses registerFull with the
            // same body.
            await PostToPortalWithOutResponse(_accounts + "/" + _register, account);
        }

        public async Task AddAccountFull(IDomainUser account)
        {
            await PostToPortalWithOutResponse(_accounts + "/" + _registerFull, account);
        }
        public async Task UpdateAccount(IDomainUser account)
        {
            await PostToPortalWithOutResponse(_accounts + "/" + _update, account);
        }

        #endregion

        #region resources

        public async Task<T> GetResource<T>(Guid id) where T : IResource
        {
            var res = await RequestFromPortal<T>($"{_resources}/{_get}/{id}");

            return res;
        }

        public async Task<Guid> AddResource(IResource res)
        {
            return await PostToPortal<Guid>(_resources + "/" + _add, res);
        }

        public async Task UpdateResource(IResource res, Guid id)
        {
            // The id goes in the path while the resource is sent as the body.
            await PostToPortalWithOutResponse($"{_resources}/{_update}/{id}", res);
        }

        public async Task<bool> RemoveResource(Guid id)
        {
            return await DeleteFromPortal($"{_resources}/{_delete}/{id}");
        }

        #endregion

        #region extSync

        public async Task<IList<T>> GetSyncAccounts<T>(DateTimeOffset? since) where T : ISyncAccount
        {
            // The since segment is added only when a value is given, e.g. "sync/accounts" without
            // one and "sync/accounts/{s-format time}" with one.
            var list = await RequestFromPortal<IList<T>>($"{_sync}/{_accounts}" + (since.HasValue ? "/" + since.Value.ToString("s") : ""));

            return new List<T>(list);
        }

        public async Task<IList<T>> GetSyncInvoices<T>(DateTimeOffset? since, Guid accountId) where T : ISyncInvoice
        {
            // The account id always precedes the optional since segment, e.g.
            // "sync/invoices/{accountId}".
            var list = await RequestFromPortal<IList<T>>($"{_sync}/{_invoices}/{accountId}" + (since.HasValue ? "/" + since.Value.ToString("s") : ""));

            return new List<T>(list);
        }

        public async Task<IList<T>> GetSyncAddressData<T>(DateTimeOffset? since, Guid accountId) where T : ISyncAddress
        {
            var list = await RequestFromPortal<IList<T>>($"{_sync}/{_address}/{accountId}" + (since.HasValue ? "/" + since.Value.ToString("s") : ""));

            return new List<T>(list);
        }
        public async Task<IList<T>> GetSyncUsers<T>(DateTimeOffset? since, Guid accountId) where T : ISyncUser
        {
            var list = await RequestFromPortal<IList<T>>($"{_sync}/{_users}/{accountId}" + (since.HasValue ? "/" + since.Value.ToString("s") : ""));

            return new List<T>(list);
        }
        public async Task<IList<T>> GetSyncPackages<T>(DateTimeOffset? since, Guid accountId) where T : ISyncPackage
        {
            var list = await RequestFromPortal<IList<T>>($"{_sync}/{_packages}/{accountId}" + (since.HasValue ? "/" + since.Value.ToString("s") : ""));

            return new List<T>(list);
        }

        public async Task<IList<T>> GetSyncContractData<T>(DateTimeOffset? since, Guid accountId) where T : IContract
        {
            var list = await RequestFromPortal<IList<T>>($"{_sync}/{_contract}/{accountId}" + (since.HasValue ? "/" + since.Value.ToString("s") : ""));

            return new List<T>(list);
        }

        public async Task<IList<string>> GetSyncAccountIds()
        {
            // Returns account ids as strings, copied into a new list.
            var list = await RequestFromPortal<IList<string>>($"{_sync}/{_accountIds}");

            return new List<string>(list);
        }

        #endregion

        /// <summary>
        /// Creates the client once, on first use, and sets the authentication headers as default
        /// headers at that moment. Changing CurrentUser, AuthToken or PellaNiaClient after the
        /// first request has no effect on this instance's client, because the headers are never
        /// rebuilt.
        /// </summary>
        private RestClient GetClient()
        {
            if (_httpClient == null)
            {
                // Timeout is 1000 * 60 * 15 = 900000 ms, i.e. 15 minutes, applied to every request
                // made with this client, including chunk uploads.
                var options = new RestClientOptions()
                {
                    BaseUrl = Api_2_0_BaseUri,
                    MaxTimeout = 1000 * 60 * 15
                };
                _httpClient = new RestClient(options);
                // Headers are attached right after the client is built, so every request on it
                // carries them.
                CreateRequestHeader(_httpClient, CurrentUser, this.AuthToken);
            }
            return _httpClient;
        }

        /// <summary>
        /// Releases the client only if one was created; errors thrown during disposal are
        /// swallowed.
        /// </summary>
        public void Dispose()
        {
            try
            {
                _httpClient?.Dispose();
            }
            catch (Exception)
            {
                // ignored
            }


        }
    }
}
