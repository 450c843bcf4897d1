#pragma warning disable 1591

namespace WebServiceProxy.FFProxy {
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class FireflyEndpointClient : System.ServiceModel.ClientBase<WebServiceProxy.FFProxy.FireflyEndpoint>, WebServiceProxy.FFProxy.FireflyEndpoint {
        
        /// <remarks/>
        public FireflyEndpointClient() {
        }
        
        /// <remarks/>
        public FireflyEndpointClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        /// <remarks/>
        public FireflyEndpointClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public FireflyEndpointClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public FireflyEndpointClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.isUpResponse WebServiceProxy.FFProxy.FireflyEndpoint.isUp(WebServiceProxy.FFProxy.isUpRequest request) {
            return base.Channel.isUp(request);
        }
        
        public bool isUp() {
            WebServiceProxy.FFProxy.isUpRequest inValue = new WebServiceProxy.FFProxy.isUpRequest();
            WebServiceProxy.FFProxy.isUpResponse retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).isUp(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LoginResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.Login(WebServiceProxy.FFProxy.LoginRequest request) {
            return base.Channel.Login(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean Login(WebServiceProxy.FFProxy.loginRequestBean LoginRequestBean) {
            WebServiceProxy.FFProxy.LoginRequest inValue = new WebServiceProxy.FFProxy.LoginRequest();
            inValue.LoginRequestBean = LoginRequestBean;
            WebServiceProxy.FFProxy.LoginResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).Login(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LogoutResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.Logout(WebServiceProxy.FFProxy.LogoutRequest request) {
            return base.Channel.Logout(request);
        }
        
        public WebServiceProxy.FFProxy.responseBean Logout(WebServiceProxy.FFProxy.requestBean RequestBean) {
            WebServiceProxy.FFProxy.LogoutRequest inValue = new WebServiceProxy.FFProxy.LogoutRequest();
            inValue.RequestBean = RequestBean;
            WebServiceProxy.FFProxy.LogoutResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).Logout(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LoginDesktopSSOUserFromAuthTokenResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.LoginDesktopSSOUserFromAuthToken(WebServiceProxy.FFProxy.LoginDesktopSSOUserFromAuthTokenRequest request) {
            return base.Channel.LoginDesktopSSOUserFromAuthToken(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean LoginDesktopSSOUserFromAuthToken(WebServiceProxy.FFProxy.loginDesktopSSORequestBean LoginDesktopSSORequestBean) {
            WebServiceProxy.FFProxy.LoginDesktopSSOUserFromAuthTokenRequest inValue = new WebServiceProxy.FFProxy.LoginDesktopSSOUserFromAuthTokenRequest();
            inValue.LoginDesktopSSORequestBean = LoginDesktopSSORequestBean;
            WebServiceProxy.FFProxy.LoginDesktopSSOUserFromAuthTokenResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).LoginDesktopSSOUserFromAuthToken(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LoginDesktopSSOUserResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.LoginDesktopSSOUser(WebServiceProxy.FFProxy.LoginDesktopSSOUserRequest request) {
            return base.Channel.LoginDesktopSSOUser(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean LoginDesktopSSOUser(WebServiceProxy.FFProxy.loginDesktopSSORequestBean LoginDesktopSSORequestBean) {
            WebServiceProxy.FFProxy.LoginDesktopSSOUserRequest inValue = new WebServiceProxy.FFProxy.LoginDesktopSSOUserRequest();
            inValue.LoginDesktopSSORequestBean = LoginDesktopSSORequestBean;
            WebServiceProxy.FFProxy.LoginDesktopSSOUserResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).LoginDesktopSSOUser(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LoginSSOResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.LoginSSO(WebServiceProxy.FFProxy.LoginSSORequest request) {
            return base.Channel.LoginSSO(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean LoginSSO(WebServiceProxy.FFProxy.loginSSORequestBean LoginSSORequestBean) {
            WebServiceProxy.FFProxy.LoginSSORequest inValue = new WebServiceProxy.FFProxy.LoginSSORequest();
            inValue.LoginSSORequestBean = LoginSSORequestBean;
            WebServiceProxy.FFProxy.LoginSSOResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).LoginSSO(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.CreateRtwTokenResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.CreateRtwToken(WebServiceProxy.FFProxy.CreateRtwTokenRequest request) {
            return base.Channel.CreateRtwToken(request);
        }
        
        public string CreateRtwToken(string memberId) {
            WebServiceProxy.FFProxy.CreateRtwTokenRequest inValue = new WebServiceProxy.FFProxy.CreateRtwTokenRequest();
            inValue.memberId = memberId;
            WebServiceProxy.FFProxy.CreateRtwTokenResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).CreateRtwToken(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LoginRtwTokenResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.LoginRtwToken(WebServiceProxy.FFProxy.LoginRtwTokenRequest request) {
            return base.Channel.LoginRtwToken(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean LoginRtwToken(WebServiceProxy.FFProxy.loginRequestBean LoginRequestBean) {
            WebServiceProxy.FFProxy.LoginRtwTokenRequest inValue = new WebServiceProxy.FFProxy.LoginRtwTokenRequest();
            inValue.LoginRequestBean = LoginRequestBean;
            WebServiceProxy.FFProxy.LoginRtwTokenResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).LoginRtwToken(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.GoogleLoginResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.GoogleLogin(WebServiceProxy.FFProxy.GoogleLoginRequest request) {
            return base.Channel.GoogleLogin(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean GoogleLogin(WebServiceProxy.FFProxy.loginRequestBean LoginRequestBean) {
            WebServiceProxy.FFProxy.GoogleLoginRequest inValue = new WebServiceProxy.FFProxy.GoogleLoginRequest();
            inValue.LoginRequestBean = LoginRequestBean;
            WebServiceProxy.FFProxy.GoogleLoginResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).GoogleLogin(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.MicrosoftLoginResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.MicrosoftLogin(WebServiceProxy.FFProxy.MicrosoftLoginRequest request) {
            return base.Channel.MicrosoftLogin(request);
        }
        
        public WebServiceProxy.FFProxy.loginResponseBean MicrosoftLogin(WebServiceProxy.FFProxy.loginRequestBean LoginRequestBean) {
            WebServiceProxy.FFProxy.MicrosoftLoginRequest inValue = new WebServiceProxy.FFProxy.MicrosoftLoginRequest();
            inValue.LoginRequestBean = LoginRequestBean;
            WebServiceProxy.FFProxy.MicrosoftLoginResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).MicrosoftLogin(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.KeepSessionAliveResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.KeepSessionAlive(WebServiceProxy.FFProxy.KeepSessionAliveRequest request) {
            return base.Channel.KeepSessionAlive(request);
        }
        
        public WebServiceProxy.FFProxy.responseBean KeepSessionAlive(WebServiceProxy.FFProxy.requestBean RequestBean) {
            WebServiceProxy.FFProxy.KeepSessionAliveRequest inValue = new WebServiceProxy.FFProxy.KeepSessionAliveRequest();
            inValue.RequestBean = RequestBean;
            WebServiceProxy.FFProxy.KeepSessionAliveResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).KeepSessionAlive(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LogClientUpdatesResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.LogClientUpdates(WebServiceProxy.FFProxy.LogClientUpdatesRequest request) {
            return base.Channel.LogClientUpdates(request);
        }
        
        public WebServiceProxy.FFProxy.responseBean LogClientUpdates(WebServiceProxy.FFProxy.logClientUpdateRequestBean LogClientUpdateRequestBean) {
            WebServiceProxy.FFProxy.LogClientUpdatesRequest inValue = new WebServiceProxy.FFProxy.LogClientUpdatesRequest();
            inValue.LogClientUpdateRequestBean = LogClientUpdateRequestBean;
            WebServiceProxy.FFProxy.LogClientUpdatesResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).LogClientUpdates(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.LogDataPointsResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.LogDataPoints(WebServiceProxy.FFProxy.LogDataPointsRequest request) {
            return base.Channel.LogDataPoints(request);
        }
        
        public WebServiceProxy.FFProxy.responseBean LogDataPoints(WebServiceProxy.FFProxy.logDataPointRequestBean LogDataPointRequestBean) {
            WebServiceProxy.FFProxy.LogDataPointsRequest inValue = new WebServiceProxy.FFProxy.LogDataPointsRequest();
            inValue.LogDataPointRequestBean = LogDataPointRequestBean;
            WebServiceProxy.FFProxy.LogDataPointsResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).LogDataPoints(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.SaveClientBlobResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.SaveClientBlob(WebServiceProxy.FFProxy.SaveClientBlobRequest request) {
            return base.Channel.SaveClientBlob(request);
        }
        
        public WebServiceProxy.FFProxy.responseBean SaveClientBlob(WebServiceProxy.FFProxy.saveClientBlobRequestBean SaveClientBlobRequestBean) {
            WebServiceProxy.FFProxy.SaveClientBlobRequest inValue = new WebServiceProxy.FFProxy.SaveClientBlobRequest();
            inValue.SaveClientBlobRequestBean = SaveClientBlobRequestBean;
            WebServiceProxy.FFProxy.SaveClientBlobResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).SaveClientBlob(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.FindClientDataResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.FindClientData(WebServiceProxy.FFProxy.FindClientDataRequest request) {
            return base.Channel.FindClientData(request);
        }
        
        public WebServiceProxy.FFProxy.findClientDataResponseBean FindClientData(WebServiceProxy.FFProxy.findClientDataRequestBean FindClientDataRequestBean) {
            WebServiceProxy.FFProxy.FindClientDataRequest inValue = new WebServiceProxy.FFProxy.FindClientDataRequest();
            inValue.FindClientDataRequestBean = FindClientDataRequestBean;
            WebServiceProxy.FFProxy.FindClientDataResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).FindClientData(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.FindClientBlobResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.FindClientBlob(WebServiceProxy.FFProxy.FindClientBlobRequest request) {
            return base.Channel.FindClientBlob(request);
        }
        
        public WebServiceProxy.FFProxy.findClientBlobResponseBean FindClientBlob(WebServiceProxy.FFProxy.findClientBlobRequestBean FindClientBlobRequestBean) {
            WebServiceProxy.FFProxy.FindClientBlobRequest inValue = new WebServiceProxy.FFProxy.FindClientBlobRequest();
            inValue.FindClientBlobRequestBean = FindClientBlobRequestBean;
            WebServiceProxy.FFProxy.FindClientBlobResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).FindClientBlob(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.GetTranslationResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.GetTranslation(WebServiceProxy.FFProxy.GetTranslationRequest request) {
            return base.Channel.GetTranslation(request);
        }
        
        public WebServiceProxy.FFProxy.translateResponseBean GetTranslation(WebServiceProxy.FFProxy.translateRequestBean TranslateRequestBean) {
            WebServiceProxy.FFProxy.GetTranslationRequest inValue = new WebServiceProxy.FFProxy.GetTranslationRequest();
            inValue.TranslateRequestBean = TranslateRequestBean;
            WebServiceProxy.FFProxy.GetTranslationResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).GetTranslation(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.GetLanguagesResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.GetLanguages(WebServiceProxy.FFProxy.GetLanguagesRequest request) {
            return base.Channel.GetLanguages(request);
        }
        
        public WebServiceProxy.FFProxy.languageResponseBean GetLanguages() {
            WebServiceProxy.FFProxy.GetLanguagesRequest inValue = new WebServiceProxy.FFProxy.GetLanguagesRequest();
            WebServiceProxy.FFProxy.GetLanguagesResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).GetLanguages(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.ValidateUserByMemberIdResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.ValidateUserByMemberId(WebServiceProxy.FFProxy.ValidateUserByMemberIdRequest request) {
            return base.Channel.ValidateUserByMemberId(request);
        }
        
        public WebServiceProxy.FFProxy.responseBean ValidateUserByMemberId(WebServiceProxy.FFProxy.userValidationRequestBean UserValidationRequestBean) {
            WebServiceProxy.FFProxy.ValidateUserByMemberIdRequest inValue = new WebServiceProxy.FFProxy.ValidateUserByMemberIdRequest();
            inValue.UserValidationRequestBean = UserValidationRequestBean;
            WebServiceProxy.FFProxy.ValidateUserByMemberIdResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).ValidateUserByMemberId(inValue);
            return retVal.@return;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebServiceProxy.FFProxy.GetVoiceListResponse1 WebServiceProxy.FFProxy.FireflyEndpoint.GetVoiceList(WebServiceProxy.FFProxy.GetVoiceListRequest request) {
            return base.Channel.GetVoiceList(request);
        }
        
        public WebServiceProxy.FFProxy.voiceDataResponseBean GetVoiceList(WebServiceProxy.FFProxy.voiceDataRequestBean VoiceDataRequestBean) {
            WebServiceProxy.FFProxy.GetVoiceListRequest inValue = new WebServiceProxy.FFProxy.GetVoiceListRequest();
            inValue.VoiceDataRequestBean = VoiceDataRequestBean;
            WebServiceProxy.FFProxy.GetVoiceListResponse1 retVal = ((WebServiceProxy.FFProxy.FireflyEndpoint)(this)).GetVoiceList(inValue);
            return retVal.@return;
        }
    }
}

#pragma warning restore 1591
