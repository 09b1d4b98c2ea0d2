// Stand-in for Oracle.ManagedDataAccess.Types (ODP.NET's Oracle value types), which no registry
// here serves for .NET Framework. It holds only what the Oracle data access providers (DrataVia.DataAccess.Oracle's
// ODPOracle.cs, DrataVia.DataAccessProviders.OracleODP's ODPProvider.vb) read when they unwrap output values: IsNull (IsEmpty for a
// blob) and Value. No driver here ever returns one (the stand-in connection never opens), so each
// is null; reading Value then throws, as for a nullable.
using System;

namespace Oracle.ManagedDataAccess.Types
{
    internal static class NullValue
    {
        internal static InvalidOperationException Error()
        {
            return new InvalidOperationException("The Oracle value is null.");
        }
    }

    public struct OracleString
    {
        private readonly string value;
        public bool IsNull { get { return value == null; } }
        public string Value { get { if (IsNull) throw NullValue.Error(); return value; } }
    }

    public struct OracleDecimal
    {
        private readonly decimal? value;
        public bool IsNull { get { return !value.HasValue; } }
        public decimal Value { get { if (IsNull) throw NullValue.Error(); return value.Value; } }
    }

    public struct OracleBinary
    {
        private readonly byte[] value;
        public bool IsNull { get { return value == null; } }
        public byte[] Value { get { if (IsNull) throw NullValue.Error(); return value; } }
    }

    public struct OracleDate
    {
        private readonly DateTime? value;
        public bool IsNull { get { return !value.HasValue; } }
        public DateTime Value { get { if (IsNull) throw NullValue.Error(); return value.Value; } }
    }

    public struct OracleTimeStamp
    {
        private readonly DateTime? value;
        public bool IsNull { get { return !value.HasValue; } }
        public DateTime Value { get { if (IsNull) throw NullValue.Error(); return value.Value; } }
    }

    /// <summary>
    /// A large binary object; Value is its whole content.
    /// </summary>
    public sealed class OracleBlob
    {
        private readonly byte[] content = new byte[0];
        public bool IsEmpty { get { return content.Length == 0; } }
        public byte[] Value { get { return content; } }
    }
}
