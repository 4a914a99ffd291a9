/*
 * Holds a fixed array of column descriptions for one result's schema. The full constructor copies
 * only the positions where HasValueAt is true, so gaps are dropped and the positions after a gap
 * shift down. A null schema gives an empty array. K hands back that same array, not a copy, so
 * changes made by callers are visible here. The schema must also be a
 * TypedColumnSource<ColumnInfo>, or the cast in the loop throws.
 */
using System;
using EvdeFen.Sql;

namespace SshTransport
{
  internal class MySqlResultSchema : ResultSetBase
  {
    private int segmentKeyId;

    private EvdeFen.Sql.ColumnInfo[] columns;

    private String databaseName;

    private int lastIndex;

    public MySqlResultSchema(int segKeyId)
      : this(segKeyId, (ColumnInfoSet)null, (String)null)
    { }

    public MySqlResultSchema(int segKeyId, ColumnInfoSet schema, String databaseName)
      : base((ParameterCollection<MetadataRow>)null, segKeyId)
    {
      this.segmentKeyId = segKeyId;

      var list = new ParameterCollection<ColumnInfo>();

      if ( schema != null )
      {
        for ( int i = 0 ; i < schema.GetCount() ; i++ )
        {
          if ( schema.HasValueAt(i) )
            list.Add(((TypedColumnSource<ColumnInfo>)schema).GetAt(i));
        }
      }

      columns = list.ToArray(typeof(ColumnInfo));

      this.databaseName = databaseName;

      lastIndex = -1;
    }

    public EvdeFen.Sql.ColumnInfo[] K()
    {
      return columns;
    }
  }
}
