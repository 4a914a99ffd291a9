/*
 * Accumulates bytes in a growable array, with length counting the bytes in use.
 * TrimIncompleteCharacter supports UTF-8 input that arrives in pieces. It passes the bytes up to
 * the last complete character to ErrorContext.h and keeps a split multi-byte sequence at the front
 * for later appends.
 */
using System;
using System.Text;

namespace GoogleSheets {
  internal class Utf8ByteBuffer
  {
    public static byte[] Empty = new byte[0];

    private byte[] buffer;
    private int length;

    private static byte LeadByteMask = 0xc0;
    private static byte[] LeadByteMasks = {0xc0, 0xe0, 0xf0, 0xf8, 0xfc};

    private String encoding = "utf-8";
    private int initialCapacity = -1;

    private bool collectOnGrow = false;

    public Utf8ByteBuffer() {
      buffer = new byte[256];
      initialCapacity = -1;
}

    public Utf8ByteBuffer(int capacity) {
      buffer = new byte[capacity];
      initialCapacity = capacity;
}

    public Utf8ByteBuffer WithEncoding(String encodingName) {
      encoding = encodingName;
      return this;
}

    /// <summary>
    /// A fresh array replaces the buffer only when a capacity was given and the buffer has grown
    /// past it.
    /// </summary>
    public void Reset() {

      length = 0;

      if (initialCapacity != -1 && buffer.Length != initialCapacity)
        buffer = new byte[initialCapacity];
    }
 
    public Utf8ByteBuffer AppendString(String text) {
      return AppendBytes(ErrorContext.KL(text, encoding));
    }

    public Utf8ByteBuffer AppendBytes(byte[] data) {
      return AppendRange(data, 0, data.Length);
    }

    /// <summary>
    /// Copies from start up to but not including end; a null array appends nothing.
    /// </summary>
    public Utf8ByteBuffer AppendRange(byte[] data, int start, int end) {

      if (data != null) {
        
        int count = end - start;
        EnsureCapacity(count);

        ArrayHelpers.Copy(data, start, buffer, length, count);
        length += count;
      }

      return this;
    }

    public Utf8ByteBuffer AppendByte(byte value) {

      EnsureCapacity(1);
      buffer[length++] = value;
      return this;
    }

    public Utf8ByteBuffer RemoveRange(int start, int end) {

      // Bytes after end slide down to start; an empty or out-of-range span changes nothing.
      if (0 <= start && start < end && end <= length) {
        ArrayHelpers.Copy(buffer, end, buffer, start, length - end);
        length -= end - start;
      }

      return this;
    }
    
    private void EnsureCapacity(int additional) {

      int required = length + additional;

      if (buffer.Length < required) {

        // Grows to the needed size plus a quarter: 256 in use plus 10 needs 266 and allocates 332.
        byte[] grown = new byte[required + required/4];

        ArrayHelpers.Copy(buffer, 0, grown, 0, length);
        buffer = grown;

        if (collectOnGrow)
          GC.Collect();
      }
    }

    public byte[] ToArray() {
      byte[] result = new byte[length];
      ArrayHelpers.Copy(buffer, 0, result, 0, length);
      
      return result;
    }

    public int GetLength() {
      return length;
    }

    public String TrimIncompleteCharacter() {
      int offset = 0;
      int trimmed = 0;

      if (length == 0) return "";

      do {
        byte last = buffer[length - 1 - offset];
        if ((last & 0x80) == 0) break;

        bool found = false;

        // UTF-8 lead masks are tried from 0xfc down to 0xc0, and continuation bytes match none, so
        // the scan steps back. A lead at mask index m expects m continuation bytes, so offset
        // equal to m means nothing is trimmed. Trailing E2 82 AC stays whole, while E2 82 holds
        // back 2 bytes.
        for (int m = LeadByteMasks.Length; m > 0; m--) {

          if ((last & LeadByteMasks[m - 1]) == LeadByteMasks[m - 1]) {
            trimmed = (m - offset == 0) ? 0 : offset + 1;
            found = true;
            break;
          }
        }

        if (found)
          break;
      
      } while ((++offset) < length);

      String text = ErrorContext.h(buffer, 0, length - trimmed, "utf-8");

      RemoveRange(0, length - trimmed);

      return text;
    }

    public String ToDefaultString() {
        return Encoding.Default.GetString(buffer, 0, length);
    }

    public String ToEncodedString() {
      String text = ErrorContext.h(buffer, 0, length, encoding);
      return text;
    }
  }
}
