/*
 * Records one open container's type, how many items it holds so far, and its writer state. An
 * array (type 1) starts in state 3 and any other type starts in state 1.
 */
namespace GoogleSheets
{
    internal sealed class ContainerScope
    {
        public int ContainerType = 0;
        public int ItemCount = 0;
        public int State = 1;

        public ContainerScope(int containerType)
        {
            this.ContainerType = containerType;
            bool isArray = containerType == 1;
            if (isArray)
            {
                this.State = 3;
            }
        }
    }
}
