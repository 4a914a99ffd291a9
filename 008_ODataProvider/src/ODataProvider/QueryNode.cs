/*
 * Groups MetadataCache items under a title; Rank starts at -1.
 */
using System;

namespace ODataProvider {
    class QueryNode {
        public String Title = "";
        public ItemCollection<MetadataCache> Items = new ItemCollection<MetadataCache>();
        public double Rank = -1;
    }
}
