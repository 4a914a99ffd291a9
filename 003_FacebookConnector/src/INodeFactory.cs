namespace FacebookConnector
{
    /// <summary>
    /// Creates child factories from a string and FactoryNode objects from a string and int.
    /// </summary>
    internal interface INodeFactory
    {
        INodeFactory CreateChild(string str);
        FactoryNode CreateNode(string str, int i);
    }
}
