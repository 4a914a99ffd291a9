namespace ODataProvider
{
    internal class OperationBase
    {

        protected internal ODataService helper;

        protected internal void ApplyCommonSettings(CommandArguments args)
        {
            bool flag = StringHelper.GD(args.DL("odataversion"));
            if (!flag)
            {
                this.helper.SetODataVersion(args.DL("odataversion"));
            }
            flag = StringHelper.GD(args.DL("format"));
            if (!flag)
            {
                this.helper.SetPayloadFormat(args.DL("format"));
            }
        }

    }
}
