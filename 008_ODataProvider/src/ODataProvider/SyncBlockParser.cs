/*
 * Turns a sync document into SyncBlock objects by implementing the writer interface handed to its
 * own ConfigReader: WriteDetail handles each element opening, WriteEntry each closing and
 * WriteStart the text between. fb tracks the position: 0 outside sync, 4 inside sync, 1 in before,
 * 2 in after, and 3 inside a table element whose children become name/value pairs. A before and
 * the after that follows it share one SyncItem, held in TK.Header. The first error is stored in
 * xC, later callbacks return at once, and GetSyncBlocks throws that error after parsing.
 */
namespace ODataProvider
{
	using System;

	internal class SyncBlockParser : IJsonNameWriter
	{
		private int fb;
		private ConfigReader hr;
		private Exception xC = null;
		private ValueList<NameValue> pairs;
		
		private string ay = null;
		private string j = "";
		private string lS = "";
		
		private ValueList<SyncBlock> sY = new ValueList<SyncBlock>();
		
		private SyncBlock TK = null;
		
		public SyncBlockParser(string name)
		{
			this.hr = new ConfigReader(this, new Object());
			hr.Ke();
			
			hr.u("CacheContent=false");
			
			// fb stays 0 until a sync element opens, and elements seen at 0 are ignored rather
			// than reported.
			fb = 0;
			
			this.ay = name;
		}
		
		public SyncBlock[] GetSyncBlocks()
		{
			hr.Y(ay);
			
			// Callbacks record the first error in xC instead of throwing, and it is rethrown here
			// once hr.Y returns.
			if (this.xC != null) {
				throw xC;
			}
			
			return sY.Y(typeof(SyncBlock));
		}
		
		public void WriteStart(string id)
		{
			// Text is kept only among a table element's children (fb 3); WriteEntry stores the
			// latest decoded text when the child closes.
			if(fb == 3) {
				lS = StringHelper.DecodeXmlEntities(id);
			}
		}
		
		public void WriteEnd(string id)
		{
		}
		
		public void WriteEntry(string field, string id, string to, bool textAsField)
		{
			if (this.xC != null)
			{
				return;
			}

			// remove namespace prefix
			string _id = Parser(id);

			// Closing the child that was last opened stores its name with the last text, so
			// <Name>Bob</Name> adds ("Name", "Bob") to the before or after list chosen when the
			// table element opened.
			if(fb == 3 && TextHelper.EqualsIgnoreCase(_id, j)) {
				if(this.pairs != null) {
					this.pairs.Add(new NameValue(j, lS));
				}
			}
			else if(TextHelper.EqualsIgnoreCase(_id, "after")) {
				// Clearing Header here makes the next before or after start a new SyncItem, while
				// closing before keeps Header so the following after fills the same item.
				if(this.TK != null) {
					this.TK.Header = null;
				}
				fb = 2;
			} else if(TextHelper.EqualsIgnoreCase(_id, "before")) {
				fb = 1;
			} else if(TextHelper.EqualsIgnoreCase(_id, "sync")) {
				// Closing sync resets all state, so elements after it are ignored until another
				// sync opens.
				this.TK = null;
				this.pairs = null;
				fb = 0;
			}
		}

		public void WriteBegin(string tailwhere)
		{
		}

		public void WriteIndexedName(int line, string tailwhere)
		{
		}
		
		public void WriteList(string parent, string[] keys)
		{
		}
		
		public void WriteKey(string tier)
		{
		}
		
		public void WriteFinish(string where)
		{
		}
		
		public void WriteTerminator(string where)
		{
		}
		
		public void WriteSeparated(string where, string cause)
		{
		}
		
		public void WriteDetail(string where, string id, string to, bool textAsField)
		{
			if (this.xC != null)
			{
				return;
			}

			// remove namespace prefix
			string _id = Parser(id);

			// A before or after outside any sync is an error, and recording it stops all later
			// callbacks.
			if((TextHelper.EqualsIgnoreCase(_id, "after") || TextHelper.EqualsIgnoreCase(_id, "before")) && TK == null) {
				xC = new Exception("The <before> and <after> blocks must be contained in <sync> blocks. More than one set of <before> and <after> blocks must appear in pairs. Error Position: (" + hr.U + "," + hr.KK() + ").");
			} else if(TextHelper.EqualsIgnoreCase(_id, "after")) {
				// An after right after a before reuses that before's item; an after on its own
				// creates a new one.
				if(TK.Header == null) {
					TK.Header = TK.AddItem();
				}
				fb = 2;
				if (TK.Header.H) {
					return;
				}
				for (int i = 0; i < hr.r(); i++)
				{
					try {
						// Any pair named isupsert whose value decodes to true sets H; a pair that
						// throws is skipped by the empty catch.
						if (StringHelper.EqualsIgnoreCase(hr.j(i), "isupsert") && StringHelper.ToBool(StringHelper.DecodeXmlEntities(hr.b(i)), false)) {
							TK.Header.H = true;
							break;
						}
					}
					catch (Exception) {
					}
				}
			} else if(TextHelper.EqualsIgnoreCase(_id, "before")) {
				// Each before always starts a new SyncItem.
				TK.Header = TK.AddItem();
				
				fb = 1;
			} else if(TextHelper.EqualsIgnoreCase(_id, "sync")) {
				this.TK = new SyncBlock();
				sY.Add(TK);
				
				fb = 4;
			} else if(fb == 2 || fb == 1) {
				if(TK.Header == null) {
					xC = new Exception("The <before> and <after> blocks must be contained in <sync> blocks. More than one set of <before> and <after> blocks must appear in pairs. Error Position: (" + hr.U + "," + hr.KK() + ").");
				} else {
					SyncItem tmp = this.TK.Header;
					string tableName = tmp.E;
					
					// The first table element fixes the item's table name in E; a later one with a
					// different name, such as Customers after Orders, is an error.
					if(tableName.Length == 0) {
						tmp.E = _id;
					} else if(!TextHelper.EqualsIgnoreCase(tableName, _id)) {
						xC = new Exception("The table name does not match. Expected: [" + tableName + "]. Error Position: (" + hr.U + "," + hr.KK() + ").");
					}
					
					// The after side fills bjw and the before side fills g; pairs carried on the
					// table element itself go in before its children.
					this.pairs = fb == 2 ? tmp.bjw : tmp.g;

					for (int i = 0; i < hr.r(); i++)
					{
						this.pairs.Add(new NameValue(hr.j(i), StringHelper.DecodeXmlEntities(hr.b(i))));
					}
					
					// From here on fb 3 collects the table element's children until its block
					// closes.
					fb = 3;
				}
			} else if(fb == 3) {
				// Remembers the child's name so WriteEntry can match its close.
				this.j = _id;
			} else if(fb != 0) {
				// Inside sync but outside before or after (fb 4), any other element is an error.
				xC = new Exception("Unexpected element encountered: [" + id + "]");
			}
		}
		
		public void WriteMember(string where, string id)
		{
		}

		private static string Parser(string id)
		{
			string _id = id;
			// Only the text after the first colon is kept, so "a:b:c" becomes "b:c"; a name
			// without a colon is returned unchanged.
			int index = _id.IndexOf(':');
			if (index > -1)
			{
				_id = TextHelper.Substring(id, index + 1);
			}

			return _id;
		}
	}
}
