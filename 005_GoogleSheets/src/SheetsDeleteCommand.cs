/*
 * Runs a DELETE against a sheet: ConfigureDelete sets up the connection with the delete HTTP
 * method, then RunDelete either fetches the rows named by a sub-select and passes them to
 * DeleteRows, or calls DeleteAllRows. After the request settings are filled and sent, the outcome
 * is written as result info on the sub-select path, as affected rows and records when any records
 * exist, or as one affected row when ReportSingleRow is set. Subclasses supply DeleteAllRows and,
 * for sub-selects, DeleteRows and DeleteRow.
 */
using EvdeFen;
using EvdeFen.Sql;
using GoogleSheets;
using System;

namespace GoogleSheets
{
  internal abstract class SheetsDeleteCommand : SheetsConnection, IWriter, IDescribed, IApiMethod
  {
    #region Members
    //String building
    protected internal ResultInfoReader DataClient;
    protected internal string TargetTableName;

    protected internal GrowableList<Item> ResultRows = new GrowableList<Item>();
    protected internal EvdeFen.Sql.ColumnInfo[] Columns = null;

    protected internal bool ReportSingleRow = false;
    #endregion //Members

    #region Methods
    //Deletes
    public abstract void DeleteAllRows();

    public virtual void Execute(IRequestContext context)
    {
      ConfigureDelete(context);
      RunDelete();
    }

    public virtual void ConfigureDelete(IRequestContext context)
    {
     this.Configure(context);
      HttpMethod = "delete";
      base.RepeatElement = "/"; //No additional URL parameters needed.
    }

    public virtual void RunDelete()
    {
      bool check = l.GetDelete().GetSelect() == null;

      if (!check)
      {
        //Select Query
        TargetTableName = l.GetDelete().GetSelect().GetTableName();
        DataClient = ((OperationContext)this).u.v(); //Connection metadata object.

        Item[] rows;
        try
        {
          // Rows come from DataClient.p only when fY on the target name does not hold; any failure
          // is rethrown as ParameterMissingException.
          rows = ErrorContext.fY(TargetTableName) ? null : DataClient.p(TargetTableName); //To get all of the column (meta) info associated with the table.
        }
        catch (System.Exception ex)
        {
          throw new ParameterMissingException(ChecksumException.h(ex));
        }
        this.DeleteRows(rows);
      }
      else
      {
        DeleteAllRows();
      }

      Settings.SetUrl(Url); //Form fields.
      Settings.AddRepeatElement(base.RepeatElement); //URL parameters.
      Settings.SetRequestType(HttpMethod); //Method

      this.SendToListener(base.ResponseStep, InputItem, this, Settings); //Build the request body.

      // A non-null DataClient, as set by the sub-select branch, selects WriteResultInfo; otherwise
      // the record count decides what is written.
      check = DataClient == null;

      if (!check)
      {
        SqlApiHelpers.WriteResultInfo(Columns, DataClient, ResultRows, Context, TargetTableName);
      }
      else
      {
        check = Records.GetCount() <= 0;

        if (!check)
        {
          RecordSetExecutor.WriteAffectedRows(Context, Records.GetCount());
          RecordSetExecutor.WriteRecords(Context, Records);
        }
        else
        {
          // With no records, one affected row is reported only when ReportSingleRow is true;
          // otherwise nothing is written.
          check = !ReportSingleRow;

          if (!check)
          {
            RecordSetExecutor.WriteAffectedRows(Context, 1);
          }
        }
      }
    }

    public virtual void DeleteRows(Item[] rows)
    {
      throw new ApiException("Generic Delete", "You must override this method.");
    }

    public virtual void DeleteRow(Item row)
    {
      throw new ApiException("Generic Delete", "You must override this method.");
    }

    public virtual void HandleRow(Item row)
    {
      // Rows go to DeleteRow only when DataClient is set; otherwise SkipRow just pushes output
      // without deleting anything.
      bool check = DataClient == null;

      if (!check)
      {
        this.DeleteRow(row);
      }
      else
      {
        this.SkipRow(row);
      }
    }

    public virtual void SkipRow(Item row)
    {
      Context.PushOutput();
    }

    //Serializer layer
    public string GetPageToken()
    {
      return null;
    }
    #endregion //Methods
  }
}
