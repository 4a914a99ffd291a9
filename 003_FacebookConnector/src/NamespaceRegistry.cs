namespace FacebookConnector
{
    /// <summary>
    /// Registers three-string entries and creates FactoryNode objects like INodeFactory.CreateNode.
    /// </summary>
    internal interface NamespaceRegistry
    {
        void Register(string str, string str2, string str3);

        FactoryNode CreateNode(string str, int i);
    }
}
