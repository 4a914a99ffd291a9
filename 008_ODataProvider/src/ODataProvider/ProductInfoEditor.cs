/*
 * Provides a design-time editor entry that shows product information. EditValue fetches serial
 * details, ignoring any failure, then opens a browser page whose query holds a letter code, node
 * id and serial, and returns a fixed description string. GetEditStyle asks for a modal editor when
 * a component instance is present.
 */
using System.ComponentModel;
using Microsoft.Win32;
using System.Data.Common;
using System;
using System.Drawing.Design;

namespace ODataProvider
{
    using System.Data.CData.SharePoint;

    [System.Runtime.InteropServices.ComVisible(false)]
    public class ProductInfoEditor : System.Drawing.Design.UITypeEditor
    {
        public object EditValue(int mode, System.ComponentModel.ITypeDescriptorContext context, System.IServiceProvider provider, object value)
        {
            int retry = 0;
            String customBuf = null;

            try
            {

                customBuf = LicenseValidator.GetSerialInfo(mode, null, ref retry, ref customBuf, false);
            }
            catch (System.Exception ignored)
            {
            }

            // Turns the retry count from GetSerialInfo into a letter: 0 gives 'A' and 2 gives 'C'.
            char colid = (char)(65 + retry);

            String url = "http://www.cdata.example/about/?prod=RSN19A";
            System.Diagnostics.Process.Start(url + "&code=" + colid + "&bld=7285&nodeid=" + LicenseBase.GetNodeId() + "&sno=" + customBuf);

            object ret = "CData ADO.NET Provider for SharePoint 2019 [Build 7285]";
            return ret;
        }

        /// <summary>
        /// Returns Modal only when there is a context and an instance to edit; otherwise the base
        /// style applies.
        /// </summary>
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            UITypeEditorEditStyle fedt;
            if (context != null && context.Instance != null)
            {
                fedt = UITypeEditorEditStyle.Modal;
            }
            else
            {
                fedt = base.GetEditStyle(context);
            }
            return fedt;
        }
    }
}
