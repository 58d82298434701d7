/*
 * Contract for an object holding server, database and credential settings beside lists of document
 * types and fields, with two bool-returning methods named for loading those lists.
 */
using System.Collections.Generic;
using System.Security;

namespace Simple.Settings.Import
{
  public interface ISettingsLink
  {
    List<DocField> FieldList { get; set; }
    Dictionary<string, string> ServerSettings { get; set; }
    List<DocType> DocTypes { get; set; }

    int SelectedType { get; set; }

    string ServerID { get; set; }
    string DatabaseID { get; set; }
    string UserID { get; set; }
    SecureString Password { get; set; }

    bool GetDocTypeList();
    bool GetFieldList();
  }
}
