/*
 * Wraps an XPathHelper and exposes three of its collections through count and index getters: UU
 * items cast to TableInfo2, M items cast to XmlAttribute and UH items cast to XmlChild. It also
 * exposes scalar getters. The adapter registers itself with the helper as IPathOperations and
 * forwards those callbacks to an optional IMetadataCallback. Setters and the two execute methods
 * wrap a ClientException in a NativeException, while getters do not wrap.
 */
using System;
using System.Xml;
using System.Security.Cryptography;
using System.Drawing.Design;
namespace SharePointProvider
{
	internal class MetadataAdapter : IPathOperations,IDisposable
	{
		/// <summary>
		/// A null callback means every path operation the helper reports is silently dropped.
		/// </summary>
		public MetadataAdapter() : this(null) {}

		private XPathHelper metadata = null;

		private IMetadataCallback callback = null;

		public MetadataAdapter(IMetadataCallback handler)
		{
			callback = handler;
			// A ClientException during setup is discarded, so construction itself does not fail on
			// it.
			try
			{
				// This instance is passed both as the owner and as the IPathOperations sink.
				metadata = new XPathHelper(this,(IPathOperations)this);
				// Tu, TT and To get new values later through SetAutoCommit, SetStrictMode and
				// SetLocation; Z is set only here.
				metadata.Tu(true);
				metadata.Z(true);
				metadata.TT(true);
				metadata.To("");
			} catch(ClientException) {}
		}

		public void Dispose()
		{
			if(metadata != null)
			{
				metadata.Dispose();
				metadata = null;
			}
		}

		public void SetAutoCommit(bool value)
		{
			try
			{
				metadata.Tu(value);
			} catch(ClientException ex)
			{
				throw new NativeException(ex);
			}
		}

		public int GetTableCount()
		{
			// The collection is fetched again on every call. Index arguments to the related
			// getters must lie between 0 and Count minus 1, and an out-of-range index throws
			// whatever the collection throws, unwrapped.
			int count = metadata.UU().Count;
			return count;
		}

		public string GetTableName(int index)
		{
			// An element that is not a TableInfo2 makes this cast throw InvalidCastException.
			string result = ((TableInfo2)metadata.UU()[index]).k();
			return result;
		}

		public string GetTableDescription(int index)
		{
			string result = ((TableInfo2)metadata.UU()[index]).P();
			return result;
		}

		public void SetStrictMode(bool value)
		{
			try
			{
				metadata.TT(value);
			} catch(ClientException ex)
			{
				throw new NativeException(ex);
			}
		}

		public int GetParameterCount()
		{
			// The parameter getters below index the same M() collection and cast each item to
			// XmlAttribute.
			int count = metadata.M().Count;
			return count;
		}

		public string GetParameterName(int index)
		{
			string result = ((XmlAttribute)metadata.M()[index]).X();
			return result;
		}

		public string GetParameterType(int index)
		{
			string result = ((XmlAttribute)metadata.M()[index]).M();
			return result;
		}

		public string GetParameterDefault(int index)
		{
			string result = ((XmlAttribute)metadata.M()[index]).G();
			return result;
		}

		public string GetParameterMode(int index)
		{
			string result = ((XmlAttribute)metadata.M()[index]).j();
			return result;
		}

		public int GetColumnCount()
		{
			// The column getters below index UH() and cast each item to XmlChild.
			int count = metadata.UH().Count;
			return count;
		}

		public string GetColumnName(int index)
		{
			string result = ((XmlChild)metadata.UH()[index]).P();
			return result;
		}

		public string GetColumnType(int index)
		{
			string result = ((XmlChild)metadata.UH()[index]).I();
			return result;
		}

		public string GetColumnLength(int index)
		{
			string result = ((XmlChild)metadata.UH()[index]).M();
			return result;
		}

		public string GetColumnPrecision(int index)
		{
			string result = ((XmlChild)metadata.UH()[index]).G();
			return result;
		}

		public string GetCatalogName()
		{
			// Scalar getters pass the helper's value through with no exception wrapping.
			string result = metadata.Uw();
			return result;
		}

		public string GetSchemaName()
		{
			string result = metadata.Un();
			return result;
		}

		public string GetDatabaseName()
		{
			string result = metadata.UA();
			return result;
		}

		public string GetServerName()
		{
			string result = metadata.UY();
			return result;
		}

		public void SetLocation(string value)
		{
			try
			{
				metadata.To(value);
			} catch(ClientException ex)
			{
				throw new NativeException(ex);
			}
		}

		public string GetVersionInfo()
		{
			string result = metadata.Uv();
			return result;
		}

		public string GetProductName()
		{
			string result = metadata.UI();
			return result;
		}

		public string GetDescription()
		{
			string result = metadata.UR();
			return result;
		}

		public string ExecuteQuery(string query)
		{
			try
			{
				// Returns the helper's result unchanged. A ClientException becomes a
				// NativeException that keeps its numeric code.
				return metadata.n(query);
			} catch(ClientException ex)
			{
				throw new NativeException(ex);
			}
		}

		public void ExecuteCommand(string command)
		{
			try
			{
				metadata.G(command);
			} catch(ClientException ex)
			{
				throw new NativeException(ex);
			}
		}

		/// <summary>
		/// Each path handler forwards its arguments in the same order to the callback's matching
		/// member, and does nothing when no callback was given.
		/// </summary>
		public virtual void DeleteFile(string path)
		{
			if(callback != null)
			{
				callback.Et(path);
			}
		}

		public virtual void CreateFolder(string path)
		{
			if(callback != null)
			{
				callback.Ez(path);
			}
		}

		public virtual void CopyPath(string path, string target, string name, bool flag)
		{
			if(callback != null)
			{
				callback.K(path,target,name,flag);
			}
		}

		public virtual void MovePath(string path)
		{
			if(callback != null)
			{
				callback.iU(path);
			}
		}

		public virtual void RenameIndexed(int index, string name)
		{
			if(callback != null)
			{
				callback.Q(index,name);
			}
		}

		public virtual void Archive(string path, string[] entries)
		{
			if(callback != null)
			{
				// The callback receives the same entries array, not a copy.
				callback.o(path,entries);
			}
		}

		public virtual void OpenFile(string path)
		{
			if(callback != null)
			{
				callback.iE(path);
			}
		}

		public virtual void CloseFile(string path)
		{
			if(callback != null)
			{
				callback.ii(path);
			}
		}

		public virtual void FlushFile(string path)
		{
			if(callback != null)
			{
				callback.iK(path);
			}
		}

		public virtual void AppendText(string path, string text)
		{
			if(callback != null)
			{
				callback.N(path,text);
			}
		}

		public virtual void SaveFile(string path, string target, string name, bool flag)
		{
			if(callback != null)
			{
				callback.c(path,target,name,flag);
			}
		}

		public virtual void LoadFile(string path, string text)
		{
			if(callback != null)
			{
				callback.g(path,text);
			}
		}
	}

}
