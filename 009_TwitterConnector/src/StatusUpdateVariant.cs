/*
 * Inherits all of StatusUpdate's behaviour unchanged and declares no members of its own.
 */
namespace Twitter.Connector {
  #pragma warning disable 109

  internal class StatusUpdateVariant : StatusUpdate {

  }
  #pragma warning restore 109
}
