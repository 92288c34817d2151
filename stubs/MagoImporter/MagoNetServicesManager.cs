// Stand-in for the document services wrapper of the MagoImporter library (MagoImporter.MagoServices), which part 020
// posts its XML documents through: Initialize logs in to the ERP's login service through part 016's
// MicroareaLoginManager, InsertDocument sends the file at DocumentPath to the ERP's document service with the
// session's token, LogOff closes the session. Both services are SOAP services of the ERP installation
// InstallationPath at http://ServerName:ServerPort/ (stubs/MagoNetServer stands in for them on this machine).
using System;
using System.IO;
using System.Text;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using MagoImporter.MagoNetLogOnManager;

namespace MagoImporter.MagoServices
{
	public class MagoNetServicesManager
	{
		private string authenticationToken;

		public string Company { get; set; }
		public string Document { get; set; }
		public string InstallationPath { get; set; }
		public string Library { get; set; }
		public string MagoApplication { get; set; }
		public string Module { get; set; }
		public string ProducerKey { get; set; }
		public string Profile { get; set; }
		public string ServerName { get; set; }
		public string ServerPort { get; set; }
		public string UserName { get; set; }
		public string UserPassword { get; set; }
		public string UserType { get; set; }
		public string DocumentPath { get; set; }

		private string ServiceUrl(string service)
		{
			return "http://" + ServerName + ":" + ServerPort + "/" + InstallationPath + "/" + service + ".asmx";
		}

		/// <summary>
		/// Opens the session the documents are posted in; throws when the login service refuses it.
		/// </summary>
		public void Initialize()
		{
			MicroareaLoginManager login = new MicroareaLoginManager { Url = ServiceUrl("LoginManager") };
			string token;
			int result = login.Login(UserName, UserPassword, Company, MagoApplication, ProducerKey, UserType, true, out token);
			if (result != 0)
				throw new InvalidOperationException("Login of " + UserName + " to " + Company + " refused (" + result + ")");
			authenticationToken = token;
		}

		/// <summary>
		/// Posts the XML document at DocumentPath; "" when the ERP took it, else its message.
		/// </summary>
		public string InsertDocument()
		{
			if (authenticationToken == null)
				return "Not logged in";
			DocumentServices services = new DocumentServices { Url = ServiceUrl("DocumentServices") };
			string documentNamespace = string.Join(".", new[] { "Document", MagoApplication, Module, Library, Document });
			return services.SetData(authenticationToken, documentNamespace, Profile, File.ReadAllText(DocumentPath, Encoding.UTF8)) ?? "";
		}

		public void LogOff()
		{
			if (authenticationToken == null)
				return;
			string token = authenticationToken;
			authenticationToken = null;
			new MicroareaLoginManager { Url = ServiceUrl("LoginManager") }.LogOff(token);
		}

		[WebServiceBinding(Name = "DocumentServicesSoap", Namespace = DocumentServices.ServiceNamespace)]
		internal class DocumentServices : SoapHttpClientProtocol
		{
			public const string ServiceNamespace = "urn:MagoNet:DocumentServices";

			[SoapDocumentMethod(ServiceNamespace + "/SetData", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace,
				Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
			public string SetData(string authenticationToken, string documentNamespace, string profile, string xmlData)
			{
				return (string)Invoke("SetData", new object[] { authenticationToken, documentNamespace, profile, xmlData })[0];
			}
		}
	}
}
