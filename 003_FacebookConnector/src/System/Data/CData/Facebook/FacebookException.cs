/*
 * Public DbException whose message is prefixed with the code in brackets, so code 101 with text
 * "t" gives "[101] t". It also carries a kind, copied into Data["ErrorKind"] and exposed as an
 * ExceptionKind.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace System.Data.CData.Facebook
{
    [Serializable]
    public class FacebookException : System.Data.Common.DbException
    {
        internal int code = 0;
        internal int kind = 0;

        public FacebookException(int code, string message) : this(code, 0, message, null) {}
        public FacebookException(int code, string message, Exception innerException) : this(code, 0, message, innerException) {}
        public FacebookException(int code, int kind, string message, Exception innerException) : base("[" + code + "] " + message, innerException) {
            this.code = code;
            this.kind = kind;
            this.Data["ErrorKind"] = kind;
        }

        public ExceptionKind Kind {
            get {
                // Any kind value not defined in ExceptionKind is reported as OtherError.
                if (Enum.IsDefined(typeof(ExceptionKind), kind)) {
                    return (ExceptionKind)kind;
                } else {
                    return ExceptionKind.OtherError;
                }
            }
        }

        /// <summary>
        /// Only code is restored from serialized data. kind is not written by GetObjectData, so a
        /// deserialized instance keeps kind 0.
        /// </summary>
        protected FacebookException(SerializationInfo info, StreamingContext ctxt) : base(info, ctxt) {
            code = (int)info.GetValue("code", typeof(int));
        }
        
        [SecurityPermissionAttribute(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context) {
            info.AddValue("code", code);
            base.GetObjectData(info, context);
        }
    }
}
