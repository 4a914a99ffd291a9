/*
 * Issues a GET for the colors resource, read as one /json element, through a PagedRequestExecutor
 * with no result handler passed. ProviderConfig maps the connection test to this class.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  internal class ColorsListCommand : OperationBase, Document {
    public String GetRootElement() {
      return "";
    }
    public void Execute(HttpClientHelper requestProtocol) {
      this.initialize(requestProtocol);
      qspRequestVariables.setValue("url", "https://www.googleapis.com/calendar/v3/colors");
      qspRequestVariables.setValue("requestType", "GET");
      qspRequestVariables.setValue("repeatElementXPath", "/json");
      PagedRequestExecutor reader = new PagedRequestExecutor();
      oQueryResponseProtocol.executeDocument(reader, qspRequestVariables);
    }
  }
}
