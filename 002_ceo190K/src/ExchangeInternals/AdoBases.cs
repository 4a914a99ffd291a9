using System;
using System.Data;
using System.Data.Common;

namespace ceo190K {
	/// <summary>
	/// The base of the provider's parameter: R name, avw value, e source column, avu nullable,
	/// Y source version, i direction, s DbType (r: set explicitly), avv size (-1: from the value).
	/// </summary>
	public abstract class ParameterBase : DbParameter {
		internal string R;
		internal object avw;
		internal string e;
		internal bool avu;
		internal DataRowVersion Y;
		internal ParameterDirection i;
		internal DbType s;
		internal bool r;
		internal int avv;
		internal bool sourceColumnNullMapping;

		internal DbType D() { return s; }
		internal void C(DbType value) { s = value; r = true; }
		internal ParameterDirection m() { return i; }
		internal void u(ParameterDirection value) { i = value; }
		internal bool Q() { return avu; }
		internal void p(bool value) { avu = value; }
		internal string I() { return R; }
		/// <summary>The name without its '@' prefix.</summary>
		internal string GetName() {
			return !string.IsNullOrEmpty(R) && R.StartsWith("@") ? R.Substring(1) : R;
		}
		internal void o(string value) { R = value; }
		internal string H() { return e; }
		internal void T(string value) { e = value; }
		internal bool N() { return sourceColumnNullMapping; }
		internal void E(bool value) { sourceColumnNullMapping = value; }
		internal DataRowVersion u() { return Y; }
		internal void D(DataRowVersion value) { Y = value; }
		internal object x() { return avw; }

		/// <summary>The size: as set, or with -1 the length of a string or byte array value.</summary>
		internal int V() {
			if (avv != -1) {
				return avv;
			}
			if (avw is string) {
				return ((string)avw).Length;
			}
			if (avw is byte[]) {
				return ((byte[])avw).Length;
			}
			return 0;
		}
		internal void V(int value) { avv = value; }

		/// <summary>Sets the value; without an explicit DbType the type follows the value.</summary>
		internal void L(object value) {
			if (avv != -1 && value is byte[] && ((byte[])value).Length > avv) {
				byte[] bytes = (byte[])value;
				Array.Resize(ref bytes, avv);
				value = bytes;
			}
			avw = value;
			if (!r) {
				s = value == null || value is DBNull ? DbType.Object : TypeOf(value.GetType());
			}
		}

		private static DbType TypeOf(Type type) {
			switch (Type.GetTypeCode(type)) {
				case TypeCode.Boolean: return DbType.Boolean;
				case TypeCode.Byte: return DbType.Byte;
				case TypeCode.Int16: return DbType.Int16;
				case TypeCode.Int32: return DbType.Int32;
				case TypeCode.Int64: return DbType.Int64;
				case TypeCode.Single: return DbType.Single;
				case TypeCode.Double: return DbType.Double;
				case TypeCode.Decimal: return DbType.Decimal;
				case TypeCode.DateTime: return DbType.DateTime;
				case TypeCode.String: return DbType.String;
				default: return type == typeof(byte[]) ? DbType.Binary : type == typeof(Guid) ? DbType.Guid : DbType.Object;
			}
		}

		public override void ResetDbType() {
			s = DbType.Object;
			r = false;
		}

		/// <summary>Whether a name is a parameter name: it starts with '@'.</summary>
		internal static bool B(string name) {
			if (string.IsNullOrEmpty(name)) {
				throw new ArgumentNullException("name");
			}
			return name.StartsWith("@");
		}
	}

	/// <summary>The base of the provider's parameter collection.</summary>
	public abstract class ParameterCollectionBase : DbParameterCollection {
		protected ParameterCollectionBase() { }
	}

	/// <summary>The base of the provider's factory.</summary>
	public abstract class ProviderFactoryBase : DbProviderFactory {
		protected ProviderFactoryBase() { }
	}
}
