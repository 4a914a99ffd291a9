/*
 * Lists the templates of a SharePoint site, one output row per template. Execute writes options
 * into an IOptionWriterGc that reports back to this class, then calls options.G(). Each
 * WriteBulkQuad callback queues a TemplateInfo built from its second and fourth arguments. After G
 * returns and diagnostics are logged, WriteTemplate turns each queued template into a row, in
 * arrival order. A BatchException from G is logged and rethrown wrapped in ClientException, so no
 * rows are written when it fails.
 */
using System;

namespace ODataProvider {
internal class ListTemplates : ConnectionCommandBase,IJsonBulkWriter {
  /// <summary>
  /// Kept in a field, though only Execute uses it.
  /// </summary>
  private IOptionWriterGc options;
  private EventQueue templates = new EventQueue();
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    context = args;
    options = new IOptionWriterGc(this);
#pragma warning disable 0618
    SharePointConnectionBuilder.WriteOptionsGc(args, options);
#pragma warning restore 0618
    if (StringHelper.IsGoogleAppEngine()) {
      StringHelper.ApplyCertificateFilter(args,null);
      options.Gc("UsePlatformHTTPClient=true");
    }
    // Cleared before each run so that templates queued by an earlier Execute on this instance are
    // not written twice.
    templates.Clear();
    try {
      // Only BatchException is caught and logged here; any other exception propagates without the
      // diagnostics call.
      options.G();
    } catch (BatchException e) {
      SharePointConnectionBuilder.LogDiagnosticsGcWithException(args,options,e);
      throw new ClientException(e);
    }
    SharePointConnectionBuilder.LogDiagnosticsGc(args,options);
    for(int i=0;i < templates.F();i++) WriteTemplate((TemplateInfo)templates.vS(i));
  } // Execute
  public string GetDescription() {
    string t;
    t = "<mirorel:info desc='Lists all the templates on a SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<output name=template \t    desc='The name of the template.' />"
+"<output name=description    desc='The description of the template.' />"
+"</mirorel:info>";
    return t;
  } // GetDescription

  public void WriteNumberedBulk(int number,string text) {
  } // WriteNumberedBulk
  public void WriteBulkFlagged(byte[] data,string url,string name,string contentType,bool[] accept) {
    try {
      // An exception from the filter rejects the certificate; accept[0] returns the decision.
      accept[0]=CertificateFilter.AcceptsCertificate(context,data,accept[0]);
    } catch (Exception) {
      accept[0]=false;
    }
  } // WriteBulkFlagged
  public void WriteBulkLabel(string label) {
  } // WriteBulkLabel

  public void WriteRowBulk(string first,string second,string third,bool flag,string fourth) {
  }
  public void WriteRowSet(string first,string second,string third,string fourth,string fifth) {
  }
  public void WriteRowCounted(string first,string second,string third,string fourth,int count) {
  }
  public void WriteBulk(string name,int first,int second,string third,string fourth,string fifth,string sixth,int count,string seventh) {
  }
  public void WriteBulkPair(string title, string url) {
  }
  /// <summary>
  /// Only the second and fourth arguments are used, and they are stored as given, null included.
  /// </summary>
  public void WriteBulkQuad(string first, string name, string third, string description) {
    TemplateInfo template = new TemplateInfo(name, description);
    templates.Add(template);
  } // WriteBulkQuad

  private void WriteTemplate(TemplateInfo template) {
    // The queue holds only objects built by WriteBulkQuad, which are never null, so this return
    // does not skip any of them.
    if (template == null) {
      return;
    }
    context.SetProperty("template",template.name);
    context.SetProperty("description",template.description);
    // The row is finished with PushResultWithMessage, keyed by the template name, rather than with PushResult.
    context.PushResultWithMessage(template.name,template.description);
  } // WriteTemplate

} // ListTemplates

/// <summary>
/// A plain holder; the parameterless constructor leaves both fields null.
/// </summary>
internal sealed class TemplateInfo {
  internal TemplateInfo() {}
  internal TemplateInfo(string name, string description) {
    this.name = name;
    this.description = description;
  }

  public string name;
  public string description;
} // TemplateInfo
} // ODataProvider
