using System;
using System.Collections.Generic;

namespace GoogleSheets {
	/// <summary>
	/// A file or folder of the Drive client of the other component version (DriveFileClient), as its
	/// files resource gives it: read in with the setters (v id, p name, g MIME type, FY folder, d
	/// description, F created, C modified, FA size, FQ trashed, FF starred, A viewers can copy, I
	/// parents, O icon link, E extension, s MD5, h original name, m and n the owner's name and
	/// address, Fb team drive, Fk viewed, Fd web link) and read with the getters (n id, R name, d MIME
	/// type, EC folder, B description, t created, F modified, EE size, Ep trashed, Et starred, E
	/// viewers can copy, Eq parents, C icon link, p the owner's address, EB the MD5).
	/// </summary>
	internal sealed class FileResource {
		private string id = "", name = "", mimeType = "", description = "", created = "", modified = "", parents = "", iconLink = "";
		private string extension = "", md5 = "", originalName = "", ownerName = "", ownerEmail = "", teamDrive = "", webLink = "";
		private int folder;
		private long size;
		private bool trashed, starred, viewersCanCopy, viewed;

		public void v(string value) { id = value ?? ""; }
		public void p(string value) { name = value ?? ""; }
		public void g(string value) { mimeType = value ?? ""; }
		public void FY(int value) { folder = value; }
		public void d(string value) { description = value ?? ""; }
		public void F(string value) { created = value ?? ""; }
		public void C(string value) { modified = value ?? ""; }
		public void FA(long value) { size = value; }
		public void FQ(bool value) { trashed = value; }
		public void FF(bool value) { starred = value; }
		public void A(bool value) { viewersCanCopy = value; }
		public void I(string value) { parents = value ?? ""; }
		public void O(string value) { iconLink = value ?? ""; }
		public void E(string value) { extension = value ?? ""; }
		public void s(string value) { md5 = value ?? ""; }
		public void h(string value) { originalName = value ?? ""; }
		public void m(string value) { ownerName = value ?? ""; }
		public void n(string value) { ownerEmail = value ?? ""; }
		public void Fb(string value) { teamDrive = value ?? ""; }
		public void Fk(bool value) { viewed = value; }
		public void Fd(string value) { webLink = value ?? ""; }

		public string n() { return id; }
		public string R() { return name; }
		public string d() { return mimeType; }
		public int EC() { return folder; }
		public string B() { return description; }
		public string t() { return created; }
		public string F() { return modified; }
		public long EE() { return size; }
		public bool Ep() { return trashed; }
		public bool Et() { return starred; }
		public bool E() { return viewersCanCopy; }
		public string Eq() { return parents; }
		public string C() { return iconLink; }
		public string p() { return ownerEmail; }
		public string EB() { return md5; }

		/// <summary>Takes every value of another item.</summary>
		public void Fx(FileResource other) { Copy(other, this); }

		private static void Copy(FileResource from, FileResource to) {
			to.id = from.id; to.name = from.name; to.mimeType = from.mimeType; to.description = from.description; to.created = from.created;
			to.modified = from.modified; to.parents = from.parents; to.iconLink = from.iconLink; to.extension = from.extension; to.md5 = from.md5;
			to.originalName = from.originalName; to.ownerName = from.ownerName; to.ownerEmail = from.ownerEmail; to.teamDrive = from.teamDrive;
			to.webLink = from.webLink; to.folder = from.folder; to.size = from.size; to.trashed = from.trashed; to.starred = from.starred;
			to.viewersCanCopy = from.viewersCanCopy; to.viewed = from.viewed;
		}
	}

	/// <summary>
	/// A permission of a Drive item: read in with y id, t role, v type, g address, p domain, A
	/// whether the file can be found; B is what applying it does (0 nothing, 1 add, 2 update, 3
	/// delete; m(int) sets it); read with R id, m role, u type, q address, g domain, F discovery.
	/// </summary>
	internal sealed class PermissionResource {
		private string id = "", email = "", domain = "";
		private int role, type, operation;
		private bool discoverable;

		public void y(string value) { id = value ?? ""; }
		public void t(int value) { role = value; }
		public void v(int value) { type = value; }
		public void g(string value) { email = value ?? ""; }
		public void p(string value) { domain = value ?? ""; }
		public void A(bool value) { discoverable = value; }
		public void m(int value) { operation = value; }

		public int B() { return operation; }
		public string R() { return id; }
		public int m() { return role; }
		public int u() { return type; }
		public string q() { return email; }
		public string g() { return domain; }
		public bool F() { return discoverable; }
	}

	/// <summary>A team drive: read in with v id, n name, d created, F its capabilities (flags); read with h id, m name, C created, W capabilities.</summary>
	internal sealed class TeamDriveResource {
		private string id = "", name = "", created = "";
		private int capabilities;

		public void v(string value) { id = value ?? ""; }
		public void n(string value) { name = value ?? ""; }
		public void d(string value) { created = value ?? ""; }
		public void F(int value) { capabilities = value; }

		public string h() { return id; }
		public string m() { return name; }
		public string C() { return created; }
		public int W() { return capabilities; }
	}

	/// <summary>A list of texts: q adds, u gives one, C counts, W finds (-1 when absent), K empties.</summary>
	internal sealed class StringList {
		private readonly List<string> items = new List<string>();
		public void q(string value) { items.Add(value); }
		public string u(int index) { return items[index]; }
		public int C() { return items.Count; }
		public int W(string value) { return items.IndexOf(value); }
		public void K() { items.Clear(); }
	}

	/// <summary>The local file of a transfer: O sets its path, C and W give it, u its length, A adds to it (an extension), K clears it.</summary>
	internal sealed class LocalFilePathHolder {
		private string path = "";
		public void O(string value) { path = value ?? ""; }
		public string C() { return path; }
		public string W() { return path; }
		public int u() { return path.Length; }
		public void A(string text) { path += text; }
		public void K() { path = ""; }
	}

	/// <summary>Told of what the Drive client does: the resources, permissions and team drives it lists, its progress, status, messages and errors.</summary>
	internal interface IDriveEventListener {
		void OnLog(string level, string message, bool request, string kind, int code);
		void OnError(int code, string message);
		void OnWarning(int code, string message);
		void OnStart(int direction);
		void OnStatus(int code, string message);
		void OnChunkProgress(int chunk, int chunks, bool[] cancel);
		void OnMessage(string name, string value);
		void OnResourceInfo(string id, int role, int type, string email, string domain, bool discoverable);
		void OnResourceReceived(string id, string name, string owner, string description, int folder, string md5, string created, string modified, long size, bool trashed);
		void OnFileEvent(string name, string value, string a, string b, string c, bool d);
		void OnProgressPercent(int percent);
		void OnNamedValue(string name, int code, string value);
		void OnPermissionEvent(string id, string name, string created, int capabilities);
		void OnDataChunk(int direction, long offset, int length, byte[] data);
	}

	/// <summary>Told of the transfer's URL and its bytes as they come.</summary>
	internal interface IDriveTransferObserver {
		void OnUrl(string url);
		void OnBytes(byte[] data, string a, string b, string c, bool[] d);
	}
}
