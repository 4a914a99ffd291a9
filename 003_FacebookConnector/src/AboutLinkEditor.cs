/*
 * Design-time type editor whose ShowAboutPage looks up a serial and a numeric code through
 * LicenseKeyStore.P, turns the code into a letter, and appends both with NodeIdentity.A() to a web
 * address that it opens with the default handler. It then returns a fixed caption string.
 * GetEditStyle asks for a modal editor only when the context carries an instance.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Windows.Forms.Design;
using FacebookConnector;


namespace FacebookConnector
{
	[ComVisible(false)]
	public class AboutLinkEditor : System.Drawing.Design.UITypeEditor
	{
		
		public object ShowAboutPage(int productId, ITypeDescriptorContext context, System.IServiceProvider provider, object value)
		{
			int code = 0;
			string serial = null;
			try
			{
				// code and serial are both passed by reference. If P throws, the exception is
				// swallowed and the page still opens with whatever values they hold.
				serial = LicenseKeyStore.P(productId, null, ref code, ref serial, false);
			}
			catch (System.Exception)
			{
				
			}
			// Maps the code onto a capital letter: 0 gives 'A' and 2 gives 'C'.
			char codeLetter = ((char) (65 + code));
			string url = "http://www.provider.example/about/?prod=RBN19A";
			object result;
			url = url + "&code=" + codeLetter + "&bld=7285&nodeid=" + NodeIdentity.A() + "&sno=" + serial;
			System.Diagnostics.Process.Start(url);
			result = "CData ADO.NET Provider for Facebook 2019 [Build 7285]";
			return result;
		}
		
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			UITypeEditorEditStyle style;
			bool noInstance = context == null || context.Instance == null;
			if (!noInstance)
			{
				style = System.Drawing.Design.UITypeEditorEditStyle.Modal;
				return style;
			}
			style = base.GetEditStyle(context);
			return style;
        }
    }
}
