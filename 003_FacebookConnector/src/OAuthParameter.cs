/*
 * Holds one OAuth parameter as a name, a value and an encode flag. Only the value can change after
 * construction, and both shorter constructors set encode to true, the parameterless one with an
 * empty name and value.
 */
namespace FacebookConnector {
    internal class OAuthParameter {
        
        private string name;
        private string value;
        private bool encode;

        public OAuthParameter() : this("", "", true) {}
        
        public OAuthParameter(string name, string value) : this(name, value, true) {}
        
        public OAuthParameter(string name, string value, bool encode) {
            this.name = name;
            this.value = value;
            this.encode = encode;
        }

        public string Name() { string result = name; return result; }
        public string Value() { string result = value; return result; }
        public bool Encode() { bool result = encode; return result; }
        public void Value(string newValue) { value = newValue; }
    }
}
