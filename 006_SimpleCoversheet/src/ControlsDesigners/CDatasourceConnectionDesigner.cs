namespace SimpleCoversheet.ControlsDesigners
{
  using System.ComponentModel;
  using System.ComponentModel.Design;
  using System.Security.Permissions;

  using SimpleCoversheet.Controls;

  /// <summary>
  /// Designer of <see cref="CDataSourceConnection"/>: the connection is set up by the binding
  /// sources' wizard, so it offers no verbs of its own and is shown in the component tray.
  /// </summary>
  [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
  public class CDatasourceConnectionDesigner : ComponentDesigner
  {
  }
}
