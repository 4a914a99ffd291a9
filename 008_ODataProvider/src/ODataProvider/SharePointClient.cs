/*
 * Manages documents in a SharePoint document library over two channels. Form-encoded RPC posts to
 * the site's author.dll endpoint handle upload, folder creation, check-in and check-out, delete,
 * copy and metadata requests. SOAP calls to the Lists and Versions services handle library-name
 * lookup, document ID lookup, version listing and SOAP check-in and check-out. Most public
 * operations first call EnsureLibrary to obtain a cached libraryPath, then build request text in
 * the shared requestBuilder and rpcRequest buffers, send it through SendRpcRequest and check it
 * with CheckRpcResponse. Settings and results are read and written by name through
 * ResolveAttribute. When a password, or a key and IV, is set, uploads are encrypted into a temp
 * file before sending, and downloads are decrypted either through a DecryptingStream or from a
 * temp file after the transfer.
 */
using System;
using System.Security.Cryptography;

namespace ODataProvider
{
	internal sealed class SharePointClient : SharePointSoapClient
	{
		/// <summary>
		/// Sent as the checkoutToLocal SOAP parameter; it only matters when useSoap is true.
		/// </summary>
		private bool checkOutToLocal;
		/// <summary>
		/// When true, CheckInDocument and CheckOutDocument use the Lists SOAP service instead of
		/// RPC; the other operations always use RPC.
		/// </summary>
		private bool useSoap;
		private bool includeOrderById;
		private bool includeFieldsWithViewId;
		private bool allowTransferEventOnly;
		/// <summary>
		/// The constructor sets -1, which means CheckInViaSoap omits the CheckinType parameter
		/// entirely.
		/// </summary>
		private int checkInType;
		/// <summary>
		/// A value of -1 makes the DocumentField* attributes read fieldTable; zero or more selects
		/// that entry of documentFields.
		/// </summary>
		private int documentIndex;
		/// <summary>
		/// Set by SetMethodName so the next SendRpcRequest attaches the local file as the body;
		/// every send clears it again.
		/// </summary>
		private bool uploadPending;
		/// <summary>
		/// When true, library and folder names are looked up in the site's list collection; when
		/// false, they are used as given after dropping characters outside 1..128.
		/// </summary>
		private bool resolveLibraryNames;
		private bool storeDocumentList;
		/// <summary>
		/// Index 0 to 9 that selects both the key and IV sizes in DeriveKeyAndIv and the cipher
		/// class in CreateCipher.
		/// </summary>
		private int encryptionAlgorithm;
		/// <summary>
		/// Holds the number after "&lt;li&gt;status=" in the last checked RPC response, or 0 when
		/// that marker is absent.
		/// </summary>
		private int rpcStatusCode;
		/// <summary>
		/// When positive, DownloadFile asks the server for the bytes from this offset onward with a
		/// Range header.
		/// </summary>
		private long resumeOffset;
		/// <summary>
		/// Set to true while EnsureLibrary performs its internal lookups, which mutes the array and
		/// data-block callbacks for that time.
		/// </summary>
		public bool suppressCallbacks;
		/// <summary>
		/// The owner, when it implements IJsonFieldWriter, receives every forwarded event;
		/// otherwise the events are dropped.
		/// </summary>
		private IJsonFieldWriter listener = null;
		private ByteBuffer libraryName = new ByteBuffer();
		private ByteBuffer rawEntry = new ByteBuffer();
		private ByteBuffer subfolder = new ByteBuffer();
		private ByteBuffer pagingId = new ByteBuffer();
		private ByteBuffer scope = new ByteBuffer();
		private ByteBuffer docMetaInfo = new ByteBuffer();
		private ByteBuffer docComment = new ByteBuffer();
		private ByteBuffer rowLimit = new ByteBuffer();
		private ByteBuffer libraryPath = new ByteBuffer();
		private ByteBuffer viewId = new ByteBuffer();
		private ByteBuffer lastModified = new ByteBuffer();
		private ByteBuffer query = new ByteBuffer();
		/// <summary>
		/// Holds the query string sent as ListItemCollectionPositionNext; SetPagingId keeps it in
		/// step with pagingId.
		/// </summary>
		private ByteBuffer pagingPosition = new ByteBuffer();
		private ObjectList2 versions = new ObjectList2();
		private ObjectList2 documentFields = new ObjectList2();
		private ByteBuffer rpcResponse = new ByteBuffer();
		private ByteBuffer rpcRequest = new ByteBuffer();
		/// <summary>
		/// These buffers are shared by every operation, so each call overwrites the request and
		/// response text of the previous call.
		/// </summary>
		private ByteBuffer requestBuilder = new ByteBuffer();
		private ByteBuffer documentId = new ByteBuffer();
		/// <summary>
		/// Source of the local file name; SendMessage and GetSoapVersion read names back from it.
		/// </summary>
		private LocalFileInfo localFile = new LocalFileInfo();
		/// <summary>
		/// When set, DownloadFile fetches this URL instead of building one from the library path,
		/// then clears it after the download completes.
		/// </summary>
		private ByteBuffer versionUrl = new ByteBuffer();
		/// <summary>
		/// The Document* lists are read by index through GetListEntry, which returns an empty
		/// string for any index outside the list.
		/// </summary>
		private StringList documentFileNames = new StringList();
		private StringList documentFileReferences = new StringList();
		private StringList documentCreated = new StringList();
		private StringList documentModified = new StringList();
		private StringList documentAuthors = new StringList();
		private StringList documentCheckedOutBy = new StringList();
		private StringList documentSourceControlVersions = new StringList();
		private StringList documentIsFolder = new StringList();
		private NameValueTable fieldTable = new NameValueTable();
		private ByteBuffer encryptionKey = new ByteBuffer();
		private ByteBuffer encryptionIv = new ByteBuffer();
		private ByteBuffer encryptionPassword = new ByteBuffer();
		/// <summary>
		/// Base passed to FileProbe in ReadTempPath when encryption needs an intermediate file.
		/// </summary>
		private ByteBuffer tempPath = new ByteBuffer();
		/// <summary>
		/// Destination of the encrypted bytes when a download is decrypted after the transfer; it
		/// must be set before resuming an encrypted download.
		/// </summary>
		private ByteBuffer downloadTempFile = new ByteBuffer();

		/// <summary>
		/// The owner doubles as the event listener if it implements IJsonFieldWriter.
		/// </summary>
		public SharePointClient(object owner, object container)
			: base(owner, container)
		{
			if (owner is IJsonFieldWriter)
			{
				this.listener = (IJsonFieldWriter)owner;
			}

			// If Reset throws a DirectoryException, the default assignments below are skipped and
			// the exception is not propagated.
			try
			{
				this.Reset();
				resolveLibraryNames = true;
				checkOutToLocal = false;
				useSoap = false;
				checkInType = -1;
				storeDocumentList = false;
			}
			catch (DirectoryException)
			{
			}
		}

		/// <summary>
		/// Returns the version entries filled by SetMethodNamespace, empty after Reset.
		/// </summary>
		public ObjectList2 GetResponseText()
		{
			return this.versions;
		}

		/// <summary>
		/// Used as the upload source path in SendRpcRequest and as the download destination in
		/// DownloadFile.
		/// </summary>
		public string SendMessage()
		{
			return localFile.l();
		}

		/// <summary>
		/// Used as the local name in ValidateFileNames, as the plaintext input when encrypting an
		/// upload, and as the output when decrypting a download.
		/// </summary>
		public string GetSoapVersion()
		{
			return localFile.s();
		}

		private string GetLibraryName()
		{
			return this.libraryName.l();
		}

		/// <summary>
		/// Resolves the path lazily in the same way as EnsureLibrary, but without the library-name
		/// check or callback suppression; if the lookup yields nothing, the library name itself
		/// becomes the path.
		/// </summary>
		private string GetLibraryPath()
		{
			if (this.libraryPath.b() == 0)
			{
				this.ResolveLibraryPath(this.libraryName.l(), this.libraryPath);

				if (this.libraryPath.b() == 0)
				{
					this.libraryPath.O(this.libraryName.l());
				}
			}

			return this.libraryPath.l();
		}

		public void HasNode(string fileName)
		{
			localFile.W(fileName);
		}

		/// <summary>
		/// Returns encryptionAlgorithm, which TransformStream passes to RequestWriter.
		/// </summary>
		public int GetParameterList()
		{
			return encryptionAlgorithm;
		}

		public string GetRequestText()
		{
			return encryptionKey.l();
		}

		public void SetEncryptionKey(string key)
		{
			encryptionKey.O(key);
		}

		/// <summary>
		/// Despite its name, this reads the encryption IV; SetSiteUrl below stores it.
		/// </summary>
		public string GetItemCount()
		{
			return this.encryptionIv.l();
		}

		public void SetSiteUrl(string iv)
		{
			this.encryptionIv.O(iv);
		}

		public string GetResultValue()
		{
			return encryptionPassword.l();
		}

		public string GetNodeCount()
		{
			return tempPath.l();
		}

		public void SetTempPath(string path)
		{
			tempPath.O(path);
		}

		/// <summary>
		/// Keeps pagingPosition in step with the id. An empty id clears the position. With an
		/// existing position, the text through "p_ID=" is kept, the new id is put after it, and the
		/// remainder from the next "&amp;" is appended, so "Paged=TRUE&amp;p_ID=10&amp;View=x" with
		/// id 25 becomes "Paged=TRUE&amp;p_ID=25&amp;View=x". Without a position it becomes
		/// "Paged=TRUE&amp;p_ID=25".
		/// </summary>
		public void SetPagingId(string id)
		{
			pagingId.O(id);

			if (pagingId.b() == 0)
			{
				pagingPosition.X();
			}
			else if (pagingPosition.b() > 0)
			{
				ByteBuffer previous = new ByteBuffer();
				// 5 is the length of "p_ID=", so idStart points just past the marker.
				int idStart = pagingPosition.d("p_ID=") + 5;
				previous.O(pagingPosition.l());
				pagingPosition.q(0, idStart);
				pagingPosition.K(id);
				int rest = previous.kC("&", idStart);

				if (rest > 0)
				{
					previous.q(rest);
					pagingPosition.K(previous.l());
				}
			}
			else
			{
				pagingPosition.K("Paged=TRUE&p_ID=");
				pagingPosition.K(id);
			}
		}

		/// <summary>
		/// Clears per-request state, transfer lists, encryption settings and paging, and sets
		/// encryptionAlgorithm to 0 and documentIndex to -1. The mode flags resolveLibraryNames,
		/// useSoap, checkInType, checkOutToLocal and storeDocumentList are left unchanged.
		/// </summary>
		public override void Reset()
		{
			localFile.h();
			documentId.O("");
			this.libraryName.O("");
			this.rawEntry.O("");
			subfolder.O("");
			pagingId.O("");
			scope.O("");
			this.versions.Clear();
			documentFields.Clear();
			fieldTable.Clear();
			rpcResponse.O("");
			rpcRequest.O("");
			requestBuilder.O("");
			viewId.O("");
			query.O("");
			encryptionKey.X();
			this.encryptionIv.X();
			encryptionPassword.X();
			tempPath.X();
			downloadTempFile.X();
			pagingPosition.X();
			documentFileNames.b();
			documentFileReferences.b();
			documentCreated.b();
			documentModified.b();
			documentAuthors.b();
			documentCheckedOutBy.b();
			documentSourceControlVersions.b();
			documentIsFolder.b();
			uploadPending = false;
			this.includeOrderById = true;
			includeFieldsWithViewId = false;
			this.allowTransferEventOnly = false;
			suppressCallbacks = false;
			rpcStatusCode = 0;
			encryptionAlgorithm = 0;
			resumeOffset = 0L;
			documentIndex = -1;
			// base.Reset runs first so that the IncludedFields list set next is the value left in
			// place after Reset.
			base.Reset();
			IncludedFields.O("LinkFilename,Created Date,Last Modified,Editor,CheckoutUser,owshiddenversion,FSObjType");
		}

		/// <summary>
		/// Raises error 909 for an empty response. Otherwise it decodes the response, records the
		/// status number, and raises 909 with the text after "msg=" up to the line end if the
		/// server reported a message. The status is stored before the throw, so RPCStatusCode can
		/// still be read after a failure.
		/// </summary>
		private void CheckRpcResponse(string response)
		{
			if (((MimeContext)this).r(response) == 0)
			{
				throw new DirectoryException(909, "Request error, empty http response.");
			}

			ByteBuffer decoded = new ByteBuffer();
			ByteBuffer status = new ByteBuffer();
			SendHttpRequest(response, decoded);
			status.Ka(decoded);
			int statusIndex = status.d("<li>status=");

			if (statusIndex > 0)
			{
				// 11 is the length of "<li>status="; the number runs from there to the next
				// newline.
				status.q(statusIndex + 11, status.kk('\n', statusIndex));
				rpcStatusCode = status.F();
			}
			else
			{
				rpcStatusCode = 0;
			}

			int messageIndex = decoded.d("msg=");

			if (messageIndex > 0)
			{
				decoded.q(messageIndex + 4, decoded.kk('\n', messageIndex));
				throw new DirectoryException(909, ByteUtils.ToText(decoded.m()));
			}
		}

		/// <summary>
		/// Posts one RPC request as application/x-vermeer-urlencoded with the form and online
		/// cookies applied. A pending upload attaches the local file, or an encrypted temp copy of
		/// it; an upload stream with encryption set is encrypted into a temp file. The temp file is
		/// deleted after the post, and uploadPending is cleared.
		/// </summary>
		private void SendRpcRequest(ByteBuffer request, ByteBuffer response)
		{
			base.kB();
			bV(1);
			ApplyNamespacePrefix(base.GetItemCount());
			base.HasNode(base.GetCurrentNodeName());
			this.GI("application/x-vermeer-urlencoded");
			this.bt("X-Vermeer-Content-Type: application/x-vermeer-urlencoded");
			bs(0L);
			this.EnsureFormCookies();
			this.EnsureSpOnlineCookies();
			bool usedTempFile = false;
			ByteBuffer tempFile = new ByteBuffer();
			// Encryption applies when a password is set, or when both a key and an IV are set; a
			// key or IV alone does not count.
			bool encrypted = encryptionPassword.b() > 0 || (encryptionKey.b() > 0 && this.encryptionIv.b() > 0);

			// The local file is attached only for a put started by SetMethodName, and only when no
			// upload stream eal is present.
			if (localFile.Y() > 0 && eal == null && uploadPending)
			{
				if (encrypted)
				{
					usedTempFile = true;
					this.ReadTempPath(tempFile);
					TransformFile(tempFile.l(), true);
					((FileTransferBase)this).b(tempFile.l());
				}
				else
				{
					((FileTransferBase)this).b(SendMessage());
				}
			}

			if (eal != null && encrypted)
			{
				usedTempFile = true;
				this.ReadTempPath(tempFile);
				TransformStream(tempFile.l(), true, eal);
				j(null);
				((FileTransferBase)this).b(tempFile.l());
			}

			this.GN(request.m());

			if (base.SiteAddress.b() > 0)
			{
				this.SelectNode(base.SiteAddress.l());
				GK(2);
			}
			else
			{
				ByteBuffer authorUrl = new ByteBuffer();
				authorUrl.O(base.SiteUrl.l());
				authorUrl.K("_vti_bin/_vti_aut/author.dll");
				this.SelectNode(authorUrl.l());
				GK(2);
			}

			if (usedTempFile)
			{
				this.DeleteTempFile(tempFile.l());
			}

			response.W(this.Im());
			uploadPending = false;
		}

		/// <summary>
		/// Puts a backslash before each '[' or ']' that is not already preceded by one, because the
		/// RPC bodies use brackets as list delimiters: "a[1].txt" becomes "a\[1\].txt", and "a\[1"
		/// is left as is.
		/// </summary>
		private void EscapeBrackets(string name, ByteBuffer escaped)
		{
			int length = ((MimeContext)this).r(name);

			for (int i = 0; i < length; i++)
			{
				char current = name[i];

				if (current == '[' || current == ']')
				{
					char previous = i > 0 ? name[i - 1] : '\0';

					if (previous != '\\')
					{
						escaped.T('\\');
					}
				}

				escaped.T(current);
			}
		}

		/// <summary>
		/// Uploads the local file or stream into the library under remoteName with a put document
		/// request, overwriting any existing file. The request carries docMetaInfo as meta_info and
		/// docComment as the comment. The upload stream eal is set aside while EnsureLibrary runs
		/// its lookups and is restored in the finally block, even on failure.
		/// </summary>
		public void SetMethodName(string remoteName)
		{
			ByteBuffer documentName = new ByteBuffer();
			documentName.O(remoteName);
			ByteStream uploadStream = eal;
			eal = null;

			try
			{
				EnsureLibrary();
			}
			finally
			{
				eal = uploadStream;
			}

			ValidateFileNames(GetSoapVersion(), remoteName);

			if (documentName.b() == 0)
			{
				documentName.O(GetSoapVersion());
				int backslash = documentName.KK('\\');
				int slash = documentName.KK('/');

				if (backslash != -1 && backslash > slash)
				{
					documentName.KW(backslash + 1);
				}
				else if (slash != -1)
				{
					documentName.KW(slash + 1);
				}
			}

			// Must be set before SendRpcRequest, which only attaches the file body while this flag
			// is true.
			uploadPending = true;
			ByteBuffer escapedName = new ByteBuffer();
			this.EscapeBrackets(documentName.l(), escapedName);
			requestBuilder.O("method=put+document%3a5%2e0%2e2%2e6738&service_name=&document=[document_name=");
			requestBuilder.Km(this.GetLibraryPath());
			requestBuilder.K("/");
			requestBuilder.Km(escapedName.l());
			requestBuilder.K(";meta_info=[");
			requestBuilder.Km(this.docMetaInfo.l());
			requestBuilder.K("]]&put_option=overwrite&comment=");
			requestBuilder.Km(docComment.l());
			requestBuilder.K("&keep_checked_out=false\n");
			rpcRequest.O(requestBuilder.l());
			SendRpcRequest(rpcRequest, rpcResponse);
			CheckRpcResponse(rpcResponse.l());
		}

		/// <summary>
		/// Creates a folder under the library with create url-directories and marks it browsable
		/// and scriptable. An empty name raises 903 after the library has been validated.
		/// </summary>
		public void AppendRequest(string folderName)
		{
			EnsureLibrary();

			if (((MimeContext)this).r(folderName) <= 0)
			{
				throw new DirectoryException(903, "The folder name you provided was invalid.");
			}

			ByteBuffer escapedName = new ByteBuffer();
			this.EscapeBrackets(folderName, escapedName);
			requestBuilder.X();
			requestBuilder.K("method=create+url-directories%3a5%2e0%2e2%2e6738&urldirs=[[url=");
			requestBuilder.Km(this.GetLibraryPath());
			requestBuilder.K("/");
			requestBuilder.Km(escapedName.l());
			requestBuilder.K(";meta_info=[vti_isbrowsable;BR|true;");
			requestBuilder.K("vti_isscriptable;BR|true]]]");
			rpcRequest.O(requestBuilder.l());
			SendRpcRequest(rpcRequest, rpcResponse);
			CheckRpcResponse(rpcResponse.l());
		}

		/// <summary>
		/// A null or empty name raises 908. When a local file is set, it is first uploaded under
		/// the same name and then checked in. useSoap chooses between the SOAP call and the RPC
		/// checkin request.
		/// </summary>
		public void CheckInDocument(string remoteName, string comment)
		{
			EnsureLibrary();

			if (remoteName == null || remoteName.Length == 0)
			{
				throw new DirectoryException(908, "The remote filename you provided is invalid.");
			}

			if (localFile.Y() != 0)
			{
				SetMethodName(remoteName);
			}

			if (useSoap)
			{
				CheckInViaSoap(remoteName, comment, checkInType);
			}
			else
			{
				ByteBuffer escapedName = new ByteBuffer();
				this.EscapeBrackets(remoteName, escapedName);
				requestBuilder.O("method=checkin+document%3a5%2e0%2e2%2e6738&document_name=");
				requestBuilder.Km(this.GetLibraryPath());
				requestBuilder.K("/");
				requestBuilder.Km(escapedName.l());
				requestBuilder.K("&comment=");
				requestBuilder.Km(comment);
				requestBuilder.K("&keep_checked_out=false\n");
				SendRpcRequest(requestBuilder, rpcResponse);
				CheckRpcResponse(rpcResponse.l());
			}
		}

		/// <summary>
		/// Builds an absolute pageUrl from SiteUrl, the library path and the name, without bracket
		/// escaping, and calls CheckInFile. Any result other than "true" raises 909.
		/// </summary>
		private void CheckInViaSoap(string remoteName, string comment, int type)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer pageUrl = new ByteBuffer();
			ByteBuffer typeText = new ByteBuffer();
			ByteBuffer result = new ByteBuffer();
			typeText.P(type);
			pageUrl.O(base.SiteUrl.l());
			pageUrl.Km(this.GetLibraryPath());
			pageUrl.K("/");
			pageUrl.Km(remoteName);
			RestoreSession();
			BuildSoapResultPath("CheckInFile", resultPath);
			this.AddEscapedParameter("pageUrl", pageUrl.l());
			this.AddEscapedParameter("comment", comment);

			// -1 means no check-in type was chosen, so the server default applies.
			if (type != -1)
			{
				this.AddEscapedParameter("CheckinType", typeText.l());
			}

			ExecuteMethod(ListsService.l());
			((SoapClientMessage)this).SelectNode(resultPath.l());
			result.O(base.GetResultValue());
			result.G();

			if (!result.X("true"))
			{
				throw new DirectoryException(909, "Check in file failed.");
			}
		}

		/// <summary>
		/// Uses lastModified and checkOutToLocal only on the SOAP path; the RPC checkout request
		/// sends just the document name.
		/// </summary>
		public void CheckOutDocument(string remoteName)
		{
			EnsureLibrary();

			if (useSoap)
			{
				CheckOutViaSoap(remoteName, checkOutToLocal, lastModified.l());
			}
			else
			{
				ByteBuffer escapedName = new ByteBuffer();
				this.EscapeBrackets(remoteName, escapedName);
				requestBuilder.O("method=checkout+document%3a5%2e0%2e2%2e6738&document_name=");
				requestBuilder.Km(this.GetLibraryPath());
				requestBuilder.K("/");
				requestBuilder.Km(escapedName.l());
				SendRpcRequest(requestBuilder, rpcResponse);
				CheckRpcResponse(rpcResponse.l());
			}
		}

		/// <summary>
		/// Same flow as CheckInViaSoap but calls CheckOutFile; any result other than "true" raises
		/// 909.
		/// </summary>
		private void CheckOutViaSoap(string remoteName, bool toLocal, string modified)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer pageUrl = new ByteBuffer();
			ByteBuffer result = new ByteBuffer();
			pageUrl.O(base.SiteUrl.l());
			pageUrl.Km(this.GetLibraryPath());
			pageUrl.K("/");
			pageUrl.Km(remoteName);
			RestoreSession();
			BuildSoapResultPath("CheckOutFile", resultPath);
			this.AddEscapedParameter("pageUrl", pageUrl.l());
			this.AddEscapedParameter("checkoutToLocal", toLocal ? "true" : "false");
			this.AddEscapedParameter("lastmodified", modified);
			ExecuteMethod(ListsService.l());
			((SoapClientMessage)this).SelectNode(resultPath.l());
			result.O(base.GetResultValue());
			result.G();

			if (!result.X("true"))
			{
				throw new DirectoryException(909, "Check out file failed.");
			}
		}

		/// <summary>
		/// Releases a checkout with uncheckout document; an empty name raises 908 after the library
		/// has been validated.
		/// </summary>
		public void UndoCheckOut(string remoteName)
		{
			EnsureLibrary();

			if (remoteName.Length == 0)
			{
				throw new DirectoryException(908, "The remote filename you provided is invalid.");
			}

			ByteBuffer escapedName = new ByteBuffer();
			this.EscapeBrackets(remoteName, escapedName);
			requestBuilder.O("method=uncheckout+document%3a5%2e0%2e2%2e6738&rlsshortterm=false&document_name=");
			requestBuilder.Km(this.GetLibraryPath());
			requestBuilder.K("/");
			requestBuilder.Km(escapedName.l());
			SendRpcRequest(requestBuilder, rpcResponse);
			CheckRpcResponse(rpcResponse.l());
		}

		/// <summary>
		/// Removes a single document by sending a one-entry url_list.
		/// </summary>
		public override void DeleteDocument(string remoteName)
		{
			EnsureLibrary();

			if (remoteName.Length == 0)
			{
				throw new DirectoryException(908, "The remote filename you provided is invalid.");
			}

			ByteBuffer escapedName = new ByteBuffer();
			this.EscapeBrackets(remoteName, escapedName);
			requestBuilder.O("method=remove+documents%3a5%2e0%2e2%2e6738&url_list=[");
			requestBuilder.Km(this.GetLibraryPath());
			requestBuilder.K("/");
			requestBuilder.Km(escapedName.l());
			requestBuilder.K("]");
			SendRpcRequest(requestBuilder, rpcResponse);
			CheckRpcResponse(rpcResponse.l());
		}

		/// <summary>
		/// Downloads remoteName to a stream, a local file, or to transfer events only when
		/// AllowTransferEventOnly is set. The output stream eao is set aside during EnsureLibrary
		/// and restored afterward. With resumeOffset, the original headers are saved, a Range
		/// header is added for the request, and the saved headers are restored in the finally
		/// block.
		/// </summary>
		public override void DownloadFile(string remoteName)
		{
			ByteStream outputStream = eao;
			eao = null;

			try
			{
				EnsureLibrary();
			}
			finally
			{
				eao = outputStream;
			}

			// At least one destination is required unless events alone are acceptable; in that
			// case no stream or file is attached below.
			if (!this.allowTransferEventOnly && localFile.Y() == 0 && eao == null)
			{
				throw new DirectoryException(908, "The local filename you provided is invalid.");
			}

			if (remoteName.Length == 0)
			{
				throw new DirectoryException(908, "The remote filename you provided is invalid.");
			}

			base.kB();
			bV(1);
			ApplyNamespacePrefix(base.GetItemCount());
			base.HasNode(base.GetCurrentNodeName());
			this.EnsureFormCookies();
			this.EnsureSpOnlineCookies();
			ByteBuffer headers = new ByteBuffer();
			ByteBuffer savedHeaders = new ByteBuffer();
			savedHeaders.O(hu());
			bool rangeRequested = false;

			if (resumeOffset > 0L)
			{
				headers.O(hu());

				// Keeps the new header on its own line; for offset 1024 the appended text is
				// "Range: bytes=1024-\r\n".
				if (headers.b() > 0 && !headers.i("\r\n"))
				{
					headers.K("\r\n");
				}

				headers.K("Range: bytes=");
				headers.l(resumeOffset);
				headers.K("-\r\n");
				rangeRequested = true;
			}

			// Here any one of password, IV or key selects the decrypting path.
			if (encryptionPassword.b() > 0 || this.encryptionIv.b() > 0 || encryptionKey.b() > 0)
			{
				if (eao != null)
				{
					SymmetricCipher cipher = CreateCipher();
					ByteStream target = eao;
					DecryptingStream decryptingStream = new DecryptingStream(target, cipher);
					N((ByteStream)decryptingStream);
				}
				else
				{
					// Resuming an encrypted download needs a caller-supplied temp file, because a
					// freshly chosen temp file could not hold the earlier part; otherwise one is
					// created from tempPath.
					if (downloadTempFile.b() == 0)
					{
						if (resumeOffset > 0L)
						{
							throw new DirectoryException(914, "DownloadTempFile must be specified when resuming download of an encrypted file.");
						}

						this.ReadTempPath(downloadTempFile);
					}

					((FileTransferBase)this).s(downloadTempFile.l());
				}
			}
			else
			{
				if (eao != null)
				{
					N(eao);
				}
				else if (localFile.Y() > 0)
				{
					((FileTransferBase)this).s(SendMessage());
				}
			}

			if (versionUrl.b() == 0)
			{
				requestBuilder.O(base.SiteUrl.l());
				requestBuilder.Km(this.GetLibraryPath());
				requestBuilder.K("/");
				requestBuilder.Km(remoteName);
			}
			else
			{
				requestBuilder.Ka(versionUrl);
			}

			this.bt(rangeRequested ? headers.l() : savedHeaders.l());
			l(rangeRequested);
			this.SelectNode(requestBuilder.l());

			try
			{
				GK(1);
			}
			finally
			{
				this.bt(savedHeaders.l());
				l(false);

				// Finishes the decrypting stream after the transfer; any failure there becomes
				// error 2801. The stream is then detached.
				if (eao != null && eao is DecryptingStream && !dyq)
				{
					try
					{
						eao.ML();
					}
					catch (Exception)
					{
						throw new DirectoryException(2801, "Error during decryption.");
					}
				}

				base.N((ByteStream)null);
			}

			// versionUrl applies to one download only.
			if (versionUrl.b() > 0)
			{
				versionUrl.X();
			}

			// Decrypts the finished temp file into the local file, then deletes the temp file and
			// forgets its name.
			if (downloadTempFile.b() > 0)
			{
				TransformFile(downloadTempFile.l(), false);
				this.DeleteTempFile(downloadTempFile.l());
				downloadTempFile.X();
			}
		}

		/// <summary>
		/// The local name may be empty only when an upload stream is set; the remote name must
		/// never be empty. Each failure raises 908.
		/// </summary>
		private void ValidateFileNames(string localName, string remoteName)
		{
			if (localName.Length == 0 && eal == null)
			{
				throw new DirectoryException(908, "The local filename you provided is invalid.");
			}

			if (remoteName.Length == 0)
			{
				throw new DirectoryException(908, "The remote filename you provided is invalid.");
			}
		}

		/// <summary>
		/// Validates the site URL, requires a library name (error 904), and caches its resolved
		/// path. If resolution finds nothing, the name itself is used as the path. Callbacks are
		/// muted while the lookup runs.
		/// </summary>
		private void EnsureLibrary()
		{
			suppressCallbacks = true;
			this.ValidateSiteUrl();

			if (this.libraryName.b() == 0)
			{
				throw new DirectoryException(904, "No Library has been specified.");
			}

			if (this.libraryPath.b() == 0)
			{
				this.ResolveLibraryPath(this.libraryName.l(), this.libraryPath);

				if (this.libraryPath.b() == 0)
				{
					this.libraryPath.O(this.libraryName.l());
				}
			}

			suppressCallbacks = false;
		}

		/// <summary>
		/// Only a changed name clears the cached path, so the next EnsureLibrary resolves it again;
		/// setting the same name keeps the cache.
		/// </summary>
		public void SetLibraryName(string name)
		{
			if (((MimeContext)this).a(name, this.libraryName.l()) != 0)
			{
				this.libraryPath.X();
				this.libraryName.O(name);
			}
		}

		public void CopyDocument(string sourceName, string targetFolder, string targetName)
		{
			CopyOrMoveDocument(sourceName, targetFolder, targetName, true);
		}

		/// <summary>
		/// Queries the list for the item whose LinkFilename equals fileName, with the name
		/// XML-escaped. From ows_MetaInfo it takes the line starting "_dlc_DocId:", falling back to
		/// ows_UniqueId. If MetaInfo is empty, it takes the second comma-separated part of
		/// ows__dlc_DocIdUrl. Subfolder, paging and scope options apply. If no ID is found, error
		/// 909 is raised.
		/// </summary>
		public string GetDocumentId(string fileName)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer queryText = new ByteBuffer();
			ByteBuffer metaInfo = new ByteBuffer();
			ByteBuffer entry = new ByteBuffer();
			ByteBuffer queryOptions = new ByteBuffer();
			ByteBuffer escapedName = new ByteBuffer();
			documentId.O("");
			escapedName.O(fileName);
			EscapeXmlText(escapedName);
			queryText.O("<Query><Where><Eq><FieldRef Name='LinkFilename'/><Value Type='Text'>");
			queryText.K(escapedName.l());
			queryText.K("</Value></Eq></Where></Query>");
			RestoreSession();
			BuildSoapResultPath("GetListItems", resultPath);
			this.BuildQueryOptions(queryOptions);
			this.AddEscapedParameter("listName", this.GetLibraryName());
			this.AddParameter2("queryOptions", queryOptions.l());
			this.AddParameter2("query", queryText.l());
			ExecuteMethod(ListsService.l());
			resultPath.K("/listitems/rs:data");

			// An ItemCount of "0" skips parsing, so the final check raises 909.
			if (((MimeContext)this).a(GetResultString("ItemCount"), "0") != 0)
			{
				resultPath.K("/z:row");
				((SoapClientMessage)this).SelectNode(resultPath.l());
				metaInfo.O(GetResultString("ows_MetaInfo"));

				if (metaInfo.b() > 0)
				{
					StringTokenizer lines = new StringTokenizer();
					lines.q(metaInfo.l(), "\r\n");

					while (lines.yp())
					{
						entry.O(lines.yz());

						if (entry.s("_dlc_DocId:"))
						{
							entry.q(14);
							documentId.Ka(entry);
							break;
						}
					}

					if (documentId.b() == 0)
					{
						documentId.O(GetResultString("ows_UniqueId"));
					}
				}
				else
				{
					metaInfo.O(GetResultString("ows__dlc_DocIdUrl"));

					if (metaInfo.b() > 0)
					{
						StringTokenizer parts = new StringTokenizer();
						int partIndex = 0;
						parts.q(metaInfo.l(), ",");

						while (parts.yp())
						{
							entry.O(parts.yz());

							if (partIndex > 0)
							{
								entry.j();
								documentId.Ka(entry);
								break;
							}

							partIndex++;
						}
					}
				}
			}

			if (documentId.b() == 0)
			{
				throw new DirectoryException(909, "Cannot retrieve the Document ID. Please make sure the Document ID Service has been properly configured.");
			}

			return documentId.l();
		}

		/// <summary>
		/// Lists the versions of a file through the Versions service. The file name is the library
		/// path plus a slash, added if missing, plus fileName. Each result node is read into a
		/// ListMetadata that is stored in versions and reported through NotifyProgress.
		/// </summary>
		public void SetMethodNamespace(string fileName)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer filePath = new ByteBuffer();
			ByteBuffer itemPath = new ByteBuffer();
			EnsureLibrary();
			this.versions.Clear();
			RestoreSession();
			BuildSoapResultPath("GetVersions", resultPath);
			filePath.O(this.GetLibraryPath());

			if (!filePath.i("/"))
			{
				filePath.K("/");
			}

			filePath.Km(fileName);
			this.AddEscapedParameter("fileName", filePath.l());
			ExecuteMethod(VersionsService.l());
			resultPath.K("/results");
			((SoapClientMessage)this).SelectNode(resultPath.l());
			int count = ((SoapClientMessage)this).GetItemCount() - 3;

			// The loop reads result[1] through result[count] using 1-based node indexes.
			for (int i = 0; i < count; i++)
			{
				ListMetadata version = new ListMetadata();
				itemPath.O(resultPath.l());
				itemPath.K("/result[");
				itemPath.P(i + 1);
				itemPath.K("]");
				((SoapClientMessage)this).SelectNode(itemPath.l());
				// The setters here are paired with getters so that NotifyProgress receives
				// comments, createdBy, created, size, url and version in its own parameter order.
				version.SetNotes(GetResultString("version"));
				version.SetCategory(GetResultString("url"));
				version.SetPath(GetResultString("createdBy"));
				version.SetName(GetResultString("comments"));
				version.SetLabel(GetResultString("created"));
				version.SetCount(((MimeContext)this).m(GetResultString("size")));
				this.versions.Add(version);
				NotifyProgress(version.GetName(), version.GetPath(), version.GetLabel(), version.GetCount(), version.GetCategory(), version.GetNotes());
			}

			qq();
		}

		/// <summary>
		/// Requests getDocsMetaInfo for the bracket-escaped name exactly as given, without the
		/// library path. The reply stays in rpcResponse after CheckRpcResponse has run.
		/// </summary>
		public void GetDocumentMetaInfo(string documentName)
		{
			EnsureLibrary();
			ByteBuffer escapedName = new ByteBuffer();

			if (((MimeContext)this).r(documentName) == 0)
			{
				throw new DirectoryException(908, "The document name you provided is invalid.");
			}

			this.EscapeBrackets(documentName, escapedName);
			requestBuilder.O("method=getDocsMetaInfo:");
			requestBuilder.K("&url_list=[");
			requestBuilder.Km(escapedName.l());
			requestBuilder.K("]");
			requestBuilder.K("&listHiddenDocs=true&listLinkInfo=true");
			requestBuilder.K("\n");
			rpcRequest.O(requestBuilder.l());
			SendRpcRequest(rpcRequest, rpcResponse);
			CheckRpcResponse(rpcResponse.l());
		}

		/// <summary>
		/// Sends a get document request with get_option=none for the library-relative name. The
		/// reply is left in rpcResponse without going through CheckRpcResponse, so rpcStatusCode is
		/// not updated by this call.
		/// </summary>
		public void GetAttributeValue(string documentName)
		{
			EnsureLibrary();
			ByteBuffer escapedName = new ByteBuffer();

			if (((MimeContext)this).r(documentName) == 0)
			{
				throw new DirectoryException(908, "The document name you provided is invalid.");
			}

			this.EscapeBrackets(documentName, escapedName);
			requestBuilder.O("method=get document:");
			requestBuilder.K("&service_name=/");
			requestBuilder.K("&document_name=");
			requestBuilder.Km(this.GetLibraryPath());
			requestBuilder.K("/");
			requestBuilder.Km(escapedName.l());
			requestBuilder.K("&get_option=none");
			requestBuilder.K("\n");
			rpcRequest.O(requestBuilder.l());
			SendRpcRequest(rpcRequest, rpcResponse);
		}

		/// <summary>
		/// Sends move document with docopy set by the flag, from libraryPath/source to
		/// folder/targetName. An empty target folder means the same library, and other folders are
		/// resolved only when resolveLibraryNames is true. Empty source or target names raise 908.
		/// </summary>
		private void CopyOrMoveDocument(string sourceName, string targetFolder, string targetName, bool copy)
		{
			EnsureLibrary();
			ByteBuffer oldUrl = new ByteBuffer();
			ByteBuffer newUrl = new ByteBuffer();
			ByteBuffer escapedSource = new ByteBuffer();
			ByteBuffer escapedTarget = new ByteBuffer();

			if (((MimeContext)this).r(sourceName) == 0)
			{
				throw new DirectoryException(908, "The document name you provided is invalid.");
			}

			if (((MimeContext)this).r(targetName) == 0)
			{
				throw new DirectoryException(908, "The new document name you provided is invalid.");
			}

			this.EscapeBrackets(sourceName, escapedSource);
			oldUrl.O(this.GetLibraryPath());
			oldUrl.K("/");
			oldUrl.Km(escapedSource.l());

			if (targetFolder == null || targetFolder.Length == 0)
			{
				newUrl.O(this.GetLibraryPath());
			}
			else if (!resolveLibraryNames)
			{
				newUrl.O(targetFolder);
			}
			else
			{
				ByteBuffer resolvedFolder = new ByteBuffer();
				this.ResolveLibraryPath(targetFolder, resolvedFolder);
				newUrl.O(resolvedFolder.l());
			}

			this.EscapeBrackets(targetName, escapedTarget);
			newUrl.K("/");
			newUrl.Km(escapedTarget.l());
			requestBuilder.O("method=move+document%3a5%2e0%2e2%2e6738&service_name=&oldUrl=");
			requestBuilder.K(oldUrl.l());
			requestBuilder.K("&newUrl=");
			requestBuilder.K(newUrl.l());
			requestBuilder.K("&url_list=[]&rename_option=findbacklinks&docopy=");
			requestBuilder.K(copy ? "true" : "false");
			requestBuilder.K("\n");
			rpcRequest.O(requestBuilder.l());
			SendRpcRequest(rpcRequest, rpcResponse);
			CheckRpcResponse(rpcResponse.l());
		}

		/// <summary>
		/// With resolution on, the name is split at its first '/', so "Docs/Sub" looks up list
		/// "Docs" and keeps "/Sub". Each list's DefaultViewUrl is cut to the segment before
		/// "/Forms/", so ".../Shared Documents/Forms/AllItems.aspx" gives "Shared Documents". The
		/// first list whose Title or segment equals the list name gives the path, and the kept
		/// sub-path is appended after the loop.
		/// </summary>
		private void ResolveLibraryPath(string name, ByteBuffer path)
		{
			if (resolveLibraryNames)
			{
				ByteBuffer resultPath = new ByteBuffer();
				ByteBuffer itemPath = new ByteBuffer();
				ByteBuffer title = new ByteBuffer();
				ByteBuffer viewUrl = new ByteBuffer();
				ByteBuffer listName = new ByteBuffer();
				ByteBuffer subPath = new ByteBuffer();
				listName.O(name);
				int slash = listName.d("/");

				if (slash != -1)
				{
					subPath.O(name);
					listName.q(0, slash);
					subPath.q(slash);
				}

				RestoreSession();
				BuildSoapResultPath("GetListCollection", resultPath);
				ExecuteMethod(ListsService.l());
				itemPath.O(resultPath.l());
				itemPath.K("/Lists");
				((SoapClientMessage)this).SelectNode(itemPath.l());
				int count = ((SoapClientMessage)this).GetItemCount();

				for (int i = 0; i < count; i++)
				{
					itemPath.O(resultPath.l());
					itemPath.K("/Lists/[");
					itemPath.P(i + 1);
					itemPath.K("]");
					((SoapClientMessage)this).SelectNode(itemPath.l());
					viewUrl.O(GetResultString("DefaultViewUrl"));
					title.O(GetResultString("Title"));

					// Lists whose default view URL has no "/Forms/" segment are emptied here and
					// cannot match.
					if (viewUrl.d("/Forms/") > 0)
					{
						viewUrl.q(0, viewUrl.Kv("/Forms/"));
						viewUrl.q(viewUrl.Kv("/") + 1);
					}
					else
					{
						viewUrl.X();
					}

					if (viewUrl.b() > 0 && (title.X(listName.l()) || viewUrl.X(listName.l())))
					{
						path.O(viewUrl.l());
						break;
					}
				}

				if (subPath.b() > 0)
				{
					path.K(subPath.l());
				}

				bs(GetTransferredDataLimit());
			}
			else
			{
				// Without resolution, the name is copied keeping only characters 1 through 128, so
				// "Dokumenté" becomes "Dokument".
				ByteBuffer source = new ByteBuffer();
				path.X();
				source.O(name);

				for (int i = 0; i < source.b(); i++)
				{
					char current = source.KB(i);

					if (current > '\0' && current <= 128)
					{
						path.T(current);
					}
				}
			}
		}

		/// <summary>Action 1 of the document client is a download.</summary>
		protected override bool Downloads() { return true; }

		/// <summary>
		/// Encrypts the local file into fileName when encrypt is true, or decrypts fileName into
		/// the local file otherwise.
		/// </summary>
		private void TransformFile(string fileName, bool encrypt)
		{
			TransformStream(fileName, encrypt, (ByteStream)null);
		}

		/// <summary>
		/// When encrypting, the input is the source stream if given, else the local file, and the
		/// output is fileName. When decrypting, the input is fileName and the output is the local
		/// file. A password takes precedence over the stored key and IV.
		/// </summary>
		private void TransformStream(string fileName, bool encrypt, ByteStream source)
		{
			RequestWriter writer = new RequestWriter(null, dxf);

			if (encrypt)
			{
				if (source != null)
				{
					writer.mU(dyq);
					writer.mE(source);
					writer.Z(fileName);
				}
				else
				{
					writer.T(GetSoapVersion());
					writer.Z(fileName);
				}
			}
			else
			{
				writer.mm(true);
				writer.T(fileName);
				writer.Z(GetSoapVersion());
			}

			writer.G(GetParameterList());

			if (encryptionPassword.b() > 0)
			{
				writer.mb(GetResultValue());
			}
			else
			{
				ByteBuffer iv = new ByteBuffer();
				ByteBuffer key = new ByteBuffer();
				DecodeKeyMaterial(this.encryptionIv.m(), iv);
				DecodeKeyMaterial(encryptionKey.m(), key);
				writer.m(iv.m());
				writer.G(key.m());
			}

			if (encrypt)
			{
				writer.JX();
			}
			else
			{
				writer.Jb();
			}

			writer.mm(false);
		}

		/// <summary>
		/// Null or empty names are ignored and any error is swallowed, so cleanup never replaces
		/// the result of the main operation.
		/// </summary>
		public void DeleteTempFile(string fileName)
		{
			if (fileName != null && fileName.Length != 0)
			{
				try
				{
					new FileProbe(fileName).V();
				}
				catch (Exception)
				{
				}
			}
		}

		/// <summary>
		/// Decodes stored key or IV text into bytes. A DirectoryException from decoding is not
		/// propagated, and the return value is always 0.
		/// </summary>
		private int DecodeKeyMaterial(byte[] encoded, ByteBuffer decoded)
		{
			PartWriter decoder = new PartWriter(null, new object());
			decoder.P(false);
			decoder.F(encoded);
			decoder.W(8);

			try
			{
				decoder.a();
			}
			catch (DirectoryException)
			{
				decoded.W(MimeContext.EmptyBytes);
			}

			decoded.W(decoder.F());
			return 0;
		}

		/// <summary>
		/// Builds the QueryOptions XML from subfolder, pagingPosition and scope; any that are empty
		/// are left out.
		/// </summary>
		private void BuildQueryOptions(ByteBuffer options)
		{
			options.O("<QueryOptions>");

			if (subfolder.b() > 0)
			{
				ByteBuffer folder = new ByteBuffer();

				// A subfolder starting with the library name has that prefix replaced by the
				// resolved path: library "Docs" resolved to "Shared Documents" turns
				// "Docs/Reports" into "Shared Documents/Reports".
				if (subfolder.s(this.GetLibraryName()) && resolveLibraryNames)
				{
					ByteBuffer remainder = new ByteBuffer();
					remainder.K(subfolder.l());
					remainder.q(((MimeContext)this).r(this.GetLibraryName()));
					folder.K(this.GetLibraryPath());
					folder.K(remainder.l());
				}
				else
				{
					folder.O(subfolder.l());
				}

				options.K("<Folder>");
				EscapeXmlText(folder);
				options.K(folder.l());
				options.K("</Folder>");
			}

			if (pagingPosition.b() > 0)
			{
				options.K("<Paging ListItemCollectionPositionNext=\"");
				options.KT(pagingPosition.l());
				options.K("\" />");
			}

			if (scope.b() > 0)
			{
				options.K("<ViewAttributes Scope=\"");
				options.K(scope.l());
				options.K("\" />");
			}

			options.K("</QueryOptions>");
		}

		/// <summary>
		/// Out-of-range indexes, such as -1 or one equal to the count, give an empty string instead
		/// of an error.
		/// </summary>
		private static string GetListEntry(StringList list, int index)
		{
			if (index >= 0 && index < list.G())
			{
				return list.K(index);
			}

			return "";
		}

		/// <summary>
		/// Each named setting has a read branch that returns its text and a write branch that
		/// stores the value. Writes return an empty string, and unknown names go to the base class.
		/// Booleans read back as "True" or "False". Count and list attributes have no write branch,
		/// so writes to them are ignored. GetDocsMetaInfo and GetDocument send requests when
		/// written.
		/// </summary>
		protected internal override string ResolveAttribute(IParameterSource parameter)
		{
			if (parameter.r("RowLimit"))
			{
				if (parameter.m())
				{
					return rowLimit.l();
				}

				rowLimit.O(parameter.j());
			}
			else if (parameter.r("RawEntry"))
			{
				if (parameter.m())
				{
					return this.rawEntry.l();
				}

				this.rawEntry.O(parameter.j());
			}
			else if (parameter.r("Subfolder"))
			{
				if (parameter.m())
				{
					return subfolder.l();
				}

				subfolder.O(parameter.j());
			}
			else if (parameter.r("DocMetaInfo"))
			{
				if (parameter.m())
				{
					return this.docMetaInfo.l();
				}

				this.docMetaInfo.O(parameter.j());
			}
			else if (parameter.r("DocComment"))
			{
				if (parameter.m())
				{
					return docComment.l();
				}

				docComment.O(parameter.j());
			}
			else if (parameter.r("PagingId"))
			{
				if (parameter.m())
				{
					return pagingId.l();
				}

				SetPagingId(parameter.j());
			}
			else if (parameter.r("Scope"))
			{
				if (parameter.m())
				{
					return scope.l();
				}

				scope.O(parameter.j());
			}
			else if (parameter.r("VersionURL"))
			{
				if (parameter.m())
				{
					return versionUrl.l();
				}

				versionUrl.O(parameter.b());
			}
			else if (parameter.r("ResolveLibraryNames"))
			{
				if (parameter.m())
				{
					return resolveLibraryNames.ToString();
				}

				resolveLibraryNames = parameter.s();
			}
			else if (parameter.r("LibraryName"))
			{
				if (parameter.m())
				{
					// Reading LibraryName forces resolution and returns the resolved path, not the
					// stored name.
					EnsureLibrary();
					return this.libraryPath.l();
				}

				// Setting LibraryName stores the name, and its path is resolved on first use.
				SetLibraryName(parameter.b());
			}
			else if (parameter.r("ViewId"))
			{
				if (parameter.m())
				{
					return viewId.l();
				}

				viewId.O(parameter.j());
			}
			else if (parameter.r("UseSOAP"))
			{
				if (parameter.m())
				{
					return useSoap.ToString();
				}

				useSoap = parameter.s();
			}
			else if (parameter.r("CheckInType"))
			{
				if (parameter.m())
				{
					return checkInType.ToString();
				}

				checkInType = parameter.c();
			}
			else if (parameter.r("CheckOutToLocal"))
			{
				if (parameter.m())
				{
					return checkOutToLocal.ToString();
				}

				checkOutToLocal = parameter.s();
			}
			else if (parameter.r("LastModified"))
			{
				if (parameter.m())
				{
					return lastModified.l() ?? "";
				}

				lastModified.O(parameter.b());
			}
			else if (parameter.r("StoreDocumentList"))
			{
				if (parameter.m())
				{
					return storeDocumentList.ToString();
				}

				storeDocumentList = parameter.s();
			}
			else if (parameter.r("DocumentCount"))
			{
				if (parameter.m())
				{
					return documentFileNames.G().ToString();
				}
			}
			else if (parameter.r("DocumentIndex"))
			{
				if (parameter.m())
				{
					return documentIndex.ToString();
				}

				documentIndex = parameter.c();
			}
			else if (parameter.r("DocumentFileName"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentFileNames, parameter.l());
				}
			}
			else if (parameter.r("DocumentFileReference"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentFileReferences, parameter.l());
				}
			}
			else if (parameter.r("DocumentCreated"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentCreated, parameter.l());
				}
			}
			else if (parameter.r("DocumentModified"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentModified, parameter.l());
				}
			}
			else if (parameter.r("DocumentAuthor"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentAuthors, parameter.l());
				}
			}
			else if (parameter.r("DocumentCheckedOutBy"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentCheckedOutBy, parameter.l());
				}
			}
			else if (parameter.r("DocumentSourceControlVersion"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentSourceControlVersions, parameter.l());
				}
			}
			else if (parameter.r("DocumentIsFolder"))
			{
				if (parameter.m())
				{
					return GetListEntry(documentIsFolder, parameter.l());
				}
			}
			else if (parameter.r("IncludeOrderById"))
			{
				if (parameter.m())
				{
					return this.includeOrderById.ToString();
				}

				this.includeOrderById = parameter.s();
			}
			else if (parameter.r("DocumentFieldCount"))
			{
				// documentIndex below 0 reads fieldTable. An index beyond documentFields reads as
				// "0" here and as an empty string for names and values.
				if (parameter.m())
				{
					if (documentIndex < 0)
					{
						return fieldTable.Count().ToString();
					}

					if (documentFields.a() > documentIndex)
					{
						return ((NameValueTable)documentFields.O(documentIndex)).Count().ToString();
					}

					return "0";
				}
			}
			else if (parameter.r("DocumentFieldName"))
			{
				if (parameter.m())
				{
					if (documentIndex < 0)
					{
						return fieldTable.GetName(parameter.l());
					}

					if (documentFields.a() > documentIndex)
					{
						NameValueTable fields = (NameValueTable)documentFields.O(documentIndex);
						return fields.GetName(parameter.l());
					}

					return "";
				}
			}
			else if (parameter.r("DocumentFieldValue"))
			{
				// This branch returns the value for writes as well as reads.
				if (documentIndex < 0)
				{
					return fieldTable.GetValue(parameter.l());
				}

				if (documentFields.a() > documentIndex)
				{
					NameValueTable fields = (NameValueTable)documentFields.O(documentIndex);
					return fields.GetValue(parameter.l());
				}

				return "";
			}
			else if (parameter.r("Query"))
			{
				if (parameter.m())
				{
					return query.l();
				}

				query.O(parameter.b());
			}
			else if (parameter.r("EncryptionKey"))
			{
				if (parameter.m())
				{
					return GetRequestText();
				}

				SetEncryptionKey(parameter.b());
			}
			else if (parameter.r("EncryptionIV"))
			{
				if (parameter.m())
				{
					return this.GetItemCount();
				}

				SetSiteUrl(parameter.b());
			}
			else if (parameter.r("TempPath"))
			{
				if (parameter.m())
				{
					return GetNodeCount();
				}

				this.SetTempPath(parameter.b());
			}
			else if (parameter.r("RPCStatusCode"))
			{
				if (parameter.m())
				{
					return rpcStatusCode.ToString();
				}
			}
			else if (parameter.r("DownloadTempFile"))
			{
				if (parameter.m())
				{
					return downloadTempFile.l();
				}

				downloadTempFile.O(parameter.b());
			}
			else if (parameter.r("GetDocsMetaInfo"))
			{
				if (!parameter.m())
				{
					GetDocumentMetaInfo(parameter.b());
				}
			}
			else if (parameter.r("GetDocument"))
			{
				if (!parameter.m())
				{
					GetAttributeValue(parameter.b());
				}
			}
			else if (parameter.r("IncludeFieldsWithViewId"))
			{
				if (parameter.m())
				{
					return includeFieldsWithViewId.ToString();
				}

				includeFieldsWithViewId = parameter.s();
			}
			else if (parameter.r("AllowTransferEventOnly"))
			{
				if (parameter.m())
				{
					return this.allowTransferEventOnly.ToString();
				}

				this.allowTransferEventOnly = parameter.s();
			}
			else
			{
				return base.ResolveAttribute(parameter);
			}

			return "";
		}

		/// <summary>
		/// Element and string events are always forwarded to the listener, while the array and
		/// data-block events below are also muted by suppressCallbacks.
		/// </summary>
		public override void OnBeginElement(int index, string value)
		{
			if (this.listener != null)
			{
				this.listener.WriteOpen(index, value);
			}
		}

		public override void OnIntString(int index, string value)
		{
			if (this.listener != null)
			{
				this.listener.WriteClose(index, value);
			}
		}

		public override void OnEndArray(int index)
		{
			if (this.listener != null && !suppressCallbacks)
			{
				this.listener.SetIndent(index);
			}
		}

		public override void OnStringValue(int index, string value)
		{
			if (this.listener != null)
			{
				this.listener.WriteNamed(index, value);
			}
		}

		public override void OnBeginArray(int index)
		{
			if (this.listener != null && !suppressCallbacks)
			{
				this.listener.WriteLevel(index);
			}
		}

		/// <summary>
		/// Computes the percent argument from the transfer entry at index for this position, then
		/// reports through OnDataBlock.
		/// </summary>
		public override void OnBinaryValue(int index, long position, byte[] data)
		{
			this.OnDataBlock(index, position, ((FileTransferBase)this).R[index].a(position), data);
		}

		public override void OnDataBlock(int index, long position, int percent, byte[] data)
		{
			if (this.listener != null && !suppressCallbacks)
			{
				this.listener.WriteSized(index, position, percent, data);
			}
		}

		public void NotifyProgress(string comments, string createdBy, string created, long size, string url, string version)
		{
			if (this.listener != null)
			{
				this.listener.WriteQuery(comments, createdBy, created, size, url, version);
			}
		}

		/// <summary>
		/// Obtains a file path from a FileProbe built on tempPath and stores it in target; callers
		/// write that file and later remove it with DeleteTempFile.
		/// </summary>
		public void ReadTempPath(ByteBuffer target)
		{
			FileProbe probe = FileProbe.a(tempPath.l());
			string path = probe.W();
			probe.V();
			target.O(path);
		}

		/// <summary>
		/// Decodes a supplied key and IV when both are set; otherwise derives them from the
		/// password. The sizes per algorithm are: 0 and 9 use a 32-byte key and 16-byte IV; 1 uses
		/// 56 and 8; 2, 4, 5 and 7 use 16 and 8; 3 uses 8 and 8; 6 uses 256 and none; 8 uses 24 and
		/// 8.
		/// </summary>
		private void DeriveKeyAndIv(ByteBuffer key, ByteBuffer iv)
		{
			KeyGenerator generator = new KeyGenerator();
			byte[] keyBytes = null;
			byte[] ivBytes = null;

			if (encryptionKey.b() > 0 && this.encryptionIv.b() > 0)
			{
				DecodeKeyMaterial(encryptionKey.m(), key);
				DecodeKeyMaterial(this.encryptionIv.m(), iv);
			}
			else
			{
				generator.i(encryptionPassword.l());

				switch (encryptionAlgorithm)
				{
					case 0:
						keyBytes = new byte[32];
						ivBytes = new byte[16];
						break;
					case 1:
						keyBytes = new byte[56];
						ivBytes = new byte[8];
						break;
					case 2:
						keyBytes = new byte[16];
						ivBytes = new byte[8];
						break;
					case 3:
						keyBytes = new byte[8];
						ivBytes = new byte[8];
						break;
					case 4:
						keyBytes = new byte[16];
						ivBytes = new byte[8];
						break;
					case 5:
						keyBytes = new byte[16];
						ivBytes = new byte[8];
						break;
					case 6:
						keyBytes = new byte[256];
						ivBytes = new byte[0];
						break;
					case 7:
						keyBytes = new byte[16];
						ivBytes = new byte[8];
						break;
					case 8:
						keyBytes = new byte[24];
						ivBytes = new byte[8];
						break;
					case 9:
						keyBytes = new byte[32];
						ivBytes = new byte[16];
						break;
				}

				// Any exception during derivation is reported as error 2801.
				try
				{
					generator.N(10, keyBytes, ivBytes, false);
					key.W(keyBytes);
					iv.W(ivBytes);
				}
				catch (Exception)
				{
					throw new DirectoryException(2801, "Error when get key and iv.");
				}
			}
		}

		/// <summary>
		/// Key material is derived first, so an error there surfaces before an unknown algorithm
		/// does. All ciphers use CBC with PKCS7 padding; the last argument is 128 for cases 0 and
		/// 9, 64 for the others, and absent for case 6. Values outside 0 to 9 raise error 2801.
		/// </summary>
		private SymmetricCipher CreateCipher()
		{
			ByteBuffer key = new ByteBuffer();
			ByteBuffer iv = new ByteBuffer();
			DeriveKeyAndIv(key, iv);

			switch (encryptionAlgorithm)
			{
				case 0:
					return new AesCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 128);
				case 1:
					return new DesCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 2:
					return new TripleDesCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 3:
					return new RC2Cipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 4:
					return new BlowfishCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 5:
					return new CastCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 6:
					return new RijndaelCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7);
				case 7:
					return new SkipjackCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 8:
					return new TeaCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 64);
				case 9:
					return new TwofishCipher(key.m(), iv.m(), CipherMode.CBC, PaddingMode.PKCS7, 128);
				default:
					throw new DirectoryException(2801, "Error when get decryptor.");
			}
		}
	}
}
