// Stand-in for Atalasoft's licensing (not served): an assembly licence handed in is not checked
// and grants nothing; the stand-ins need none.
namespace Atalasoft.Licensing
{
    public static class AtalaLicense
    {
        public static void SetAssemblyLicense(string licenseXml) { }
    }
}
