// Stand-in for the rest of the login-manager web-service client of the MagoImporter library (the ERP's login
// service): the half of MicroareaLoginManager that part 016 (016_MagoImporterMagoNetLogOnManager/src) lacks -
// the backing fields of its completion events, their delegate types, and the two calls that
// MagoNetServicesManager makes, Login and LogOff, as SOAP calls to the service at Url (stubs/MagoNetServer
// answers them on this machine).
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;

namespace MagoImporter.MagoNetLogOnManager
{
	[WebServiceBinding(Name = "MicroareaLoginManagerSoap", Namespace = MicroareaLoginManager.ServiceNamespace)]
	public partial class MicroareaLoginManager
	{
		public const string ServiceNamespace = "urn:MagoNet:LoginManager";
		private GetLoggedUsersNumberCompletedEventHandler ad;
		private GetCompanyLoggedUsersNumberCompletedEventHandler ae;
		private GetLoggedUsersCompletedEventHandler af;
		private GetLoggedUsersAdvancedCompletedEventHandler ag;
		private GetTokenProcessTypeCompletedEventHandler ah;
		private GetCalNumberCompletedEventHandler ai;
		private ValidateUserCompletedEventHandler aj;
		private ChangePasswordCompletedEventHandler ak;
		private LoginCompactCompletedEventHandler al;
		private LoginCompletedEventHandler am;
		private LoginEasyLookSystemCompletedEventHandler an;
		private GetLoginInformationCompletedEventHandler ao;
		private LogOffCompletedEventHandler ap;
		private GetUserNameCompletedEventHandler aq;
		private GetUserDescriptionByIdCompletedEventHandler ar;
		private GetUserDescriptionByNameCompletedEventHandler at;
		private IsNTUserCompletedEventHandler au;
		private GetDbOwnerCompletedEventHandler av;
		private IsCompanySecuredCompletedEventHandler aw;
		private GetAuthenticationInformationsCompletedEventHandler ax;
		private GetAuthenticationNamesCompletedEventHandler ay;
		private DeleteAssociationCompletedEventHandler az;
		private DeleteUserCompletedEventHandler ba;
		private DeleteCompanyCompletedEventHandler bb;
		private GetSystemDBConnectionStringCompletedEventHandler bc;
		private GetEditionCompletedEventHandler bd;
		private GetCountryCompletedEventHandler be;
		private GetInstallationVersionCompletedEventHandler bf;

		public MicroareaLoginManager()
		{
		}

		/// <summary>
		/// Opens a session of userName in companyName; 0 and the session's token, or the service's error code.
		/// </summary>
		[SoapDocumentMethod(ServiceNamespace + "/Login", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace,
			Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public int Login(string userName, string password, string companyName, string askingProcess, string producerKey, string userType, bool overWriteLogin, out string authenticationToken)
		{
			object[] results = Invoke("Login", new object[] { userName, password, companyName, askingProcess, producerKey, userType, overWriteLogin });
			authenticationToken = (string)results[1];
			return (int)results[0];
		}

		[SoapDocumentMethod(ServiceNamespace + "/LogOff", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace,
			Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public void LogOff(string authenticationToken)
		{
			Invoke("LogOff", new object[] { authenticationToken });
		}
	}

	public delegate void GetLoggedUsersNumberCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetCompanyLoggedUsersNumberCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetLoggedUsersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetLoggedUsersAdvancedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetTokenProcessTypeCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetCalNumberCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void ValidateUserCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void ChangePasswordCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void LoginCompactCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void LoginCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void LoginEasyLookSystemCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetLoginInformationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void LogOffCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetUserNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetUserDescriptionByIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetUserDescriptionByNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void IsNTUserCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetDbOwnerCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void IsCompanySecuredCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetAuthenticationInformationsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetAuthenticationNamesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void DeleteAssociationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void DeleteUserCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void DeleteCompanyCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetSystemDBConnectionStringCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetEditionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetCountryCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
	public delegate void GetInstallationVersionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
}
