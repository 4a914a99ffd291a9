namespace SshTransport
{
	///
	/// <summary>
	/// This class represents MySQL call statement.
	/// </summary>
	///
	internal sealed class CallStatement : SqlStatement
	{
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

		public override void ExecuteCore(MySqlResultSet rs, bool batchMode)
		{
			ResolveSql(batchMode);
			this.resolvedText.eY(EncodeIdentifiers(this.resolvedText.V()));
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
			call.ed(sql.V());

			StatementParameter results = null;
			if (resultParameters.n() > 0)
			{
				results = resultParameters.V(0);
			}

			SqlTextBuilder setText = new SqlTextBuilder();
			SqlTextBuilder callText = new SqlTextBuilder();
			SqlTextBuilder selectText = new SqlTextBuilder();

			if (results == null)
			{
				callText.ed("CALL ");
				callText.ed(call.V());
				callText.ed("(");
			}
			else
			{
				callText.ed("SET ");
				callText.ed(results.GetName());
				callText.ed("=");
				callText.ed(call.V());
				callText.ed("(");

				selectText.ed("SELECT ");
				selectText.ed(results.GetName());
			}

			int index = 0;

			while (index < parameters.U())
			{
				StatementParameter param = parameters.Jh(index);

				string name = param.GetName();

				if (index > 0)
				{
					callText.ed(", ");
				}

				if (param.IsOutput())
				{
					// An INOUT value is put in its session variable before the call.
					if (param.GetDirection() == 3)
					{
						setText.ed("SET @" + name + "=" + (param.NeedsQuoting() ? "'" + EscapeValue(param.GetValueText()) + "'" : param.GetValueText()) + ";");
					}

					if (selectText.G() == 0)
					{
						selectText.ed("SELECT");
					}
					else
					{
						selectText.ed(",");
					}

					selectText.ed(" @");
					selectText.ed(name);
					selectText.ed(" AS ");
					selectText.ed(name);

					callText.ed("@");
					callText.ed(name);
				}
				else
				{
					string value = param.GetValueText();
					if (param.NeedsQuoting())
					{
						callText.ed("'");
						callText.ed(EscapeValue(value));
						callText.ed("'");
					}
					else
					{
						callText.ed(value);
					}
				}

				index++;
			}

			callText.ed(");");
			if (selectText.G() > 0)
			{
				selectText.ed(";");
			}

			this.resolvedText.S();
			this.resolvedText.ed(setText.V());
			this.resolvedText.ed(callText.V());
			this.resolvedText.ed(selectText.V());
		}
	}
}
