// Message contracts and data types of the FireflyEndpoint service contract, as the service-reference
// generator writes them for an XmlSerializer contract: one request and one response message per
// operation (the response named with a "1" where its wrapper name is also a data type), the
// operation wrapper types the contract lists as known types, and the beans, with the fields that
// IWebServiceApi's implementation uses.
#pragma warning disable 1591

namespace WebServiceProxy.FFProxy {
    using System.ServiceModel;
    using System.Xml.Serialization;


    [MessageContract(WrapperName="isUp", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class isUpRequest {
    }

    [MessageContract(WrapperName="isUpResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class isUpResponse {
        /// <summary>
        /// Namespace "" together with the Unqualified form puts the single body element, named
        /// "return" after the field, in no namespace inside the isUpResponse wrapper, which itself
        /// is in the backend namespace; the @ only lets the C# keyword serve as a field name and is
        /// not part of the element name.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public bool @return;

        public isUpResponse() { }
        /// <summary>
        /// Stores the value as given, with no checks; the field stays public, so it can also be
        /// changed after construction.
        /// </summary>
        public isUpResponse(bool @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="Login", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginRequest {
        /// <summary>
        /// The bean is written as a &lt;LoginRequestBean&gt; element named after the field, inside
        /// the &lt;Login&gt; wrapper in the backend namespace; the bean's own fields such as
        /// userName and password sit one level deeper and are unqualified.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginRequestBean LoginRequestBean;

        public LoginRequest() { }
        /// <summary>
        /// The message keeps a reference to the bean rather than a copy, so changes made to the
        /// bean before the message is serialized are what gets sent.
        /// </summary>
        public LoginRequest(loginRequestBean LoginRequestBean) { this.LoginRequestBean = LoginRequestBean; }
    }

    [MessageContract(WrapperName="LoginResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginResponse1 {
        /// <summary>
        /// The reply's &lt;return&gt; element is read as a loginResponseBean, so the new sessionId,
        /// userId, displayName and licenseType arrive in one object together with the inherited
        /// errorCode and errorMessage.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public LoginResponse1() { }
        /// <summary>
        /// Order=0 only fixes the position of this single body member; a second member would need a
        /// higher Order to follow it in the wrapper.
        /// </summary>
        public LoginResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="Logout", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LogoutRequest {
        /// <summary>
        /// Logout sends the base requestBean, so only sessionId goes out; if a derived bean is
        /// assigned here instead, the XmlInclude list on requestBean lets it serialize with an
        /// xsi:type attribute.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public requestBean RequestBean;

        public LogoutRequest() { }
        public LogoutRequest(requestBean RequestBean) { this.RequestBean = RequestBean; }
    }

    [MessageContract(WrapperName="LogoutResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LogoutResponse1 {
        /// <summary>
        /// The reply is the base responseBean, so errorCode and errorMessage are the only result a
        /// logout returns.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public responseBean @return;

        public LogoutResponse1() { }
        public LogoutResponse1(responseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="LoginDesktopSSOUserFromAuthToken", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginDesktopSSOUserFromAuthTokenRequest {
        /// <summary>
        /// Both desktop SSO operations wrap the same loginDesktopSSORequestBean under the same
        /// field name and differ here only in the wrapper element name.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginDesktopSSORequestBean LoginDesktopSSORequestBean;

        public LoginDesktopSSOUserFromAuthTokenRequest() { }
        public LoginDesktopSSOUserFromAuthTokenRequest(loginDesktopSSORequestBean LoginDesktopSSORequestBean) { this.LoginDesktopSSORequestBean = LoginDesktopSSORequestBean; }
    }

    [MessageContract(WrapperName="LoginDesktopSSOUserFromAuthTokenResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginDesktopSSOUserFromAuthTokenResponse1 {
        /// <summary>
        /// The reply type matches the other login replies, so sessionId, userId, displayName and
        /// licenseType arrive the same way whichever login route was used.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public LoginDesktopSSOUserFromAuthTokenResponse1() { }
        public LoginDesktopSSOUserFromAuthTokenResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="LoginDesktopSSOUser", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginDesktopSSOUserRequest {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginDesktopSSORequestBean LoginDesktopSSORequestBean;

        public LoginDesktopSSOUserRequest() { }
        /// <summary>
        /// This overload and the parameterless one are the only constructors; because the field is
        /// public, a caller can also build the message empty and assign the bean afterwards.
        /// </summary>
        public LoginDesktopSSOUserRequest(loginDesktopSSORequestBean LoginDesktopSSORequestBean) { this.LoginDesktopSSORequestBean = LoginDesktopSSORequestBean; }
    }

    [MessageContract(WrapperName="LoginDesktopSSOUserResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginDesktopSSOUserResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public LoginDesktopSSOUserResponse1() { }
        public LoginDesktopSSOUserResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="LoginSSO", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginSSORequest {
        /// <summary>
        /// LoginSSO sends no user name or password, only the license type, user agent and client
        /// version that loginSSORequestBean holds.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginSSORequestBean LoginSSORequestBean;

        public LoginSSORequest() { }
        public LoginSSORequest(loginSSORequestBean LoginSSORequestBean) { this.LoginSSORequestBean = LoginSSORequestBean; }
    }

    [MessageContract(WrapperName="LoginSSOResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginSSOResponse1 {
        /// <summary>
        /// LoginSSO still answers with the full loginResponseBean, so a session opened this way is
        /// read from the same sessionId field as after a password login.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public LoginSSOResponse1() { }
        public LoginSSOResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="CreateRtwToken", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class CreateRtwTokenRequest {
        /// <summary>
        /// Unlike the bean-based requests, CreateRtwToken sends a bare string element named
        /// memberId directly inside its wrapper, so no sessionId is attached to this message.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string memberId;

        public CreateRtwTokenRequest() { }
        public CreateRtwTokenRequest(string memberId) { this.memberId = memberId; }
    }

    [MessageContract(WrapperName="CreateRtwTokenResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class CreateRtwTokenResponse1 {
        /// <summary>
        /// The reply is one string in &lt;return&gt;; with no responseBean around it, it carries no
        /// errorCode or errorMessage.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @return;

        public CreateRtwTokenResponse1() { }
        public CreateRtwTokenResponse1(string @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="LoginRtwToken", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginRtwTokenRequest {
        /// <summary>
        /// LoginRtwToken reuses loginRequestBean, the same bean the password login sends, under its
        /// own wrapper name.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginRequestBean LoginRequestBean;

        public LoginRtwTokenRequest() { }
        public LoginRtwTokenRequest(loginRequestBean LoginRequestBean) { this.LoginRequestBean = LoginRequestBean; }
    }

    [MessageContract(WrapperName="LoginRtwTokenResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LoginRtwTokenResponse1 {
        /// <summary>
        /// Every login variant, this token login included, answers with loginResponseBean inside a
        /// wrapper named after the operation with Response appended.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public LoginRtwTokenResponse1() { }
        public LoginRtwTokenResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="GoogleLogin", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GoogleLoginRequest {
        /// <summary>
        /// GoogleLogin also sends loginRequestBean, so the same userName, password, licenseType,
        /// userAgent and clientVersion fields travel for this route as for the plain login.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginRequestBean LoginRequestBean;

        public GoogleLoginRequest() { }
        public GoogleLoginRequest(loginRequestBean LoginRequestBean) { this.LoginRequestBean = LoginRequestBean; }
    }

    [MessageContract(WrapperName="GoogleLoginResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GoogleLoginResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public GoogleLoginResponse1() { }
        public GoogleLoginResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="MicrosoftLogin", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class MicrosoftLoginRequest {
        /// <summary>
        /// MicrosoftLogin differs from GoogleLogin here only in its wrapper names; the request bean
        /// and the reply type are the same.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginRequestBean LoginRequestBean;

        public MicrosoftLoginRequest() { }
        public MicrosoftLoginRequest(loginRequestBean LoginRequestBean) { this.LoginRequestBean = LoginRequestBean; }
    }

    [MessageContract(WrapperName="MicrosoftLoginResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class MicrosoftLoginResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public loginResponseBean @return;

        public MicrosoftLoginResponse1() { }
        public MicrosoftLoginResponse1(loginResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="KeepSessionAlive", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class KeepSessionAliveRequest {
        /// <summary>
        /// KeepSessionAlive, like Logout, sends only the base requestBean, so its whole content is
        /// the sessionId.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public requestBean RequestBean;

        public KeepSessionAliveRequest() { }
        public KeepSessionAliveRequest(requestBean RequestBean) { this.RequestBean = RequestBean; }
    }

    [MessageContract(WrapperName="KeepSessionAliveResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class KeepSessionAliveResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public responseBean @return;

        public KeepSessionAliveResponse1() { }
        public KeepSessionAliveResponse1(responseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="LogClientUpdates", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LogClientUpdatesRequest {
        /// <summary>
        /// The inner element is named LogClientUpdateRequestBean after the field while the wrapper
        /// is LogClientUpdates in the plural; both names are matched exactly when the XML is read,
        /// so neither can be renamed on one side alone.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public logClientUpdateRequestBean LogClientUpdateRequestBean;

        public LogClientUpdatesRequest() { }
        public LogClientUpdatesRequest(logClientUpdateRequestBean LogClientUpdateRequestBean) { this.LogClientUpdateRequestBean = LogClientUpdateRequestBean; }
    }

    [MessageContract(WrapperName="LogClientUpdatesResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LogClientUpdatesResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public responseBean @return;

        /// <summary>
        /// This reply, like the ones for LogDataPoints and SaveClientBlob, is the base
        /// responseBean, so the outcome is read from errorCode alone.
        /// </summary>
        public LogClientUpdatesResponse1() { }
        public LogClientUpdatesResponse1(responseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="LogDataPoints", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LogDataPointsRequest {
        /// <summary>
        /// logDataPointRequestBean carries both the sessionId it inherits and the nested dataPoints
        /// arrays in one element.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public logDataPointRequestBean LogDataPointRequestBean;

        public LogDataPointsRequest() { }
        public LogDataPointsRequest(logDataPointRequestBean LogDataPointRequestBean) { this.LogDataPointRequestBean = LogDataPointRequestBean; }
    }

    [MessageContract(WrapperName="LogDataPointsResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class LogDataPointsResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public responseBean @return;

        public LogDataPointsResponse1() { }
        public LogDataPointsResponse1(responseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="SaveClientBlob", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class SaveClientBlobRequest {
        /// <summary>
        /// SaveClientBlob, FindClientBlob and FindClientData each wrap their own bean type, though
        /// all three beans carry ownerId, blobType and name.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public saveClientBlobRequestBean SaveClientBlobRequestBean;

        public SaveClientBlobRequest() { }
        public SaveClientBlobRequest(saveClientBlobRequestBean SaveClientBlobRequestBean) { this.SaveClientBlobRequestBean = SaveClientBlobRequestBean; }
    }

    [MessageContract(WrapperName="SaveClientBlobResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class SaveClientBlobResponse1 {
        /// <summary>
        /// Saving returns only the base responseBean, so the reply reports no version for the
        /// stored blob; FindClientBlob and FindClientData are the replies that carry versions.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public responseBean @return;

        public SaveClientBlobResponse1() { }
        public SaveClientBlobResponse1(responseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="FindClientData", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class FindClientDataRequest {
        /// <summary>
        /// FindClientData sends findClientDataRequestBean and gets back names and versions, not
        /// blob bytes; the bytes come only from FindClientBlob.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public findClientDataRequestBean FindClientDataRequestBean;

        public FindClientDataRequest() { }
        public FindClientDataRequest(findClientDataRequestBean FindClientDataRequestBean) { this.FindClientDataRequestBean = FindClientDataRequestBean; }
    }

    [MessageContract(WrapperName="FindClientDataResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class FindClientDataResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public findClientDataResponseBean @return;

        public FindClientDataResponse1() { }
        /// <summary>
        /// The returned bean keeps names and versions as the service listed them; an absent list
        /// reads back as null rather than as an empty array.
        /// </summary>
        public FindClientDataResponse1(findClientDataResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="FindClientBlob", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class FindClientBlobRequest {
        /// <summary>
        /// FindClientBlob wraps findClientBlobRequestBean, whose owner, type and name fields go out
        /// unchanged; the reply carries found, version and the base64 data.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public findClientBlobRequestBean FindClientBlobRequestBean;

        public FindClientBlobRequest() { }
        public FindClientBlobRequest(findClientBlobRequestBean FindClientBlobRequestBean) { this.FindClientBlobRequestBean = FindClientBlobRequestBean; }
    }

    [MessageContract(WrapperName="FindClientBlobResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class FindClientBlobResponse1 {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public findClientBlobResponseBean @return;

        public FindClientBlobResponse1() { }
        public FindClientBlobResponse1(findClientBlobResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="GetTranslation", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GetTranslationRequest {
        /// <summary>
        /// translateRequestBean declares no fields of its own, so GetTranslation sends just the
        /// inherited sessionId inside its wrapper.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public translateRequestBean TranslateRequestBean;

        public GetTranslationRequest() { }
        public GetTranslationRequest(translateRequestBean TranslateRequestBean) { this.TranslateRequestBean = TranslateRequestBean; }
    }

    [MessageContract(WrapperName="GetTranslationResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GetTranslationResponse1 {
        /// <summary>
        /// translateResponseBean adds nothing to responseBean either, so only errorCode and
        /// errorMessage are read from this reply.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public translateResponseBean @return;

        public GetTranslationResponse1() { }
        public GetTranslationResponse1(translateResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="GetLanguages", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GetLanguagesRequest {
    }

    [MessageContract(WrapperName="GetLanguagesResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GetLanguagesResponse1 {
        /// <summary>
        /// GetLanguages sends an empty wrapper with no bean and so no sessionId; the reply's
        /// languageResponseBean holds only the base responseBean fields.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public languageResponseBean @return;

        public GetLanguagesResponse1() { }
        public GetLanguagesResponse1(languageResponseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="ValidateUserByMemberId", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class ValidateUserByMemberIdRequest {
        /// <summary>
        /// userValidationRequestBean declares no fields of its own, so this message carries only
        /// the inherited sessionId.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public userValidationRequestBean UserValidationRequestBean;

        public ValidateUserByMemberIdRequest() { }
        public ValidateUserByMemberIdRequest(userValidationRequestBean UserValidationRequestBean) { this.UserValidationRequestBean = UserValidationRequestBean; }
    }

    [MessageContract(WrapperName="ValidateUserByMemberIdResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class ValidateUserByMemberIdResponse1 {
        /// <summary>
        /// The reply is the base responseBean, so the result of this call is carried by errorCode
        /// and errorMessage alone.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public responseBean @return;

        public ValidateUserByMemberIdResponse1() { }
        public ValidateUserByMemberIdResponse1(responseBean @return) { this.@return = @return; }
    }

    [MessageContract(WrapperName="GetVoiceList", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GetVoiceListRequest {
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public voiceDataRequestBean VoiceDataRequestBean;

        /// <summary>
        /// voiceDataRequestBean, like the translation and validation beans, carries only the
        /// inherited sessionId.
        /// </summary>
        public GetVoiceListRequest() { }
        public GetVoiceListRequest(voiceDataRequestBean VoiceDataRequestBean) { this.VoiceDataRequestBean = VoiceDataRequestBean; }
    }

    [MessageContract(WrapperName="GetVoiceListResponse", WrapperNamespace="http://backend.example/", IsWrapped=true)]
    public partial class GetVoiceListResponse1 {
        /// <summary>
        /// voiceDataResponseBean adds nothing to responseBean, so the voice list reply exposes only
        /// errorCode and errorMessage here.
        /// </summary>
        [MessageBodyMember(Namespace="", Order=0)]
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public voiceDataResponseBean @return;

        public GetVoiceListResponse1() { }
        /// <summary>
        /// Stores the bean reference as given; the field stays public, so it can also be set after
        /// the parameterless constructor has run.
        /// </summary>
        public GetVoiceListResponse1(voiceDataResponseBean @return) { this.@return = @return; }
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class isUp { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class FindClientBlob { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class FindClientBlobResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginRtwToken { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginRtwTokenResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class SaveClientBlob { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class SaveClientBlobResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginDesktopSSOUser { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginDesktopSSOUserResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LogDataPoints { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LogDataPointsResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LogClientUpdates { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LogClientUpdatesResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GetLanguages { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GetLanguagesResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class ValidateUserByMemberId { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class ValidateUserByMemberIdResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GoogleLogin { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GoogleLoginResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GetVoiceList { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GetVoiceListResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginDesktopSSOUserFromAuthToken { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginDesktopSSOUserFromAuthTokenResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class Logout { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LogoutResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class MicrosoftLogin { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class MicrosoftLoginResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class FindClientData { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class FindClientDataResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GetTranslation { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class GetTranslationResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class KeepSessionAlive { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class KeepSessionAliveResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginSSO { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginSSOResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class Login { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class LoginResponse { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class createRtwToken { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class createRtwTokenResponse { }
}
