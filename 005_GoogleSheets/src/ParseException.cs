using System;

namespace GoogleSheets {
  /// <summary>
  /// Holds the position in the expression where parsing failed.
  /// </summary>
  internal class ParseException : Exception {
    private int position;

    public ParseException(int position, String message)
      : base(message) {
        this.position = position;
    }

    public ParseException(int position, String message, Exception innerException)
      : base (message, innerException) {
        this.position = position;
    }

    /** Return the position in the string where the exception was encountered.
     * @return the offset
     */
    public int GetPosition() {
        return position;
    }

    public void SetPosition(int position) {
        this.position = position;
    }
  }
}
