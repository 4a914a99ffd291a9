/*
 * Runs a request taken from a context, either a statement object or a named operation, and repeats
 * it after failures. yc drives the loop: Execute dispatches on the type of request.y, a bu error
 * triggers one reconnect and an immediate rerun, and AW errors, including ones wrapped in an
 * OperationException, cause a sleep and a call to RecordRetry before the next attempt. E sets k,
 * retryDelay and maxRetries from a connection. Without E, maxRetries stays 1 and retryDelay stays
 * 0. retryCount and lastError reset on each yc call; reconnectCount never does.
 */
using ceo19.d.xC;
namespace ceo190K {
internal class OX : Kr {
private int retryCount;
private int retryDelay;
private int maxRetries;
private int reconnectCount;
private string name;
private OperationItem parameters;
private System.Exception lastError;
protected internal ExchangeDataConnection k;
public OX(string name, OperationItem parameters) {
this.parameters = parameters;
this.name = name; this.retryCount = 0; this.reconnectCount = 0; maxRetries = 1;
}
public void yc(tA context) {
// Only AW failures advance retryCount, so a reconnect does not use up an attempt. If maxRetries is
// zero or less, nothing runs and yc returns without error.
bool succeeded = false; FX.pU request = (FX.pU)context.yP(); this.retryCount = 0; lastError = null; while (this.retryCount < maxRetries) {
AW error = null; try {
Execute(request); this.retryCount = 0; retryDelay = Ob.Q(k); succeeded = true; break;
}
catch (bu ex) {
bool exhausted = this.reconnectCount >= 1;
if (exhausted) { throw new OperationException("CoreException", ex.j(), ex); }
// Only one reconnect is allowed per instance; after reconnecting, the request runs again
// immediately, and a second bu is wrapped in OperationException.
HA reconnect = new HA(k, null); reconnect.A(HI.P); this.reconnectCount++; continue;
}
catch (AW ex) {
error = ex;
}
catch (OperationException ex) {
// A OperationException is retried only when an AW sits somewhere in its inner-exception chain; otherwise it is
// rethrown unchanged.
error = FindRetryable(ex); if (error == null) { throw; }
}
// A positive T() replaces the current delay. Otherwise the current delay is kept. Example: with
// retryDelay 500 and T() of -1, the sleep is 500, then RecordRetry doubles the delay, so the next
// such failure waits 1000.
bool noError = error == null; if (!noError) { bool noDelay = error.T() <= 0; if (!noDelay) { retryDelay = error.T(); }
System.Threading.Thread.Sleep(retryDelay); RecordRetry(error); }
}
// Reaching this point with attempts used up rethrows the last AW recorded by RecordRetry.
if (!succeeded) { bool noLastError = lastError == null; if (!noLastError) { throw lastError; }
}
}
public string yt() {
string result = name;
return result;
}
internal void E(ExchangeDataConnection connection) {
k = connection;
retryDelay = Ob.Q(k);
maxRetries = Ob.A(k);
}
private void Execute(FX.pU request) {
// Any other type of y, including null, is rejected as unsupported.
if (request.y is IOperation) {
ExecuteStatement((IOperation)request.y, request);
}
else if (request.y is string) {
ExecuteNamed((string)request.y, request);
}
else {
throw new OperationException("CoreException", "Unsupported operation.");
}
}
private void ExecuteStatement(IOperation statement, FX.pU request) {
request.o.Ud(statement, parameters);
}
private void ExecuteNamed(string operationName, FX.pU request) {
CO operation = request.B.B(operationName); if (operation == null) {
throw new OperationException("CoreException", "Unsupported operation.");
}
// The instance's parameters are copied into the target, with L(true) called before the copy and
// L(false) after it.
OperationItem target = request.o.qa();
((PublishedItem)target).L(true);
AL.CopyAttributes(parameters, target, false);
((PublishedItem)target).L(false);
// When h is null or empty, only J is passed to nb. Otherwise e, R and h are loaded into IFL and
// read through the reader obtained from request.o.
bool isSimple = AL.IsNullOrEmpty(operation.h); if (!isSimple) {
IFL loader = new IFL(null);
Ird reader = ((IKN)request.o).C();
loader.H(operation.e, operation.R, operation.h, null, null);
loader.ng(reader);
}
else {
request.o.nb(operation.J);
}
}
private void RecordRetry(AW error) {
this.retryCount++;
// A negative error delay doubles the wait, e.g. 500 QueryHelpers becomes 1000 QueryHelpers.
bool hasDelay = error.T() >= 0; if (!hasDelay) { retryDelay *= 2; }
lastError = error;
bool noConnection = k == null; if (!noConnection) {
ExchangeDataConnection connection = k;
string format = "Retrying the request attempt number [{0}] after finding error: {1}";
object[] args = new object[2];
args[0] = this.retryCount; args[1] = AL.ErrorMessage(error);
connection.ek(XE.B(format, args), 2);
}
}
/// <summary>
/// Walks the inner-exception chain outward from the nearest inner exception and returns the first
/// AW found.
/// </summary>
private AW FindRetryable(OperationException error) {
System.Exception inner = error.InnerException;
while (inner != null) {
if (inner is AW) { return (AW)inner; }
inner = inner.InnerException;
}
return null;
}
}

}
