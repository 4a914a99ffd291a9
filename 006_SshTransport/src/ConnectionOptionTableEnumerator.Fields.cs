/*
 * Declares the fields of a partial class implementing non-generic IEnumerator: five internal
 * read-only string arrays plus private enumeration state.
 */
using System.Collections;
using System.Collections.Generic;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace SshTransport
{
  internal partial class ConnectionOptionTableEnumerator : IEnumerator {
    /// <summary>
    /// Readonly fixes only the array reference after construction; elements stay writable.
    /// </summary>
    internal readonly string[] Elements;
    internal readonly string[] Messages;
    internal readonly string[] Groups;
    internal readonly string[] Origins;
    internal readonly string[] EventBuffers;
    private string currentItem;
    private int position;
    private int eventCount;
    private readonly string[] values;
    private bool includeAll;
  }
}
