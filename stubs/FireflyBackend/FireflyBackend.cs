// Stand-in for the backend sign-in and data service that serves the FireflyEndpoint contract as
// SOAP over HTTP. It listens on localhost at the address of its FireflyEndpointAddress setting and keeps its users
// (given as name:password[:licenceType] arguments), sessions and client blobs in memory. A wrong
// user or password, a licence type the user does not have, and a session that is unknown or has
// been idle too long get the service's error codes. Single sign-on is not available here.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.ServiceModel;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using WebServiceProxy;
using WebServiceProxy.FFProxy;

public class FireflyBackend : FireflyEndpoint
{
    private class User { public string Password; public int LicenseType; }
    private class Session { public string UserName; public DateTime LastSeen; }
    private class Blob { public int Version; public byte[] Data; }

    private static readonly TimeSpan SessionTimeout = TimeSpan.FromMinutes(20);
    private readonly Dictionary<string, User> _users = new Dictionary<string, User>(StringComparer.OrdinalIgnoreCase);
    private readonly Dictionary<string, Session> _sessions = new Dictionary<string, Session>();
    private readonly SortedDictionary<string, Blob> _blobs = new SortedDictionary<string, Blob>(StringComparer.Ordinal);
    private readonly List<string[]> _dataPoints = new List<string[]>();

    public FireflyBackend(IEnumerable<string> users)
    {
        foreach (string user in users)
        {
            string[] parts = user.Split(':');
            _users[parts[0]] = new User { Password = parts.Length > 1 ? parts[1] : string.Empty, LicenseType = parts.Length > 2 ? int.Parse(parts[2]) : 0 };
        }
    }

    public static void Main(string[] args)
    {
        string address = ConfigurationManager.AppSettings[WebServiceApi.AddressSetting] ?? WebServiceApi.DefaultAddress;
        var backend = new FireflyBackend(args);
        var listener = new HttpListener();
        listener.Prefixes.Add(address.TrimEnd('/') + "/");
        listener.Start();
        Console.WriteLine("Firefly backend stand-in listening at {0} for {1} user(s).", address, backend._users.Count);
        new System.Threading.Thread(() =>
        {
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                byte[] reply;
                try
                {
                    using (var reader = new StreamReader(context.Request.InputStream))
                        reply = backend.Answer(reader.ReadToEnd());
                }
                catch (Exception e)
                {
                    Console.WriteLine("Bad request: " + e.Message);
                    reply = new byte[0];
                    context.Response.StatusCode = 400;
                }
                context.Response.ContentType = "text/xml; charset=utf-8";
                context.Response.OutputStream.Write(reply, 0, reply.Length);
                context.Response.Close();
            }
        }) { IsBackground = true }.Start();
        // Runs until its input ends or a line is read.
        Console.ReadLine();
    }

    private const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";

    /// <summary>
    /// Every operation of the contract has the same empty SOAP action, so a request goes to the
    /// operation named by its body's wrapper element; the bean inside is read and the answer
    /// written as the contract's message classes lay them out.
    /// </summary>
    private byte[] Answer(string soapRequest)
    {
        XElement wrapper = XDocument.Parse(soapRequest).Root.Element(XName.Get("Body", Soap)).Elements().First();
        MethodInfo operation = typeof(FireflyEndpoint).GetMethod(wrapper.Name.LocalName);
        Type requestType = operation.GetParameters()[0].ParameterType;
        object request = Activator.CreateInstance(requestType);
        foreach (FieldInfo member in requestType.GetFields())
        {
            XElement value = wrapper.Element(member.Name);
            if (value != null)
                member.SetValue(request, new XmlSerializer(member.FieldType, new XmlRootAttribute(member.Name) { Namespace = string.Empty }).Deserialize(XmlReader.Create(new StringReader(value.ToString()))));
        }
        object response = operation.Invoke(this, new[] { request });
        var contract = (MessageContractAttribute)operation.ReturnType.GetCustomAttributes(typeof(MessageContractAttribute), false)[0];
        FieldInfo result = operation.ReturnType.GetField("return");

        var output = new MemoryStream();
        using (XmlWriter writer = XmlWriter.Create(output, new XmlWriterSettings { Encoding = new System.Text.UTF8Encoding(false) }))
        {
            writer.WriteStartElement("s", "Envelope", Soap);
            writer.WriteStartElement("s", "Body", Soap);
            writer.WriteStartElement(contract.WrapperName, contract.WrapperNamespace);
            new XmlSerializer(result.FieldType, new XmlRootAttribute("return") { Namespace = string.Empty }).Serialize(writer, result.GetValue(response));
            writer.WriteEndElement();
            writer.WriteEndElement();
            writer.WriteEndElement();
        }
        return output.ToArray();
    }

    private static T Error<T>(WebProxyErrorCode code, string message) where T : responseBean, new()
    {
        return new T { errorCode = (int)code, errorMessage = message };
    }

    /// <summary>The session's user, or null when the session is unknown or has expired.</summary>
    private string SessionUser(requestBean request)
    {
        if (request?.sessionId == null || !_sessions.TryGetValue(request.sessionId, out Session session))
            return null;
        if (DateTime.UtcNow - session.LastSeen > SessionTimeout)
        {
            _sessions.Remove(request.sessionId);
            return null;
        }
        session.LastSeen = DateTime.UtcNow;
        return session.UserName;
    }

    private static T Expired<T>() where T : responseBean, new() => Error<T>(WebProxyErrorCode.SessionHasExpired, "The session has expired.");

    public isUpResponse isUp(isUpRequest request) => new isUpResponse(true);

    public LoginResponse1 Login(LoginRequest request)
    {
        loginRequestBean login = request.LoginRequestBean;
        if (login == null || !_users.TryGetValue(login.userName ?? string.Empty, out User user) || user.Password != login.password)
            return new LoginResponse1(Error<loginResponseBean>(WebProxyErrorCode.InvalidUserOrPassword, "Invalid user name or password."));
        if (user.LicenseType != login.licenseType)
            return new LoginResponse1(Error<loginResponseBean>(WebProxyErrorCode.InvalidLicenseType, "The user has no licence of this type."));
        string sessionId = Guid.NewGuid().ToString("N");
        _sessions[sessionId] = new Session { UserName = login.userName, LastSeen = DateTime.UtcNow };
        return new LoginResponse1(new loginResponseBean { sessionId = sessionId, userId = login.userName, displayName = login.userName, licenseType = user.LicenseType });
    }

    public LogoutResponse1 Logout(LogoutRequest request)
    {
        if (SessionUser(request.RequestBean) == null)
            return new LogoutResponse1(Expired<responseBean>());
        _sessions.Remove(request.RequestBean.sessionId);
        return new LogoutResponse1(new responseBean());
    }

    public KeepSessionAliveResponse1 KeepSessionAlive(KeepSessionAliveRequest request) =>
        new KeepSessionAliveResponse1(SessionUser(request.RequestBean) == null ? Expired<responseBean>() : new responseBean());

    public LogDataPointsResponse1 LogDataPoints(LogDataPointsRequest request)
    {
        if (SessionUser(request.LogDataPointRequestBean) == null)
            return new LogDataPointsResponse1(Expired<responseBean>());
        _dataPoints.AddRange(request.LogDataPointRequestBean.dataPoints ?? new string[0][]);
        Console.WriteLine("{0} data point(s) logged: {1}", _dataPoints.Count, string.Join("; ", _dataPoints.Select(p => string.Join(",", p))));
        return new LogDataPointsResponse1(new responseBean());
    }

    public LogClientUpdatesResponse1 LogClientUpdates(LogClientUpdatesRequest request)
    {
        if (SessionUser(request.LogClientUpdateRequestBean) == null)
            return new LogClientUpdatesResponse1(Expired<responseBean>());
        _dataPoints.AddRange(request.LogClientUpdateRequestBean.updates ?? new string[0][]);
        return new LogClientUpdatesResponse1(new responseBean());
    }

    private static string BlobKey(string ownerId, string blobType, string name) => string.Join("\u0001", ownerId, blobType, name);

    public SaveClientBlobResponse1 SaveClientBlob(SaveClientBlobRequest request)
    {
        saveClientBlobRequestBean save = request.SaveClientBlobRequestBean;
        if (SessionUser(save) == null)
            return new SaveClientBlobResponse1(Expired<responseBean>());
        string key = BlobKey(save.ownerId, save.blobType, save.name);
        if (save.data == null)
            _blobs.Remove(key);
        else
            _blobs[key] = new Blob { Version = _blobs.TryGetValue(key, out Blob old) ? old.Version + 1 : 1, Data = save.data };
        return new SaveClientBlobResponse1(new responseBean());
    }

    public FindClientBlobResponse1 FindClientBlob(FindClientBlobRequest request)
    {
        findClientBlobRequestBean find = request.FindClientBlobRequestBean;
        if (SessionUser(find) == null)
            return new FindClientBlobResponse1(Expired<findClientBlobResponseBean>());
        bool found = _blobs.TryGetValue(BlobKey(find.ownerId, find.blobType, find.name), out Blob blob);
        return new FindClientBlobResponse1(new findClientBlobResponseBean { found = found, version = found ? blob.Version : 0, data = found ? blob.Data : null });
    }

    public FindClientDataResponse1 FindClientData(FindClientDataRequest request)
    {
        findClientDataRequestBean find = request.FindClientDataRequestBean;
        if (SessionUser(find) == null)
            return new FindClientDataResponse1(Expired<findClientDataResponseBean>());
        string prefix = BlobKey(find.ownerId, find.blobType, string.Empty);
        var matches = _blobs.Where(b => b.Key.StartsWith(prefix, StringComparison.Ordinal) && (find.name == null || b.Key == prefix + find.name)).ToList();
        return new FindClientDataResponse1(new findClientDataResponseBean
        {
            names = matches.Select(b => b.Key.Substring(prefix.Length)).ToArray(),
            versions = matches.Select(b => b.Value.Version).ToArray()
        });
    }

    private static loginResponseBean NoSingleSignOn() => Error<loginResponseBean>(WebProxyErrorCode.InvalidUserOrPassword, "Single sign-on is not available.");

    public LoginSSOResponse1 LoginSSO(LoginSSORequest request) => new LoginSSOResponse1(NoSingleSignOn());
    public LoginDesktopSSOUserResponse1 LoginDesktopSSOUser(LoginDesktopSSOUserRequest request) => new LoginDesktopSSOUserResponse1(NoSingleSignOn());
    public LoginDesktopSSOUserFromAuthTokenResponse1 LoginDesktopSSOUserFromAuthToken(LoginDesktopSSOUserFromAuthTokenRequest request) => new LoginDesktopSSOUserFromAuthTokenResponse1(NoSingleSignOn());
    public LoginRtwTokenResponse1 LoginRtwToken(LoginRtwTokenRequest request) => new LoginRtwTokenResponse1(NoSingleSignOn());
    public GoogleLoginResponse1 GoogleLogin(GoogleLoginRequest request) => new GoogleLoginResponse1(NoSingleSignOn());
    public MicrosoftLoginResponse1 MicrosoftLogin(MicrosoftLoginRequest request) => new MicrosoftLoginResponse1(NoSingleSignOn());
    public CreateRtwTokenResponse1 CreateRtwToken(CreateRtwTokenRequest request) => new CreateRtwTokenResponse1(string.Empty);
    public GetTranslationResponse1 GetTranslation(GetTranslationRequest request) => new GetTranslationResponse1(Error<translateResponseBean>(WebProxyErrorCode.UnexpectedException, "Not served by the stand-in."));
    public GetLanguagesResponse1 GetLanguages(GetLanguagesRequest request) => new GetLanguagesResponse1(new languageResponseBean());
    public ValidateUserByMemberIdResponse1 ValidateUserByMemberId(ValidateUserByMemberIdRequest request) => new ValidateUserByMemberIdResponse1(Error<responseBean>(WebProxyErrorCode.InvalidUserOrPassword, "Not served by the stand-in."));
    public GetVoiceListResponse1 GetVoiceList(GetVoiceListRequest request) => new GetVoiceListResponse1(new voiceDataResponseBean());
}
