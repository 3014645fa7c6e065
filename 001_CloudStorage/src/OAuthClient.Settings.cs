using System;
using System.Threading.Tasks;

namespace CloudStorage
{
  internal partial class OAuthClient : HttpRequestSender
  {
    private async Task<string> SendRequestAsync(CommandRequest Settings)
    {
      if (Settings.Matches("AuthorizationURL"))
      {
        if (Settings.IsQuery())
          return this.AuthorizationUrl;
        this.AuthorizationUrl = Settings.GetValue();
        this.AuthorizationRequest = OAuthClient.ParseAuthorizationUrl(this.AuthorizationUrl);
      }
      else if (Settings.Matches("WebServerHost"))
      {
        if (Settings.IsQuery())
          return this.WebServerHost;
        this.WebServerHost = Settings.GetValue();
      }
      else if (Settings.Matches("ReUseWebServer"))
      {
        if (Settings.IsQuery())
          return this.ReuseWebServer.ToString() ?? "";
        this.ReuseWebServer = Settings.GetBool();
      }
      else if (Settings.Matches("AuthorizationTokenType"))
      {
        if (Settings.IsQuery())
          return this.GetAuthorizationTokenType();
        this.SetAuthorizationTokenType(Settings.GetValue());
      }
      else if (Settings.Matches("WebServerResponse"))
      {
        if (Settings.IsQuery())
          return this.GetWebServerResponse();
        this.SetWebServerResponse(Settings.GetValue());
      }
      else if (Settings.Matches("WebServerFailedResponse"))
      {
        if (Settings.IsQuery())
          return this.GetWebServerFailedResponse();
        this.SetWebServerFailedResponse(Settings.GetValue());
      }
      else if (Settings.Matches("PollingInterval"))
      {
        if (Settings.IsQuery())
          return this.PollingInterval.ToString() ?? "";
        this.PollingInterval = Settings.GetInt();
      }
      else if (Settings.Matches("BrowserResponseTimeout"))
      {
        if (Settings.IsQuery())
          return this.BrowserResponseTimeout.ToString() ?? "";
        this.BrowserResponseTimeout = Settings.GetInt();
      }
      else if (Settings.Matches("DeviceUserCode"))
      {
        if (Settings.IsQuery())
          return this.GetResponseField("user_code");
      }
      else if (Settings.Matches("TokenInfoURL"))
      {
        if (Settings.IsQuery())
          return this.TokenInfoUrl ?? "";
        this.TokenInfoUrl = Settings.GetText();
      }
      else if (Settings.Matches("ValidateToken"))
      {
        await this.ValidateTokenAsync();
      }
      else if (Settings.Matches("TokenInfoFieldCount"))
      {
        if (Settings.IsQuery())
          return this.TokenInfoFields.Count.ToString() ?? "";
      }
      else if (Settings.Matches("TokenInfoFieldName"))
      {
        if (Settings.IsQuery())
          return this.TokenInfoFields[Settings.GetIndex()]?.ToString() ?? "";
      }
      else if (Settings.Matches("TokenInfoFieldValue"))
      {
        if (Settings.IsQuery())
          return this.TokenInfoValues[Settings.GetIndex()]?.ToString() ?? "";
      }
      else if (Settings.Matches("JWTCertStoreType"))
      {
        if (Settings.IsQuery())
          return this.JwtCertStoreType.ToString() ?? "";
        this.JwtCertStoreType = Settings.GetInt();
      }
      else if (Settings.Matches("JWTCertStore"))
      {
        if (Settings.IsQuery())
          return this.JwtCertStore;
        this.JwtCertStore = Settings.GetValue();
      }
      else if (Settings.Matches("JWTCertStorePassword"))
      {
        if (Settings.IsQuery())
          return this.JwtCertStorePassword;
        this.JwtCertStorePassword = Settings.GetValue();
      }
      else if (Settings.Matches("JWTCertSubject"))
      {
        if (Settings.IsQuery())
          return this.JwtCertSubject;
        this.JwtCertSubject = Settings.GetValue();
      }
      else if (Settings.Matches("JWTIssuer"))
      {
        if (Settings.IsQuery())
          return this.JwtIssuer;
        this.JwtIssuer = Settings.GetValue();
      }
      else if (Settings.Matches("JWTAudience"))
      {
        if (Settings.IsQuery())
          return this.JwtAudience;
        this.JwtAudience = Settings.GetValue();
      }
      else if (Settings.Matches("JWTSubject"))
      {
        if (Settings.IsQuery())
          return this.JwtSubject;
        this.JwtSubject = Settings.GetValue();
      }
      else if (Settings.Matches("JWTSignatureAlgorithm"))
      {
        if (Settings.IsQuery())
          return this.GetJwtSignatureAlgorithm();
        this.SetJwtSignatureAlgorithm(Settings.GetValue());
      }
      else if (Settings.Matches("JWTValidityTime"))
      {
        if (Settings.IsQuery())
          return this.JwtValidityTime.ToString() ?? "";
        this.JwtValidityTime = Settings.GetInt();
      }
      else if (Settings.Matches("JWTJSONKey"))
      {
        if (Settings.IsQuery())
          return this.GetJwtJsonKey();
        this.SetJwtJsonKey(Settings.GetValue());
      }
      else if (Settings.Matches("JWTServiceProvider"))
      {
        if (Settings.IsQuery())
          return this.JwtServiceProvider.ToString() ?? "";
        this.JwtServiceProvider = Settings.GetInt();
      }
      else if (Settings.Matches("JWTPayload"))
      {
        if (Settings.IsQuery())
          return this.JwtPayload;
      }
      else if (Settings.Matches("JWTXPath"))
      {
        if (Settings.IsQuery())
          return this.JwtXPathSettings.GetXPath();
        this.JwtXPathSettings.SetXPath(Settings.GetValue());
      }
      else if (Settings.Matches("JWTXText"))
      {
        if (Settings.IsQuery())
          return this.JwtXPathSettings.GetXText();
      }
      else if (Settings.Matches("FormVarCount"))
      {
        if (Settings.IsQuery())
          return this.FormVarNames.GetCount().ToString() ?? "";
        int pendingIndex = Settings.GetInt();
        this.FormVarNames.SetCount(pendingIndex);
        this.FormVarValues.SetCount(pendingIndex);
      }
      else if (Settings.Matches("FormVarValue"))
      {
        int formIndex = Settings.GetIndex();
        if (formIndex >= this.FormVarValues.GetCount())
          return "";
        if (Settings.IsQuery())
          return this.FormVarValues.GetItem(formIndex);
        this.FormVarValues.SetItem(formIndex, Settings.GetValue());
        return "";
      }
      else if (Settings.Matches("FormVarName"))
      {
        int formNameIndex = Settings.GetIndex();
        if (formNameIndex >= this.FormVarNames.GetCount())
          return "";
        if (Settings.IsQuery())
          return this.FormVarNames.GetItem(formNameIndex);
        this.FormVarNames.SetItem(formNameIndex, Settings.GetValue());
        return "";
      }
      else if (Settings.Matches("Office365Resource"))
      {
        if (Settings.IsQuery())
          return this.GetOffice365Resource();
        this.SetOffice365Resource(Settings.GetValue());
        return "";
      }
      else if (Settings.Matches("Office365ServiceCapability"))
      {
        if (Settings.IsQuery())
          return this.Office365ServiceCapability;
        this.Office365ServiceCapability = Settings.GetValue();
        return "";
      }
      else if (Settings.Matches("Office365ServiceAPIVersion"))
      {
        if (Settings.IsQuery())
          return this.Office365ServiceApiVersion;
        this.Office365ServiceApiVersion = Settings.GetValue();
        return "";
      }
      else if (Settings.Matches("Office365ServiceEndpoint"))
      {
        if (Settings.IsQuery())
          return this.Office365ServiceEndpoint;
        return "";
      }
      else if (Settings.Matches("IncludeEmptyRedirectURI"))
      {
        if (Settings.IsQuery())
          return this.IncludeEmptyRedirectUri ? "True" : "False";
        this.IncludeEmptyRedirectUri = Settings.GetBool();
      }
      else if (Settings.Matches("AccessTokenExp"))
      {
        if (Settings.IsQuery())
          return this.GetAccessTokenExpiration().ToString() ?? "";
      }
      else if (Settings.Matches("AuthMethod"))
      {
        if (Settings.IsQuery())
          return this.AuthMethod.ToString() ?? "";
        this.AuthMethod = Settings.GetInt();
      }
      else if (Settings.Matches("CodeChallengeMethod") || Settings.Matches("PKCEChallengeEncoding"))
      {
        if (Settings.IsQuery())
          return this.CodeChallengeMethod.ToString() ?? "";
        this.CodeChallengeMethod = Settings.GetInt();
      }
      else if (Settings.Matches("DeviceGrantType"))
      {
        if (Settings.IsQuery())
          return this.DeviceGrantType;
        this.DeviceGrantType = Settings.GetValue();
      }
      else if (Settings.Matches("CreateNoWindow"))
      {
        if (Settings.IsQuery())
          return this.CreateNoWindow.ToString() ?? "";
        this.CreateNoWindow = Settings.GetBool();
      }
      else if (Settings.Matches("EncodeBearerToken"))
      {
        if (Settings.IsQuery())
          return this.EncodeBearerToken ? "True" : "False";
        this.EncodeBearerToken = Settings.GetBool();
      }
      else if (Settings.Matches("ResponseSuccessHeading"))
      {
        if (Settings.IsQuery())
          return this.ResponseSuccessHeading;
        this.ResponseSuccessHeading = Settings.GetText();
        this.ResponseSuccessMarkup = "";
      }
      else if (Settings.Matches("ResponseSuccessMessage"))
      {
        if (Settings.IsQuery())
          return this.ResponseSuccessMessage;
        this.ResponseSuccessMessage = Settings.GetText();
        this.ResponseSuccessMarkup = "";
      }
      else if (Settings.Matches("ResponseFailureHeading"))
      {
        if (Settings.IsQuery())
          return this.ResponseFailureHeading;
        this.ResponseFailureHeading = Settings.GetText();
        this.ResponseFailureMarkup = "";
      }
      else if (Settings.Matches("ResponseFailureMessage"))
      {
        if (Settings.IsQuery())
          return this.ResponseFailureMessage;
        this.ResponseFailureMessage = Settings.GetText();
        this.ResponseFailureMarkup = "";
      }
      else if (Settings.Matches("ResponseHelpURL"))
      {
        if (Settings.IsQuery())
          return this.ResponseHelpUrl;
        this.ResponseHelpUrl = Settings.GetText();
        this.ResetPendingCodes();
      }
      else if (Settings.Matches("ResponseLicenseURL"))
      {
        if (Settings.IsQuery())
          return this.ResponseLicenseUrl;
        this.ResponseLicenseUrl = Settings.GetText();
        this.ResetPendingCodes();
      }
      else if (Settings.Matches("ResponseCompanyURL"))
      {
        if (Settings.IsQuery())
          return this.ResponseCompanyUrl;
        this.ResponseCompanyUrl = Settings.GetText();
        this.ResetPendingCodes();
      }
      else if (Settings.Matches("ResponseProductURL"))
      {
        if (Settings.IsQuery())
          return this.ResponseProductUrl;
        this.ResponseProductUrl = Settings.GetText();
        this.ResetPendingCodes();
      }
      else if (Settings.Matches("ResponseProductImage"))
      {
        if (Settings.IsQuery())
          return this.ResponseProductImage;
        this.ResponseProductImage = Settings.GetText();
        this.ResetPendingCodes();
      }
      else if (Settings.Matches("ResponseCompanyImage"))
      {
        if (Settings.IsQuery())
          return this.ResponseCompanyImage;
        this.ResponseCompanyImage = Settings.GetText();
        this.ResetPendingCodes();
      }
      else if (Settings.Matches("Microsoft365AdminConsentTenant"))
      {
        if (Settings.IsQuery())
          return this.Microsoft365AdminConsentTenant;
      }
      else if (Settings.Matches("Microsoft365AdminConsentError"))
      {
        if (Settings.IsQuery())
          return this.Microsoft365AdminConsentError;
      }
      else if (Settings.Matches("Microsoft365AdminConsentErrorDesc"))
      {
        if (Settings.IsQuery())
          return this.Microsoft365AdminConsentErrorDesc;
      }
      else if (Settings.Matches("Username") || Settings.Matches("PasswordGrantUsername"))
      {
        if (Settings.IsQuery())
          return this.Username;
        this.Username = Settings.GetText();
      }
      else
      {
        string settingValue = await this.ForwardBaseRequestAsync(Settings);
        return settingValue;
      }
      return "";
    }

    private async Task CleanupAsync(int Index)
    {
      try
      {
        await this.ForwardBaseWaitAsync(Index);
      }
      finally
      {
        if (object.ReferenceEquals(CollectionUtil.GetCurrent(), this.CachedTokenSource) && !this.CleanupHandler.IsComplete())
        {
          await this.CleanupHandler.CompleteAsync();
        }
      }
    }

    private async Task<string> FetchStringAsync(string Title, string Message)
    {
      string productIconHtml = "";
      string logoHtml = "";
      string helpLinkHtml = this.ResponseHelpUrl.Length > 0 ? $"            <a href=\"{this.ResponseHelpUrl}\" target=\"_blank\">Help</a>\n" : "";
      string licenseLinkHtml = this.ResponseLicenseUrl.Length > 0 ? $"            <a href=\"{this.ResponseLicenseUrl}\" target=\"_blank\">License</a>\n" : "";
      if (this.ResponseProductImage.Length > 0)
      {
        string productUrl = this.ResponseProductUrl;
        string productIconSrc = await this.BuildProductImageAsync();
        productIconHtml = $"            <div class=\"product-icon\">\n              <a href=\"{productUrl}\">\n                {productIconSrc}\n              </a>\n            </div>\n";
      }
      if (this.ResponseCompanyImage.Length > 0)
      {
        string companyUrl = this.ResponseCompanyUrl;
        string companyLogo = await this.BuildCompanyImageAsync();
        logoHtml = $"            <div class=\"logo\">\n              <a href=\"{companyUrl}\">\n                {companyLogo}\n              </a>\n            </div>\n";
      }
      return $"<!DOCTYPE html>\n<html xmlns=\"http://www.w3.org/1999/xhtml\">\n<head>\n  <title>{Title}</title>\n  <style>\n      body {{\n        font: 16px \"Segoe UI\", \"Helvetica Neue\", Tahoma, Arial, Verdana, sans-serif;\n        color: #373f43;\n        margin: 0;\n        padding: 0;\n        width: 100%;\n        height: 100%;\n      }}\n      img {{\n        width: 100%;\n      }}\n      #header_container {{\n        height: 70px;\n        position: fixed;\n        top: 0;\n        border-bottom: solid 1px gainsboro;\n        background-color: #fff;\n        z-index: 900;\n      }}\n      #main .container {{\n        width: 100vw;\n        height: 100vh;\n        text-align: center;\n      }}\n      .menu-row {{\n        display: flex;\n        align-items: center;\n        justify-content: space-between;\n        flex-flow: wrap;\n        min-height: 70px;\n        padding: 0 15px;\n        position: relative;\n      }}\n      .row *,\n      .row ::after,\n      .row ::before {{\n        -webkit-box-sizing: border-box;\n        -moz-box-sizing: border-box;\n        box-sizing: border-box;\n      }}\n      .section-menu {{\n        width: 100%;\n      }}\n      .section-menu .row,\n      #submenu_container .row {{\n        margin: 0;\n      }}\n      .menu-logo-column {{\n        width: 20% \\9;\n      }}\n      a {{\n        color: #177cb8;\n        text-decoration: none;\n      }}\n      #footer {{\n        position: absolute;\n        bottom: 0;\n        width: 100%;\n        height: 2.5rem;\n      }}\n      .fixed-footer {{\n        width: 100%;\n        position: fixed;\n        bottom: 0;\n        border-top: solid 1px #f1f1f1;\n        padding: 1em 0;\n      }}\n      .result {{\n        width: calc(100% - 40px);\n        max-width: 500px;\n        left: 0;\n        right: 0;\n        margin-left: auto;\n        margin-right: auto;\n        position: absolute;\n        top: calc(50% - 50px);\n        -ms-transform: translateY(-50%);\n        transform: translateY(-50%);\n        padding: 20px;\n      }}\n      @media screen and (max-width: 901px) {{\n        .result {{\n          top: 50%;\n        }}\n      }}\n      .result-container {{\n        width: 100%;\n        height: 100%;\n        border-radius: 5px;\n        border: 1px #cecece solid;\n      }}\n      .result-header {{\n        padding: 15px 30px;\n        border-bottom: 1px #cecece solid;\n        text-align: center;\n        font-weight: bolder;\n      }}\n      .result-body {{\n        padding: 50px 30px 30px;\n      }}\n      .product-icon {{\n        width: 150px;\n        height: auto;\n        margin: 30px auto 60px;\n      }}\n      .result-body p {{\n        font-size: 15px;\n        text-align: center;\n        margin: 0 0 5px 0;\n      }}\n      .result-legal {{\n        padding: 10px;\n        font-size: 13px;\n      }}\n      .result-legal .left {{\n        float: left;\n      }}\n      .result-legal .left .logo {{\n        width: 120px;\n        display: block;\n      }}\n      .result-legal .left .logo > svg {{\n        width: 100%;\n      }}\n      .result-legal .right {{\n        text-align: right;\n      }}\n      .result-legal .right a {{\n        color: #aeaeae;\n        margin: 0 5px;\n      }}\n    </style>\n</head>\n<body>\n  <div id=\"main\">\n    <div class=\"container\">\n      <div class=\"result\">\n        <div class=\"result-container\">\n          <div class=\"result-header\">{Title}</div>\n          <div class=\"result-body\">\n{productIconHtml}            <div class=\"result-text\">\n              <p>{Message}</p>\n            </div>\n          </div>\n        </div>\n        <div class=\"result-legal\">\n          <div class=\"left\">\n{logoHtml}          </div>\n          <div class=\"right\">\n{helpLinkHtml}{licenseLinkHtml}          </div>\n        </div>\n      </div>\n    </div>\n  </div>\n</body>\n</html>";
    }
  }
}
