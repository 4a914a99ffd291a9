/*
 * Carries one response's raw bytes, its text, and the request handler it belongs to, as plain
 * fields with no behaviour.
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
internal sealed class ResponseBuffer {

  internal byte[] Payload = null;

  internal String Text = null;

  internal HttpRequestHandler Context = null;
}
}
