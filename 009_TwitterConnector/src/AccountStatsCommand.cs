/*
 * Fetches Twitter Ads statistics for an account or a list of entities over a window of up to seven
 * days, then splits per-interval metric arrays into one row per interval. QueryStats resolves the
 * account id and timezone, builds the entity id list (at most 19 ids per request, the rest carried
 * in nextpage), lets StatusSchema add the time window, picks metric groups and sends one GET.
 * RunQuery processes the response with this command as handler; SetNextPage expands response rows
 * and StoreRow buffers them in rows. After RunQuery returns, QueryStats emits the buffered rows
 * itself. requestParams is shared state: QueryStats and StatusSchema fill it, and AddEntityColumns
 * reads it back for output columns.
 */
using System;
using System.Data.SqlTypes;
using System.Security.Cryptography.X509Certificates;
using System.Net.Mail;
using EvdeFen.CLR.ServiceInterface.Entry;
using EvdeFen.CLR.Entry.ServiceBase;
using EvdeFen.CLR.Entry.XMLSource;
using EvdeFen.CLR.XMLSource.XmlClient;
using EvdeFen.CLR.Entry.CBinSource;
using EvdeFen.CLR.Entry.JSONSource;
using EvdeFen.CLR.SplitSource.XmlClient;
using EvdeFen.CLR.TableStructureSource.XmlClient;
using EvdeFen.CLR.TableStructureSource.Entry;
using EvdeFen.CLR.EvdeFenSecurity;
using EvdeFen.CLR.Memory.XmlClient;
using EvdeFen.CLR.Utilities.XmlClient;
using EvdeFen.CLR.Communication.XmlClient;
using EvdeFen.CLR.Dependencies;
using EvdeFen.Twitter.Schema;
namespace Twitter.Connector {
internal class AccountStatsCommand: TwitterConnectorBase, ICommand, IResumable
{
    /// <summary>
    /// Holds every query parameter of the request; AddEntityColumns later reads entity, placement
    /// and granularity from it, so those values describe the request actually sent.
    /// </summary>
    private ItemBag requestParams;
    /// <summary>
    /// Metric names split from the comma-separated metrics input; SetNextPage uses them as the
    /// columns that hold per-interval value lists.
    /// </summary>
    private string[] metrics;
    private string granularity;
    private string accountId;
    /// <summary>
    /// Minutes and seconds are fixed at 00 and the Z is literal text, so a time of 14:37:12 is sent
    /// as hour 14 with :00:00Z regardless of its zone.
    /// </summary>
    private string timeFormat = "yyyy-MM-dd\'T\'HH:00:00Z";
    /// <summary>
    /// Interval count taken from the first non-empty metric; it is never reset, so it carries over
    /// to later SetNextPage calls on the same instance.
    /// </summary>
    private int rowCount = 0;
    /// <summary>
    /// Rows built by StoreRow, kept until QueryStats emits them after the response has been read.
    /// </summary>
    private IResultSink<ExecutionContext2> rows = new IResultSink<ExecutionContext2>();
    public AccountStatsCommand()
      : base()
    {
      requestParams = new ItemBag();
    }
    public void Execute(IOperationContext context)
      {
      Connection = context;
      try
        {
        QueryStats(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    /// <summary>
    /// Runs the accounts connector to get the timezone of the selected account, filling accountId
    /// from the first returned account when it is empty. For HOUR granularity it returns an empty
    /// string, after possibly setting accountId. With one account its timezone is returned whatever
    /// its id; with several, only an exact, case-sensitive id match is used, and no match yields an
    /// empty string.
    /// </summary>
    private string GetAccountTimezone()
    {
      ExecutionContext2[] accounts = Connection.RunForRows(new AdsAccountsConnector(), Connection.GetExecutionContext());
      // Zero accounts means no account id can be resolved, so the call fails here.
      if (accounts.Length == 0)
      	throw ErrorMessages.CreateException("500","You must specify the AccountID connection property.", new object[0]);
      if (StringHelper.IsNullOrEmpty(accountId))
        accountId = accounts[0].GetValue("id");
      // The else binds to the inner if on accounts.Length, so both the single-account and the
      // search branches apply only when granularity is not HOUR.
      if (!StringHelper.EqualsIgnoreCase(granularity,"HOUR"))
        if (accounts.Length == 1)
          return accounts[0].GetValue("timezone");
        else
          for (int i = 0; i < accounts.Length; i++) 
            if (!StringHelper.IsNullOrEmpty(accounts[i].GetValue("id")) && accounts[i].GetValue("id").Equals(accountId)) 
              return accounts[i].GetValue("timezone");
      return "";
    }

    private void QueryStats(ExecutionContext2 input)
      {
      this.ConfigureAuthentication();
      string timezone = "";
      granularity = Connection.GetInput("granularity");
      accountId = Connection.GetInput("accountId");
      string url;
      string entityIds = "";
      string entity = "";
      // The lookup runs when the account id must be filled in or when a timezone is needed; HOUR
      // granularity with a given account id skips it and leaves timezone empty.
      if(StringHelper.IsNullOrEmpty(accountId) || !StringHelper.EqualsIgnoreCase(granularity,"HOUR"))
        {
        timezone = this.GetAccountTimezone();
        }
      // The account id must be known here, which is why the lookup above comes first.
      url = "https://ads-api.twitter.com/6/stats/accounts/" + accountId;
      metrics = StringHelper.Split(Connection.GetInput("metrics"),",");
      entityIds = Connection.GetInput("entityId");
      entity = Connection.GetInput("entity");
      // With neither Entity nor EntityId set, the request defaults to the account itself as an
      // ACCOUNT entity; giving only one of the two is an error.
      if(StringHelper.IsNullOrEmpty(entityIds) && StringHelper.IsNullOrEmpty(entity))
        {
        entityIds = accountId;
        entity = "ACCOUNT";
        }
      else if(StringHelper.IsNullOrEmpty(entityIds) || StringHelper.IsNullOrEmpty(entity))
        {
        throw ErrorMessages.CreateException("500","You must specify the Entity and EntityId fields.", new object[0]);
        }
      TextBuilder overflow = new TextBuilder();
      // When rows@next is present, the text before its first "|" replaces the entity ids.
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("rows@next")))
        {
        entityIds = StringHelper.Split(Connection.GetInput("rows@next"),"|")[0];
        }
      // A parenthesised list such as ('a','b') is expanded: each item loses its first and last
      // character (its quotes), the first 19 ids are joined unquoted for this request and the rest
      // are re-quoted into overflow. Example: 21 ids send 19, and overflow holds 'id20','id21'.
      if (entityIds.StartsWith("(")) {
      string[] ids = StringHelper.Split(StringHelper2.Substring(entityIds, 1, entityIds.Length - 1), ",");
      TextBuilder current = new TextBuilder();
      for (int i = 0; i < ids.Length; i++) { 
        string id = ids[i].Substring(1, ids[i].Length - 2);
        if (i < 19)
          current.Append((0 == current.Length() ? id : "," + id));
        else
          overflow.Append((0 == overflow.Length() ? "'" + id + "'" : ",'" + id + "'"));
        }
      entityIds = current.ToString();
      }
      requestParams.Add("entity_ids", entityIds);
      requestParams.Add("entity", entity);
      // StatusSchema must run before GetMetricGroups, since its start time decides whether the
      // lifetime metric group is added, and it also puts start_time and end_time into
      // requestParams.
      DateTimeValue startTime = StatusSchema(timezone);
      requestParams.Add("granularity", granularity);
      requestParams.Add("metric_groups", GetMetricGroups(entity, startTime));
      requestParams.Add("placement", Connection.GetInput("placement"));
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      string response = ExecuteRequest(builder,request,input,"GET",url,requestParams,null);
      // These map the request parameters echoed in the response onto row columns; SetNextPage
      // reads start_time and end_time from them to date each interval.
      ItemBag mappings = new ItemBag();
      mappings.Add("/json/request/params/start_time","start_time");
      mappings.Add("/json/request/params/end_time","end_time");
      mappings.Add("/json/request/params/entity","entitytype");
      mappings.Add("/json/request/params/placement","placement");
      RunQuery(response, "/json/data", builder.GetUrl(), this, mappings);
      Connection.GetOutput().RemoveValues(null);
      for(int i = 0; i < rows.Count(); i++)
        {
        ExecutionContext2 row = rows.Get(i);
        string[] names = row.GetNames();
        for(int n = 0; n < names.Length; n++)
          {
          // The json:repeatelementorder value is left out of the emitted rows.
          if(!StringHelper.EqualsIgnoreCase(names[n],"json:repeatelementorder"))
            {
            Connection.SetOutput(names[n],row.GetValue(names[n]));
            }
          }
        // Only the last emitted row carries nextpage, in the same parenthesised quoted form the
        // entity id parsing above accepts, e.g. ('id20','id21').
        if(i == rows.Count()-1 && overflow.Length() > 0)
          Connection.SetOutput("nextpage", "(" + overflow.ToString() + ")");
        Connection.Next();

        }
      }
    /// <summary>
    /// Works out the request window from the starttime and endtime inputs. Both empty gives the
    /// seven days ending now, only a start gives start plus seven days, only an end gives end minus
    /// seven days, and both are used as given. When a timezone is supplied both ends are converted
    /// to it and moved to the start of their day. The formatted times go into requestParams and the
    /// start time is returned.
    /// </summary>
    public DateTimeValue StatusSchema(string timezone)
      {
      string start = Connection.GetInput("starttime");
      string end = Connection.GetInput("endtime");
      DateTimeValue startTime;
      DateTimeValue endTime;
      DateTimeValue result;
      if(StringHelper.IsNullOrEmpty(start) && StringHelper.IsNullOrEmpty(end))
        {
        endTime = DateTimeValue.Now();
        startTime = DateTimeValue.Now();
        startTime.AddDays( -7);
        }
      else if(!StringHelper.IsNullOrEmpty(start) && StringHelper.IsNullOrEmpty(end))
        {
        startTime = DateTimeValue.Parse(start,false,true);
        endTime = DateTimeValue.Parse(start,false,true);
        endTime.AddDays(7);
        }
      else if(StringHelper.IsNullOrEmpty(start) && !StringHelper.IsNullOrEmpty(end))
        {
        endTime = DateTimeValue.Parse(end,false,true);
        startTime = DateTimeValue.Parse(end,false,true);
        startTime.AddDays( -7);
        }
      else
        {
        startTime = DateTimeValue.Parse(start,false,true);
        endTime = DateTimeValue.Parse(end,false,true);
        }
      // The check is on a day count greater than seven, so a window of exactly seven days passes.
      if(endTime.DaysSince(startTime,0) > 7) 
      	throw ErrorMessages.CreateException("500", "Time window must not exceed 7 days. Please correct the values of StartTime and EndTime fields.", new object[0]);
      // The timezone is empty for HOUR granularity, so hourly windows are never moved to the start
      // of a day; for other granularities a start of 15:20 local becomes 00:00 that day.
      if(!StringHelper.IsNullOrEmpty(timezone))
        {
        startTime = DateTimeValue.ToTimeZone(startTime,timezone);
        endTime = DateTimeValue.ToTimeZone(endTime,timezone);
        startTime = DateTimeValue.StartOfDay(startTime.ToUnixMilliseconds(),timezone);
        endTime = DateTimeValue.StartOfDay(endTime.ToUnixMilliseconds(),timezone);
        }
      requestParams.Add("start_time",startTime.Format(timeFormat));
      requestParams.Add("end_time",endTime.Format(timeFormat));
      return result = startTime;
      }
    /// <summary>
    /// Picks the metric_groups value for the entity, matched case-insensitively. CAMPAIGN,
    /// LINE_ITEM and PROMOTED_TWEET get the extra lifetime mobile conversion group only when the
    /// start time is after a fixed cutoff instant. Any other entity name raises an error.
    /// </summary>
    private string GetMetricGroups(string entity,DateTimeValue startTime)
      {
      DateTimeValue cutoff = DateTimeValue.FromUnixSeconds(1436832000,false);
      bool lifetimeValue = false;
      string groups;
      // The comparison is strict, so a start time equal to the cutoff does not add the lifetime
      // group.
      if(startTime.CompareTo(cutoff) > 0) 
      	lifetimeValue = true;
      if(StringHelper.EqualsIgnoreCase(entity,"ACCOUNT"))
        {
        return groups = "ENGAGEMENT";
        }
      else if(StringHelper.EqualsIgnoreCase(entity,"FUNDING_INSTRUMENT"))
        {
        return groups = "ENGAGEMENT,BILLING";
        }
      else if(StringHelper.EqualsIgnoreCase(entity,"CAMPAIGN"))
        {
        return groups = "ENGAGEMENT,BILLING,VIDEO,MEDIA,WEB_CONVERSION,MOBILE_CONVERSION" + (lifetimeValue ? ",LIFE_TIME_VALUE_MOBILE_CONVERSION" : "");
        }
      else if(StringHelper.EqualsIgnoreCase(entity,"LINE_ITEM"))
        {
        return groups = "ENGAGEMENT,BILLING,VIDEO,MEDIA,WEB_CONVERSION,MOBILE_CONVERSION" + (lifetimeValue ? ",LIFE_TIME_VALUE_MOBILE_CONVERSION" : "");
        }
      else if(StringHelper.EqualsIgnoreCase(entity,"PROMOTED_TWEET"))
        {
        return groups = "ENGAGEMENT,BILLING,VIDEO,MEDIA,WEB_CONVERSION,MOBILE_CONVERSION" + (lifetimeValue ? ",LIFE_TIME_VALUE_MOBILE_CONVERSION" : "");
        }
      else if(StringHelper.EqualsIgnoreCase(entity,"ORGANIC_TWEET"))
        {
        return groups = "ENGAGEMENT,VIDEO";
        }
      throw ErrorMessages.CreateException("500","You have specified an invalid entity. Please refer to documentation for available entities.", new object[0]);
      }

    /// <summary>
    /// For any granularity other than TOTAL, each metric column holds a comma-separated list with
    /// one value per interval. These are split and one row is stored per interval, dated from
    /// start_time plus index days for DAY, or index hours otherwise. Example: DAY with impressions
    /// 5,7,9 stores three rows with 5, 7 and 9, starting at start, start+1 and start+2 days. TOTAL
    /// stores a single row spanning the request's start and end.
    /// </summary>
    public void SetNextPage(IOperationContext context)
      {
      string start = context.GetOutput().GetValue("start_time");
      string end = context.GetOutput().GetValue("end_time");
      if(!StringHelper.EqualsIgnoreCase(granularity,"TOTAL"))
        {
        ExecutionContext2 current = context.GetOutput();
        ItemBag values = new ItemBag();
        string[] names = metrics;
        for(int i = 0; i < names.Length; i++)
          {
          string name = names[i];
          string raw = current.GetValue(name);
          if(!StringHelper.IsNullOrEmpty(raw))
            {
            string[] parts = StringHelper.Split(current.GetValue(name),",");
            values.Add(name,parts);
            current.RemoveValues(name);
            // Each metric must have at least rowCount values, since the loop below indexes every
            // split list up to that count.
            if(rowCount == 0)
              {
              rowCount = parts.Length;
              }
            }
          }
        string id = current.GetValue("id");
        for(int index = 0; index < rowCount; index++)
          {
          names = metrics;
          for(int i = 0; i < names.Length; i++)
            {
            string name = names[i];
            string[] parts = (string[])values.Get(name);
            // Metrics whose value was empty were never split, so they have no entry here and are
            // skipped.
            if(parts != null)
              context.SetOutput(name,parts[index]);
            }
          context.SetOutput("id",id);
          // Both bounds start from start_time and are then offset by the interval index; end_time
          // is used only in the TOTAL branch.
          DateTimeValue rowStart = DateTimeValue.Parse(start);
          DateTimeValue rowEnd = DateTimeValue.Parse(start);
          if(StringHelper.EqualsIgnoreCase(granularity,"DAY"))
            {
            rowStart.AddDays(index);
            rowEnd.AddDays(index + 1);
            }
          else
            {
            rowStart.AddHours(index);
            rowEnd.AddHours(index + 1);
            }
          context.SetOutput("StartTime",rowStart.ToString());
          context.SetOutput("EndTime",rowEnd.ToString());
          this.AddEntityColumns(context);
          // Rows are only buffered here; QueryStats emits them once RunQuery returns.
          this.StoreRow();
          }
        }
      else
        {
        context.SetOutput("StartTime",start);
        context.SetOutput("EndTime",end);
        this.AddEntityColumns(context);
        this.StoreRow();
        }
      }
    /// <summary>
    /// Copies the request settings into the current row, so each output row names the account,
    /// entity, placement and granularity it was queried with.
    /// </summary>
    private void AddEntityColumns(IOperationContext context)
      {
      context.SetOutput("AccountId",accountId);
      context.SetOutput("Entity",(string)requestParams.Get("entity"));
      context.SetOutput("Placement",(string)requestParams.Get("placement"));
      context.SetOutput("Granularity",(string)requestParams.Get("granularity"));
      }

    /// <summary>
    /// A copy is buffered so that the current output can be overwritten for the next interval
    /// without changing stored rows.
    /// </summary>
    private void StoreRow()
      {
      ExecutionContext2 row = Connection.NewRecord();
      StringHelper.CopyValues(Connection.GetOutput(),row,false);
      rows.Add(row);
      }

    public void OnResponse(IResultSink<ExecutionContext2> results)
      {
      }
    public string Describe()
      {
      string info = "";
      return info;
      }
    }
}
