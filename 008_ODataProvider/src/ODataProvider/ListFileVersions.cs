/*
 * Lists the versions of one file in a SharePoint library, one output row per version. Execute
 * writes base options into a DocumentBatch that reports back to this class, and stops with an
 * error when StringHelper.IsGoogleAppEngine() is true. It then passes the library and file inputs
 * to batch.s and batch.ss. Next it loops i from 0 to batch.b(), copying batch.Jb(i), Ji, JY, Jc,
 * JN and JW into the comments, createby, date, size, url and version properties. The
 * IJsonFieldWriter callbacks are empty except WriteFlagged, which runs certificate checks through
 * CertificateFilter using the context stored by Execute.
 */
using System;

namespace ODataProvider {
internal class ListFileVersions : ConnectionCommandBase,IJsonFieldWriter {
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    // Set before the batch is created, because WriteFlagged reads it when a server certificate is
    // checked.
    context = args;
    DocumentBatch batch;
    batch = new DocumentBatch(this);
    SharePointConnectionBuilder.WriteBaseOptions(args,batch);
    // The platform check comes after the options are written but before library or file is passed
    // to the batch.
    if (StringHelper.IsGoogleAppEngine()) {
      throw ErrorMessages.CreateError("SharePoint Exception","This operation is not supported in the GAE platform.");
    }
    batch.s(args.GetVariable("library"));
    {
      string fileName = args.GetVariable("file");
      try {
        batch.ss(fileName);
        SharePointConnectionBuilder.LogDiagnosticsBase(args,batch);
        for(int i=0;i < batch.b();i++) {
          // Each index produces one row. The size value is turned into text by concatenating it
          // with "". Example: file a.docx at version 2.0 pushes the message "a.docx version: 2.0".
          args.SetProperty("comments",batch.Jb(i));
          args.SetProperty("createby",batch.Ji(i));
          args.SetProperty("date",batch.JY(i));
          args.SetProperty("size",""+batch.Jc(i));
          args.SetProperty("url",batch.JN(i));
          args.SetProperty("version",batch.JW(i));
          args.PushResultWithMessage(fileName+" version: "+batch.JW(i),null);
        }
      } catch (Exception e) {
        // The exception is logged before ThrowUnlessIgnorable decides, so it is recorded even when
        // swallowed, and rows pushed before the failure remain.
        SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args,batch,e);
        SharePointConnectionBuilder.ThrowUnlessIgnorable(e);
      }
    }
  } // Execute
  public string GetDescription() {
    string t = "<mirorel:info desc='Lists all the items of a list on a SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+SharePointConnectionBuilder.LibraryInputSchema
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<input "
+"name=file\t  desc='The file name for retrieving file versions.' required='true' />"
+"<output name=comments   desc='Comments included when this version of the file was checked in.' />"
+"<output name=createby   desc='The user name of the SharePoint user who modified this version of the file.' />"
+"<output name=date       desc='A string containing the date and time for this modification of the file.' />"
+"<output name=size       desc='The size for this version of the file.' />"
+"<output name=url        desc='The URL of the version.' />"
+"<output name=version    desc='A unique version Id assigned to this version of the file by SharePoint.' />"
+"</mirorel:info>";
    return t;
  }

  public void WriteOpen(int level,string text) {
  }
  public void WriteClose(int level,string text) {
  }
  public void WriteField(string first,string second,string third,string fourth,string fifth,string sixth,string seventh,bool flag) {
  }
  public void WriteQuery(string first,string second,string third,long size,string fourth,string fifth) {
  }
  public void SetIndent(int level) {
  }
  public void WriteNamed(int level,string name) {
  }
  public void WriteFlagged(byte[] data,string url,string name,string contentType,bool[] accept) {
    try {
      // An exception from the filter rejects the certificate, and accept[0] returns the final
      // decision.
      accept[0]=CertificateFilter.AcceptsCertificate(context,data,accept[0]);
    } catch (Exception) {
      accept[0]=false;
    }
  }
  public void WriteLabel(string label) {
  }
  public void WriteLevel(int level) {
  }
  public void WriteSized(int first,long size,int second,byte[] data) {
  }
} // ListFileVersions
} // ODataProvider
