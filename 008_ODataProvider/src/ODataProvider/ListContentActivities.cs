using System;
using System.Collections;
using System.Resources;
using System.Windows.Forms;
using System.Data.SqlTypes;
using System.Runtime.Remoting.Messaging;
using System.Security.Cryptography.X509Certificates;
namespace ODataProvider {
/// <summary>
/// Lists a document library by reusing the shared item listing. This class only supplies its own
/// schema text, the extra fields to request and the mapping of those fields to named values.
/// </summary>
internal class ListDocumentsActivity : ListItemsActivity, ConnectionCommandBase {
		protected internal override string GetInfoXml() {
			string info;
			string[] parts = new string[5];
			// The five parts are joined in array order, so the shared connection and library
			// inputs sit between the description header and the activity-specific inputs and
			// outputs.
			parts[0] = "<mirorel:info desc='Lists all the documents and folders in a library on a SharePoint site.'>";
			parts[1] = DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias);
			parts[2] = SharePointConnectionBuilder.FullInputsSchema;
			parts[3] = SharePointConnectionBuilder.LibraryInputSchema;
			parts[4] = "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=fields    \t\t  desc='Comma separated list of item fields that should be included in the results. Use \"*\" to list all available fields.'/>" + "<input name=subfolder       desc='The subfolder url of the document library. This must contain the path to the folder which will include the List value. For instance \"List1/SubFolder1\". Default \"*\" means get all.' default='*'/>" + "<input name=maxresults      desc='The maximum number of results for the service to return per request. Default -1 means get all.' default='-1' />" + "<output name=title          desc='The title of the item.'/>" + "<output name=id             desc='The ID of the item.' />" + "<output name=modifiedby     desc='The person who modified the document.'/>" + "<output name=createdby      desc='The person who created the document.'/>" + "<output name=created        desc='The date when the document was created.'/>" + "<output name=modified       desc='The date when the document was modified.'/>" + "<output name=version        desc='The version of the document.'/>" + "<output name=contenttype    desc='The content type of the document.'/>" + "<output name=filename       desc='The name of the document.' />" + "<output name=filesize       desc='The file size of the document.' />" + "<output name=filetype       desc='The file type (extension) of the document.' />" + "<output name=checkincomment desc='The comments, if any, added to the dcoument when it was checked in.' />" + "<output name=checkedoutto   desc='The person, if any, the document has been checked out by.' />" + "</mirorel:info>";
			info = String.Concat(parts);
			return info;
		}
		protected internal override string GetDefaultFields() {
			// These are internal field names, where "_x0020_" stands for a space in the display
			// name. The list begins with a comma, so it yields an empty first entry if it is split
			// on commas as it stands.
			String fields = ",File_x0020_Size,File_x0020_Type,CheckoutUser,_CheckinComment";
			return fields;
		}
		protected internal override void SetItemField(CommandArguments args, string field, string value) {
			// The base mapping runs first for every field, so the common outputs such as title and
			// id are kept, and the checks below only add document-specific values.
			base.SetItemField(args, field, value);
			// Field names are compared with string.Equals, which is ordinal and case-sensitive, so
			// a name that differs only in case falls through every branch and gets no extra value.
			bool notMatch = !field.Equals("FileLeafRef");
			if (!notMatch) {
				// The file name, size, check-in comment and checkout user go through
				// ParseLookupValue. The file type is the only value passed on unchanged.
				args.SetProperty("filename", ListItemsActivity.ParseLookupValue(value));
			} else {
				notMatch = !field.Equals("File_x0020_Size");
				if (!notMatch) {
					args.SetProperty("filesize", ListItemsActivity.ParseLookupValue(value));
				} else {
					notMatch = !field.Equals("File_x0020_Type");
					if (!notMatch) {
						args.SetProperty("filetype", value);
					} else {
						notMatch = !field.Equals("_CheckinComment");
						if (!notMatch) {
							args.SetProperty("checkincomment", ListItemsActivity.ParseLookupValue(value));
						} else {
							notMatch = !field.Equals("CheckoutUser");
							if (!notMatch) {
								args.SetProperty("checkedoutto", ListItemsActivity.ParseLookupValue(value));
							}
						}
					}
				}
			}
		}
	}


/// <summary>
/// Lists the items of a link list through the shared item listing. It adds only the URL field.
/// </summary>
internal class ListLinksActivity : ListItemsActivity, ConnectionCommandBase {
		protected internal override string GetInfoXml() {
			string info;
			string[] parts = new string[5];
			parts[0] = "<mirorel:info desc='Lists the links in a link list.'>";
			parts[1] = DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias);
			parts[2] = SharePointConnectionBuilder.FullInputsSchema;
			parts[3] = SharePointConnectionBuilder.ListInputSchema;
			parts[4] = "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=fields    \t\tdesc='Comma separated list of item fields that should be included in the results. Use \"*\" to list all available fields.'/>" + "<input name=subfolder     desc='The subfolder url of the list. This must contain the path to the folder which will include the List value. For instance \"List1/SubFolder1\". Default \"*\" means get all.' default='*'/>" + "<input name=filter        desc='The filter used to search the items. Use CAML query string.'/>" + "<input name=maxresults    desc='The maximum number of results for the service to return per request. Default -1 means get all.' default='-1' />" + "<output name=title        desc='The title of the link.'/>" + "<output name=id           desc='The ID of the link.' />" + "<output name=modifiedby   desc='The person who modified the link.'/>" + "<output name=createdby    desc='The person who created the link.'/>" + "<output name=created      desc='The date when the link was created.'/>" + "<output name=modified     desc='The date when the link was modified.'/>" + "<output name=version      desc='The version of the link.'/>" + "<output name=contenttype  desc='The content type of the link.'/>" + "<output name=url          desc='The URL of the link.'/>" + "</mirorel:info>";
			info = String.Concat(parts);
			return info;
		}
		protected internal override string GetDefaultFields() {
			String fields = ",URL";
			return fields;
		}
		protected internal override void SetItemField(CommandArguments args, string field, string value) {
			// The common item values are set first. The URL value is added only for the field
			// named exactly "URL".
			base.SetItemField(args, field, value);
			bool notMatch = !field.Equals("URL");
			if (!notMatch) {
				args.SetProperty("url", value);
			}
		}
	}


/// <summary>
/// Lists picture library items through the shared item listing. It adds image URLs, file size and
/// type, and the check-in comment.
/// </summary>
internal class ListPicturesActivity : ListItemsActivity, ConnectionCommandBase {
		protected internal override string GetInfoXml() {
			string info;
			string[] parts = new string[5];
			parts[0] = "<mirorel:info desc='Lists the pictures in a picture library.'>";
			parts[1] = DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias);
			parts[2] = SharePointConnectionBuilder.FullInputsSchema;
			parts[3] = SharePointConnectionBuilder.ListInputSchema;
			parts[4] = "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=fields    \t\t  desc='Comma separated list of item fields that should be included in the results. Use \"*\" to list all available fields.'/>" + "<input name=subfolder       desc='The subfolder url of the list. This must contain the path to the folder which will include the List value. For instance \"List1/SubFolder1\". Default \"*\" means get all.' default='*'/>" + "<input name=filter          desc='The filter used to search the items. Use CAML query string.'/>" + "<input name=maxresults      desc='The maximum number of results for the service to return per request. Default -1 means get all.' default='-1' />" + "<output name=title          desc='The title of the item.'/>" + "<output name=id             desc='The ID of the item.' />" + "<output name=modifiedby     desc='The person who modified the image.'/>" + "<output name=createdby      desc='The person who created the image.'/>" + "<output name=created        desc='The date when the image was created.'/>" + "<output name=modified       desc='The date when the image was modified.'/>" + "<output name=version        desc='The version of the image.'/>" + "<output name=contenttype    desc='The content type of the image.'/>" + "<output name=webimageurl    desc='The web image URL.' />" + "<output name=filesize       desc='The file size of the image.' />" + "<output name=filetype       desc='The file type of the image.' />" + "<output name=checkincomment desc='The comments, if any, added to the image when it was checked in.' />" + "<output name=sourceurl      desc='The source URL of the image.' />" + "</mirorel:info>";
			info = String.Concat(parts);
			return info;
		}
		protected internal override string GetDefaultFields() {
			// Unlike the document and link lists, this field list has no leading comma.
			String fields = "_SourceUrl,File_x0020_Size,File_x0020_Type,_CheckinComment";
			return fields;
		}
		protected internal override void SetItemField(CommandArguments args, string field, string value) {
			base.SetItemField(args, field, value);
			// EncodedAbsUrl is not in the default field list above, but it is still mapped to
			// webimageurl whenever it is present among the item fields.
			bool notMatch = !field.Equals("EncodedAbsUrl");
			if (!notMatch) {
				args.SetProperty("webimageurl", value);
			} else {
				notMatch = !field.Equals("_SourceUrl");
				if (!notMatch) {
					args.SetProperty("sourceurl", value);
				} else {
					// As in the document list, size and check-in comment go through
					// ParseLookupValue, while the file type and both URLs are passed on unchanged.
					notMatch = !field.Equals("File_x0020_Size");
					if (!notMatch) {
						args.SetProperty("filesize", ListItemsActivity.ParseLookupValue(value));
					} else {
						notMatch = !field.Equals("File_x0020_Type");
						if (!notMatch) {
							args.SetProperty("filetype", value);
						} else {
							notMatch = !field.Equals("_CheckinComment");
							if (!notMatch) {
								args.SetProperty("checkincomment", ListItemsActivity.ParseLookupValue(value));
							}
						}
					}
				}
			}
		}
	}
/// <summary>
/// Lists the fields of one list through a REST GET on its Fields collection. The parser calls
/// WriteFields for each entry in the response.
/// </summary>
internal class ListFieldsActivity : ConnectionCommandBase, IParseListener {
		private CommandArguments context;
		public void Execute(CommandArguments args) {
			this.context = args;
			// The parser is given this instance as its listener, so WriteFields runs on this
			// object during ExecuteRequest. It relies on context having been set first.
			SoapResponseParser parser = new SoapResponseParser((IParseListener) this, false);
			SharePointConnector connector = new SharePointConnector(args, parser);
			connector.Configure();
			string listName = args.GetVariable("list");
			// Rejects an empty list name before any request is built, so no URL with an empty
			// title is ever sent.
			bool ok = !StringHelper.IsNullOrEmpty(listName);
			if (!ok) {
				throw ErrorMessages.CreateError("SharePointException", "A list name must be specified.", new object[0]);
			}
			// The list name is passed through EncodePlusSigns before it is placed inside
			// getbytitle('{0}').
			string url = StringHelper.Format(connector.GetApiUrl() + "/lists/getbytitle('{0}')/Fields", connector.EncodePlusSigns(new string[] {
				listName
			}));
			connector.ExecuteRequest(args, url, "GET", null);
			// Parse errors are not thrown while parsing. They are stored in the parser and
			// rethrown here once the request has finished.
			ok = parser.GetError() == null;
			if (!ok) {
				throw parser.GetError();
			}
		}
		public string GetInfoXml() {
			string info = "<mirorel:info desc='Get the history for the specified the List Item.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=listname                        desc='A string that contains the name of the list.' />" + "<input name=itemid                          desc='A string that contains the id of the item.' />" + "<output name=loginname                      desc='' />" + "<output name=title                          desc='' />" + "<output name=id                             desc='' />" + "<output name=type                           desc='' />" + "<output name=description                    desc='' />" + "</mirorel:info>";
			return info;
		}
		/// <summary>
		/// Collects one field entry. Properties can come in any order, so the taxonomy ids, the
		/// type name and the output type are held in locals and used only after the loop has seen
		/// every property.
		/// </summary>
		void IParseListener.tH(ParsedEntry entry) { WriteFields(entry); }
		public void WriteFields(ParsedEntry entry) {
			string termStoreId = null;
			string termSetId = null;
			string anchorId = null;
			string typeName = null;
			string outputType = null;
			int index;
			for(index = 0; index < entry.propertyNames.F(); index++) {
				// Each property name is checked against the known names in turn. Properties that
				// match none of them are ignored.
				bool notMatch = !StringHelper.EqualsIgnoreCase("TypeAsString", (string) entry.propertyNames.vS(index));
				if (!notMatch) {
					typeName = (string) entry.propertyValues.vS(index);
					this.context.SetProperty("type", (string) entry.propertyValues.vS(index));
				} else {
					notMatch = !StringHelper.EqualsIgnoreCase("MaxLength", (string) entry.propertyNames.vS(index));
					if (!notMatch) {
						this.context.SetProperty("columnsize", (string) entry.propertyValues.vS(index));
					} else {
						notMatch = !StringHelper.EqualsIgnoreCase("Title", (string) entry.propertyNames.vS(index));
						if (!notMatch) {
							this.context.SetProperty("displayname", (string) entry.propertyValues.vS(index));
						} else {
							notMatch = !StringHelper.EqualsIgnoreCase("InternalName", (string) entry.propertyNames.vS(index));
							if (!notMatch) {
								string internalName = (string) entry.propertyValues.vS(index);
								this.context.SetProperty("name", internalName);
								// iskey is "true" only for the field whose internal name matches
								// "id". Every other field gets "false".
								notMatch = !StringHelper.EqualsIgnoreCase("id", internalName);
								if (!notMatch) {
									this.context.SetProperty("iskey", "true");
								} else {
									this.context.SetProperty("iskey", "false");
								}
							} else {
								notMatch = !StringHelper.EqualsIgnoreCase("Required", (string) entry.propertyNames.vS(index));
								if (!notMatch) {
									this.context.SetProperty("isrequired", (string) entry.propertyValues.vS(index));
								} else {
									notMatch = !StringHelper.EqualsIgnoreCase("Hidden", (string) entry.propertyNames.vS(index));
									if (!notMatch) {
										this.context.SetProperty("hidden", (string) entry.propertyValues.vS(index));
									} else {
										notMatch = !StringHelper.EqualsIgnoreCase("ReadOnlyField", (string) entry.propertyNames.vS(index));
										if (!notMatch) {
											this.context.SetProperty("readonly", (string) entry.propertyValues.vS(index));
										} else {
											notMatch = !StringHelper.EqualsIgnoreCase("FromBaseType", (string) entry.propertyNames.vS(index));
											if (!notMatch) {
												this.context.SetProperty("frombasetype", (string) entry.propertyValues.vS(index));
											} else {
												notMatch = !StringHelper.EqualsIgnoreCase("SspId", (string) entry.propertyNames.vS(index));
												if (!notMatch) {
													termStoreId = (string) entry.propertyValues.vS(index);
												} else {
													notMatch = !StringHelper.EqualsIgnoreCase("TermSetId", (string) entry.propertyNames.vS(index));
													if (!notMatch) {
														termSetId = (string) entry.propertyValues.vS(index);
													} else {
														notMatch = !StringHelper.EqualsIgnoreCase("AnchorId", (string) entry.propertyNames.vS(index));
														if (!notMatch) {
															anchorId = (string) entry.propertyValues.vS(index);
														} else {
															notMatch = !StringHelper.EqualsIgnoreCase("OutputType", (string) entry.propertyNames.vS(index));
															if (!notMatch) {
																outputType = (string) entry.propertyValues.vS(index);
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			// The taxonomy ids are written only for TaxonomyFieldType fields. For these the three
			// ids come from SspId, TermSetId and AnchorId, and an id that was absent from the
			// entry stays null.
			bool notSpecialType = !StringHelper.EqualsIgnoreCase(typeName, "TaxonomyFieldType");
			if (!notSpecialType) {
				this.context.SetProperty("termstoreid", termStoreId);
				this.context.SetProperty("termsetid", termSetId);
				this.context.SetProperty("anchorid", anchorId);
			} else {
				// For a Calculated field the type written earlier is written again with the name
				// of its result type appended, in the form "Calculated(name)". The name comes from
				// FieldTypeNames.
				notSpecialType = !StringHelper.EqualsIgnoreCase(typeName, "Calculated");
				if (!notSpecialType) {
					this.context.SetProperty("type", String.Concat(typeName, "(", FieldTypeNames.GetFieldTypeName(StringHelper.ToInt(outputType, 2)), ")"));
				}
			}
			// PushResult runs once per field entry, after all of its properties have been handled.
			this.context.PushResult();
		}
	}


/// <summary>
/// Lists role assignments through a REST GET. It covers either a whole list or one item of it.
/// </summary>
internal class ListPermissionsActivity : ConnectionCommandBase, IParseListener {
		private CommandArguments context;
		public void Execute(CommandArguments args) {
			this.context = args;
			SoapResponseParser parser = new SoapResponseParser((IParseListener) this, false);
			SharePointConnector connector = new SharePointConnector(args, parser);
			connector.Configure();
			string listName = args.GetVariable("listname");
			string itemId = args.GetVariable("itemid");
			// The list name is required. The item id is optional.
			bool ok = !StringHelper.IsNullOrEmpty(listName);
			if (!ok) {
				throw ErrorMessages.CreateError("SharePointException", "An list name must be specified.", new object[0]);
			}
			string url;
			ok = !StringHelper.IsNullOrEmpty(itemId);
			// With no item id, the request targets the list's roleassignments. With an item id, it
			// targets the item's roleassignments. Both list name and item id pass through
			// EncodePlusSigns.
			if (!ok) {
				url = StringHelper.Format(connector.GetApiUrl() + "/lists/getbytitle('{0}')/roleassignments", connector.EncodePlusSigns(new string[] {
					listName
				}));
			} else {
				url = StringHelper.Format(connector.GetApiUrl() + "/lists/getbytitle('{0}')/items('{1}')/roleassignments", connector.EncodePlusSigns(new string[] {
					listName, 
					itemId
				}));
			}
			connector.ExecuteRequest(args, url, "GET", null);
			// Errors collected by the parser during the request are rethrown here after it has
			// finished.
			ok = parser.GetError() == null;
			if (!ok) {
				throw parser.GetError();
			}
		}
		public string GetInfoXml() {
			string info = "<mirorel:info desc='Lists the permissions on a SharePoint site for the specify the list or site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=listname                        desc='A string that contains the name of the list.' />" + "<input name=itemid                          desc='A string that contains the id of the item.' />" + "<output name=principalid                    desc='The ID of the roleassignment.' />" + "<output name=memberdeferred                 desc='' />" + "<output name=roledifinitionbindingsdeferred desc='' />" + "</mirorel:info>";
			return info;
		}
		/// <summary>
		/// Handles one role assignment entry. Only the principal id and the two nested entries are
		/// used, and every other property is ignored.
		/// </summary>
		void IParseListener.tH(ParsedEntry entry) { WriteRoleAssignments(entry); }
		public void WriteRoleAssignments(ParsedEntry entry) {
			int index;
			for(index = 0; index < entry.propertyNames.F(); index++) {
				string name = (string) entry.propertyNames.vS(index);
				object value = entry.propertyValues.vS(index);
				bool notMatch = !StringHelper.EqualsIgnoreCase("principalid", name);
				if (!notMatch) {
					this.context.SetProperty("principalid", (string) value);
				} else {
					notMatch = !StringHelper.EqualsIgnoreCase("member", name);
					if (!notMatch) {
						// The member and roledefinitionbindings values are cast to ParsedEntry,
						// and only their editUri is kept. If the value is not a ParsedEntry, the
						// cast throws InvalidCastException.
						this.context.SetProperty("memberdeferred", ((ParsedEntry) value).editUri);
					} else {
						notMatch = !StringHelper.EqualsIgnoreCase("roledefinitionbindings", name);
						if (!notMatch) {
							this.context.SetProperty("roledefinitionbindingsdeferred", ((ParsedEntry) value).editUri);
						}
					}
				}
			}
			this.context.PushResult();
		}
	}


}
