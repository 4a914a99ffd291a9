/*
 * Collects the rows passed to Process. While convertBooleans is false, each row is marked
 * read-only and stored as given. Otherwise the first row builds a template and a list of boolean
 * columns from its schema attributes. Each row is then copied into a fresh record whose boolean
 * columns become "1" or "0".
 */
using System;
using System.Windows.Forms;

using sx=System.Xml;

namespace FacebookConnector {
	partial class RowCacheWriter : IRowSink {
    ColumnInfo template;

    ColumnList<ColumnInfo> records=new ColumnList<ColumnInfo>();

    ElementList names=new ElementList();

    ElementList types=new ElementList();

    ElementList booleanColumns=new ElementList();

    int count=0;

    bool ignoreSchema=false;

    bool convertBooleans=false;
    ActionContext context = null;
    public RowCacheWriter(ActionContext a,bool b){context=a;ignoreSchema=b;}
    public void Release(){context=null;records=null;}
    public void Process(ColumnInfo a){
    if(!convertBooleans){
    ((RecordWrapper)(object)a).SetReadOnly(true);records.Add(a);count++;
    }else{
    if(context!=null&&records!=null){
    if(count==0){
    // A boolean column is one whose xs:type attribute starts with "bool"; the types and names
    // lists are used only when their lengths agree.
    template=context.Fd();template.CopyFrom(context.Fe());ResultRow row=((RecordWrapper)(object)template).t();types=row.Br("info:attr@xs:type",false);names=row.Br("info:attr@name",false);booleanColumns=new ElementList();if(types!=null&&names!=null&&types.y()==names.y()){for(int i=0;i<types.y();i++){if(types.V(i).ToString().ToLower().StartsWith("bool")){
    booleanColumns.Add(names.V(i));
    }}}}else if(!ignoreSchema){
    // Runs on every later row unless ignoreSchema is set, appending entity properties typed bool,
    // so names may repeat.
    CaseInsensitiveMap entities=((IDataSource)(object)context).k().aqf.V;KeyEnumerator keys=entities.C();while(keys.Fu()){EntityMetadata entity=(EntityMetadata)entities.t(keys.Fm());ElementList properties=entity.app;int j;for(j=0;j<properties.y();j++){PropertyDescriptor property=(PropertyDescriptor)properties.V(j);if(property.g.ToString().ToLower().StartsWith("bool")){
    booleanColumns.Add(property.j);
    }}}}}ColumnInfo copy=context.Fd();ResultRow source=((RecordWrapper)(object)a).t();ResultRow target=((RecordWrapper)(object)copy).t();
    target.BO(source,false);
    
    int index;for(index=0;index<booleanColumns.y();index++){
    // "TRUE" becomes "1", while "yes" or null becomes "0".
    string name=(string)booleanColumns.V(index);string value=target.GetValue(name);if(value!=null&&StringOps.EqualsIgnoreCase(value,"true")){target.Set(name,"1");}else{target.Set(name,"0");}}records.Add(copy);count++;
    }}internal ColumnList<ColumnInfo> GetRecords(){ColumnList<ColumnInfo> result=records;
    return result;
    }
    internal ColumnInfo GetSource(){ColumnInfo result=template;
    return result;
    }}}
