/*
 * Turns mirorel template tag elements into objects that the template engine later executes. Each
 * constructor walks the element's attributes and maps each accepted name, compared
 * case-insensitively or by prefix, onto a field. It throws TagException on an unknown name or on a
 * missing or conflicting combination, so bad markup fails when the template is parsed. The five
 * conditional tags extend MirorelTagBase and set P to an operation string, and only CheckTag
 * overrides Apply. ImportTag, BinaryIncludeTag and IncludeTag are ScriptElements whose Run does
 * the work at execution time: registering a library, streaming file bytes to the output, or
 * loading another script and running it nested, with a cache and a depth limit of 200.
 */
using System;

namespace FacebookConnector {
	/// <summary>
	/// Accepts attr, item, action and value. When value is given, Apply evaluates it directly;
	/// otherwise Apply defers to the base class with P set to "hasvalue".
	/// </summary>
	sealed class CheckTag : MirorelTagBase {
		/// <summary>
		/// Set only by the "value" attribute. While it stays null, Apply hands the whole call to
		/// the base class.
		/// </summary>
		private ValueExpression valueExpression = null;

		public CheckTag(TagElement element) {
			this.g = element;
			this.apg = null;
			// Each branch simply reassigns its field, so a repeated attribute overwrites the
			// earlier one. "ATTR" and "attr" both match.
			for (KeyEnumerator attributes = g.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				if (StringOps.EqualsIgnoreCase(name, "attr")) {
					this.apf = new ValueExpression(value, g);
				}
				else if (StringOps.EqualsIgnoreCase(name, "item")) {
					this.b = new ValueExpression(value, g);
				}
				else if (StringOps.EqualsIgnoreCase(name, "action")) {
					this.y = value;
				} else if (StringOps.EqualsIgnoreCase(name, "value")) {
					this.valueExpression = new ValueExpression(value, g);
				}
				else {
					throw new TagException("mirorel:check", "Unknown attribute " + name + ".", g);
				}
			}
			this.P = "hasvalue";

			// At least one of attr or value is required. Unlike NotNullTag and NullTag, item alone
			// does not satisfy this check.
			bool hasTarget = (this.apf != null || this.valueExpression != null);
			if (!hasTarget) {
				throw new TagException("mirorel:check", "Attribute 'attr' or 'value' must be specified for mirorel:check.", g);
			}

			// A tag that uses value cannot also use attr.
			bool conflicting = (this.valueExpression != null && (this.apf != null || this.d != null));
			if (conflicting) {
				throw new TagException("mirorel:check", "If 'value' is specified 'attr' may not be specfied in mirorel:check.", g);
			}
		}

		public override void Apply(ExecutionContext context) {
			bool noValue = (this.valueExpression == null);
			if (noValue) {
				base.Apply(context);
			} else {
				// Evaluated against the current context on every Apply, not once at construction.
				string value = this.valueExpression.y(context);
				// Only the empty string and "false" in any case count as false. For example,
				// "FALSE" is false, while "0", "no" and " false" with a leading space all count as
				// true.
				bool isFalse = (value.Equals("") || StringOps.EqualsIgnoreCase(value, "false"));
				if (!isFalse) {
					// On true, the children of g.L() run in order, each through the ScriptElement
					// held in its blz. A child whose blz is null is skipped.
					for (KeyEnumerator children = this.g.L().i(); children.Fu(); ) {
						TagElement child = (TagElement)children.Fm();
						ScriptElement scriptElement = (ScriptElement)child.blz;
						bool hasElement = (scriptElement != null);
						if (hasElement) {
							scriptElement.Ba(context);
						}
					}
				}
				else if (this.apg != null) {
					this.apg.Ba(context);
				}
			}
		}
	}

	/// <summary>
	/// Compares attr with value, and the optional "case" attribute selects the case-insensitive
	/// variant.
	/// </summary>
	sealed class EqualsTag : MirorelTagBase {
		private string caseMode = null;

		public EqualsTag(TagElement element) {
			this.g = element;
			this.apg = null;
			for (KeyEnumerator attributes = g.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();
				
				if (StringOps.EqualsIgnoreCase(name, "attr")) {
					this.apf = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "action")) {
					this.y = value;
				} else if (StringOps.EqualsIgnoreCase(name, "item")) {
					this.b = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "value")) {
					this.aph = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "case")) {
					this.caseMode = value;
				} else {
					throw new TagException("mirorel:equals", "Unknown attribute " + name + ".", g);
				}
			}

			this.P = "equals";
			// caseMode is lower-cased before the test. "Ignore" or "INSENSITIVE" switches P to
			// "equalsignorecase", while any other text, such as "sensitive" or "", keeps "equals".
			bool ignoreCase = (this.caseMode != null && (caseMode.ToLower().Equals("ignore") || caseMode.ToLower().Equals("insensitive")));
			if (ignoreCase) {
				this.P = "equalsignorecase";
			}

			// Both operands are mandatory. Item and action stay optional.
			bool hasOperands = (this.apf != null && this.aph != null);
			if (!hasOperands) {
				throw new TagException("mirorel:equals", "Attribute 'attr' and 'value' must be specified for mirorel:equal.", g);
			}

		}
	}

	/// <summary>
	/// Takes attr, action and item, and setting either attr or item passes the required-attribute
	/// check.
	/// </summary>
	sealed class NotNullTag : MirorelTagBase {
		public NotNullTag(TagElement element) {
			this.g = element;
			this.apg = null;
			for (KeyEnumerator attributes = g.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				if (StringOps.EqualsIgnoreCase(name, "attr")) {
					this.apf = new ValueExpression(value, g);
				}
				else if (StringOps.EqualsIgnoreCase(name, "action")) {
					this.y = value;
				} else if (StringOps.EqualsIgnoreCase(name, "item")) {
					this.b = new ValueExpression(value, g);
				} else {
					throw new TagException("mirorel:notnull", "Unknown attribute " + name + ".", g);
				}
			}
			this.P = "notnull";

			bool hasTarget = (this.apf != null || this.b != null);
			if (!hasTarget) {
				throw new TagException("mirorel:notnull", "Attribute 'attr' must be specified for mirorel:notnull.", g);
			}
		}
	}

	/// <summary>
	/// Same attribute handling as EqualsTag, except there is no case option. Both attr and value
	/// are required.
	/// </summary>
	sealed class NotEqualsTag : MirorelTagBase {
		public NotEqualsTag(TagElement element) {
			this.g = element;
			this.apg = null;
			for (KeyEnumerator attributes = g.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				if (StringOps.EqualsIgnoreCase(name, "attr")) {
					this.apf = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "value")) {
					this.aph = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "item")) {
					this.b = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "action")) {
					this.y = value;
				} else {
					throw new TagException("mirorel:notequals", "Unknown attribute " + name + ".", g);
				}
			}
			this.P = "notequals";

			bool hasOperands = (this.apf != null && this.aph != null);
			if (!hasOperands) {
				throw new TagException("mirorel:notequals", "Attribute 'attr' and 'value' must be specified for mirorel:notequal.", g);
			}
		}
	}

	/// <summary>
	/// Same attribute set and validation as NotNullTag, with P set to "null".
	/// </summary>
	sealed class NullTag : MirorelTagBase {
		public NullTag(TagElement element) {
			this.g = element;
			this.apg = null;
			for (KeyEnumerator attributes = g.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				if (StringOps.EqualsIgnoreCase(name, "attr")) {
					this.apf = new ValueExpression(value, g);
				} else if (StringOps.EqualsIgnoreCase(name, "action")) {
					this.y = value;
				} else if (StringOps.EqualsIgnoreCase(name, "item")) {
					this.b = new ValueExpression(value, g);
				} else {
					throw new TagException("mirorel:notexist", "Unknown attribute " + name + ".", g);
				}
			}
			this.P = "null";

			bool hasTarget = (this.apf != null || this.b != null);
			if (!hasTarget) {
				throw new TagException("mirorel:null", "Attribute 'attr' must be specified for mirorel:null.", g);
			}
		}
	}

	/// <summary>
	/// Reads lib, prefix and ns at parse time and evaluates them at run time to register a library
	/// with the context's namespace registry.
	/// </summary>
	sealed class ImportTag : ScriptElement {
		private ValueExpression lib;
		protected internal TagElement Context;
		private ValueExpression ns;
		private ValueExpression prefix;

		public ImportTag(TagElement element) {
			this.Context = element;
			// Runs before any attribute is checked, so it happens even when the constructor later
			// throws.
			ImportRegistry.t(element.i());
			for (KeyEnumerator attributes = this.Context.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				if (StringOps.EqualsIgnoreCase(name, "lib")) {
					this.lib = new ValueExpression(value, this.Context);

				} else if (StringOps.EqualsIgnoreCase(name, "prefix")) {
					this.prefix = new ValueExpression(value, this.Context);
				} else if (StringOps.EqualsIgnoreCase(name, "ns")) {
					this.ns = new ValueExpression(value, this.Context);
				}
				else {
					throw new TagException("mirorel:import", "Unknown attribute " + name + ".", this.Context);
				}
			}
			// lib is mandatory. ns may appear alone, but prefix is only allowed together with ns.
			bool missingLib = (this.lib == null);
			if (missingLib) {
				throw new TagException("mirorel:import", "Attribute 'lib' must be specified for mirorel:import.", this.Context);
			}
			bool prefixWithoutNs = (this.prefix != null && this.ns == null);
			if (prefixWithoutNs) {
				throw new TagException("mirorel:import", "Attribute 'ns' must be specified with the 'prefix' attribute in mirorel:import.", this.Context);
			}
		}

		public void Run(ExecutionContext context) {
			NamespaceRegistry registry = context.k();
			// An absent ns or prefix is passed as null rather than as an empty string.
			registry.j(this.lib.y(context), (this.ns != null ? this.ns.y(context) : null), (this.prefix != null ? this.prefix.y(context) : null));
		}
	}

	/// <summary>
	/// Copies a file's raw bytes into the context's output stream, without parsing it as a script.
	/// </summary>
	sealed class BinaryIncludeTag : ScriptElement {
		TagElement element;
		private ValueExpression file;

		public BinaryIncludeTag(TagElement element) {
			this.element = element;
			for (KeyEnumerator attributes = this.element.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				// Names are matched by lower-cased prefix, so "File", "filename" and
				// "documentPath" are all accepted. If several match, the last one wins.
				if (name.ToLower().StartsWith("file") || name.ToLower().StartsWith("document")) {
					this.file = new ValueExpression(value, this.element);
				} else {
					throw new TagException("mirorel:includec", "Unknown attribute " + name + ".", this.element);
				}
			}
		}

		public void Run(ExecutionContext context) {
			context.D();
			context.eJ(this.element.blx);
			ByteStream output = context.y();
			// With no output stream there is nowhere to write, so it returns before the file
			// expression is evaluated.
			bool noOutput = (output == null);
			if (noOutput) {
				return;
			}
			string path = this.file.y(context);
			try {
				// A null or empty path is skipped silently and writes nothing.
				bool hasPath = (path != null && !path.Equals(""));
				if (hasPath) {
					string basePath = this.element.bma.l;
					// A '~' anywhere in the path sends it through PathUtil.W. Otherwise the path
					// is resolved against the element's bma.l when that is non-null, and used as
					// written when it is null.
					bool isVirtual = (path.IndexOf('~') != -1);
					if (isVirtual) {
						path = PathUtil.W(context, path);
					}
					else if (basePath != null) {
						path = PathUtil.o(context, basePath, path);
					}
					ByteStream input = null;
					try {
						FileResourceLoader loader = new FileResourceLoader(context);
						input = (ByteStream)loader.P(path, "r", false);
						// Reads 10240-byte chunks until w returns zero or less. Only count bytes
						// of each chunk are passed on, so a 25000-byte file is written as 10240,
						// 10240 and 4520 bytes.
						byte[] buffer = new byte[10240];
						for (int count = 0; (count = input.w(buffer, 0, 10240)) > 0; ) {
							output.Bv(BytesUtil.s(buffer, 0, count));
						}
					} finally {
						// Errors while closing are swallowed, so they cannot replace the outcome
						// of the copy.
						try {
							bool opened = (input != null);
							if (opened) {
								input.FP();
							}
						} catch (System.Exception) {}
					}
				}
			} catch (System.Exception ex) {
				// Every failure, including resolution and read errors, is reported as a
				// TagException that names the path as it stood when the failure occurred.
				throw new TagException("mirorel:includec", "Could not include file " + path + ". " + ErrorUtil.MessageOf(ex), element);
			}
		}
	}

	sealed class IncludeTag : ScriptElement {
		private TagElement element;
		private ValueExpression file;
		/// <summary>
		/// Case-insensitive keys. LoadScript stores IncludedScript objects under the path as it was
		/// passed in, and ReadSource stores source text under the resolved path.
		/// </summary>
		private CaseInsensitiveMap cache = new CaseInsensitiveMap();
		private bool resolveLocal = false;
		private string language = null;

		public IncludeTag(TagElement element) {
			this.element = element;
			for (KeyEnumerator attributes = this.element.blu.i(); attributes.Fu(); ) {
				AttributeNode attribute = (AttributeNode)attributes.Fm();
				string name = attribute.G();
				string value = attribute.L();

				if (name.ToLower().StartsWith("file") || name.ToLower().StartsWith("document")) {
					this.file = new ValueExpression(value, this.element);
				}
				else if (name.StartsWith("resolvelocal")) {
					if (value.ToLower().Equals("true")) {
						this.resolveLocal = true;
					}
				}
				else if (name.StartsWith("language")) {
					this.language = value;
				} else {
					throw new TagException("mirorel:include", "Unknown attribute " + name + ".", this.element);
				}
			}
			// When language is set, a file attribute is required and must not render as empty.
			bool missingFile = (this.language != null && (this.file == null || this.file.ToString().Equals("")));
			if (missingFile) {
				throw new TagException("mirorel:include", "The file to be included must be specified when language is set.", this.element);
			}
			// With resolveLocal and no language, the script is loaded at parse time with a null
			// context and attached to element.i().blz.
			bool preload = (this.resolveLocal && this.language == null && this.file != null);
			if (preload) {
				Script script = LoadScript(null, this.file.ToString());
				this.element.i().blz = script;
			}
		}

		public void Run(ExecutionContext context) {
			// When language is set, Run does nothing, and the file's text is available through
			// ReadSource.
			bool hasLanguage = (this.language != null);
			if (!hasLanguage) {
				context.D();
				context.eJ(this.element.blx);
				Script script = LoadScript(context, this.file.y(context));
				bool loaded = (script != null);
				if (loaded) {
					// More than 200 entries on context.aqf.g is treated as circular inclusion, for
					// example A including B including A. X is called before the script runs and t
					// runs in the finally, so t runs even when the script throws.
					bool tooDeep = (context.aqf.g.J() > 200);
					if (tooDeep) {
						throw new TagException("mirorel:include", "Unable to include file because scripts circular references.", this.element);
					}
					context.aqf.g.X(script);
					try {
						script.Ba(context);
					} finally {
						context.aqf.g.t();
					}
				}
			}
		}

		public string GetLanguage() {
			string result = this.language;
			return result;
		}

		/// <summary>
		/// Resolves the file against bma.l with a null context, returns the cached text when
		/// present, and otherwise reads the file and caches it. A DateException is rethrown as
		/// TagException.
		/// </summary>
		public string ReadSource() {
			string path = PathUtil.o((ExecutionContext)null, this.element.bma.l, this.file.ToString());
			bool notCached = !(this.cache.ContainsKey(path));
			if (!notCached) {
				string cached = (string)cache.t(path);
				return cached;
			}
			string source = null;
			try {
				source = PathUtil.A((ActionContext)null, path);
			} catch (DateException ex) {
				throw new TagException("mirorel:include", "Unable to read the file specified in include." + ErrorUtil.MessageOf(ex), this.element);
			}
			cache.y(path, source);
			return source;
		}

		/// <summary>
		/// Returns the cached script on a hit. Because the key is the unresolved path, "a.inc" and
		/// "~/a.inc" become separate cache entries.
		/// </summary>
		private Script LoadScript(ExecutionContext context, string path) {
			try {
				string key = path;
				bool notCached = !(this.cache.ContainsKey(key));
				if (!notCached) {
					Script cached = ((IncludedScript)cache.t(key)).aor;
					return cached;
				}
				bool hasPath = (path != null && !path.Equals(""));
				if (hasPath) {
					string basePath = this.element.bma.l;
					IncludedScript included = null;
					bool isVirtual = (path.IndexOf('~') != -1);
					if (isVirtual) {
						path = PathUtil.W(context, path);
					}
					else if (basePath != null) {
						path = PathUtil.o(context, basePath, path);
					}
					string fullPath = path;
					string directory = PathUtil.A(path);
					// With resolveLocal, the included script takes the including element's base
					// path as its directory instead of its own folder.
					bool local = (this.resolveLocal);
					if (local) {
						directory = basePath;
					}
					included = new IncludedScript(fullPath, directory);
					included.N();
					this.element.k(included.aoq);
					included.aoq.h(this.element);
					bool created = (included != null);
					if (created) {
						cache.y(key, included);
						Script script = included.aor;
						return script;
					}
				}
			} catch (System.Exception ex) {
				throw new TagException("mirorel:include", "Could not include file " + path + ". " + ErrorUtil.MessageOf(ex), this.element);
			}
			// Reached only for a null or empty path, and Run then skips execution.
			return null;
		}
	}
}
