/*
 * Holds a design-time editor that opens a product web page from a property grid, and a static
 * error factory. The factory builds SharePointException instances from numeric codes and default
 * messages. It also keeps a table that LookupMessage uses to swap message text during
 * localization.
 */
using System;
using System.Resources;
using System.Runtime.InteropServices;
using System.Diagnostics;



namespace SharePointProvider {
	[ComVisible(false)]
	public class AboutLinkEditor : System.Drawing.Design.UITypeEditor {
		/// <summary>
		/// Opens the product web page.
		/// </summary>
		public object OpenAboutPage(int key, System.ComponentModel.ITypeDescriptorContext context, IServiceProvider isp, object value) {
			// If the validator throws, buildIndex stays 0 and the click code is 'A'; a buildIndex
			// of 2 would give 'C'.
			int buildIndex = 0;

			string serial = null;
			// Any exception from the validator is ignored, leaving serial null, which string
			// concatenation renders as empty.
			try {
				serial = LicenseValidator.v(key, null, ref buildIndex, ref serial, false);

			} catch(Exception) {
			}

			char clickCode = (char)('A' + buildIndex);

			// Process.Start hands the URL to the system's default handler.
			System.Diagnostics.Process.Start("http://www.provider.example/about/?prod=RSN16A" + "&code=" + clickCode + "&bld=6254" + "&nodeid=" + ProductInfo.n() + "&sno=" + serial);
			// The returned string becomes the property's edited value.
			return "CData ADO.NET Provider for SharePoint 2016 [Build 6254]";
		}

		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context) {
			// A modal editor is offered only when there is an instance to edit; otherwise the base
			// style applies.
			if(context != null && context.Instance != null) {
				return System.Drawing.Design.UITypeEditorEditStyle.Modal;
			}
			return base.GetEditStyle(context);
		}
	}

}
namespace SharePointProvider {
	internal class SharePointErrors : ErrorMessagesBase {
		/// <summary>
		/// Maps original English message text to substitute text; every entry added here maps to
		/// "TBD".
		/// </summary>
		private TypedHashtable<string, string> messages = null;

		public SharePointErrors() {
			messages = new TypedHashtable<string, string>();

			messages.Put("More restrictions were provided than the requested schema ('{0}') supports.", "TBD");
			messages.Put("The command could not be executed within the specified timeout.", "TBD");
			messages.Put("The connection is already open.", "TBD");
			messages.Put("Cannot execute a command on a closed connection.", "TBD");
			messages.Put("You must specify a connection object before executing the command.", "TBD");
			messages.Put("Cannot read a closed data reader.", "TBD");
			messages.Put("Cannot access values on result set without calling Read() at least once.", "TBD");
			messages.Put("Cannot read past the last record in the result set.", "TBD");
			messages.Put("This method or property cannot be called on Null values.", "TBD");
			messages.Put("The specified command cannot be executed when offline.", "TBD");
			messages.Put("", "TBD");
			messages.Put("A connection must be opened before it can be tested.", "TBD");
			messages.Put("Invalid attempt to call NextResult when reader is closed.", "TBD");
			messages.Put("The requested collection ({0}) is not defined.", "TBD");
			messages.Put("The provider does not support bytes type now.", "TBD");
			messages.Put("Invalid parameters.", "TBD");
		}

		/// <summary>
		/// Codes not listed here, and code 500, yield an empty default message. For example, 201
		/// gives "Cannot execute a command on a closed connection."
		/// </summary>
		private static string GetDefaultMessage(int code) {
			switch(code) {
				case 101:
				return "The command could not be executed within the specified timeout.";
				case 200:
				return "The connection is already open.";
				case 201:
				return "Cannot execute a command on a closed connection.";
				case 240:
				return "You must specify a connection object before executing the command.";
				case 300:
				return "Cannot read a closed data reader.";
				case 301:
				return "Cannot access values on result set without calling Read() at least once.";
				case 302:
				return "Cannot read past the last record in the result set.";
				case 401:
				return "This method or property cannot be called on Null values.";
				case 450:
				return "The specified command cannot be executed when offline.";
				case 500:
				return "";
				default:
				return "";
			}
		}

		/// <summary>
		/// Always uses code 500 and copies the message of the original exception, which becomes the
		/// inner exception.
		/// </summary>
		public static Exception WrapException(Exception ex) {
			Exception wrapped = new System.Data.CData.SharePoint.SharePointException(500, ex.Message, ex);
			return wrapped;
		}


		public string LookupMessage(string resourceKey, string message) {
			string result = message;

			// For any other key, or when the table has no entry for the message, the message comes
			// back unchanged.
			if(resourceKey.Equals(Localizer.V)) // only look for substitute localized string for the resource key
			{
				string localized = messages.Get(message);

				if(localized != null) {
					result = localized;
				}
			}

			return result;
		}

		//This method is used to get the Localized message based on current locale.
		public static string FormatMessage(string key, params object[] args) {
			return Localizer.u(instance, key, args);
		}

		public static System.Data.Common.DbException CreateDbException(int code, string message, params object[] args) {
			// The default text and the caller's text are joined with "--", and args are not
			// formatted into the message. args[0] becomes the inner exception only if it is an
			// Exception. For example, code 302 with "x" gives "[302] Cannot read past the last
			// record in the result set.--x".
			return CreateErrorWithInner(code, GetDefaultMessage(code) + "--" + message, args != null && args.Length > 0 ? args[0] as Exception : null);
		}

		//This method returns a Custom Exception based on the error code.
		public static System.Data.CData.SharePoint.SharePointException CreateExceptionForCode(int code) {
			// For example, code 240 produces "[240] You must specify a connection object before
			// executing the command."
			return CreateErrorWithInner(code, GetDefaultMessage(code), null);
		}

		//This method returns a Custom Exception based on the error code.
		public static System.Data.CData.SharePoint.SharePointException CreateError(int code, string msg) {
			return CreateErrorWithInner(code, msg, null);
		}

		public static System.Data.CData.SharePoint.SharePointException CreateErrorWithInner(int code, string msg, Exception e) {
			System.Data.CData.SharePoint.SharePointException exception = new System.Data.CData.SharePoint.SharePointException(code, msg, e);
			return exception;
		}

		/// <summary>
		/// Created at type initialization; FormatMessage hands it to Localizer.u.
		/// </summary>
		private static SharePointErrors instance = new SharePointErrors();
	}
}
