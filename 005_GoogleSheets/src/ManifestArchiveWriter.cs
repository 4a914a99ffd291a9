/*
 * Specializes ArchiveWriter so that each written archive includes a META-INF/ directory entry and
 * a META-INF/MANIFEST.MF entry. bQ finds both in c or inserts them at the front, then runs the
 * base write loop. WriteEntry writes these two itself with fixed headers, and every other entry
 * goes through the base path. bS and DD keep manifestText in step with the manifest entry of a
 * loaded archive.
 */
using System;
using System.IO;

namespace GoogleSheets
{
	internal sealed class ManifestArchiveWriter : ArchiveWriter
	{
		private string manifestText = "";
		private byte[] directoryExtraField;

		private void InitExtraField()
		{
			// Attached only to the META-INF/ header in WriteEntry.
			directoryExtraField = new byte[4];
			directoryExtraField[0] = unchecked((byte) 254);
			directoryExtraField[1] = unchecked((byte) 0xCA);
			directoryExtraField[2] = 0;
			directoryExtraField[3] = 0;
		}

		public ManifestArchiveWriter(object callback, object owner): base(callback, owner)
		{
			// The same encoding is set again at the end of bJ.
			InitExtraField();
			((ArchiveOptionsBase)this).K("UTF-8");
			// ManifestOptions replaces cgz; RequestPassword uses it only if it is also a
			// PasswordCallback.
			if (callback is ManifestOptions)
			{
				cgz = (ManifestOptions) callback;
			}
		}

		private byte[] GetDefaultManifest()
		{
			string text = "Manifest-Version: 1.0\n\n";
			return ByteConverter.BV(text);
		}

		public string GetManifestText()
		{
			return manifestText;
		}

		public void SetManifestText(string value)
		{
			// Refused while l is 2, the value bQ holds during a write.
			if (l == 2)
			{
				q(125, "Component is busy.");
			}
			manifestText = RU(value);
		}

		protected internal override void bM()
		{
			c.Add(new ManifestEntry());
		}

		private bool writeManifestDirectory = false, writeManifestFile = false;

		public override void bQ()
		{
			if (u())
			{
				q(125, "Component is busy.");
			}
			int directoryIndex = -1;
			int manifestIndex = -1;
			// Names are matched in upper case, with or without a leading slash, and the search
			// stops once both are found.
			for (int index = 0; index < c.R() && (directoryIndex == -1 || manifestIndex == -1); index++)
			{
				string name = ((ManifestEntry) c.I(index)).u();
				if (name.ToUpper().Equals("META-INF/"))
				{
					directoryIndex = index;
				}
				else if (name.ToUpper().Equals("/META-INF/"))
				{
					directoryIndex = index;
				}
				else if (name.ToUpper().Equals("META-INF/MANIFEST.MF") || name.ToUpper().Equals("/META-INF/MANIFEST.MF"))
				{
					manifestIndex = index;
				}
			}
			// Both inserts go to index 0, so when both are missing the directory ends at 0 and the
			// manifest moves to 1, hence manifestIndex++.
			if (manifestIndex == -1)
			{
				c.m(0, new ManifestEntry());
				((ManifestEntry) c.I(0)).v("META-INF/MANIFEST.MF");
				((ManifestEntry) c.I(0)).ya(manifestText);
				((ManifestEntry) c.I(0)).F(32);
				((ManifestEntry) c.I(0)).E("");
				manifestIndex = 0;
			}
			if (directoryIndex == -1)
			{
				c.m(0, new ManifestEntry());
				((ManifestEntry) c.I(0)).v("META-INF/");
				((ManifestEntry) c.I(0)).ya("");
				((ManifestEntry) c.I(0)).F(16);
				((ManifestEntry) c.I(0)).E("");
				manifestIndex++;
			}
			if (!manifestText.Equals(""))
			{
				((ManifestEntry) c.I(manifestIndex)).ya(manifestText);
			}
			writeManifestDirectory = true;
			// The default manifest is written only when the manifest entry's C() is empty;
			// otherwise the base path writes it.
			writeManifestFile = ((ManifestEntry) c.I(manifestIndex)).C().Equals("");
			base.bQ();
		}

		public override void bS()
		{
			base.bS();
			manifestText = "";
			for (int index = 0; index < c.R(); index++)
			{
				string name = ((ManifestEntry) c.I(index)).u().ToUpper();
				if (name.Equals("META-INF/MANIFEST.MF") || name.Equals("/META-INF/MANIFEST.MF"))
				{
					manifestText = ((ManifestEntry) c.I(index)).C();
					break;
				}
			}
		}

		protected internal override void WriteEntry(int index, EntryWriter writer)
		{
			string name = ((ManifestEntry) c.I(index)).u().ToUpper();
			EntryHeader header;
			byte[] manifest;
			if (writeManifestDirectory && name.Equals("META-INF/"))
			{
				// h is called with a fresh array and its answer is ignored; clearing the flag
				// makes each special entry be written at most once per bQ.
				h(index, new bool[1]);
				writeManifestDirectory = false;
				header = new EntryHeader("META-INF/");
				header.tt(directoryExtraField);
				header.C(8);
				header.tM();
				header.tC(16);
				writer.WriteRecord(header);
				writer.Flush();
				C(index);
				return;
			}
			if (writeManifestFile && name.Equals("META-INF/MANIFEST.MF"))
			{
				h(index, new bool[1]);
				writeManifestFile = false;
				header = new EntryHeader("META-INF/MANIFEST.MF");
				header.C(8);
				header.tM();
				writer.WriteRecord(header);
				manifest = GetDefaultManifest();
				writer.Write(manifest, 0, manifest.Length);
				writer.Flush();
				C(index);
				return;
			}
			base.WriteEntry(index, writer);
		}

		protected internal override void DD(int index)
		{
			string name = ((ManifestEntry) c.I(index)).u().ToUpper();
			// A loaded manifest entry with non-empty manifestText goes to o with manifestText as
			// both arguments, unless cancelled.
			if ((name.Equals("META-INF/MANIFEST.MF") || name.Equals("/META-INF/MANIFEST.MF")) && !manifestText.Equals("") && !cgt)
			{
				try
				{
					o(manifestText, manifestText, Saver.q(index), Saver.W(index).tR(), index);
				}
				catch (IOException ex)
				{
					t((Exception) ex);
				}
			}
			else
			{
				base.DD(index);
			}
		}

		public override void bJ()
		{
			base.bJ();
			SetManifestText("");
			((ArchiveOptionsBase)this).K("UTF-8");
		}
	}
}
