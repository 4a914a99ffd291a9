/*
 * A mutable struct of six public fields; assigning one copies all six values.
 */
using System;

namespace ODataProvider {
    internal struct JsonPathFrame {
        public string Name;
        public string Prefix;
        public string Suffix;
        public int Depth;
        public Type ValueType;
        public string Path;
    }
}
