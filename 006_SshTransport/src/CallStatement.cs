/*
 * Builds and runs the SQL text for a stored-procedure call. Parameters of kind 6 are held apart as
 * the function result, and all others go into the base statement's list. ResolveSql turns the
 * procedure name and the parameters into up to three parts: SET statements for INOUT values, the
 * CALL or SET-assignment itself, and a SELECT that reads back the output variables. ExecuteCore
 * sends that text through the base execute path.
 */
namespace SshTransport
{
	///
	/// <summary>
	/// This class represents MySQL call statement.
	/// </summary>
	///
	internal sealed class CallStatement : SqlStatement
	{
		/// <summary>
		/// ResolveSql uses only the first entry. When it exists, the text assigns the function's
		/// result to that name instead of issuing a CALL.
		/// </summary>
		private ObjectList<StatementParameter> resultParameters = new ObjectList<StatementParameter>();

		public CallStatement()
			: base()
		{
		}

		public override void AddParameter(int kind, int typeId, string name, string nullString)
		{
			if (kind == 6)
			{
				resultParameters.Add(new StatementParameter(name, kind, typeId, nullString));
			}
			else
			{
				base.AddParameter(kind, typeId, name, nullString);
			}
		}

		/// <summary>
		/// base.ExecuteCore runs this class's ResolveSql again before sending. Afterwards, a server
		/// status of zero makes it read one more result header.
		/// </summary>
		public override void ExecuteCore(MySqlResultSet rs, bool batchMode)
		{
			ResolveSql(batchMode);
			this.resolvedText.eY(EncodeIdentifiers(this.resolvedText.GetText()));
			base.ExecuteCore(rs, batchMode);

			if (rs.ReadServerStatus() == 0)
			{
				rs.ReadResultHeader();
			}
		}

		protected internal override void ResolveSql(bool batchMode)
		{
			SqlTextBuilder sql = new SqlTextBuilder();
			sql.eY(this.sqlText);

			SqlTextBuilder call = new SqlTextBuilder();
			ProtocolHelper.EnsureBacktickQuoted(sql);
			call.Append(sql.GetText());

			StatementParameter results = null;
			if (resultParameters.GetCount() > 0)
			{
				results = resultParameters.GetAt(0);
			}

			SqlTextBuilder setText = new SqlTextBuilder();
			SqlTextBuilder callText = new SqlTextBuilder();
			SqlTextBuilder selectText = new SqlTextBuilder();

			// With no result parameter, an IN value 5 and an OUT parameter b, the text is CALL
			// name(5, @b);SELECT @b AS b;. With a result parameter r, it starts SET r=name( and
			// the SELECT becomes SELECT r, @b AS b;.
			if (results == null)
			{
				callText.Append("CALL ");
				callText.Append(call.GetText());
				callText.Append("(");
			}
			else
			{
				callText.Append("SET ");
				callText.Append(results.GetName());
				callText.Append("=");
				callText.Append(call.GetText());
				callText.Append("(");

				selectText.Append("SELECT ");
				selectText.Append(results.GetName());
			}

			int index = 0;

			while (index < parameters.GetCount())
			{
				StatementParameter param = parameters.GetAt(index);

				string name = param.GetName();

				// Separators follow the position in the argument list. Result parameters are not
				// in this list, so they never take an argument slot.
				if (index > 0)
				{
					callText.Append(", ");
				}

				if (param.IsOutput())
				{
					// An INOUT value is put in its session variable before the call.
					if (param.GetDirection() == 3)
					{
						// A quoted type gets escaped single quotes. A null parameter has the value
						// text NULL and is written bare.
						setText.Append("SET @" + name + "=" + (param.NeedsQuoting() ? "'" + EscapeValue(param.GetValueText()) + "'" : param.GetValueText()) + ";");
					}

					if (selectText.GetLength() == 0)
					{
						selectText.Append("SELECT");
					}
					else
					{
						selectText.Append(",");
					}

					selectText.Append(" @");
					selectText.Append(name);
					selectText.Append(" AS ");
					selectText.Append(name);

					callText.Append("@");
					callText.Append(name);
				}
				else
				{
					string value = param.GetValueText();
					if (param.NeedsQuoting())
					{
						callText.Append("'");
						callText.Append(EscapeValue(value));
						callText.Append("'");
					}
					else
					{
						callText.Append(value);
					}
				}

				index++;
			}

			callText.Append(");");
			if (selectText.GetLength() > 0)
			{
				selectText.Append(";");
			}

			// The SET statements come first so the INOUT variables hold their input when the call
			// runs. The SELECT comes last so it reads what the call left.
			this.resolvedText.Clear();
			this.resolvedText.Append(setText.GetText());
			this.resolvedText.Append(callText.GetText());
			this.resolvedText.Append(selectText.GetText());
		}
	}
}
