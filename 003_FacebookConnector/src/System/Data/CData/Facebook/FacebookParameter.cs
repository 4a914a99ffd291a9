using FacebookConnector;
using System;

namespace System.Data.CData.Facebook
{
	/// <summary>
	/// Represents a parameter for FacebookCommand.
	/// </summary>
	public class FacebookParameter : ProviderParameter, ICloneable
	{
		/// <summary>
		/// Creates a new instance of a FacebookParameter object.
		/// </summary>
		public FacebookParameter() : this((string)null)
		{
		}

		/// <summary>
		/// Constructors that take a DbType also set dbTypeSet, so that an explicit type is not
		/// inferred again from the value later.
		/// </summary>
		public FacebookParameter(string name, DbType dbType) : this(name)
		{
			this.dbType = dbType;
			dbTypeSet = true;
		}

		public FacebookParameter(string name, object value) : this(name)
		{
			SetValue(value);
		}

		public FacebookParameter(string name, int value) : this(name)
		{
			SetValue((object)value);
		}

		public FacebookParameter(string name, object value, DbType dbType) : this(name)
		{
			this.dbType = dbType;
			dbTypeSet = true;
			SetValue(value);
		}

		public FacebookParameter(string name, DbType dbType, int size) : this(name)
		{
			this.dbType = dbType;
			dbTypeSet = true;
			this.size = size;
		}

		public FacebookParameter(string name, DbType dbType, int size, string sourceColumn) : this(name)
		{
			this.dbType = dbType;
			dbTypeSet = true;
			this.size = size;
			this.sourceColumn = sourceColumn;
		}

		public FacebookParameter(string name, DbType dbType, string sourceColumn) : this(name)
		{
			this.dbType = dbType;
			dbTypeSet = true;
			this.sourceColumn = sourceColumn;
		}

		/// <summary>
		/// Shared base for every constructor. The defaults are input direction, nullable, Current
		/// row version, DbType.Object and size -1.
		/// </summary>
		private FacebookParameter(string name)
		{
			parameterName = name;
			rawValue = null;
			sourceColumn = null;
			isNullable = true;
			sourceVersion = DataRowVersion.Current;
			direction = ParameterDirection.Input;
			dbType = System.Data.DbType.Object;
			dbTypeSet = false;
			size = -1;
		}

		/// <summary>
		/// Determines if a string is a valid parameter name.
		/// </summary>
		/// <param name="name">The string to be tested</param>
		/// <returns>True if name is a valid parameter name; otherwise False.</returns>
		public static bool IsParam(string name)
		{
			return ProviderParameter.IsValidParameterName(name);
		}

		/// <summary>
		/// Creates a copy of this parameter.
		/// </summary>
		public virtual FacebookParameter Clone()
		{
			// A shallow copy. The value object itself is shared with the original.
			FacebookParameter clone = new FacebookParameter(parameterName);
			clone.rawValue = rawValue;
			clone.sourceColumn = sourceColumn;
			clone.isNullable = isNullable;
			clone.sourceVersion = sourceVersion;
			clone.direction = direction;
			clone.dbType = dbType;
			clone.dbTypeSet = dbTypeSet;
			clone.size = size;
			return clone;
		}

		object ICloneable.Clone()
		{
			return Clone();
		}

		/// <summary>
		/// Gets or sets the DbType of the parameter.
		/// </summary>
		public override DbType DbType
		{
			get { return GetDbType(); }
			set { SetDbTypeExplicit(value); }
		}

		/// <summary>
		/// Gets or sets the ParameterDirection
		/// </summary>
		public override ParameterDirection Direction
		{
			get { return GetDirection(); }
			set { SetDirection(value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the parameter accepts null values.
		/// </summary>
		public override bool IsNullable
		{
			get { return GetNullable(); }
			set { SetNullable(value); }
		}

		/// <summary>
		/// Gets or sets the name of the FacebookParameter.
		/// </summary>
		public override string ParameterName
		{
			get { return GetParameterName(); }
			set { SetParameterName(value); }
		}

		/// <summary>
		/// Gets or sets the maximum size, in bytes, of the data within the column.
		/// </summary>
		public override int Size
		{
			get { return GetSize(); }
			set { SetSize(value); }
		}

		/// <summary>
		/// Gets or sets the name of the source column that is mapped to the DataSet and used for loading or returning Value.
		/// </summary>
		public override string SourceColumn
		{
			get { return GetSourceColumn(); }
			set { SetSourceColumn(value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the source column is nullable.
		/// </summary>
		public override bool SourceColumnNullMapping
		{
			get { return GetSourceColumnNullMapping(); }
			set { SetSourceColumnNullMapping(value); }
		}

		/// <summary>
		/// Gets or sets the DataRowVersion to use when loading Value.
		/// </summary>
		public override DataRowVersion SourceVersion
		{
			get { return GetSourceVersion(); }
			set { SetSourceVersion(value); }
		}

		/// <summary>
		/// Gets or sets the value of the parameter.
		/// </summary>
		public override object Value
		{
			get { return GetRawValue(); }
			set { SetValue(value); }
		}
	}
}
