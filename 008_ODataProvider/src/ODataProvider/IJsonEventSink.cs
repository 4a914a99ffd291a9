/*
 * Declares one callback, OnEvent, that receives a CommandArguments instance.
 */
namespace ODataProvider {
    internal interface IJsonEventSink {
        void OnEvent(CommandArguments args);
    }
}
