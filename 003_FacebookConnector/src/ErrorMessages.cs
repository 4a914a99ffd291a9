/*
 * Central error helper. It maps numeric codes to default English texts, walks inner-exception
 * chains for an ErrorCodedException to set the error kind, and builds FacebookException or
 * DbException values. It also looks up message translations for one language. A single static
 * instance, created when the class is first used, backs Format.
 */
using System;
using System.Runtime.CompilerServices;
using System.Data.CData.Facebook;
using FacebookConnector;


namespace FacebookConnector
{
	internal class ErrorMessages : BaseMessages
	{
		/// <summary>
		/// Message-to-translation map, filled in the constructor. Localize reads it through H, and
		/// a null result means no entry.
		/// </summary>
		private CountingMap<string, string> translations = null;
		
		public ErrorMessages() : base()
		{
			translations = new CountingMap<string, string>();
			translations.k("More restrictions were provided than the requested schema ('{0}') supports.", "TBD");
			translations.k("The command could not be executed within the specified timeout.", "TBD");
			translations.k("The connection is already open.", "TBD");
			translations.k("Cannot execute a command on a closed connection.", "TBD");
			translations.k("You must specify a connection object before executing the command.", "TBD");
			translations.k("Cannot read a closed data reader.", "TBD");
			translations.k("Cannot access values on result set without calling Read() at least once.", "TBD");
			translations.k("Cannot read past the last record in the result set.", "TBD");
			translations.k("This method or property cannot be called on Null values.", "TBD");
			translations.k("The specified command cannot be executed when offline.", "TBD");
			translations.k("", "TBD");
			translations.k("A connection must be opened before it can be tested.", "TBD");
			translations.k("Invalid attempt to call NextResult when reader is closed.", "TBD");
			translations.k("The requested collection ({0}) is not defined.", "TBD");
			translations.k("The provider does not support bytes type now.", "TBD");
			translations.k("Invalid parameters.", "TBD");
        }

        /// <summary>
        /// Codes not listed fall to default and return the same text as 500. Callers such as
        /// CreateException then produce just the "[code] " prefix.
        /// </summary>
        private static string GetDefaultMessage(int code)
        {
            string message;
            switch (code)
            {
                case 101:
                    {
                        message = "The command could not be executed within the specified timeout.";
                        break;
                    }
                case 200:
                    {
                        message = "The connection is already open.";
                        break;
                    }
                case 201:
                    {
                        message = "Cannot execute a command on a closed connection.";
                        break;
                    }
                case 240:
                    {
                        message = "You must specify a connection object before executing the command.";
                        break;
                    }
                case 300:
                    {
                        message = "Cannot read a closed data reader.";
                        break;
                    }
                case 301:
                    {
                        message = "Cannot access values on result set without calling Read() at least once.";
                        break;
                    }
                case 302:
                    {
                        message = "Cannot read past the last record in the result set.";
                        break;
                    }
                case 401:
                    {
                        message = "This method or property cannot be called on Null values.";
                        break;
                    }
                case 450:
                    {
                        message = "The specified command cannot be executed when offline.";
                        break;
                    }
                case 500:
                    {
                        message = "";
                        break;
                    }
                default:
                    {
                        message = "";
                        break;
                    }
            }
            return message;
        }

        /// <summary>
        /// Searches error and its InnerException chain for the first ErrorCodedException and takes
        /// its F() as the kind, leaving 0 when none is found. The result always carries code 500
        /// and the outer message, with the original as inner exception.
        /// </summary>
        public static Exception UnwrapException(Exception error)
		{
			int kind = 0;
			Exception current = error;
			Exception result;
			do
			{
				bool isEnd = current == null;
				if (isEnd)
				{
					break;
				}
				bool isCoded = current is ErrorCodedException;
				if (isCoded)
				{
					kind = ((ErrorCodedException) current).F();
					break;
				}
				current = current.InnerException;
			}
			while (current != null);
			result = new FacebookException(500, kind, error.Message, error);
			return result;
		}
		
		public string Localize(string language, string message)
		{
			string result = message;
			// Translation is attempted only when language equals Localization.apu, and language
			// must be non-null for Equals to be called. Otherwise the message comes back
			// unchanged.
			bool keep = !(language.Equals(Localization.apu));
			if (!keep)
			{
                string translated = translations.H(message);
                // A missing translation keeps the original message.
                keep = translated == null;
                if (!keep)
                {
                    result = translated;
                }
            }
            string localized = result;
            return localized;
		}
		
		public static string Format(string key, params object[] args)
		{
			// Passes the shared static instance to Localization.x together with the key and
			// arguments.
			string text = Localization.x(instance, key, args);
			return text;
		}
		
		public static System.Data.Common.DbException CreateDbException(int code, string message, params object[] args)
		{
			// Joins the default text and the caller's message with "--". Only a first argument
			// that is an Exception becomes the inner exception. Example: code 201 with "x" yields
			// "[201] Cannot execute a command on a closed connection.--x".
			System.Data.Common.DbException error = BuildException(code, GetDefaultMessage(code) + "--" + message, args != null && args.Length > 0?args[0] as Exception:null);
			return error;
		}
		
		public static FacebookException CreateException(int code)
		{
			FacebookException error = BuildException(code, GetDefaultMessage(code), null);
			return error;
		}
		
		public static FacebookException CreateExceptionWithText(int code, string message)
		{
			FacebookException error = BuildException(code, message, null);
			return error;
		}
		
		/// <summary>
		/// The kind lookup is the same chain walk as in UnwrapException, but it starts from
		/// innerException, and here the code and message come from the caller.
		/// </summary>
		public static FacebookException BuildException(int code, string message, Exception innerException)
		{
			int kind = 0;
			Exception current = innerException;
			FacebookException result;
			do
			{
				bool isEnd = current == null;
				if (isEnd)
				{
					break;
				}
				bool isCoded = current is ErrorCodedException;
				if (isCoded)
				{
					kind = ((ErrorCodedException) current).F();
					break;
				}
				current = current.InnerException;
			}
			while (current != null);
			result = new FacebookException(code, kind, message, innerException);
			return result;
		}
		/// <summary>
		/// Static initializers run in textual order. This one builds the constructor's translation
		/// map once for use by Format.
		/// </summary>
		private static ErrorMessages instance = new ErrorMessages();
	}
}
