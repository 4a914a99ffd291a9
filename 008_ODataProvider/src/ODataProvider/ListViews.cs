/*
 * Lists the views of a SharePoint list, or a single view by id, and writes them sorted by name,
 * one row per view. Execute builds an IOptionWriterBy that reports back to this class. With viewid
 * set, it passes the id to options.Bf, calls options.i() and queues the options object itself.
 * Otherwise, when list is set, it calls options.s(), and each xR callback queues a new
 * IOptionWriterBy holding one view's values. SortByName then reorders the queue, and each entry's
 * values are copied to an output row. Any exception is logged and passed to ThrowUnlessIgnorable.
 */
using System;

namespace ODataProvider {
internal class ListViews : ConnectionCommandBase,ListViewSink {
  /// <summary>
  /// Holds IOptionWriterBy objects from either path, and Execute replaces it with the sorted copy.
  /// </summary>
  private EventQueue views = new EventQueue();
  /// <summary>
  /// Kept in a field because xR needs it to fill in the list of every view it queues.
  /// </summary>
  private string listName = "";
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    this.context = args;
    IOptionWriterBy options;
    options = new IOptionWriterBy(this);
    SharePointConnectionBuilder.WriteOptionsBy(args,options);
    if (StringHelper.IsGoogleAppEngine()) {
      StringHelper.ApplyCertificateFilter(args,null);
      options.By("UsePlatformHTTPClient=true");
    }
    // Read before the try block so that listName is set before any xR callback can run.
    listName = args.GetVariable("list");
    try {
      options.Bg(listName);
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("viewid"))) {
        options.Bf(args.GetVariable("viewid"));
        options.i();
        views.Add(options);
      }
      else if (!StringHelper.IsNullOrEmpty(args.GetVariable("list"))) {
        options.s();
      }
      SharePointConnectionBuilder.LogDiagnosticsBy(args,options);
  // Both paths pass through the sort; a single view by id comes out as a one-element queue.
  views = SortByName(views);
      for(int i=0;i < views.F();i++) {
        IOptionWriterBy view;
        // Each entry is read through the same accessors whichever path queued it, and isdefault
        // becomes "True" or "False" through concatenation.
        view = (IOptionWriterBy)views.vJ(i);
        args.SetProperty("viewid",view.O());
        args.SetProperty("name",view.T());
        args.SetProperty("list",view.P());
        args.SetProperty("fields",view.l());
        args.SetProperty("isdefault",""+view.W());
        args.SetProperty("query",view.m());
        args.SetProperty("type",view.q());
        args.PushResult();
      }
    } catch (Exception e) {
      SharePointConnectionBuilder.LogDiagnosticsByWithException(args,options,e);
      SharePointConnectionBuilder.ThrowUnlessIgnorable(e);
    }
  } // Execute
  public string GetDescription() {
    string t = "<mirorel:info description='Updates a specified view.' >"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<input "
+"name=viewid           desc='The id of the view you are retreiving if performing a GET action.'/>"
+"<input "
+"name=list             desc='The list to to retrieve views from.' required='true'/>"
+"<output name=viewid          desc='The id of the view.'/>"
+"<output name=name            desc='The name of the view.' required='true'/>"
+"<output name=list            desc='The list to add the view to.' required='true'/>"
+"<output name=fields          desc='Fields the view exposes.'/>"
+"<output name=isdefault       desc='Boolean indicating if the view is the default view.' default='false'/>"
+"<output name=query           desc='A query for the view.'/>"
+"<output name=type            desc='The type view.'/>"
+"</mirorel:info>";
    return t;
  } // GetDescription

  /// <summary>
  /// Insertion sort on lower-cased names. Each view goes before the first already-placed view whose
  /// name compares greater, so equal names keep their arrival order. Example: beta, Alpha, alpha
  /// gives Alpha, alpha, beta. A null name throws NullReferenceException from ToLower.
  /// </summary>
  private EventQueue SortByName(EventQueue source) {
    EventQueue sorted;
    EventQueue result;
    sorted = new EventQueue();
    for(int i=0;i < source.F();i++) {
      IOptionWriterBy current;
      bool inserted;
      current = (IOptionWriterBy)source.vJ(i);
      inserted = false;
      for(int j=0;j < sorted.F();j++) {
        IOptionWriterBy other;
        other = (IOptionWriterBy)sorted.vJ(j);
        if (current.T().ToLower().CompareTo(other.T().ToLower()) < 0) {
          sorted.l(current,j);
          inserted = true;
          break;
        }
      }
      if (!inserted) {
        sorted.Add(current);
      }
    }
    result = sorted;
    return result;
  }
  public void IJ(int code,string text) {
  } // OnStatusCode
  public void OnDownloadChunk(byte[] data,string url,string name,string contentType,bool[] accept) {
    try {
      // An exception from the filter rejects the certificate; accept[0] returns the decision.
      accept[0]=CertificateFilter.AcceptsCertificate(context,data,accept[0]);
    } catch (Exception) {
      accept[0]=false;
    }
  } // OnDownloadChunk
  public void OnMessage(string message) {
  } // OnMessage

  /// <summary>
  /// Each callback builds a fresh IOptionWriterBy used only as a value holder; the list comes from
  /// listName, not from the callback.
  /// </summary>
  public void xR(string viewId,string name,string fields,string query,bool isDefault) {
    IOptionWriterBy view;
    view = new IOptionWriterBy();
    view.Bf(viewId);
    view.Bk(name);
    view.Bo(fields);
    view.Bt(isDefault);
    view.Bg(listName);
    views.Add(view);
  } // AddView
} // ListViews
} // ODataProvider
