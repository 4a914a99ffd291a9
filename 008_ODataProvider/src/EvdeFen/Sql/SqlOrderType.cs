namespace EvdeFen.Sql
{
    /// <summary>The sort orders under the names some callers compare SqlOrderSpec.GetOrder() with.</summary>
    public static class SqlOrderType
    {
        public const SortOrder ASC = SortOrder.Asc;
        public const SortOrder DESC = SortOrder.Desc;
    }
}
