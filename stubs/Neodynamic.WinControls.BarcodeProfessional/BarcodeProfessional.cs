// Stand-in for the commercial barcode control library (not served by any package registry).
// The coversheet code names its namespace in a using directive and uses none of its types,
// so the namespace alone is given here, held by one empty placeholder type.
namespace Neodynamic.WinControls.BarcodeProfessional
{
    internal static class NamespacePlaceholder
    {
    }
}
