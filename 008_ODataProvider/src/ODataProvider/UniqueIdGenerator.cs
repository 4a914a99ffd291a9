/*
 * Produces a short lowercase hexadecimal id from a new GUID's hash code.
 */
using System;

namespace ODataProvider {
    internal class UniqueIdGenerator {
        public static string NewId() {
            return System.Guid.NewGuid().GetHashCode().ToString("x");
        }
    }
}
