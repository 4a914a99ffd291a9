/*
 * Exposes the platform's newline string as a shared, writable static field.
 */
namespace ODataProvider {
using System.Windows.Forms;
using System;
    internal class LineSeparators {
        public static string NewLine = System.Environment.NewLine;
    }
}
