/*
 * Runs a SQL string through QueryFactory and reads rows without any concurrency limit or slot
 * number. Prepare builds the result set and ReadPages then drains it.
 */
using System;

using EvdeFen.Sql;

namespace RssDataProvider {
sealed internal class SimplePageIterator: PageIteratorBase {

    private PageListener listener=null;

    private PageReader rs=null;

    public SimplePageIterator(QueryContext iMeta, ConfigSource config, System.Object sqlObj, ColumnMap parameters, PageListener listener) : base(iMeta, config, sqlObj, parameters) {
        this.listener=listener;
    }

    public override void Prepare() {

        // servicesObj must be a string or null; any other type throws on the cast.
        ProviderInfo sqlStatement = QueryFactory.parse((string) servicesObj);
        ColumnMap params0=null;

        if( sqlStatement != null ) {

            params0=parameters;
            if( params0 == null ) {
                params0 = new ColumnMap();
            }

            // When parsing gives null, rs stays null and ReadPages returns an empty list.
            rs = QueryFactory.constructQueryResultSet(_iMeta, sqlStatement, params0, listener);
        }

        if( rs != null) {
            rs.setCachePageCount(1);
            rs.setFetchSize(-1);
            if( listener is PageObserver) {
                rs.setResultSetClient((PageObserver) listener);
            }
        }
    }

    public override ItemList<ConfigReader> ReadPages() {

        if( rs == null ) {
            return new ItemList<ConfigReader>();
        }

        ItemList<ConfigReader> vec=new ItemList<ConfigReader>();

        // Rows are added while getHasMorePages is false and next(-1) yields a row.
        while(!(rs.getHasMorePages())&&(rs.next(-1))) {
            vec.Add(rs.getDataBean());
        }
        return vec;
    }
}
}
