/*
 * Shared helpers for the XML stream classes: capturing and rethrowing errors, normalizing user
 * paths into the slash form used as keys, and building a normalized flatten-key table. NodeStack
 * tracks the names of open elements, with each element's position among same-named siblings.
 * Callbacks store exceptions in error, and ThrowIfFailed raises them later.
 */
using System;

namespace RssDataProvider
{

	internal class XmlStreamBase
	{
		public System.Exception error;
		/// <summary>
		/// An FtpException is rethrown as is; anything else is wrapped with its message.
		/// </summary>
		public void ThrowIfFailed()
		{
			if (error != null)
			{
				if (error is FtpException)
				{
					throw (FtpException)error;
				}
				else
				{
					throw new FtpException("JSON parsing error.", JsonText.GetMessage(error));
				}
			}
		}

		 protected internal string encoding = "utf-8";

		 protected internal bool lowerCaseValues = true;

		/// <summary>
		/// NormalizePath turns each "*" into this marker, which the stream classes test for to
		/// detect wildcard paths.
		/// </summary>
		public static System.String keyPeriodProtector = "%";

		public static string NormalizePath(string path, bool isWrite)
		{
			string msg;
			if (path.Length <= 0)
			{
				msg = "";
			}
			else
			{

					path = path.Replace(@"\", "/");

					path = path.Replace("*", keyPeriodProtector);
					if (!path.StartsWith("/"))
					{
						path = "/" + path;
					}
					if (path.EndsWith("/"))
					{
						if (path.Length == 1)
						{
							return path;
						}
						path = StringHelper.Substring(path, 0, path.Length - 1);
					}
					if (isWrite)
					{
						path = path.Replace("[0]", "");
					}
					string[] pathParts = JsonText.Split(path, false, "/");

					path = "";
					for (int i = 0;i < pathParts.Length;i++)
					{
						if (!JsonText.IsNullOrEmpty(pathParts[i]))
						{
							int idx = pathParts[i].IndexOf(':');
							string ns = pathParts[i];
							// Only the last step may keep a bracket suffix, with whitespace and
							// &quot; removed, so "/x/item[@id = &quot;1&quot;]" ends as
							// "/x/item[@id=1]".
							if (i == pathParts.Length - 1 && pathParts[i].IndexOf('[') > 0)
							{
								int arrayidx = pathParts[i].IndexOf('[');
								idx = ns.IndexOf(':', 0, arrayidx);
								path = path + "/" + StringHelper.Substring(ns, idx + 1, arrayidx);
								string attr = JsonText.RegexReplace(StringHelper.Substring(ns, arrayidx), "\\s+|&quot;", "");
								path += attr;
							}
							else
							{
								path = path + "/" + StringHelper.Substring(ns, idx + 1, ns.Length);
							}
						}
					}
					msg = path;

			}
			return msg;
		}

		 internal static int[] primeArray = new int[]{11, 23, 31, 43, 61, 83, 101, 127, 149, 163, 181, 211, 233, 251, 271, 293, 313, 347, 373, 401};

		/// <summary>
		/// Null input gives an empty collection. Keys are normalized paths, and values are
		/// lowercased when typeToString is set. Capacity is the first table entry above twice the
		/// count: 10 keys give 20, then 23; from 201 keys on, twice the count is used.
		/// </summary>
		public ClaimCollection NormalizeKeys(ClaimCollection input, bool typeToString, bool compactPath)
		{
			ClaimCollection msg;
			if (input == null)
			{
				msg = new ClaimCollection(1);
			}
			else
			{
				int size = input.Count * 2;
				for (int i = 0;i < primeArray.Length;i++)
				{
					if (primeArray[i] > size)
					{
						size = primeArray[i];
						break;
					}
				}
				ClaimCollection output = new ClaimCollection(size);
				ClaimEnumerator it = input.GetKeyEnumerator();
				while (it.MoveNext())
				{
					string temp = (string)it.GetCurrent();
					string val = (string)input.Get(temp);
					string json = NormalizePath(temp, compactPath);
					output.Put(json, typeToString ? val.ToLower() : val);
				}
				msg = output;
			}
			return msg;
		}

		/// <summary>
		/// Per depth, inames and iparents list the names already seen there and their last index.
		/// Push gives each element its zero-based index among same-named siblings, and Pop clears
		/// the lists one level deeper, so a closed element's children start counting afresh.
		/// Example: &lt;a&gt;&lt;b/&gt;&lt;b/&gt;&lt;/a&gt; gives b the indexes 0, then 1.
		/// </summary>
		public sealed class NodeStack
		{
			 private string[] name = new string[16];
			 private int[] iidx = new int[16];
			 private ObjectList[] inames = new ObjectList[16];
			 private ObjectList[] iparents = new ObjectList[16];

			 private int nsize = 16;
			 private int count = 0;


			public  void Push(string nodeName)
			{
				if (count == nsize)
				{
					nsize *= 2;
					string[] tempStr = new string[nsize];
					ArrayUtil.Copy(name, 0, tempStr, 0, count);
					name = tempStr;

					int[] tempInt = new int[nsize];
					ArrayUtil.Copy(iidx, 0, tempInt, 0, count);
					iidx = tempInt;

					ObjectList[] temp = new ObjectList[nsize];
					ArrayUtil.Copy(inames, 0, temp, 0, count);
					inames = temp;

					ObjectList[] temp2 = new ObjectList[nsize];
					ArrayUtil.Copy(iparents, 0, temp2, 0, count);
					iparents = temp2;
				}

				if (inames[count] == null)
				{
					inames[count] = new ObjectList();
					iparents[count] = new ObjectList();
				}

				int currIdx = 0;
				int parentIdx = inames[count].IndexOf(nodeName);
				if (parentIdx >= 0)
				{
					currIdx = (int)iparents[count].i(parentIdx);
					currIdx++;
					iparents[count][parentIdx] = currIdx;
				}
				else
				{
					inames[count].Add(nodeName);
					iparents[count].Add(currIdx);
				}
				name[count] = nodeName;
				iidx[count] = currIdx;

				count++;
			}

			public  void Pop()
			{
				if (count <= 0)
				{
					return;
				}
				// Guards the slot one level past the top, which exists only while the arrays still
				// have room.
				if (count < inames.Length)
				{
					inames[count] = null;
					iparents[count] = null;
				}

				count--;
			}

			public  string GetName(int index)
			{
				return name[index];
			}

			/// <summary>
			/// Returns -1 when the stack is empty.
			/// </summary>
			public  int CurrentIndex()
			{
				int msg;
				if (count == 0)
				{
					msg = -1;
				}
				else
				{
					msg = iidx[count - 1];
				}
				return msg;
			}

			public  int GetIndex(int index)
			{
				return iidx[index];
			}

			public  int Count()
			{
				return count;
			}
		}
	}

}
