/*
 * Holds two fixed lists of paths into a parsed error response: one for the error message text and
 * one for the error code, covering JSON bodies under /json and XML bodies under /error, /entry and
 * /feed.
 */
using System;
using System.Data.Common;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Permissions;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Transactions;
using System.Windows.Forms;



namespace ODataProvider {
internal class ErrorXPaths {
  public static String[] MessageXPaths = new String[]{"/json/odata.error/message/value", "/json/odata.error/innererror/value", "/json/odata.error/innererror/message", "/json/error/message", "/json/error/innererror/value", "/json/error/innererror/message", "/json/error/message/value", "/error/message", "/error/innererror/message", "/entry/content/properties/error/message", "/entry/content/properties/error/innererror/message", "/feed/error/message", "/feed/error/innererror/message"};
  /// <summary>
  /// Both element names, code and error_code, are listed, so either naming of the code field is
  /// covered.
  /// </summary>
  public static String[] CodeXPaths = new String[]{"/json/odata.error/code", "/json/error/code", "/json/error/error_code", "/error/code", "/error/innererror/code", "/error/error_code"};
}
}
