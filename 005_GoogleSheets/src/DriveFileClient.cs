/*
 * Wraps the Google Drive v3 REST endpoints so that files, folders, team drives and permissions can
 * be listed, created, changed, downloaded, exported and uploaded, with optional symmetric
 * encryption of file content. Every public operation fills the requestParams list, may write a
 * JSON body with requestWriter, and goes through SendRequest, SendText, SendBytes or SendData.
 * From there BuildUrl and MergeQueryFilters form the URL, ExecuteRequest runs it, and
 * ParseResponse loads the reply into responseReader. The Read* and Parse* helpers then walk the
 * reply by path and fill resourceItems, listedFiles, permissionItems or teamDriveItems, raising
 * listener events for each item. Request state is cleared after each call unless batchActive is
 * set, and upload or download resumption is carried across calls in startByte.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace GoogleSheets {
  /// <summary>
  /// <para>Provides the ability to manage files, folders, and permissions hosted on Google Sheets as if they
  /// were items on a local file system.</para>
  /// </summary>
  internal sealed class DriveFileClient : DriveClientBase, IDriveEventListener, IDriveTransferObserver {

    /// <summary>
    /// Byte limit handed to the transfer layer only while DownloadContent runs; ApplyTransferLimit
    /// sets it back to 0 afterwards, and ResolveSetting reads and writes it as
    /// TransferredDataLimit.
    /// </summary>
    private long transferredDataLimit;

    private int encryptionAlgorithm;

    /// <summary>
    /// Size in bytes of each piece sent by UploadInChunks. ClearState sets it to 10485760, which is
    /// 10 × 1024 × 1024, and the FragmentSize setting can change it.
    /// </summary>
    private int fragmentSize;

    private bool includeFolderProperties;

    private bool includeTeamDriveItems;

    /// <summary>
    /// Chooses the listing filter in ListResources: 1 adds a q clause that leaves folders out, 2
    /// adds one that keeps only folders, and 0 adds no clause. SetListResourcesMode rejects any
    /// other value.
    /// </summary>
    private int listResourcesMode;

    /// <summary>
    /// Picks the corpora value through GetCorpora. Values 2 and 3 are refused by ListResources
    /// unless includeTeamDriveItems is true, and 2 also needs a team drive id.
    /// </summary>
    private int listResourcesScope;

    private int maxPermissionResults;

    /// <summary>
    /// Page size for ListResources. The value -1 means pageSize is left out of the request, so the
    /// server picks the page size.
    /// </summary>
    private int maxResults;

    private int maxTeamDriveResults;

    /// <summary>
    /// When false, CheckOverwrite throws error 610 before a download or export if the local file
    /// already exists.
    /// </summary>
    private bool overwrite;

    /// <summary>
    /// Set by ListResources from /json/incompleteSearch and reported through the read-only
    /// SearchIncomplete setting.
    /// </summary>
    private bool searchIncomplete;

    /// <summary>
    /// Byte offset shared by the download and upload paths. Above zero it makes DownloadContent
    /// send a Range header and makes UploadInChunks seek and resume. After a chunked upload it ends
    /// at the total length and is then reset to 0, and ReadResumeOffset advances it after each
    /// partial chunk.
    /// </summary>
    private long startByte;

    private bool transferOwnership;

    private bool useDomainAdminAccess;

    // Private Fields:
    private ItemList reservedItems = new ItemList();
    /// <summary>
    /// Holds the results of FilterByParentIds, through ListResources(true). It is kept apart from
    /// resourceItems so that a filtered listing does not replace the main list.
    /// </summary>
    private ItemList listedFiles = new ItemList();
    private ItemList permissionItems = new ItemList();
    /// <summary>
    /// Extra parameters added with AddFilter. MergeQueryFilters joins them into requestParams just
    /// before each URL is built, combining any q entries with AND.
    /// </summary>
    private ItemList queryFilters = new ItemList();
    /// <summary>
    /// Main file list. ListFiles and ListFilesByParents fill it; CreateFolder and CreateFile read
    /// their metadata from its first entry, and RemoveResource, FindResource and LoadResource look
    /// items up in it by id.
    /// </summary>
    private ItemList resourceItems = new ItemList();
    private ItemList teamDriveItems = new ItemList();

    /// <summary>
    /// Query parameters for the request now being built. SetParam adds entries, and BuildUrl reads
    /// them into the URL. ClearRequestState empties the list after each request unless a batch is
    /// active.
    /// </summary>
    private ItemList requestParams = new ItemList();

    private StringHolder reservedTextA = new StringHolder();
    private StringHolder filesPageToken = new StringHolder();
    private StringHolder downloadTempFile = new StringHolder();
    private StringHolder encryptionIv = new StringHolder();
    private StringHolder encryptionKey = new StringHolder();
    private StringHolder encryptionPassword = new StringHolder();
    private StringHolder docsExportFormat = new StringHolder();
    private StringHolder drawingsExportFormat = new StringHolder();
    private StringHolder sheetsExportFormat = new StringHolder();
    private StringHolder slidesExportFormat = new StringHolder();
    private LocalFilePathHolder localFilePath = new LocalFilePathHolder();
    private StringHolder reservedTextB = new StringHolder();
    private StringHolder permissionsPageToken = new StringHolder();
    private StringHolder rawRequest = new StringHolder();
    private StringHolder rawResponse = new StringHolder();
    private ByteBuffer contentBytes = new ByteBuffer();
    private StringHolder folderPageToken = new StringHolder();
    /// <summary>
    /// Address of the resumable upload session, taken by StartResumableSession from the Location
    /// entry of the reply. UploadChunk and UploadWhole send content to it as an absolute URL.
    /// </summary>
    private StringHolder uploadSessionUrl = new StringHolder();
    private StringHolder teamDriveId = new StringHolder();
    private StringHolder teamDrivesPageToken = new StringHolder();
    private StringHolder tempPath = new StringHolder();
    /// <summary>
    /// Set only when the first constructor argument implements IDriveEventListener; every On*
    /// method forwards to it and does nothing while it is null.
    /// </summary>
    private IDriveEventListener listener = null;
    private IStream downloadStream = null;
    private IStream uploadStream = null;

    private StringHolder hostName = new StringHolder();

    /// <summary>
    /// Builds JSON request bodies. ResetRequestWriter must run before each body is started so that
    /// no earlier body text is left in the buffer.
    /// </summary>
    private StructuredWriter requestWriter;

    /// <summary>
    /// Holds the parsed JSON of the last reply. The X* accessors, PathExists and ChildExists all
    /// query whatever this reader last processed, so reading a value depends on the path set just
    /// before it.
    /// </summary>
    private StructuredWriter responseReader;

    /// <summary>
    /// True while one public call makes several HTTP requests, for example ApplyPermissions or
    /// UploadResource. SendData then adds to the raw logs with BEGIN/END markers instead of
    /// clearing them before each request.
    /// </summary>
    private bool multiRequest;

    private StringHolder reservedTextC = new StringHolder();

    /// <summary>
    /// Chunk counters that UploadInChunks passes to OnChunkProgress; both go back to zero once the
    /// upload finishes.
    /// </summary>
    private int totalChunks;

    private int currentChunk;

    /// <summary>
    /// When true, BuildUrl uses the given path as the whole URL rather than prefixing hostName; the
    /// upload methods set it while they send to the session URL.
    /// </summary>
    private bool absoluteUrl;

    /// <summary>
    /// When true, BuildUrl leaves every q parameter out of the URL; ListFilesByParents sets it so
    /// that filters do not reach its per-id metadata requests.
    /// </summary>
    private bool omitQuery;

    /// <summary>
    /// While true, ClearRequestState does nothing, so parameters set once stay in place across the
    /// several requests of ListFilesByParents.
    /// </summary>
    private bool batchActive;

    // The first parameter receives the events when it implements the listener interface.
    public DriveFileClient(object aa, object ab) : base(aa, ab) {
      // The same two arguments are handed to the base class and to both StructuredWriter
      // instances, and the listener is captured before ClearState runs.
      bool ad = !(aa is IDriveEventListener);
      if (!ad) {
        listener = (IDriveEventListener)aa;
      }
      requestWriter = new StructuredWriter(aa, ab);
      responseReader = new StructuredWriter(aa, ab);
      // Any exception from the first ClearState is swallowed, so construction never fails here and
      // the fields keep whatever values ClearState reached before the throw.
      try {
        this.ClearState();
      } catch (System.Exception) {
      }

    }

    // Clears all property values.
    private void ClearState() {
      multiRequest = false;
      transferredDataLimit = 0;
      encryptionAlgorithm = 0;
      // 10485760 bytes per chunk by default; see UploadInChunks for how this splits the upload
      // length.
      fragmentSize = 10485760;
      totalChunks = 0;
      currentChunk = 0;
      absoluteUrl = false;
      omitQuery = false;
      this.includeFolderProperties = false;
      includeTeamDriveItems = false;
      listResourcesMode = 0;
      listResourcesScope = 0;
      // -1 for the three page-size limits means no pageSize parameter is sent.
      maxPermissionResults = -1;
      maxResults = -1;
      maxTeamDriveResults = -1;
      overwrite = false;
      searchIncomplete = false;
      batchActive = false;
      startByte = 0;
      transferOwnership = false;
      this.useDomainAdminAccess = false;
      // Non-public field reset here along with the others; SetUploadResumable is the only other
      // place in this class that writes it.
      uploadResumable = false;

      this.ResetRequestWriter();
      this.ResetResponseReader();
      EX("application/json");
      reservedItems.Clear();
      listedFiles.Clear();
      reservedTextA.p();
      filesPageToken.p();
      downloadTempFile.p();
      encryptionIv.p();
      encryptionKey.p();
      encryptionPassword.p();
      this.docsExportFormat.K("docx");
      this.drawingsExportFormat.K("png");
      sheetsExportFormat.K("xlsx");
      slidesExportFormat.K("pptx");
      hostName.K("https://www.googleapis.com");
      localFilePath.K();
      reservedTextB.p();
      requestParams.Clear();
      permissionItems.Clear();
      permissionsPageToken.p();
      queryFilters.Clear();
      resourceItems.Clear();
      contentBytes.g();
      folderPageToken.p();
      uploadSessionUrl.p();
      teamDriveId.p();
      teamDriveItems.Clear();
      teamDrivesPageToken.p();
      reservedTextC.p();
      tempPath.p();
      U.p("utf-8");
      U.q("utf-8");
      uploadStream = null;
      downloadStream = null;


      // Last step of the reset, after all holders and lists have been cleared.
      KN(true);

    }

    // Public methods and properties

    // Returns the page token used when listing files by parent folder.
    public string GetFilesPageToken() {
      string aa = filesPageToken.W();
      return aa;
    }

    public void SetFilesPageToken(string aa) {
      filesPageToken.K(aa);
    }

    public ItemList GetListedFiles() {
      return listedFiles;
    }

    public int GetEncryptionAlgorithm() {
      return encryptionAlgorithm;
    }

    public void SetEncryptionAlgorithm(int aa) {
      encryptionAlgorithm = aa;
    }

    public string GetEncryptionIv() {
      string aa = encryptionIv.W();
      return aa;
    }

    public void SetEncryptionIv(string aa) {
      encryptionIv.K(aa);
    }

    public string GetEncryptionKey() {
      string aa = encryptionKey.W();
      return aa;
    }

    public void SetEncryptionKey(string aa) {
      encryptionKey.K(aa);
    }

    public string GetEncryptionPassword() {
      string aa = encryptionPassword.W();
      return aa;
    }

    public int GetListResourcesMode() {
      return listResourcesMode;
    }

    public void SetListResourcesMode(int aa) {
      // Accepts only 0, 1 or 2; for example, 3 or -1 throws ComponentException 202 and the old
      // value stays.
      bool ab = aa >= 0 && !(aa > 2);
      if (!ab) {
        throw new ComponentException(202, "ListResourcesMode must be set to 0, 1, or 2.");
      }
      listResourcesMode = aa;
    }

    public string GetLocalFilePath() {
      string aa = localFilePath.C();
      return aa;
    }

    public void SetLocalFilePath(string aa) {
      localFilePath.O(aa);
      // Keeps the file path and the streams apart: a non-empty path clears both streams, and
      // SetUploadStream and SetDownloadStream in turn clear the path when given a stream.
      bool ab = localFilePath.u() == 0;
      if (!ab) {
        SetUploadStream(null);
        this.SetDownloadStream(null);
      }
    }

    public string GetLocalFileName() {
      string aa = localFilePath.C();
      return aa;
    }

    protected internal void OnLocalFileChanged(LocalFilePathHolder aa) {
    }

    public int GetMaxPermissionResults() {
      return maxPermissionResults;
    }

    public void SetMaxPermissionResults(int aa) {
      // Accepted values are -1 or 1 through 100. For example, 0 and 101 both throw error 202,
      // while 100 is stored.
      bool ab = (aa == -1 || aa >= 1) && !(aa > 100);
      if (!ab) {
        throw new ComponentException(202, "Valid values for MaxPermissionResults are -1 and 1-100 (inclusive).");
      }
      maxPermissionResults = aa;
    }

    public int GetMaxResults() {
      return maxResults;
    }

    public void SetMaxResults(int aa) {
      // Same rule as MaxPermissionResults, but the upper bound is 1000.
      bool ab = (aa == -1 || aa >= 1) && !(aa > 1000);
      if (!ab) {
        throw new ComponentException(202, "Valid values for MaxResults are -1 and 1-1000 (inclusive).");
      }
      maxResults = aa;
    }

    public int GetMaxTeamDriveResults() {
      return maxTeamDriveResults;
    }

    public void SetMaxTeamDriveResults(int aa) {
      // Same rule and bounds as MaxPermissionResults: -1 or 1 through 100.
      bool ab = (aa == -1 || aa >= 1) && !(aa > 100);
      if (!ab) {
        throw new ComponentException(202, "Valid values for MaxTeamDriveResults are -1 and 1-100 (inclusive).");
      }
      maxTeamDriveResults = aa;
    }

    public void SetOverwrite(bool aa) {
      overwrite = aa;
    }

    public string GetPermissionsPageToken() {
      string aa = permissionsPageToken.W();
      return aa;
    }

    public void SetPermissionsPageToken(string aa) {
      permissionsPageToken.K(aa);
    }

    public ItemList GetPermissionItems() {
      return permissionItems;
    }

    public ItemList GetQueryFilters() {
      return queryFilters;
    }

    public byte[] GetContentBytes() {
      byte[] aa = contentBytes.W();
      return aa;
    }

    public void SetContentBytes(byte[] aa) {
      contentBytes.R(aa);
    }

    public string GetFolderPageToken() {
      string aa = folderPageToken.W();
      return aa;
    }

    public void SetFolderPageToken(string aa) {
      folderPageToken.K(aa);
    }

    public ItemList GetResourceItems() {
      return resourceItems;
    }

    public string GetTeamDrivesPageToken() {
      string aa = teamDrivesPageToken.W();
      return aa;
    }

    public void SetTeamDrivesPageToken(string aa) {
      teamDrivesPageToken.K(aa);
    }

    public ItemList GetTeamDriveItems() {
      return teamDriveItems;
    }

    public string GetTempPath() {
      string aa = tempPath.W();
      return aa;
    }

    public void SetTempPath(string aa) {
      tempPath.K(aa);
    }
    /// <summary>
    /// Chooses between UploadInChunks (true) and UploadWhole (false) in UploadResource. When true,
    /// StartResumableSession also sends X-Upload-Content-Length, and a positive startByte reuses
    /// the existing session instead of starting a new one.
    /// </summary>
    private bool uploadResumable = false;

    // Chooses whether uploads announce their length and may be resumed.
    public void SetUploadResumable(bool aa) {
      uploadResumable = aa;
    }

    public string GetXPath() {
      // The X* accessors below only expose responseReader, so their values describe the last
      // parsed reply and the path most recently set with SetXPath.
      string aa = responseReader.GetNodeName();
      return aa;
    }

    public void SetXPath(string aa) {
      responseReader.SetEngineText(aa);
    }

    public string GetXElement() {
      string aa = responseReader.GetCurrentText();
      return aa;
    }

    public string GetXParent() {
      string aa = responseReader.GetLastString();
      return aa;
    }

    public string GetXSubTree() {
      string aa = responseReader.GetEngineValue();
      return aa;
    }

    public string GetXText() {
      string aa = responseReader.GetErrorText();
      return aa;
    }

    public ItemList GetXChildren() {
      ItemList aa = responseReader.GetParseResult();
      return aa;
    }

    public override void ResetTransfer() {
      base.ResetTransfer();
      // Runs the base reset, sets the transfer limit back to zero, and then restores every field
      // of this class to its ClearState default.
      this.tk(0);
      this.ClearState();
    }

    protected internal override string ResolveSetting(RequestArguments aa) {
      int ab;
      StringHolder ac;
      int ad;
      JsonNode ae;
      // Resolves a setting by its name through a long chain of name tests. Each named branch
      // either returns the current value as text or stores a new value taken from the argument,
      // depending on a second test of the argument. A branch that stores a value reaches the final
      // return of an empty string. Names that match no branch go to base.ResolveSetting.
      bool ag = !aa.p("CanCreateTeamDrives") || !aa.O();
      if (!ag) {
        // CanCreateTeamDrives is read-only and makes a live request to the about endpoint each
        // time it is read.
        return "" + QueryCanCreateTeamDrives();
      }
      ag = !aa.p("DocsExportFormat");
      if (!ag) {
        ag = !aa.O();
        if (!ag) {
          return docsExportFormat.W();
        }
        docsExportFormat.K(aa.I());
      }
      else {
        ag = !aa.p("DownloadTempFile");
        if (!ag) {
          ag = !aa.O();
          if (!ag) {
            return downloadTempFile.W();
          }
          downloadTempFile.K(aa.I());
        }
        else {
          ag = !aa.p("DrawingsExportFormat");
          if (!ag) {
            ag = !aa.O();
            if (!ag) {
              return drawingsExportFormat.W();
            }
            drawingsExportFormat.K(aa.I());
          }
          else {
            ag = !aa.p("EncryptionIV");
            if (!ag) {
              ag = !aa.O();
              if (!ag) {
                return this.GetEncryptionIv();
              }
              SetEncryptionIv(aa.I());
            }
            else {
              ag = !aa.p("EncryptionKey");
              if (!ag) {
                ag = !aa.O();
                if (!ag) {
                  return this.GetEncryptionKey();
                }
                SetEncryptionKey(aa.I());
              }
              else {
                ag = !aa.p("FragmentSize");
                if (!ag) {
                  ag = !aa.O();
                  if (!ag) {
                    return "" + fragmentSize;
                  }
                  fragmentSize = aa.C();
                }
                else {
                  ag = !aa.p("HostName");
                  if (!ag) {
                    ag = !aa.O();
                    if (!ag) {
                      return hostName.W();
                    }
                    hostName.K(aa.I());
                  }
                  else {
                    // IconLink and NormalizedFileName take an index into resourceItems; any index
                    // below 0 or at or past the count throws error 629.
                    ag = !aa.p("IconLink") || !aa.O();
                    if (!ag) {
                      ab = aa.K();
                      ag = ab >= 0 && ab < resourceItems.g();
                      if (!ag) {
                        throw new ComponentException(629, "Invalid index.");
                      }
                      return ((FileResource)(resourceItems.p(ab))).C();
                    }
                    ag = !aa.p("IncludeFolderProperties");
                    if (!ag) {
                      ag = !aa.O();
                      if (!ag) {
                        return "" + this.includeFolderProperties;
                      }
                      this.includeFolderProperties = aa.L();
                    }
                    else {
                      // Interrupt has no read form; it only calls base.rx() and then falls through
                      // to the empty-string return.
                      ag = !aa.p("Interrupt");
                      if (!ag) {
                        ag = !aa.O();
                        if (!ag) {
                          base.rx();
                        }
                      }
                      else {
                        ag = !aa.p("ListResourcesMode");
                        if (!ag) {
                          ag = !aa.O();
                          if (!ag) {
                            return "" + this.GetListResourcesMode();
                          }
                          this.SetListResourcesMode(aa.C());
                        }
                        else {
                          ag = !aa.p("MaxPermissionResults");
                          if (!ag) {
                            ag = !aa.O();
                            if (!ag) {
                              return "" + GetMaxPermissionResults();
                            }
                            this.SetMaxPermissionResults(aa.C());
                          }
                          else {
                            ag = !aa.p("MaxResults");
                            if (!ag) {
                              ag = !aa.O();
                              if (!ag) {
                                return "" + this.GetMaxResults();
                              }
                              SetMaxResults(aa.C());
                            }
                            else {
                              ag = !aa.p("MaxTeamDriveResults");
                              if (!ag) {
                                ag = !aa.O();
                                if (!ag) {
                                  return "" + GetMaxTeamDriveResults();
                                }
                                this.SetMaxTeamDriveResults(aa.C());
                              }
                              else {
                                ag = !aa.p("NormalizedFileName") || !aa.O();
                                if (!ag) {
                                  ab = aa.K();
                                  ag = ab >= 0 && ab < resourceItems.g();
                                  if (!ag) {
                                    throw new ComponentException(629, "Invalid index.");
                                  }
                                  ac = new StringHolder();
                                  GetNormalizedFileName(((FileResource)(resourceItems.p(ab))), ac);
                                  return ac.W();
                                }
                                // RawRequest and RawResponse throw error 631 unless lX() is true;
                                // the logs themselves are filled by AppendRawLog after each
                                // request.
                                ag = !aa.p("RawRequest");
                                if (!ag) {
                                  ag = lX();
                                  if (!ag) {
                                    throw new ComponentException(631, "You must set TransferredRequest to On first.");
                                  }
                                  ag = !aa.O();
                                  if (!ag) {
                                    return rawRequest.W();
                                  }
                                }
                                else {
                                  ag = !aa.p("RawResponse");
                                  if (!ag) {
                                    ag = lX();
                                    if (!ag) {
                                      throw new ComponentException(631, "You must set TransferredRequest to On first.");
                                    }
                                    ag = !aa.O();
                                    if (!ag) {
                                      return rawResponse.W();
                                    }
                                  }
                                  else {
                                    // SearchIncomplete can only be read; any other form of the
                                    // request skips this branch and goes on to the next names.
                                    ag = !aa.p("SearchIncomplete") || !aa.O();
                                    if (!ag) {
                                      return "" + searchIncomplete;
                                    }
                                    ag = !aa.p("SheetsExportFormat");
                                    if (!ag) {
                                      ag = !aa.O();
                                      if (!ag) {
                                        return sheetsExportFormat.W();
                                      }
                                      sheetsExportFormat.K(aa.I());
                                    }
                                    else {
                                      ag = !aa.p("SlidesExportFormat");
                                      if (!ag) {
                                        ag = !aa.O();
                                        if (!ag) {
                                          return slidesExportFormat.W();
                                        }
                                        slidesExportFormat.K(aa.I());
                                      }
                                      else {
                                        ag = !aa.p("TempPath");
                                        if (!ag) {
                                          ag = !aa.O();
                                          if (!ag) {
                                            return this.GetTempPath();
                                          }
                                          SetTempPath(aa.I());
                                        }
                                        else {
                                          ag = !aa.p("TransferredDataLimit");
                                          if (!ag) {
                                            ag = !aa.O();
                                            if (!ag) {
                                              return "" + transferredDataLimit;
                                            }
                                            transferredDataLimit = aa.F();
                                          }
                                          else {
                                            ag = !aa.p("TransferOwnership");
                                            if (!ag) {
                                              ag = !aa.O();
                                              if (!ag) {
                                                return "" + transferOwnership;
                                              }
                                              transferOwnership = aa.L();
                                            }
                                            else {
                                              ag = !aa.p("UseDomainAdminAccess");
                                              if (!ag) {
                                                ag = !aa.O();
                                                if (!ag) {
                                                  return "" + this.useDomainAdminAccess;
                                                }
                                                this.useDomainAdminAccess = aa.L();
                                              }
                                              else {
                                                ag = !aa.p("XPath");
                                                if (!ag) {
                                                  ag = !aa.O();
                                                  if (!ag) {
                                                    return this.GetXPath();
                                                  }
                                                  this.SetXPath(aa.I());
                                                }
                                                else {
                                                  // XElement, XParent, XSubTree, XText and XChildCount
                                                  // only have a read form; any other form ends at the
                                                  // empty-string return.
                                                  ag = !aa.p("XElement");
                                                  if (!ag) {
                                                    ag = !aa.O();
                                                    if (!ag) {
                                                      return "" + this.GetXElement();
                                                    }
                                                  }
                                                  else {
                                                    ag = !aa.p("XParent");
                                                    if (!ag) {
                                                      ag = !aa.O();
                                                      if (!ag) {
                                                        return this.GetXParent();
                                                      }
                                                    }
                                                    else {
                                                      ag = !aa.p("XSubTree");
                                                      if (!ag) {
                                                        ag = !aa.O();
                                                        if (!ag) {
                                                          return this.GetXSubTree();
                                                        }
                                                      }
                                                      else {
                                                        ag = !aa.p("XText");
                                                        if (!ag) {
                                                          ag = !aa.O();
                                                          if (!ag) {
                                                            return GetXText();
                                                          }
                                                        }
                                                        else {
                                                          ag = !aa.p("XChildCount");
                                                          if (!ag) {
                                                            ag = !aa.O();
                                                            if (!ag) {
                                                              return "" + this.GetXChildren().g();
                                                            }
                                                          }
                                                          else {
                                                            ag = !aa.p("XChildName");
                                                            if (!ag) {
                                                              ag = !aa.O();
                                                              if (!ag) {
                                                                ad = aa.K();
                                                                // An index outside GetXChildren does not throw here,
                                                                // unlike IconLink; it simply falls through to the
                                                                // empty-string return.
                                                                ag = ad < 0 || !(ad < this.GetXChildren().g());
                                                                if (!ag) {
                                                                  ae = ((JsonNode)(this.GetXChildren().p(ad)));
                                                                  return ae.I();
                                                                }
                                                              }
                                                            }
                                                            else {
                                                              ag = !aa.p("XChildXText");
                                                              if (!ag) {
                                                                ag = !aa.O();
                                                                if (!ag) {
                                                                  ad = aa.K();
                                                                  ag = ad < 0 || !(ad < this.GetXChildren().g());
                                                                  if (!ag) {
                                                                    ae = ((JsonNode)(this.GetXChildren().p(ad)));
                                                                    return ae.m();
                                                                  }
                                                                }
                                                              }
                                                              else {
                                                                // Setting names not handled above are resolved by
                                                                // the base class.
                                                                return base.ResolveSetting(aa);
                                                              }
                                                            }
                                                          }
                                                        }
                                                      }
                                                    }
                                                  }
                                                }
                                              }
                                            }
                                          }
                                        }
                                      }
                                    }
                                  }
                                }
                              }
                            }
                          }
                        }
                      }
                    }
                  }
                }
              }
            }
          }
        }
      }
      // Reached after any branch that stores a value, or after a read that found nothing to
      // return.
      return "";
    }

    public void AddFilter(string aa, string ab) {
      // Stored in queryFilters rather than requestParams, so the filter is applied to every later
      // request until the list is cleared; see MergeQueryFilters for how q filters are combined.
      SetParam(queryFilters, aa, ab);
    }

    // Creates an empty folder on Google Sheets.
    public string CreateFolder(string aa, string ab) {
      RequireValue(aa, "Must specify a name when calling this method.");
      StringList ac = new StringList();
      // The second argument is a comma-separated list of parent folder ids; an empty list leaves
      // parents out of the body, because WriteArray writes nothing for an empty list.
      this.SplitList(ab, ",", ac);
      SetParam(requestParams, "supportsTeamDrives", "true");
      this.ResetRequestWriter();
      requestWriter.WriteStartObject();
      requestWriter.WritePropertyValue("kind", "drive#file", 2);
      requestWriter.WritePropertyValue("name", aa, 2);
      requestWriter.WritePropertyValue("mimeType", "application/vnd.google-apps.folder", 2);
      WriteArray(requestWriter, "parents", ac, 2);
      FileResource ad;
      string ae;
      // When IncludeFolderProperties is on and resourceItems has at least one entry, that first
      // entry supplies createdTime, description, modifiedTime and starred. WriteOptional leaves
      // empty ones out, so a resource that is not starred omits starred entirely.
      bool af = !this.includeFolderProperties || !(resourceItems.g() > 0);
      if (!af) {
        ad = ((FileResource)(resourceItems.p(0)));
        WriteOptional(requestWriter, "createdTime", ad.t(), 2);
        WriteOptional(requestWriter, "description", ad.B(), 2);
        WriteOptional(requestWriter, "modifiedTime", ad.F(), 2);
        WriteOptional(requestWriter, "starred", ad.Et() ? "true" : "", 4);
      }
      requestWriter.WriteEndObject();
      SendRequest("/drive/v3/files", 2, requestWriter.GetBufferedText());
      // The new folder id is read from /json/id of the reply, which ExecuteRequest parsed because
      // SendRequest asks for the body.
      this.SetXPath("/json/id");
      ae = this.GetXText();
      return ae;
    }

    // Creates a team drive on Google Sheets.
    public string CreateTeamDrive(string aa, string ab) {
      RequireValue(aa, "Must specify a name when calling this method.");
      RequireValue(ab, "Must specify a non-empty request Id when calling this method.");
      // The request id is required and is sent as the requestId query parameter.
      SetParam(requestParams, "requestId", ab);
      this.ResetRequestWriter();
      requestWriter.WriteStartObject();
      requestWriter.WritePropertyValue("kind", "drive#teamDrive", 2);
      requestWriter.WritePropertyValue("name", aa, 2);
      requestWriter.WriteEndObject();
      SendRequest("/drive/v3/teamdrives", 2, requestWriter.GetBufferedText());
      this.SetXPath("/json/id");
      string ac = this.GetXText();
      return ac;
    }

    // Deletes a file or folder.
    public void DeleteFile(string aa) {
      RequireValue(aa, "Must specify a resource Id when calling this method.");
      StringHolder ab = new StringHolder();
      ab.K("/drive/v3/files");
      ab.q('/');
      ab.Nd(aa);
      // Code 6 is the request kind that DeleteFile, DeleteTeamDrive and the delete branch of
      // ApplyPermission all use.
      SetParam(requestParams, "supportsTeamDrives", "true");
      SendRequest(ab.W(), 6, "");
    }

    // Deletes a team drive.
    public void DeleteTeamDrive(string aa) {
      RequireValue(aa, "Must specify a team drive Id when calling this method.");
      StringHolder ab = new StringHolder();
      ab.K("/drive/v3/teamdrives");
      ab.q('/');
      ab.Nd(aa);
      SendRequest(ab.W(), 6, "");
    }

    // Reads a file's content from Google Sheets, exporting it when an export format applies, and writes it
    // to the local file system.
    public void DownloadFile(string aa, string ab) {
      RequireValue(aa, "Must specify a resource Id when calling this method.");
      FileResource ac = new FileResource();
      this.LoadResource(aa, ac);
      StringHolder ad, ae, af, ag;
      // LoadResource uses the cached entry in resourceItems when one has the same id and otherwise
      // fetches the metadata. A flag value of 1 marks a folder, and downloading one throws error
      // 636.
      bool ah = !(ac.EC() == 1);
      if (!ah) {
        throw new ComponentException(636, "The specified resource is a folder and cannot be downloaded.");
      }
      ad = new StringHolder();
      ae = new StringHolder();
      ad.K(ab);
      // An empty second argument means the export MIME type is worked out from the resource's own
      // MIME type. ResolveExportFormat also fills ae with the matching extension, for example
      // ".xlsx" for a spreadsheet with the default setting.
      ah = !(ad.s() == 0);
      if (!ah) {
        ad.K(ac.d());
        ResolveExportFormat(ad, ae);
      }
      ah = !(ad.s() > 0);
      if (!ah) {
        // When exporting to a local path whose name does not already end with the export
        // extension, the extension is added to the path; for example, report becomes report.xlsx.
        // OnLocalFileChanged is then called with the changed path.
        ah = !(localFilePath.u() > 0 && ae.s() > 0);
        if (!ah) {
          af = new StringHolder();
          ag = new StringHolder();
          af.K(localFilePath.W());
          ag.Nh(ae);
          af.j();
          ag.j();
          ah = af.y(ag.W());
          if (!ah) {
            localFilePath.A(ae.W());
            this.OnLocalFileChanged(localFilePath);
          }
        }
        // A non-empty MIME type means the export endpoint is used; otherwise the raw content is
        // downloaded with alt=media.
        this.ExportContent(aa, ad.W());
      }
      else {
        DownloadContent(aa);
      }
    }

    // Retrieves the metadata of each of the comma-separated resource Ids.
    public void ListFilesByParents(string aa) {
      // Despite its name, this fetches the full metadata of each given id one by one. batchActive
      // keeps supportsTeamDrives and fields=* in requestParams across all the fetches, and
      // omitQuery keeps any q filter out of them.
      StringList ab = new StringList();
      this.SplitList(aa, ",", ab);
      try {
        SetParam(requestParams, "supportsTeamDrives", "true");
        SetParam(requestParams, "fields", "*");
        omitQuery = true;
        batchActive = true;
        ItemList ac = new ItemList();
        int ad = 0;
        while (ad < ab.C()) {
          FileResource ae = new FileResource();
          FetchResource(ab.u(ad), ae);
          ac.Add(ae);
          ad++;
        }
        // resourceItems is replaced only after every fetch has succeeded, so a failure part way
        // through leaves the previous list intact. The events are raised after the list has been
        // rebuilt.
        resourceItems.Clear();
        this.SetFolderPageToken("");
        ad = 0;
        while (ad < ac.g()) {
          FileResource af = ((FileResource)(ac.p(ad)));
          resourceItems.Add(af);
          OnResourceReceived(af.n(), af.R(), af.p(), af.B(), af.EC(), af.EB(), af.t(), af.F(), af.EE(), af.Ep());
          ad++;
        }
      }
      finally {
        batchActive = false;
        // batchActive must be false before ClearRequestState runs, or the parameters would stay in
        // place for the next call.
        this.ClearRequestState();
      }
    }

    // Lists the folders and files within the given comma-separated folder Ids.
    public void FilterByParentIds(string aa) {
      StringList ab = new StringList();
      this.SplitList(aa, ",", ab);
      StringHolder ac;
      int ad;
      bool ae = !(ab.C() == 0);
      if (!ae) {
        throw new ComponentException(202, "Must supply at least one folder Id when calling this method.");
      }
      ac = new StringHolder();
      ad = 0;
      // Builds one OR query over all folder ids. For example, the ids a,b give 'a' in parents or
      // 'b' in parents, which is sent as q. An empty list throws error 202 before any request is
      // made.
      while (ad < ab.C()) {
        ae = ad <= 0;
        if (!ae) {
          ac.j(" or ");
        }
        ac.q('\'');
        ac.j(ab.u(ad));
        ac.j("' in parents");
        ad++;
      }
      SetParam(requestParams, "q", ac.W());
      ListResources(true);
    }

    // Generates a list of all of the permissions set on a file or folder on Google Sheets.
    public void ListPermissions(string aa) {
      RequireValue(aa, "Must specify a file, folder, or team drive Id when calling this method.");
      StringHolder ab = new StringHolder();
      ab.K("/drive/v3/files");
      ab.q('/');
      ab.Nd(aa);
      ab.j("/permissions");
      SetParam(requestParams, "supportsTeamDrives", "true");
      SetParam(requestParams, "fields", "*");
      // Paging: a stored token is sent as pageToken, and after the reply the token becomes
      // nextPageToken, or empty when there is none. Calling repeatedly until the token is empty
      // walks every page.
      bool ac = permissionsPageToken.s() <= 0;
      if (!ac) {
        SetParam(requestParams, "pageToken", permissionsPageToken.W());
      }
      ac = maxPermissionResults == -1;
      if (!ac) {
        this.SetParam(requestParams, "pageSize", maxPermissionResults);
      }
      ac = !this.useDomainAdminAccess;
      if (!ac) {
        SetParam(requestParams, "useDomainAdminAccess", "true");
      }
      SendRequest(ab.W(), 1, "");
      permissionItems.Clear();
      ParsePermissions();
      // PathExists leaves the reader pointed at nextPageToken, which is why GetXText in the next
      // line returns its value.
      ac = !this.PathExists("/json/nextPageToken");
      if (!ac) {
        SetPermissionsPageToken(this.GetXText());
      }
      else {
        SetPermissionsPageToken("");
      }
    }

    // Lists your files and folders on Google Sheets.
    public void ListFiles() {
      ListResources(false);
    }

    // Lists your team drives on Google Sheets.
    public void ListTeamDrives() {
      // Follows the same paging pattern as ListPermissions, with a separate token and page-size
      // limit for team drives.
      bool aa = teamDrivesPageToken.s() <= 0;
      if (!aa) {
        SetParam(requestParams, "pageToken", teamDrivesPageToken.W());
      }
      aa = maxTeamDriveResults == -1;
      if (!aa) {
        this.SetParam(requestParams, "pageSize", maxTeamDriveResults);
      }
      aa = !this.useDomainAdminAccess;
      if (!aa) {
        SetParam(requestParams, "useDomainAdminAccess", "true");
      }
      SetParam(requestParams, "fields", "*");
      SendRequest("/drive/v3/teamdrives", 1, "");
      teamDriveItems.Clear();
      ParseTeamDrives();
      aa = !this.PathExists("/json/nextPageToken");
      if (!aa) {
        this.SetTeamDrivesPageToken(this.GetXText());
      }
      else {
        this.SetTeamDrivesPageToken("");
      }
    }

    // Restores a file that is currently in the trash.
    public void UntrashResource(string aa) {
      RequireValue(aa, "Must specify a resource Id when calling this method.");
      SetTrashed(aa, false);
    }

    // Sets the stream that uploaded content is read from and clears the local file path.
    public void SetUploadStream(IStream aa) {
      // A null stream only clears the field and leaves the local path as it was.
      uploadStream = aa;
      bool ab = aa == null;
      if (!ab) {
        SetLocalFilePath("");
      }
    }

    // Sets the stream that downloaded content is written to and clears the local file path.
    public void SetDownloadStream(IStream aa) {
      downloadStream = aa;
      bool ab = aa == null;
      if (!ab) {
        SetLocalFilePath("");
      }
    }

    // Moves a file to the trash on Google Sheets.
    public void TrashResource(string aa) {
      RequireValue(aa, "Must specify a resource Id when calling this method.");
      SetTrashed(aa, true);
    }

    // Sets the permissions for a file or folder on Google Sheets to the permissions specified in
    // Permissions.
    public void ApplyPermissions(string aa) {
      RequireValue(aa, "Must specify a resource Id when calling this method.");
      this.ClearRawLog();
      // multiRequest is set so the raw logs collect every permission request of this call rather
      // than only the last one.
      multiRequest = true;
      int ab = 0;
      while (ab < permissionItems.g()) {
        PermissionResource ac = ((PermissionResource)(permissionItems.p(ab)));
        StringHolder ae;
        try {
          this.ApplyPermission(aa, ac);
        }
        catch (System.Exception ad) {
          // The first failure stops the loop. The error keeps its original code, and the message
          // gains the index of the failing item; for example, an item at index 2 gives a message
          // starting with "...Permission item at index 2: ".
          multiRequest = false;
          ae = new StringHolder();
          ae.K("The following error occurred while processing the Permission item at index ");
          ae.E(ab);
          ae.j(": ");
          ae.j(ComponentException.GetMessage(ad));
          throw new ComponentException(ComponentException.CodeOf(ad), ae.W());
        }
        ab++;
      }
      multiRequest = false;
    }

    // Uploads the local content to the specified file on Google Sheets, and updates
    // the corresponding metadata on Google Sheets.
    public void RemoveResource(string aa) {
      RequireValue(aa, "Must specify a resource Id when calling this method.");
      // The resource must already be in resourceItems, for example from a listing; its stored
      // name, MIME type and other metadata drive the update in UploadResource.
      FileResource ab = FindResource(aa);
      StringHolder ac;
      bool ad = ab != null;
      if (!ad) {
        ac = new StringHolder();
        ac.K("Could not find an item in the Resource");
        ac.j("s collection property");
        ac.j(" with the specified resource Id.");
        throw new ComponentException(627, ac.W());
      }
      UploadResource("", "", ab, true);
    }

    // Uploads a file's content from the local to Google Sheets and creates a corresponding
    // file on Google Sheets.
    public string CreateFile(string aa, string ab) {
      RequireValue(aa, "Must specify a file name to use as the new resource name when calling this method.");
      // The first resourceItems entry, if any, supplies optional metadata for the new file, and
      // afterwards it receives the new id through the same setter ReadFile uses for /id.
      FileResource ac = resourceItems.g() > 0 ? (FileResource)(resourceItems.p(0)) : null;
      UploadResource(aa, ab, ac, false);
      this.SetXPath("/json/id");
      string ad;
      bool ae = ac == null;
      if (!ae) {
        ac.v(this.GetXText());
      }
      ad = this.GetXText();
      return ad;
    }

    private void ApplyPermission(string aa, PermissionResource ab) {
      int ac = ab.B();
      StringHolder ad, ae;
      int af;
      // The item's operation value decides the request: 0 sends nothing, 1 creates a permission, 2
      // updates one, and any other value deletes one.
      bool ag = !(ac == 0);
      if (!ag) {
      }
      else {
        ad = new StringHolder();
        ad.K("/drive/v3/files");
        ad.q('/');
        ad.Nd(aa);
        ad.j("/permissions");
        // Only creation (1) posts to the collection path; update and delete add the permission id,
        // giving /permissions/{permissionId}.
        ag = ac < 2;
        if (!ag) {
          ad.q('/');
          ad.Nd(ab.R());
        }
        this.ResetRequestWriter();
        SetParam(requestParams, "supportsTeamDrives", "true");
        ag = !this.useDomainAdminAccess;
        if (!ag) {
          SetParam(requestParams, "useDomainAdminAccess", "true");
        }
        // Only create and update write a body; transferOwnership is added only for these two, and
        // only when TransferOwnership is on.
        ag = ac != 1 && ac != 2;
        if (!ag) {
          ag = !(transferOwnership);
          if (!ag) {
            SetParam(requestParams, "transferOwnership", "true");
          }
          ae = new StringHolder();
          requestWriter.WriteStartObject();
          FormatRole(ab.m(), ae);
          requestWriter.WritePropertyValue("role", ae.W(), 2);
          ag = !(ac == 1);
          if (!ag) {
            FormatPermissionType(ab.u(), ae);
            requestWriter.WritePropertyValue("type", ae.W(), 2);
            // Types 0 and 1 (user, group) send emailAddress. Type 2 (domain) sends domain, and
            // types 2 and 3 (domain, anyone) send allowFileDiscovery. The type itself is only sent
            // when creating, so an update sends just the role.
            ag = !(ab.u() <= 1);
            if (!ag) {
              requestWriter.WritePropertyValue("emailAddress", ab.q(), 2);
            }
            else {
              ag = !(ab.u() == 2);
              if (!ag) {
                requestWriter.WritePropertyValue("domain", ab.g(), 2);
              }
              requestWriter.WritePropertyValue("allowFileDiscovery", ab.F() ? "true" : "false", 2);
            }
          }
          requestWriter.WriteEndObject();
        }
        // Create maps to request kind 2, update to 7, which ExecuteRequest sends as PATCH, and
        // delete to 6.
        switch (ac) {
        case 1:
          af = 2;
          break;
        case 2:
          af = 7;
          break;
        default:
          af = 6;
          break;
        }
        SendRequest(ad.W(), af, requestWriter.GetBufferedText());
        // After the request the item gets the same m(0) call that ReadPermission starts with, and
        // a created permission also takes the new id from /json/id.
        ab.m(0);
        ag = !(ac == 1);
        if (!ag) {
          this.SetXPath("/json/id");
          ab.y(this.GetXText());
        }
      }

    }

    /// <summary>
    /// The last flag tells an update apart from a creation. Both write name, mimeType when not
    /// empty, viewersCanCopyContent, description, modifiedTime and starred. A creation adds
    /// createdTime and the parents split from the resource, while an update adds trashed instead.
    /// </summary>
    private void BuildFileMetadata(string aa, string ab, FileResource ac, bool ad) {
      this.ResetRequestWriter();
      requestWriter.WriteStartObject();
      requestWriter.WritePropertyValue("kind", "drive#file", 2);
      requestWriter.WritePropertyValue("name", aa, 2);
      WriteOptional(requestWriter, "mimeType", ab, 2);
      StringList ae;
      bool af = ac == null;
      if (!af) {

        requestWriter.WritePropertyValue("viewersCanCopyContent", ac.E() ? "true" : "false", 4);
        WriteOptional(requestWriter, "description", ac.B(), 2);
        WriteOptional(requestWriter, "modifiedTime", ac.F(), 2);
        requestWriter.WritePropertyValue("starred", ac.Et() ? "true" : "false", 4);
        af = ad;
        if (!af) {
          ae = new StringList();
          WriteOptional(requestWriter, "createdTime", ac.t(), 2);
          this.SplitList(ac.Eq(), ",", ae);
          WriteArray(requestWriter, "parents", ae, 2);
        }
        af = !(ad);
        if (!af) {
          requestWriter.WritePropertyValue("trashed", ac.Ep() ? "true" : "false", 4);
        }
      }
      requestWriter.WriteEndObject();
    }

    private bool QueryCanCreateTeamDrives() {
      // Asks only for the canCreateTeamDrives field and returns true only when that value reads as
      // true.
      SetParam(requestParams, "fields", "canCreateTeamDrives");
      SendRequest("/drive/v3/about", 1, "");
      this.SetXPath("/json/canCreateTeamDrives");
      bool aa = this.ReadBool();
      return aa;
    }

    private void DownloadContent(string aa) {
      StringHolder ab = new StringHolder();
      StringHolder ac = new StringHolder();
      StringHolder ad = new StringHolder();
      bool af;
      try {
        ab.K("/drive/v3/files");
        ab.q('/');
        ab.Nd(aa);
        SetParam(requestParams, "alt", "media");
        SetParam(requestParams, "supportsTeamDrives", "true");
        // A fresh download checks Overwrite. A resumed one needs no such check, because the
        // partial file is kept.
        if (startByte == 0) {
          this.CheckOverwrite();
        }
        else {
          af = !(encryptionPassword.s() == 0 && encryptionKey.s() == 0 && encryptionIv.s() == 0);
          if (!af) {
            if (localFilePath.u() > 0) {
              B(true);
            }
          }
          else {
            if (downloadStream != null) {
              // Resuming an encrypted download is only possible through a temp file, because
              // decryption of a stream cannot restart part way through.
              throw new ComponentException(642, "Resuming a download of an encrypted file to a stream is not supported.");
            }
            if (downloadTempFile.s() > 0) {
              B(true);
            }
          }
        }
        // The current header text is saved in ad before the Range line is added and is put back in
        // the finally block, so the Range header never leaks into later requests. For example,
        // startByte 5000 adds Range: bytes=5000-.
        if (startByte > 0) {
          ac.K(co());
          ad.K(co());
          if (!(ac.s() <= 0 || ac.y("\r\n"))) {
            ac.j("\r\n");
          }
          ac.j("Range: bytes=");
          ac.t(startByte);
          ac.j("-\r\n");
          this.tU(ac.W());
        }
        // The transfer limit and the download target apply only to this request; the finally block
        // undoes the limit.
        this.ApplyTransferLimit(true);
        this.PrepareDownloadTarget(true);
        this.SendText(ab.W(), 1, "", false);
      }
      finally {
        B(false);
        this.ApplyTransferLimit(false);
        if (!(ad.s() <= 0)) {
          this.tU(ad.W());
        }
        // When the response went through an EncryptingStream, it is flushed here so the last
        // decrypted block is written; a failure there becomes error 2801.
        if (!(R() != null && R() is EncryptingStream && !(TC()))) {
        }
        else if (R() != null) {
          try {
            R().Flush();
          }
          catch (System.Exception) {
            ClearRequestState();
            throw new ComponentException(2801, "Error during decryption.");
          }
        }
        this.ClearRequestState();
      }
      // With no temp file, no local path and no stream, the body is kept in memory and can be read
      // through GetContentBytes.
      if (downloadTempFile.s() == 0 && localFilePath.u() == 0 && downloadStream == null) {
        StoreResponseBytes();
      }
      if (!(downloadTempFile.s() > 0)) {
      }
      else {
        // A temp file means the content arrived encrypted; it is decrypted into the local file or
        // into contentBytes, and the temp file is then deleted and its name cleared.
        ProcessEncryption(downloadTempFile.W(), false, null, 0, null);
        DeleteTempFile(downloadTempFile.W());
        downloadTempFile.p();
      }
    }

    private void ExportContent(string aa, string ab) {
      // Exports never pass through decryption: PrepareDownloadTarget gets false, so only the
      // stream or the local path is used.
      this.CheckOverwrite();
      StringHolder ac = new StringHolder();
      try {
        ac.K("/drive/v3/files");
        ac.q('/');
        ac.Nd(aa);
        ac.j("/export");
        SetParam(requestParams, "mimeType", ab);
        SetParam(requestParams, "supportsTeamDrives", "true");
        this.PrepareDownloadTarget(false);
        this.SendText(ac.W(), 1, "", false);
      }
      finally {
        this.ClearRequestState();
      }
      // As with DownloadContent, when no target is set the exported bytes end up in contentBytes.
      if (localFilePath.u() == 0 && downloadStream == null) {
        StoreResponseBytes();
      }

    }

    /// <summary>
    /// Linear search by id; it returns the first match or null.
    /// </summary>
    private FileResource FindResource(string aa) {
      int ab = 0;
      while (ab < resourceItems.g()) {
        FileResource ac = ((FileResource)(resourceItems.p(ab)));
        bool ae = !(B(aa, ac.n()) == 0);
        if (!ae) {
          return ac;
        }
        ab++;
      }
      return null;
    }

    private void LoadResource(string aa, FileResource ab) {
      // A cached entry is copied into the caller's object, so changes to the result do not alter
      // resourceItems.
      FileResource ac = FindResource(aa);
      bool ad = ac == null;
      if (!ad) {
        ab.Fx(ac);
      }
      else {
        SetParam(requestParams, "supportsTeamDrives", "true");
        FetchResource(aa, ab);
      }
    }

    private void GetCorpora(int aa, StringHolder ab) {
      // Maps the scope number to the corpora value: 3 gives user,allTeamDrives, 2 gives teamDrive,
      // 1 gives domain, and anything else gives user.
      bool ac = !(aa == 3);
      if (!ac) {
        ab.K("user,allTeamDrives");
      }
      else {
        ac = !(aa == 2);
        if (!ac) {
          ab.K("teamDrive");
        }
        else {
          ac = !(aa == 1);
          if (!ac) {
            ab.K("domain");
          }
          else {
            ab.K("user");
          }
        }
      }
    }

    private void GetNormalizedFileName(FileResource aa, StringHolder ab) {
      StringHolder ac = new StringHolder();
      StringHolder ad = new StringHolder();
      ab.K(aa.R());
      ac.K(aa.d());
      StringHolder ae, af;
      // Starts from the resource name and, for types that are exported, adds the export extension
      // unless the name already ends with it after both are normalized the same way. For example,
      // Budget with the spreadsheet type and the default xlsx becomes Budget.xlsx. A missing name
      // or MIME type leaves the name unchanged.
      bool ag = ab.s() <= 0 || !(ac.s() > 0);
      if (!ag) {
        ResolveExportFormat(ac, ad);
        ag = ac.s() <= 0 || !(ad.s() > 0);
        if (!ag) {
          ae = new StringHolder();
          af = new StringHolder();
          ae.Nh(ab);
          af.Nh(ad);
          ae.j();
          af.j();
          ag = ae.y(af.W());
          if (!ag) {
            ab.j(ad.W());
          }
        }
      }
    }

    /// <summary>
    /// Maps role text to numbers: organizer 4, owner 2, writer 1, commenter 3, and anything else,
    /// including reader, 0. FormatRole reverses this, so reader makes the round trip through 0.
    /// </summary>
    private int ParseRole(string aa) {
      int ab;
      bool ac = !(B(aa, "organizer") == 0);
      if (!ac) {
        ab = 4;
      }
      else {
        ac = !(B(aa, "owner") == 0);
        if (!ac) {
          ab = 2;
        }
        else {
          ac = !(B(aa, "writer") == 0);
          if (!ac) {
            ab = 1;
          }
          else {
            ac = !(B(aa, "commenter") == 0);
            if (!ac) {
              ab = 3;
            }
            else {
              ab = 0;
            }
          }
        }
      }
      return ab;
    }

    private void FormatRole(int aa, StringHolder ab) {
      bool ac = !(aa == 4);
      if (!ac) {
        ab.K("organizer");
      }
      else {
        ac = !(aa == 2);
        if (!ac) {
          ab.K("owner");
        }
        else {
          ac = !(aa == 1);
          if (!ac) {
            ab.K("writer");
          }
          else {
            ac = !(aa == 3);
            if (!ac) {
              ab.K("commenter");
            }
            else {
              ab.K("reader");
            }
          }
        }
      }
    }

    /// <summary>
    /// Maps permission type text to numbers: anyone 3, domain 2, group 1, and anything else 0.
    /// FormatPermissionType writes user for 0.
    /// </summary>
    private int ParsePermissionType(string aa) {
      int ab;
      bool ac = !(B(aa, "anyone") == 0);
      if (!ac) {
        ab = 3;
      }
      else {
        ac = !(B(aa, "domain") == 0);
        if (!ac) {
          ab = 2;
        }
        else {
          ac = !(B(aa, "group") == 0);
          if (!ac) {
            ab = 1;
          }
          else {
            ab = 0;
          }
        }
      }
      return ab;
    }

    private void FormatPermissionType(int aa, StringHolder ab) {
      bool ac = !(aa == 3);
      if (!ac) {
        ab.K("anyone");
      }
      else {
        ac = !(aa == 2);
        if (!ac) {
          ab.K("domain");
        }
        else {
          ac = !(aa == 1);
          if (!ac) {
            ab.K("group");
          }
          else {
            ab.K("user");
          }
        }
      }
    }

    private void FetchResource(string aa, FileResource ab) {
      StringHolder ac = new StringHolder();
      ac.K("/drive/v3/files");
      ac.q('/');
      ac.Nd(aa);
      // The reply is parsed because SendRequest asks for the body, so ReadFile can read it from
      // /json.
      SendRequest(ac.W(), 1, "");
      ReadFile("/json", ab);
    }

    private void ListResources(bool aa) {
      StringHolder ab, ac;
      // The scope checks run before any parameter is set, so a refused call leaves requestParams
      // unchanged.
      bool ad = listResourcesScope < 2 || includeTeamDriveItems;
      if (!ad) {
        throw new ComponentException(202, "IncludeTeamDriveItems must be True when ListResourcesScope is set to 2 or 3.");
      }
      ad = listResourcesScope != 2 || teamDriveId.s() != 0;
      if (!ad) {
        throw new ComponentException(202, "TeamDrive must be set to a valid team drive Id when ListResourcesScope is set to 2.");
      }
      ab = new StringHolder();
      ac = new StringHolder();
      // The two callers page with separate tokens: FilterByParentIds (true) uses filesPageToken,
      // and ListFiles (false) uses folderPageToken.
      ac.K(aa ? filesPageToken.W() : folderPageToken.W());
      SetParam(requestParams, "supportsTeamDrives", "true");
      GetCorpora(listResourcesScope, ab);
      SetParam(requestParams, "corpora", ab.W());
      SetParam(requestParams, "fields", "*");
      ad = ac.s() <= 0;
      if (!ad) {
        SetParam(requestParams, "pageToken", ac.W());
      }
      ad = maxResults == -1;
      if (!ad) {
        this.SetParam(requestParams, "pageSize", maxResults);
      }
      ad = !(includeTeamDriveItems);
      if (!ad) {
        SetParam(requestParams, "includeTeamDriveItems", "true");
        ad = !(listResourcesScope == 2);
        if (!ad) {
          SetParam(requestParams, "teamDriveId", teamDriveId.W());
        }
      }
      // This q clause may be set next to the one from FilterByParentIds; SetParam keeps both q
      // entries and MergeQueryFilters joins them with AND.
      ad = !(listResourcesMode == 1);
      if (!ad) {
        SetParam(requestParams, "q", "mimeType != 'application/vnd.google-apps.folder'");
      }
      else {
        ad = !(listResourcesMode == 2);
        if (!ad) {
          SetParam(requestParams, "q", "mimeType = 'application/vnd.google-apps.folder'");
        }
      }
      SendRequest("/drive/v3/files", 1, "");
      // Only the target list is cleared, so a filtered listing leaves resourceItems as it was and
      // the reverse.
      ad = !(aa);
      if (!ad) {
        listedFiles.Clear();
      }
      else {
        resourceItems.Clear();
      }
      this.ParseFiles(aa);
      // An empty token after the last page tells callers there is nothing more to fetch.
      ad = !(this.PathExists("/json/nextPageToken"));
      if (!ad) {
        ad = !(aa);
        if (!ad) {
          SetFilesPageToken(this.GetXText());
        }
        else {
          this.SetFolderPageToken(this.GetXText());
        }
      }
      else {
        ad = !(aa);
        if (!ad) {
          SetFilesPageToken("");
        }
        else {
          this.SetFolderPageToken("");
        }
      }
      // Absent means false; when present, the value is read as a boolean.
      searchIncomplete = this.PathExists("/json/incompleteSearch") && this.ReadBool();
    }

    private void ParsePermissions() {
      StringHolder aa = new StringHolder();
      aa.K("/json/permissions");
      this.SetXPath(aa.W());
      // Array items are addressed with one-based indexes, so the first permission is
      // /json/permissions/[1].
      int ab = this.GetXChildren().g();
      int ac = 0;
      while (ac < ab) {
        PermissionResource ad = new PermissionResource();
        aa.K("/json/permissions");
        aa.j("/[");
        aa.E(ac + 1);
        aa.q(']');
        ReadPermission(aa.W(), ad);
        permissionItems.Add(ad);
        this.OnResourceInfo(ad.R(), ad.m(), ad.u(), ad.q(), ad.g(), ad.F());
        ac++;
      }
    }

    private void ReadPermission(string aa, PermissionResource ab) {
      // Only fields present in the reply are set, so a missing field keeps whatever the new
      // PermissionResource started with.
      ab.m(0);
      bool ac = !(ChildExists(aa, "/allowFileDiscovery"));
      if (!ac) {
        ab.A(this.ReadBool());
      }
      ac = !(ChildExists(aa, "/domain"));
      if (!ac) {
        ab.p(this.GetXText());
      }
      ac = !(ChildExists(aa, "/emailAddress"));
      if (!ac) {
        ab.g(this.GetXText());
      }
      ac = !(ChildExists(aa, "/id"));
      if (!ac) {
        ab.y(this.GetXText());
      }
      ac = !(ChildExists(aa, "/role"));
      if (!ac) {
        ab.t(ParseRole(this.GetXText()));
      }
      ac = !(ChildExists(aa, "/type"));
      if (!ac) {
        ab.v(ParsePermissionType(this.GetXText()));
      }
    }

    private void ParseFiles(bool aa) {
      StringHolder ab = new StringHolder();
      ab.K("/json/files");
      this.SetXPath(ab.W());
      int ac = this.GetXChildren().g();
      int ad = 0;
      while (ad < ac) {
        FileResource ae = new FileResource();
        ab.K("/json/files");
        ab.j("/[");
        ab.E(ad + 1);
        ab.q(']');
        ReadFile(ab.W(), ae);
        bool af = !(aa);
        if (!af) {
          listedFiles.Add(ae);
        }
        else {
          resourceItems.Add(ae);
        }
        OnResourceReceived(ae.n(), ae.R(), ae.p(), ae.B(), ae.EC(), ae.EB(), ae.t(), ae.F(), ae.EE(), ae.Ep());
        ad++;
      }
    }

    private void ReadFile(string aa, FileResource ab) {
      StringHolder ac;
      StringList ad;
      int ae, af;
      // Reads each known field when present. Owner name and email come only from the first owner;
      // the folder flag is worked out from the MIME type; parents are joined with commas.
      bool ag = !(ChildExists(aa, "/viewersCanCopyContent"));
      if (!ag) {
        ab.A(this.ReadBool());
      }
      ag = !(ChildExists(aa, "/createdTime"));
      if (!ag) {
        ab.F(this.GetXText());
      }
      ag = !(ChildExists(aa, "/description"));
      if (!ag) {
        ab.d(this.GetXText());
      }
      ag = !(ChildExists(aa, "/fullFileExtension"));
      if (!ag) {
        ab.E(this.GetXText());
      }
      ag = !(ChildExists(aa, "/iconLink"));
      if (!ag) {
        ab.O(this.GetXText());
      }
      ag = !(ChildExists(aa, "/id"));
      if (!ag) {
        ab.v(this.GetXText());
      }
      ag = !(ChildExists(aa, "/md5Checksum"));
      if (!ag) {
        ab.s(this.GetXText());
      }
      ag = !(ChildExists(aa, "/mimeType"));
      if (!ag) {
        ab.g(this.GetXText());
        // Sets the flag to 1 when the MIME type is the Google folder type and 0 otherwise.
        ab.FY(B(ab.d(), "application/vnd.google-apps.folder") == 0 ? 1 : 0);
      }
      ag = !(ChildExists(aa, "/modifiedTime"));
      if (!ag) {
        ab.C(this.GetXText());
      }
      ag = !(ChildExists(aa, "/name"));
      if (!ag) {
        ab.p(this.GetXText());
      }
      ag = !(ChildExists(aa, "/originalFilename"));
      if (!ag) {
        ab.h(this.GetXText());
      }
      ag = !(ChildExists(aa, "/owners/[1]/displayName"));
      if (!ag) {
        ab.m(this.GetXText());
      }
      ag = !(ChildExists(aa, "/owners/[1]/emailAddress"));
      if (!ag) {
        ab.n(this.GetXText());
      }
      // Each parent is selected by its one-based index and collected, then joined; for example,
      // parents p1 and p2 are stored as p1,p2.
      ag = !(ChildExists(aa, "/parents"));
      if (!ag) {
        ac = new StringHolder();
        ac.K(aa);
        ac.j("/parents");
        ad = new StringList();
        ae = this.GetXChildren().g();
        af = 1;
        while (af <= ae) {
          SelectIndexed(ac.W(), af);
          ad.q(this.GetXText());
          af++;
        }
        ac.p();
        this.JoinList(ad, ",", ac);
        ab.I(ac.W());
      }
      ag = !(ChildExists(aa, "/size"));
      if (!ag) {
        ab.FA(ReadLong());
      }
      ag = !(ChildExists(aa, "/starred"));
      if (!ag) {
        ab.FF(this.ReadBool());
      }
      ag = !(ChildExists(aa, "/teamDriveId"));
      if (!ag) {
        ab.Fb(this.GetXText());
      }
      ag = !(ChildExists(aa, "/trashed"));
      if (!ag) {
        ab.FQ(this.ReadBool());
      }
      ag = !(ChildExists(aa, "/viewedByMe"));
      if (!ag) {
        ab.Fk(this.ReadBool());
      }
      ag = !(ChildExists(aa, "/webViewLink"));
      if (!ag) {
        ab.Fd(this.GetXText());
      }
    }

    private void ParseTeamDrives() {
      StringHolder aa = new StringHolder();
      aa.K("/json/teamDrives");
      this.SetXPath(aa.W());
      int ab = this.GetXChildren().g();
      int ac = 0;
      while (ac < ab) {
        TeamDriveResource ad = new TeamDriveResource();
        aa.K("/json/teamDrives");
        aa.j("/[");
        aa.E(ac + 1);
        aa.q(']');
        ReadTeamDrive(aa.W(), ad);
        teamDriveItems.Add(ad);
        this.OnPermissionEvent(ad.h(), ad.m(), ad.C(), ad.W());
        ac++;
      }
    }

    private void ReadTeamDrive(string aa, TeamDriveResource ab) {
      StringHolder ac;
      int ad;
      // Each true capability sets its own bit, from 1 for canAddChildren up to 8192 for canShare.
      // For example, only canCopy and canEdit true gives 8 | 64 = 72. A missing capabilities
      // object leaves the value unset.
      bool ae = !(ChildExists(aa, "/capabilities"));
      if (!ae) {
        ac = new StringHolder();
        ac.K(aa);
        ac.j("/capabilities");
        ad = 0;
        ae = !(ChildExists(ac.W(), "/canAddChildren") && this.ReadBool());
        if (!ae) {
          ad |= 1;
        }
        ae = !(ChildExists(ac.W(), "/canChangeTeamDriveBackground") && this.ReadBool());
        if (!ae) {
          ad |= 2;
        }
        ae = !(ChildExists(ac.W(), "/canComment") && this.ReadBool());
        if (!ae) {
          ad |= 4;
        }
        ae = !(ChildExists(ac.W(), "/canCopy") && this.ReadBool());
        if (!ae) {
          ad |= 8;
        }
        ae = !(ChildExists(ac.W(), "/canDeleteTeamDrive") && this.ReadBool());
        if (!ae) {
          ad |= 16;
        }
        ae = !(ChildExists(ac.W(), "/canDownload") && this.ReadBool());
        if (!ae) {
          ad |= 32;
        }
        ae = !(ChildExists(ac.W(), "/canEdit") && this.ReadBool());
        if (!ae) {
          ad |= 64;
        }
        ae = !(ChildExists(ac.W(), "/canListChildren") && this.ReadBool());
        if (!ae) {
          ad |= 128;
        }
        ae = !(ChildExists(ac.W(), "/canManageMembers") && this.ReadBool());
        if (!ae) {
          ad |= 256;
        }
        ae = !(ChildExists(ac.W(), "/canReadRevisions") && this.ReadBool());
        if (!ae) {
          ad |= 512;
        }
        ae = !(ChildExists(ac.W(), "/canRemoveChildren") && this.ReadBool());
        if (!ae) {
          ad |= 1024;
        }
        ae = !(ChildExists(ac.W(), "/canRename") && this.ReadBool());
        if (!ae) {
          ad |= 2048;
        }
        ae = !(ChildExists(ac.W(), "/canRenameTeamDrive") && this.ReadBool());
        if (!ae) {
          ad |= 4096;
        }
        ae = !(ChildExists(ac.W(), "/canShare") && this.ReadBool());
        if (!ae) {
          ad |= 8192;
        }
        ab.F(ad);
      }
      ae = !(ChildExists(aa, "/createdTime"));
      if (!ae) {
        ab.d(this.GetXText());
      }
      ae = !(ChildExists(aa, "/id"));
      if (!ae) {
        ab.v(this.GetXText());
      }
      ae = !(ChildExists(aa, "/name"));
      if (!ae) {
        ab.n(this.GetXText());
      }

    }

    private void StartResumableSession(long aa, string ab, string ac) {
      StringHolder ad = new StringHolder();
      StringHolder ae = new StringHolder();
      StringHolder af = new StringHolder();
      // The header text is saved into af before the upload headers are added and is put back in
      // the finally block, so these headers apply to the session request only.
      af.K(co());
      ae.K(co());
      int ag;
      bool ah = ae.s() <= 0 || ae.y("\r\n");
      if (!ah) {
        ae.j("\r\n");
      }
      // The content length is announced only for resumable uploads, and the content type only when
      // a MIME type was given.
      ah = !(uploadResumable);
      if (!ah) {
        ae.j("X-Upload-Content-Length");
        ae.j(": ");
        ae.t(aa);
        ae.j("\r\n");
      }
      ah = A(ab) == 0;
      if (!ah) {
        ae.j("X-Upload-Content-Type");
        ae.j(": ");
        ae.j(ab);
        ae.j("\r\n");
      }
      ad.K("/upload/drive/v3/files");
      ah = A(ac) <= 0;
      if (!ah) {
        ad.q('/');
        ad.Nd(ac);
      }
      SetParam(requestParams, "supportsTeamDrives", "true");
      SetParam(requestParams, "uploadType", "resumable");
      this.tU(ae.W());
      try {
        // A new file posts (2) to /upload/drive/v3/files, while an existing id patches (7)
        // /upload/drive/v3/files/{id}. The body is the metadata JSON that BuildFileMetadata left
        // in requestWriter.
        this.SendText(ad.W(), A(ac) == 0 ? 2 : 7, requestWriter.GetBufferedText(), false);
      }
      finally {
        this.tU(af.W());
      }
      // The session URL is the rest of the Location entry after its 9 characters, up to the
      // carriage return. When there is no Location entry the URL is cleared.
      uploadSessionUrl.K(cr());
      ag = uploadSessionUrl.z("Location:");
      ah = !(ag < 0);
      if (!ah) {
        uploadSessionUrl.p();
      }
      else {
        uploadSessionUrl.C((ag + 9), uploadSessionUrl.s());
        uploadSessionUrl.C(0, uploadSessionUrl.Nj('\r'));
        uploadSessionUrl.F();
      }
    }

    private void UploadResource(string aa, string ab, FileResource ac, bool ad) {
      // Fails early with error 638 when a local path is set but cannot be opened.
      this.CheckLocalFileReadable();
      StringHolder ae = new StringHolder();
      bool af = false;
      long ag = GetUploadLength();
      StringHolder ah, ai;
      int aj;
      StringHolder ak;
      // Encryption is needed when there is content (a positive length or a stream) and a password,
      // key or IV is set. The content is then written encrypted to a temp file, and the length
      // becomes that file's size.
      bool al = ag <= 0 && uploadStream == null || encryptionPassword.s() <= 0 && encryptionKey.s() <= 0 && !(encryptionIv.s() > 0);
      if (!al) {
        this.CreateTempFile(ae);
        ProcessEncryption(ae.W(), true, contentBytes.W(), contentBytes.d(), uploadStream);
        af = true;
        ag = GetFileLength(ae.W());
      }
      ah = new StringHolder();
      ai = new StringHolder();
      // lm(), co() and cb() are saved here and handed back in the finally block, so changes made
      // during the upload do not carry over to later requests.
      aj = cb();
      try {
        ah.K(lm());
        ai.K(co());
        this.ClearRawLog();
        multiRequest = true;
        al = !(ad);
        if (!al) {
          // An update uses the stored name and sends the stored MIME type only when there is
          // content to upload.
          this.BuildFileMetadata(ac.R(), ag > 0 ? ac.d() : "", ac, true);
        }
        else {
          this.BuildFileMetadata(aa, ab, ac, false);
        }
        // With no content, only the metadata is sent: posted for a new file, or patched (7) at
        // /drive/v3/files/{id} for an update.
        al = !(ag == 0);
        if (!al) {
          ak = new StringHolder();
          ak.K("/drive/v3/files");
          al = !(ad);
          if (!al) {
            ak.q('/');
            ak.Nd(ac.n());
          }
          SetParam(requestParams, "supportsTeamDrives", "true");
          SendRequest(ak.W(), ad ? 7 : 2, requestWriter.GetBufferedText());
        }
        else {
          // A resumable upload with a positive startByte reuses the stored session URL; any other
          // upload starts a new session first.
          al = uploadResumable && startByte > 0;
          if (!al) {
            StartResumableSession(ag, ab, ad ? ac.n() : "");
          }
          al = !(uploadResumable);
          if (!al) {
            tH(0);
            UploadInChunks(ag, ab, ae.W());
          }
          else {
            UploadWhole(ag, ab, ae.W());
          }
        }
      }
      finally {
        // The temp file is deleted even when the upload fails, and ClearRequestState runs only
        // after multiRequest is false.
        al = !(af);
        if (!al) {
          DeleteTempFile(ae.W());
        }
        EX(ah.W());
        this.tU(ai.W());
        tH(aj);
        multiRequest = false;
        this.ClearRequestState();
      }
    }

    private void ApplyTransferLimit(bool aa) {
      // Passes the configured limit to tk while a download runs and 0 otherwise.
      this.tk(aa ? transferredDataLimit : 0);
    }

    private void SetTrashed(string aa, bool ab) {
      StringHolder ac = new StringHolder();
      ac.K("/drive/v3/files");
      ac.q('/');
      ac.Nd(aa);
      SetParam(requestParams, "supportsTeamDrives", "true");
      // Sends a PATCH (7) whose only body field is trashed, and asks for just the id and trashed
      // fields in the reply.
      SetParam(requestParams, "fields", "id,trashed");
      this.ResetRequestWriter();
      requestWriter.WriteStartObject();
      requestWriter.WritePropertyValue("trashed", ab ? "true" : "false", 4);
      requestWriter.WriteEndObject();
      SendRequest(ac.W(), 7, requestWriter.GetBufferedText());
    }

    private void ResolveExportFormat(StringHolder aa, StringHolder ab) {
      StringHolder ac = new StringHolder();
      int ad;
      // Takes a MIME type in aa and, for Google document types, replaces it with the export MIME
      // type and puts the extension, with a leading dot, in ab. A format setting may start with a
      // dot, which is removed, or may have the form ext,mime to give both directly. For example,
      // dat,text/plain gives text/plain and .dat. An unknown extension throws error 202.
      bool ae = !(aa.d("application/vnd.google-apps.document"));
      if (!ae) {
        ac.K(docsExportFormat.W());
        ae = !(ac.Nj('.') == 0);
        if (!ae) {
          ac.O(1);
        }
        // With a comma, the text after it becomes the MIME type and the text before it becomes the
        // extension, with no check against the known list.
        ae = !((ad = ac.Nj(',')) != -1);
        if (!ae) {
          aa.K(ac.NK(ad + 1));
          ac.C(0, ad);
        }
        else {
          ae = !(n(ac.W(), "docx") == 0);
          if (!ae) {
            aa.K("application/vnd.openxmlformats-officedocument.wordprocessingml.document");
          }
          else {
            ae = !(n(ac.W(), "epub") == 0);
            if (!ae) {
              aa.K("application/epub+zip");
            }
            else {
              ae = !(n(ac.W(), "htm") == 0 || n(ac.W(), "html") == 0);
              if (!ae) {
                aa.K("text/html");
              }
              else {
                ae = !(n(ac.W(), "odt") == 0);
                if (!ae) {
                  aa.K("application/vnd.oasis.opendocument.text");
                }
                else {
                  ae = !(n(ac.W(), "pdf") == 0);
                  if (!ae) {
                    aa.K("application/pdf");
                  }
                  else {
                    ae = !(n(ac.W(), "rtf") == 0);
                    if (!ae) {
                      aa.K("application/rtf");
                    }
                    else {
                      ae = !(n(ac.W(), "txt") == 0);
                      if (!ae) {
                        aa.K("text/plain");
                      }
                      else {
                        ae = !(n(ac.W(), "zip") == 0);
                        if (!ae) {
                          aa.K("application/zip");
                        }
                        else {
                          throw new ComponentException(202, "Invalid value set for DocsExportFormat setting.");
                        }
                      }
                    }
                  }
                }
              }
            }
          }
        }
      }
      else {
        ae = !(aa.d("application/vnd.google-apps.drawing"));
        if (!ae) {
          ac.K(drawingsExportFormat.W());
          ae = !(ac.Nj('.') == 0);
          if (!ae) {
            ac.O(1);
          }
          ae = !((ad = ac.Nj(',')) != -1);
          if (!ae) {
            aa.K(ac.NK(ad + 1));
            ac.C(0, ad);
          }
          else {
            ae = !(n(ac.W(), "jpg") == 0 || n(ac.W(), "jpeg") == 0);
            if (!ae) {
              aa.K("image/jpeg");
            }
            else {
              ae = !(n(ac.W(), "pdf") == 0);
              if (!ae) {
                aa.K("application/pdf");
              }
              else {
                ae = !(n(ac.W(), "png") == 0);
                if (!ae) {
                  aa.K("image/png");
                }
                else {
                  ae = !(n(ac.W(), "svg") == 0);
                  if (!ae) {
                    aa.K("image/svg+xml");
                  }
                  else {
                    throw new ComponentException(202, "Invalid value set for DrawingsExportFormat setting.");
                  }
                }
              }
            }
          }
        }
        else {
          // Forms always export as application/zip with extension zip, and scripts as the script
          // JSON type with extension json; no setting changes either.
          ae = !(aa.d("application/vnd.google-apps.form"));
          if (!ae) {
            aa.K("application/zip");
            ac.K("zip");
          }
          else {
            ae = !(aa.d("application/vnd.google-apps.script"));
            if (!ae) {
              aa.K("application/vnd.google-apps.script+json");
              ac.K("json");
            }
            else {
              ae = !(aa.d("application/vnd.google-apps.spreadsheet"));
              if (!ae) {
                ac.K(sheetsExportFormat.W());
                ae = !(ac.Nj('.') == 0);
                if (!ae) {
                  ac.O(1);
                }
                ae = !((ad = ac.Nj(',')) != -1);
                if (!ae) {
                  aa.K(ac.NK(ad + 1));
                  ac.C(0, ad);
                }
                else {
                  ae = !(n(ac.W(), "csv") == 0);
                  if (!ae) {
                    aa.K("text/csv");
                  }
                  else {
                    ae = !(n(ac.W(), "ods") == 0);
                    if (!ae) {
                      aa.K("application/vnd.oasis.opendocument.spreadsheet");
                    }
                    else {
                      ae = !(n(ac.W(), "pdf") == 0);
                      if (!ae) {
                        aa.K("application/pdf");
                      }
                      else {
                        ae = !(n(ac.W(), "tsv") == 0);
                        if (!ae) {
                          aa.K("text/tab-separated-values");
                        }
                        else {
                          ae = !(n(ac.W(), "xlsx") == 0);
                          if (!ae) {
                            aa.K("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet");
                          }
                          else {
                            ae = !(n(ac.W(), "zip") == 0);
                            if (!ae) {
                              aa.K("application/zip");
                            }
                            else {
                              throw new ComponentException(202, "Invalid value set for SheetsExportFormat setting.");
                            }
                          }
                        }
                      }
                    }
                  }
                }
              }
              else {
                ae = !(aa.d("application/vnd.google-apps.presentation"));
                if (!ae) {
                  ac.K(slidesExportFormat.W());
                  ae = !(ac.Nj('.') == 0);
                  if (!ae) {
                    ac.O(1);
                  }
                  ae = !((ad = ac.Nj(',')) != -1);
                  if (!ae) {
                    aa.K(ac.NK(ad + 1));
                    ac.C(0, ad);
                  }
                  else {
                    ae = !(n(ac.W(), "odp") == 0);
                    if (!ae) {
                      aa.K("application/vnd.oasis.opendocument.presentation");
                    }
                    else {
                      ae = !(n(ac.W(), "pdf") == 0);
                      if (!ae) {
                        aa.K("application/pdf");
                      }
                      else {
                        ae = !(n(ac.W(), "pptx") == 0);
                        if (!ae) {
                          aa.K("application/vnd.openxmlformats-officedocument.presentationml.presentation");
                        }
                        else {
                          ae = !(n(ac.W(), "txt") == 0);
                          if (!ae) {
                            aa.K("text/plain");
                          }
                          else {
                            throw new ComponentException(202, "Invalid value set for SlidesExportFormat setting.");
                          }
                        }
                      }
                    }
                  }
                }
                else {
                  // Types that are not Google documents clear both outputs, which makes
                  // DownloadFile do a plain download.
                  aa.p();
                  ab.p();
                }
              }
            }
          }
        }
      }
      // The extension gets a leading dot only when one was found; for example, csv becomes .csv.
      ae = !(ac.s() <= 0);
      if (!ae) {
      }
      else {
        ab.K(".");
        ab.j(ac.W());
      }
    }

    private void UploadInChunks(long aa, string ab, string ac) {
      FileReadStream ad;
      string i;
      System.Exception af;
      System.IO.IOException ag;
      bool[] ai;
      // A length of zero sends nothing. The source is the upload stream when set, and otherwise a
      // file: the temp file if one was made for encryption, else the local path. Without a stream
      // or any file, UploadChunk reads from contentBytes.
      bool al = !(aa == 0);
      if (!al) {
      }
      else {
        ad = null;
        // Opening or seeking the file fails with error 638 and closes the file first; failing to
        // seek a stream to startByte gives error 651.
        al = uploadStream != null || localFilePath.u() <= 0 && !(A(ac) > 0);
        if (!al) {
          i = A(ac) > 0 ? ac : this.GetLocalFilePath();
          try {
            ad = new FileReadStream(i);
            al = !(startByte > 0);
            if (!al) {
              ad.rJ(startByte);
            }
          }
          catch (System.Exception ao) {
            af = ao;
            al = !(ad != null);
            if (!al) {
              try {
                ad.Close();
              }
              catch (System.IO.IOException ap) {
                ag = ap;
              }
            }
            throw new ComponentException(638, "Cannot open file \"" + i + "\" for reading.");
          }
        }
        else {
          al = !(uploadStream != null && startByte > 0);
          if (!al) {
            try {
              uploadStream.rJ(startByte);
            }
            catch (System.Exception ar) {
              af = ar;
              throw new ComponentException(651, "Could not seek upload stream to StartByte.");
            }
          }
        }
        // The chunk count rounds up. For example, 26214400 bytes in 10485760-byte chunks gives 2 +
        // 1 = 3 chunks, and a resume at startByte 10485760 starts the counter at chunk 1.
        totalChunks = (int)(aa / fragmentSize) + (int)((aa % fragmentSize == 0) ? 0 : 1);
        currentChunk = (int)(startByte / fragmentSize);
        // UploadChunk moves startByte forward, to the server-reported offset after a partial chunk
        // or to the total length once the upload completes, so this loop ends when the server
        // accepts the last byte.
        while (startByte < aa) {
          try {
            this.UploadChunk(uploadStream != null ? uploadStream : ad, aa, ab, ac);
          }
          catch (ComponentException) {
            al = uploadStream != null || localFilePath.u() <= 0 && A(ac) <= 0 || ad == null;
            if (!al) {
              try {
                ad.Close();
              }
              catch (System.IO.IOException az) {
                ag = az;
              }
            }
            throw;
          }
          currentChunk++;
          // The listener can stop the upload by setting the first element of the array; the file
          // is then closed and error 640 is thrown with startByte left where it stopped.
          ai = new bool[2];

          ai[0] = false;
          OnChunkProgress(currentChunk, totalChunks, ai);

          al = !(ai[0]);
          if (!al) {
            al = uploadStream != null || localFilePath.u() <= 0 && A(ac) <= 0 || ad == null;
            if (!al) {
              try {
                ad.Close();
              }
              catch (System.IO.IOException bd) {
                ag = bd;
              }
            }
            throw new ComponentException(640, "Upload was aborted by user.");
          }
        }
        // On success, the resume state is cleared so the next upload starts from byte 0.
        startByte = 0;
        currentChunk = 0;
        totalChunks = 0;
        al = !(uploadStream != null && TC());
        if (!al) {
          try {
            uploadStream.Close();
          }
          catch (System.Exception aj) {
            throw new ComponentException(651, "Error when closing stream: " + ComponentException.GetMessage(aj));
          }
        }
        al = uploadStream != null || localFilePath.u() <= 0 && A(ac) <= 0 || ad == null;
        if (!al) {
          try {
            ad.Close();
          }
          catch (System.IO.IOException ak) {
            throw new ComponentException(638, "Error when closing file: " + ComponentException.GetMessage(ak));
          }
        }
      }
    }

    private void UploadChunk(IStream aa, long ab, string ac, string ad) {
      ByteBuffer ae = new ByteBuffer();
      // The chunk size is the smaller of fragmentSize and the bytes remaining. For example,
      // 26214400 total with startByte 20971520 gives 5242880.
      int af = (int)((ab - startByte > fragmentSize) ? fragmentSize : ab - startByte);
      int ag = af;
      byte[] ah;
      int ai;
      // Stream or file content is read in a loop until the whole chunk has been collected;
      // in-memory content is sliced from contentBytes at startByte instead.
      bool al = uploadStream == null && localFilePath.u() <= 0 && !(A(ad) > 0);
      if (!al) {
        while (ag > 0) {
          ah = new byte[af];
          ai = 0;
          try {
            ai = aa.PQ(ah, 0, ah.Length);
          }
          catch (System.IO.IOException aj) {
            al = !(uploadStream != null);
            if (!al) {
              throw new ComponentException(651, "Error when reading stream: " + ComponentException.GetMessage(aj));
            }
            else {
              throw new ComponentException(639, "Error when reading file: " + ComponentException.GetMessage(aj));
            }
          }
          ae.n(ah, ai);
          ag -= ai;
        }
      }
      else {
        ae.W(contentBytes.y((int)startByte), af);
      }
      // Sends Content-Length and Content-Range for this slice; for the example above this is bytes
      // 20971520-26214399/26214400.
      this.SetContentRangeHeaders(af, ac, startByte, startByte + ae.d() - 1, ab);
      try {
        absoluteUrl = true;
        SendData(uploadSessionUrl.W(), 5, ae.W(), ae.d(), true);
        // A plain success means the server has the whole upload, so startByte jumps to the total
        // length.
        startByte = ab;
      }
      catch (ComponentException) {
        absoluteUrl = false;
        // A failing request is treated as a partial upload when ReadResumeOffset finds a 308 with
        // a Range value; it then moves startByte forward and returns 0, and any other result
        // rethrows the error.
        al = this.ReadResumeOffset() <= 0;
        if (!al) {
          throw;
        }
      }
    }

    private void UploadWhole(long aa, string ab, string ac) {
      // One request carries everything. For example, 1000 bytes give Content-Range bytes
      // 0-999/1000.
      this.SetContentRangeHeaders(aa, ab, 0, aa - 1, aa);
      bool ad = false;
      bool ae = A(ac) <= 0;
      if (!ae) {
        K(ac);
      }
      else {
        ae = !(uploadStream != null);
        if (!ae) {
          R(uploadStream);
        }
        else {
          ae = !(localFilePath.u() > 0);
          if (!ae) {
            K(this.GetLocalFilePath());
          }
          else {
            ae = !(contentBytes.d() > 0);
            if (!ae) {
              ad = true;
            }
            else {
              // With no file, stream or in-memory content there is nothing to send, and the method
              // returns without a request.
              return;
            }
          }
        }
      }
      try {
        // absoluteUrl makes BuildUrl use the session URL as given, and the finally block clears it
        // whatever the outcome.
        absoluteUrl = true;
        ae = !(ad);
        if (!ae) {
          SendData(uploadSessionUrl.W(), 5, contentBytes.W(), contentBytes.d(), true);
        }
        else {
          SendRequest(uploadSessionUrl.W(), 5, "");
        }
      }
      finally {
        absoluteUrl = false;
      }
    }

    private void ProcessEncryption(string aa, bool ab, byte[] ac, int ad, IStream ae) {
      HttpRequestWriter af = new HttpRequestWriter(null, dny);
      StringHolder ag, ah;
      // When encrypting, the source is picked in this order: the given stream, then the in-memory
      // bytes when the count is positive, then the local file, with aa as the temp file path. When
      // decrypting, aa is the encrypted temp file and the local file is used only when a path is
      // set.
      bool ai = !(ab);
      if (!ai) {
        ai = !(ae != null);
        if (!ai) {
          af.OT(TC());
          af.OU(ae);
          af.v(aa);
        }
        else {
          ai = !(ad > 0);
          if (!ai) {
            af.W(ac);
          }
          else {
            af.B(this.GetLocalFileName());
            af.v(aa);
          }
        }
      }
      else {
        af.B(aa);
        ai = !(A(this.GetLocalFileName()) > 0);
        if (!ai) {
          af.Oa(true);
          af.v(this.GetLocalFileName());
        }
      }
      af.d(this.GetEncryptionAlgorithm());
      // A password takes priority; only without one are the IV and key passed through DecodeBytes
      // and used directly.
      ai = !(encryptionPassword.s() > 0);
      if (!ai) {
        af.Ol(this.GetEncryptionPassword());
      }
      else {
        ag = new StringHolder();
        ah = new StringHolder();
        DecodeBytes(encryptionIv.I(), ag);
        DecodeBytes(encryptionKey.I(), ah);
        af.O(ag.I());
        af.p(ah.I());
      }
      // After decrypting with no local path, the result is placed in contentBytes.
      ai = !(ab);
      if (!ai) {
        af.Eq();
      }
      else {
        af.EE();
        ai = !(localFilePath.u() == 0);
        if (!ai) {
          contentBytes.R(af.C());
        }
      }
      af.Oa(false);
    }

    private int DecodeBytes(byte[] aa, StringHolder ab) {
      int i = 0;
      Deflater j = new Deflater(null, new object());
      j.q(false);
      j.E(aa);
      j.v(8);
      try {
        j.L();
      }
      catch (ComponentException) {
        ab.u(ApiClientBase.Y);
      }
      ab.u(j.v());
      int ac3 = (i);
      return ac3;
    }

    private SymmetricDecryptor CreateDecryptor() {
      StringHolder i = new StringHolder();
      StringHolder j;
      j = new StringHolder();
      // Key and IV come from DeriveKeyAndIv. Every algorithm uses CBC with PKCS7, and numbers 0 to
      // 9 each select one decryptor class; the last value passed is 128 for 0 and 9, none for 6,
      // and 64 for the rest.
      DeriveKeyAndIv(i, j);
      SymmetricDecryptor k;
      bool ad = !(encryptionAlgorithm == 0);
      if (!ad) {
        k = new AesDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 128);
      }
      else {
        ad = !(encryptionAlgorithm == 1);
        if (!ad) {
          k = new BlowfishDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
        }
        else {
          ad = !(encryptionAlgorithm == 2);
          if (!ad) {
            k = new Cast5Decryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
          }
          else {
            ad = !(encryptionAlgorithm == 3);
            if (!ad) {
              k = new DesDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
            }
            else {
              ad = !(encryptionAlgorithm == 4);
              if (!ad) {
                k = new IdeaDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
              }
              else {
                ad = !(encryptionAlgorithm == 5);
                if (!ad) {
                  k = new Rc2Decryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
                }
                else {
                  ad = !(encryptionAlgorithm == 6);
                  if (!ad) {
                    k = new Rc4Decryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7);
                  }
                  else {
                    ad = !(encryptionAlgorithm == 7);
                    if (!ad) {
                      k = new XxteaDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
                    }
                    else {
                      ad = !(encryptionAlgorithm == 8);
                      if (!ad) {
                        k = new TripleDesDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 64);
                      }
                      else {
                        ad = !(encryptionAlgorithm == 9);
                        if (!ad) {
                          k = new TwofishDecryptor(i.I(), j.I(), System.Security.Cryptography.CipherMode.CBC, System.Security.Cryptography.PaddingMode.PKCS7, 128);
                        }
                        else {
                          // An algorithm number outside 0 to 9 gives error 2801.
                          throw new ComponentException(2801, "Error when get decryptor.");
                        }
                      }
                    }
                  }
                }
              }
            }
          }
        }
      }
      return k;
    }

    private void DeriveKeyAndIv(StringHolder aa, StringHolder ab) {
      KeyDerivation i = new KeyDerivation();
      byte[] j = null;
      byte[] ad = null;
      // When both key and IV are set they are used, after DecodeBytes, and the password is
      // ignored. Otherwise sizes depend on the algorithm; for example, 0 gives a 32-byte key with
      // a 16-byte IV, 8 gives 24 and 8, and 6 gives 256 and 0. A number outside 0 to 9 leaves both
      // arrays null.
      bool af = !(encryptionKey.s() > 0 && encryptionIv.s() > 0);
      if (!af) {
        DecodeBytes(encryptionKey.I(), aa);
        DecodeBytes(encryptionIv.I(), ab);
      }
      else {
        i.E(encryptionPassword.W());
        af = !(encryptionAlgorithm == 0);
        if (!af) {
          j = new byte[32];
          ad = new byte[16];
        }
        else {
          af = !(encryptionAlgorithm == 1);
          if (!af) {
            j = new byte[56];
            ad = new byte[8];
          }
          else {
            af = !(encryptionAlgorithm == 2);
            if (!af) {
              j = new byte[16];
              ad = new byte[8];
            }
            else {
              af = !(encryptionAlgorithm == 3);
              if (!af) {
                j = new byte[8];
                ad = new byte[8];
              }
              else {
                af = !(encryptionAlgorithm == 4);
                if (!af) {
                  j = new byte[16];
                  ad = new byte[8];
                }
                else {
                  af = !(encryptionAlgorithm == 5);
                  if (!af) {
                    j = new byte[16];
                    ad = new byte[8];
                  }
                  else {
                    af = !(encryptionAlgorithm == 6);
                    if (!af) {
                      j = new byte[256];
                      ad = new byte[0];
                    }
                    else {
                      af = !(encryptionAlgorithm == 7);
                      if (!af) {
                        j = new byte[16];
                        ad = new byte[8];
                      }
                      else {
                        af = !(encryptionAlgorithm == 8);
                        if (!af) {
                          j = new byte[24];
                          ad = new byte[8];
                        }
                        else {
                          af = !(encryptionAlgorithm == 9);
                          if (!af) {
                            j = new byte[32];
                            ad = new byte[16];
                          }
                        }
                      }
                    }
                  }
                }
              }
            }
          }
        }
        try {
          // Any failure while deriving the values is turned into error 2801.
          i.u(10, j, ad, false);
          aa.u(j);
          ab.u(ad);
        }
        catch (System.Exception) {
          throw new ComponentException(2801, "Error when get key and iv.");
        }
      }
    }

    private void CreateTempFile(StringHolder aa) {
      LocalFile i = null;
      string j = "";
      // The temp file is made under TempPath and its name is returned through aa.
      i = LocalFile.O(tempPath.W());
      j = i.d();
      i.E();
      aa.K(j);
    }

    private void CheckLocalFileReadable() {
      LocalFile i;
      bool ab = !(localFilePath.u() > 0);
      if (!ab) {
        i = new LocalFile(this.GetLocalFilePath());
        ab = i.O();
        if (!ab) {
          throw new ComponentException(638, "Cannot open file \"" + this.GetLocalFilePath() + "\" for reading.");
        }
      }
    }

    private void CheckOverwrite() {
      // Throws error 610 only when Overwrite is off and the local file already exists.
      bool aa = overwrite || !new LocalFile(this.GetLocalFilePath()).O();
      if (!aa) {
        throw new ComponentException(610, "LocalFile exists and Overwrite is set to False.");
      }
    }

    private long GetUploadLength() {
      LocalFile ab;
      long ac;
      // The length comes from the first source present: the upload stream (0 when reading its
      // length throws an IOException), then the in-memory bytes, then the local file (0 when the
      // file check fails), and otherwise 0.
      bool ad = !(uploadStream != null);
      if (!ad) {
        try {
          ac = uploadStream.ro();
        }
        catch (System.IO.IOException) {
          ac = 0;
        }
      }
      else {
        ad = !(contentBytes.d() != 0);
        if (!ad) {
          ac = contentBytes.d();
        }
        else {
          ad = !(localFilePath.u() != 0);
          if (!ad) {
            ab = new LocalFile(this.GetLocalFilePath());
            ad = ab.O();
            if (!ad) {
              ac = 0;
            }
            else {
              ac = ab.g();
            }
          }
          else {
            ac = 0;
          }
        }
      }
      return ac;
    }

    private long GetFileLength(string aa) {
      LocalFile ab;
      long ac;
      // An empty name or a file that fails the check gives 0 rather than an error.
      bool ad = A(aa) <= 0;
      if (!ad) {
        ab = new LocalFile(aa);
        ad = ab.O();
        if (!ad) {
          ac = 0;
        }
        else {
          ac = ab.g();
        }
      }
      else {
        ac = 0;
      }
      return ac;
    }

    private void DeleteTempFile(string aa) {
      bool ac = aa != null && aa.Length != 0;
      if (!ac) {
      }
      else {
        // Errors while deleting are ignored, so clean-up never hides the result of the transfer.
        try {
          new LocalFile(aa).E();
        }
        catch (System.Exception) {
        }
      }
    }

    private void ResetRequestWriter() {
      // Clears any earlier body and sets the options again; ResetResponseReader does the same for
      // the reply reader.
      requestWriter.Reset();
      requestWriter.SetEngineOption(true);
      requestWriter.SetEngineMode(3);
    }

    private void WriteOptional(StructuredWriter aa, string ab, string ac, int ad) {
      // The property is written only when both its name and its value are non-empty, so empty
      // metadata is left out of the JSON instead of being sent as "".
      bool ae = !(ab != null && A(ab) > 0 && ac != null && A(ac) > 0);
      if (!ae) {
        aa.WritePropertyValue(ab, ac, ad);
      }
    }

    private void WriteArray(StructuredWriter aa, string ab, StringList ac, int ad) {
      int ae;
      // Writes nothing for a null or empty list, and otherwise writes an array with one token per
      // item in list order.
      bool af = !(ab != null && A(ab) > 0 && ac != null && ac.C() != 0);
      if (!af) {
        aa.WritePropertyName(ab);
        aa.WriteStartArray();
        ae = 0;
        while (ae < ac.C()) {
          aa.WriteToken(ac.u(ae), ad);
          ae++;
        }
        aa.WriteEndArray();
      }
    }

    private void ResetResponseReader() {
      responseReader.Reset();
      responseReader.SetEngineOption(true);
      responseReader.SetEngineMode(3);
    }

    /// <summary>
    /// Reads the current X text and compares it with true after m(); any other value, including
    /// empty, gives false.
    /// </summary>
    private bool ReadBool() {
      StringHolder aa = new StringHolder();
      aa.K(this.GetXText());
      aa.m();
      bool ab = aa.d("true");
      return ab;
    }

    private long ReadLong() {
      StringHolder aa = new StringHolder();
      aa.K(this.GetXText());
      long ab = aa.g();
      return ab;
    }

    private void SelectIndexed(string aa, int ab) {
      // Selects the element at a one-based index; for example, a path ending /parents with index 2
      // selects /parents/[2].
      StringHolder ac = new StringHolder();
      ac.K(aa);
      ac.j("/[");
      ac.E(ab);
      ac.q(']');
      this.SetXPath(ac.W());
    }

    private bool PathExists(string aa) {
      bool ab = responseReader.MatchesPattern(aa);
      return ab;
    }

    private bool ChildExists(string aa, string ab) {
      // Joins the base path and the child suffix; the reader stays pointed at the matched path,
      // which is what lets callers read the value right after the check.
      StringHolder ac = new StringHolder();
      ac.K(aa);
      ac.j(ab);
      bool ad = responseReader.MatchesPattern(ac.W());
      return ad;
    }

    private void PrepareDownloadTarget(bool aa) {
      // Decryption applies only to direct downloads with key material set. Then a download stream
      // is wrapped in an EncryptingStream with a new decryptor, and otherwise the content goes to
      // a temp file. Without decryption, the content goes to the stream or the local file when
      // either is set.
      bool ab = !aa || !(encryptionPassword.s() > 0 || encryptionIv.s() > 0 || encryptionKey.s() > 0);
      if (!ab) {
        ab = !(downloadStream != null);
        if (!ab) {
          A(new EncryptingStream(downloadStream, this.CreateDecryptor()));
        }
        else {
          ab = !(downloadTempFile.s() == 0);
          if (!ab) {
            ab = !(startByte > 0);
            // A resumed encrypted download needs the temp file from the earlier attempt and gives
            // error 643 without one; a fresh download creates a temp file.
            if (!ab) {
              throw new ComponentException(643, "DownloadTempFile must be specified when resuming download of an encrypted file.");
            }
            this.CreateTempFile(downloadTempFile);
          }
          C(downloadTempFile.W());
        }
      }
      else {
        ab = !(downloadStream != null);
        if (!ab) {
          A(downloadStream);
        }
        else {
          ab = !(localFilePath.u() > 0);
          if (!ab) {
            C(this.GetLocalFileName());
          }
        }
      }
    }

    private void SetContentRangeHeaders(long aa, string ab, long ac, long ad, long ae) {
      // Writes the two headers as one block, for example Content-Length: 1000 followed by
      // Content-Range: bytes 0-999/1000, and passes the content type on through EX.
      StringHolder af = new StringHolder();
      af.K("Content-Length: ");
      af.t(aa);
      af.j("\r\nContent-Range: bytes ");
      af.t(ac);
      af.q('-');
      af.t(ad);
      af.q('/');
      af.t(ae);
      af.j("\r\n");
      this.tU(af.W());
      EX(ab);
    }

    private void MergeQueryFilters() {
      StringHolder aa = new StringHolder();
      // Walks requestParams backwards, wraps each q value in parentheses, joins them with and, and
      // removes the old entries. For example, q1 and q2 give (q2) and (q1), added back as one q. q
      // entries from queryFilters are then joined onto it, giving ((q2) and (q1)) and (f). Other
      // filters are set by name, replacing any request parameter of the same name.
      int ab = requestParams.g() - 1;
      DraftState ac;
      int ad;
      DraftState ae;
      StringHolder af;
      bool ag;
      while (ab >= 0) {
        ac = ((DraftState)(requestParams.p(ab)));
        ag = B(ac.GetPrimaryText(), "q") == 0;
        if (!ag) {
        }
        else {
          ag = aa.s() <= 0;
          if (!ag) {
            aa.j(" and ");
          }
          aa.q('(');
          aa.j(ac.GetSecondaryText());
          aa.q(')');
          requestParams.j(ab);
        }
        ab--;
      }
      ad = -1;
      // ad keeps the index of the merged q entry so that q filters can be joined onto it; -1 means
      // there is no q yet.
      ag = !(aa.s() <= 0);
      if (!ag) {
      }
      else {
        ad = requestParams.g();
        SetParam(requestParams, "q", aa.W());
      }
      // The first q filter with no q already present becomes a new entry, and later q filters are
      // joined onto that entry.
      for (ab = 0; ab < queryFilters.g(); ab++) {
        ac = ((DraftState)(queryFilters.p(ab)));
        ag = !(B(ac.GetPrimaryText(), "q") == 0);
        if (!ag) {
          ag = !(ad >= 0);
          if (!ag) {
            ag = A(ac.GetSecondaryText()) <= 0;
            if (!ag) {
              ae = ((DraftState)(requestParams.p(ad)));
              af = new StringHolder();
              af.q('(');
              af.j(ae.GetSecondaryText());
              af.j(") and (");
              af.j(ac.GetSecondaryText());
              af.q(')');
              ae.SetSecondaryText(af.W());
            }
            continue;
          }
          else {
            ad = requestParams.g();
          }
        }
        SetParam(requestParams, ac.GetPrimaryText(), ac.GetSecondaryText());
      }
    }

    private void BuildUrl(string aa, StringHolder ab) {
      this.MergeQueryFilters();
      StringHolder ac;
      bool ad;
      int ae;
      DraftState af;
      bool ag = absoluteUrl;
      if (!ag) {
        ab.K(hostName.W());
        ag = !(ab.y("/"));
        if (!ag) {
          ab.C(0, ab.s() - 1);
        }
      }
      else {
        ab.p();
      }
      ab.j(aa);
      ab.h();
      ac = new StringHolder();
      ad = false;
      for (ae = 0; ae < requestParams.g(); ae++) {
        af = ((DraftState)(requestParams.p(ae)));
        // omitQuery drops every q parameter.
        ag = !omitQuery || B(af.GetPrimaryText(), "q") != 0;
        if (!ag) {
        }
        else {
          ac.p();
          ac.Nd(af.GetPrimaryText());
          ac.q('=');
          // A parameter whose name= already appears in the URL is skipped, so a session URL's own
          // query parameters are not repeated. The first one added starts with ? unless the URL
          // already has one, and the rest start with &.
          ag = !(ab.NE(ac.W()));
          if (!ag) {
            continue;
          }
          ab.q(!ad && ab.Nj('?') < 0 ? '?' : '&');
          ab.j(ac.W());
          ab.Nd(af.GetSecondaryText());
          ad = true;
        }
      }
    }

    private void SendRequest(string aa, int ab, string ac) {
      // SendRequest asks for the reply to be parsed; SendText with false, as used for downloads
      // and exports, skips parsing.
      this.SendText(aa, ab, ac, true);
    }

    private void SendText(string aa, int ab, string ac, bool ad) {
      SendBytes(aa, ab, U.X(ac), ad);
    }

    private void SendBytes(string aa, int ab, byte[] ac, bool ad) {
      SendData(aa, ab, ac, ac.Length, ad);
    }

    private void SendData(string aa, int ab, byte[] ac, int ad, bool ae) {
      StringHolder af = new StringHolder();
      // The finally block always runs: outside multiRequest the raw logs are cleared first so they
      // hold only this exchange. The exchange is then added to the logs, and the request state is
      // reset.
      try {
        BuildUrl(aa, af);
        this.Ew(af.W());
        I(ac, 0, ad);
        ExecuteRequest(ab, ae);
      }
      finally {
        bool ag = multiRequest;
        if (!ag) {
          this.ClearRawLog();
        }
        this.AppendRawLog(multiRequest);
        this.ClearRequestState();
      }
    }

    private void ExecuteRequest(int aa, bool ab) {
      ComponentException ac = null;
      StringHolder ae;
      bool af;
      try {
        try {
          // Kind 7 is sent as PATCH with the base kind 5, and the PATCH verb is cleared again
          // whatever the outcome.
          af = !(aa == 7);
          if (!af) {
            this.tM("PATCH");
            aa = 5;
          }
          this.Ek(aa);
        }
        catch (ComponentException ad) {
          ac = ad;
        }
      }
      finally {
        this.tM("");
      }
      ae = new StringHolder();
      // A failed request with a body, and a code other than 301, is turned into an API error;
      // otherwise the original exception is rethrown.
      af = !(ac != null);
      if (!af) {
        GetResponseText(ae);
        af = !(ae.s() > 0 && ac.L() != 301);
        if (!af) {
          this.ThrowApiError(ae);
        }
        else {
          throw ac;
        }
      }
      // A reply that is not parsed leaves responseReader holding the previous reply.
      af = !(ab);
      if (!af) {
        GetResponseText(ae);
        this.ParseResponse(ae);
      }
    }

    private void ClearRequestState() {
      // Does nothing while batchActive is set; otherwise it clears the flags, parameters and the
      // targets set for the last request.
      bool aa = batchActive;
      if (!aa) {
        absoluteUrl = false;
        omitQuery = false;
        requestParams.Clear();
        C("");
        K("");
        base.v(null);
        y(null);
      }
    }

    private void ParseResponse(StringHolder aa) {
      this.ResetResponseReader();
      // An empty body leaves the reader reset, so later path checks find nothing; otherwise the
      // reader is pointed at /json.
      bool ab = !(aa.s() == 0);
      if (!ab) {
      }
      else {
        responseReader.SetOutputName(aa.W());
        responseReader.Process();
        responseReader.SetEngineText("/json");
      }
    }

    private void ThrowApiError(StringHolder aa) {
      StringHolder ab = new StringHolder();
      this.ResetResponseReader();
      // A body that cannot be parsed becomes error 605 with the raw text. Otherwise the message
      // comes from /json/error/message, or from the raw text when that path cannot be read.
      try {
        responseReader.SetOutputName(aa.W());
        responseReader.Process();
      }
      catch (ComponentException) {
        throw new ComponentException(605, aa.W());
      }
      try {
        responseReader.SetEngineText("/json/error/message");
        ab.K(responseReader.GetErrorText());
      }
      catch (System.Exception) {
        ab.u(aa.I());
      }
      // Messages containing Invalid Credentials or Login Required are reported as error 602, and
      // all others as 605.
      bool ae = !(ab.NE("Invalid Credentials") || ab.NE("Login Required"));
      if (!ae) {
        throw new ComponentException(602, ab.W());
      }
      else {
        throw new ComponentException(605, ab.W());
      }
    }

    private int ReadResumeOffset() {
      StringHolder ab = new StringHolder();
      StringHolder ac = new StringHolder();
      // Returns 0 and moves startByte forward only when 308 is found past the start of the status
      // text and a Range value with a hyphen follows. For example, a Range ending -10485759 sets
      // startByte to 10485760. Any other case returns 605, which UploadChunk treats as a failure.
      ac.K(cQ());
      int ad;
      bool af = !(ac.z("308") > 0);
      if (!af) {
        ab.K(cr());
        ad = ab.z("Range:");
        af = !(ad > 0);
        if (!af) {
          ab.C((ad + 6), ab.s());
          ad = ab.z("-");
          af = !(ad > 0);
          if (!af) {
            ab.C((ad + 1), ab.Nj('\r'));
            startByte = ab.g() + 1;
            return 0;
          }
        }
      }
      return 605;
    }

    private void GetResponseText(StringHolder aa) {
      byte[] ab = cg();
      // Skips a leading UTF-8 byte order mark before turning the bytes into text.
      bool ac = !(BomMatcher.I(ab, utf8Bom));
      if (!ac) {
        aa.K(U.F(ab, utf8Bom.Length, ab.Length - utf8Bom.Length));
      }
      else {
        aa.K(U.F(ab));
      }
    }

    private void StoreResponseBytes() {
      byte[] aa = cg();
      contentBytes.R(aa);
    }

    private int FindParam(ItemList aa, string ab) {
      // Returns the index of the first parameter whose name matches by n(), or -1.
      int ac = 0;
      while (ac < aa.g()) {
        DraftState ad = ((DraftState)(aa.p(ac)));
        bool af = !(n(ab, ad.GetPrimaryText()) == 0);
        if (!af) {
          return ac;
        }
        ac++;
      }
      return -1;
    }

    private void SetParam(ItemList aa, string ab, int ac) {
      // Turns the number into text and stores it through the string form.
      StringHolder ad = new StringHolder();
      ad.E(ac);
      SetParam(aa, ab, ad.W());
    }

    private void SetParam(ItemList aa, string ab, string ac) {
      int ad;
      DraftState ae, af;
      // Null or empty names are ignored. A name already present gets its value replaced, except q,
      // which always adds a new entry so MergeQueryFilters can join several of them.
      bool ag = ab != null && A(ab) != 0;
      if (!ag) {
      }
      else {
        ad = FindParam(aa, ab);
        ag = !(ad >= 0 && B(ab, "q") != 0);
        if (!ag) {
          ae = ((DraftState)(aa.p(ad)));
          ae.SetSecondaryText(ac);
        }
        else {
          af = new DraftState();
          af.SetPrimaryText(ab);
          af.SetSecondaryText(ac);
          aa.Add(af);
        }
      }
    }

    private void SplitList(string aa, string ab, StringList ac) {
      this.SplitValues(aa, ab, ac, true, false, false);
    }

    private void SplitValues(string aa, string ab, StringList ac, bool ad, bool ae, bool af) {
      StringTokenizer ag;
      StringHolder ah;
      // Empty input leaves the list untouched. Otherwise the list is emptied and refilled from the
      // tokens; SplitList passes true, false, false, so empty tokens are skipped and a token is
      // added only when the lookup in the list does not find it.
      bool ai = !(A(aa) == 0);
      if (!ai) {
      }
      else {
        ag = new StringTokenizer(aa, ab, false);
        ag.L(!ae);
        ac.K();
        ah = new StringHolder();
        while (ag.K()) {
          ah.K(ag.R());
          ai = !(ad);
          if (!ai) {
            ah.h();
            ai = ae || ah.s() != 0;
            if (!ai) {
              continue;
            }
          }
          ai = af || !(ac.W(ah.W()) >= 0);
          if (!ai) {
          }
          else {
            ac.q(ah.W());
          }
        }

      }
    }

    private void JoinList(StringList aa, string ab, StringHolder ac) {
      int ad;
      // The separator goes only between items. For example, [a, b] with , appends a,b, and an
      // empty list appends nothing.
      bool ae = !(aa.C() == 0);
      if (!ae) {
      }
      else {
        ad = 0;
        while (ad < aa.C()) {
          ae = !(ad <= 0);
          if (!ae) {
          }
          else {
            ac.j(ab);
          }
          ac.j(aa.u(ad));
          ad++;
        }
      }
    }

    private void RequireValue(string aa, string ab) {
      // Null and empty values both give error 202 with the caller's message.
      bool ac = (aa == null || A(aa) == 0);
       if (ac) {
         throw new ComponentException(202, ab);
       }
    }

    private void AppendRawRequest(StringHolder aa) {
      // Both raw-log builders throw error 631 when lX() is false; AppendRawLog checks lX() first,
      // so it reaches them only when logging is on.
      bool ad = lX();
      if (!ad) {
        throw new ComponentException(631, "You must set TransferredRequest to On first.");
      }
      aa.j((base.J != null ? TextCodec.Ro(base.J) : "") + TextCodec.Ro(dsy.E()));
    }

    private void AppendRawResponse(StringHolder aa) {
      bool ab = lX();
      if (!ab) {
        throw new ComponentException(631, "You must set TransferredRequest to On first.");
      }
      aa.j(cQ() + "\r\n" + cr() + "\r\n" + TextCodec.RA(cg()));
    }

    private void ClearRawLog() {
      // Clears both logs only when lX() is true.
      bool aa = lX();
      if (!aa) { }
      else {
        rawRequest.p();
        rawResponse.p();
      }
    }

    private void AppendRawLog(bool aa) {
      // Without multiRequest the entries are added with no markers; with it, each request and each
      // response is wrapped in BEGIN and END lines so several exchanges can be told apart.
      bool ab = lX();
      if (!ab) { }
      else {
        ab = !(aa);
        if (!ab) {
          rawRequest.j("*********BEGIN REQUEST*********\r\n");
        }
        AppendRawRequest(rawRequest);
        ab = !(aa);
        if (!ab) {
          rawRequest.j("\r\n*********END REQUEST*********\r\n");
          rawResponse.j("*********BEGIN RESPONSE*********\r\n");
        }
        this.AppendRawResponse(rawResponse);
        ab = !(aa);
        if (!ab) {
          rawResponse.j("\r\n*********END RESPONSE*********\r\n");
        }
      }
    }

    public void OnLog(string aa, string ab, bool ac, string ad, int ae) {
      // Each event method forwards only when a listener was captured in the constructor and is
      // otherwise silent.
      bool af = !(listener != null);
      if (!af) {
        listener.OnLog(aa, ab, ac, ad, ae);
      }
    }

    public override void OnError(int aa, string ab) {
      bool ac = !(listener != null);
      if (!ac) {
        listener.OnError(aa, ab);
      }
    }

    public override void OnWarning(int aa, string ab) {
      bool ac = !(listener != null);
      if (!ac) {
        listener.OnWarning(aa, ab);
      }
    }
    public override void OnStart(int aa) {
      bool ab = !(listener != null);
      if (!ab) {
        listener.OnStart(aa);
      }
    }
    public override void OnStatus(int aa, string ab) {
      bool ac = !(listener != null);
      if (!ac) {
        listener.OnStatus(aa, ab);
      }
    }
    public void OnChunkProgress(int aa, int ab, bool[] ac) {
      bool ad = !(listener != null);
      if (!ad) {
        listener.OnChunkProgress(aa, ab, ac);
      }
    }

    public override void OnMessage(string aa, string ab) {
      bool ac = !(listener != null);
      if (!ac) {
        listener.OnMessage(aa, ab);
      }
    }

    public void OnResourceInfo(string aa, int ab, int ac, string ad, string ae, bool af) {
      bool ag = !(listener != null);
      if (!ag) {
        listener.OnResourceInfo(aa, ab, ac, ad, ae, af);
      }
    }

    public void OnResourceReceived(string aa, string ab, string ac, string ad, int ae, string af, string ag, string ah, long ai, bool aj) {
      bool ak = !(listener != null);
      if (!ak) {
        listener.OnResourceReceived(aa, ab, ac, ad, ae, af, ag, ah, ai, aj);
      }
    }
    public override void OnFileEvent(string aa, string ab, string ac, string ad, string ae, bool af) {
      bool ag = !(listener != null);
      if (!ag) {
        listener.OnFileEvent(aa, ab, ac, ad, ae, af);
      }
    }

    public override void OnUrl(string aa) {
      // OnUrl and OnBytes cast the listener to IDriveTransferObserver, so a listener that does not
      // also implement that interface makes these two calls throw.
      bool ab = !(listener != null);
      if (!ab) {
        ((IDriveTransferObserver)listener).OnUrl(aa);
      }
    }

    public override void OnBytes(byte[] aa, string ab, string ac, string ad, bool[] ae) {
      bool af = !(listener != null);
      if (!af) {
        ((IDriveTransferObserver)listener).OnBytes(aa, ab, ac, ad, ae);
      }
    }

    public override void OnProgressPercent(int aa) {
      bool ab = !(listener != null);
      if (!ab) {
        listener.OnProgressPercent(aa);
      }
    }

    public override void OnNamedValue(string aa, int ab, string ac) {
      bool ad = !(listener != null);
      if (!ad) {
        listener.OnNamedValue(aa, ab, ac);
      }
    }

    public void OnPermissionEvent(string aa, string ab, string ac, int ad) {
      bool ae = !(listener != null);
      if (!ae) {
        listener.OnPermissionEvent(aa, ab, ac, ad);
      }
    }

    public override void OnDataChunk(int aa, long ab, int ac, byte[] ad) {
      bool ae = !(listener != null);
      if (!ae) {
        listener.OnDataChunk(aa, ab, ac, ad);
      }
    }

    /// <summary>
    /// The three bytes of the UTF-8 byte order mark that GetResponseText removes.
    /// </summary>
    private static byte[] utf8Bom = new byte[]{0xef, 0xbb, 0xbf};

  }

}
