/*
 * Declares a get/set pair for one untyped object value.
 */
namespace ODataProvider {
    internal interface IJsonHolder {
        object GetHeld();
        void SetHeld(object value);
    }
}
