using System;

namespace RssDataProvider {

/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal class IdFactory
{
  public static string NewId()
  {
    // Only 32 bits of the GUID survive, so ids can collide; the hex has no padding and varies in
    // length.
    return System.Guid.NewGuid().GetHashCode().ToString("x");
  }
}

}
