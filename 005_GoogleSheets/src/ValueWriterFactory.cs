/*
 * Abstract RowProcessor base for the list and column writers, with static creators that pick a
 * writer from a column map. A map for which B() returns above 0 gives the mapped variant,
 * MappedRowWriter or ColorMappedColumnWriter; otherwise the plain ListRowWriter or ColumnWriter is
 * returned. CreateKeyedWriter always returns a KeyedRowWriter, whatever the map holds.
 */
namespace GoogleSheets
{
    internal abstract class ValueWriterFactory : RowProcessor {

        public static IValueWriter CreateRowWriter(KeyIndexMap < string, string > map) {
            IValueWriter f;
            if (map.B() > 0) {
               f = new MappedRowWriter(map);
            }
            else {
              f = new ListRowWriter();
            }
            return f;
        }

        public static IValueWriter CreateColumnWriter(KeyIndexMap<string, string> map) {
            IValueWriter q;
            if (map.B() > 0) q = new ColorMappedColumnWriter(map);
            else q = new ColumnWriter();
            return q;
        }

        public static IValueWriter CreateKeyedWriter(KeyIndexMap<string, string> map) {
            IValueWriter writer = new KeyedRowWriter(map);
            return writer;
        }
    }
}
