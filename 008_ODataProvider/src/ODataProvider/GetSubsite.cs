/*
 * Lists the subsites of a SharePoint site. Execute drives an IOptionWriterGc built with this
 * object, so the writer's callbacks land on this class's IJsonBulkWriter methods. It writes the
 * connection options, adds UsePlatformHTTPClient=true when StringHelper.IsGoogleAppEngine() is
 * true, then calls options.W(). Each title and URL pair handed to WriteBulkPair becomes one output
 * row. A CompileException raised while pushing a row is kept in pendingError and thrown after W
 * has returned. The other callbacks do nothing except WriteBulkFlagged, which runs the certificate
 * check.
 */
using System;

namespace ODataProvider {
internal class GetSubsite : ConnectionCommandBase,IJsonBulkWriter {
  /// <summary>
  /// Holds only the most recent failure from WriteBulkPair; a later one overwrites an earlier one.
  /// </summary>
  private CompileException pendingError = null;
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    this.context = args;
    IOptionWriterGc options;
    options = new IOptionWriterGc(this);
#pragma warning disable 0618
    SharePointConnectionBuilder.WriteOptionsGc(args, options);
#pragma warning restore 0618
    if (StringHelper.IsGoogleAppEngine()) {
      StringHelper.ApplyCertificateFilter(args,null);
      options.Gc("UsePlatformHTTPClient=true");
    }
    // Diagnostics are logged on both paths. Any exception from W is wrapped in ClientException, so
    // pendingError is reached only after W succeeds.
    try {
      options.W();
      SharePointConnectionBuilder.LogDiagnosticsGc(args,options);
    } catch (Exception e) {
      SharePointConnectionBuilder.LogDiagnosticsGcWithException(args,options,e);
      throw new ClientException(e);
    }
    if (pendingError != null) {
      throw pendingError;
    }
  } // Execute
  public string GetDescription() {
    string t = "<mirorel:info description='retrive subsite.' >"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<output name=title    desc='The title of the site to be saved.' req='true'/>"
+"<output name=url      desc='The url of the site to be saved.' req='true'/></mirorel:info>";
    return t;
  }
  public void WriteRowBulk(string first,string second,string third,bool flag,string fourth) {
  }
  public void WriteRowSet(string first,string second,string third,string fourth,string fifth) {
  }
  public void WriteRowCounted(string first,string second,string third,string fourth,int count) {
  }
  public void WriteBulk(string name,int first,int second,string third,string fourth,string fifth,string sixth,int count,string seventh) {
  }
  public void WriteNumberedBulk(int number,string text) {
  }
  public void WriteBulkFlagged(byte[] data,string url,string name,string contentType,bool[] accept) {
    try {
      // accept[0] carries the incoming decision in and the final decision out. An exception from
      // the filter rejects the certificate.
      accept[0]=CertificateFilter.AcceptsCertificate(this.context,data,accept[0]);
    } catch (Exception) {
      accept[0]=false;
    }
  }
  public void WriteBulkLabel(string label) {
  }
  public void WriteBulkPair(string title, string url) {
    try {
      // The rows use the names Title and Url, and each pair is pushed as soon as it arrives.
      this.context.SetProperty("Title",title);
      this.context.SetProperty("Url",url);
      this.context.PushResult();
    } catch (CompileException e) {
      this.pendingError = e;
    }
  }
  public void WriteBulkQuad(string first, string second, string third, string fourth) {
  }
} // GetSubsite
} // ODataProvider
