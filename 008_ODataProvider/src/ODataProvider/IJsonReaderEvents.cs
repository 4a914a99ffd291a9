/*
 * Declares callbacks for one CommandArguments event and for a ValueList of BuilderState items.
 */
namespace ODataProvider {
    internal interface IJsonReaderEvents {
        void OnEvent(CommandArguments args);
        void OnCollection(ValueList<BuilderState> items);
    }
}
