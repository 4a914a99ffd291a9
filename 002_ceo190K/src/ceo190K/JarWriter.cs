/*
 * Builds JAR archives on top of a ZIP writer by making sure the entry list holds a META-INF/
 * directory and a META-INF/MANIFEST.MF entry. Before writing, ld finds those entries and inserts
 * any missing one at the front. It then sets two flags that make Ft write them itself, each at
 * most once. The manifest text lives in the manifest field, set through T and read through G. lM
 * refills that field from the manifest entry, wl writes the field's text in place of that entry's
 * data when it is non-empty, and ls clears it again.
 */
using System;
using System.IO;
using System.Data.Sql;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Windows.Forms;
using System.ComponentModel;
using System.Transactions;
using System.Security.Cryptography;
using Microsoft.SqlServer.Server;
namespace ceo190K {
   internal sealed class JarWriter:ZipComponent {
      /// <summary>
      /// Attached as extra data to the META-INF/ header that Ft writes.
      /// </summary>
      private byte[] jarMagic;
      /// <summary>
      /// Set in ld and cleared by Ft once the directory header is written, so it is emitted once
      /// per pass.
      /// </summary>
      private bool writeMetaInfDirectory;
      /// <summary>
      /// True only when the manifest entry has neither its own file nor manifest text, so Ft writes
      /// the built-in manifest.
      /// </summary>
      private bool writeDefaultManifest;
      private void InitJarMagic() {
         jarMagic = new byte[4];
         jarMagic[0] = 0xFE;
         jarMagic[1] = 0xCA;
         jarMagic[2] = 0x00;
         jarMagic[3] = 0x00;
      }
      private String manifest = "";
      public JarWriter(Object owner,Object context):
      base(owner,context) {
         InitJarMagic();
         p("UTF-8");
         // The owner is stored as the listener only when it implements IZipListener; otherwise chn
         // is left untouched.
         bool skip = !(owner is IZipListener);
         if (!skip) {
            chn = (IZipListener)owner;
         }
      }
      private byte[] GetDefaultManifest() {
         // Holds only the version line and the blank line that ends the main section.
         String text = "Manifest-Version: 1.0\n\n";
         return NameComparison.Vb(text);
      }
      public String G() {
         return this.manifest;
      }
      public void T(String value) {
         // When chh equals 2, p gets the busy message first; the value is stored afterwards unless
         // that call throws.
         bool skip = !(chh == 2);
         if (!skip) {
            p(125,"Component is busy.");
         }
         this.manifest = Y(value);
      }
      protected internal override void lX() {
         O.Add(new JarEntry());
      }
      public override void ld() {
         int metaInfIndex;
         int manifestIndex;
         int index;
         String name;
         bool skip = !u();
         if (!skip) {
            p(125,"Component is busy.");
         }
         metaInfIndex = -1;
         manifestIndex = -1;
         index = 0;
         // Matching is case-insensitive and accepts a leading slash; the scan stops once both
         // entries are found.
         while(index<O.Size() && (metaInfIndex==-1 || manifestIndex==-1)) {
            name = ((JarEntry)O.Get(index)).GetName();
            skip = !name.ToUpper().Equals("META-INF/");
            if (!skip) {
               metaInfIndex = index;
            } else {
               skip = !name.ToUpper().Equals("/META-INF/");
               if (!skip) {
                  metaInfIndex = index;
               } else {
                  skip = !name.ToUpper().Equals("META-INF/MANIFEST.MF") && !name.ToUpper().Equals("/META-INF/MANIFEST.MF");
                  if (!skip) {
                     manifestIndex = index;
                  }
               }
            }
            index++;
         }
         // The manifest is inserted first, so the later directory insert lands ahead of it and the
         // result is directory, then manifest.
         skip = !(manifestIndex==-1);
         if (!skip) {
            O.Insert(0,new JarEntry());
            ((JarEntry)O.Get(0)).SetName("META-INF/MANIFEST.MF");
            ((JarEntry)O.Get(0)).SetFile(this.manifest);
            ((JarEntry)O.Get(0)).SetAttributes(32);
            ((JarEntry)O.Get(0)).SetComment("");
            manifestIndex = 0;
         }
         skip = !(metaInfIndex==-1);
         if (!skip) {
            O.Insert(0,new JarEntry());
            ((JarEntry)O.Get(0)).SetName("META-INF/");
            ((JarEntry)O.Get(0)).SetFile("");
            ((JarEntry)O.Get(0)).SetAttributes(16);
            ((JarEntry)O.Get(0)).SetComment("");
            // The directory insert shifts every entry down one place. For example, [a.class]
            // becomes [MANIFEST.MF, a.class] with index 0, then [META-INF/, MANIFEST.MF, a.class]
            // with index 1.
            manifestIndex++;
         }
         // Non-empty text replaces the file of a manifest entry that already existed.
         skip = this.manifest.Equals("");
         if (!skip) {
            ((JarEntry)O.Get(manifestIndex)).SetFile(this.manifest);
         }
         this.writeMetaInfDirectory = true;
         // For a newly inserted manifest with empty text, the file is "" and this flag becomes
         // true.
         writeDefaultManifest = ((JarEntry)O.Get(manifestIndex)).GetFile().Equals("");
         base.ld();
      }
      public override void lM() {
         base.lM();
         // Cleared first, so an archive without a manifest entry leaves the text empty.
         this.manifest = "";
         int index = 0;
         while(index<O.Size()) {
            String name = ((JarEntry)O.Get(index)).GetName().ToUpper();
            bool skip = !name.Equals("META-INF/MANIFEST.MF") && !name.Equals("/META-INF/MANIFEST.MF");
            if (!skip) {
               // Only the first matching entry is used.
               this.manifest = ((JarEntry)O.Get(index)).GetFile();
               break;
            }
            index++;
         }
      }
      protected internal override void Ft(int index,ZipArchiveWriter output) {
         String name = ((JarEntry)O.Get(index)).GetName().ToUpper();
         ZipEntryHeader entry;
         byte[] content;
         // Only exact upper-case names without a leading slash are handled here; every other entry
         // goes to base.Ft.
         bool skip = !this.writeMetaInfDirectory;
         if (!skip) {
            skip = !name.Equals("META-INF/");
            if (!skip) {
               int entryIndex = index;
               bool[] flags = new bool[1];
               A(entryIndex,flags);
               this.writeMetaInfDirectory = false;
               // The directory header carries no data, only jarMagic and the value 16 used for
               // folder entries in ld.
               entry = new ZipEntryHeader("META-INF/");
               entry.SetExtra(jarMagic);
               entry.SetMethod(8);
               entry.DateNow();
               entry.SetAttributes(16);
               output.BeginEntry(entry);
               output.EndEntry();
               B(index);
               return;
            }
         }
         skip = !writeDefaultManifest;
         if (!skip) {
            skip = !name.Equals("META-INF/MANIFEST.MF");
            if (!skip) {
               int entryIndex = index;
               bool[] flags = new bool[1];
               A(entryIndex,flags);
               writeDefaultManifest = false;
               entry = new ZipEntryHeader("META-INF/MANIFEST.MF");
               entry.SetMethod(8);
               entry.DateNow();
               output.BeginEntry(entry);
               // Written only when no manifest file or text was given.
               content = GetDefaultManifest();
               output.Write(content,0,content.Length);
               output.EndEntry();
               B(index);
               return;
            }
         }
         base.Ft(index,output);
      }
      protected internal override void wl(int index) {
         String name = ((JarEntry)O.Get(index)).GetName().ToUpper();
         // base.wl handles the entry unless it is the manifest, the manifest text is non-empty and
         // chi is false.
         bool useBase = !name.Equals("META-INF/MANIFEST.MF") && !name.Equals("/META-INF/MANIFEST.MF") || this.manifest.Equals("")||chi;
         if (!useBase) {
            try {
               k(this.manifest, this.manifest, a.OpenEntry(index), a.GetHeader(index).GetTime(),index);
            } catch(IOException ex) {
               // An IOException from opening or writing the entry goes to C instead of
               // propagating.
               C(ex);
            }
         } else {
            base.wl(index);
         }
      }
      public override void ls() {
            base.ls();
            // T runs the same chh check, so clearing can also trigger the busy message.
            T("");
            p("UTF-8");
      }
   }
   internal sealed class JarEntry:ZipEntry{
      public JarEntry():
      base() {}
   }
}
