/*
 * Shared base for the OData commands. A subclass assigns helper first, then ApplyCommonSettings
 * passes non-empty odataversion and format variables to it, leaving helper untouched when they are
 * empty.
 */
namespace ODataProvider
{
    internal class OperationBase
    {

        protected internal ODataService helper;

        protected internal void ApplyCommonSettings(CommandArguments args)
        {
            bool flag = StringHelper.IsNullOrEmpty(args.GetVariable("odataversion"));
            if (!flag)
            {
                this.helper.SetODataVersion(args.GetVariable("odataversion"));
            }
            flag = StringHelper.IsNullOrEmpty(args.GetVariable("format"));
            if (!flag)
            {
                this.helper.SetPayloadFormat(args.GetVariable("format"));
            }
        }

    }
}
