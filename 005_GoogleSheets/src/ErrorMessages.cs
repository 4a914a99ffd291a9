/*
 * Message catalog for this connector, reached through the single static Instance. FormatMessage
 * and CreateException pass Instance together with the format and its arguments to
 * CatalogMessageFormatter. The constructor gives R three message templates, each with empty text
 * as the second argument.
 */
using System;

namespace GoogleSheets {
   /// 
   /// Summary description for ErrorMessages.
   /// 
   internal class ErrorMessages : ErrorCatalogBase {
      /// <summary>
      /// Keys are message templates as written, placeholders included.
      /// </summary>
      private KeyIndexMap<string, string> javaMap = null;

      protected internal ErrorMessages() {
         javaMap = new KeyIndexMap<string, string>();

         javaMap.R("Column {0} is required", "");

         javaMap.R("Operator {0} not supported", "");

         javaMap.R("The query field is not specified. When selecting files/folders without an ID, a query or a name to search by is required.", "");
      }	

		
		/// <summary>
		/// Replaces a message only when the source is CatalogMessageFormatter.m and the map holds a non-empty
		/// entry for it; otherwise returns dest unchanged.
		/// </summary>
		public string GetMessage(string source, string dest) 
		{
		    string retVal = dest;
		    
                    // source must not be null, since Equals is called on it.
                    if (source.Equals(CatalogMessageFormatter.m))
                    {
                         string val = javaMap.m(dest);
                         if (!ErrorContext.fY(val))
                         {
                              retVal = val;
                         }
                    }
		    return retVal;
		}
		
		public static string FormatMessage(string format, params object[] args) {
			string message = CatalogMessageFormatter.e(Instance, format, args);
			return message;
		}
	

		public static ApiException CreateException(string code, string format, params object[] args) {
			ApiException exception = CatalogMessageFormatter.C(Instance, code, format, args);
			return exception;
		}
		/// <summary>
		/// Created when the type is initialized; both static helpers pass this instance.
		/// </summary>
		public static ErrorMessages Instance = new ErrorMessages();
	}
}
