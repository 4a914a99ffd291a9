/*
 * Walks a flat string array where each run of 12 entries is one record, and exposes the current
 * record's entries at offsets 1 to 11 through Field1 to Field11. Reset and then MoveNext move
 * position to the next record start that FindNext finds. FindNext skips any record whose Field8
 * entry is not "true", unless includeAll is set.
 */
using System;

namespace SshTransport {
  partial class ConnectionOptionTableEnumerator : System.Collections.IEnumerator {
    int nextPosition;
  public bool MoveNext() {
    if (FindNext()) {
      // Only a successful search moves position, so after a failed call it stays on the last
      // record found.
      position = nextPosition;
      return true;
    }
    else {
      return false;
    }
  }
  public void Reset() {
    // Starting one record before index 0 makes the first FindNext check index 0.
    position = 0 -12;
  }
  public string Field1() { string value;
    value = values[(position + 1)];
    return value;
  }
  public string Field2() { string value;
    value = values[(position + 2)];
    return value;
  }
  public string Field3() { string value;
    value = values[(position + 3)];
    return value;
  }
  public string Field4() { string value;
    value = values[(position + 4)];
    return value;
  }
  public string Field5() { string value;
    value = values[(position + 5)];
    return value;
  }
  public string Field6() { string value;
    value = values[(position + 6)];
    return value;
  }
  public string Field7() { string value;
    value = values[(position + 7)];
    return value;
  }
  public string Field8() { string value;
    value = values[(position + 8)];
    return value;
  }
  public string Field9() { string value;
    value = values[(position + 9)];
    return value;
  }
  public string Field10() { string value;
    value = values[(position + 10)];
    return value;
  }
  public string Field11() { string value;
    value = values[(position + 11)];
    return value;
  }
  bool FindNext() {
    // A null values array yields no records.
    if (null != values) {
      for (int offset = 12; position + offset < values.Length; offset += 12) {
        int index = position + offset;
        if (includeAll) { nextPosition = index;
          return true;}
        // The match is exact and case-sensitive, so "True" or a null entry does not count as a
        // match.
        if ("true".Equals(values[(index + 8)])) { nextPosition = index;
          return true;}
      }
    }
    return false;
  }
}
}
