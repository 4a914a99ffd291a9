// Namespaces that some files of this part import and that hold nothing: the types those files use
// stand in Twitter.Connector like everywhere else in the part. Declared here so the imports resolve.
namespace EvdeFen.CLR.Communication.XmlClient { }
namespace EvdeFen.CLR.Dependencies { }
namespace EvdeFen.CLR.Entry.CBinSource { }
namespace EvdeFen.CLR.Entry.JSONSource { }
namespace EvdeFen.CLR.Entry.ServiceBase { }
namespace EvdeFen.CLR.Entry.XMLSource { }
namespace EvdeFen.CLR.EvdeFenSecurity { }
namespace EvdeFen.CLR.Memory.XmlClient { }
namespace EvdeFen.CLR.ServiceInterface.Entry { }
namespace EvdeFen.CLR.SplitSource.XmlClient { }
namespace EvdeFen.CLR.TableStructureSource.Entry { }
namespace EvdeFen.CLR.TableStructureSource.XmlClient { }
namespace EvdeFen.CLR.Utilities.XmlClient { }
namespace EvdeFen.CLR.XMLSource.XmlClient { }
namespace EvdeFen.Sql.Util { }
namespace EvdeFen.Twitter.Schema { }
