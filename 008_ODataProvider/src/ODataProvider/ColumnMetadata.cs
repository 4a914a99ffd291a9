using System;
using System.ComponentModel;
using System.Data.Common;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Permissions;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Transactions;
using System.Windows.Forms;



namespace ODataProvider {
/**
 * Represents information about a designated field.
 */
internal class ColumnMetadata {

  /**
   * The name of the column.
   */
  public String Name = "";

  /**
   * The column size.
   */
  public String Size = "";

  /**
   * The ordinal of the column.
   */
  public int Index = -1;

  /// <summary>
  /// Set separately from Index; the constructor that copies from a ColumnInfo never fills it, so it
  /// stays -1 there.
  /// </summary>
  public int Position = -1;

  /**
   * The data type of the value.
   */
  public int DataType = -99;


  /**
   * The internal data type of the value.
   */
  public String InternalDataType = "";

  /**
   * A description of the column.
   */
  public String Description = null;

  /**
   * The name of the entity.
   */
  public String EntityName = "";

  /// <summary>
  /// Never copied by CopyTo, so an alias set here is lost on the target.
  /// </summary>
  public String Alias = "";

  /**
   * The internal name of the column.
   */
  public String InternalColumnName = "";

  /**
   * Whether the navigation property is a collection.
   */
  public String NavigationIsCollection = "";

  /**
   * The entity set of a navigation property.
   */
  public String NavigationEntitySet = "";

  /**
   * The reference table of a navigation property.
   */
  public String NavigationReferenceTable = "";

  /// <summary>
  /// Free text about the column; CopyTo carries it over, the ColumnInfo constructor does not set
  /// it.
  /// </summary>
  public String Remarks = "";

  /// <summary>
  /// Copied by CopyTo but left empty by the ColumnInfo constructor.
  /// </summary>
  public String Label = "";

  public String DefaultValue = "";

  /**
   * The parent entity set.
   */
  public String ParentEntitySet = "";

  /**
   * The name of the column reference.
   */
  public String Reference = "";

  /**
   * The schema namespace.
   */
  public String SchemaNamespace = "";

  /**
   * The table name.
   */
  public String TableName = "";

  /// <summary>
  /// Copied by CopyTo but left empty by the ColumnInfo constructor.
  /// </summary>
  public String Caption = "";

  /// <summary>
  /// Shared by reference when copied, so both instances see later changes to the same collection.
  /// </summary>
  public ItemCollection<OptionGroup> ChildColumns = null;

  /**
   * Whether the column is an internal key.
   */
  public bool IsInternalKey = false;

  /**
   * Whether the column is read-only.
   */
  public bool IsReadonly = false;

  /**
   * Whether the column is in the key for the entity.
   */
  public bool IsKey = false;

  /**
   * Whether the column is a collection.
   */
  public bool IsCollection = false;

  /**
   * Whether the column is an enumeration.
   */
  public bool IsEnumeration = false;

  /**
   * Whether the column is nullable.
   */
  public bool IsNullable = true;

  /**
   * Whether the column is a navigation property.
   */
  public bool IsNavigation = false;

  /**
   * Whether the column is required.
   */
  public bool IsRequired = false;

  /**
   * Whether the column is a pseudocolumn.
   */
  public bool IsPseudoColumn = false;

  /**
   * Whether the column is a writeonly.
   */
  public bool IsWriteOnly = false;

  /**
   * Additional info.
   */
  public StringDictionary<String, String> Annotations = null;

  /// <summary>
  /// Not copied by CopyTo, so the target keeps whatever map it had.
  /// </summary>
  public StringDictionary<String, ColumnMetadata> NavigationTargets = null;

  /// <summary>Whether the column takes its value from the WHERE (other:reflectvalue).</summary>
  public bool L = false;

  /**
   * Constructs a new ColumnInfo instance.
   */
  public ColumnMetadata() {
  }

  /**
   * Constructs a new ColumnInfo instance.
   *
   * @param column The ColumnInfo to duplicate.
   */
  public ColumnMetadata(EvdeFen.Sql.ColumnInfo column) {
    // Flags stored as extra-info strings are parsed with a false default, so a missing or
    // unparsable value reads as false.
    this.Name = column.GetColumnName();
    // Size is kept as text, so a size of 255 becomes "255".
    this.Size = "" + column.GetColumnSize();
    this.EntityName = column.GetExtraInfo("other:entityname");
    this.DataType = column.GetDataType();
    this.InternalDataType = column.GetExtraInfo("other:internaldatatype");
    this.Description = column.GetDescription();
    this.InternalColumnName = column.GetExtraInfo("other:internalcolumnname");
    this.NavigationEntitySet = column.GetExtraInfo("other:navigationentityset");
    // The key is spelled "navgationreftable"; the lookup must match that spelling exactly.
    this.NavigationReferenceTable = column.GetExtraInfo("other:navgationreftable");
    this.NavigationIsCollection = column.GetExtraInfo("other:naviscollection");
    this.ParentEntitySet = column.GetExtraInfo("other:parententityset");
    this.Reference = column.GetReference();
    this.SchemaNamespace = column.GetExtraInfo("other:schemanamespace");
    this.TableName = column.GetTableName();
    this.IsEnumeration = StringHelper.ToBool(column.GetExtraInfo("other:isenumeration"), false);
    this.IsKey = column.GetIsKey();
    this.IsNullable = column.GetIsNullable();
    this.IsInternalKey = StringHelper.ToBool(column.GetExtraInfo("other:internalkey"), false);
    this.IsReadonly = column.GetIsReadonly();
    this.IsNavigation = StringHelper.ToBool(column.GetExtraInfo("other:isnavigation"), false);
    this.IsCollection = StringHelper.ToBool(column.GetExtraInfo("other:iscollection"), false);
    // These two keys have no "other:" prefix, unlike the other flags.
    this.IsRequired = StringHelper.ToBool(column.GetExtraInfo("required"), false);
    this.IsPseudoColumn = StringHelper.ToBool(column.GetExtraInfo("ispseudocolumn"), false);
  }

  /**
   * Copies the details of this ColumnInfo to the target.
   *
   * @param target The target where the ColumnInfo details should be copied.
   */
  public void CopyTo(ColumnMetadata target) {
    // Annotations, NavigationTargets and Alias are not copied; the target keeps its own values.
    target.Name = this.Name;
    target.Size = this.Size;
    target.Position = this.Position;
    target.Index = this.Index;
    target.EntityName = this.EntityName;
    target.DataType = this.DataType;
    target.InternalDataType = this.InternalDataType;
    target.Description = this.Description;
    target.InternalColumnName = this.InternalColumnName;
    target.NavigationEntitySet = this.NavigationEntitySet;
    target.NavigationReferenceTable = this.NavigationReferenceTable;
    target.NavigationIsCollection = this.NavigationIsCollection;
    target.Label = this.Label;
    target.DefaultValue = this.DefaultValue;
    target.ParentEntitySet = this.ParentEntitySet;
    target.Reference = this.Reference;
    target.SchemaNamespace = this.SchemaNamespace;
    target.TableName = this.TableName;
    target.Caption = this.Caption;
    target.IsEnumeration = this.IsEnumeration;
    target.ChildColumns = this.ChildColumns;
    target.IsKey = this.IsKey;
    target.IsNullable = this.IsNullable;
    target.IsInternalKey = this.IsInternalKey;
    target.IsReadonly = this.IsReadonly;
    target.IsNavigation = this.IsNavigation;
    target.IsCollection = this.IsCollection;
    target.IsRequired = this.IsRequired;
    target.IsPseudoColumn = this.IsPseudoColumn;
    target.Remarks = this.Remarks;
  }
}
}
