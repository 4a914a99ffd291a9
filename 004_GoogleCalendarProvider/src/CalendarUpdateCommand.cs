/*
 * Sends a PATCH for one record identified by id. Execute puts the URL, JSON body and date flags
 * into qspRequestVariables and runs a PagedRequestExecutor over the reply, whose single /json
 * element comes back through HandleRecord.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  internal class CalendarUpdateCommand : OperationBase, Document, IResultHandler {
    public String GetRootElement() {
      return "";
    }
    public void Execute(HttpClientHelper requestProtocol) {
      String id = requestProtocol.getValue("id");
      // The id is checked first, so a missing id fails before any schema work or request.
      if (ConnectionStringUtil.isNullOrEmpty(id)) {
        throw ProviderErrors.CreateException("500", "The Id must be specified.");
      }
      this.addSchema(requestProtocol, StatementType.UPDATE);
      qspRequestVariables.setValue("alldayevent", requestProtocol.getValue("AllDayEvent"));
      // hasDates is "True" only when both StartDate and EndDate are non-empty; a StartDate alone
      // gives "False".
      qspRequestVariables.setValue("hasDates", (!ConnectionStringUtil.isNullOrEmpty(requestProtocol.getValue("StartDate")) &&
        !ConnectionStringUtil.isNullOrEmpty(requestProtocol.getValue("EndDate"))).ToString());
      qspRequestVariables.setValue("url", "https://www.googleapis.com/calendar/v3" + uriHelper.BuildQueryString() + "/" + id);
      qspRequestVariables.setValue("postdata", buildPostData(uriHelper.BuildColumnValues(
        qspSelect.GetStatement().GetColumns())));
      qspRequestVariables.setValue("requesttype", "PATCH");
      qspRequestVariables.setValue("repeatElementXPath", "/json");
      PagedRequestExecutor reader = new PagedRequestExecutor();
      oQueryResponseProtocol.executeDocument(reader, qspRequestVariables, this);
    }
    public void HandleRecord(HttpHeaderSet xmlOutToRow) {
      oQueryResponseProtocol.getTableRow().setValue("@affectedrows", "1");
      oQueryResponseProtocol.next();
      oQueryResponseProtocol.getTableRow().setValues(xmlOutToRow.getValues());
      oQueryResponseProtocol.getTableRow().setColumnMap(xmlOutToRow.getColumnMap());
      oQueryResponseProtocol.next();
    }
  }
}
