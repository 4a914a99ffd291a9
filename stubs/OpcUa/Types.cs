// Stand-in for the OPC UA client library's data types (namespace Opc.Ua), as far as 001_DP2010's
// OPC provider (DataProvider/OPCDatabase.vb) calls them: node ids, attribute ids and names,
// status codes, read and browse requests and results, values and their type information.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Opc.Ua
{
    /// <summary>A node id in its text form ("ns=2;s=Tag1", "i=85").</summary>
    public class NodeId
    {
        /// <summary>
        /// The text is kept as given and never parsed, so a malformed id is not refused; the
        /// library's conversion from a string parses the text into namespace and identifier and
        /// throws on a bad format.
        /// </summary>
        public NodeId(string text) { Text = text ?? ""; }
        public string Text { get; }
        public static implicit operator NodeId(string text) => new NodeId(text);
        public override string ToString() => Text;
    }

    /// <summary>A node id that may name another server (then it is absolute).</summary>
    public class ExpandedNodeId
    {
        public ExpandedNodeId(string text, string serverUri = null) { Text = text ?? ""; ServerUri = serverUri; }
        public string Text { get; }
        public string ServerUri { get; }
        public bool IsAbsolute => !string.IsNullOrEmpty(ServerUri);
        public static explicit operator NodeId(ExpandedNodeId id) => id.IsAbsolute ? null : new NodeId(id.Text);
        public override string ToString() => Text;
    }

    /// <summary>Attribute ids 1 to 22 of the OPC UA specification, with their names.</summary>
    public static class Attributes
    {
        public const uint NodeId = 1, NodeClass = 2, BrowseName = 3, DisplayName = 4, Description = 5, WriteMask = 6,
            UserWriteMask = 7, IsAbstract = 8, Symmetric = 9, InverseName = 10, ContainsNoLoops = 11, EventNotifier = 12,
            Value = 13, DataType = 14, ValueRank = 15, ArrayDimensions = 16, AccessLevel = 17, UserAccessLevel = 18,
            MinimumSamplingInterval = 19, Historizing = 20, Executable = 21, UserExecutable = 22;

        static readonly string[] Names =
        {
            "", "NodeId", "NodeClass", "BrowseName", "DisplayName", "Description", "WriteMask", "UserWriteMask",
            "IsAbstract", "Symmetric", "InverseName", "ContainsNoLoops", "EventNotifier", "Value", "DataType",
            "ValueRank", "ArrayDimensions", "AccessLevel", "UserAccessLevel", "MinimumSamplingInterval",
            "Historizing", "Executable", "UserExecutable"
        };

        /// <summary>
        /// Ids above 22 give an empty name here, while the library also names its later attributes,
        /// such as AccessLevelEx.
        /// </summary>
        public static string GetBrowseName(uint attributeId) => attributeId < Names.Length ? Names[attributeId] : "";

        /// <summary>The data type of an attribute's value, as the node id of that type.</summary>
        public static NodeId GetDataTypeId(uint attributeId)
        {
            switch (attributeId)
            {
                case Value: return "i=24";               // BaseDataType
                case NodeId: case DataType: return "i=17"; // NodeId
                case BrowseName: return "i=20";           // QualifiedName
                case DisplayName: case Description: case InverseName: return "i=21"; // LocalizedText
                case IsAbstract: case Symmetric: case ContainsNoLoops: case Historizing: case Executable: case UserExecutable: return "i=1";
                case MinimumSamplingInterval: return "i=290";
                case ValueRank: return "i=6";
                case EventNotifier: case AccessLevel: case UserAccessLevel: return "i=3";
                default: return "i=7";                    // UInt32
            }
        }
    }

    public static class StatusCodes
    {
        public const uint Good = 0;
        public const uint BadUnexpectedError = 0x80010000;
        public const uint BadNodeIdUnknown = 0x80340000;
        public const uint BadAttributeIdInvalid = 0x80350000;
        public const uint BadNoContinuationPoints = 0x804B0000;
        public const uint BadNotConnected = 0x808A0000;
    }

    /// <summary>A status code; the two top bits set mean Bad.</summary>
    public struct StatusCode
    {
        public StatusCode(uint code) { Code = code; }
        public uint Code { get; }
        public static bool IsBad(StatusCode status) => (status.Code & 0x80000000) != 0;
        public static implicit operator StatusCode(uint code) => new StatusCode(code);
        public static bool operator ==(StatusCode a, uint b) => a.Code == b;
        public static bool operator !=(StatusCode a, uint b) => a.Code != b;
        public override bool Equals(object obj) => obj is StatusCode s && s.Code == Code;
        public override int GetHashCode() => (int)Code;
        /// <summary>
        /// An uncertain code, lacking the top bit, prints as Good, and a bad one as its hex number;
        /// the library prints a code's symbolic name instead.
        /// </summary>
        public override string ToString() => IsBad(this) ? "Bad (0x" + Code.ToString("X8") + ")" : "Good";
    }

    public class ServiceResultException : Exception
    {
        public ServiceResultException(uint statusCode, string message) : base(message) { StatusCode = statusCode; }
        public ServiceResultException(Exception innerException, uint statusCode) : base(innerException.Message, innerException) { StatusCode = statusCode; }
        public uint StatusCode { get; }
    }

    public enum BrowseDirection { Forward = 0, Inverse = 1, Both = 2 }
    public enum BrowseResultMask : uint { None = 0, All = 63 }
    public enum TimestampsToReturn { Source = 0, Server = 1, Both = 2, Neither = 3 }
    public enum MonitoringMode { Disabled = 0, Sampling = 1, Reporting = 2 }
    public enum ApplicationType { Server = 0, Client = 1, ClientAndServer = 2, DiscoveryServer = 3 }
    public enum BuiltInType { Null = 0, Boolean = 1, SByte = 2, Byte = 3, Int16 = 4, UInt16 = 5, Int32 = 6, UInt32 = 7, Int64 = 8, UInt64 = 9, Float = 10, Double = 11, String = 12, DateTime = 13, Guid = 14, ByteString = 15, Variant = 24 }

    public static class ReferenceTypeIds
    {
        public static readonly NodeId HasProperty = "i=46";
    }

    public class ReadValueId
    {
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; }
    }

    public class BrowseDescription
    {
        public NodeId NodeId { get; set; }
        public BrowseDirection BrowseDirection { get; set; }
        public NodeId ReferenceTypeId { get; set; }
        public bool IncludeSubtypes { get; set; }
        public uint NodeClassMask { get; set; }
        public uint ResultMask { get; set; }
    }

    public class ReferenceDescription
    {
        public ExpandedNodeId NodeId { get; set; }
        public string BrowseName { get; set; } = "";
        public override string ToString() => BrowseName;
    }

    public class BrowseResult
    {
        public StatusCode StatusCode { get; set; }
        public byte[] ContinuationPoint { get; set; }
        public ReferenceDescriptionCollection References { get; set; } = new ReferenceDescriptionCollection();
    }

    /// <summary>A value with its status and timestamps.</summary>
    public class DataValue
    {
        public object Value { get; set; }
        public Variant WrappedValue => new Variant(Value);
        public StatusCode StatusCode { get; set; }
        public DateTime SourceTimestamp { get; set; }
        public DateTime ServerTimestamp { get; set; }
    }

    public struct Variant
    {
        public Variant(object value) { Value = value; }
        public object Value { get; }
        /// <summary>
        /// An array prints as its .NET type name, which Convert.ToString gives for it, where the
        /// library lists the elements.
        /// </summary>
        public override string ToString() => Convert.ToString(Value, CultureInfo.InvariantCulture) ?? "";
    }

    /// <summary>The built-in type of a value, and -1 (scalar) or 1 (array) as its rank.</summary>
    public class TypeInfo
    {
        public BuiltInType BuiltInType { get; private set; }
        public int ValueRank { get; private set; }

        public static TypeInfo Construct(object value)
        {
            bool isArray = value is Array && !(value is byte[]);
            // The type comes from the first element, so an empty array gives Null and an object[]
            // takes its first element's type, and every array, a multi-dimensional one too, gets
            // rank 1; the library reads the array's own element type and rank.
            object sample = isArray ? (((Array)value).Length > 0 ? ((Array)value).GetValue(0) : null) : value;
            BuiltInType type;
            switch (sample)
            {
                case null: type = BuiltInType.Null; break;
                case bool _: type = BuiltInType.Boolean; break;
                case sbyte _: type = BuiltInType.SByte; break;
                case byte _: type = BuiltInType.Byte; break;
                case short _: type = BuiltInType.Int16; break;
                case ushort _: type = BuiltInType.UInt16; break;
                case int _: type = BuiltInType.Int32; break;
                case uint _: type = BuiltInType.UInt32; break;
                case long _: type = BuiltInType.Int64; break;
                case ulong _: type = BuiltInType.UInt64; break;
                case float _: type = BuiltInType.Float; break;
                case double _: type = BuiltInType.Double; break;
                case string _: type = BuiltInType.String; break;
                case DateTime _: type = BuiltInType.DateTime; break;
                case Guid _: type = BuiltInType.Guid; break;
                case byte[] _: type = BuiltInType.ByteString; break;
                default: type = BuiltInType.Variant; break;
            }
            return new TypeInfo { BuiltInType = type, ValueRank = isArray ? 1 : -1 };
        }
    }

    public static class Utils
    {
        public static string Format(string text, params object[] args) => string.Format(CultureInfo.InvariantCulture, text, args);
    }

    public class MonitoredItemNotification
    {
        public DataValue Value { get; set; }
    }

    public class ReadValueIdCollection : List<ReadValueId> { }
    public class BrowseDescriptionCollection : List<BrowseDescription> { }
    public class ReferenceDescriptionCollection : List<ReferenceDescription> { }
    public class BrowseResultCollection : List<BrowseResult> { }
    public class DataValueCollection : List<DataValue> { }
    public class DiagnosticInfoCollection : List<object> { }
    public class ByteStringCollection : List<byte[]> { }

    public class ApplicationConfiguration
    {
        public string ApplicationName { get; set; } = "";
        public ApplicationType ApplicationType { get; set; }
    }

    public class EndpointDescription
    {
        public string EndpointUrl { get; set; } = "";
    }

    public class EndpointConfiguration
    {
        public int OperationTimeout { get; set; } = 120000;
        /// <summary>
        /// The application configuration is ignored, so the timeout stays at 120000 ms; the library
        /// takes timeouts and quotas from that configuration.
        /// </summary>
        public static EndpointConfiguration Create(ApplicationConfiguration applicationConfiguration) => new EndpointConfiguration();
    }

    public class ConfiguredEndpoint
    {
        public ConfiguredEndpoint(object collection, EndpointDescription description, EndpointConfiguration configuration)
        {
            Description = description;
            Configuration = configuration;
        }
        public EndpointDescription Description { get; }
        public EndpointConfiguration Configuration { get; }
    }

    /// <summary>An anonymous user.</summary>
    public class UserIdentity { }
}
