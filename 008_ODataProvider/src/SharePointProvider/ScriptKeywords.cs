/*
 * Implements a cache keyword that may only sit under a script element. The constructor parses and
 * checks its attributes, ResolveCache then decides for each request whether stored results are
 * still fresh, and WriteCache or CompleteWrite store new results. Freshness comes either from a
 * duration in minutes or from the newest modification time among comma-separated dependency paths,
 * and a source document newer than the cache file also makes it stale. A fresh cache is replayed
 * into the session output, while a stale one may wrap the output in a CacheWriter that mirrors it
 * into the cache file until committed. ResolveCache must run before WriteCache, because it sets
 * the resolved file and key those writes depend on.
 */
using System;
using System.Text;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlTypes;
using System.Transactions;
namespace SharePointProvider {
	internal sealed class CacheKeyword : KeywordBase {
		private ExpressionRef element;
		private CacheWriter cacheWriter = null;
		private string priority = "default";
		/// <summary>
		/// Cache lifetime in minutes, where -1 means no duration was given. The constructor accepts
		/// that only when a dependency is set or no file is used.
		/// </summary>
		internal long Duration =  -1L;
		private SqlLiteral fileExpr = null;
		private SqlLiteral dependencyExpr = null;
		private SqlLiteral keyExpr = null;
		private SqlLiteral updateExpr = null;
		private string cacheFile = null;
		private string tableName = null;
		private string cacheKey = null;
		/// <summary>
		/// ResolveCache sets this to false for .rst or .aspx sources that have an output. On a hit
		/// it chooses between a raw byte copy and parsing, and on a miss it decides whether a
		/// CacheWriter is installed.
		/// </summary>
		public bool Cacheable = true;
		/// <summary>
		/// Set once cached content has been delivered, so that WriteCache does not store the rows
		/// again.
		/// </summary>
		private bool written = false;
		/// <summary>
		/// 0 means RSS and 1 means SQLite, chosen by the format attribute.
		/// </summary>
		private int format = 0;
		private string sourcePath = null;
		/// <summary>
		/// Reads each attribute once and throws a KeywordException for any unknown name or bad
		/// value, so a misconfigured element fails at construction rather than per request.
		/// </summary>
		public CacheKeyword(ExpressionRef node) {
			this.element = node;
			sourcePath = this.element.Document.FilePath;
			KeywordChecker.CheckParent(this.element.GetParent());
			KeyEnumerator attributes;
			AttributeNode attribute;
			string name, value;
			// The cache may only wrap the results of a script, so the parent's local name must be
			// "script".
			bool flag = this.element.GetParent().GetLocalName().Equals("script");
			if (!flag) {
				throw new KeywordException("mirorel:cache", "Only results of a script can be cached, mirorel:cache cannot be a child of " + this.element.GetParent().GetQualifiedName() + ".", this.element);
			}
			attributes = this.element.Attributes.Enumerate();
			while (attributes.HasMoreElements()) {
				attribute = (AttributeNode)attributes.NextElement();
				name = attribute.GetName();
				value = attribute.GetValue();
				flag = !name.Equals("duration");
				if (!flag) {
					try {
						// The value is parsed as an int, so "5" gives five minutes, while "5.5" or
						// "five" raise the duration error.
						Duration = int.Parse(value);
					}
					catch (System.Exception) {
						throw new KeywordException("mirorel:cache", "Duration is specifed as number of minutes a feed may be cached before it is refreshed, '" + value + "' does not represent minutes.", this.element);
					}
				}
				else {
					flag = !name.Equals("file");
					if (!flag) {
						fileExpr = new SqlLiteral(value, this.element);
					}
					else {
						flag = !name.Equals("key");
						if (!flag) {
							keyExpr = new SqlLiteral(value, this.element);
						}
						else {
							flag = !name.Equals("update");
							if (!flag) {
								updateExpr = new SqlLiteral(value, this.element);
							}
							else {
								flag = !name.Equals("priority");
								if (!flag) {
									// Lowercasing makes the check case-insensitive, so "High" is
									// stored as "high"; two spellings of not-removable are
									// accepted.
									value = value.ToLower();
									flag = value.Equals("low") || value.Equals("belownormal") || value.Equals("normal") || value.Equals("abovenormal") || value.Equals("high") || value.Equals("notremoveable") || value.Equals("notremovable");
									if (!flag) {
										throw new KeywordException("mirorel:cache", "Cache priority must be one of the following: Low, BelowNormal, Normal, AboveNormal, High, NotRemovable.", this.element);
									}
									priority = value;
								}
								else {
									flag = !name.Equals("dependency");
									if (!flag) {
										dependencyExpr = new SqlLiteral(value, this.element);
									}
									else {
										flag = !name.Equals("format");
										if (!flag) {
											value = value.ToLower();
											flag = !value.Equals("rss");
											if (!flag) {
												this.format = 0;
											}
											else {
												flag = !value.Equals("sqlite");
												if (!flag) {
													this.format = 1;
												}
												else {
													throw new KeywordException("mirorel:cache", "Format must be one of the following: Rss, Sqlite.", this.element);
												}
											}
										}
										else {
											flag = !name.Equals("table");
											if (!flag) {
												tableName = value;
											}
											else {
												throw new KeywordException("mirorel:cache", "Unknown attribute " + name + ".", this.element);
											}
										}
									}
								}
							}
						}
					}
				}
			}
			// A file cache needs an expiry rule: it throws only when a file is set but neither a
			// duration nor a dependency is.
			flag = Duration !=  -1L || dependencyExpr != null || fileExpr == null;
			if (!flag) {
				throw new KeywordException("mirorel:cache", "The 'duration' (in minutes) or dependency must be specified to use the file cache.", this.element);
			}
			// With neither a file nor a key there is nowhere to store results.
			flag = fileExpr != null || keyExpr != null;
			if (!flag) {
				throw new KeywordException("mirorel:cache", "Either a file or a key must be specified to cache contents.", this.element);
			}
		}
		public void WriteCache(SessionSettings session, ValueList rows) {
			// Skipped when content was already served, or when ResolveCache set neither a file nor
			// a key. Write failures are swallowed so that caching never breaks the response.
			bool flag = written || cacheFile == null && cacheKey == null;
			if (!flag) {
				try {
					flag = cacheFile == null;
					if (!flag) {
						flag = !(this.format == 1);
						if (!flag) {
							SqliteCache.Write(session, rows, cacheFile, tableName);
						}
						else {
							RssCache.Write(session, rows, cacheFile);
						}
					}
				}
				catch (System.Exception) {
				}
			}
		}
		private void ReadKeyedCache(SessionSettings session) {
		}
		public void ResolveCache(SessionSettings session) {
			string fileName = null;
			bool forceUpdate;
			string update;
			FileService fileService;
			long current, expires;
			bool exists;
			long cacheModified, latest;
			string dependencies;
			FileHandle source;
			bool valid;
			CacheFileStream stream;
			CacheWriter writer;
			// Cacheable turns false only when the source path ends in .rst or .aspx and the
			// session has an output.
			bool flag = sourcePath == null || (!sourcePath.EndsWith(".rst") && !sourcePath.EndsWith(".aspx")) || session.GetOutput() == null;
			if (!flag) {
				Cacheable = false;
			}
			flag = keyExpr == null;
			if (!flag) {
				// For example, application id "app" and key "feed" give the key "app_feed".
				cacheKey = AliasResolver.GetApplicationId() + "_" + keyExpr.Evaluate(session);
				ReadKeyedCache(session);
			}
			else {
				forceUpdate = false;
				flag = updateExpr == null;
				if (!flag) {
					update = updateExpr.Evaluate(session);
					// Any case of "true" forces a refresh, which skips the timestamp lookup below
					// so the cache counts as missing.
					flag = !SplitHelper.EqualsIgnoreCase(update, "true");
					if (!flag) {
						forceUpdate = true;
					}
				}
				fileName = fileExpr.Evaluate(session);
				cacheFile = AliasResolver.ResolvePath(session, fileName);
				fileService = (FileService)session.GetService("file.service");
				current = 0L;
				expires = 0L;
				exists = false;
				cacheModified = 0L;
				latest = 0L;
				flag = forceUpdate;
				if (!flag) {
					try {
						// exists stays false when the lookup throws, for example when the file has
						// not been written yet.
						cacheModified = fileService.GetLastModified(cacheFile);
						exists = true;
					}
					catch (System.Exception) {
					}
				}
				// Dependency mode: the cache is stale once the newest dependency is as new as or
				// newer than the cache file, because current becomes that timestamp and expires
				// becomes the cache time.
				flag = !exists || dependencyExpr == null;
				if (!flag) {
					dependencies = dependencyExpr.Evaluate(session);
					flag = dependencies.Equals("");
					if (!flag) {
						latest = GetDependencyTimestamp(dependencies, fileService);
					}
					else {
						throw new ProviderException("mirorel:cache", "The dependency list should not be empty.");
					}
					current = latest;
					expires = cacheModified;
				}
				else {
					current = Stopwatch.CurrentMillis();
					// For example, Duration 5 and cacheModified 1,000,000 give expires 1,300,000,
					// so any time from 1,300,000 ms on is stale.
					expires = cacheModified + Duration * 60L * 1000L;
				}
				source = new FileHandle(sourcePath);
				// A hit needs three things: the file exists, it has not expired, and the source
				// document is strictly older than the cache file.
				flag = !exists || current >= expires || !(source.LastModified() < cacheModified);
				if (!flag) {
					valid = IsCacheValid(session, fileName, cacheModified);
					flag = !valid;
					if (!flag) {
						flag = !Cacheable;
						if (!flag) {
							flag = !(this.format == 1);
							if (!flag) {
								ReadSqliteCache(session);
							}
							else {
								this.ParseCacheFile(session, fileService);
							}
						}
						else {
							CopyCacheFile(session, fileService);
						}
					}
					else {
						written = true;
					}
				}
				else {
					// On a miss a CacheWriter is installed only when Cacheable is false; it tees
					// the current output into the cache file, and CompleteWrite must later commit
					// it.
					flag = Cacheable;
					if (!flag) {
						try {
							stream = new CacheFileStream(cacheFile, session);
							writer = new CacheWriter(session.GetOutput(), stream, session);
							cacheWriter = writer;
							session.SetOutput(writer);
						}
						catch (System.Exception ex) {
							// If the cache file cannot be opened, the error is logged and the
							// original output is kept, so the request still renders.
							session.Log.Error("Could not open the cache file " + cacheFile + ".", ex);
						}
					}
				}
			}
		}
		/// <summary>
		/// Returns the larger of since and the modification time of path. For a directory with
		/// recurse set, it checks only its direct entries, since the inner calls pass false. Entry
		/// types other than file or dir leave since unchanged.
		/// </summary>
		private long GetLatestModified(string path, DirectoryFileService fileService, long since, bool recurse) {
			long latest = since;
			string entryType = fileService.GetEntryType(path, "");
			long modified;
			FileEntry[] entries;
			bool flag = !entryType.Equals("file");
			if (!flag) {
				modified = fileService.GetLastModified(path);
				flag = modified <= latest;
				if (!flag) {
					latest = modified;
				}
			}
			else {
				flag = !entryType.Equals("dir") || !recurse;
				if (!flag) {
					entries = fileService.List(path, "*", "");
					flag = entries == null;
					if (!flag) {
						for (int index = 0; index < entries.Length; index++) {
							modified = GetLatestModified(entries[index].Name, fileService, latest, false);
							flag = modified <= latest;
							if (!flag) {
								latest = modified;
							}
						}
					}
				}
			}
			return latest;
		}
		/// <summary>
		/// Splits the list on commas and keeps the largest timestamp, which starts at 0. Any lookup
		/// failure becomes a ProviderException naming the failing path.
		/// </summary>
		private long GetDependencyTimestamp(string dependencies, FileService fileService) {
			long latest = 0L;
			ValueList paths = AliasResolver.Split(dependencies, ",");
			for (int index = 0; index < paths.Size(); index++) {
				string path = (string)paths.Get(index);
				long modified;
				bool flag;
				try {
					flag = !(fileService is DirectoryFileService);
					if (!flag) {
						modified = GetLatestModified(path, (DirectoryFileService)fileService, latest, true);
					}
					else {
						modified = fileService.GetLastModified(path);
					}
					flag = modified <= latest;
					if (!flag) {
						latest = modified;
					}
				}
				catch (System.Exception ex) {
					throw new ProviderException("mirorel:cache", "Could not check the last modified time for the dependency: " + path + ". The error was " + ExceptionDescriber.Describe(ex));
				}
			}
			return latest;
		}
		private void ReadSqliteCache(SessionSettings session) {
			try {
				// written becomes true only if the read succeeds; a failure leaves it false so
				// that fresh rows get stored.
				SqliteCache.Read(session, cacheFile, tableName);
				written = true;
			}
			catch (System.Exception) {
			}
		}
		/// <summary>
		/// Streams the cache file into the output in 2048-byte chunks until Read returns -1.
		/// written becomes true only after a full copy, although bytes already copied stay in the
		/// output if a later read fails.
		/// </summary>
		private void CopyCacheFile(SessionSettings session, FileService fileService) {
			CacheInputStream input = null;
			byte[] buffer;
			int count;
			bool flag;
			try {
				buffer = new byte[2048];
				input = (CacheInputStream)fileService.Open(cacheFile, "r", false);
				while ((count = input.Read(buffer)) !=  -1) {
					session.GetOutput().Write(buffer, 0, count);
				}
				written = true;
			}
			catch (System.Exception) {
			}
			finally {
				// The stream is closed even after a failure, and close errors are ignored.
				flag = input == null;
				if (!flag) {
					try {
						input.Close();
					}
					catch (System.Exception) {
					}
				}
			}
		}
		private void ParseCacheFile(SessionSettings session, FileService fileService) {
			CacheInputStream input = null;
			RssFeedReader reader = new RssFeedReader(session);
			byte[] buffer;
			int count;
			bool flag;
			try {
				buffer = new byte[2048];
				input = (CacheInputStream)fileService.Open(cacheFile, "r", false);
				while ((count = input.Read(buffer)) !=  -1) {
					// Each chunk is converted and fed to the reader separately, so the reader
					// receives the file as a series of pieces.
					reader.Feed(HexConverter.GetString(buffer, 0, count));
				}
				written = true;
			}
			catch (System.Exception) {
			}
			finally {
				flag = input == null;
				if (!flag) {
					try {
						input.Close();
					}
					catch (System.Exception) {
					}
				}
			}
		}
		/// <summary>
		/// Always returns true, so every cache that passes the timestamp checks is served.
		/// </summary>
		private bool IsCacheValid(SessionSettings session, string fileName, long modified) {
			bool valid = true;
			return valid;
		}
		public bool IsWritten() {
			return written;
		}
		/// <summary>
		/// Commits only when a CacheWriter was installed and the request ended without error, so a
		/// failed render never replaces the cached content. Commit failures are logged.
		/// </summary>
		public void CompleteWrite(SessionSettings session, System.Exception error) {
			try {
				bool flag = cacheWriter == null || error != null;
				if (!flag) {
					cacheWriter.Commit();
				}
			}
			catch (System.Exception ex) {
				session.Log.Error("Could not write to the cache.", ex);
			}
		}
		/// <summary>
		/// Only DefaultCodeBuilder is handled, and its path always throws; any other builder
		/// reports the keyword as unsupported.
		/// </summary>
		public void ProcessKeyword(CodeBuilder builder) {
			bool flag = !(builder is DefaultCodeBuilder);
			if (!flag) {
				ProcessDefault((DefaultCodeBuilder)builder);
			}
			else {
				builder.ThrowNotSupported("mirorel:cache");
			}
		}
		private void ProcessDefault(DefaultCodeBuilder builder) {
			throw new ProviderException("mirorel:compile", "MIRORELCacheKeyWord only should be compiled via MIRORELRootKeyWord.");
		}
		/// <summary>
		/// Returns null after ThrowNotSupported for builders other than DefaultCodeBuilder.
		/// </summary>
		public string CompileKeyword(CodeBuilder builder) {
			string code;
			bool flag = !(builder is DefaultCodeBuilder);
			if (!flag) {
				code = CompileDefault((DefaultCodeBuilder)builder);
			}
			else {
				builder.ThrowNotSupported("mirorel:cache");
				code = null;
			}
			return code;
		}
		/// <summary>
		/// Emits the element's expression when one exists, then a constructor call that carries
		/// every parsed attribute.
		/// </summary>
		private string CompileDefault(DefaultCodeBuilder builder) {
			string code;
			bool flag = this.element == null;
			if (!flag) {
				builder.AppendExpression(this.element).NewLine();
			}
			// The argument order must match the constructor parameters of the generated
			// MIRORELCacheKeyWord declaration.
			object[] args = new object[9];
			args[0] = Duration;
			args[1] = fileExpr;
			args[2] = keyExpr;
			args[3] = priority;
			args[4] = dependencyExpr;
			args[5] = this.format;
			args[6] = tableName;
			args[7] = updateExpr;
			// This is passed as a string to DeclareNew like the other arguments.
			args[8] = "getFileBeingParsed()";
			code = builder.DeclareNew("MIRORELCacheKeyWord", args);
			builder.EndStatement();
			return code;
		}
		/// <summary>
		/// Replaces the path taken from the document. This changes the .rst or .aspx check and the
		/// source timestamp that ResolveCache compares against the cache file.
		/// </summary>
		public void SetSourcePath(string path) {
			sourcePath = path;
		}
	}
	/// <summary>
	/// Request context that passes emitted records on to an optional node sink.
	/// </summary>
	internal sealed class RootKeyword : RequestContext {
		private INodeSink sink = null;
		public RootKeyword(INodeSink sink) {
			this.sink = sink;
		}
		/// <summary>
		/// Each record is wrapped and marked complete before the sink receives it; with no sink the
		/// record is dropped.
		/// </summary>
		public void Emit(SessionSettings session, DataRecord record) {
			IResponseWrapper wrapper;
			bool flag = sink == null;
			if (!flag) {
				wrapper = new IResponseWrapper(record);
				wrapper.SetComplete(true);
				sink.Accept(wrapper);
			}
		}
	}
}
