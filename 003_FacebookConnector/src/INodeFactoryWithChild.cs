namespace FacebookConnector
{
    /// <summary>
    /// Node factory that can also return its NodeFactoryParent.
    /// </summary>
    internal interface INodeFactoryWithChild : INodeFactory
    {
        NodeFactoryParent GetParent();
    }
}
